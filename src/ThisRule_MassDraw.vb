' Generates the missing 2D drawings for the parts of the active Inventor assembly in one batch
' run. The mini toolbar's apply event or ExecuteSilent starts ExecuteOperation. ExecuteOperation
' first rebuilds the assembly and regenerates the BOM, or only checks the BOM, then prepares the
' drawings folder and analyses the assembly tree. For each part without a matching .idw it opens
' the model, orients its 3D view and hands it to ThisRule_Draw, then saves and closes the result.
' The orientation helpers choose the view from shaft detection, planar-face scoring, cutouts and
' text faces. A buffered diagnostic logger, a keep-awake guard and a save scope wrap the whole
' run.
Imports Inventor
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' One instance serves repeated runs. The toolbar stays wired to ExecuteOperation, and the instance
''' fields errorList, trybAutomatyczny and spinnerManager keep their values between runs. The Shared
''' sets are common to every instance in the process.
''' </summary>
Public Class ThisRule_MassDraw

    ''' <summary>
    ''' Main assembly recorded by Main or ExecuteSilent. MassDrawCleanupAfterDocumentBoundary
    ''' reactivates this field after each document, whereas ExecuteOperation works with its own
    ''' local of the same name.
    ''' </summary>
    Private asmDoc As AssemblyDocument
    Private asmDef As AssemblyComponentDefinition
    Private ReadOnly assemblyTree As AssemblyTreeNode
    Public Shared uniqueDocuments As New HashSet(Of String)
    Public Shared referenceOnlyDocuments As New HashSet(Of String)
    Public Shared purchasedPartsDocuments As New HashSet(Of String)
    Public Shared normalPartsDocuments As New HashSet(Of String)
    Public Shared mixedDocuments As New Dictionary(Of String, HashSet(Of String))
    Public Shared DrawingDocuments As New HashSet(Of String)
    Public Shared skippedPurchasedSubcomponents As New HashSet(Of String)
    Public Shared documentBOMTypes As New Dictionary(Of String, HashSet(Of String))
    ''' <summary>
    ''' Shared set passed to analyzer.Build, which collects into it the drawings found outside the
    ''' drawings folder. MassAnaliza reads its count afterwards.
    ''' HandleDrawingsOutsideFolderAndRebuildTree clears it in both of its branches, so after
    ''' MassAnaliza it is empty whenever it held anything.
    ''' </summary>
    Public Shared OutOfFolderDrawings As New HashSet(Of String)
    ''' <summary>
    ''' Messages for the final dialog and the spinner summary. Missing model files, per-document
    ''' exceptions and every error returned by ThisRule_Draw are appended here.
    ''' </summary>
    Dim errorList As New List(Of String)
    Private ReadOnly appEvents As ApplicationEvents
    Private ReadOnly miniToolBar As MiniToolbarWrapper
    Public Event OnMiniToolbarClosed As EventHandler
    Private ReadOnly _inventor As Inventor.Application
    ''' <summary>
    ''' Mode flag. When True, progress and failures go to the spinner instead of message boxes.
    ''' MassRysujDokument also passes the value to each ThisRule_Draw.
    ''' </summary>
    Private trybAutomatyczny As Boolean
    ''' <summary>
    ''' Full file name of the main assembly, recorded by Main and ExecuteSilent.
    ''' </summary>
    Dim MainAssembllyPath As String


    Private ReadOnly myButton As MyButton
    ''' <summary>
    ''' Times the whole run. MassPoczatek restarts it and MassKoniecPetli stops it and formats the
    ''' processing-time message from it.
    ''' </summary>
    Private ReadOnly operationTimer As New Stopwatch()
    ''' <summary>
    ''' Read by MassDrawDiagLogger.DocStart and DocEnd. When True, each document boundary also logs
    ''' a snapshot of the open Inventor documents.
    ''' </summary>
    Private Const MASSDRAW_DIAG_DUMP_DOCS_ON_DOC_BOUNDARY As Boolean = True
    Private Const MASSDRAW_CLEANUP_AFTER_EACH_DOCUMENT As Boolean = True
    Private Const MASSDRAW_CLEANUP_CLOSE_UNREFERENCED As Boolean = True
    Private Const MASSDRAW_CLEANUP_FORCE_GC As Boolean = True
    Private Const MASSDRAW_CLEANUP_DOEVENTS As Boolean = True
    ''' <summary>
    ''' Milliseconds the finished 3D orientation stays on screen in
    ''' PokazFinalneUstawienie3DPrzedRysunkiem before the drawing is created.
    ''' </summary>
    Private Const MASSDRAW_FINAL_3D_PREVIEW_MS As Integer = 50
    ''' <summary>
    ''' Only written to the log in SetViewForPart's skip message. Whether the axial hole alignment
    ''' runs depends on lookAtEndFace alone.
    ''' </summary>
    Private Const ALIGN_SHAFT_AXIAL_HOLE_TO_SECTION_C As Boolean = True
    ''' <summary>
    ''' File and folder names used by LogKonturMass. The folder name is also used by the cutout and
    ''' timing logs and by MassDrawDiagLogger.Flush under the desktop log directory.
    ''' </summary>
    Private Const KONTUR_LOG_FILE As String = "KONTUR_PROCESSOR_log.txt"
    Private Const KONTUR_LOG_FOLDER As String = "ROBODRAW"

    ''' <summary>
    ''' The toolbar's apply event runs ExecuteOperation directly. Its close event is re-raised as
    ''' OnMiniToolbarClosed with this object as sender, so listeners need no reference to the
    ''' toolbar.
    ''' </summary>
    Public Sub New(ThisApplication As Inventor.Application, myButton As MyButton)
        _inventor = ThisApplication
        Me.myButton = myButton
        miniToolBar = New MiniToolbarWrapper(ThisApplication, myButton)
        AddHandler miniToolBar.ApplyPressed, AddressOf ExecuteOperation
        AddHandler miniToolBar.ToolbarClosed, Sub(s, e) RaiseEvent OnMiniToolbarClosed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Runs after every document in the loop so that open models and COM wrappers do not pile up in
    ''' Inventor during a long batch. Each step has its own empty Catch, so one failing step never
    ''' stops the next and never breaks the loop.
    ''' </summary>
    Private Sub MassDrawCleanupAfterDocumentBoundary()
        Dim debugDump As Boolean = False

        Dim closeUnref As Boolean = True
        ' With True, the Inventor API closes only documents that no other open document
        ' references, instead of every open document.
        Try
            ' Jeśli kiedykolwiek woleliśmy nie domykać wszystkiego, tu można zamienić na CloseUnreferenced.
            _inventor.Documents.CloseAll(True)
        Catch
        End Try

        Dim forceGc As Boolean = True
        Try

            ' Lets pending close and window messages run before the garbage collection below.
            System.Windows.Forms.Application.DoEvents()
        Catch
        End Try

        Dim thenDoEvents As Boolean = True
        Try
            ' Two collect-and-wait passes. The first runs the finalizers of unreachable runtime
            ' wrappers, and the second reclaims what those finalizers released. Together they let
            ' COM references left over from the finished document be dropped.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        Catch
        End Try

        Try
            ' Uses the asmDoc field set by Main or ExecuteSilent, not ExecuteOperation's local.
            ' When the field is still Nothing, no document is reactivated.
            If asmDoc IsNot Nothing Then
                asmDoc.Activate()
            End If
        Catch
        End Try

        ' thenDoEvents is True here, so the second message pump always runs after the activation.
        If thenDoEvents Then
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch
            End Try
        End If
    End Sub


    Public Sub Main()
        ' Only prepares an interactive run: it shows the toolbar and records the active edit
        ' document. The batch starts later, when the toolbar raises ApplyPressed.
        miniToolBar.ShowMiniToolbar()
        ' If the active edit document is not an assembly, the cast throws and no run is prepared.
        asmDoc = CType(_inventor.ActiveEditDocument, AssemblyDocument)


        MainAssembllyPath = asmDoc.FullFileName




        ' Kept on the field, although ExecuteOperation later takes the assembly from
        ' ActiveDocument through its local.
        asmDef = asmDoc.ComponentDefinition


    End Sub

    Private isSilentMode As Boolean = False
    Private wasSetFromSilent As Boolean = False

    ''' <summary>
    ''' Non-interactive entry point. It asks for the mode in a message box and runs ExecuteOperation
    ''' synchronously, without the toolbar. It returns False on cancel and on any exception, which
    ''' is shown in a critical box first. It returns True once ExecuteOperation returns, even if
    ''' that run stopped early on a BOM problem.
    ''' </summary>
    Public Function ExecuteSilent() As Boolean
        Try
            ' Set before the dialog. Once set, MassZakoncz skips the final error dialog for this
            ' instance.
            isSilentMode = True
            asmDoc = CType(_inventor.ActiveEditDocument, AssemblyDocument)
            MainAssembllyPath = asmDoc.FullFileName


            asmDef = asmDoc.ComponentDefinition

            ' 🔥 Najpierw pytanie o tryb działania
            Dim result As MsgBoxResult = MsgBox(
            "Czy chcesz wygenerować rysunki automatycznie (pozycjonowanie przez system)?" & vbCrLf &
            "Kliknij 'Nie', aby pozycjonować detale ręcznie.",
            vbOKCancel Or vbAbortRetryIgnore Or vbQuestion,
            "Tryb działania")

            ' Cancel returns before anything runs. Only isSilentMode, asmDoc, asmDef and
            ' MainAssembllyPath have been set by then.
            If result = vbCancel Then
                Return False
            End If

            ' Automatic mode is chosen only when the reply equals vbYes. Any other reply except
            ' cancel selects manual positioning.
            trybAutomatyczny = (result = vbYes)
            ' Stops MassPoczatek from overwriting the chosen mode with the toolbar's value.
            wasSetFromSilent = True

            ' Wykonaj operację
            ExecuteOperation(Nothing, EventArgs.Empty)
            ' Reached after ExecuteOperation returns normally. Exceptions raised inside it
            ' propagate to the Catch below.
            Return True
        Catch ex As Exception
            MsgBox("Błąd w MassDraw: " & ex.Message, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' A single spinner reused by every run of this instance. ExecuteOperation only drives it in
    ''' automatic mode.
    ''' </summary>
    Private spinnerManager As New SpinnerManagerWithoutWPFWindow()

    ' Kroki MASS DRAW, które ExecuteOperation wykonuje między wywołaniami spinnera.

    Private Sub MassPoczatek(ByRef rulesDiag As MassDrawDiagLogger, ByRef trybAutomatyczny As Boolean, ByRef bomSpinnerStarted As Boolean, ByRef stepCounter As Integer, ByRef asmDoc As AssemblyDocument)
        ' Fills ExecuteOperation's locals through its ByRef parameters. The trybAutomatyczny and
        ' asmDoc parameters hide the fields of the same name, so Me is needed to reach the fields.
        ' stepCounter is the total shown for the indeterminate progress steps.
        LocalizationManager.ApplyLanguageFromSettings()
        ' Restarted so the elapsed time covers only this run, from localization to the final
        ' message.
        operationTimer.Restart()
        ' The logger is enabled only when the timing log switch is on; otherwise every Mark call
        ' is a no-op.
        rulesDiag = New MassDrawDiagLogger(_inventor, RoboLog.ENABLE_ROBODRAW_TIMING_LOG)
        rulesDiag.Mark("RUN_START", 0, 0, "ExecuteOperation start")

        ' Zaktualizuj tryb na podstawie stanu miniToolbar (jeśli istnieje)
        If miniToolBar IsNot Nothing AndAlso Not wasSetFromSilent Then
            ' A toolbar run reads the mode from GetAllHolesValue each time. A run started from
            ' ExecuteSilent keeps the mode it stored.
            Me.trybAutomatyczny = miniToolBar.GetAllHolesValue()
        End If
        ' Copies the field into ExecuteOperation's local, so both hold the same mode for the rest
        ' of the run.
        trybAutomatyczny = Me.trybAutomatyczny
        bomSpinnerStarted = False
        ' With EnableQuantityBOM on, the steps are rebuild 1, BOM 2, folder 3, analysis 4,
        ' missing-drawing search 5 and list 6, so the total is 6. Without it, the BOM check is
        ' step 1 and the list step is 5.
        stepCounter = If(CBool(My.Settings.EnableQuantityBOM), 6, 5)

        ' ExecuteOperation's asmDoc local, set here, hides the asmDoc field for the rest of the run.
        ' The final Activate, Update, Save and the close filter all use this local.
        asmDoc = CType(_inventor.ActiveDocument, AssemblyDocument)
        ' DisplayName is read here, so a Nothing document from the cast fails at this point,
        ' before any BOM work.
        rulesDiag.Mark("ASM_DOC_SELECTED", 0, 0, "asm=" & asmDoc.DisplayName)
    End Sub

    Private Function MassUtworzBom(asmDoc As AssemblyDocument) As Boolean
        ' Writes BOM.xls to the active project's workspace folder and returns CreateBOM's result.
        ' ExecuteOperation stops the run when that result is False.
        Dim BOM As New ThisRule_BOM(_inventor, Nothing)
        Dim projectPath = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Dim bomFileName = "BOM.xls"
        Return BOM.CreateBOM(asmDoc, projectPath, bomFileName, False)
    End Function

    Private Sub MassPoBom(rulesDiag As MassDrawDiagLogger)
        ' Marks the end of the BOM stage. This is only reached when the rebuild and BOM generation
        ' succeeded or the existing BOM check passed.
        rulesDiag.Mark("BOM_STAGE_END", 0, 0, "")

        ' tryb cichy dla reszty rysowania
        _inventor.SilentOperation = True
        ' From here until MassKoniecPetli, or until the Finally in ExecuteOperation, Inventor runs
        ' with SilentOperation on. Runs that stop at the BOM stage return before this and never
        ' change it.
        rulesDiag.Mark("SILENT_OPERATION_ON", 0, 0, "")
    End Sub

    Private Sub MassFolderRysunkow(ByRef drawingsPath As String)
        Dim drawingsFolderName As String = RoboFolders.DrawingsName
        ' Drawings live in a fixed subfolder of the workspace. The folder is created when missing,
        ' so the later existence checks and the move dialog always have a target.
        drawingsPath = System.IO.Path.Combine(_inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath, drawingsFolderName)
        If Not System.IO.Directory.Exists(drawingsPath) Then
            System.IO.Directory.CreateDirectory(drawingsPath)
        End If
    End Sub

    Private Sub MassAnaliza(rulesDiag As MassDrawDiagLogger, asmDoc As AssemblyDocument, ByRef analyzer As BudowanieDrzewaIJegoAnaliza)
        rulesDiag.Mark("ANALYZER_NEW_START", 0, 0, "")
        ' Builds the assembly tree. The Shared OutOfFolderDrawings set is passed so the build can
        ' collect drawings that sit outside the drawings folder.
        analyzer = New BudowanieDrzewaIJegoAnaliza(asmDoc, _inventor)
        rulesDiag.Mark("ANALYZER_BUILD_START", 0, 0, "")
        analyzer.Build(Nothing, True, OutOfFolderDrawings, 0, 100, Nothing)
        rulesDiag.Mark("ANALYZER_BUILD_END", 0, 0,
                       "normalParts=" & analyzer.NormalPartsDocuments.Count.ToString() &
                       " | outOfFolder=" & If(OutOfFolderDrawings Is Nothing, 0, OutOfFolderDrawings.Count).ToString())

        If OutOfFolderDrawings IsNot Nothing AndAlso OutOfFolderDrawings.Count > 0 Then
            ' The user moves or drops those drawings before parts are matched to drawings. The
            ' analyzer returned through the ByRef parameter then reflects that choice.
            HandleDrawingsOutsideFolderAndRebuildTree(analyzer, OutOfFolderDrawings)
        End If
    End Sub

    Private Sub MassPodzielRysunki(analyzer As BudowanieDrzewaIJegoAnaliza, drawingsPath As String, ByRef missingIdw As List(Of String), ByRef existingOfferIdw As List(Of String))
        missingIdw = New List(Of String)
        existingOfferIdw = New List(Of String)
        ' Both lists are created fresh for each run. A part counts as drawn when a file with its
        ' base name and the .idw extension exists directly in the drawings folder.
        PodzielRysunkiCzesci(analyzer.NormalPartsDocuments, drawingsPath, missingIdw, existingOfferIdw)
    End Sub

    Private Sub MassListaDoRysowania(analyzer As BudowanieDrzewaIJegoAnaliza, existingOfferIdw As List(Of String), rulesDiag As MassDrawDiagLogger, ByRef normalDocsToGenerate As List(Of String), ByRef totalDocsToGenerate As Integer, ByRef generatedDocsSoFar As Integer)

        ' A part file named Plate-01.ipt maps to Plate-01.idw. If that name is in
        ' existingOfferIdw, the part is left out. List.Contains compares the names exactly,
        ' including case, and both sides are built the same way from the same analyzer list.
        normalDocsToGenerate = analyzer.NormalPartsDocuments.Where(
    Function(path)
        Dim drawingName = System.IO.Path.GetFileNameWithoutExtension(path) & ".idw"
        Return Not existingOfferIdw.Contains(drawingName)
    End Function).ToList()
        ' The total drives the spinner percentages and the i/N fields of the diagnostic log.
        ' generatedDocsSoFar starts at 0 and is advanced by MassDokumentStart.
        totalDocsToGenerate = normalDocsToGenerate.Count
        generatedDocsSoFar = 0
        rulesDiag.Mark("DOCS_TO_GENERATE_READY", 0, totalDocsToGenerate, "count=" & totalDocsToGenerate.ToString())
    End Sub

    Private Sub MassDokumentStart(normalDocPath As String, rulesDiag As MassDrawDiagLogger, totalDocsToGenerate As Integer, ByRef generatedDocsSoFar As Integer, ByRef shortPath As String, ByRef percent As Integer)
        shortPath = System.IO.Path.GetFileName(normalDocPath)
        ' The document is counted before any work, so percent reflects only the documents finished
        ' before this one.
        generatedDocsSoFar += 1
        rulesDiag.DocStart(generatedDocsSoFar, totalDocsToGenerate, normalDocPath)

        percent = 0
        If totalDocsToGenerate > 0 Then
            ' For the third of eight documents, (3 - 1) / 8 * 100 gives 25. With a total of 0 the
            ' percent stays 0 and the division is skipped.
            percent = CInt(((generatedDocsSoFar - 1) / totalDocsToGenerate) * 100)
        End If
        rulesDiag.Mark("SPINNER_DOC_START_BEFORE", generatedDocsSoFar, totalDocsToGenerate)
    End Sub

    ''' <summary>
    ''' Processes one model end to end. Any exception becomes an errorList entry, so the loop
    ''' continues with the next document. The Finally thaws the screen if it is still frozen, closes
    ''' any drawing and model opened here, then runs the boundary cleanup, in that order.
    ''' </summary>
    Private Sub MassRysujDokument(normalDocPath As String, shortPath As String, asmDoc As AssemblyDocument, rulesDiag As MassDrawDiagLogger, generatedDocsSoFar As Integer, totalDocsToGenerate As Integer)
        Dim partDoc As Document = Nothing
        Dim drawDoc As Document = Nothing
        Dim rysunek As ThisRule_Draw = Nothing
        ' Tracks whether the screen freeze is active, so the Finally can force a thaw after an
        ' exception between Freeze and Thaw.
        Dim gabarytTransactionOpen As Boolean = False
        Dim massDrawCutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing

        Try
            rulesDiag.Mark("OPEN_MODEL_START", generatedDocsSoFar, totalDocsToGenerate, normalDocPath)
            ' The second argument opens the model visibly. The activation and camera steps that
            ' follow work on the active view, so they need a visible window.
            partDoc = _inventor.Documents.Open(normalDocPath, True)
            rulesDiag.Mark("OPEN_MODEL_END", generatedDocsSoFar, totalDocsToGenerate,
                           "opened=" & If(partDoc Is Nothing, "Nothing", partDoc.DisplayName))

            Try
                rulesDiag.Mark("MODEL_ACTIVATE_START", generatedDocsSoFar, totalDocsToGenerate)
                partDoc.Activate() ' 📌 Zmusza okno Inventora do przejścia na ten dokument
            Catch
                ' Ignorujemy błędy aktywacji
            End Try
            rulesDiag.Mark("MODEL_ACTIVATE_END", generatedDocsSoFar, totalDocsToGenerate)

            ' Rysunki są generowane z widoku 3D ustawionego na Home.
            ' Projekt/dokument jest Home-fitowany przed każdym rysunkiem, żeby MassDraw
            ' nie bazował na ostatnim widoku 3D modelu.
            rulesDiag.Mark("HOME_FIT_START", generatedDocsSoFar, totalDocsToGenerate)
            ' Resets the camera to Home and fits before orientation, so each document's
            ' orientation starts from the same view.
            UstawModelNaHomeViewIFit(partDoc)
            rulesDiag.Mark("HOME_FIT_END", generatedDocsSoFar, totalDocsToGenerate)

            rulesDiag.Mark("SCREEN_FREEZE_START", generatedDocsSoFar, totalDocsToGenerate)
            ' The flag is set right after Freeze. From this point any exception reaches the
            ' Finally with a thaw pending.
            RoboInventorScreenFreeze.Freeze(_inventor, "MassDraw 3D orientation | doc=" & shortPath)
            gabarytTransactionOpen = True
            rulesDiag.Mark("SCREEN_FREEZE_END", generatedDocsSoFar, totalDocsToGenerate)

            rulesDiag.Mark("ORIENTATION_BRANCH_START", generatedDocsSoFar, totalDocsToGenerate)
            ' Part documents are oriented by sub-type. In the first case a part with real bends
            ' gets a flat-pattern view; one without bends is handled like the second case, with
            ' cutouts and text faces guiding SetViewForPart. A part matching neither case keeps
            ' only the Home view. Assemblies only get the Home command.
            If TypeOf partDoc Is PartDocument Then
                Dim pdoc As PartDocument = CType(partDoc, PartDocument)
                Select Case pdoc.SubType
                    Case "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}" ' sheet metal
                        If RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(pdoc) Then
                            SetViewForSheetMetal(pdoc)
                        Else
                            Dim grawerDetector = PrzygotujGrawerDetector(pdoc)
                            ' The detected cutouts are later passed to ThisRule_Draw as well, so
                            ' the drawing uses the same detection as the orientation. Nothing here
                            ' means detection failed; an empty list means no cutouts were found.
                            massDrawCutouts = WykryjCutoutyDlaOrientacji(pdoc, grawerDetector)
                            SetViewForPart(pdoc, True, massDrawCutouts, grawerDetector)
                        End If
                    Case "{4D29B490-49B2-11D0-93C3-7E0706000000}" ' shaft
                        Dim grawerDetector = PrzygotujGrawerDetector(pdoc)
                        massDrawCutouts = WykryjCutoutyDlaOrientacji(pdoc, grawerDetector)
                        SetViewForPart(pdoc, True, massDrawCutouts, grawerDetector)
                End Select
            ElseIf TypeOf partDoc Is AssemblyDocument Then
                CType(partDoc, AssemblyDocument).Activate()
                ' Assemblies get no face-based orientation. The view cube Home command gives their
                ' final 3D view.
                _inventor.CommandManager.ControlDefinitions("AppViewCubeHomeCmd").Execute()
            End If
            rulesDiag.Mark("ORIENTATION_BRANCH_END", generatedDocsSoFar, totalDocsToGenerate)

            ' Mała, bezpieczna przerwa zamiast Thaw/Freeze bez poświaty z ostatniego 3D.
            rulesDiag.Mark("SCREEN_THAW_BEFORE_DRAW_START", generatedDocsSoFar, totalDocsToGenerate)
            ' The freeze is lifted before the preview and the drawing rule, so the final 3D
            ' orientation is actually painted.
            If gabarytTransactionOpen Then
                RoboInventorScreenFreeze.Thaw(_inventor, "MassDraw before 2D template | doc=" & shortPath)
                gabarytTransactionOpen = False
                rulesDiag.Mark("SCREEN_THAW_BEFORE_DRAW_END", generatedDocsSoFar, totalDocsToGenerate)
            End If

            rulesDiag.Mark("FINAL_3D_PREVIEW_START", generatedDocsSoFar, totalDocsToGenerate)
            ' Shows the finished orientation briefly before ThisRule_Draw runs. All of its errors
            ' are swallowed, so the preview never stops the document.
            PokazFinalneUstawienie3DPrzedRysunkiem(partDoc, shortPath)
            rulesDiag.Mark("FINAL_3D_PREVIEW_END", generatedDocsSoFar, totalDocsToGenerate)

            ' Generacja rysunku prosto po ustawieniu widoku
            rulesDiag.Mark("DRAW_RULE_CREATE_START", generatedDocsSoFar, totalDocsToGenerate)
            ' Passes the mode from the field, which MassPoczatek has already synchronised with
            ' ExecuteOperation's local, along with this document's cutouts.
            rysunek = New ThisRule_Draw(_inventor, myButton, Me.trybAutomatyczny, massDrawCutouts)
            rulesDiag.Mark("DRAW_RULE_CREATE_END", generatedDocsSoFar, totalDocsToGenerate)
            rulesDiag.Mark("DRAW_MAIN_START", generatedDocsSoFar, totalDocsToGenerate)
            ' The drawing rule reports its errors as a returned list instead of throwing. They are
            ' merged into errorList, and the document is still saved below.
            Dim drawErrors As List(Of String) = rysunek.Main()
            rulesDiag.Mark("DRAW_MAIN_END", generatedDocsSoFar, totalDocsToGenerate,
                           "drawErrors=" & If(drawErrors Is Nothing, 0, drawErrors.Count).ToString())
            If drawErrors IsNot Nothing AndAlso drawErrors.Count > 0 Then
                errorList.AddRange(drawErrors)
            End If

            rulesDiag.Mark("ACTIVE_DRAWING_GET_START", generatedDocsSoFar, totalDocsToGenerate)
            ' The drawing made by ThisRule_Draw is taken as the active document. Only when it is a
            ' DrawingDocument is anything saved; otherwise this model produces no saved drawing
            ' and no error entry.
            drawDoc = _inventor.ActiveDocument
            rulesDiag.Mark("ACTIVE_DRAWING_GET_END", generatedDocsSoFar, totalDocsToGenerate,
                           "active=" & If(drawDoc Is Nothing, "Nothing", drawDoc.DisplayName))

            ' Jeżeli rysunek jest aktywny, zapisujemy go bez robienia zbędnych Close/window toggle
            If TypeOf drawDoc Is DrawingDocument Then
                rulesDiag.Mark("SAVE_DRAWING_START", generatedDocsSoFar, totalDocsToGenerate, drawDoc.DisplayName)
                ' Saved through RoboSaveProxy inside the scope opened by BeginMassDrawScope in
                ' ExecuteOperation.
                RoboSaveProxy.SaveOnly(drawDoc)
                rulesDiag.Mark("SAVE_DRAWING_END", generatedDocsSoFar, totalDocsToGenerate, drawDoc.DisplayName)
            End If
        Catch ex As Exception
            rulesDiag.Mark("DOC_EXCEPTION", generatedDocsSoFar, totalDocsToGenerate, ex.GetType().Name & " | " & ex.Message)
            ' The entry has the file name before the first colon, so the copy button in
            ' ShowErrorDialog copies the exception message for these entries.
            errorList.Add($"Błąd podczas generowania {shortPath}: {ex.Message}")
        Finally
            rulesDiag.Mark("FINALLY_START", generatedDocsSoFar, totalDocsToGenerate,
                           "screenFrozen=" & gabarytTransactionOpen.ToString())
            ' Covers exceptions raised while the screen was frozen. On the normal path, Thaw has
            ' already run and cleared the flag.
            If gabarytTransactionOpen Then
                rulesDiag.Mark("FORCE_THAW_START", generatedDocsSoFar, totalDocsToGenerate)
                RoboInventorScreenFreeze.ForceThaw(_inventor, "MassDraw finally | doc=" & shortPath)
                gabarytTransactionOpen = False
                rulesDiag.Mark("FORCE_THAW_END", generatedDocsSoFar, totalDocsToGenerate)
            End If
            If drawDoc IsNot Nothing AndAlso TypeOf drawDoc Is DrawingDocument Then
                Try
                    ' FullFileName can throw on a broken document, so the start mark falls back to
                    ' an empty note.
                    rulesDiag.Mark("CLOSE_DRAWING_START", generatedDocsSoFar, totalDocsToGenerate, drawDoc.FullFileName)
                Catch
                    rulesDiag.Mark("CLOSE_DRAWING_START", generatedDocsSoFar, totalDocsToGenerate, "")
                End Try

                ' Close and ReleaseReference each have their own Try, so a failed close still
                ' releases the reference and the cleanup still runs.
                Try
                    ' Rysunek jest już zapisany - zamykamy go bez ponownego zapisu.
                    drawDoc.Close(False)
                Catch ex As Exception
                    rulesDiag.Mark("CLOSE_DRAWING_ERROR", generatedDocsSoFar, totalDocsToGenerate, ex.Message)
                End Try

                Try
                    ' Releases this code's reference to the drawing document. Failures are
                    ' ignored.
                    drawDoc.ReleaseReference()
                Catch
                End Try
                rulesDiag.Mark("CLOSE_DRAWING_END", generatedDocsSoFar, totalDocsToGenerate)
            End If
            ' Cleared so the boundary cleanup's garbage collection can reclaim the wrapper.
            drawDoc = Nothing

            ' The model is closed only when it is not the main assembly, comparing full file names
            ' without regard to case. The assembly must stay open for the boundary cleanup's
            ' reactivation and for MassZakoncz's final save.
            If partDoc IsNot Nothing AndAlso Not String.Equals(partDoc.FullFileName, asmDoc.FullFileName, StringComparison.OrdinalIgnoreCase) Then
                Try
                    rulesDiag.Mark("CLOSE_MODEL_START", generatedDocsSoFar, totalDocsToGenerate, partDoc.FullFileName)
                Catch
                    rulesDiag.Mark("CLOSE_MODEL_START", generatedDocsSoFar, totalDocsToGenerate, "")
                End Try
                Try
                    ' Closed without saving. The only changes made to the model here are camera
                    ' and front-view settings, and the shaft gabaryt feature, which SetViewForPart
                    ' deletes again.
                    partDoc.Close(False)
                Catch ex As Exception
                    rulesDiag.Mark("CLOSE_MODEL_ERROR", generatedDocsSoFar, totalDocsToGenerate, ex.Message)
                End Try
                Try
                    partDoc.ReleaseReference()
                Catch
                End Try
                rulesDiag.Mark("CLOSE_MODEL_END", generatedDocsSoFar, totalDocsToGenerate)
            End If
            partDoc = Nothing

            ' Dropping the drawing rule and the cutout list before the cleanup lets the double
            ' garbage collection reclaim them for this document.
            rysunek = Nothing
            massDrawCutouts = Nothing
            rulesDiag.Mark("POST_DOC_CLEANUP_START", generatedDocsSoFar, totalDocsToGenerate)
            ' Runs even after an exception, so the next document starts with unreferenced
            ' documents closed and the assembly active again.
            MassDrawCleanupAfterDocumentBoundary()
            rulesDiag.Mark("POST_DOC_CLEANUP_END", generatedDocsSoFar, totalDocsToGenerate)
        End Try
    End Sub

    Private Sub MassKoniecPetli(rulesDiag As MassDrawDiagLogger, totalDocsToGenerate As Integer, ByRef elapsedMessage As String)
        ' Silent operation is turned off before the final dialogs and the save in MassZakoncz, so
        ' those behave normally again.
        _inventor.SilentOperation = False
        rulesDiag.Mark("SILENT_OPERATION_OFF", 0, totalDocsToGenerate)

        operationTimer.Stop()
        rulesDiag.Mark("RUN_END", 0, totalDocsToGenerate, "elapsedMs=" & operationTimer.ElapsedMilliseconds.ToString())
        ' Writes the remaining buffered lines, including RUN_END, to the diagnostic file.
        rulesDiag.Flush()

        Dim elapsed As TimeSpan = operationTimer.Elapsed
        ' An elapsed time of 1:05:09 passes 1, 5 and 9 to Strings.ProcessingTime. Whole days are
        ' not part of Hours, so a run over 24 hours wraps around.
        elapsedMessage = String.Format(Strings.ProcessingTime, elapsed.Hours, elapsed.Minutes, elapsed.Seconds)
    End Sub

    Private Sub MassZakoncz(asmDoc As AssemblyDocument, elapsedMessage As String)
        If Not isSilentMode Then
            ' The dialog is modal, so in interactive mode the assembly is activated and saved only
            ' after the user closes it.
            ShowErrorDialog(errorList, elapsedMessage)
        End If
        asmDoc.Activate()
        asmDoc.Update()
        ' Saves the main assembly after Update. Models opened during the loop were closed without
        ' saving.
        asmDoc.Save()


        ' Closes every visible document except the main assembly, comparing file names without
        ' regard to case, so only the assembly is left open.
        For Each doc In _inventor.Documents.VisibleDocuments
            If Not String.Equals(CStr(doc.FullFileName), asmDoc.FullFileName, StringComparison.OrdinalIgnoreCase) Then
                doc.Close()
            End If
        Next
    End Sub

    Private Sub ExecuteOperation(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs one full batch. The Using and the Finally release the keep-awake guard, turn silent
        ' operation off, thaw the screen and end the save scope on every exit. That includes the
        ' Exit Sub paths on BOM problems and exceptions, which propagate after cleanup. Early
        ' exits skip MassZakoncz and leave the button state unchanged.
        Using guard As New MassDrawPowerAwakeGuard()
        ' Opened inside the Using but outside the Try. EndMassDrawScope in the Finally closes it.
        RoboSaveProxy.BeginMassDrawScope()
            Try
                Dim rulesDiag As MassDrawDiagLogger = Nothing
                Dim trybAutomatyczny As Boolean = False
                Dim bomSpinnerStarted As Boolean = False
                Dim stepCounter As Integer = 0
                Dim asmDoc As AssemblyDocument = Nothing
                MassPoczatek(rulesDiag, trybAutomatyczny, bomSpinnerStarted, stepCounter, asmDoc)

                ' KROK NARZUCONY Z ZEWNĄTRZ: BOM
                If CBool(My.Settings.EnableQuantityBOM) Then
                    ' With EnableQuantityBOM, the assembly is rebuilt and a new BOM is generated.
                    ' Without it, the existing BOM is only checked, and the run stops when it is
                    ' missing.
                    rulesDiag.Mark("BOM_STAGE_START", 0, 0, "EnableQuantityBOM=" & My.Settings.EnableQuantityBOM.ToString())

                    If trybAutomatyczny Then
                        ' The spinner starts only in automatic mode. bomSpinnerStarted records
                        ' this so it is not started twice later.
                        spinnerManager.StartForInventor(_inventor, "Przebudowa złożenia przed BOM...")
                        bomSpinnerStarted = True
                        spinnerManager.UpdateProgressIndeterminate(1, stepCounter)
                    End If

                    ' Rebuild problems come back as a value, never as an exception. In automatic
                    ' mode the spinner ends red with the message; in manual mode a message box
                    ' shows it. Either way the run ends.
                    Dim rebuildOk As (Rebuilded As Boolean, Message As String) = RebuildAssemblyBeforeBom(asmDoc)
                    If Not rebuildOk.Rebuilded Then
                        If trybAutomatyczny Then
                            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), rebuildOk.Message)
                        Else
                            MsgBox(rebuildOk.Message, vbCritical Or vbOKOnly, "Błąd przebudowy")
                        End If
                        Exit Sub
                    End If

                    If trybAutomatyczny Then
                        spinnerManager.UpdateStatus("Generowanie BOM...")
                        spinnerManager.UpdateProgressIndeterminate(2, stepCounter)
                    End If

                    ' A False from CreateBOM ends the run before silent operation or analysis. The
                    ' Finally still restores Inventor state.
                    If Not MassUtworzBom(asmDoc) Then
                        If trybAutomatyczny Then
                            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie udało się wygenerować BOM.")
                        Else
                            MsgBox("Nie udało się wygenerować BOM.", vbCritical Or vbOKOnly, "Błąd BOM")
                        End If
                        Exit Sub
                    End If

                Else
                    If trybAutomatyczny Then
                        spinnerManager.StartForInventor(_inventor, "Sprawdzanie BOM...")
                        bomSpinnerStarted = True
                        spinnerManager.UpdateProgressIndeterminate(1, stepCounter)
                    End If

                    ' Both settings lists are normalised so commas and semicolons both work as
                    ' separators. For example, "Steel,Alu;Brass" becomes "Steel;Alu;Brass".
                    Dim bomStatus As RoboSaver.WynikAktualizacji = RoboSaveProxy.CheckBomOnly(
                                _inventor,
                                _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath,
                                RoboFolders.DrawingsName,
                                Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"),
                                Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";")
                            )

                    ' The run stops only when the check itself is valid and reports the BOM file
                    ' as missing. The message box appears in both modes; in automatic mode the
                    ' spinner is stopped first.
                    If bomStatus.IsValid AndAlso bomStatus.BrakBom Then
                        If trybAutomatyczny Then
                            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0),
                               "Brak pliku BOM.")
                        End If
                        MsgBox("BRAK PLIKU BOM. WYGENERUJ PLIK !!",
                               vbCritical Or vbOKOnly, "BRAK BOM")
                        Exit Sub
                    End If
                End If

                ' Entered only when the BOM stage passed. Silent operation stays on for folder
                ' creation, analysis and the whole drawing loop.
                MassPoBom(rulesDiag)

                ' KROK NARZUCONY Z ZEWNĄTRZ: FOLDER DLA IDW
                If trybAutomatyczny Then
                    spinnerManager.UpdateStatus("Przygotowanie folderu rysunków...")
                    ' The progress index depends on whether the BOM stage took one step or two.
                    ' For example, the folder step is 3 of 6 with EnableQuantityBOM and 2 of 5
                    ' without.
                    spinnerManager.UpdateProgressIndeterminate(If(CBool(My.Settings.EnableQuantityBOM), 3, 2), stepCounter)
                End If

                Dim drawingsPath As String = Nothing
                MassFolderRysunkow(drawingsPath)

                ' KROK NARZUCONY Z ZEWNĄTRZ: ANALIZA
                If trybAutomatyczny Then
                    spinnerManager.UpdateStatus("Analiza złożenia...")
                    spinnerManager.UpdateProgressIndeterminate(If(CBool(My.Settings.EnableQuantityBOM), 4, 3), stepCounter)
                End If

                Dim analyzer As BudowanieDrzewaIJegoAnaliza = Nothing
                ' The analysis can open a dialog about drawings outside the folder, and silent
                ' operation does not suppress it.
                MassAnaliza(rulesDiag, asmDoc, analyzer)

                If trybAutomatyczny Then
                    spinnerManager.UpdateStatus("Wyszukiwanie brakujących rysunków...")
                    spinnerManager.UpdateProgressIndeterminate(If(CBool(My.Settings.EnableQuantityBOM), 5, 4), stepCounter)
                End If

                Dim missingIdw As List(Of String) = Nothing
                Dim existingOfferIdw As List(Of String) = Nothing
                ' existingOfferIdw is the list that drives which parts are skipped.
                MassPodzielRysunki(analyzer, drawingsPath, missingIdw, existingOfferIdw)

                ' Makes sure a spinner is running in automatic mode before the per-document
                ' updates begin.
                If trybAutomatyczny AndAlso Not bomSpinnerStarted Then
                    spinnerManager.StartForInventor(_inventor, "Przygotowywanie generowania rysunków...")
                    bomSpinnerStarted = True
                End If

                ' KROK NARZUCONY Z ZEWNĄTRZ: ROZPOCZĘCIE PĘTLI
                If trybAutomatyczny Then
                    spinnerManager.UpdateStatus("Przygotowanie listy do generowania...")
                    spinnerManager.UpdateProgressIndeterminate(If(CBool(My.Settings.EnableQuantityBOM), 6, 5), stepCounter)
                End If
                Dim normalDocsToGenerate As List(Of String) = Nothing
                Dim totalDocsToGenerate As Integer = 0
                Dim generatedDocsSoFar As Integer = 0
                MassListaDoRysowania(analyzer, existingOfferIdw, rulesDiag, normalDocsToGenerate, totalDocsToGenerate, generatedDocsSoFar)

                ' Inicjalizuj spinner
                If trybAutomatyczny Then
                    ' With nothing to generate, the spinner shows 100 percent and the loop below
                    ' does nothing. The run goes straight to the summary and the final save.
                    If totalDocsToGenerate > 0 Then
                        spinnerManager.Update("Generowanie rysunków...", 0, 0, totalDocsToGenerate)
                    Else
                        spinnerManager.Update("Brak rysunków do wygenerowania.", 100, 0, 0)
                    End If
                End If

                ' generatedDocsSoFar is advanced for every path, including missing files, so
                ' progress still reaches the total when some models are absent.
                For Each normalDocPath In normalDocsToGenerate
                    Dim shortPath As String = Nothing
                    Dim percent As Integer = 0
                    MassDokumentStart(normalDocPath, rulesDiag, totalDocsToGenerate, generatedDocsSoFar, shortPath, percent)
                    If trybAutomatyczny Then
                        ' Shows the start percent computed in MassDokumentStart, together with the
                        ' i/N counters.
                        spinnerManager.Update($"Generowanie rysunku: {shortPath}", percent, generatedDocsSoFar, totalDocsToGenerate)
                    End If
                    rulesDiag.Mark("SPINNER_DOC_START_AFTER", generatedDocsSoFar, totalDocsToGenerate)

                    ' A model listed by the analysis but absent on disk is reported and skipped.
                    ' No DocEnd is logged for it, and its document watch keeps running until the
                    ' next DocStart restarts it.
                    If Not System.IO.File.Exists(normalDocPath) Then
                        errorList.Add($"Brak pliku: {normalDocPath}")
                    Else
                        Dim drawingShortName As String = System.IO.Path.GetFileNameWithoutExtension(normalDocPath) & ".idw"
                        If existingOfferIdw.Contains(drawingShortName) Then
                            Continue For
                        End If
                        ' Never throws for ordinary document failures. It records them in
                        ' errorList and returns, so the loop continues.
                        MassRysujDokument(normalDocPath, shortPath, asmDoc, rulesDiag, generatedDocsSoFar, totalDocsToGenerate)
                        Dim percentDone As Integer = 100
                        If totalDocsToGenerate > 0 Then
                            ' After the third of eight documents, 3 / 8 * 100 gives 37.5, which
                            ' CInt rounds to the even number 38. The start percent for the same
                            ' document was 25.
                            percentDone = CInt((generatedDocsSoFar / totalDocsToGenerate) * 100)
                        End If
                        rulesDiag.Mark("SPINNER_DOC_END_BEFORE", generatedDocsSoFar, totalDocsToGenerate)
                        If trybAutomatyczny Then
                            spinnerManager.Update($"Zakończono rysunek: {shortPath}", percentDone, generatedDocsSoFar, totalDocsToGenerate)
                        End If
                        rulesDiag.Mark("SPINNER_DOC_END_AFTER", generatedDocsSoFar, totalDocsToGenerate)
                        ' DocEnd also flushes the log buffer, so the diagnostic file grows one
                        ' document at a time.
                        rulesDiag.DocEnd(generatedDocsSoFar, totalDocsToGenerate, "errorsTotal=" & errorList.Count.ToString())
                    End If
                Next

                Dim elapsedMessage As String = Nothing
                ' Silent operation is turned off and the timer stopped here, before the spinner's
                ' final state and the dialogs.
                MassKoniecPetli(rulesDiag, totalDocsToGenerate, elapsedMessage)

                If trybAutomatyczny Then
                    ' The spinner ends green only when errorList is empty. Otherwise it ends red,
                    ' reporting the number of entries against the number of documents. One
                    ' document can add several entries, so the first number can exceed the second.
                    If errorList Is Nothing OrElse errorList.Count = 0 Then
                        spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0),
                                           $"Wygenerowano {totalDocsToGenerate} rysunków pomyślnie.")
                    Else
                        spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0),
                                           $"Zakończono z błędami ({errorList.Count}/{totalDocsToGenerate}).")
                    End If
                End If

                ' Only reached when the loop has finished. It shows the result, saves the main
                ' assembly and closes the other visible documents.
                MassZakoncz(asmDoc, elapsedMessage)

                ' Ustaw przycisk jako nieaktywny
                If myButton IsNot Nothing Then
                    ' Resets both the button object and its settings button, so the command
                    ' appears released again.
                    myButton.IsButtonPressed = False
                    myButton._settingsButton.Pressed = False
                End If

            Finally
                ' Each step in the Finally has its own Try, so a failing step does not stop
                ' EndMassDrawScope from running.
                Try
                    _inventor.SilentOperation = False
                Catch
                End Try
                ' ForceThaw runs unconditionally here, whether or not a freeze is still open.
                Try
                    ' Last-resort: zwalniamy ewentualny wątek Freeze po błędzie lub wcześniejszym wyjściu.
                    RoboInventorScreenFreeze.ForceThaw(_inventor, "MassDraw global Finally")
                Catch
                End Try
                Try
                    ' Lets Inventor process the UI messages queued by the thaw before the save
                    ' scope ends.
                    _inventor.UserInterfaceManager.DoEvents()
                Catch
                End Try
                RoboSaveProxy.EndMassDrawScope()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Rebuild and update the assembly so the BOM reflects the current model. A failure comes back
    ''' as (False, message) and is never thrown.
    ''' </summary>
    ''' <summary>
    ''' Rysunki części z analizy: brakujące w folderze rysunków (missingIdw) i już istniejące
    ''' (existingOfferIdw), po nazwie pliku rysunku.
    ''' </summary>
    Friend Shared Sub PodzielRysunkiCzesci(normalParts As IEnumerable(Of String), drawingsPath As String, missingIdw As List(Of String), existingOfferIdw As List(Of String))
        ' Each part name goes into exactly one of the two lists. A part that appears twice in
        ' normalParts appears twice in the output. Only the drawings folder itself is checked, not
        ' its subfolders.
        For Each fullPartPath In normalParts
            Dim drawingPath = System.IO.Path.GetFileNameWithoutExtension(fullPartPath) & ".idw"
            Dim fullDrawingPath = System.IO.Path.Combine(drawingsPath, drawingPath)
            If Not System.IO.File.Exists(fullDrawingPath) Then
                missingIdw.Add(drawingPath)
            Else
                existingOfferIdw.Add(drawingPath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Never throws. A missing assembly, a failed rebuild or update, or any other exception comes
    ''' back as (False, message). It cancels any running command and pumps messages first, so an
    ''' unfinished command does not get in the way of the rebuild.
    ''' </summary>
    Private Function RebuildAssemblyBeforeBom(ByVal oAsm As AssemblyDocument) As (Rebuilded As Boolean, Message As String)
        If oAsm Is Nothing Then
            Return (False, "Brak aktywnego złożenia do przebudowy.")
        End If

        Try

            Try
                _inventor.CommandManager.ControlDefinitions("AppContextual_CancelCmd").Execute()
            Catch
            End Try

            Try
                _inventor.UserInterfaceManager.DoEvents()
            Catch
            End Try

            ' Both flags start as True, so a fallback to plain Rebuild or Update, which returns
            ' nothing, counts as success unless it throws.
            Dim rebuilded As Boolean = True
            Dim updated As Boolean = True

            Try
                ' The True argument asks Inventor to accept errors and continue. The returned
                ' Boolean then reports whether the rebuild succeeded.
                rebuilded = oAsm.Rebuild2(True)
            Catch
                Try
                    oAsm.Rebuild()
                Catch ex As Exception
                    Return (False, "Nie udało się przebudować złożenia: " & ex.Message)
                End Try
            End Try

            Try
                updated = oAsm.Update2(True)
            Catch
                Try
                    oAsm.Update()
                Catch ex As Exception
                    Return (False, "Nie udało się zaktualizować złożenia: " & ex.Message)
                End Try
            End Try

            Try
                _inventor.UserInterfaceManager.DoEvents()
            Catch
            End Try

            ' For example, if Rebuild2 returns True but Update2 returns False, the result is
            ' (False, ...) with the generic message.
            If Not rebuilded OrElse Not updated Then
                Return (False, "Przebudowa złożenia zakończona z błędami.")
            End If

            ' Reaching this line means neither step returned False and no exception escaped.
            Return (True, "Złożenie przebudowane.")

        Catch ex As Exception
            Return (False, "Błąd podczas przebudowy złożenia: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Does nothing when no out-of-folder drawings were found. On Yes, each file is moved into the
    ''' drawings folder and the tree is rebuilt; on No, the drawings are removed from the analyzer's
    ''' drawing set. Both branches clear the passed set, and the caller passes the Shared
    ''' OutOfFolderDrawings, so that Shared set is emptied.
    ''' </summary>
    Public Sub HandleDrawingsOutsideFolderAndRebuildTree(analyzer As BudowanieDrzewaIJegoAnaliza, OutOfFolderDrawings As HashSet(Of String))
        ' Jeśli lista pusta, nic nie robimy
        If OutOfFolderDrawings Is Nothing OrElse OutOfFolderDrawings.Count = 0 Then Exit Sub

        Dim asmDoc = analyzer.AssemblyDocument             ' <-- Główne złożenie z analizatora
        Dim msg As String =
        Strings.MsgDrawingsOutOfFolder & vbCrLf &
        String.Join(vbCrLf, OutOfFolderDrawings) & vbCrLf & vbCrLf &
        Strings.MsgMoveDrawingsQuestion

        ' A modal Yes/No question listing every out-of-folder path, one per line.
        Dim result = MessageBox.Show(msg, Strings.TitleDrawingsOutOfFolder, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = DialogResult.Yes Then
            ' Przenieśmy pliki IDW do folderu rysunków
            Dim targetFolder = System.IO.Path.Combine(_inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath, RoboFolders.DrawingsName)
            ' The target folder is created if missing, the same way MassFolderRysunkow creates it.
            If Not System.IO.Directory.Exists(targetFolder) Then
                System.IO.Directory.CreateDirectory(targetFolder)
            End If

            For Each oldPath In OutOfFolderDrawings
                Dim fileName = System.IO.Path.GetFileName(oldPath)
                Dim newPath = System.IO.Path.Combine(targetFolder, fileName)
                Try
                    ' A file whose name already exists in the target folder is left where it is,
                    ' with no message. The move is a copy followed by a delete, so if only the
                    ' delete fails, the file ends up in both places and the error is reported.
                    If Not System.IO.File.Exists(newPath) Then
                        System.IO.File.Copy(oldPath, newPath)
                        System.IO.File.Delete(oldPath)
                    End If
                Catch ex As Exception
                    ' One error box per failed file. The loop continues with the next file.
                    MessageBox.Show(
                    String.Format(Strings.MsgMoveDrawingError, oldPath, ex.Message),
                    Strings.TitleMoveDrawingError, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Next

            OutOfFolderDrawings.Clear()

            ' Czyścimy analizę i przebudowujemy
            analyzer.DrawingDocuments.Clear()
            ' The drawing set is cleared first, so entries from the first build do not remain. The
            ' second build passes Nothing for the out-of-folder set, so it does not collect such
            ' drawings again.
            analyzer.Build(Nothing, False, Nothing, 0, 100, Nothing)
        Else
            ' Użytkownik nie chce przenosić – usuwamy nieidentyfikowalne rysunki z analizy
            For Each obcyIdw In OutOfFolderDrawings
                ' These drawings are removed from the analyzer's drawing collection, so they do
                ' not take part in this run.
                analyzer.DrawingDocuments.Remove(obcyIdw)
            Next
            OutOfFolderDrawings.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Shows a plain information box when there are no errors. With errors, it opens a modal form
    ''' with the processing time first, a read-only scrolling list and a copy button.
    ''' </summary>
    Public Sub ShowErrorDialog(errorList As List(Of String), elapsedMessage As String)
        ' Jeśli lista jest pusta lub jest Nothing, pokazujemy tylko komunikat o czasie i zakończeniu operacji
        If errorList Is Nothing OrElse errorList.Count = 0 Then
            ' errorList being Nothing is handled the same as an empty list.
            MessageBox.Show(elapsedMessage & vbCrLf & Strings.SuccessNoErrors, Strings.Info, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' Połącz wszystkie błędy i komunikaty w jedną wiadomość, dodaj czas na początku
            Dim messageText As String = String.Join(vbCrLf, errorList)

            ' Dodaj komunikat o czasie na początku
            messageText = elapsedMessage & vbCrLf & vbCrLf & messageText

            ' Stworzenie formularza
            Dim form As New System.Windows.Forms.Form With {
                .Text = Strings.ListOfErrors,
                .Width = 600,
                .Height = 400,
                .StartPosition = FormStartPosition.CenterScreen
            }

            ' Utwórz pole tekstowe
            Dim textBox As New System.Windows.Forms.TextBox With {
                .Multiline = True,
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .Text = messageText,
                .ScrollBars = ScrollBars.Vertical
            }

            ' Dodanie pola tekstowego do formy
            form.Controls.Add(textBox)

            ' Dodanie przycisku "Kopiuj"
            Dim copyButton As New System.Windows.Forms.Button With {
                .Text = Strings.CopyToClipboard,
                .Dock = DockStyle.Bottom
            }
            ' The copy button puts one line per error on the clipboard, keeping only the text
            ' after the first colon. Split with a count of 2 keeps later colons in the second
            ' part. For example, "Brak pliku: C:\a\b.ipt" copies "C:\a\b.ipt".
            AddHandler copyButton.Click, Sub()
                                             Try
                                                 ' Pobieramy nazwy plików i przygotowujemy tekst do skopiowania do schowka
                                                 Dim fileNames As List(Of String) = errorList.Select(
                                                Function(entry As String) As String
                                                    ' Pobieramy tylko część z nazwą pliku po dwukropku
                                                    Dim parts() As String = entry.Split(New Char() {":"c}, 2)
                                                    If parts.Length > 1 Then
                                                        Return parts(1).Trim()
                                                    Else
                                                        ' A line without a colon is copied whole, trimmed.
                                                        Return entry.Trim() ' Jeśli nie ma dwukropka, zwróć całą linię
                                                    End If
                                                End Function).ToList()

                                                 ' Łączenie elementów listy w pojedynczy string, gdzie każda nazwa pliku jest w nowej linii
                                                 Dim copyText As String = String.Join(vbCrLf, fileNames)

                                                 ' Skopiowanie do schowka
                                                 Clipboard.SetText(copyText)

                                                 ' Informacja o skopiowaniu
                                                 MessageBox.Show(Strings.FileNamesCopied, Strings.Info, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                             Catch ex As Exception
                                                 ' A clipboard failure is shown in its own box, and
                                                 ' the error form stays open.
                                                 MessageBox.Show(String.Format(Strings.ClipboardCopyError, ex.Message), Strings.MsgError, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                             End Try
                                         End Sub


            ' Dodanie przycisku do formy
            form.Controls.Add(copyButton)

            ' Pokazanie okna
            form.ShowDialog()
        End If
    End Sub


    ''' <summary>
    ''' Used for parts with real bends. It makes sure a flat pattern exists, opens it for editing
    ''' and points the camera at it with a fit. The document is left in flat-pattern edit mode when
    ''' this returns.
    ''' </summary>
    Private Sub SetViewForSheetMetal(oPartDoc As PartDocument)

        Dim transientGeometry As TransientGeometry = _inventor.TransientGeometry
        oPartDoc.Activate()

        ' Sprawdzenie lub stworzenie FlatPattern
        RoboSheetMetalHelper.SprawdzLubUtworzRozwiniecie(oPartDoc, transientGeometry)

        ' Ustawienie kamery na FlatPattern
        Dim smCompDef As SheetMetalComponentDefinition = CType(oPartDoc.ComponentDefinition, SheetMetalComponentDefinition)
        ' The flat pattern must be in edit mode before the camera helper can aim at it in the
        ' active view.
        smCompDef.FlatPattern.Edit()
        RoboCameraHelper.SetCameraToSheetMetalFlatPattern(_inventor, smCompDef, fitToView:=True)
    End Sub


    ''' <summary>
    ''' Orients the active view of a part for its drawing and stores that view as the model's front.
    ''' A shaft is viewed from a side face of a temporary gabaryt feature with its axis horizontal;
    ''' when lookAtEndFace is True, the view is turned 90 degrees toward an end. The feature is
    ''' deleted afterwards. Any other part, and a shaft without a gabaryt, is viewed along the best
    ''' planar face and then aligned to text or to its projected outline.
    ''' </summary>
    Private Sub SetViewForPart(partDoc As PartDocument, lookAtEndFace As Boolean, Optional detectedCutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing, Optional grawerDetector As GrawerDetector = Nothing)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("START | doc=" & If(partDoc Is Nothing, "Nothing", partDoc.DisplayName) & " | lookAtEndFace=" & lookAtEndFace.ToString())

        partDoc.Activate()
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("PART_ACTIVATED")

        Dim compDef As ComponentDefinition = CType(partDoc.ComponentDefinition, ComponentDefinition)
        Dim oTO As TransientGeometry = _inventor.TransientGeometry

        ' Without a solid body, the method returns and the part keeps its Home view.
        Dim body1 As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(compDef)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("LARGEST_BODY_INITIAL | " & BodyInfo(body1))
        If body1 Is Nothing Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("EXIT | reason=body1 Nothing after initial GetLargestSolidBody")
            Return
        End If

        Dim objetoGabaryt As NonParametricBaseFeature = Nothing

        ' 🔍 SPRAWDŹ CZY TO WAŁEK
        Dim shaftAnalyzer As New ShaftDetector(_inventor)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_ANALYZE_START | tolerance=0.001")
        ' Axis and IsShaft are read once after this call and used for the rest of the method.
        shaftAnalyzer.AnalyzeBody(body1, 0.001, 1.0, 0.25, Double.PositiveInfinity)
        ' Zapisz oś do zmiennej przed użyciem w lambdach
        Dim shaftAxis = shaftAnalyzer.Axis
        Dim isShaft As Boolean = shaftAnalyzer.IsShaft
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_ANALYZE_RESULT | isShaft=" & isShaft.ToString() & " | axis=" & UnitVecInfo(shaftAxis))

        ' Bezpieczne sprawdzenie liczby ścian - jeśli FILEACCESS_E_FAIL, spróbuj ponownie
        Dim faces As Inventor.Faces = Nothing
        ' Reading Faces can throw. One retry fetches the largest body again and reads its faces.
        ' If that second read fails too, the exception propagates to MassRysujDokument.
        Try
            faces = body1.Faces
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BODY_FACES_OK | count=" & faces.Count.ToString())
        Catch ex As System.Exception
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BODY_FACES_EXCEPTION | " & ex.GetType().Name & " | " & ex.Message)
            ' Jeśli FILEACCESS_E_FAIL, spróbuj ponownie pobrać body
            body1 = RoboBodyHelper.GetLargestSolidBody(compDef)
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("LARGEST_BODY_RETRY | " & BodyInfo(body1))
            If body1 Is Nothing Then
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("EXIT | reason=body1 Nothing after retry")
                Try
                    If objetoGabaryt IsNot Nothing Then
                        objetoGabaryt.Delete(False, False, False)
                        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_AFTER_BODY_RETRY_FAIL | ok")
                    End If
                Catch deleteEx As System.Exception
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_AFTER_BODY_RETRY_FAIL | exception=" & deleteEx.Message)
                End Try
                Return
            End If
            faces = body1.Faces
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BODY_FACES_RETRY_OK | count=" & faces.Count.ToString())
        End Try
        ' With no faces there is nothing to orient on, so the view stays at Home.
        If faces Is Nothing OrElse faces.Count = 0 Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("EXIT | reason=faces Nothing or count=0")
            Try
                If objetoGabaryt IsNot Nothing Then
                    objetoGabaryt.Delete(False, False, False)
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_AFTER_NO_FACES | ok")
                End If
            Catch deleteEx As System.Exception
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_AFTER_NO_FACES | exception=" & deleteEx.Message)
            End Try
            Return
        End If

        ' 📏 TWORZENIE GABARYTU DLA WAŁKA
        If isShaft Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_BRANCH_START")
            ' The helper returns the new feature through its last argument. If it stays Nothing,
            ' the shaft falls through to the normal planar-face branch below.
            Try
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_CREATE_START")
                ' Utworzenie gabarytu bez pokazywania okien dialogowych - błędy są obsługiwane wewnątrz funkcji
                RoboGabarytHelper.TryCreateGabarytDlaWalkaWedlugWersji(
                        _inventor,
                        body1,
                        shaftAxis,
                        partDoc,
                        objetoGabaryt
                    )
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_CREATE_RESULT | created=" & (objetoGabaryt IsNot Nothing).ToString())
            Catch ex As System.Exception
                ' Błędy są obsługiwane wewnątrz TryCreateGabarytDlaWalkaWedlugWersji
                ' Ale obsługujemy ewentualne nieobsłużone błędy
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_CREATE_EXCEPTION | " & ex.GetType().Name & " | " & ex.Message)
                objetoGabaryt = Nothing
            End Try


            If objetoGabaryt IsNot Nothing Then
                ' The largest body is read again after the feature has been added. The text
                ' alignment below uses this body, while the side face comes from the feature's own
                ' first body.
                body1 = RoboBodyHelper.GetLargestSolidBody(compDef)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BODY_AFTER_GABARYT | " & BodyInfo(body1))
                If body1 Is Nothing Then
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("EXIT | reason=body1 Nothing after gabaryt")
                    Try
                        objetoGabaryt.Delete(False, False, False)
                        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_AFTER_BODY_AFTER_GABARYT_FAIL | ok")
                    Catch deleteEx As System.Exception
                        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_AFTER_BODY_AFTER_GABARYT_FAIL | exception=" & deleteEx.Message)
                    End Try
                    Return
                End If

                Dim gabarytBody As SurfaceBody = objetoGabaryt.SurfaceBodies(1)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_BODY | " & BodyInfo(gabarytBody))

                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_SIDE_FACE_SELECT_START | mode=normal perpendicular to shaft axis | toleranceDeg=2")
                ' Picks the largest gabaryt face whose normal is perpendicular to the shaft axis
                ' within 2 degrees, 2 * PI / 180, about 0.0349 rad. Such a face lies parallel to
                ' the axis, so looking along its normal shows the shaft from the side.
                Dim sideFace As Face = gabarytBody.Faces.Cast(Of Face)() _
                        .Where(Function(f) GeometriaHelper.GetNormalVectorAtPoint(f, oTO).AsUnitVector().IsPerpendicularTo(shaftAxis, 2 * Math.PI / 180)) _
                        .OrderByDescending(Function(f) f.Evaluator.Area) _
                        .FirstOrDefault()
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_SIDE_FACE_SELECT_PRIMARY_RESULT | " & FaceInfo(sideFace))

                If sideFace Is Nothing Then
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_SIDE_FACE_SELECT_FALLBACK_START | mode=min abs dot normal-axis")
                    ' When no face meets the tolerance, the face whose normal has the smallest
                    ' absolute dot product with the axis is used. For dot products of 0.9, -0.05
                    ' and 0.3, the face with -0.05 is chosen.
                    sideFace = gabarytBody.Faces.Cast(Of Face)() _
                            .OrderBy(Function(f) Math.Abs(GeometriaHelper.GetNormalVectorAtPoint(f, oTO).AsUnitVector().AsVector().DotProduct(shaftAxis.AsVector()))) _
                            .First()
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_SIDE_FACE_SELECT_FALLBACK_RESULT | " & FaceInfo(sideFace))
                End If

                Dim cameraObject As Camera = Nothing
                Dim nvec As Vector = Nothing
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SET_CAMERA_TO_FACE_SHAFT_START | face=" & FaceInfo(sideFace))
                ' Returns the camera and the face normal through ByRef arguments. Both are used by
                ' the steps below.
                RoboCameraHelper.SetCameraToFace(_inventor, sideFace, cameraObject, nvec)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SET_CAMERA_TO_FACE_SHAFT_DONE | normalVector=" & VecInfo(nvec))

                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("ENSURE_AXIS_HORIZONTAL_START | axis=" & UnitVecInfo(shaftAxis))
                ' Turns the view so the shaft axis runs horizontally on screen before any end-face
                ' rotation.
                RoboCameraHelper.EnsureAxisHorizontalInView(_inventor, cameraObject, shaftAxis, compDef)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("ENSURE_AXIS_HORIZONTAL_DONE")

                If lookAtEndFace Then
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("LOOK_AT_END_FACE_ROTATE_START")
                    ' The view direction runs from eye to target. Crossed with the up vector, it
                    ' gives the screen's right vector.
                    Dim vDir As Vector = oTO.CreateVector(
                                cameraObject.Target.X - cameraObject.Eye.X,
                                cameraObject.Target.Y - cameraObject.Eye.Y,
                                cameraObject.Target.Z - cameraObject.Eye.Z)
                    vDir.Normalize()
                    Dim upV As Vector = cameraObject.UpVector.AsVector()
                    upV.Normalize()
                    Dim rightV As Vector = vDir.CrossProduct(upV)
                    rightV.Normalize()
                    ' The sign follows the axis along the right vector. If axis·right is 0.98, the
                    ' turn is +PI/2 about the up vector; if it is -0.98, the turn is -PI/2. The
                    ' turn direction therefore tracks which way the axis points across the screen.
                    Dim sign As Double = If(shaftAxis.AsVector().DotProduct(rightV) >= 0, 1.0, -1.0)
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("LOOK_AT_END_FACE_ROTATE_DATA | vDir=" & VecInfo(vDir) & " | upV=" & VecInfo(upV) & " | rightV=" & VecInfo(rightV) & " | axisDotRight=" & shaftAxis.AsVector().DotProduct(rightV).ToString("0.########") & " | sign=" & sign.ToString("0.########") & " | angleRad=" & (sign * Math.PI / 2).ToString("0.########"))
                    RoboCameraHelper.RotateCameraAroundAxis(_inventor, cameraObject, sign * Math.PI / 2, upV)
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("LOOK_AT_END_FACE_ROTATE_DONE")
                Else
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("LOOK_AT_END_FACE_ROTATE_SKIPPED")
                End If

                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("TRY_ALIGN_CAMERA_TO_TEXT_SHAFT_START | normalVector=" & VecInfo(nvec))
                ' Text alignment uses the part's own body, not the gabaryt, together with the
                ' normal from SetCameraToFace and the detector prepared before orientation.
                Dim textAligned = RoboCameraHelper.TryAlignCameraToText(_inventor, body1, nvec.AsUnitVector(), cameraObject, grawerDetector)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("TRY_ALIGN_CAMERA_TO_TEXT_SHAFT_RESULT | result=" & textAligned.ToString())

                If lookAtEndFace Then
                    ' Aligns an axial hole using the analyzer's axis and axis point. It runs
                    ' whenever the end-face rotation ran.
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_HOLE_TO_C_ALIGN_START | axis=" & UnitVecInfo(shaftAnalyzer.Axis))
                    Dim shaftHoleAligned = RoboCameraHelper.TryAlignShaftAxialHoleToBottom(
                        _inventor,
                        partDoc,
                        cameraObject,
                        shaftAnalyzer.Axis,
                        shaftAnalyzer.AxisPoint,
                        0.05,
                        2.0,
                        1.0)
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_HOLE_TO_C_ALIGN_RESULT | result=" & shaftHoleAligned.ToString())
                Else
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_HOLE_TO_C_ALIGN_SKIP | enabled=" & ALIGN_SHAFT_AXIAL_HOLE_TO_SECTION_C.ToString() & " | lookAtEndFace=" & lookAtEndFace.ToString())
                End If

                ' Fits first, so the stored front view frames the whole part, then stores the
                ' current view as the model's front view.
                _inventor.ActiveView.Fit(True)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("ACTIVE_VIEW_FIT_SHAFT_DONE")
                _inventor.ActiveView.SetCurrentAsFront()
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SET_CURRENT_AS_FRONT_SHAFT_DONE")
                Try
                    ' The temporary gabaryt is removed only after the view is stored. The three
                    ' False arguments keep no consumed sketches, dependent features or work
                    ' features.
                    objetoGabaryt.Delete(False, False, False)
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_SHAFT_END | ok")
                Catch deleteEx As System.Exception
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_SHAFT_END | exception=" & deleteEx.Message)
                End Try
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("EXIT | reason=shaft branch completed with gabaryt")
                Return
            Else
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SHAFT_BRANCH_NO_GABARYT | continue to normal planar face selection")
            End If
        Else
            ' Shafts whose gabaryt could not be created also continue below, using the faces of
            ' the original body.
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("NORMAL_PART_BRANCH_START | reason=isShaft False")
        End If
        ' NORMAL VIEW
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BEST_PLANAR_FACE_SELECT_START | facesCount=" & faces.Count.ToString() & " | minHoleCandidateRatio=0.7")
        ' Chooses a planar face with help from the detected cutouts, passing 0.7 as the value the
        ' log labels minHoleCandidateRatio.
        Dim bestFace As Face = RoboCameraHelper.GetBestPlanarFaceForDrawingOrientation(faces, oTO, 0.7, detectedCutouts)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BEST_PLANAR_FACE_SELECT_RESULT | " & FaceInfo(bestFace))
        If bestFace Is Nothing Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BEST_PLANAR_FACE_SELECT_FALLBACK_START | mode=largest area from all faces")
            ' The faces were checked non-empty earlier, so First always finds a face here.
            bestFace = faces.Cast(Of Face)().OrderByDescending(Function(f) f.Evaluator.Area).First()
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("BEST_PLANAR_FACE_SELECT_FALLBACK_RESULT | " & FaceInfo(bestFace))
        End If

        Dim cameraObjectN As Camera = Nothing
        Dim nvecN As Vector = Nothing
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SET_CAMERA_TO_FACE_NORMAL_START | face=" & FaceInfo(bestFace))
        RoboCameraHelper.SetCameraToFace(_inventor, bestFace, cameraObjectN, nvecN)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SET_CAMERA_TO_FACE_NORMAL_DONE | nvec=" & VecInfo(nvecN))

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("TRY_ALIGN_CAMERA_TO_TEXT_NORMAL_START | nvec=" & VecInfo(nvecN))
        Dim textAlignedN = RoboCameraHelper.TryAlignCameraToText(_inventor, body1, nvecN.AsUnitVector(), cameraObjectN, grawerDetector)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("TRY_ALIGN_CAMERA_TO_TEXT_NORMAL_RESULT | result=" & textAlignedN.ToString())
        ' The outline correction runs only when text alignment did not apply, so text on the part
        ' takes priority over its outline.
        If Not textAlignedN Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("CORRECT_CAMERA_BY_PROJECTED_OUTLINE_START | selectedFace=" & FaceInfo(bestFace))
            RoboCameraHelper.CorrectCameraByProjectedOutline(_inventor, bestFace, body1, oTO, cameraObjectN)
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("CORRECT_CAMERA_BY_PROJECTED_OUTLINE_DONE")
        Else
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("CORRECT_CAMERA_BY_PROJECTED_OUTLINE_SKIPPED | reason=text alignment succeeded")
        End If
        ' Unlike the shaft branch, no Fit runs before the front view is stored here.
        _inventor.ActiveView.SetCurrentAsFront()
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("SET_CURRENT_AS_FRONT_NORMAL_DONE")
        Try
            If objetoGabaryt IsNot Nothing Then
                objetoGabaryt.Delete(False, False, False)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_NORMAL_END | ok")
            End If
        Catch deleteEx As System.Exception
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("GABARYT_DELETE_NORMAL_END | exception=" & deleteEx.Message)
        End Try
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKonturMass("END | normal branch completed")
    End Sub

    ''' <summary>
    ''' Every Kontur log line goes through here with a fixed tag. Logging errors are swallowed, so
    ''' logging never changes the orientation result.
    ''' </summary>
    Private Sub LogKonturMass(text As String)
        Try
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_KONTUR_PROCESSOR_LOG, KONTUR_LOG_FILE, "[MASSDRAW_SET_VIEW_FOR_PART] " & text, KONTUR_LOG_FOLDER)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Formats with up to eight decimals and no trailing zeros, using the current culture. For
    ''' example, (0.5, 1/3, 0) prints as (0.5, 0.33333333, 0) with a dot separator, or with commas
    ''' in a culture that uses them.
    ''' </summary>
    Private Function VecInfo(v As Inventor.Vector) As String
        Try
            If v Is Nothing Then Return "Nothing"
            Return "(" & v.X.ToString("0.########") & ", " & v.Y.ToString("0.########") & ", " & v.Z.ToString("0.########") & ")"
        Catch
            Return "ERR"
        End Try
    End Function

    ''' <summary>
    ''' Same format as VecInfo, for Inventor's UnitVector type.
    ''' </summary>
    Private Function UnitVecInfo(v As Inventor.UnitVector) As String
        Try
            If v Is Nothing Then Return "Nothing"
            Return "(" & v.X.ToString("0.########") & ", " & v.Y.ToString("0.########") & ", " & v.Z.ToString("0.########") & ")"
        Catch
            Return "ERR"
        End Try
    End Function

    ''' <summary>
    ''' The area falls back to "?" separately, so a face whose evaluator fails still logs its
    ''' surface type.
    ''' </summary>
    Private Function FaceInfo(f As Inventor.Face) As String
        Try
            If f Is Nothing Then Return "Nothing"
            Dim area As String = "?"
            Try
                area = f.Evaluator.Area.ToString("0.########")
            Catch
            End Try
            Return "surface=" & f.SurfaceType.ToString() & " | area=" & area
        Catch
            Return "ERR"
        End Try
    End Function

    ''' <summary>
    ''' The face count falls back to "?" when Faces cannot be read, which is the same failure
    ''' SetViewForPart retries.
    ''' </summary>
    Private Function BodyInfo(body As Inventor.SurfaceBody) As String
        Try
            If body Is Nothing Then Return "Nothing"
            Dim facesCount As String = "?"
            Try
                facesCount = body.Faces.Count.ToString()
            Catch
            End Try
            Return "faces=" & facesCount
        Catch
            Return "ERR"
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the part is Nothing or detection throws. Returns an empty list when the
    ''' detector itself returns Nothing. Callers can therefore tell a failure from a part with no
    ''' cutouts.
    ''' </summary>
    Private Function WykryjCutoutyDlaOrientacji(partDoc As PartDocument, Optional grawerDetector As GrawerDetector = Nothing) As List(Of RoboCutoutDetector.RoboCutoutFeature3D)
        If partDoc Is Nothing Then Return Nothing

        Try
            ' MassDraw używa samego detektora cutoutów do wyboru ściany/orientacji.
            ' Tu nie odpalamy ekstraktora 2D ani nie tworzymy gabarytu.
            Dim cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) =
                RoboCutoutDetector.AnalyzePart(_inventor, partDoc, True, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, False, grawerDetector)
            If cutouts Is Nothing Then Return New List(Of RoboCutoutDetector.RoboCutoutFeature3D)()
            Return cutouts
        Catch ex As Exception
            ' A failure is logged only when the cutout detector log is enabled, and then reported
            ' as Nothing.
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, "ROBO_CUTOUT_DETECTOR_log.txt",
                "MASSDRAW CUTOUT DETECTOR FAIL | doc=" & partDoc.DisplayName & " | err=" & ex.Message, KONTUR_LOG_FOLDER)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Scans the largest solid body for text faces once. The same detector then serves cutout
    ''' detection, SetViewForPart and the text alignment. Returns Nothing when there is no body or
    ''' the scan fails; the callers treat the detector as optional.
    ''' </summary>
    Private Function PrzygotujGrawerDetector(partDoc As PartDocument) As GrawerDetector
        If partDoc Is Nothing Then Return Nothing

        Try
            Dim body As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(CType(partDoc.ComponentDefinition, ComponentDefinition))
            If body Is Nothing Then Return Nothing

            Dim grawerDetector As New GrawerDetector(_inventor)
            grawerDetector.ScanBodyForTextFaces(body)
            Return grawerDetector
        Catch ex As Exception
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, "ROBO_CUTOUT_DETECTOR_log.txt",
                "GRAWER PREPARE FAIL | source=MassDraw | err=" & ex.Message, KONTUR_LOG_FOLDER)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives the final orientation a short visible frame: activate, fit, repaint, pump messages,
    ''' wait MASSDRAW_FINAL_3D_PREVIEW_MS, pump again. The wait blocks the calling thread. Every
    ''' step swallows its own errors, and the outer Catch covers the log call.
    ''' </summary>
    Private Sub PokazFinalneUstawienie3DPrzedRysunkiem(doc As Document, shortName As String)
        Try
            If doc Is Nothing Then Return

            Try
                doc.Activate()
            Catch
            End Try

            Try
                _inventor.ActiveView.Fit(True)
            Catch
            End Try

            Try
                _inventor.ActiveView.Update()
            Catch
            End Try

            Try
                System.Windows.Forms.Application.DoEvents()
            Catch
            End Try

            ' Krótki, ale WIDOCZNY podgląd końcowego 3D przed przejściem do idw.
            ' Ustawiane JEDNYM miejscem, żeby łatwo testować dalej.
            Dim kontur As Boolean = True
            Try
                ' Keeps the painted 3D view on screen for the configured milliseconds before
                ' ThisRule_Draw takes over.
                Threading.Thread.Sleep(MASSDRAW_FINAL_3D_PREVIEW_MS)
            Catch
            End Try
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch
            End Try

            ' Written only when the timing log is enabled.
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_TIMING_LOG, "ROBO_DRAW_TIMING_log.txt",
                "SCREEN FINAL 3D FRAME | doc=" & shortName & " | previewMs=" & MASSDRAW_FINAL_3D_PREVIEW_MS.ToString(), KONTUR_LOG_FOLDER)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tries the view cube Home command first. If that throws, the camera is set directly to iso
    ''' top-right and fitted. The later Fit, Update and message pump run after either path.
    ''' </summary>
    Private Sub UstawModelNaHomeViewIFit(doc As Document)
        If doc Is Nothing Then Return

        Try
            doc.Activate()
        Catch
        End Try

        Try
            _inventor.CommandManager.ControlDefinitions("AppViewCubeHomeCmd").Execute()
        Catch
            Try
                Dim vHome As Inventor.View = _inventor.ActiveView
                If vHome IsNot Nothing Then
                    Dim camHome As Camera = vHome.Camera
                    ' The fallback sets, fits and applies the camera, so the view changes even
                    ' without the command.
                    camHome.ViewOrientationType = ViewOrientationTypeEnum.kIsoTopRightViewOrientation
                    camHome.Fit()
                    camHome.Apply()
                End If
            Catch
            End Try
        End Try

        Try
            _inventor.ActiveView.Fit(True)
        Catch
        End Try

        Try
            _inventor.ActiveView.Update()
        Catch
        End Try

        Try
            System.Windows.Forms.Application.DoEvents()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Keeps Windows from sleeping or turning off the display during a run. The constructor sets
    ''' ES_CONTINUOUS with system and display required, which stays in force for this thread until
    ''' changed. Dispose sets ES_CONTINUOUS alone, which clears those requirements.
    ''' </summary>
    Private NotInheritable Class MassDrawPowerAwakeGuard
        Implements IDisposable

        <DllImport("kernel32.dll", EntryPoint:="SetThreadExecutionState", SetLastError:=True)>
        Private Shared Function SetThreadExecutionState(esFlags As ExecutionState) As ExecutionState
        End Function

        Public Sub New()
            SetThreadExecutionState(ExecutionState.ES_SYSTEM_REQUIRED Or ExecutionState.ES_DISPLAY_REQUIRED Or ExecutionState.ES_CONTINUOUS)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SetThreadExecutionState(ExecutionState.ES_CONTINUOUS)
        End Sub

        <Flags>
        Private Enum ExecutionState As UInteger
            ''' <summary>
            ''' Flag values as defined for the Win32 SetThreadExecutionState function.
            ''' </summary>
            ES_SYSTEM_REQUIRED = &H1UI
            ES_DISPLAY_REQUIRED = &H2UI
            ES_CONTINUOUS = &H80000000UI
        End Enum
    End Class

    ''' <summary>
    ''' Collects timestamped stage lines in memory and appends them to a desktop file on Flush,
    ''' which runs at each DocEnd and at the end of the run. When disabled, every public method
    ''' returns at once and nothing is written.
    ''' </summary>
    Private NotInheritable Class MassDrawDiagLogger
        Private ReadOnly _inventor As Inventor.Application
        Private ReadOnly _enabled As Boolean
        Private ReadOnly _runId As String
        Private ReadOnly _runWatch As New Stopwatch()
        ''' <summary>
        ''' Runs only between DocStart and DocEnd. While it is stopped, Mark logs docMs and +docMs
        ''' as 0.
        ''' </summary>
        Private ReadOnly _docWatch As New Stopwatch()
        ''' <summary>
        ''' Initial capacity for the buffer, which grows further if needed and is emptied only by a
        ''' successful Flush.
        ''' </summary>
        Private ReadOnly _buffer As New System.Text.StringBuilder(32768)
        Private _lastRunMs As Long = 0L
        Private _lastDocMs As Long = 0L
        Private _currentDocName As String = ""

        Public Sub New(inventorApp As Inventor.Application, enabled As Boolean)
            _inventor = inventorApp
            _enabled = enabled
            ' The run id is the local start time to the millisecond. It is repeated on every line,
            ' so lines from different runs in the shared file can be told apart.
            _runId = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff")
            _runWatch.Start()
        End Sub

        ''' <summary>
        ''' Each line records total and per-document elapsed times, the change since the previous
        ''' mark, open document counts, the active document and memory use. For example, a mark at
        ''' 1200 ms after one at 950 ms shows runMs=1200 and +runMs=250.
        ''' </summary>
        Public Sub Mark(stage As String, index As Integer, total As Integer, Optional note As String = "")
            If Not _enabled Then Return
            Try
                Dim runMs As Long = _runWatch.ElapsedMilliseconds
                Dim docMs As Long = If(_docWatch.IsRunning, _docWatch.ElapsedMilliseconds, 0L)
                Dim deltaRunMs As Long = runMs - _lastRunMs
                Dim deltaDocMs As Long = If(_docWatch.IsRunning, docMs - _lastDocMs, 0L)
                _lastRunMs = runMs
                If _docWatch.IsRunning Then _lastDocMs = docMs

                ' The memory readings stay 0 if the process query fails, so the line is still
                ' written.
                Dim privateMb As Double = 0
                Dim managedMb As Double = 0
                Try
                    Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
                    privateMb = proc.PrivateMemorySize64 / 1024.0 / 1024.0
                    managedMb = System.GC.GetTotalMemory(False) / 1024.0 / 1024.0
                Catch
                End Try

                _buffer.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") &
                                   " | run=" & _runId &
                                   " | stage=" & stage &
                                   " | i=" & index.ToString() & "/" & total.ToString() &
                                   " | runMs=" & runMs.ToString() &
                                   " | +runMs=" & deltaRunMs.ToString() &
                                   " | docMs=" & docMs.ToString() &
                                   " | +docMs=" & deltaDocMs.ToString() &
                                   " | invDocs=" & SafeInventorDocumentsCount().ToString() &
                                   " | visibleDocs=" & SafeVisibleDocumentsCount().ToString() &
                                   " | active=" & SafeActiveDocumentText() &
                                   " | privateMB=" & Math.Round(privateMb, 1).ToString() &
                                   " | managedMB=" & Math.Round(managedMb, 1).ToString() &
                                   " | currentDoc=" & _currentDocName &
                                   " | note=" & CleanNote(note))
            Catch ex As Exception
                ' A failure while building the line still leaves a LOGGER_ERROR line with the
                ' exception message.
                Try
                    _buffer.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " | run=" & _runId & " | stage=LOGGER_ERROR | msg=" & CleanNote(ex.Message))
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Order matters here. The document watch is restarted and _lastDocMs reset before
        ''' DOC_START, so that line and the snapshot after it are timed from this document's start.
        ''' </summary>
        Public Sub DocStart(index As Integer, total As Integer, docPath As String)
            If Not _enabled Then Return
            _currentDocName = SafeFileName(docPath)
            _docWatch.Restart()
            _lastDocMs = 0L
            Mark("DOC_START", index, total, docPath)
            Dim dumpDocs As Boolean = MASSDRAW_DIAG_DUMP_DOCS_ON_DOC_BOUNDARY
            If MASSDRAW_DIAG_DUMP_DOCS_ON_DOC_BOUNDARY Then
                Mark("DOCS_AT_START", index, total, SafeDocumentsSnapshot())
            End If
        End Sub

        ''' <summary>
        ''' The snapshot and DOC_END are logged while the watch still runs. Then the buffer is
        ''' flushed once per document and the watch reset, so later marks show docMs=0 until the
        ''' next DocStart.
        ''' </summary>
        Public Sub DocEnd(index As Integer, total As Integer, Optional note As String = "")
            If Not _enabled Then Return
            Dim dumpDocs As Boolean = MASSDRAW_DIAG_DUMP_DOCS_ON_DOC_BOUNDARY
            If MASSDRAW_DIAG_DUMP_DOCS_ON_DOC_BOUNDARY Then
                Mark("DOCS_AT_END", index, total, SafeDocumentsSnapshot())
            End If
            Mark("DOC_END", index, total, note)
            Flush()
            _docWatch.Reset()
            _currentDocName = ""
        End Sub

        ''' <summary>
        ''' Appends to MassDraw_diag_log.txt in a KONTUR_LOG_FOLDER subfolder of ROBOLOG on the
        ''' desktop, in UTF-8, creating the folders if needed. The buffer is cleared only after a
        ''' successful write, so on failure its lines are kept for the next attempt.
        ''' </summary>
        Public Sub Flush()
            If Not _enabled Then Return
            If _buffer Is Nothing OrElse _buffer.Length = 0 Then Return
            Try
                Dim desktop As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory)
                Dim folder As String = System.IO.Path.Combine(desktop, "ROBOLOG", KONTUR_LOG_FOLDER)
                System.IO.Directory.CreateDirectory(folder)
                Dim filePath As String = System.IO.Path.Combine(folder, "MassDraw_diag_log.txt")
                System.IO.File.AppendAllText(filePath, _buffer.ToString(), System.Text.Encoding.UTF8)
                _buffer.Clear()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' -1 means the count could not be read, which keeps it distinct from a real count of 0.
        ''' </summary>
        Private Function SafeInventorDocumentsCount() As Integer
            Try
                If _inventor Is Nothing Then Return -1
                If _inventor.Documents Is Nothing Then Return -1
                Return _inventor.Documents.Count
            Catch
                Return -1
            End Try
        End Function

        Private Function SafeVisibleDocumentsCount() As Integer
            Try
                If _inventor Is Nothing Then Return -1
                If _inventor.Documents Is Nothing Then Return -1
                If _inventor.Documents.VisibleDocuments Is Nothing Then Return -1
                Return _inventor.Documents.VisibleDocuments.Count
            Catch
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Reports a missing application, no active document or the exception type as text, so the
        ''' log line is never cut short.
        ''' </summary>
        Private Function SafeActiveDocumentText() As String
            Try
                If _inventor Is Nothing Then Return "InventorNothing"
                Dim activeDoc As Document = _inventor.ActiveDocument
                If activeDoc Is Nothing Then Return "ActiveNothing"
                Return TypeName(activeDoc) & ":" & SafeDocumentName(activeDoc)
            Catch ex As Exception
                Return "ERR:" & ex.GetType().Name
            End Try
        End Function

        ''' <summary>
        ''' Lists at most 25 documents as Type:Name and counts the rest. For example, 30 open
        ''' documents give 25 entries followed by "...+5".
        ''' </summary>
        Private Function SafeDocumentsSnapshot() As String
            Try
                If _inventor Is Nothing Then Return "InventorNothing"
                If _inventor.Documents Is Nothing Then Return "DocumentsNothing"

                Dim names As New List(Of String)
                Dim maxItems As Integer = 25
                Dim count As Integer = 0
                For Each doc As Document In _inventor.Documents
                    count += 1
                    If names.Count < maxItems Then
                        names.Add(TypeName(doc) & ":" & SafeDocumentName(doc))
                    End If
                Next
                If count > maxItems Then
                    names.Add("...+" & (count - maxItems).ToString())
                End If
                Return String.Join(",", names)
            Catch ex As Exception
                Return "ERR:" & ex.GetType().Name
            End Try
        End Function

        ''' <summary>
        ''' Prefers the file name from FullFileName. When that is blank or throws, DisplayName is
        ''' used, and "UnknownDocument" if that fails too.
        ''' </summary>
        Private Function SafeDocumentName(doc As Document) As String
            If doc Is Nothing Then Return "Nothing"
            Try
                If Not String.IsNullOrWhiteSpace(doc.FullFileName) Then
                    Return System.IO.Path.GetFileName(doc.FullFileName)
                End If
            Catch
            End Try
            Try
                Return doc.DisplayName
            Catch
                Return "UnknownDocument"
            End Try
        End Function

        ''' <summary>
        ''' Falls back to the raw path when Path.GetFileName throws on it.
        ''' </summary>
        Private Function SafeFileName(path As String) As String
            Try
                If String.IsNullOrWhiteSpace(path) Then Return ""
                Return System.IO.Path.GetFileName(path)
            Catch
                Return path
            End Try
        End Function

        ''' <summary>
        ''' Keeps each entry on one line and keeps the " | " field separators unambiguous. For
        ''' example, "a|b" followed by a CR LF and "c" becomes "a/b  c", with two spaces from the CR
        ''' LF pair.
        ''' </summary>
        Private Function CleanNote(value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace(vbCr, " ").Replace(vbLf, " ").Replace("|", "/")
        End Function
    End Class

End Class
