Imports System.IO

''' <summary>
''' Returned by Publish once the library and manifest are both in place; Sha256 is taken from the
''' manifest built for the published copy.
''' </summary>
Public Class LibrarySyncPublishResult
    Public Property PublishedLibraryPath As String
    Public Property PublishedManifestPath As String
    Public Property Sha256 As String
End Class

''' <summary>
''' Publishes the local library to the sync location (ROBO_LIBRARY_REMOTE_FILE) and writes the
''' manifest (ROBO_LIBRARY_REMOTE_MANIFEST) that LibrarySyncService checks against.
''' </summary>
Public NotInheritable Class LibrarySyncPublisher
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks run before any file is written: the local file must exist, sync must be configured,
    ''' both targets must resolve to file paths with the right extension, the target must differ
    ''' from the source, and validation must show no errors.
    ''' </summary>
    Public Shared Function Publish(libraryPath As String) As LibrarySyncPublishResult
        If String.IsNullOrWhiteSpace(libraryPath) OrElse Not File.Exists(libraryPath) Then
            Throw New FileNotFoundException("Nie znaleziono lokalnej biblioteki MYCC.", libraryPath)
        End If
        If Not LibrarySyncService.IsConfigured() Then
            Throw New InvalidOperationException("Synchronizacja biblioteki nie jest skonfigurowana.")
        End If

        ' Either call throws InvalidOperationException for a non-file URI or a wrong extension, so
        ' a misconfigured manifest address stops publishing before the library is touched.
        Dim targetLibrary = ResolvePublishPath(My.Settings.ROBO_LIBRARY_REMOTE_FILE, ".mycc", "Adres MYCC")
        Dim targetManifest = ResolvePublishPath(My.Settings.ROBO_LIBRARY_REMOTE_MANIFEST, ".json", "Adres manifestu")
        ' targetLibrary is already a full path, so the local path is expanded the same way and
        ' compared case-insensitively, e.g. C:\Lib\a.mycc against c:\lib\A.MYCC counts as the same
        ' file.
        If String.Equals(Path.GetFullPath(libraryPath), targetLibrary, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Lokalna biblioteka i plik publikacji są tym samym plikiem.")
        End If

        ' A library with consistency errors is not handed to other users.
        Dim validation = LibraryValidator.Validate(libraryPath)
        If validation.HasErrors Then
            Throw New InvalidOperationException("Biblioteka zawiera błędy spójności. Uruchom walidację przed publikacją.")
        End If

        ' Creates the target folder if it does not exist yet.
        Directory.CreateDirectory(Path.GetDirectoryName(targetLibrary))
        ' The copy lands beside the target first, so clients never see a half-written file.
        Dim tempLibrary = targetLibrary & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            File.Copy(libraryPath, tempLibrary, True)
            ' The manifest is built from the temporary copy before it is moved, so its hash covers
            ' exactly the bytes that become the target, while the name recorded is the target's
            ' file name, not the .tmp name.
            Dim manifest = LibraryManifestService.BuildManifest(tempLibrary, Path.GetFileName(targetLibrary))
            If File.Exists(targetLibrary) Then
                ' File.Replace needs an existing destination, hence File.Move for a first
                ' publication; no backup is kept and metadata errors are ignored.
                File.Replace(tempLibrary, targetLibrary, Nothing, True)
            Else
                File.Move(tempLibrary, targetLibrary)
            End If
            ' The manifest is written only after the library file is in place.
            LibraryManifestService.WriteManifestFile(manifest, targetManifest)

            Return New LibrarySyncPublishResult With {
                .PublishedLibraryPath = targetLibrary,
                .PublishedManifestPath = targetManifest,
                .Sha256 = manifest.Sha256
            }
        Finally
            ' After a successful Replace or Move the temporary file no longer exists, so this only
            ' removes a leftover copy after a failure; errors from the delete are swallowed so
            ' they cannot replace the exception already thrown.
            Try
                If File.Exists(tempLibrary) Then File.Delete(tempLibrary)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Publishing writes files, so only local or network paths (also file:// URIs) are accepted.
    ''' </summary>
    Private Shared Function ResolvePublishPath(source As String, requiredExtension As String, label As String) As String
        ' A null setting is treated as empty, and environment variables are expanded first, so
        ' %USERPROFILE%\lib.mycc becomes a path under the user's profile.
        Dim normalized = Environment.ExpandEnvironmentVariables(If(source, String.Empty).Trim())
        Dim uri As Uri = Nothing
        ' Rejects only text that parses as an absolute URI which is not a file URI and is not a
        ' rooted path either, e.g. an http address; drive and UNC paths parse as file URIs and
        ' pass.
        If Uri.TryCreate(normalized, UriKind.Absolute, uri) AndAlso Not uri.IsFile AndAlso Not Path.IsPathRooted(normalized) Then
            Throw New InvalidOperationException(label & " musi być ścieżką lokalną lub sieciową, aby opublikować bibliotekę." & vbCrLf & normalized)
        End If
        If uri IsNot Nothing AndAlso uri.IsFile Then normalized = uri.LocalPath

        ' Relative text is resolved against the current directory; the extension test ignores
        ' case, so lib.MYCC passes the .mycc check.
        Dim fullPath = Path.GetFullPath(normalized)
        If Not String.Equals(Path.GetExtension(fullPath), requiredExtension, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(label & " musi wskazywać plik " & requiredExtension & "." & vbCrLf & "Podano: " & fullPath)
        End If
        Return fullPath
    End Function
End Class
