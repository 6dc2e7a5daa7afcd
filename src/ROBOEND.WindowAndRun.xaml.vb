Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Inventor

''' <summary>
''' ROBO END: okno, wybór folderu i przebieg, który uruchamia kolejno generatory z pozostałych
''' części klasy (PDF, DXF, DXF LASER, kopia DXF do WYSLANE, STP bieżące i otwarte, STP
''' reprezentacji, MAPA, widok).
''' </summary>
Partial Public Class ROBOEND

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _export As ExportHelper
    Private ReadOnly uiDispatcher As Dispatcher
    Private canContinueTcs As TaskCompletionSource(Of Boolean)
    Private ReadOnly _generatedLaserDxfPaths As New List(Of String)
    Private _cancellation As CancellationTokenSource

    ''' <summary>
    ''' Set to a new source at each START, so a cancel from an earlier run cannot reach this one;
    ''' btnCancel_Click cancels it and every step receives its token.
    ''' </summary>
    Private Const WYSLANE_FOLDER As String = "WYSLANE"
    Private Const STP_VIEW_KEYWORD As String = "STP"

    Public Property SelectedFolderPath As String

    Private ReadOnly Property InventorApp As Inventor.Application
        Get
            Return _inventor
        End Get
    End Property

    ''' <summary>
    ''' The window needs an open assembly: activeDoc stays Nothing for any other active document,
    ''' and START then refuses to run.
    ''' </summary>
    Public Sub New(app As Inventor.Application)
        InitializeComponent()
        _inventor = app
        _export = New ExportHelper(app)
        uiDispatcher = Dispatcher
        activeDoc = TryCast(app.ActiveDocument, AssemblyDocument)

        Dim ver = GetType(ROBOEND).Assembly.GetName().Version
        If ver IsNot Nothing Then txtVersion.Text = $"WERSJA: {ver.Major}.{ver.Minor}.{ver.Build}"

        ' The output folder starts as the workspace; the folder button can change it before START.
        SelectedFolderPath = app.DesignProjectManager.ActiveDesignProject.WorkspacePath
        txtFolder.Text = SelectedFolderPath
        LoadDrawings()
    End Sub

    ''' <summary>Rysunki projektu (folder rysunków w folderze roboczym), wszystkie zaznaczone.</summary>
    Private Sub LoadDrawings()
        ' Cleared first so that a repeated load does not list the same drawing twice.
        lstRysunki.Items.Clear()
        Dim workspacePath As String = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Dim drawingsFolder = Path.Combine(workspacePath, RoboFolders.DrawingsName)
        ' With no drawings folder the list stays empty and the counter reads "0 z 0".
        If Not Directory.Exists(drawingsFolder) Then
            lblDetailProgress2.Text = "Brak folderu rysunków: " & drawingsFolder
            OnIsSelectedChanged()
            Return
        End If
        ' Uses the same filter as GenerateMap (top level only, no "~" files), sorted by name;
        ' every drawing starts selected.
        For Each idw In New DirectoryInfo(drawingsFolder).GetFiles("*.idw", SearchOption.TopDirectoryOnly).Where(Function(f) Not f.Name.StartsWith("~")).OrderBy(Function(f) f.Name)
            lstRysunki.Items.Add(New ListViewItemModel(idw.FullName, "", "", Me) With {.IsSelected = True})
        Next
        OnIsSelectedChanged()
    End Sub

    Public Sub OnIsSelectedChanged() Implements TeldenexWindow.OnIsSelectedChanged
        ' For example, 3 of 5 items selected gives "Rysunki do eksportu: 3 z 5". The items receive
        ' Me, and LoadDrawings calls this after each load.
        Dim selected = lstRysunki.Items.OfType(Of ListViewItemModel)().Count(Function(i) i.IsSelected)
        lblProgress.Text = $"Rysunki do eksportu: {selected} z {lstRysunki.Items.Count}"
    End Sub

    Private Sub btnFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnFolder.Click
        ' If() turns a Nothing path into an empty start path; a cancelled dialog leaves the folder
        ' unchanged.
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.Description = "Folder wyników ROBO END", .SelectedPath = If(SelectedFolderPath, "")}
            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                SelectedFolderPath = dialog.SelectedPath
                txtFolder.Text = SelectedFolderPath
            End If
        End Using
    End Sub

    Private Sub btnContinue_Click(sender As Object, e As RoutedEventArgs) Handles btnContinue.Click
        ' TrySetResult with ?. does nothing when no wait is pending and does not throw on a second
        ' click.
        canContinueTcs?.TrySetResult(True)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Ends any pending wait with False and also cancels the token, which stops the running
        ' step at its next token check.
        canContinueTcs?.TrySetResult(False)
        _cancellation?.Cancel()
    End Sub

    Private Async Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click
        ' Both an output folder and an assembly are required before anything is written.
        If String.IsNullOrWhiteSpace(SelectedFolderPath) OrElse activeDoc Is Nothing Then
            MessageBox.Show("Wybierz folder wyników.", "ROBO END", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' Only checked drawings are passed to PDF and DXF; paths compare case-insensitively, as
        ' Windows paths do.
        Dim drawings As New HashSet(Of String)(lstRysunki.Items.OfType(Of ListViewItemModel)().Where(Function(i) i.IsSelected).Select(Function(i) i.FullFilePath), StringComparer.OrdinalIgnoreCase)
        ' PDF i DXF zostawiają otwarte rysunki, które otworzyły; MAPA zamyka je, a te otwarte przez użytkownika przed START zostawia.
        Dim otwarteUzytkownika = ROBOENDMapa.OtwarteDokumenty(_inventor)
        ' Results meant to be sent go to the WYSLANE subfolder of the chosen folder.
        Dim wyslaneFolder = Path.Combine(SelectedFolderPath, WYSLANE_FOLDER)
        ' Steps compare file times against this moment; for example, UsunNowo deletes PDFs written
        ' before it.
        buildStartTime = DateTime.Now
        _cancellation = New CancellationTokenSource()
        Dim token = _cancellation.Token
        ' Locks the inputs so the selection, folder and START cannot change mid-run.
        SetBusyState(True)

        ' The steps run strictly in order, each awaited, because later ones depend on files or
        ' document state left by earlier ones: the DXF copy needs step 2 and 3 output, and MAPA
        ' needs the drawings PDF and DXF left open.
        Try
            lblProgress.Text = "1/9 PDF"
            Await GeneratePDFs(drawings, buildStartTime, token)
            lblProgress.Text = "2/9 DXF"
            Await GenerateDXFs(drawings, buildStartTime, token)
            lblProgress.Text = "3/9 DXF LASER"
            Await GenerateDXFs(drawings, buildStartTime, token, True)
            lblProgress.Text = "4/9 DXF → " & WYSLANE_FOLDER
            Await CopyDxf(wyslaneFolder, buildStartTime, token)
            lblProgress.Text = "5/9 STP"
            Await GenerateSTPCurrent(activeDoc, buildStartTime, token)
            lblProgress.Text = "6/9 STP OTWARTE"
            ' OPEN i CLOSE pracują na aktywnym dokumencie, a PDF i DXF zostawiły aktywnym ostatni otwarty rysunek.
            activeDoc.Activate()
            ' OPEN and CLOSE bracket the open-state STP export so the assembly's state is switched
            ' before it and switched back after it.
            Call New ThisRule_OPEN_CLOSE(_inventor, ThisRule_OPEN_CLOSE.StateMode.Open, False).Start()
            Await GenerateSTPCurrentOTWARTE(activeDoc, buildStartTime, token)
            Call New ThisRule_OPEN_CLOSE(_inventor, ThisRule_OPEN_CLOSE.StateMode.Close, False).Start()
            lblProgress.Text = "7/9 STP reprezentacji"
            Await GenerateSTPFromViewRepsToSTPFolder(activeDoc, STP_VIEW_KEYWORD, buildStartTime, token)
            lblProgress.Text = "8/9 MAPA"
            Await GenerateMap(activeDoc, wyslaneFolder, buildStartTime, token, otwarteUzytkownika)
            lblProgress.Text = "9/9 WIDOK"
            ' The view image goes straight into the chosen folder, since a non-empty target folder
            ' overrides the "JPG" folder name.
            Await GenerateJPG(activeDoc, "JPG", SelectedFolderPath, buildStartTime, token)

            lblProgress.Text = "Zakończono."
            lblDetailProgress4.Text = SelectedFolderPath
            MessageBox.Show("ROBO END zakończony.", "ROBO END", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As OperationCanceledException
            ' This catch must stay before the general one: OperationCanceledException, and the
            ' TaskCanceledException from Task.Delay, both derive from Exception.
            lblProgress.Text = "Przerwano."
        Catch ex As Exception
            lblProgress.Text = "Błąd."
            MessageBox.Show("Błąd ROBO END: " & ex.Message, "ROBO END", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs on success, cancel and error alike, so the buttons and cursor always return to
            ' idle.
            SetWaitingForUserState(False)
            SetBusyState(False)
        End Try
    End Sub

    Private Sub SetBusyState(busy As Boolean)
        ' Goes through the dispatcher so it can be called from a worker thread as well as the UI
        ' thread.
        uiDispatcher.Invoke(Sub()
                                btnStart.IsEnabled = Not busy
                                btnFolder.IsEnabled = Not busy
                                lstRysunki.IsEnabled = Not busy
                                ' Nothing restores the window's default cursor.
                                Cursor = If(busy, System.Windows.Input.Cursors.Wait, Nothing)
                            End Sub)
    End Sub

    ''' <summary>Po PDF-ach użytkownik ma 10 s, by je sprawdzić i kliknąć DALEJ (albo PRZERWIJ).</summary>
    Private Sub SetWaitingForUserState(waiting As Boolean)
        uiDispatcher.Invoke(Sub()
                                ' Cursor is cleared while waiting so the user can click; when not
                                ' waiting the current cursor is kept.
                                btnContinue.Visibility = If(waiting, Visibility.Visible, Visibility.Collapsed)
                                btnCancel.Visibility = If(waiting, Visibility.Visible, Visibility.Collapsed)
                                btnStart.IsEnabled = Not waiting
                                Cursor = If(waiting, Nothing, Cursor)
                                If waiting Then lblDetailProgress4.Text = "Sprawdź PDF-y i kliknij DALEJ (10 s)."
                            End Sub)
    End Sub

    ''' <summary>Usuwa z folderu PDF pliki starsze niż bieżący przebieg, zostają tylko nowo wygenerowane.</summary>
    Private Sub UsunNowo()
        ' Nothing happens if the PDF folder was never created.
        Dim pdfPath = Path.Combine(SelectedFolderPath, RoboFolders.PdfName)
        If Not Directory.Exists(pdfPath) Then Return
        ' Example: with START at 10:00, a PDF written at 09:59 is deleted and one written at 10:01
        ' is kept.
        For Each stale In New DirectoryInfo(pdfPath).GetFiles("*.pdf").Where(Function(f) f.LastWriteTime < buildStartTime)
            stale.Delete()
        Next
    End Sub

    Private Function IsLaserExportEnabled() As Boolean
        Return RoboLaserAccess.CanExport()
    End Function

    Private Function ShouldGenerateLaserDxf() As Boolean
        Return IsLaserExportEnabled()
    End Function

    ''' <summary>DXF LASER tylko z rysunku części blaszanej; zapisana ścieżka trafia do generatedPaths.</summary>
    Private Function TryGenerateLaserDxf(drawing As DrawingDocument, targetFolder As String, generatedPaths As List(Of String)) As Boolean
        ' Requires a part drawing whose first view, on the first sheet, references a sheet-metal
        ' part; anything else returns False without writing.
        If Not RoboLaserAccess.IsPartDrawing(drawing) Then Return False
        Dim part = TryCast(drawing.Sheets(1).DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
        If part Is Nothing OrElse Not TypeOf part.ComponentDefinition Is SheetMetalComponentDefinition Then Return False

        Directory.CreateDirectory(targetFolder)
        ' "Frame.idw" becomes "Frame_L", and "Frame_L.dxf" is recorded in the list.
        Dim baseName = Path.GetFileNameWithoutExtension(drawing.FullFileName) & "_L"
        _export.ExportDXF_Laser(drawing, targetFolder, baseName)
        generatedPaths.Add(Path.Combine(targetFolder, baseName & ".dxf"))
        Return True
    End Function

    ''' <summary>Kopiuje pliki wzorca z folderu; z includeLaser także jego podfolder LASER.</summary>
    Private Sub CopySomeFiles(sourceFolder As String, targetFolder As String, pattern As String, token As CancellationToken, includeLaser As Boolean)
        If Not Directory.Exists(sourceFolder) Then Return
        Directory.CreateDirectory(targetFolder)
        ' Existing files of the same name are overwritten, and cancellation is checked before each
        ' copy.
        For Each filePath In Directory.GetFiles(sourceFolder, pattern, SearchOption.TopDirectoryOnly)
            token.ThrowIfCancellationRequested()
            System.IO.File.Copy(filePath, Path.Combine(targetFolder, Path.GetFileName(filePath)), True)
        Next
        If includeLaser Then
            ' Recurses only one level: includeLaser is False in the call, so LASER\LASER is never
            ' copied.
            CopySomeFiles(Path.Combine(sourceFolder, "LASER"), Path.Combine(targetFolder, "LASER"), pattern, token, False)
        End If
    End Sub

    ''' <summary>Pulsujący znacznik pracy: animuje przycisk do podanego rozmiaru (eksport STP blokuje Inventora).</summary>
    Private Sub SetGemoButton(size As Integer)
        uiDispatcher.Invoke(Sub()
                                ' Width and height animate from their current values to size over
                                ' 400 ms, so repeated calls make the button pulse.
                                Dim animation As New DoubleAnimation(size, TimeSpan.FromMilliseconds(400))
                                btnGemo.BeginAnimation(FrameworkElement.WidthProperty, animation)
                                btnGemo.BeginAnimation(FrameworkElement.HeightProperty, animation)
                            End Sub)
    End Sub

    Private Sub ActivateDesignViewRepresentation(doc As AssemblyDocument, repName As String)
        For Each rep As DesignViewRepresentation In doc.ComponentDefinition.RepresentationsManager.DesignViewRepresentations
            ' The name match ignores case and activates the first match; if no name matches, the
            ' active representation is left as it is.
            If String.Equals(rep.Name, repName, StringComparison.OrdinalIgnoreCase) Then
                rep.Activate()
                Return
            End If
        Next
    End Sub

    Private Sub PublishAsSTPtoFile(stpFilePath As String)
        ' Example: "C:\x\A.stp" becomes folder "C:\x" and name "A", always for activeDoc.
        _export.ExportSTP(activeDoc, Path.GetDirectoryName(stpFilePath), Path.GetFileNameWithoutExtension(stpFilePath))
    End Sub

End Class
