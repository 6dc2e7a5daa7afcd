''' <summary>
''' Writes timestamped diagnostic lines to text files under a ROBOLOG folder on the user's desktop,
''' grouped into per-feature subfolders. Path helpers build the target path and create the root and
''' subfolder on demand. The write routines append one UTF-8 line per call under a shared lock and
''' swallow any exception. The "If" variants gate each write on a feature flag, and the Func
''' overloads also skip building the text when the gate is closed. SafeName, OccFullPath and
''' BodyKeySafe turn Inventor objects into readable strings for log messages, and ClearLogFile
''' deletes an existing log without creating any folders.
''' </summary>
Public Module RoboLog

    ''' <summary>
    ''' Used whenever a caller passes a null, empty or whitespace-only subfolder, both when writing
    ''' and when clearing.
    ''' </summary>
    Private Const DEFAULT_LOG_FOLDER As String = "_OGOLNE"
    ''' <summary>
    ''' One lock shared by every append and by the delete in ClearLogFile, so callers in this
    ''' process never interleave their writes.
    ''' </summary>
    Private ReadOnly _lockObj As New Object

    ''' <summary>
    ''' Master switch: the file "If" routines and ClearLogFile act when either this or their own
    ''' flag is True, while LogLineIf and LogSepIf check only their own flag.
    ''' </summary>
    Private LOGUJ As Boolean = False

    ''' <summary>
    ''' Each feature flag copies LOGUJ once, when the module initializes. Changing LOGUJ later does
    ''' not change these values, but each flag can still be set on its own at runtime.
    ''' </summary>
    Public ENABLE_ASSOC_COPY_LOG As Boolean = LOGUJ
    Public ENABLE_NONASSOC_COPY_LOG As Boolean = LOGUJ
    Public ENABLE_CC_PICKER_LOG As Boolean = LOGUJ
    Public ENABLE_JOIN_FILE_LOG As Boolean = LOGUJ
    Public DEBUG_JOINMODE As Boolean = LOGUJ
    Public ENABLE_THUMBNAIL_LOG As Boolean = LOGUJ
    Public ENABLE_ROBOCLEANER_LOG As Boolean = LOGUJ
    Public ENABLE_CAMERA_FACE_PICK_LOG As Boolean = LOGUJ
    Public ENABLE_AUX_VIEW_AUDIT_LOG As Boolean = LOGUJ
    Public ENABLE_AUX_HOLE_DIM_LOG As Boolean = LOGUJ
    Public ENABLE_VIEW_DELETE_LOG As Boolean = LOGUJ
    Public ENABLE_ROBOSHAFT_DIM_LOG As Boolean = LOGUJ
    Public ENABLE_ROBODRAW_GRAWER_LOG As Boolean = LOGUJ
    Public ENABLE_ADDIN_DLL_RESOLVE_LOG As Boolean = LOGUJ
    Public ENABLE_ROBOCOPYIDW_LOG As Boolean = LOGUJ
    Public ENABLE_ROBOHOLE_BINDING_EDITOR_LOG As Boolean = LOGUJ
    Public ENABLE_ANNOTATION_COLLISION_LOG As Boolean = LOGUJ
    Public ENABLE_SECTION_ANALYSIS_LOG As Boolean = LOGUJ
    Public ENABLE_SECTION_VIEW_DIMENSION_LOG As Boolean = LOGUJ
    Public ENABLE_KONTUR_PROCESSOR_LOG As Boolean = LOGUJ
    Public ENABLE_CUTOUT_DETECTOR_LOG As Boolean = LOGUJ
    Public ENABLE_CUTOUT_DIMENSION_LOG As Boolean = LOGUJ
    Public ENABLE_CUTOUT_TABLE_LOG As Boolean = LOGUJ
    Public ENABLE_ROBO_CHAMFER_DIMENSION_LOG As Boolean = LOGUJ
    Public ENABLE_INTERNAL_CONTOUR_TABLE_LOG As Boolean = LOGUJ
    Public ENABLE_ROBODRAW_TIMING_LOG As Boolean = LOGUJ
    Public ENABLE_SECTION_CUTOUT_DIMENSION_LOG As Boolean = LOGUJ
    Public ENABLE_HOLE_TAG_LAYOUT_LOG As Boolean = LOGUJ
    Public ENABLE_RADIUS_COLLISION_LOG As Boolean = LOGUJ
    Public ENABLE_ROBONATIVE_LOG As Boolean = LOGUJ   ' toggle dla ROBONATIVE header log
    Public ENABLE_ROBOINSPECTOR_LOG As Boolean = LOGUJ ' toggle dla ROBOINSPECTOR native PMI log
    Public ENABLE_BALLOON_LAYOUT_LOG As Boolean = LOGUJ ' toggle dla BalloonLayoutService log
    Public ENABLE_ASSY_SHEET_FIT_LOG As Boolean = LOGUJ ' toggle dla ASSY sheet-fit LICZNIK log

    ''' <summary>
    ''' Resolves Desktop\ROBOLOG and creates it if absent, so every write through LogFilePath
    ''' repeats this directory check.
    ''' </summary>
    Public Function LogRootDirectory() As String
        Dim root = System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
            "ROBOLOG")

        If Not System.IO.Directory.Exists(root) Then
            System.IO.Directory.CreateDirectory(root)
        End If

        Return root
    End Function

    Public Function LogPath() As String
        ' Default target of LogLine and LogSep: Desktop\ROBOLOG\ROBOHOLE\robohole_copy_log.txt.
        Return LogFilePath("robohole_copy_log.txt", "ROBOHOLE")
    End Function

    Public Function LogFilePath(fileName As String,
                                Optional subFolder As String = "") As String

        Dim root = LogRootDirectory()

        ' A whitespace-only value counts as missing. For example, subFolder "  " with fileName ""
        ' gives Desktop\ROBOLOG\_OGOLNE\log.txt.
        Dim folderName As String =
            If(String.IsNullOrWhiteSpace(subFolder),
               DEFAULT_LOG_FOLDER,
               subFolder)

        Dim dir = System.IO.Path.Combine(root, folderName)

        If Not System.IO.Directory.Exists(dir) Then
            System.IO.Directory.CreateDirectory(dir)
        End If

        ' A null or blank file name falls back to log.txt.
        Dim safeFile = If(String.IsNullOrWhiteSpace(fileName),
                          "log.txt",
                          fileName)

        Return System.IO.Path.Combine(dir, safeFile)
    End Function


    Public Sub LogLineToFile(fileName As String,
                             text As String,
                             Optional subFolder As String = "")

        ' Any failure, such as a locked file or a bad path, is dropped silently, so logging never
        ' throws into the caller.
        Try
            SyncLock _lockObj
                ' The path is resolved inside the lock, so folder creation and the append form one
                ' step relative to other callers. Each line is the local time to milliseconds, " |
                ' ", the text, then CRLF.
                System.IO.File.AppendAllText(
                    LogFilePath(fileName, subFolder),
                    String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} | {1}{2}",
                                  DateTime.Now,
                                  text,
                                  vbCrLf),
                    System.Text.Encoding.UTF8)
            End SyncLock
        Catch
        End Try
    End Sub

    ' Nowa wersja z flagą
    Public Sub LogLineToFileIf(enabled As Boolean, fileName As String, text As String, Optional subFolder As String = "")
        ' With LOGUJ False this returns whenever enabled is False; with LOGUJ True every call
        ' writes regardless of enabled.
        If Not LOGUJ AndAlso Not enabled Then Return
        LogLineToFile(fileName, text, subFolder)
    End Sub


    ''' <summary>
    ''' Same line format and lock as LogLineToFile, but it always targets the ROBOHOLE log from
    ''' LogPath and checks no flag.
    ''' </summary>
    Public Sub LogLine(text As String)

        Try
            SyncLock _lockObj
                System.IO.File.AppendAllText(
                    LogPath(),
                    String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} | {1}{2}",
                                  DateTime.Now,
                                  text,
                                  vbCrLf),
                    System.Text.Encoding.UTF8)
            End SyncLock
        Catch
        End Try

    End Sub
    ' Nowa wersja z flagą – pomijaj całe wywołanie, jeśli flaga = False
    Public Sub LogLineIf(enabled As Boolean, text As String)
        ' Only the caller's flag is checked here; LOGUJ does not force this write.
        If Not enabled Then Return
        LogLine(text)
    End Sub
    Public Sub LogSep(Optional title As String = Nothing)
        ' Writes 60 dashes, then a space and the title when one is given; a blank title gives
        ' dashes only.
        LogLine("------------------------------------------------------------" & If(String.IsNullOrWhiteSpace(title), "", " " & title))
    End Sub
    Public Sub LogSepIf(enabled As Boolean, Optional title As String = Nothing)
        If Not enabled Then Return
        LogSep(title)
    End Sub
    ' Zwraca czytelną nazwę obiektu (nie używaj obj.ToString() bo zwraca "TypeName")
    Public Function SafeName(o As Object) As String
        ' Tries three sources in turn: a late-bound Name property, which works on COM objects,
        ' then a reflected Name property, then the runtime type name.
        If o Is Nothing Then Return "<null>"
        Try
            Return CStr(CallByName(o, "Name", CallType.Get))
        Catch
        End Try
        ' fallback przez properties
        Try
            Dim p = o.GetType().GetProperty("Name")
            ' Reached only when the late-bound call threw. If reflection finds no Name property,
            ' control falls through to the type name.
            If p IsNot Nothing Then Return CStr(p.GetValue(o))
        Catch
        End Try
        ' ostatnia deska ratunku: nazwa typu
        Try
            Return o.GetType().Name
        Catch
            ' Reached only if even reading the type name fails.
            Return "<unknown>"
        End Try
    End Function

    ' Zbuduj pełną ścieżkę świadomą zagnieżdżoności: Parent1\Parent2\Name
    Public Function OccFullPath(occ As Inventor.ComponentOccurrence) As String
        ' Walks up through ParentOccurrence until it gets Nothing, collecting names leaf-first,
        ' then reverses the list so the top-level occurrence comes first.
        If occ Is Nothing Then Return "<null occ>"
        Dim parts As New List(Of String)
        Dim cur As Inventor.ComponentOccurrence = occ
        Do While cur IsNot Nothing
            Try
                ' An unreadable name becomes "<noname>", so the path keeps its depth.
                parts.Add(cur.Name)
            Catch
                parts.Add("<noname>")
            End Try
            Try
                cur = cur.ParentOccurrence
            Catch
                ' A failed parent lookup ends the walk, so the path then starts at the highest
                ' ancestor reached.
                cur = Nothing
            End Try
        Loop
        parts.Reverse()
        ' For example, occurrence Bolt inside sub-assembly Frame gives "Frame\Bolt".
        Return String.Join("\", parts)
    End Function

    ' WAŻNE: nie używaj body.ToString() – ono zwraca "SurfaceBody"
    Public Function BodyKeySafe(sb As Inventor.SurfaceBody) As String
        If sb Is Nothing Then Return "<null body>"
        Try
            ' Late-bound through CObj, so InternalName is resolved at run time.
            Return CStr(CObj(sb).InternalName) ' stabilny klucz, kiedy model jest otwarty
        Catch
            ' Fallback when InternalName cannot be read.
            Return sb.GetHashCode().ToString()
        End Try
    End Function
    ' Czyści plik logu (usuwa plik, jeśli istnieje)
    ' Używaj, jeżeli chcesz zacząć nowy log przed nową sesją logowania
    Public Sub ClearLogFile(fileName As String, Optional subFolder As String = "", Optional enabled As Boolean = True)
        ' When neither LOGUJ nor enabled is True, the file is kept. Because enabled defaults to
        ' True, a call that omits it deletes the file.
        If Not LOGUJ AndAlso Not enabled Then Return

        Try
            SyncLock _lockObj
                ' Uses the non-creating path builder, so clearing a log never creates empty
                ' ROBOLOG folders.
                Dim fullPath = LogFilePathNoCreate(fileName, subFolder)

                If System.IO.File.Exists(fullPath) Then
                    System.IO.File.Delete(fullPath)
                End If
            End SyncLock
        Catch
            ' sciszamy – logowanie nie może wywalić Inventora
        End Try
    End Sub


    ' =====================================================================================
    ' [ROBOCLEANER] helper – logowanie do pliku ROBOCLEANER_log.txt (z flagą ENABLE_ROBOCLEANER_LOG)
    ' =====================================================================================
    Public Sub LogCleaner(text As String, Optional fileName As String = "ROBOCLEANER_log.txt")
        ' Zapis do pliku tylko jeśli ENABLE_ROBOCLEANER_LOG = True
        LogLineToFileIf(ENABLE_ROBOCLEANER_LOG, fileName, If(text, ""), "ROBOCLEANER")
    End Sub

    ' =====================================================================================
    ' [THUMB] helper – logowanie do pliku ThumbnailGenerator_log.txt (z flagą ENABLE_THUMBNAIL_LOG)
    ' =====================================================================================
    Public Sub LogThumbnail(text As String, Optional fileName As String = "ThumbnailGenerator_log.txt")
        ' Zapis do pliku tylko jeśli ENABLE_THUMBNAIL_LOG = True
        LogLineToFileIf(ENABLE_THUMBNAIL_LOG, fileName, "[THUMB] " & text, "MINIATURY")
    End Sub

    ''' <summary>
    ''' The "[THUMB] " prefix is added only with a title. For example, title "Start" gives the
    ''' dashes, then " [THUMB] Start", written to the MINIATURY subfolder.
    ''' </summary>
    Public Sub LogThumbnailSep(Optional title As String = Nothing, Optional fileName As String = "ThumbnailGenerator_log.txt")
        ' Separator logu tylko do pliku MINIATURY, tylko gdy ENABLE_THUMBNAIL_LOG = True
        LogLineToFileIf(ENABLE_THUMBNAIL_LOG, fileName,
            "------------------------------------------------------------" & If(String.IsNullOrWhiteSpace(title), "", " " & "[THUMB] " & title),
            "MINIATURY")
    End Sub
    ' Pomijaj budowanie tekstu log, jeśli flaga = False
    Public Sub LogLineIf(enabled As Boolean, buildText As Func(Of String))
        ' When the flag is False, the delegate is never invoked, so costly message text is built
        ' only when it will be written.
        If Not enabled Then Return
        If buildText Is Nothing Then Return
        ' The delegate runs before LogLine is entered, so an exception it throws is not caught by
        ' LogLine's Try.
        LogLine(buildText.Invoke())
    End Sub

    ' Do plików – pomijaj i budowanie, i zapis, jeśli enabled = False
    Public Sub LogLineToFileIf(enabled As Boolean, fileName As String, buildText As Func(Of String), Optional subFolder As String = "")
        ' Same gating as the string overload; a null delegate writes nothing even when logging is
        ' on.
        If Not LOGUJ AndAlso Not enabled Then Return
        If buildText Is Nothing Then Return
        ' As with LogLineIf, buildText is invoked outside LogLineToFile's Try, so an exception
        ' from it reaches the caller.
        LogLineToFile(fileName, buildText.Invoke(), subFolder)
    End Sub
    ' Wersja BEZ tworzenia katalogów – tylko czyścimy istniejący plik
    Private Function LogFilePathNoCreate(fileName As String,
                                     Optional subFolder As String = "") As String
        ' Sztywny root: Desktop\ROBOLOG (bez Environment.CurrentDirectory / bez zależności od AppDomain)
        Dim root As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
        "ROBOLOG")

        ' Applies the same defaults as LogFilePath, so it yields the same path that LogLineToFile
        ' writes for the same arguments.
        Dim sub_ As String = If(String.IsNullOrWhiteSpace(subFolder), DEFAULT_LOG_FOLDER, subFolder)
        Dim file As String = If(String.IsNullOrWhiteSpace(fileName), "log.txt", fileName)

        Return IO.Path.Combine(root, sub_, file)
    End Function



End Module
