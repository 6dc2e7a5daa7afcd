Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' The manifest (LibraryManifest, JSON) tells sync clients which library file is current: its
''' SHA-256 and size.
''' </summary>
Public NotInheritable Class LibraryManifestService
    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function ComputeSha256(filePath As String) As String
        ' The file is hashed as a stream rather than read whole, and FileShare.Read lets other
        ' readers keep the library open meanwhile. BitConverter gives upper-case pairs joined by
        ' "-", such as "A1-B2-…", which NormalizeSha turns into the manifest form.
        Using sha = SHA256.Create(), s As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return NormalizeSha(BitConverter.ToString(sha.ComputeHash(s)))
        End Using
    End Function

    ''' <summary>
    ''' Lower-case hex without separators, e.g. " A1-B2 " gives "a1b2". Nothing gives "".
    ''' </summary>
    Public Shared Function NormalizeSha(value As String) As String
        ' Dropping "-" and spaces before lower-casing lets a hash pasted in any of these spellings
        ' compare equal to one from ComputeSha256.
        Return If(value, String.Empty).Trim().Replace("-", "").Replace(" ", "").ToLowerInvariant()
    End Function

    Public Shared Function ReadManifestFile(manifestPath As String) As LibraryManifest
        ' Checked up front so a blank or missing path gives a FileNotFoundException that carries
        ' the path.
        If String.IsNullOrWhiteSpace(manifestPath) OrElse Not File.Exists(manifestPath) Then
            Throw New FileNotFoundException("Nie znaleziono manifestu biblioteki.", manifestPath)
        End If
        Return JsonConvert.DeserializeObject(Of LibraryManifest)(File.ReadAllText(manifestPath, Encoding.UTF8))
    End Function

    ''' <summary>
    ''' When libraryFileName is Nothing, the manifest names the file as it is on disk. The hash and
    ''' the size are two separate reads of the same path, so the file must not change between them.
    ''' UpdatedUtc uses the round-trip "o" format.
    ''' </summary>
    Public Shared Function BuildManifest(libraryPath As String, Optional libraryFileName As String = Nothing) As LibraryManifest
        Return New LibraryManifest With {
            .LibraryFile = If(libraryFileName, Path.GetFileName(libraryPath)),
            .Sha256 = ComputeSha256(libraryPath),
            .SizeBytes = New FileInfo(libraryPath).Length,
            .UpdatedUtc = DateTime.UtcNow.ToString("o")
        }
    End Function

    Public Shared Sub WriteManifestFile(manifest As LibraryManifest, manifestPath As String)
        ' The target folder is created first, so a manifest can go to a folder that does not exist
        ' yet. An existing manifest is overwritten.
        Directory.CreateDirectory(Path.GetDirectoryName(manifestPath))
        File.WriteAllText(manifestPath, JsonConvert.SerializeObject(manifest, Formatting.Indented), Encoding.UTF8)
    End Sub

    Public Shared Function GetManifestPathNextToLibrary(libraryPath As String) As String
        ' "D:\Lib\parts.mycc" gives "D:\Lib\parts.manifest.json".
        Return Path.Combine(Path.GetDirectoryName(libraryPath), Path.GetFileNameWithoutExtension(libraryPath) & ".manifest.json")
    End Function

    ''' <summary>
    ''' Writes the manifest of the library as it is now and returns the manifest's path.
    ''' </summary>
    Public Shared Function WriteManifestNextToLibrary(libraryPath As String) As String
        If String.IsNullOrWhiteSpace(libraryPath) OrElse Not File.Exists(libraryPath) Then
            Throw New FileNotFoundException("Nie znaleziono biblioteki MYCC.", libraryPath)
        End If
        ' The manifest path comes only from the library path, so a reader needs nothing else to
        ' find it.
        Dim manifestPath = GetManifestPathNextToLibrary(libraryPath)
        WriteManifestFile(BuildManifest(libraryPath), manifestPath)
        Return manifestPath
    End Function
End Class
