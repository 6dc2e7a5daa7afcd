' Gives an update callback a mutable view of one library zip opened for update: the item list read
' from its data entry, plus operations that add, replace or delete archive entries. Each entry
' operation normalizes the name and sets a flag that the repository reads after the callback, so
' entry edits count as changes even when the item list is unchanged. The repository then calls
' WriteDataJson to rewrite the data entry while the archive is still open.
Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json

Public Class LibraryEditContext
    ''' <summary>
    ''' The repository's Using block owns and disposes the archive, so the context is only usable
    ''' while the update callback runs.
    ''' </summary>
    Private ReadOnly _archive As ZipArchive
    ''' <summary>
    ''' Set by each successful add, replace or delete of an entry; WriteDataJson leaves it
    ''' unchanged.
    ''' </summary>
    Private _archiveChanged As Boolean = False

    Friend ReadOnly Property HasArchiveChanges As Boolean
        Get
            Return _archiveChanged
        End Get
    End Property

    Public ReadOnly Property Archive As ZipArchive
        Get
            Return _archive
        End Get
    End Property

    Public ReadOnly Property Items As List(Of LibraryItem)

    Friend Sub New(archive As ZipArchive, items As List(Of LibraryItem))
        _archive = archive
        ' A null list is replaced by an empty one, so Items is never Nothing and FindItem can
        ' always enumerate it.
        Me._Items = If(items, New List(Of LibraryItem)())
    End Sub

    Public Function FindItem(modelPath As String) As LibraryItem
        If String.IsNullOrWhiteSpace(modelPath) Then Return Nothing
        ' Matching ignores case, so 'A/b.obj' and 'a/B.obj' find the same item; the first match
        ' wins and Nothing means no match.
        Return Items.FirstOrDefault(Function(i) String.Equals(i.ModelPath, modelPath, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The Windows user recorded as the author of an edit.
    ''' </summary>
    Public Function EnsureCurrentUser() As String
        Return Environment.UserName
    End Function

    Public Function EntryExists(entryName As String) As Boolean
        If String.IsNullOrWhiteSpace(entryName) Then Return False
        ' Normalizing first lets a Windows-style name such as 'img\a.png' find the stored entry
        ' 'img/a.png'.
        Return _archive.GetEntry(NormalizeEntryName(entryName)) IsNot Nothing
    End Function

    Public Sub AddOrReplaceFile(sourcePath As String, entryName As String)
        If String.IsNullOrWhiteSpace(sourcePath) OrElse Not File.Exists(sourcePath) Then
            Throw New FileNotFoundException("Nie znaleziono pliku źródłowego.", sourcePath)
        End If
        If String.IsNullOrWhiteSpace(entryName) Then Throw New InvalidOperationException("Brak nazwy entry w MYCC.")

        Dim normalizedEntry = NormalizeEntryName(entryName)
        ' A zip can hold duplicate names, so the old entry is deleted first to keep one entry per
        ' name.
        _archive.GetEntry(normalizedEntry)?.Delete()
        _archive.CreateEntryFromFile(sourcePath, normalizedEntry, CompressionLevel.Optimal)
        _archiveChanged = True
    End Sub

    Public Sub AddOrReplaceBytes(bytes() As Byte, entryName As String)
        ' Null or empty content is ignored: no entry is created or removed and the change flag
        ' stays false.
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return
        If String.IsNullOrWhiteSpace(entryName) Then Throw New InvalidOperationException("Brak nazwy entry w MYCC.")

        Dim normalizedEntry = NormalizeEntryName(entryName)
        _archive.GetEntry(normalizedEntry)?.Delete()

        Dim entry = _archive.CreateEntry(normalizedEntry, CompressionLevel.Optimal)
        ' In update mode an entry stream must be closed before another entry is opened, which the
        ' Using block ensures.
        Using stream = entry.Open()
            stream.Write(bytes, 0, bytes.Length)
        End Using
        _archiveChanged = True
    End Sub

    Public Sub DeleteEntry(entryName As String)
        If String.IsNullOrWhiteSpace(entryName) Then Return
        Dim entry = _archive.GetEntry(NormalizeEntryName(entryName))
        If entry IsNot Nothing Then
            entry.Delete()
            _archiveChanged = True
        End If
    End Sub

    Friend Sub WriteDataJson(Optional serializedJson As String = Nothing)
        _archive.GetEntry(LibraryRepository.DATA_FILE)?.Delete()

        Dim entry = _archive.CreateEntry(LibraryRepository.DATA_FILE, CompressionLevel.Optimal)
        Using writer As New StreamWriter(entry.Open())
            ' Without pre-serialized text, Items is serialized here with the same indented
            ' formatting the repository uses for its change check.
            writer.Write(If(serializedJson, JsonConvert.SerializeObject(Items, Formatting.Indented)))
        End Using
    End Sub

    Private Function NormalizeEntryName(entryName As String) As String
        ' Only backslashes and outer whitespace change; case and leading slashes are kept, so '
        ' dir\x.bin ' becomes 'dir/x.bin'.
        Return entryName.Replace("\"c, "/"c).Trim()
    End Function

End Class
