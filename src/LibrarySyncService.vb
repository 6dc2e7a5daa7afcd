' Keeps a local library file in step with a remote copy described by a JSON manifest that carries
' a SHA-256 digest and an optional size. CheckForUpdate fetches the manifest into a temporary file
' and compares its hash with the local file's hash, at most once per calendar day unless forced.
' PromptForUpdateIfNeeded runs that check, asks the user, and hands over to SyncNow, which wraps
' SyncFromRemote in message boxes. SyncFromRemote fetches the manifest and the library, verifies
' them, and swaps the file in through ReplaceLocalLibrary. Every source goes through
' DownloadOrCopy, so it may be a local or UNC path, a file URI, or an http/https URL, and both the
' check and the sync record the date and the remote hash in application settings.
Imports System.IO
Imports System.Net
Imports System.Windows

Public NotInheritable Class LibrarySyncService
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only the two remote settings are checked here; blank local path settings surface later, when
    ''' GetLocalLibraryPath throws.
    ''' </summary>
    Public Shared Function IsConfigured() As Boolean
        Return Not String.IsNullOrWhiteSpace(My.Settings.ROBO_LIBRARY_REMOTE_FILE) AndAlso
               Not String.IsNullOrWhiteSpace(My.Settings.ROBO_LIBRARY_REMOTE_MANIFEST)
    End Function

    ''' <summary>
    ''' Returns True only when a sync ran and succeeded. A skipped same-day check has Success True
    ''' but UpdateAvailable False, so it also returns False, as do a failed check (whose message is
    ''' not shown), no update, or a declined prompt.
    ''' </summary>
    Public Shared Function PromptForUpdateIfNeeded(Optional owner As Window = Nothing) As Boolean
        If Not IsConfigured() Then Return False

        ' A non-forced check means a second call on the same day returns a skipped result without
        ' fetching anything.
        Dim checkResult = CheckForUpdate(False)
        If checkResult Is Nothing OrElse Not checkResult.Success OrElse Not checkResult.UpdateAvailable Then
            Return False
        End If

        Dim message = "Dostępna jest nowsza wersja biblioteki ROBO LIBRARY." & vbCrLf & vbCrLf &
                      "Pobrać i podmienić lokalną bibliotekę teraz?"
        Dim answer As MessageBoxResult
        If owner IsNot Nothing Then
            answer = MessageBox.Show(owner, message, "ROBO LIBRARY - synchronizacja", MessageBoxButton.YesNo, MessageBoxImage.Question)
        Else
            answer = MessageBox.Show(message, "ROBO LIBRARY - synchronizacja", MessageBoxButton.YesNo, MessageBoxImage.Question)
        End If
        ' Any answer other than Yes, including closing the dialog, ends here without syncing.
        If answer <> MessageBoxResult.Yes Then Return False

        ' SyncNow fetches the manifest again rather than reusing checkResult.Manifest, and reports
        ' the outcome in a message box.
        Return SyncNow(owner, True)
    End Function

    ''' <summary>
    ''' Any exception from downloading, reading the manifest, hashing or the local path settings is
    ''' caught and returned as Success False with the exception's message.
    ''' </summary>
    Public Shared Function CheckForUpdate(force As Boolean) As LibrarySyncCheckResult
        Dim result As New LibrarySyncCheckResult With {.Success = False}
        If Not IsConfigured() Then
            result.Message = "Synchronizacja biblioteki nie jest skonfigurowana."
            Return result
        End If

        If Not force Then
            Dim lastCheckValue = My.Settings.ROBO_LIBRARY_LAST_SYNC_CHECK
            Dim lastCheck As DateTime
            ' An empty stored value, one that fails to parse, or a date from an earlier day falls
            ' through to a real check.
            If DateTime.TryParse(lastCheckValue, lastCheck) AndAlso lastCheck.Date = DateTime.Today Then
                result.Success = True
                result.SkippedBecauseCheckedToday = True
                result.Message = "Biblioteka była już sprawdzana dzisiaj."
                Return result
            End If
        End If

        ' The GUID in the name keeps concurrent checks from overwriting each other's temporary
        ' manifest.
        Dim tempManifest = Path.Combine(Path.GetTempPath(), "robo_library_manifest_" & Guid.NewGuid().ToString("N") & ".json")
        Try
            DownloadOrCopy(My.Settings.ROBO_LIBRARY_REMOTE_MANIFEST, tempManifest, ".json", "Adres manifestu")

            Dim manifest = LibraryManifestService.ReadManifestFile(tempManifest)
            If manifest Is Nothing OrElse String.IsNullOrWhiteSpace(manifest.Sha256) Then
                Throw New InvalidDataException("Manifest nie zawiera SHA256.")
            End If

            Dim localLibraryPath = GetLocalLibraryPath()
            ' An absent local file is hashed as an empty string instead of throwing.
            Dim localHash As String = ""
            If File.Exists(localLibraryPath) Then
                localHash = LibraryManifestService.ComputeSha256(localLibraryPath)
            End If

            Dim remoteHash = LibraryManifestService.NormalizeSha(manifest.Sha256)
            ' The comparison ignores case because the local digest is not passed through
            ' NormalizeSha, while the remote one is.
            Dim updateAvailable = Not String.Equals(localHash, remoteHash, StringComparison.OrdinalIgnoreCase)

            ' Settings are written only after a completed comparison, so a failed check is retried
            ' on the next call. The yyyy-MM-dd form is what the TryParse above reads back.
            My.Settings.ROBO_LIBRARY_LAST_SYNC_CHECK = DateTime.Today.ToString("yyyy-MM-dd")
            My.Settings.ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH = remoteHash
            My.Settings.Save()

            result.Success = True
            result.Manifest = manifest
            result.LocalHash = localHash
            result.UpdateAvailable = updateAvailable
            result.Message = If(updateAvailable, "Dostępna aktualizacja biblioteki.", "Biblioteka jest aktualna.")
            Return result
        Catch ex As Exception
            result.Message = ex.Message
            Return result
        Finally
            ' Deletion errors are swallowed so that cleanup cannot replace the result being
            ' returned.
            Try
                If File.Exists(tempManifest) Then File.Delete(tempManifest)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Never throws: failures become False. With showMessages False, only the Boolean reports the
    ''' outcome.
    ''' </summary>
    Public Shared Function SyncNow(Optional owner As Window = Nothing, Optional showMessages As Boolean = True) As Boolean
        If Not IsConfigured() Then
            ShowInfo(owner, "Synchronizacja biblioteki nie jest skonfigurowana.", showMessages)
            Return False
        End If

        Try
            SyncFromRemote()
            ShowInfo(owner, "Biblioteka została zsynchronizowana.", showMessages)
            Return True
        Catch ex As Exception
            ShowError(owner, "Nie udało się zsynchronizować biblioteki:" & vbCrLf & ex.Message, showMessages)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The download, check and swap of SyncNow, without its messages (no window needed); any
    ''' failure throws.
    ''' </summary>
    Friend Shared Sub SyncFromRemote()
        ' The manifest goes to the temp folder, but the new library is placed beside the local
        ' file. For example, lib.mycc becomes lib_new.mycc, so the later replace or move happens
        ' within the same folder.
        Dim tempManifest = Path.Combine(Path.GetTempPath(), "robo_library_manifest_" & Guid.NewGuid().ToString("N") & ".json")
        Dim tempLibrary As String = Nothing
        Try
            Dim localLibraryPath = GetLocalLibraryPath()
            Dim destinationDir = Path.GetDirectoryName(localLibraryPath)
            Directory.CreateDirectory(destinationDir)

            tempLibrary = Path.Combine(destinationDir, Path.GetFileNameWithoutExtension(localLibraryPath) & "_new" & Path.GetExtension(localLibraryPath))

            DownloadOrCopy(My.Settings.ROBO_LIBRARY_REMOTE_MANIFEST, tempManifest, ".json", "Adres manifestu")
            Dim manifest = LibraryManifestService.ReadManifestFile(tempManifest)

            DownloadOrCopy(My.Settings.ROBO_LIBRARY_REMOTE_FILE, tempLibrary, ".mycc", "Adres MYCC")

            ' Both checks run before the local file is touched. A mismatch throws, the Finally
            ' deletes the download, and the current library stays as it was.
            Dim downloadedHash = LibraryManifestService.ComputeSha256(tempLibrary)
            Dim expectedHash = LibraryManifestService.NormalizeSha(manifest.Sha256)
            If Not String.Equals(downloadedHash, expectedHash, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Pobrany plik MYCC ma inny SHA256 niż manifest.")
            End If

            ' The size check is optional: a SizeBytes of zero or less skips it.
            If manifest.SizeBytes > 0 Then
                Dim downloadedFile As New FileInfo(tempLibrary)
                If downloadedFile.Length <> manifest.SizeBytes Then
                    Throw New InvalidDataException("Pobrany plik MYCC ma inny rozmiar niż manifest.")
                End If
            End If

            ReplaceLocalLibrary(localLibraryPath, tempLibrary)

            ' These are the same settings CheckForUpdate writes, so a later non-forced check on
            ' the same day is skipped.
            My.Settings.ROBO_LIBRARY_LAST_SYNC_CHECK = DateTime.Today.ToString("yyyy-MM-dd")
            My.Settings.ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH = expectedHash
            My.Settings.Save()
        Finally
            ' There is no Catch, so a failure still propagates after cleanup. After a successful
            ' swap, the _new file has already been moved, so there is nothing left to delete.
            Try
                If tempManifest IsNot Nothing AndAlso File.Exists(tempManifest) Then File.Delete(tempManifest)
            Catch
            End Try
            Try
                If tempLibrary IsNot Nothing AndAlso File.Exists(tempLibrary) Then File.Delete(tempLibrary)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Both settings must be non-blank; joining them is left to LibraryBootstrap.BuildLibraryPath.
    ''' </summary>
    Private Shared Function GetLocalLibraryPath() As String
        Dim libraryPath = My.Settings.ROBO_LIBRARY_PATH
        Dim libraryFileName = My.Settings.ROBO_LIBRARY_FILE_NAME
        If String.IsNullOrWhiteSpace(libraryPath) OrElse String.IsNullOrWhiteSpace(libraryFileName) Then
            Throw New InvalidOperationException("Nie ustawiono lokalnej biblioteki ROBO LIBRARY.")
        End If
        Return LibraryBootstrap.BuildLibraryPath(libraryPath, libraryFileName)
    End Function

    ''' <summary>
    ''' A local path is tried first, then an absolute http/https URL; anything else is rejected. The
    ''' file extension is enforced only for local sources. An existing target is deleted first so a
    ''' file left by an earlier failed run is not read as fresh content.
    ''' </summary>
    Private Shared Sub DownloadOrCopy(source As String, targetPath As String, requiredExtension As String, label As String)
        If String.IsNullOrWhiteSpace(source) Then
            Throw New InvalidOperationException("Brak adresu źródłowego: " & label)
        End If

        Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
        If File.Exists(targetPath) Then File.Delete(targetPath)

        ' Environment variables are expanded, so a value such as %USERPROFILE%\lib\x.mycc becomes
        ' a full path.
        Dim normalized = Environment.ExpandEnvironmentVariables(source.Trim())
        Dim localSource = ResolveLocalSourcePath(normalized)
        If Not String.IsNullOrWhiteSpace(localSource) Then
            ValidateExistingSourceFile(localSource, requiredExtension, label)
            File.Copy(localSource, targetPath, True)
            Return
        End If

        Dim sourceUri As Uri = Nothing
        If Not Uri.TryCreate(normalized, UriKind.Absolute, sourceUri) Then
            Throw New InvalidOperationException("Nieprawidłowy adres źródłowy dla pola: " & label & vbCrLf & normalized)
        End If
        If Not String.Equals(sourceUri.Scheme, "http", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(sourceUri.Scheme, "https", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Nieobsługiwany typ adresu dla pola: " & label & vbCrLf & normalized)
        End If

        ' This sets the process-wide protocol to TLS 1.2 before each download.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Using client As New WebClient()
            client.DownloadFile(normalized, targetPath)
        End Using
    End Sub

    ''' <summary>
    ''' Returns a full local path, or Nothing to mean "treat the value as a URL". File URIs, which
    ''' include strings such as C:\x.mycc, resolve through LocalPath, while http/https return
    ''' Nothing.
    ''' </summary>
    Private Shared Function ResolveLocalSourcePath(source As String) As String
        If String.IsNullOrWhiteSpace(source) Then Return Nothing

        Dim sourceUri As Uri = Nothing
        If Uri.TryCreate(source, UriKind.Absolute, sourceUri) Then
            If sourceUri.IsFile Then
                Return sourceUri.LocalPath
            End If

            If String.Equals(sourceUri.Scheme, "http", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(sourceUri.Scheme, "https", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
        End If

        ' UNC and rooted paths are returned even when they do not exist, so
        ' ValidateExistingSourceFile reports "not found" instead of "invalid address".
        If source.StartsWith("\\", StringComparison.OrdinalIgnoreCase) OrElse Path.IsPathRooted(source) Then
            Return Path.GetFullPath(source)
        End If

        ' A relative path is accepted only if it exists now, resolved against the current
        ' directory.
        If File.Exists(source) OrElse Directory.Exists(source) Then
            Return Path.GetFullPath(source)
        End If

        Return Nothing
    End Function

    Private Shared Sub ValidateExistingSourceFile(filePath As String, requiredExtension As String, label As String)
        ' The folder test comes first so that a folder gets its own message instead of the "not
        ' found" one.
        If Directory.Exists(filePath) Then
            Throw New InvalidOperationException(label & " wskazuje folder, a wymagana jest pełna ścieżka pliku " & requiredExtension & "." & vbCrLf & "Podano: " & filePath)
        End If

        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException(label & ": nie znaleziono pliku.", filePath)
        End If

        If Not String.Equals(Path.GetExtension(filePath), requiredExtension, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(label & " musi wskazywać plik " & requiredExtension & "." & vbCrLf & "Podano: " & filePath)
        End If
    End Sub

    Private Shared Sub ReplaceLocalLibrary(localPath As String, newPath As String)
        If String.IsNullOrWhiteSpace(localPath) Then Throw New InvalidOperationException("Brak ścieżki lokalnej biblioteki.")
        If String.IsNullOrWhiteSpace(newPath) OrElse Not File.Exists(newPath) Then
            Throw New FileNotFoundException("Nie znaleziono pobranej biblioteki MYCC.", newPath)
        End If

        Dim localDir = Path.GetDirectoryName(localPath)
        If String.IsNullOrWhiteSpace(localDir) Then
            Throw New InvalidOperationException("Nieprawidłowa ścieżka lokalnej biblioteki: " & localPath)
        End If
        Directory.CreateDirectory(localDir)

        ' The timestamp gives each sync its own backup, for example
        ' lib_old_<yyyyMMdd_HHmmss>.mycc, so backups pile up beside the library.
        Dim backupPath = Path.Combine(localDir, Path.GetFileNameWithoutExtension(localPath) & "_old_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & Path.GetExtension(localPath))

        If File.Exists(localPath) Then
            Try
                ' File.Replace puts the new file in place of the local one and keeps the old one
                ' as the backup, with metadata merge errors ignored.
                File.Replace(newPath, localPath, backupPath, True)
            Catch
                Try
                    ' If a failed replace left no library but did leave a backup, the backup is
                    ' moved back first; the bare Throw then rethrows the original exception.
                    If Not File.Exists(localPath) AndAlso File.Exists(backupPath) Then
                        File.Move(backupPath, localPath)
                    End If
                Catch
                End Try
                Throw
            End Try
        Else
            ' On a first install there is nothing to replace, so the file is simply moved in and
            ' no backup is made.
            File.Move(newPath, localPath)
        End If
    End Sub

    ''' <summary>
    ''' Shows nothing when showMessages is False; the owner, when given, parents the dialog.
    ''' </summary>
    Private Shared Sub ShowInfo(owner As Window, message As String, showMessages As Boolean)
        If Not showMessages Then Return
        If owner IsNot Nothing Then
            MessageBox.Show(owner, message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show(message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    ''' <summary>
    ''' Same as ShowInfo, but with a warning icon.
    ''' </summary>
    Private Shared Sub ShowError(owner As Window, message As String, showMessages As Boolean)
        If Not showMessages Then Return
        If owner IsNot Nothing Then
            MessageBox.Show(owner, message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            MessageBox.Show(message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub
End Class

''' <summary>
''' Success with SkippedBecauseCheckedToday means no comparison ran. Manifest and LocalHash are
''' filled only after a real comparison.
''' </summary>
Public Class LibrarySyncCheckResult
    Public Property Success As Boolean
    Public Property UpdateAvailable As Boolean
    Public Property SkippedBecauseCheckedToday As Boolean
    Public Property Message As String
    Public Property Manifest As LibraryManifest
    Public Property LocalHash As String
End Class
