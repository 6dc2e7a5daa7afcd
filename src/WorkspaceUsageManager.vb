' Records which Inventor process uses which project workspace through empty marker files named
' "{pid}_{key}.lock" in a per-user local application data folder, where key is the normalized
' workspace path. Registering deletes this process's earlier markers and writes one for the active
' design project. IsWorkspaceConflicted first re-registers if the active workspace changed, then
' returns True when another live process named Inventor holds a marker with the same key. Markers
' of exited or non-Inventor processes are deleted during registration and checks, so Unregister is
' optional. All state is shared across the process.
Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions

Public NotInheritable Class WorkspaceUsageManager
    Private Shared ReadOnly LockDir As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                     "TELDENEX", "WorkspaceLocks")

    ''' <summary>
    ''' Every marker this process writes or deletes starts with this id, which keeps each process to
    ''' its own files.
    ''' </summary>
    Private Shared ReadOnly Pid As Integer = Process.GetCurrentProcess().Id
    ''' <summary>
    ''' SyncCurrent compares the active workspace with this key to decide whether markers must be
    ''' rewritten; Nothing means nothing is registered.
    ''' </summary>
    Private Shared _currentKey As String   ' aktualnie zarejestrowany workspace (jako klucz)

    ''' <summary>
    ''' All members are Shared, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ' --- Normalizacja ścieżki na bezpieczną nazwę pliku ---
    Private Shared Function NormalizePath(path As String) As String
        If String.IsNullOrWhiteSpace(path) Then Return String.Empty
        ' Example: "C:\Work\Proj\" becomes "c:\work\proj" and then "c__work_proj". Trailing
        ' separators are dropped, so "C:\Work" and "C:\Work\" share a key, and every non a-z0-9
        ' character, including non-ASCII letters, becomes an underscore.
        Dim s = path.Trim().TrimEnd("\"c, "/"c).ToLowerInvariant()
        s = Regex.Replace(s, "[^a-z0-9]", "_")
        Return s
    End Function
    ' ====== Publiczne API ======

    ''' <summary>
    ''' Rejestruje lock dla aktualnego DesignProject i czyści stare locki z tego PID.
    ''' </summary>
    Public Shared Sub RegisterCurrentWorkspace(app As Inventor.Application)
        ' Dead markers are cleared before any early return, so cleanup happens even when no
        ' project is active.
        CleanupDeadLocks()

        Dim dp As Inventor.DesignProject = Nothing
        Try
            dp = app.DesignProjectManager.ActiveDesignProject
        Catch
            Return
        End Try
        If dp Is Nothing Then Return

        Dim wsPath As String = dp.WorkspacePath
        If String.IsNullOrWhiteSpace(wsPath) Then Return

        Dim key = NormalizePath(wsPath)
        ' A path made only of separators trims down to empty and is not registered.
        If key = "" Then Return

        If Not Directory.Exists(LockDir) Then
            Directory.CreateDirectory(LockDir)
        End If

        ' Usuń stare locki tego samego PID, inna ścieżka
        For Each old In Directory.GetFiles(LockDir, Pid.ToString() & "_*.lock")
            Try
                File.Delete(old)
            Catch
            End Try
        Next

        ' A failure to create the marker is swallowed, and _currentKey is set regardless.
        Dim lockPath = Path.Combine(LockDir, $"{Pid}_{key}.lock")
        Try
            Using fs = File.Create(lockPath)
            End Using
        Catch
        End Try

        _currentKey = key
    End Sub

    ''' <summary>
    ''' Jawne odnotowanie wyrejestrowania (np. przy zamykaniu Addina).
    ''' Możesz również się obyć bez tego - same stale locki sprzątamy przy Register/IsConflicted.
    ''' </summary>
    Public Shared Sub Unregister()
        If Not Directory.Exists(LockDir) Then Return

        ' Only this process's markers are removed; other processes' markers are left alone.
        For Each f In Directory.GetFiles(LockDir, Pid.ToString() & "_*.lock")
            Try
                File.Delete(f)
            Catch
            End Try
        Next

        _currentKey = Nothing
    End Sub

    Private Shared Sub SyncCurrent(app As Inventor.Application)
        Dim dp As Inventor.DesignProject = Nothing
        Try
            dp = app.DesignProjectManager.ActiveDesignProject
        Catch
            Return
        End Try
        If dp Is Nothing Then Return

        Dim wsPath As String = dp.WorkspacePath
        If String.IsNullOrWhiteSpace(wsPath) Then Return

        Dim key = NormalizePath(wsPath)
        If key = "" Then Return

        ' Re-registers only when the key differs; on the first call _currentKey is Nothing, which
        ' never equals a non-empty key, so registration happens.
        If key = _currentKey Then Return

        RegisterCurrentWorkspace(app)
    End Sub

    ''' <summary>
    ''' Czy bieżący aktywny DesignProject jest używany przez INNĄ aktywną instancję Inventora?
    ''' Stare locki (dla nieistniejących procesów) są usuwane.
    ''' </summary>
    Public Shared Function IsWorkspaceConflicted(app As Inventor.Application) As Boolean
        ' Syncing first makes this process's own marker match the active workspace before other
        ' markers are inspected.
        SyncCurrent(app)
        Dim dp As Inventor.DesignProject = Nothing
        Try
            dp = app.DesignProjectManager.ActiveDesignProject
        Catch
            Return False
        End Try
        If dp Is Nothing Then Return False

        Dim wsPath As String = dp.WorkspacePath
        If String.IsNullOrWhiteSpace(wsPath) Then Return False

        Dim key = NormalizePath(wsPath)
        If key = "" Then Return False

        If Not Directory.Exists(LockDir) Then Return False

        ' Patrzymy tylko na locki tej samej ścieżki – niezależnie od PID
        For Each lock As String In Directory.GetFiles(LockDir, "*_" & key & ".lock")
            Dim fileName = Path.GetFileNameWithoutExtension(lock) ' "{pid}_{key}"
            Dim underscore = fileName.IndexOf("_"c)
            ' The text before the first underscore is the process id; keys may contain
            ' underscores, but ids cannot. A file with no underscore, or one at the start, is
            ' skipped here, not deleted.
            If underscore <= 0 Then Continue For

            Dim pidStr = fileName.Substring(0, underscore)
            Dim lockPid As Integer
            If Not Integer.TryParse(pidStr, lockPid) Then Continue For

            ' Nasza własna sesja – ignorujemy
            If lockPid = Pid Then Continue For

            ' Sprawdź czy istnieje proces Inventor o tym PID
            Dim isAlive As Boolean = False
            ' GetProcessById throws when no process has that id, which counts as dead. An id
            ' reused by a process not named Inventor also counts as dead.
            Try
                Using p = Process.GetProcessById(lockPid)
                    isAlive = Not p.HasExited AndAlso p.ProcessName.Equals("Inventor", StringComparison.OrdinalIgnoreCase)
                End Using
            Catch
                isAlive = False
            End Try

            ' A dead marker is deleted and the scan continues; the first live foreign holder ends
            ' it with True.
            If Not isAlive Then
                ' Stary martwy lock – sprzątamy
                Try
                    File.Delete(lock)
                Catch
                End Try
                Continue For
            End If

            ' Żywa, inna sesja trzyma tę samą ścieżkę → kolizja
            Return True
        Next

        Return False
    End Function

    ' ====== Prywatne pomoce ======

    Private Shared Sub CleanupDeadLocks()
        ' Scans markers for every key, not just the active one. This process's own marker survives
        ' only while this process is named Inventor.
        If Not Directory.Exists(LockDir) Then Return

        For Each lock As String In Directory.GetFiles(LockDir, "*.lock")
            Dim fileName = Path.GetFileNameWithoutExtension(lock) ' "{pid}_{key}"
            Dim underscore = fileName.IndexOf("_"c)
            ' Malformed names are deleted here, unlike in IsWorkspaceConflicted, which only skips
            ' them.
            If underscore <= 0 Then
                Try
                    File.Delete(lock)
                Catch
                End Try
                Continue For
            End If

            Dim pidStr = fileName.Substring(0, underscore)
            Dim lockPid As Integer
            If Not Integer.TryParse(pidStr, lockPid) Then
                Try
                    File.Delete(lock)
                Catch
                End Try
                Continue For
            End If

            Dim alive As Boolean = False
            Try
                Using p = Process.GetProcessById(lockPid)
                    alive = Not p.HasExited AndAlso p.ProcessName.Equals("Inventor", StringComparison.OrdinalIgnoreCase)
                End Using
            Catch
                alive = False
            End Try

            If Not alive Then
                Try
                    File.Delete(lock)
                Catch
                End Try
            End If
        Next
    End Sub
End Class
