Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Snapshot handed to the optional progress callback. Percent runs from 0 to 100 and carries no
''' meaning while IsIndeterminate is True.
''' </summary>
Public Class LibraryMigrationProgress
    Public Property Message As String
    Public Property Percent As Integer
    Public Property IsIndeterminate As Boolean
End Class

''' <summary>
''' Success stays False on every early return. BackupPath is filled once the library is found, so it
''' is set even when the migration later fails.
''' </summary>
Public Class LibraryMigrationResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property BackupPath As String
    Public Property MigratedFiles As Integer
End Class

''' <summary>
''' Brings every Inventor file of a library to the running Inventor version: backs the library up,
''' unpacks it, opens and saves each file (parts, then assemblies, then drawings and presentations,
''' so references are current when their users are saved) and packs the saved files back. When any
''' file fails, the library is left as it was.
''' </summary>
Public NotInheritable Class LibraryMigrationService
    Private Sub New()
    End Sub

    Public Shared Function MigrateLibraryToCurrentInventor(libraryPath As String,
                                                           app As Inventor.Application,
                                                           Optional progress As Action(Of LibraryMigrationProgress) = Nothing) As LibraryMigrationResult
        Dim result As New LibraryMigrationResult()
        ' A missing library returns at once: no backup is made and no progress is reported.
        If String.IsNullOrWhiteSpace(libraryPath) OrElse Not File.Exists(libraryPath) Then
            result.Message = "Nie znaleziono biblioteki MYCC."
            Return result
        End If

        Dim report = Sub(message As String, percent As Integer, indeterminate As Boolean)
                         progress?.Invoke(New LibraryMigrationProgress With {.Message = message, .Percent = percent, .IsIndeterminate = indeterminate})
                     End Sub

        report("Tworzenie kopii zapasowej biblioteki...", 0, True)
        ' The backup sits beside the library, e.g. "parts.mycc" gives
        ' "parts_backup_<yyyyMMdd_HHmmss>.mycc".
        Dim backupBase = Path.Combine(Path.GetDirectoryName(libraryPath), Path.GetFileNameWithoutExtension(libraryPath) & "_backup_" & DateTime.Now.ToString("yyyyMMdd_HHmmss"))
        result.BackupPath = backupBase & Path.GetExtension(libraryPath)
        ' A second migration within the same second gets "_2", "_3"... instead of failing.
        Dim n As Integer = 2
        While File.Exists(result.BackupPath)
            result.BackupPath = backupBase & "_" & n.ToString() & Path.GetExtension(libraryPath)
            n += 1
        End While
        ' The copy runs outside the Try, so if it throws, the exception leaves the method before
        ' any temporary folder exists.
        File.Copy(libraryPath, result.BackupPath, False)

        ' A new GUID-named folder is used on each run, so two runs never share unpacked files. The
        ' Finally below removes it.
        Dim workFolder = Path.Combine(Path.GetTempPath(), "robo_library_migration_" & Guid.NewGuid().ToString("N"))
        Try
            report("Rozpakowywanie biblioteki...", 0, True)
            ' The .mycc file is unpacked as a ZIP archive.
            ZipFile.ExtractToDirectory(libraryPath, workFolder)

            ' The array is both the filter and the sort key: its index puts .ipt (0) before .iam
            ' (1), then .idw and .ipn. ThenBy on the path keeps the order the same from run to
            ' run.
            Dim order = {".ipt", ".iam", ".idw", ".ipn"}
            Dim files = Directory.GetFiles(workFolder, "*.*", SearchOption.AllDirectories).
                Where(Function(f) order.Contains(Path.GetExtension(f).ToLowerInvariant())).
                OrderBy(Function(f) Array.IndexOf(order, Path.GetExtension(f).ToLowerInvariant())).
                ThenBy(Function(f) f, StringComparer.OrdinalIgnoreCase).ToList()

            Dim failures As New List(Of String)()
            For i = 0 To files.Count - 1
                ' Entry name relative to the work folder with "/" separators, e.g.
                ' "<work>\parts\a.ipt" gives "parts/a.ipt". It is used only in messages.
                Dim entryName = files(i).Substring(workFolder.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).Replace("\"c, "/"c)
                ' Percent counts the files already finished: with 4 files, the third (i = 2)
                ' reports 50.
                report("Migracja " & (i + 1).ToString() & "/" & files.Count.ToString() & ": " & entryName, CInt(100.0 * i / Math.Max(1, files.Count)), False)
                Dim doc As Inventor.Document = Nothing
                Try
                    ' The file is opened without a window, and Save writes it in the running
                    ' Inventor's format.
                    doc = app.Documents.Open(files(i), False)
                    doc.Save()
                Catch ex As Exception
                    failures.Add(entryName & ": " & ex.Message)
                Finally
                    Try
                        ' Closed with SkipSave True, because the file was just saved. A failed
                        ' close is swallowed so the next file is still processed.
                        If doc IsNot Nothing Then doc.Close(True)
                    Catch
                    End Try
                End Try
            Next

            ' One failure is enough to skip packing, so the library is never left partly migrated.
            ' The message lists at most ten failures, but the count is the total.
            If failures.Count > 0 Then
                result.Message = "Migracja przerwana, biblioteka nie została zmieniona. Nie udało się zapisać " & failures.Count.ToString() & " plików:" & vbCrLf &
                                 String.Join(vbCrLf, failures.Take(10))
                Return result
            End If

            report("Pakowanie biblioteki...", 100, True)
            LibraryRepository.UpdateLibrary(libraryPath,
                Sub(ctx)
                    For Each f In files
                        ' Each saved file is written back under its path relative to the work
                        ' folder. Only files of the four migrated types are passed in.
                        ctx.AddOrReplaceFile(f, f.Substring(workFolder.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
                    Next
                End Sub)

            result.Success = True
            result.MigratedFiles = files.Count
            result.Message = "Zmigrowano plików: " & files.Count.ToString() & vbCrLf & "Kopia zapasowa: " & result.BackupPath
            Return result
        Finally
            Try
                ' The work folder is removed on every exit, including failure returns and
                ' exceptions. Delete errors are ignored so they cannot hide the result.
                If Directory.Exists(workFolder) Then Directory.Delete(workFolder, True)
            Catch
            End Try
        End Try
    End Function
End Class
