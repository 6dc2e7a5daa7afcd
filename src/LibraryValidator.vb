Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json

''' <summary>
''' Consistency check of a library archive. ERROR issues (unreadable archive or data.json, records
''' without a model path, duplicate records, missing model files) block saving in UpdateLibrary.
''' WARNING issues (missing drawing or preview file, children without a record) only concern
''' metadata, which RepairSafe can clear.
''' </summary>
Public NotInheritable Class LibraryValidator
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns as soon as the archive or data.json cannot be read; otherwise every record is
    ''' checked first, then every child reference, and all issues found are collected into one
    ''' result.
    ''' </summary>
    Public Shared Function Validate(libraryPath As String) As LibraryValidationResult
        Dim result As New LibraryValidationResult()
        ' No library file means nothing to check.
        If String.IsNullOrWhiteSpace(libraryPath) OrElse Not File.Exists(libraryPath) Then Return result

        Try
            ' ZipFile.Open throws InvalidDataException for a file that is not a zip archive, which
            ' becomes ARCHIVE_INVALID below; other I/O exceptions are not caught here.
            Using archive = ZipFile.Open(libraryPath, ZipArchiveMode.Read)
                Dim dataEntry = archive.GetEntry(LibraryRepository.DATA_FILE)
                If dataEntry Is Nothing Then
                    ' Without data.json there are no records to check, so no further issues are
                    ' reported.
                    result.AddError("DATA_MISSING", "Brak pliku data.json w bibliotece.")
                    Return result
                End If

                Dim items As List(Of LibraryItem)
                Try
                    Using reader As New StreamReader(dataEntry.Open())
                        ' A data.json holding the JSON literal null deserializes to Nothing and is
                        ' treated as an empty list, which yields no issues.
                        items = If(JsonConvert.DeserializeObject(Of List(Of LibraryItem))(reader.ReadToEnd()), New List(Of LibraryItem)())
                    End Using
                Catch ex As JsonException
                    result.AddError("DATA_INVALID", "Nie można odczytać data.json: " & ex.Message)
                    Return result
                End Try

                ' Model paths are compared ignoring case, so Parts\A.ipt and parts\a.ipt count as
                ' the same record.
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each item In items
                    If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.ModelPath) Then
                        result.AddError("MODEL_PATH_EMPTY", "Wpis biblioteki nie ma ścieżki modelu.")
                        Continue For
                    End If
                    ' Only the first occurrence of a model path is checked for files; each later
                    ' duplicate gets one DUPLICATE_ENTRY error and nothing else.
                    If Not seen.Add(item.ModelPath) Then
                        result.AddError("DUPLICATE_ENTRY", "Wpis występuje w data.json więcej niż raz.", item.ModelPath)
                        Continue For
                    End If
                    ' A missing model is an error, but the drawing and preview of the same record
                    ' are still checked.
                    If Not EntryExists(archive, item.ModelPath) Then
                        result.AddError("MODEL_MISSING", "Brak pliku modelu w bibliotece.", item.ModelPath)
                    End If
                    If Not String.IsNullOrWhiteSpace(item.DrawingPath) AndAlso Not EntryExists(archive, item.DrawingPath) Then
                        result.AddWarning("DRAWING_MISSING", "Brak pliku rysunku: " & item.DrawingPath, item.ModelPath)
                    End If
                    If Not String.IsNullOrWhiteSpace(item.PreviewPath) AndAlso Not EntryExists(archive, item.PreviewPath) Then
                        result.AddWarning("PREVIEW_MISSING", "Brak pliku miniatury: " & item.PreviewPath, item.ModelPath)
                    End If
                Next

                ' The set holds every non-empty model path, duplicates included, so a child is
                ' flagged only when no record at all carries its path, ignoring case.
                Dim known As New HashSet(Of String)(items.Where(Function(i) i IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(i.ModelPath)).Select(Function(i) i.ModelPath), StringComparer.OrdinalIgnoreCase)
                ' Children are checked on every non-null record, including duplicates, so a
                ' duplicate's unknown children are reported again under its model path; empty
                ' child entries are skipped.
                For Each item In items.Where(Function(i) i IsNot Nothing AndAlso i.Children IsNot Nothing)
                    For Each child In item.Children.Where(Function(c) Not String.IsNullOrWhiteSpace(c) AndAlso Not known.Contains(c))
                        result.AddWarning("CHILD_MISSING", "Komponent bez wpisu w data.json: " & child, item.ModelPath)
                    Next
                Next
            End Using
        Catch ex As InvalidDataException
            result.AddError("ARCHIVE_INVALID", "Plik biblioteki nie jest poprawnym archiwum MYCC: " & ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Clears what the warnings point at: drawing and preview paths to missing files and child
    ''' references without a record. Files and records are never deleted. Returns the number of
    ''' metadata changes.
    ''' </summary>
    Public Shared Function RepairSafe(libraryPath As String) As Integer
        ' Each cleared drawing or preview path and each removed child counts as one change, e.g. a
        ' record with a missing drawing and two unknown children adds 3.
        Dim changes As Integer = 0
        ' The callback only edits ctx.Items in place; reading the archive and writing the records
        ' back are left to UpdateLibrary.
        LibraryRepository.UpdateLibrary(libraryPath,
            Sub(ctx)
                ' Built before any edits; the loop never changes model paths, so the set stays
                ' accurate while children are removed.
                Dim known As New HashSet(Of String)(ctx.Items.Where(Function(i) i IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(i.ModelPath)).Select(Function(i) i.ModelPath), StringComparer.OrdinalIgnoreCase)
                For Each item In ctx.Items.Where(Function(i) i IsNot Nothing)
                    If Not String.IsNullOrWhiteSpace(item.DrawingPath) AndAlso Not EntryExists(ctx.Archive, item.DrawingPath) Then
                        item.DrawingPath = Nothing
                        changes += 1
                    End If
                    If Not String.IsNullOrWhiteSpace(item.PreviewPath) AndAlso Not EntryExists(ctx.Archive, item.PreviewPath) Then
                        item.PreviewPath = Nothing
                        changes += 1
                    End If
                    If item.Children IsNot Nothing Then
                        ' RemoveAll returns how many children it removed, which is added straight
                        ' to the count; empty child entries are kept.
                        changes += item.Children.RemoveAll(Function(c) Not String.IsNullOrWhiteSpace(c) AndAlso Not known.Contains(c))
                    End If
                Next
            End Sub)
        ' Reached only after UpdateLibrary returns; if it throws, the exception propagates and no
        ' count is returned.
        Return changes
    End Function

    Private Shared Function EntryExists(archive As ZipArchive, entryName As String) As Boolean
        ' Entry names use forward slashes; paths written with backslashes are matched too.
        Return archive.GetEntry(entryName) IsNot Nothing OrElse archive.GetEntry(entryName.Replace("\"c, "/"c)) IsNot Nothing
    End Function
End Class
