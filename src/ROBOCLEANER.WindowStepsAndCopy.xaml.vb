Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Xml.Linq
Imports Inventor
Imports File = System.IO.File
Imports Path = System.IO.Path

''' <summary>
''' ROBOCLEANER: okno, kroki użytkownika i etapy kopiowania, których wymagają pozostałe części klasy.
''' Praca toczy się w piaskownicy: kopii folderu roboczego projektu z własnym .ipj, więc zmiany BOM i
''' rozwiązywanie konfliktów nigdy nie dotykają oryginału.
''' </summary>
Partial Public Class ROBOCLEANER

    ''' <summary>
    ''' Set once in the constructor from the window's own Dispatcher, so it belongs to the thread
    ''' that created the window.
    ''' </summary>
    Private ReadOnly _uiDispatcher As Dispatcher

    ''' <summary>
    ''' Filled by CheckConflictsStep as duplicate copy path → path of the copy that is kept. Keys
    ''' compare without case, so paths that differ only in letter case are one entry. After the
    ''' resolve dialog closes, an empty map is what shows the next-step button.
    ''' </summary>
    Private conflictDictionary As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Rebuilt on each CheckConflictsStep and handed to the resolve dialog. Its count is the number
    ''' of conflicts shown in the status text.
    ''' </summary>
    Private _conflictGroups As New List(Of ConflictGroup)
    ''' <summary>
    ''' Stage counters shown next to the bar. Spinner_ClearStage sets them to 0, Spinner_NextStage
    ''' advances them, and Spinner_UpdateProgress only reads them, so a percent update never changes
    ''' the stage shown.
    ''' </summary>
    Private _currentSpinnerStage As Integer
    Private _totalSpinnerStages As Integer
    ''' <summary>
    ''' Kept so that percent-only updates redraw the spinner with the current text instead of a
    ''' blank one.
    ''' </summary>
    Private _lastSpinnerStatus As String = ""
    ''' <summary>
    ''' When set, ExecuteProjectCopy rebuilds the tree before copying. ApplyBomChanges clears it
    ''' because it has just rebuilt the tree itself.
    ''' </summary>
    Private _needsStructureRebuildBeforeCopy As Boolean
    Private ReadOnly _conflictReplaceModelMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _pathsExpectedGoneAfterReplace As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Read from the checkbox by ReadOptions. It picks between the typed user prefix and the prefix
    ''' taken from the root file name, and it also changes folder and preview rules.
    ''' </summary>
    Private isNewProject As Boolean
    ''' <summary>
    ''' Target folder of the copy. Btn_OtworzFolder and ExecuteProjectCopy act only when it exists
    ''' on disk. CopyFilesAndPrepare moves files already inside it and copies the rest.
    ''' </summary>
    Private newFolderPath As String
    ''' <summary>
    ''' When not blank, CreateNewProjectFolder uses it as the folder name instead of userPrefix.
    ''' </summary>
    Private fullName As String
    ''' <summary>
    ''' Set by the folder picker. When sandbox creation finds it still Nothing, it defaults to the
    ''' parent of the source project folder.
    ''' </summary>
    Private targetParentFolder As String
    ''' <summary>
    ''' Assembly path → list of its direct child paths, built by MapTree. filteredAssemblyMap holds
    ''' the same pairs under the new names.
    ''' </summary>
    Private originalMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private filteredAssemblyMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Sandbox folder, its .ipj and the source folder it was copied from. MapToNewPath uses the
    ''' first and last to turn a source path into the matching sandbox path.
    ''' </summary>
    Private _sandboxFolder As String
    Private _sandboxIpjPath As String
    Private _sourceProjectFolder As String

    ''' <summary>
    ''' Log file name used by LogStep in the copy steps. ClearLogStep empties it.
    ''' </summary>
    Private Const LOG_COPY As String = "Btn_KOPIUJ_log.txt"

    ''' <summary>Nazwy nadane w tej kopii (stara ścieżka → nowa); to ta sama mapa co documentNewNames.</summary>
    Private ReadOnly Property usedNames As Dictionary(Of String, String)
        Get
            ' Returns the Shared map, so every ROBOCLEANER instance sees the same names until
            ' ExecuteProjectCopy clears them.
            Return documentNewNames
        End Get
    End Property

    Public Sub New(app As Inventor.Application)
        InitializeComponent()
        ' Must run before the lines below. txtVersion and the numbering controls are properties
        ' that stay Nothing until this walk assigns them from the XAML tree.
        ConnectNamedElements(Me)

        _inventor = app
        _uiDispatcher = Dispatcher
        Spinner = New SpinnerManager()
        ' TryCast leaves the field Nothing when the active document is not an assembly or there is
        ' none. Sandbox creation then fails on it, and the start-up shows that as a critical
        ' error.
        activeAssemblyDoc = TryCast(_inventor.ActiveDocument, AssemblyDocument)

        Dim ver = GetType(ROBOCLEANER).Assembly.GetName().Version
        If ver IsNot Nothing Then txtVersion.Text = $"WERSJA: {ver.Major}.{ver.Minor}.{ver.Build}"
        UpdateNumberingDescription()
    End Sub

    Private Sub ROBOCLEANER_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ' The window handle exists only from SourceInitialized on. That comes before
        ' ContentRendered, so Spinner.Start there gets a real handle as its owner.
        hwndOknoGlowne = New WindowInteropHelper(Me).Handle
    End Sub

    ''' <summary>
    ''' Elementy XAML z x:Uid trafiają do pól o tej nazwie (ROBOCLEANER.xaml.vb), tak jak zrobiłby
    ''' to kompilator XAML; pola Friend WithEvents są właściwościami, więc przypisanie podpina ich Handles.
    ''' </summary>
    Private Sub ConnectNamedElements(parent As DependencyObject)
        ' Logical children that are not DependencyObjects, such as plain text content, are
        ' filtered out. Every element is recursed into, whether or not it has a Uid.
        For Each child In LogicalTreeHelper.GetChildren(parent).OfType(Of DependencyObject)()
            Dim element = TryCast(child, UIElement)
            If element IsNot Nothing AndAlso Not String.IsNullOrEmpty(element.Uid) Then
                ' Each non-empty Uid must exactly match the name of a non-public instance property
                ' of ROBOCLEANER, because GetProperty is case-sensitive here. Setting the property
                ' also attaches its Handles clauses.
                GetType(ROBOCLEANER).GetProperty(element.Uid, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(Me, element)
            End If
            ConnectNamedElements(child)
        Next
    End Sub

    ''' <summary>
    ''' Each tab's two move buttons are enabled only when that tab has at least one checked row. For
    ''' example, with nothing checked in NORMALNE, both NORMALNE→KUPNE and NORMALNE→ODNIESIENIE are
    ''' disabled.
    ''' </summary>
    Public Sub OnIsSelectedChanged() Implements TeldenexWindow.OnIsSelectedChanged
        Dim anyNormal = AnyChecked(ListView_NORMALNE)
        Dim anyPurchased = AnyChecked(ListView_KUPNE)
        Dim anyReference = AnyChecked(ListView_ODNIESIENIE)
        Btn_NORMALNETAB_KUPNE.IsEnabled = anyNormal
        Btn_NORMALNETAB_ODNIESIENIE.IsEnabled = anyNormal
        Btn_KUPNETAB_NORMALNE.IsEnabled = anyPurchased
        Btn_KUPNETAB_ODNIESIENIE.IsEnabled = anyPurchased
        Btn_ODNIESIENIETAB_NORMALNE.IsEnabled = anyReference
        Btn_ODNIESIENIETAB_KUPNE.IsEnabled = anyReference
    End Sub

    Public Sub OnChangeSelected()
        ' The undo button needs at least one checked change row. Checked means IsSelected, not the
        ' list's highlighted selection.
        Btn_ZMIANYTAB_COFNIJ.IsEnabled = ListView_ZMIANY.Items.OfType(Of ChangedBOMStructureItem)().Any(Function(i) i.IsSelected)
    End Sub

    Private Shared Function AnyChecked(list As ListView) As Boolean
        ' Only ListViewItemModel rows count, and their IsSelected checkbox flag, not the ListView
        ' selection.
        Return list.Items.OfType(Of ListViewItemModel)().Any(Function(i) i.IsSelected)
    End Function

#Region "Spinner, stan okna, log"

    Private Sub Spinner_ClearStage()
        ' With both counts at 0 the spinner shows no "stage n of total". The last status text
        ' stays.
        _currentSpinnerStage = 0
        _totalSpinnerStages = 0
        Spinner.Update(_lastSpinnerStatus, 0)
    End Sub

    Private Sub Spinner_UpdateProgress(percent As Integer)
        ' The percent is clamped to 0..100, e.g. 130 shows as 100 and -5 as 0.
        Spinner.Update(_lastSpinnerStatus, Math.Max(0, Math.Min(100, percent)), _currentSpinnerStage, _totalSpinnerStages)
    End Sub

    Private Sub Spinner_UpdateStatus(status As String)
        ' Nothing becomes "" so later Update calls never pass Nothing. Every status text also goes
        ' to the cleaner log.
        _lastSpinnerStatus = If(status, "")
        Spinner.UpdateStatus(_lastSpinnerStatus)
        LogCleanerDebug(_lastSpinnerStatus)
    End Sub

    ''' <summary>Przesuwa licznik etapów wywołującego (ByRef) i pokazuje „etap n z total”.</summary>
    Private Sub Spinner_NextStage(ByRef currentStage As Integer, totalStages As Integer, status As String)
        ' ByRef keeps the caller's counter and the shared field in step. Total is raised to the
        ' current stage if needed, e.g. currentStage 3 with totalStages 3 becomes stage 4 of 4,
        ' not 4 of 3. The bar restarts at 0 for each stage.
        currentStage += 1
        _currentSpinnerStage = currentStage
        _totalSpinnerStages = Math.Max(totalStages, currentStage)
        _lastSpinnerStatus = status
        Spinner.Update(status, 0, _currentSpinnerStage, _totalSpinnerStages)
        LogCleanerDebug($"[{_currentSpinnerStage}/{_totalSpinnerStages}] {status}")
    End Sub

    Private Sub StopSpinnerSafely()
        ' Stop errors are swallowed, so the Finally blocks calling this always go on to
        ' SetBusyState(False).
        Try
            Spinner.Stop()
        Catch
        End Try
    End Sub

    Private Function CreateSpinnerProgress() As IProgress(Of Integer)
        ' Report calls reach the spinner at once on the reporting thread, not posted later through
        ' a synchronization context.
        Return New ImmediateProgress(Sub(p) Spinner_UpdateProgress(p))
    End Function

    Private Sub SetBusyState(busy As Boolean)
        ' OverrideCursor applies to the whole application. Nothing removes the override and
        ' returns control of the cursor to each element.
        Mouse.OverrideCursor = If(busy, Cursors.Wait, Nothing)
        txtStatus.Text = If(busy, "Trwa praca...", "")
    End Sub

    Private Sub ShowError(message As String)
        ' The message is written to the log before the modal box opens.
        LogCleanerDebug(message)
        MessageBox.Show(message, "ROBO CLEANER", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub LogStep(text As String, fileName As String)
        ' Time uses the 24-hour HH:mm:ss form, e.g. "14:05:09 text".
        RoboLog.LogCleaner($"{DateTime.Now:HH:mm:ss} {text}", fileName)
    End Sub

    Private Sub ClearLogStep()
        RoboLog.ClearLogFile(LOG_COPY, "ROBOCLEANER", RoboLog.ENABLE_ROBOCLEANER_LOG)
    End Sub

    Private Sub LogCleanerDebug(text As String)
        RoboLog.LogCleaner(text)
    End Sub

    ''' <summary>Wykonuje krok; błąd wraca do wywołującego z opisem kroku.</summary>
    Private Sub WykonajBezpiecznie(action As Action, errorMessage As String)
        ' Any exception is logged with its type, then rethrown with the step description in front
        ' and the original kept as InnerException. For example, errorMessage "Zapis:" and inner
        ' "Access denied" give "Zapis: Access denied".
        Try
            action()
        Catch ex As Exception
            LogCleanerDebug($"{errorMessage} {ex.GetType().Name}: {ex.Message}")
            Throw New Exception($"{errorMessage} {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>Białe tło i zamrożony ekran Inventora na czas pracy; oba wracają także po błędzie.</summary>
    Private Sub RunWithCleanerWhiteBackgroundAndFrozenInventor(work As Action)
        Dim background As New ThisRule_BACKGROUND(_inventor)
        ' The state is captured before white mode is applied, so the restore returns to the user's
        ' own background rather than to white.
        background.CaptureCurrentState()
        background.ApplyWhiteModeForCurrentDocument()
        RoboInventorScreenFreeze.Freeze(_inventor, "ROBOCLEANER")
        ' Finally undoes both changes in reverse order even when work throws. The exception still
        ' goes on to the caller.
        Try
            work()
        Finally
            RoboInventorScreenFreeze.Thaw(_inventor, "ROBOCLEANER")
            background.RestoreCapturedState()
        End Try
    End Sub

    ''' <summary>Po zamknięciu wszystkich dokumentów Inventor musi znów rysować ekran startowy.</summary>
    Private Sub RestoreInventorZeroDocUiIfNeeded()
        Try
            ' With no visible documents the screen is force-thawed and updating turned on, so
            ' Inventor redraws its start screen. Errors here are ignored.
            If _inventor.Documents.VisibleDocuments.Count = 0 Then
                RoboInventorScreenFreeze.ForceThaw(_inventor, "ROBOCLEANER bez dokumentów")
                _inventor.ScreenUpdating = True
            End If
        Catch
        End Try
    End Sub

#End Region

#Region "Ścieżki i pliki"

    Private Shared Function SamePathForConflictReplace(path1 As String, path2 As String) As Boolean
        ' Every path-identity test in this class goes through this one comparison, so all of them
        ' follow the same rule.
        Return ThisRule_SaveCopyWithDrawing.SamePath(path1, path2)
    End Function

    Private Function GetOpenDocumentByFullPath(fullPath As String) As Document
        ' A new helper is made per call. WithDocument reads a Nothing result as "not open yet".
        Return New ThisRule_SaveCopyWithDrawing(_inventor).GetOpenDocumentByFullPath(fullPath)
    End Function

    Private Shared Function IsPathInsideFolderForCleaner(filePath As String, folderPath As String) As Boolean
        ' Blank input on either side returns False.
        If String.IsNullOrWhiteSpace(filePath) OrElse String.IsNullOrWhiteSpace(folderPath) Then Return False
        ' The separator is appended before the prefix test, so folder C:\P does not claim
        ' C:\Proj\a.ipt. GetFullPath first resolves relative and ".." parts, and the test ignores
        ' case.
        Dim folder = Path.GetFullPath(folderPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(filePath).StartsWith(folder, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function CountExistingFiles(files As IEnumerable(Of String)) As Integer
        ' Nothing counts as zero files. Missing paths are simply not counted.
        If files Is Nothing Then Return 0
        Return files.Count(Function(f) File.Exists(f))
    End Function

    Private Shared Function CountExistingFilesExcept(files As IEnumerable(Of String), excludeFolder As String) As Integer
        If files Is Nothing Then Return 0
        ' Files under excludeFolder are left out, e.g. files already in the sandbox do not count
        ' as extra references to copy.
        Return files.Count(Function(f) File.Exists(f) AndAlso Not IsPathInsideFolderForCleaner(f, excludeFolder))
    End Function

    ''' <summary>
    ''' Kopiuje plik do płaskiego folderu. Ten sam plik już tam leżący jest zwracany; inny plik o tej
    ''' nazwie dostaje przyrostek _2, _3... Zwraca ścieżkę kopii.
    ''' </summary>
    Private Shared Function CopyFileToFlatFolderWithConflictGuard(sourcePath As String, destinationFolder As String) As String
        Directory.CreateDirectory(destinationFolder)
        Dim name = Path.GetFileNameWithoutExtension(sourcePath)
        Dim ext = Path.GetExtension(sourcePath)
        Dim target = Path.Combine(destinationFolder, name & ext)
        ' n starts at 1 and is raised before use, so the first free name tried is name_2. For
        ' example, A.ipt taken by different content gives A_2.ipt, and if A_2.ipt holds identical
        ' bytes that path is returned without copying.
        Dim n As Integer = 1
        Do While File.Exists(target)
            If SamePathForConflictReplace(target, sourcePath) Then Return target
            Dim existing As New FileInfo(target)
            ' Whole files are read and compared only when their lengths match, so files of
            ' different size are skipped at once.
            If existing.Length = New FileInfo(sourcePath).Length AndAlso
               File.ReadAllBytes(target).SequenceEqual(File.ReadAllBytes(sourcePath)) Then Return target
            n += 1
            target = Path.Combine(destinationFolder, $"{name}_{n}{ext}")
        Loop
        File.Copy(sourcePath, target)
        Return target
    End Function

    Private Shared Sub CopyDirectory(sourceFolder As String, targetFolder As String, Optional reportCopiedFile As Action(Of String) = Nothing)
        Directory.CreateDirectory(targetFolder)
        ' Rebases a path from source to target. For example, source C:\P and file C:\P\sub\a.ipt
        ' give "sub\a.ipt", which is joined to targetFolder.
        Dim inTarget As Func(Of String, String) = Function(p) Path.Combine(targetFolder, p.Substring(sourceFolder.Length).TrimStart(Path.DirectorySeparatorChar))
        ' All directories are created first, so empty subfolders are copied too. Files then
        ' overwrite any that already exist in the target.
        For Each subDir In Directory.GetDirectories(sourceFolder, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(inTarget(subDir))
        Next
        For Each filePath In Directory.GetFiles(sourceFolder, "*.*", SearchOption.AllDirectories)
            Dim target = inTarget(filePath)
            File.Copy(filePath, target, True)
            ' The callback gets only the file name. Sandbox creation counts these calls to drive
            ' its progress.
            reportCopiedFile?.Invoke(Path.GetFileName(target))
        Next
    End Sub

    ''' <summary>Usuwa z .ipj ścieżki bibliotek prowadzące do FindIt / 3DFindIt.</summary>
    Private Shared Sub RemoveFindItPathFromIpjForCopier(ipjPath As String)
        Dim xml = XDocument.Load(ipjPath)
        ' Every element named Path whose text contains FindIt, in any letter case, is matched. Its
        ' parent library entry is removed unless that parent is a Workspace or sits at the top of
        ' the document; in those cases only the Path element goes.
        Dim findItEntries = xml.Descendants().
            Where(Function(e) e.Name.LocalName = "Path" AndAlso e.Value.IndexOf("FindIt", StringComparison.OrdinalIgnoreCase) >= 0).
            Select(Function(e) If(e.Parent IsNot Nothing AndAlso e.Parent.Parent IsNot Nothing AndAlso e.Parent.Name.LocalName <> "Workspace", e.Parent, e)).
            ToList()
        For Each entry In findItEntries
            entry.Remove()
        Next
        ' The file is overwritten in place.
        xml.Save(ipjPath)
    End Sub

    ''' <summary>Pliki spoza Inventora (OLE: arkusze, obrazy...) do których odwołują się dokumenty projektu.</summary>
    Private Function ScanAdditionalReferenceFilesOnce(documentPaths As IEnumerable(Of String), reportStatus As Action(Of String)) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Drawings (.idw) and missing files are skipped. Each remaining document is opened only if
        ' it is not already open, and it is never saved.
        For Each docPath In documentPaths.Where(Function(p) File.Exists(p) AndAlso Not p.EndsWith(".idw", StringComparison.OrdinalIgnoreCase)).ToList()
            reportStatus?.Invoke("Referencje dodatkowe: " & Path.GetFileName(docPath))
            WithDocument(docPath, False,
                         Sub(doc)
                             For Each oleRef In doc.ReferencedOLEFileDescriptors
                                 Dim refPath As String = oleRef.FullFileName
                                 ' Only OLE targets that exist on disk are kept. The
                                 ' case-insensitive set stores a file used by several documents
                                 ' once.
                                 If Not String.IsNullOrWhiteSpace(refPath) AndAlso File.Exists(refPath) Then result.Add(refPath)
                             Next
                         End Sub)
        Next
        Return result
    End Function

    Private Shared Sub CopyAdditionalReferenceFilesToTargetWithMap(files As IEnumerable(Of String), targetFolder As String, excludeFolder As String,
                                                                   Optional reportCopiedFile As Action(Of String) = Nothing)
        If files Is Nothing Then Return
        For Each filePath In files
            ' Missing files and files already inside excludeFolder are neither copied nor added to
            ' the map.
            If Not File.Exists(filePath) OrElse IsPathInsideFolderForCleaner(filePath, excludeFolder) Then Continue For
            Dim copiedPath = CopyFileToFlatFolderWithConflictGuard(filePath, targetFolder)
            ' Records original path → copied path, so references can later be re-pointed to the
            ' flat copy.
            additionalReferenceTargetPaths(filePath) = copiedPath
            reportCopiedFile?.Invoke(Path.GetFileName(copiedPath))
        Next
    End Sub

    ''' <summary>Otwiera dokument (lub bierze otwarty), wykonuje pracę i zamyka tylko to, co otworzył.</summary>
    Private Sub WithDocument(docPath As String, save As Boolean, work As Action(Of Document))
        ' A document the user already has open is reused and stays open. Only one opened here,
        ' invisibly, is closed again.
        Dim doc = GetOpenDocumentByFullPath(docPath)
        Dim openedNow = doc Is Nothing
        If openedNow Then doc = _inventor.Documents.Open(docPath, False)
        Try
            work(doc)
            ' The document is saved only when asked and only if it changed. Save2(True) saves its
            ' dependents as well.
            If save AndAlso doc.Dirty Then doc.Save2(True)
        Finally
            ' Close(True) closes without saving, so changes not saved above are dropped. This also
            ' runs when work throws.
            If openedNow Then doc.Close(True)
        End Try
    End Sub

#End Region

#Region "Piaskownica i struktura"

    ''' <summary>
    ''' Kopiuje folder roboczy aktywnego projektu (albo folder złożenia spoza niego) do piaskownicy w
    ''' TEMP, zakłada tam .ipj z lokalnym folderem roboczym, aktywuje go i otwiera kopię złożenia.
    ''' </summary>
    Private Sub CreateAndActivateSandboxForActiveAssembly(reportProgress As Action(Of Integer), reportStatus As Action(Of String))
        reportStatus?.Invoke("Tworzenie piaskownicy...")
        reportProgress?.Invoke(0)

        Dim sourceProject = _inventor.DesignProjectManager.ActiveDesignProject
        _sourceProjectIpjPath = sourceProject.FullFileName
        Dim sourceAsmPath As String = activeAssemblyDoc.FullFileName
        Dim workspace As String = sourceProject.WorkspacePath
        ' The source folder is the project workspace when the assembly lies inside it. Otherwise
        ' it is the assembly's own folder.
        _sourceProjectFolder = If(Not String.IsNullOrWhiteSpace(workspace) AndAlso IsPathInsideFolderForCleaner(sourceAsmPath, workspace),
                                  workspace.TrimEnd(Path.DirectorySeparatorChar), Path.GetDirectoryName(sourceAsmPath))
        ' A folder already picked with the folder button is kept; only Nothing is replaced with
        ' the parent of the source folder.
        targetParentFolder = If(targetParentFolder, Path.GetDirectoryName(_sourceProjectFolder))

        ' Kopia powstaje z plików na dysku, więc niezapisane zmiany trafiają tam przed kopiowaniem.
        activeAssemblyDoc.Save2(True)

        ' The folder is named with a timestamp to the second under %TEMP%\ROBOCLEANER, so runs at
        ' different seconds get separate sandboxes.
        _sandboxFolder = Path.Combine(Path.GetTempPath(), "ROBOCLEANER", "SANDBOX_" & DateTime.Now.ToString("yyyyMMdd_HHmmss"))
        ' At least 1 avoids dividing by zero for an empty folder. Copying covers 0–90 %, e.g. the
        ' 45th of 90 files reports 45.
        Dim total = Math.Max(1, Directory.GetFiles(_sourceProjectFolder, "*.*", SearchOption.AllDirectories).Length)
        Dim copied As Integer = 0
        CopyDirectory(_sourceProjectFolder, _sandboxFolder,
                      Sub(f)
                          copied += 1
                          reportProgress?.Invoke(CInt(copied * 90.0 / total))
                      End Sub)

        _sandboxIpjPath = Path.Combine(_sandboxFolder, "ROBOCLEANER_SANDBOX.ipj")
        CopyProjectIpjWithLocalWorkspace(_sourceProjectIpjPath, _sandboxIpjPath)

        ' Inventor zmienia projekt tylko bez otwartych dokumentów.
        _inventor.Documents.CloseAll(False)
        ActivateSandboxProjectForConflictCopy()

        ' Rebases the assembly path into the sandbox. For example, source C:\W and assembly
        ' C:\W\A\main.iam give <sandbox>\A\main.iam.
        Dim sandboxAsmPath = Path.Combine(_sandboxFolder, sourceAsmPath.Substring(_sourceProjectFolder.Length).TrimStart(Path.DirectorySeparatorChar))
        ' Opens the assembly visibly under the sandbox project. All later steps of the window work
        ' on this copy.
        activeAssemblyDoc = CType(_inventor.Documents.Open(sandboxAsmPath, True), AssemblyDocument)
        reportProgress?.Invoke(100)
    End Sub

    Private Sub ActivateSandboxProjectForConflictCopy()
        ' Does nothing before a sandbox exists, or when its project is already active.
        If String.IsNullOrWhiteSpace(_sandboxIpjPath) Then Return
        Dim manager = _inventor.DesignProjectManager
        If SamePathForConflictReplace(manager.ActiveDesignProject.FullFileName, _sandboxIpjPath) Then Return

        Dim project As DesignProject = Nothing
        ' Looks for the sandbox project among the registered projects. If none matches, it is
        ' registered from its .ipj below before being activated.
        For Each p As DesignProject In manager.DesignProjects
            If SamePathForConflictReplace(p.FullFileName, _sandboxIpjPath) Then project = p
        Next
        If project Is Nothing Then project = manager.DesignProjects.AddExisting(_sandboxIpjPath)
        project.Activate(True)
    End Sub

    Private Function GetWorkspaceForConflictCopy() As String
        ' Once a sandbox exists its folder is the workspace. Before that, the active project's
        ' workspace is used.
        If Not String.IsNullOrWhiteSpace(_sandboxFolder) Then Return _sandboxFolder
        Return _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
    End Function

    ''' <summary>
    ''' Aktualizuje złożenie (domyślnie bieżące w piaskownicy) i, gdy drzewo już istnieje, buduje je
    ''' od nowa wraz z mapą komponent → złożenia.
    ''' </summary>
    Private Sub RebuildAssemblyStructure(asmDoc As AssemblyDocument, reportProgress As Action(Of Integer), reportStatus As Action(Of String),
                                         startPercent As Integer, endPercent As Integer)
        ' Uses the given document first, then the builder's document, then activeAssemblyDoc.
        Dim doc = If(asmDoc, If(builder IsNot Nothing AndAlso builder.AssemblyDocument IsNot Nothing, builder.AssemblyDocument, activeAssemblyDoc))
        reportStatus?.Invoke("Aktualizacja złożenia: " & Path.GetFileName(doc.FullFileName))
        reportProgress?.Invoke(startPercent)
        doc.Update2(True)
        ' The midpoint uses integer division, e.g. 0 and 100 give 50, and 10 and 25 give 17.
        reportProgress?.Invoke((startPercent + endPercent) \ 2)

        ' Until a builder exists, as on the first call from ContentRendered, only the update runs.
        ' The tree is then built when the builder is created.
        If builder IsNot Nothing Then
            reportStatus?.Invoke("Budowanie drzewa złożenia...")
            builder.BudujDrzewoZlozenia(doc)
            ' Both maps are cleared first because MapTree only adds to them.
            componentToAssembliesMap.Clear()
            originalMap.Clear()
            MapTree(builder.TreeRoot)
            ' The view source is replaced only when the tree is already shown. At start-up,
            ' ContentRendered sets it itself.
            If MyTreeView.Visibility = Visibility.Visible Then
                MyTreeView.ItemsSource = New ObservableCollection(Of AssemblyTreeNode) From {builder.TreeRoot}
            End If
        End If
        reportProgress?.Invoke(endPercent)
    End Sub

    ''' <summary>componentToAssembliesMap (dziecko → złożenia) i originalMap (złożenie → dzieci) z drzewa.</summary>
    Private Sub MapTree(node As AssemblyTreeNode)
        ' Example: root R with children A and B, and A with child C, gives component map A→{R},
        ' B→{R}, C→{A} and originalMap R→[A,B], A→[C]. Leaves get no originalMap key, and a child
        ' repeated under one assembly is listed once.
        If node Is Nothing Then Return
        For Each child In node.Children
            If Not componentToAssembliesMap.ContainsKey(child.FilePath) Then
                componentToAssembliesMap(child.FilePath) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            End If
            componentToAssembliesMap(child.FilePath).Add(node.FilePath)
            If Not originalMap.ContainsKey(node.FilePath) Then originalMap(node.FilePath) = New List(Of String)
            If Not originalMap(node.FilePath).Contains(child.FilePath, StringComparer.OrdinalIgnoreCase) Then originalMap(node.FilePath).Add(child.FilePath)
            MapTree(child)
        Next
    End Sub

    Private Sub SaveOpenDocumentsUnderCleanerWorkspace(reason As String)
        ' Saves only changed documents that lie inside the sandbox or workspace. A failing save is
        ' logged, and the loop moves on to the next document.
        Dim workspace = GetWorkspaceForConflictCopy()
        For Each doc As Document In _inventor.Documents
            Try
                If doc.Dirty AndAlso IsPathInsideFolderForCleaner(doc.FullFileName, workspace) Then doc.Save2(True)
            Catch ex As Exception
                LogCleanerDebug($"Zapis {doc.FullFileName} ({reason}): {ex.Message}")
            End Try
        Next
        LogCleanerDebug("Zapisano dokumenty piaskownicy: " & reason)
    End Sub

#End Region

#Region "Konflikty"

    Private Function ReadInternalName(docPath As String) As String
        Dim name As String = ""
        Try
            ' Any failure to open or read leaves the name blank instead of throwing.
            WithDocument(docPath, False, Sub(doc) name = doc.InternalName)
        Catch
        End Try
        Return name
    End Function

    Private Function BuildConflictGroups(documentPaths As IEnumerable(Of String), mainAssemblyPath As String) As List(Of ConflictGroup)
        ' Same grouping as CheckConflictsInList, but ReadInternalName is passed in as the reader
        ' of each file's internal name.
        Return ConflictGroup.BuildGroups(documentPaths, mainAssemblyPath, AddressOf ReadInternalName)
    End Function

    ''' <summary>
    ''' Wypełnia mapę konfliktów: każda kopia pliku → kopia, która zostaje (ta z folderu głównego
    ''' złożenia, inaczej pierwsza). Zwraca True, gdy są konflikty.
    ''' </summary>
    Private Function CheckConflictsInList(documentPaths As IEnumerable(Of String), mainAssemblyPath As String, conflicts As Dictionary(Of String, String)) As Boolean
        ' Keeps the first option in the main folder, or else the first option, and maps each other
        ' option to it. For example, group [X\a.ipt, Main\a.ipt] gives X\a.ipt → Main\a.ipt. The
        ' map is not cleared here, so the result also counts earlier entries.
        For Each group In ConflictGroup.BuildGroups(documentPaths, mainAssemblyPath)
            Dim keep = If(group.Options.FirstOrDefault(Function(o) o.IsInMainFolder), group.Options.First())
            For Each opt In group.Options.Where(Function(o) o IsNot keep)
                conflicts(opt.FullPath) = keep.FullPath
            Next
        Next
        Return conflicts.Count > 0
    End Function

    Private Sub DisplayConflicts(conflicts As Dictionary(Of String, String))
        ListView_KONFLIKTY.Items.Clear()
        Dim number As Integer = 0
        ' Rows are sorted by the duplicate's file name and numbered from 1. The kept copy is shown
        ' as the row's AdditionalFilePath.
        For Each kvp In conflicts.OrderBy(Function(k) Path.GetFileName(k.Key))
            number += 1
            ListView_KONFLIKTY.Items.Add(New ListViewItemModel(kvp.Key, "", "", Me) With {.ItemNumber = number, .AdditionalFilePath = kvp.Value})
        Next
        TabItem_KONFLIKTY.IsEnabled = True
        ZAKŁADKI.SelectedItem = TabItem_KONFLIKTY
    End Sub

    ''' <summary>
    ''' Podmiana standardowa (ReplaceReference, ten sam InternalName) w złożeniach i rysunkach
    ''' projektu; zwraca liczbę podmienionych odniesień.
    ''' </summary>
    Private Function ResolveConflicts(app As Inventor.Application, asmDoc As AssemblyDocument, conflicts As Dictionary(Of String, String), save As Boolean) As Integer
        Dim replaced As Integer = 0
        ' Parents are every assembly and drawing in the tree plus asmDoc itself, without
        ' duplicates.
        Dim parents = builder.UniqueDocuments.
            Where(Function(p) p.EndsWith(".iam", StringComparison.OrdinalIgnoreCase) OrElse p.EndsWith(".idw", StringComparison.OrdinalIgnoreCase)).
            Concat({asmDoc.FullFileName}).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        ' Documents that are themselves duplicates are skipped, since references to them are being
        ' replaced.
        For Each parentPath In parents.Where(Function(p) Not conflicts.ContainsKey(p))
            WithDocument(parentPath, save,
                         Sub(doc)
                             replaced += ReplaceReferencesInDocumentCounted(doc, conflicts)
                         End Sub)
        Next
        Return replaced
    End Function

    Private Sub Btn_KONFLIKTYTAB_ROZWIĄŻ_Click(sender As Object, e As RoutedEventArgs) Handles Btn_KONFLIKTYTAB_ROZWIĄŻ.Click
        ' The dialog is modal, and handlers are attached to this one instance. Its events come
        ' back here while it is open.
        Dim okno As New OknoResolveConflicts(_conflictGroups) With {.Owner = Me}
        AddHandler okno.ResolveRequested, AddressOf OknoResolveConflicts_ResolveRequested
        AddHandler okno.ReplaceSelectedVariantRequested, AddressOf OknoResolveConflicts_ReplaceSelectedVariantRequested
        AddHandler okno.OpenFileInInventorRequested, AddressOf OknoResolveConflicts_OpenFileInInventorRequested
        AddHandler okno.OpenGroupInTemporaryIamRequested, AddressOf OknoResolveConflicts_OpenGroupInTemporaryIamRequested
        okno.ShowDialog()

        ' Only when no conflicts are left after the dialog does the list empty and the next step
        ' appear.
        If conflictDictionary.Count = 0 Then
            ListView_KONFLIKTY.Items.Clear()
            Btn_Dalej_3.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub OknoResolveConflicts_ResolveRequested(sender As Object, e As ConflictResolveRequestedEventArgs)
        Spinner.Start(hwndOknoGlowne, Me, Nothing, "Rozwiązywanie konfliktów...")
        Spinner_ClearStage()
        SetBusyState(True)
        Try
            RunWithCleanerWhiteBackgroundAndFrozenInventor(Sub()
                                                               ' Set after Spinner_ClearStage, so this work shows
                                                               ' stages out of 5.
                                                               _currentSpinnerStage = 0
                                                               _totalSpinnerStages = 5
                                                               ConflictResolveRequestedHandler(sender, e)
                                                           End Sub)
        Catch ex As Exception
            ' Errors are not shown here; they go back to the dialog through the event arguments.
            e.OperationSucceeded = False
            e.Message = ex.Message
        Finally
            StopSpinnerSafely()
            SetBusyState(False)
        End Try
    End Sub

    Private Sub OknoResolveConflicts_OpenFileInInventorRequested(sender As Object, e As ConflictFileOpenInInventorRequestedEventArgs)
        Try
            _inventor.Documents.Open(e.FullPath, True).Activate()
            ' Success is set only after both opening and activating worked.
            e.Succeeded = True
        Catch ex As Exception
            e.Message = ex.Message
        End Try
    End Sub

    ''' <summary>Wstawia wszystkie warianty grupy obok siebie do nowego, niezapisanego złożenia.</summary>
    Private Sub OknoResolveConflicts_OpenGroupInTemporaryIamRequested(sender As Object, e As ConflictGroupOpenInTemporaryIamRequestedEventArgs)
        Try
            ' A new visible assembly from the default template, which is never saved here.
            Dim tempAsm = CType(_inventor.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject, _inventor.FileManager.GetTemplateFile(DocumentTypeEnum.kAssemblyDocumentObject), True), AssemblyDocument)
            Dim offset As Double = 0
            For Each variantPath In e.FullPaths
                Dim matrix = _inventor.TransientGeometry.CreateMatrix()
                matrix.SetTranslation(_inventor.TransientGeometry.CreateVector(offset, 0, 0))
                tempAsm.ComponentDefinition.Occurrences.Add(variantPath, matrix)
                ' Each variant is placed 50 units further along X. Inventor's API lengths are in
                ' centimetres, so the parts sit 50 cm apart.
                offset += 50
            Next
            tempAsm.DisplayName = "PORÓWNANIE " & e.GroupFileName
            tempAsm.Activate()
            e.Succeeded = True
        Catch ex As Exception
            e.Message = ex.Message
        End Try
    End Sub

    Private Sub Btn_KONFLIKTYTAB_ZAKONCZ_Click(sender As Object, e As RoutedEventArgs) Handles Btn_KONFLIKTYTAB_ZAKONCZ.Click
        CheckConflictsStep()
    End Sub

    ''' <summary>Sprawdza konflikty nazw; bez konfliktów otwiera krok kopiowania.</summary>
    Private Sub CheckConflictsStep()
        ' Cleared first because CheckConflictsInList only adds entries.
        conflictDictionary.Clear()
        Dim hasConflicts = CheckConflictsInList(builder.UniqueDocuments, builder.TreeRoot.FilePath, conflictDictionary)
        _conflictGroups = BuildConflictGroups(builder.UniqueDocuments, builder.TreeRoot.FilePath)
        DisplayConflicts(conflictDictionary)
        ' With conflicts only the resolve button shows; without conflicts only the next-step
        ' button shows.
        Btn_KONFLIKTYTAB_ROZWIĄŻ.Visibility = If(hasConflicts, Visibility.Visible, Visibility.Collapsed)
        Btn_Dalej_3.Visibility = If(hasConflicts, Visibility.Collapsed, Visibility.Visible)
        txtStatus.Text = If(hasConflicts, $"Konflikty nazw: {_conflictGroups.Count}. Rozwiąż je przed kopiowaniem.", "Brak konfliktów nazw.")
    End Sub

#End Region

#Region "Kroki okna"

    Private Sub UpdateNumberingDescription()
        ' Continuation mode is the unchecked box. It shows the numbering panel and disables the
        ' prefix box, because the prefix then comes from the root file name.
        Dim continuation = Not chck_box_NowyProjekt.IsChecked.GetValueOrDefault(False)
        Panel_NumeracjaKontynuacja.Visibility = If(continuation, Visibility.Visible, Visibility.Collapsed)
        txt_PrefixUzytkownika.IsEnabled = Not continuation
        txtOpisNumeracji.Text = "Kontynuacja: nazwy zgodne ze schematem zostają, nowe pliki dostają kolejne wolne numery z prefixem głównego złożenia."
    End Sub

    Private Sub chck_box_NowyProjekt_Changed(sender As Object, e As RoutedEventArgs) Handles chck_box_NowyProjekt.Checked, chck_box_NowyProjekt.Unchecked
        ' Skips the update while the panel property is still Nothing.
        If Panel_NumeracjaKontynuacja IsNot Nothing Then UpdateNumberingDescription()
    End Sub

    Private Sub ReadOptions()
        isNewProject = chck_box_NowyProjekt.IsChecked.GetValueOrDefault(False)
        IncludeDrawings = chck_box_Rysunki.IsChecked.GetValueOrDefault(False)
        ' New project takes the typed prefix, trimmed. Continuation takes the root name up to the
        ' first '-', e.g. "ABC-100-01.iam" gives "ABC"; a name without '-' is used whole.
        userPrefix = If(isNewProject, txt_PrefixUzytkownika.Text.Trim(),
                        Path.GetFileNameWithoutExtension(builder.TreeRoot.FilePath).Split("-"c)(0))
    End Sub

    Private Sub Btn_Start_Click(sender As Object, e As RoutedEventArgs) Handles Btn_Start.Click
        ' Does nothing until the tree is built. A new project also needs a non-blank prefix.
        If builder Is Nothing OrElse builder.TreeRoot Is Nothing Then Return
        If chck_box_NowyProjekt.IsChecked.GetValueOrDefault(False) AndAlso String.IsNullOrWhiteSpace(txt_PrefixUzytkownika.Text) Then
            MessageBox.Show("Prefix użytkownika nie może być pusty!", "Błąd prefixu", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ReadOptions()
        FillPartLists()
        StackPanel_SchematNazw.Visibility = Visibility.Collapsed
        ZAKŁADKI.Visibility = Visibility.Visible
        ZAKŁADKI.SelectedItem = TabItem_NORMALNE
        Ico_Wstecz_1.Visibility = Visibility.Visible
        Btn_Dalej_2.Visibility = Visibility.Visible
    End Sub

    Private Sub FillPartLists()
        FillList(ListView_NORMALNE, builder.NormalPartsDocuments)
        FillList(ListView_KUPNE, builder.PurchasedPartsDocuments)
        FillList(ListView_ODNIESIENIE, builder.ReferenceOnlyDocuments)
        ' Refreshes the move buttons; the lists were refilled just before.
        OnIsSelectedChanged()
    End Sub

    Private Sub FillList(list As ListView, paths As IEnumerable(Of String))
        list.Items.Clear()
        Dim number As Integer = 0
        ' Rows are sorted by file name, ignoring case, and numbered from 1. The part number comes
        ' from the matching tree node, or is blank if none is found.
        For Each p In paths.OrderBy(Function(x) Path.GetFileName(x), StringComparer.OrdinalIgnoreCase)
            number += 1
            Dim node = FindNode(builder.TreeRoot, p)
            list.Items.Add(New ListViewItemModel(p, "   ", If(node?.PartNumber, ""), Me) With {.ItemNumber = number})
        Next
    End Sub

    Private Shared Function FindNode(node As AssemblyTreeNode, filePath As String) As AssemblyTreeNode
        ' Depth-first, parent before children; the first match wins, and Nothing comes back when
        ' no node matches.
        If node Is Nothing Then Return Nothing
        If SamePathForConflictReplace(node.FilePath, filePath) Then Return node
        For Each child In node.Children
            Dim found = FindNode(child, filePath)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Private Sub Ico_Wstecz_1_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Ico_Wstecz_1.MouseLeftButtonUp
        ZAKŁADKI.Visibility = Visibility.Hidden
        StackPanel_SchematNazw.Visibility = Visibility.Visible
        Ico_Wstecz_1.Visibility = Visibility.Collapsed
        Btn_Dalej_2.Visibility = Visibility.Collapsed
        Btn_Dalej_3.Visibility = Visibility.Collapsed
        Btn_Podglad.Visibility = Visibility.Collapsed
        Btn_Kopiuj.Visibility = Visibility.Collapsed
    End Sub

    Private Sub Btn_Dalej_2_Click(sender As Object, e As RoutedEventArgs) Handles Btn_Dalej_2.Click
        Btn_Dalej_2.Visibility = Visibility.Collapsed
        ' Hidden first; CheckConflictsStep shows the next button again only when there are no
        ' conflicts.
        CheckConflictsStep()
    End Sub

    Private Sub Btn_Dalej_3_Click(sender As Object, e As RoutedEventArgs) Handles Btn_Dalej_3.Click
        Btn_Dalej_3.Visibility = Visibility.Collapsed
        ZAKŁADKI.SelectedItem = TabItem_ZMIANY
        ' The preview is hidden only for option 3 with a new project, the same case in which no
        ' drawings folder is created.
        Btn_Podglad.Visibility = If(radioOption3.IsChecked.GetValueOrDefault(False) AndAlso isNewProject, Visibility.Collapsed, Visibility.Visible)
        Btn_Kopiuj.Visibility = Visibility.Visible
        Btn_Kopiuj.IsEnabled = True
    End Sub

    ''' <summary>Podgląd nowych nazw (Notatnik) na drzewie piaskownicy, bez zmiany czegokolwiek.</summary>
    Private Sub Btn_Podglad_Click(sender As Object, e As RoutedEventArgs) Handles Btn_Podglad.Click
        ReadOptions()
        ' The renamer gets its own empty name map and works on the sandbox tree.
        Dim renamer As New RenameFilesSmart(activeAssemblyDoc, New Dictionary(Of String, String), builder.NormalPartsDocuments,
                                            builder.DrawingDocuments, IncludeDrawings, userPrefix, isNewProject)
        ' In continuation mode the tree is scanned first, using the simple or full rename test
        ' that matches the chosen mode.
        If Not isNewProject Then
            Dim simple = radioOption2.IsChecked.GetValueOrDefault(False)
            renamer.DetectUsedNames(builder.TreeRoot, Function(p) If(simple, renamer.ShouldRenameSimple(p), renamer.ShouldRename(p)))
        End If
        If radioOption2.IsChecked.GetValueOrDefault(False) Then
            renamer.ProcessFilesSimple(builder.TreeRoot, userPrefix, True)
        Else
            renamer.ProcessFilesByLevel(builder.TreeRoot, userPrefix, True)
        End If
    End Sub

    Private Sub Btn_Folder_Click(sender As Object, e As RoutedEventArgs) Handles Btn_Folder.Click
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.Description = "Folder, w którym powstanie nowy projekt", .SelectedPath = If(targetParentFolder, "")}
            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                targetParentFolder = dialog.SelectedPath
                txtStatus.Text = "Folder docelowy: " & targetParentFolder
            End If
        End Using
    End Sub

    Private Sub Btn_OtworzFolder_Click(sender As Object, e As RoutedEventArgs) Handles Btn_OtworzFolder.Click
        If Not String.IsNullOrWhiteSpace(newFolderPath) AndAlso Directory.Exists(newFolderPath) Then
            ' The path is quoted so folders with spaces open correctly.
            Process.Start("explorer.exe", $"""{newFolderPath}""")
        End If
    End Sub

    Private Sub Btn_ZAMKNIJ_Click(sender As Object, e As RoutedEventArgs) Handles Btn_ZAMKNIJ.Click
        Close()
    End Sub

    Private Sub LOGO_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles LOGO.MouseLeftButtonDown
        About.Visibility = If(About.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Sub

    Private Sub MyTreeView_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles MyTreeView.SelectedItemChanged
        ' Selections that are not tree nodes are ignored.
        Dim node = TryCast(e.NewValue, AssemblyTreeNode)
        If node Is Nothing Then Return
        ShowFileInfo(node.FilePath)
    End Sub

    Private Sub ShowFileInfo(filePath As String)
        ' Shows the name and full path, then BOM type and part number if the file is in the tree,
        ' and a drawing line when it has one.
        Dim node = If(builder Is Nothing, Nothing, FindNode(builder.TreeRoot, filePath))
        myTextBlock.Text = Path.GetFileName(filePath) & vbCrLf & filePath &
            If(node Is Nothing, "", vbCrLf & $"BOM: {node.BOMType}   Part Number: {node.PartNumber}" &
               If(node.HasDrawing, vbCrLf & "Rysunek: " & Path.GetFileName(node.DrawingPath), ""))
    End Sub

    Private Sub ListView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListView_NORMALNE.SelectionChanged, ListView_KUPNE.SelectionChanged, ListView_ZMIANY.SelectionChanged
        Dim selected = CType(sender, ListView).SelectedItem
        ' Takes the path from whichever of the two row types is selected. Rows of another type
        ' give no path and leave the info text unchanged.
        Dim filePath As String = If(TryCast(selected, ListViewItemModel)?.FullFilePath, TryCast(selected, ChangedBOMStructureItem)?.FullFilePath)
        If Not String.IsNullOrEmpty(filePath) Then ShowFileInfo(filePath)
    End Sub

    ''' <summary>Spacja zaznacza / odznacza zaznaczone wiersze.</summary>
    Private Sub ListView_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles ListView_NORMALNE.PreviewKeyDown, ListView_KUPNE.PreviewKeyDown, ListView_ZMIANY.PreviewKeyDown
        If e.Key <> Key.Space Then Return
        ' Every highlighted row has its checkbox flipped. The selection is copied first with
        ' ToList.
        For Each item In CType(sender, ListView).SelectedItems.Cast(Of Object)().ToList()
            If TypeOf item Is ListViewItemModel Then
                DirectCast(item, ListViewItemModel).IsSelected = Not DirectCast(item, ListViewItemModel).IsSelected
            ElseIf TypeOf item Is ChangedBOMStructureItem Then
                DirectCast(item, ChangedBOMStructureItem).IsSelected = Not DirectCast(item, ChangedBOMStructureItem).IsSelected
            End If
        Next
        ' Marks Space as handled so the ListView does not act on it as well.
        e.Handled = True
    End Sub

#End Region

#Region "Zmiany struktury BOM"

    ''' <summary>
    ''' Tab names → BOM structures. The same names are stored in each change row as its old and new
    ''' structure.
    ''' </summary>
    Private Shared ReadOnly BomNames As New Dictionary(Of String, BOMStructureEnum) From {
        {"NORMALNE", BOMStructureEnum.kNormalBOMStructure},
        {"KUPNE", BOMStructureEnum.kPurchasedBOMStructure},
        {"ODNIESIENIE", BOMStructureEnum.kReferenceBOMStructure}}

    Private Sub Btn_MoveBom_Click(sender As Object, e As RoutedEventArgs) Handles Btn_NORMALNETAB_KUPNE.Click, Btn_NORMALNETAB_ODNIESIENIE.Click,
                                                                                   Btn_KUPNETAB_NORMALNE.Click, Btn_KUPNETAB_ODNIESIENIE.Click,
                                                                                   Btn_ODNIESIENIETAB_NORMALNE.Click, Btn_ODNIESIENIETAB_KUPNE.Click
        Dim source As ListView
        Dim oldName As String
        ' The button decides the source list, e.g. Btn_NORMALNETAB_KUPNE gives source NORMALNE and
        ' target KUPNE. ODNIESIENIE is the fallback for both source and target.
        If sender Is Btn_NORMALNETAB_KUPNE OrElse sender Is Btn_NORMALNETAB_ODNIESIENIE Then
            source = ListView_NORMALNE : oldName = "NORMALNE"
        ElseIf sender Is Btn_KUPNETAB_NORMALNE OrElse sender Is Btn_KUPNETAB_ODNIESIENIE Then
            source = ListView_KUPNE : oldName = "KUPNE"
        Else
            source = ListView_ODNIESIENIE : oldName = "ODNIESIENIE"
        End If
        Dim newName = If(sender Is Btn_KUPNETAB_NORMALNE OrElse sender Is Btn_ODNIESIENIETAB_NORMALNE, "NORMALNE",
                         If(sender Is Btn_NORMALNETAB_KUPNE OrElse sender Is Btn_ODNIESIENIETAB_KUPNE, "KUPNE", "ODNIESIENIE"))

        Dim changes = source.Items.OfType(Of ListViewItemModel)().Where(Function(i) i.IsSelected).
            Select(Function(i) New ChangedBOMStructureItem(i.FullFilePath, oldName, newName, Me)).ToList()
        ApplyBomChanges(changes, False)
        For Each change In changes
            ' New rows are numbered after the existing ones, e.g. 3 rows make the next two 4 and
            ' 5.
            change.ItemNumber = ListView_ZMIANY.Items.Count + 1
            ListView_ZMIANY.Items.Add(change)
        Next
    End Sub

    Private Sub Btn_ZMIANYTAB_COFNIJ_Click(sender As Object, e As RoutedEventArgs) Handles Btn_ZMIANYTAB_COFNIJ.Click
        Dim undone = ListView_ZMIANY.Items.OfType(Of ChangedBOMStructureItem)().Where(Function(i) i.IsSelected).ToList()
        ' Undo writes each row's old structure back, then removes the rows and refreshes the undo
        ' button.
        ApplyBomChanges(undone, True)
        For Each change In undone
            ListView_ZMIANY.Items.Remove(change)
        Next
        OnChangeSelected()
    End Sub

    ''' <summary>Zapisuje nową (albo przy cofaniu dawną) strukturę BOM w dokumentach i przebudowuje drzewo.</summary>
    Private Sub ApplyBomChanges(changes As List(Of ChangedBOMStructureItem), undo As Boolean)
        If changes.Count = 0 Then Return
        SetBusyState(True)
        Try
            For Each change In changes
                ' The list name is turned back into a BOM structure: the old one for undo, the new
                ' one otherwise.
                Dim target = BomNames(If(undo, change.OldBOMStructure, change.NewBOMStructure))
                ' Each file is opened if needed, given the structure and saved. The tree is
                ' rebuilt once after all files.
                WithDocument(change.FullFilePath, True, Sub(doc) doc.ComponentDefinition.BOMStructure = target)
            Next
            RebuildAssemblyStructure(Nothing, Nothing, Nothing, 0, 100)
            ' The tree now matches the saved files, so no rebuild is needed before copying.
            _needsStructureRebuildBeforeCopy = False
            FillPartLists()
        Catch ex As Exception
            ShowError("Błąd zmiany struktury BOM: " & ex.Message)
        Finally
            SetBusyState(False)
        End Try
    End Sub

#End Region

#Region "Kopiowanie projektu"

    Private Function GetCopyProcessStageCount(useSmartRename As Boolean) As Integer
        If Not useSmartRename Then Return 4
        ' Without smart renaming there are 4 stages. With it there are 20, plus 1 each for the
        ' end-of-part cleanup and sorting settings, e.g. 22 with both on.
        Return 20 + If(My.Settings.CleanFeaturesAfterEOP, 1, 0) + If(My.Settings.DoSorting, 1, 0)
    End Function

    ''' <summary>Krok przycisku KOPIUJ: opcje z okna, aktualna struktura, potem StartCopyProcess.</summary>
    Private Sub ExecuteProjectCopy()
        ReadOptions()
        ' Both maps are emptied so names from an earlier copy cannot carry over into this one.
        documentNewNames.Clear()
        documentNewPaths.Clear()
        If _needsStructureRebuildBeforeCopy Then
            RebuildAssemblyStructure(Nothing, Sub(p) Spinner_UpdateProgress(p), Sub(s) Spinner_UpdateStatus(s), 0, 100)
            _needsStructureRebuildBeforeCopy = False
        End If
        ' Sandbox files on disk must be current, because the copy is made from them.
        SaveOpenDocumentsUnderCleanerWorkspace("przed kopiowaniem")
        StartCopyProcess()
        If Not String.IsNullOrWhiteSpace(newFolderPath) AndAlso Directory.Exists(newFolderPath) Then
            Btn_OtworzFolder.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Nowy folder projektu w folderze docelowym (domyślnie obok projektu źródłowego), nazwany jak
    ''' projekt; zajęta nazwa dostaje _2, _3... (.ipj nazwany prefixem kopiuje CopyFilesToSelectedFolder).
    ''' </summary>
    Private Function CreateNewProjectFolder(builder As BudowanieDrzewaIJegoAnaliza) As String
        Dim baseName = If(String.IsNullOrWhiteSpace(fullName), userPrefix, fullName)
        ' Without a picked folder the parent is the root file's grandparent, e.g.
        ' C:\W\ASM\main.iam gives C:\W. A taken name becomes _2, _3 and so on.
        Dim parent = If(targetParentFolder, Path.GetDirectoryName(Path.GetDirectoryName(builder.TreeRoot.FilePath)))
        Dim folder = Path.Combine(parent, baseName)
        Dim n As Integer = 1
        Do While Directory.Exists(folder)
            n += 1
            folder = Path.Combine(parent, $"{baseName}_{n}")
        Loop
        Directory.CreateDirectory(folder)
        ' The drawings folder is skipped only for option 3 with a new project.
        If Not radioOption3.IsChecked.GetValueOrDefault(False) OrElse Not isNewProject Then
            Directory.CreateDirectory(Path.Combine(folder, RoboFolders.DrawingsName))
        End If
        Return folder
    End Function

    Private Function GetNewMainAssemblyPathFromMap() As String
        Dim rootPath = builder.TreeRoot.FilePath
        ' Looks the root up as a key first, then as a value. If neither matches, the result is an
        ' empty string.
        If documentNewPaths.ContainsKey(rootPath) Then Return documentNewPaths(rootPath)
        ' Po ustawieniu korzenia na kopię jego ścieżka jest już wartością mapy.
        Return If(documentNewPaths.ContainsValue(rootPath), rootPath, String.Empty)
    End Function

    ''' <summary>
    ''' Złożenia skopiowane do nowego folderu wskazują jeszcze pliki piaskownicy: przepina je na kopie,
    ''' zapisuje, a główne złożenie zostaje otwarte jako builder.AssemblyDocument.
    ''' </summary>
    Private Sub ReplaceReferencesInAssemblies()
        Dim newMain = GetNewMainAssemblyPathFromMap()
        ' Every copied assembly except the main one is opened, re-pointed to the copies and saved.
        ' The main assembly is handled last, below.
        For Each newAsmPath In documentNewPaths.Values.Where(Function(p) p.EndsWith(".iam", StringComparison.OrdinalIgnoreCase)).ToList()
            If SamePathForConflictReplace(newAsmPath, newMain) Then Continue For
            WithDocument(newAsmPath, True, Sub(doc) ReplaceReferencesInDocumentCounted(doc, documentNewPaths))
        Next
        ' The main assembly is opened visibly and left open, so later steps can use it through the
        ' builder.
        Dim mainDoc = _inventor.Documents.Open(newMain, True)
        ReplaceReferencesInDocumentCounted(mainDoc, documentNewPaths)
        mainDoc.Save2(True)
        builder.AssemblyDocument = CType(mainDoc, AssemblyDocument)
    End Sub

    ''' <summary>
    ''' Ścieżka po wszystkich krokach: mapa nazw, a przez kopię z piaskownicy także stare pliki. Plik
    ''' piaskownicy, który nie był w niej zapisany, wskazuje jeszcze plik projektu źródłowego: liczy się
    ''' jego kopia w piaskownicy.
    ''' </summary>
    Private Function MapToNewPath(oldPath As String, names As Dictionary(Of String, String)) As String
        ' A source project path becomes its sandbox path, e.g. source C:\W and C:\W\a.ipt give
        ' <sandbox>\a.ipt.
        If Not String.IsNullOrWhiteSpace(_sandboxFolder) AndAlso IsPathInsideFolderForCleaner(oldPath, _sourceProjectFolder) Then
            oldPath = Path.Combine(_sandboxFolder, oldPath.Substring(_sourceProjectFolder.Length).TrimStart(Path.DirectorySeparatorChar))
        End If
        ' Looks in the name map first; otherwise it follows the copy map and then renames the copy
        ' if it was renamed. With no entry it returns Nothing.
        If names.ContainsKey(oldPath) Then Return names(oldPath)
        If documentNewPaths.ContainsKey(oldPath) Then
            Dim copied = documentNewPaths(oldPath)
            Return If(names.ContainsKey(copied), names(copied), copied)
        End If
        Return Nothing
    End Function

    Private Function ReplaceReferencesInDocumentCounted(doc As Document, names As Dictionary(Of String, String)) As Integer
        Dim replaced As Integer = 0
        For Each fd As FileDescriptor In doc.File.ReferencedFileDescriptors
            Dim oldPath As String = fd.FullFileName
            Dim newPath = MapToNewPath(oldPath, names)
            ' Skips when there is no mapping, the path maps to itself, or the new file is not on
            ' disk, so no reference is pointed at a missing file.
            If String.IsNullOrEmpty(newPath) OrElse SamePathForConflictReplace(oldPath, newPath) OrElse Not File.Exists(newPath) Then Continue For
            fd.ReplaceReference(newPath)
            replaced += 1
        Next
        Return replaced
    End Function

    Private Sub ReplaceReferencesInDocument(doc As Document, names As Dictionary(Of String, String))
        Dim replaced = ReplaceReferencesInDocumentCounted(doc, names)
        LogStep($"Podmiana referencji w {Path.GetFileName(doc.FullFileName)}: {replaced}", LOG_COPY)
    End Sub

    ''' <summary>
    ''' Przepina odniesienia OLE (pliki dodatkowe) według mapy; onlyIfMissing ogranicza to do
    ''' odniesień, których pliku nie ma na dysku, a logPrefix poprzedza wpis w logu.
    ''' </summary>
    Private Function ReplaceAdditionalReferencesInDocumentCounted(doc As Document, map As Dictionary(Of String, String), onlyIfMissing As Boolean, logPrefix As String) As Integer
        Dim replaced As Integer = 0
        For Each oleRef In doc.ReferencedOLEFileDescriptors
            Dim oldPath As String = oleRef.FullFileName
            ' Only mapped OLE references change. onlyIfMissing also leaves alone those whose old
            ' file still exists.
            If Not map.ContainsKey(oldPath) Then Continue For
            If onlyIfMissing AndAlso File.Exists(oldPath) Then Continue For
            oleRef.FileDescriptor.ReplaceReference(map(oldPath))
            replaced += 1
        Next
        If replaced > 0 Then LogStep($"{logPrefix}Referencje dodatkowe w {Path.GetFileName(doc.FullFileName)}: {replaced}", LOG_COPY)
        Return replaced
    End Function

    ''' <summary>
    ''' Pliki dodatkowe o tej samej nazwie w różnych folderach piaskownicy dostają nazwy unikalne
    ''' (_2, _3...) i dokumenty, które ich używają, są na nie przepinane.
    ''' </summary>
    Private Sub ResolveAdditionalReferenceNameConflictsInsideSandbox(builder As BudowanieDrzewaIJegoAnaliza, reportStatus As Action(Of String))
        Dim additional = ScanAdditionalReferenceFilesOnce(builder.UniqueDocuments, reportStatus)
        Dim renames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Groups files by name, ignoring case. In each clashing group the first file keeps its
        ' name, and the rest are copied next to themselves with rising suffixes, e.g. three a.xlsx
        ' give a.xlsx, a_2.xlsx and a_3.xlsx, skipping names already taken.
        For Each group In additional.GroupBy(Function(p) Path.GetFileName(p), StringComparer.OrdinalIgnoreCase).Where(Function(g) g.Count() > 1)
            Dim n As Integer = 1
            For Each clash In group.Skip(1)
                Dim newPath As String
                Do
                    n += 1
                    newPath = Path.Combine(Path.GetDirectoryName(clash), $"{Path.GetFileNameWithoutExtension(clash)}_{n}{Path.GetExtension(clash)}")
                Loop While File.Exists(newPath)
                ' The file is copied, not moved, so the original stays where it was.
                File.Copy(clash, newPath)
                renames(clash) = newPath
            Next
        Next
        If renames.Count = 0 Then Return
        ' All existing tree documents are opened and saved with the renamed references. Documents
        ' without a match do not change.
        For Each docPath In builder.UniqueDocuments.Where(Function(p) File.Exists(p)).ToList()
            reportStatus?.Invoke("Przepinanie referencji dodatkowych: " & Path.GetFileName(docPath))
            WithDocument(docPath, True, Sub(doc) ReplaceAdditionalReferencesInDocumentCounted(doc, renames, False, "Piaskownica: "))
        Next
    End Sub

    ''' <summary>Usuwa cechy leżące poniżej znacznika końca części w częściach normalnych.</summary>
    Private Sub DeleteBelowEOPForNormalParts(app As Inventor.Application, normalParts As IEnumerable(Of String), reportProgress As Action(Of Integer), reportStatus As Action(Of String))
        ' Only existing part files (.ipt) are handled.
        Dim parts = normalParts.Where(Function(p) p.EndsWith(".ipt", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(p)).ToList()
        Dim done As Integer = 0
        For Each partPath In parts
            reportStatus?.Invoke("EOP: " & Path.GetFileName(partPath))
            WithDocument(partPath, True,
                         Sub(doc)
                             Dim definition = CType(doc, PartDocument).ComponentDefinition
                             ' Cechy poniżej znacznika końca części mają stan „poza węzłem zatrzymania”.
                             Dim belowEop = CType(definition.Features, IEnumerable).Cast(Of PartFeature)().
                                 Where(Function(f) f.HealthStatus = HealthStatusEnum.kBeyondStopNodeHealth).ToList()
                             ' Features below the end marker were collected into a list first, so
                             ' the feature collection is not changed while it is being walked.
                             For Each feature In belowEop
                                 feature.Delete()
                             Next
                         End Sub)
            done += 1
            ' Progress counts finished parts. At least 1 avoids dividing by zero.
            reportProgress?.Invoke(CInt(done * 100.0 / Math.Max(1, parts.Count)))
        Next
    End Sub

    ''' <summary>originalMap (złożenie → dzieci, kopie) i filteredAssemblyMap: to samo pod nowymi nazwami.</summary>
    Private Sub UpdateMapsAfterRename(builder As BudowanieDrzewaIJegoAnaliza, originalMap As Dictionary(Of String, List(Of String)),
                                      filteredAssemblyMap As Dictionary(Of String, List(Of String)))
        originalMap.Clear()
        componentToAssembliesMap.Clear()
        ' Both maps are rebuilt from the current tree.
        MapTree(builder.TreeRoot)
        filteredAssemblyMap.Clear()
        For Each kvp In originalMap
            ' Keys and children that have a new name are replaced by it; the rest stay as they
            ' are.
            Dim newKey = If(documentNewNames.ContainsKey(kvp.Key), documentNewNames(kvp.Key), kvp.Key)
            filteredAssemblyMap(newKey) = kvp.Value.Select(Function(c) If(documentNewNames.ContainsKey(c), documentNewNames(c), c)).ToList()
        Next
    End Sub

    ''' <summary>
    ''' Nadaje plikom nowe nazwy: kopie w nowym folderze są przenoszone, rysunki z piaskownicy
    ''' kopiowane do folderu rysunków.
    ''' </summary>
    Private Sub CopyFilesAndPrepare(names As Dictionary(Of String, String), progress As IProgress(Of Integer), reportStatus As Action(Of String),
                                    startPercent As Integer, endPercent As Integer)
        Dim done As Integer = 0
        For Each kvp In names.ToList()
            ' Counted before the skip checks, so skipped entries still move the bar forward.
            done += 1
            If Not File.Exists(kvp.Key) OrElse SamePathForConflictReplace(kvp.Key, kvp.Value) Then Continue For
            reportStatus?.Invoke($"{Path.GetFileName(kvp.Key)} → {Path.GetFileName(kvp.Value)}")
            Directory.CreateDirectory(Path.GetDirectoryName(kvp.Value))
            ' Files already inside the new folder are moved to their new name. The rest are
            ' copied, so sandbox files stay where they were.
            If IsPathInsideFolderForCleaner(kvp.Key, newFolderPath) Then
                File.Move(kvp.Key, kvp.Value)
            Else
                File.Copy(kvp.Key, kvp.Value, True)
            End If
            ' For example, start 20, end 60, 5 names and done 2 give 20 + CInt(2*40/5) = 36.
            progress?.Report(startPercent + CInt(done * (endPercent - startPercent) / Math.Max(1, names.Count)))
        Next
    End Sub

    ''' <summary>
    ''' Przepina odniesienia wszystkich dokumentów po zmianie nazw (replaceReferences) i wpisuje
    ''' nową nazwę jako Part Number (setPartNumbers). Zwraca nową ścieżkę głównego złożenia.
    ''' </summary>
    Private Function FinalizeCopiedDocuments(app As Inventor.Application, filteredMap As Dictionary(Of String, List(Of String)), names As Dictionary(Of String, String),
                                             progress As IProgress(Of Integer), reportStatus As Action(Of String), startPercent As Integer, endPercent As Integer,
                                             replaceReferences As Boolean, setPartNumbers As Boolean) As String
        Dim mainFile = MapToNewPath(builder.TreeRoot.FilePath, names)
        ' Falls back to the unrenamed root when it has no mapping but still exists.
        If String.IsNullOrEmpty(mainFile) AndAlso File.Exists(builder.TreeRoot.FilePath) Then mainFile = builder.TreeRoot.FilePath
        ' The main file is left out here; its references are handled elsewhere.
        Dim documents = names.Values.Concat(filteredMap.Keys).Where(Function(p) File.Exists(p) AndAlso Not SamePathForConflictReplace(p, mainFile)).
            Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Dim done As Integer = 0
        For Each docPath In documents
            done += 1
            reportStatus?.Invoke("Finalizacja: " & Path.GetFileName(docPath))
            WithDocument(docPath, True,
                         Sub(doc)
                             If replaceReferences Then ReplaceReferencesInDocumentCounted(doc, names)
                             ' Only non-drawing files that are rename targets get a part number,
                             ' the file name without extension, e.g. ABC-001.ipt gets "ABC-001".
                             If setPartNumbers AndAlso Not docPath.EndsWith(".idw", StringComparison.OrdinalIgnoreCase) AndAlso names.ContainsValue(docPath) Then
                                 doc.PropertySets("Design Tracking Properties").Item("Part Number").Value = Path.GetFileNameWithoutExtension(docPath)
                             End If
                         End Sub)
            progress?.Report(startPercent + CInt(done * (endPercent - startPercent) / Math.Max(1, documents.Count)))
        Next
        ' An empty string tells the caller that no main assembly exists on disk.
        Return If(File.Exists(mainFile), mainFile, String.Empty)
    End Function

    Private Sub EnsureModelBrowserVisible(doc As Document)
        ' Errors are logged, not thrown, so a missing pane does not stop the copy.
        Try
            Dim pane = doc.BrowserPanes.Item("Model")
            pane.Visible = True
            pane.Activate()
        Catch ex As Exception
            LogCleanerDebug("Przeglądarka modelu: " & ex.Message)
        End Try
    End Sub

    Private Function GetActiveDesignViewName(asmDoc As AssemblyDocument) As String
        ' An empty string covers both no active view and a failed read;
        ' SetDesignViewRepresentation ignores it.
        Try
            Return asmDoc.ComponentDefinition.RepresentationsManager.ActiveDesignViewRepresentation.Name
        Catch
            Return String.Empty
        End Try
    End Function

    Private Sub SetDesignViewRepresentation(doc As Document, viewName As String)
        If String.IsNullOrWhiteSpace(viewName) Then Return
        For Each rep As DesignViewRepresentation In CType(doc, AssemblyDocument).ComponentDefinition.RepresentationsManager.DesignViewRepresentations
            ' The first view whose name matches, ignoring case, is activated. No match leaves the
            ' current view as it was.
            If String.Equals(rep.Name, viewName, StringComparison.OrdinalIgnoreCase) Then
                rep.Activate()
                Return
            End If
        Next
    End Sub

    Private Sub UpdateNewAssembly(doc As Document)
        doc.Update2(True)
        doc.Save2(True)
    End Sub

    Private Sub RebuildDocument(doc As Document, progress As IProgress(Of Integer), reportStatus As Action(Of String), startPercent As Integer, endPercent As Integer)
        reportStatus?.Invoke("Przebudowa: " & Path.GetFileName(doc.FullFileName))
        progress?.Report(startPercent)
        ' Rebuild2(True) rebuilds the whole document before it is saved. Only the start and end
        ' percents are reported.
        doc.Rebuild2(True)
        doc.Save2(True)
        progress?.Report(endPercent)
    End Sub

    ''' <summary>Włącza widoki BOM (strukturalny i tylko części) i zapisuje złożenie.</summary>
    Private Sub UpdateBom(doc As Document)
        Dim bom = CType(doc, AssemblyDocument).ComponentDefinition.BOM
        bom.StructuredViewEnabled = True
        bom.PartsOnlyViewEnabled = True
        doc.Update2(True)
        doc.Save2(True)
    End Sub

    ''' <summary>
    ''' Przenosi foldery TEMP i OldVersions nowego projektu do folderu USUN, a piaskownicę w TEMP
    ''' usuwa razem z jej projektem z listy projektów (aktywny jest już nowy projekt albo, po kopii bez zmiany
    ''' nazw, projekt sprzed otwarcia okna).
    ''' </summary>
    Private Sub CleanUpProjectFolders(projectFolder As String, reportProgress As Action(Of Integer), reportStatus As Action(Of String))
        Dim usun = Path.Combine(projectFolder, "USUN")
        ' Only the TEMP and OldVersions folders that exist are moved.
        Dim folders = {RoboFolders.TempName, "OldVersions"}.Select(Function(n) Path.Combine(projectFolder, n)).Where(AddressOf Directory.Exists).ToList()
        Dim done As Integer = 0
        For Each folder In folders
            reportStatus?.Invoke("Przenoszenie do USUN: " & Path.GetFileName(folder))
            Directory.CreateDirectory(usun)
            Dim target = Path.Combine(usun, Path.GetFileName(folder))
            ' A name already in USUN gets a timestamp suffix instead of clashing.
            If Directory.Exists(target) Then target &= "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Directory.Move(folder, target)
            done += 1
            ' folders.Count is at least 1 inside the loop, so the division is always defined.
            reportProgress?.Invoke(CInt(done * 100.0 / folders.Count))
        Next
        Dim sandboxProject As DesignProject = Nothing
        For Each p As DesignProject In _inventor.DesignProjectManager.DesignProjects
            ' The sandbox project is found by its .ipj path and removed from Inventor's list
            ' before its folder is deleted with all contents.
            If SamePathForConflictReplace(p.FullFileName, _sandboxIpjPath) Then sandboxProject = p
        Next
        sandboxProject?.Remove()
        If Directory.Exists(_sandboxFolder) Then Directory.Delete(_sandboxFolder, True)
    End Sub

#End Region

End Class

' The project copy both ROBO CLEANER and ROBO START make, outside the window class.
Friend Module ProjectIpjCopy
    ''' <summary>Kopia .ipj, której folder roboczy to folder samego pliku (".\").</summary>
    Friend Sub CopyProjectIpjWithLocalWorkspace(sourceIpjPath As String, targetIpjPath As String)
        Directory.CreateDirectory(Path.GetDirectoryName(targetIpjPath))
        Dim xml = XDocument.Load(sourceIpjPath)
        ' Every Path inside any Workspace element is set to ".\", making the workspace the .ipj's
        ' own folder. The rest of the file is kept.
        For Each workspacePath In xml.Descendants().Where(Function(e) e.Name.LocalName = "Workspace").
                                      SelectMany(Function(w) w.Elements().Where(Function(e) e.Name.LocalName = "Path"))
            workspacePath.Value = ".\"
        Next
        xml.Save(targetIpjPath)
    End Sub
End Module
