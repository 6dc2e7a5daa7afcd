' Reads a library stored as a zip whose data entry holds the JSON item list, and rewrites it as
' one transaction. UpdateLibrary copies the library to a uniquely named temp file beside it, or
' creates an empty one there, hands an edit context to the caller's action, and writes the data
' entry only if something changed. The copy is then validated and swapped in through
' ReplaceOriginal, which keeps a backup during the swap. The temp file is deleted in every
' outcome, so the original is untouched unless validation passes.
Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json

Public NotInheritable Class LibraryRepository
    Public Const DATA_FILE As String = "data.json"

    Private Sub New()
    End Sub

    Public Shared Function ReadItems(libraryPath As String) As List(Of LibraryItem)
        ' A blank or missing path yields an empty list instead of an error, the same as a library
        ' that does not exist yet.
        If String.IsNullOrWhiteSpace(libraryPath) OrElse Not File.Exists(libraryPath) Then Return New List(Of LibraryItem)()

        Using archive = ZipFile.Open(libraryPath, ZipArchiveMode.Read)
            Return ReadItemsFromArchive(archive)
        End Using
    End Function

    Public Shared Sub UpdateLibrary(libraryPath As String, updateAction As Action(Of LibraryEditContext))
        If String.IsNullOrWhiteSpace(libraryPath) Then Throw New InvalidOperationException("Brak ścieżki biblioteki MYCC.")
        If updateAction Is Nothing Then Throw New ArgumentNullException(NameOf(updateAction))

        Dim libraryDirectory As String = Path.GetDirectoryName(libraryPath)
        If String.IsNullOrWhiteSpace(libraryDirectory) Then Throw New InvalidOperationException("Nieprawidłowa ścieżka biblioteki MYCC.")
        ' Creating the folder lets the first update produce a library in a directory that does not
        ' exist yet.
        Directory.CreateDirectory(libraryDirectory)

        ' The temp file lives in the library's own folder, so the final replace or move stays on
        ' one volume; the GUID in 'N' form keeps concurrent updates from sharing a temp name.
        Dim tempPath As String = Path.Combine(libraryDirectory, "." & Path.GetFileNameWithoutExtension(libraryPath) & "_" & Guid.NewGuid().ToString("N") & ".tmp")
        Dim backupPath As String = tempPath & ".bak"
        Dim hasChanges As Boolean = False

        Try
            If File.Exists(libraryPath) Then
                File.Copy(libraryPath, tempPath, True)
            Else
                CreateEmptyLibrary(tempPath)
            End If

            Using archive = ZipFile.Open(tempPath, ZipArchiveMode.Update)
                Dim items As List(Of LibraryItem) = ReadItemsFromArchive(archive)
                ' The list is serialized before the action runs, so edits made only to Items, with
                ' no entry changes, show up as a difference in JSON text.
                Dim originalJson As String = SerializeItems(items)
                Dim context As New LibraryEditContext(archive, items)

                updateAction(context)

                Dim modifiedJson As String = SerializeItems(context.Items)
                ' Ordinal comparison of two indented serializations, so any changed property or
                ' reordered item counts as a change.
                hasChanges = context.HasArchiveChanges OrElse Not String.Equals(originalJson, modifiedJson, StringComparison.Ordinal)

                ' Passing the already serialized text avoids a second serialization, and the write
                ' must happen before the archive is disposed.
                If hasChanges Then context.WriteDataJson(modifiedJson)
            End Using

            ' With no changes the Finally block deletes the temp copy and the library is not
            ' touched, nor created if it was missing.
            If Not hasChanges Then Return

            ' Validation reads the closed temp file; at most ten errors are formatted as 'Code
            ' [ModelPath]: Message', and throwing here leaves the original in place.
            Dim validation As LibraryValidationResult = LibraryValidator.Validate(tempPath)
            If validation IsNot Nothing AndAlso validation.HasErrors Then
                Dim preview As List(Of String) = validation.Issues.
                    Where(Function(i) String.Equals(i.Severity, "ERROR", StringComparison.OrdinalIgnoreCase)).
                    Take(10).
                    Select(Function(i) $"{i.Code}{If(String.IsNullOrWhiteSpace(i.ModelPath), "", " [" & i.ModelPath & "]")}: {i.Message}").
                    ToList()
                Throw New InvalidOperationException("Zapis biblioteki został przerwany, ponieważ po zmianach wykryto błędy spójności:" & vbCrLf & vbCrLf & String.Join(vbCrLf, preview))
            End If

            ReplaceOriginal(tempPath, libraryPath, backupPath)
        Finally
            ' Cleanup failures are swallowed so they cannot replace an exception thrown from the
            ' Try body.
            Try
                If File.Exists(tempPath) Then File.Delete(tempPath)
            Catch
            End Try
        End Try
    End Sub

    Private Shared Function SerializeItems(items As List(Of LibraryItem)) As String
        Return JsonConvert.SerializeObject(If(items, New List(Of LibraryItem)), Formatting.Indented)
    End Function

    Private Shared Function ReadItemsFromArchive(archive As ZipArchive) As List(Of LibraryItem)
        If archive Is Nothing Then Return New List(Of LibraryItem)()

        Dim entry = archive.GetEntry(DATA_FILE)
        ' A missing data entry, or JSON that deserializes to Nothing such as 'null', both yield an
        ' empty list.
        If entry Is Nothing Then Return New List(Of LibraryItem)()

        Using reader As New StreamReader(entry.Open())
            Dim json = reader.ReadToEnd()
            Dim result = JsonConvert.DeserializeObject(Of List(Of LibraryItem))(json)
            Return If(result, New List(Of LibraryItem)())
        End Using
    End Function

    Friend Shared Sub CreateEmptyLibrary(libraryPath As String)
        Using archive = ZipFile.Open(libraryPath, ZipArchiveMode.Create)
            Dim entry = archive.CreateEntry(DATA_FILE, CompressionLevel.Optimal)
            Using writer As New StreamWriter(entry.Open())
                ' An empty JSON array, so a new library reads back as an empty item list.
                writer.Write("[]")
            End Using
        End Using
    End Sub

    Private Shared Sub ReplaceOriginal(tempPath As String, libraryPath As String, backupPath As String)
        If File.Exists(backupPath) Then File.Delete(backupPath)

        If File.Exists(libraryPath) Then
            Try
                ' File.Replace puts the temp file in place and moves the old library to the backup
                ' path; the last argument ignores metadata merge errors.
                File.Replace(tempPath, libraryPath, backupPath, True)
                Try
                    If File.Exists(backupPath) Then File.Delete(backupPath)
                Catch
                End Try
            Catch
                Try
                    ' If the replace failed after the library was moved away, the backup is moved
                    ' back before the original exception is rethrown.
                    If Not File.Exists(libraryPath) AndAlso File.Exists(backupPath) Then File.Move(backupPath, libraryPath)
                Catch
                End Try
                Throw
            End Try
        Else
            ' With no existing library there is nothing to back up, so the temp file is simply
            ' moved into place.
            File.Move(tempPath, libraryPath)
        End If
    End Sub

End Class
