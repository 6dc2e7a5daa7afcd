' Inserts fasteners into an assembly's holes in Inventor: the user picks several circular hole
' edges and then one circular edge on an existing fastener, which becomes the pattern. The pattern
' occurrence is tied to the first hole with an insert constraint. A modal window then previews
' offset and axis direction live through a callback that rebuilds that constraint. On confirmation
' the final values are applied, and a new occurrence of the same file is added and constrained for
' every other hole. Every inserted occurrence is filed into a "NORMALIA" browser folder. All model
' changes run inside one transaction that is aborted on cancel or error, and a spinner reports
' progress and the result.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Inventor
Imports EVTAVO.EVTAVO
Imports System.Windows.Interop

Public Class ThisRule_ROBOINSERT

    ''' <summary>
    ''' Inventor application object passed in by the caller; every API call and UI pump goes through
    ''' it.
    ''' </summary>
    Private ReadOnly _invApp As Application
    ''' <summary>
    ''' Progress and status indicator used on every exit path to show a colored final message.
    ''' </summary>
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow

    Public Sub New(app As Application)
        _invApp = app
    End Sub

    ''' <summary>
    ''' Runs the whole command. Each early exit resumes the spinner and then stops it with a red
    ''' message, so the user always sees why nothing was inserted.
    ''' </summary>
    Public Sub Start()
        Try
            Dim oDoc As Document = _invApp.ActiveDocument
            ' Only assembly documents are accepted, because the method needs occurrences, assembly
            ' constraints and a model browser.
            If oDoc Is Nothing OrElse oDoc.DocumentType <> DocumentTypeEnum.kAssemblyDocumentObject Then

                spinnerManager.StartForInventor(_invApp, "Błędny kontekst…")
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "REGUŁA DZIAŁA TYLKO DLA ZŁOŻEŃ (Assembly).")
                Return
            End If

            Dim oAsm As AssemblyDocument = DirectCast(oDoc, AssemblyDocument)
            Dim oDef As AssemblyComponentDefinition = oAsm.ComponentDefinition

            Dim modelPane As BrowserPane = Nothing
            Dim folderNormalia As BrowserFolder = Nothing
            ' The pane and folder may come back as Nothing; later steps then skip foldering
            ' instead of failing.
            PrzygotujFolder(oAsm, modelPane, folderNormalia)

            ' ===== 1) Zbierz wiele otworów (spinner wstrzymany na czas wyboru) =====
            spinnerManager.StartForInventor(_invApp, "Wybieranie otworów…")
            ' The spinner is paused while the user picks in the graphics window and resumed only
            ' once picking is over.
            spinnerManager.PauseSpinner()
            Dim edgesPresent = PickCircularEdgesMulti(oAsm)
            ' Nothing or an empty list means the user ended picking without choosing a hole.
            If edgesPresent Is Nothing OrElse edgesPresent.Count = 0 Then

                spinnerManager.ResumeSpinner(Nothing)
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie wybrano żadnych otworów.")
                Return
            End If


            ' The pattern edge must be picked in the assembly, so that its proxy carries the
            ' occurrence that will be copied.
            Dim pattern1 As EdgeProxy = WybierzWzorzec()
            If pattern1 Is Nothing Then

                spinnerManager.ResumeSpinner(Nothing)
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie wybrano krawędzi wzorca.")

                Return
            End If

            ' This occurrence is both the fastener placed in the first hole and the source file
            ' and transform for every copy.
            Dim patternOcc As ComponentOccurrence = pattern1.ContainingOccurrence
            If patternOcc Is Nothing Then
                spinnerManager.ResumeSpinner(Nothing)
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Wybrana krawędź nie jest w kontekście złożenia (brak Occurrence).")
                Return
            End If

            ' The part-level edge lets the same geometry be re-proxied on each new occurrence of
            ' the pattern file.
            Dim nativeEdge1 As Edge = pattern1.NativeObject
            If nativeEdge1 Is Nothing Then
                spinnerManager.ResumeSpinner(Nothing)
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie udało się pobrać NativeObject krawędzi wzorca.")
                Return
            End If

            spinnerManager.ResumeSpinner("Wstawianie elementów złącznych…")


            ' ===== 3) Główna transakcja =====
            Dim tx As Transaction = Nothing
            Try

                ' Starts as True, so the first preview constraint is built with opposed axes
                ' before the window lets the user change it.
                Dim axesOpposed As Boolean = True
                Dim discriminator As InsertConstraint = Nothing
                Dim targetEdgeProxy_ As EdgeProxy = Nothing
                ' Opens the transaction and returns it, the target proxy and the first constraint
                ' through ByRef, so the callback and the final step all work on the same objects.
                WstawWzorzec(oAsm, oDef, edgesPresent, patternOcc, nativeEdge1, axesOpposed, modelPane, folderNormalia, tx, targetEdgeProxy_, discriminator)

                ' Paused again so the spinner does not run while the modal window waits for input.
                spinnerManager.PauseSpinner()


                ' Callback offset -> InsertConstraint
                Dim applyOffset As Action(Of Boolean, Double) = Sub(ax As Boolean, offMm As Double) ZmienOffset(oAsm, oDef, edgesPresent, targetEdgeProxy_, discriminator, ax, offMm)


                ' The applyOffset lambda captures discriminator and passes it ByRef, so each
                ' preview leaves this local pointing at the newest constraint. WstawReszte
                ' therefore deletes the current constraint and never a stale one.
                Dim okno = New ROBO_INSERT_OKNO(axesOpposed, 0.0, applyOffset)

                Try
                    ' Making Inventor's main frame the owner keeps the WPF dialog above it; if
                    ' this fails, the dialog is still shown without an owner.
                    Dim handle = New IntPtr(_invApp.MainFrameHWND)
                    Dim help As New WindowInteropHelper(okno) With {
                                .Owner = handle}

                Catch ex As Exception

                End Try
                ' The window's preview changes land inside the open transaction until it is ended
                ' or aborted.
                Dim result As Boolean = okno.ShowDialog()


                ' A one-millisecond timer defers reactivating Inventor until the message loop runs
                ' again after the dialog closes. The handler stops and disposes the timer, so it
                ' fires once.
                Dim timer As New System.Windows.Forms.Timer()
                timer.Interval = 1
                AddHandler timer.Tick, Sub()
                                           timer.Stop()
                                           timer.Dispose()
                                           ActivateInventorWindow()
                                       End Sub
                timer.Start()


                If Not (result) Then
                    ' Aborting rolls back the pattern constraint, the folder move and every
                    ' preview in one step; errors from Abort are ignored.
                    Try : tx.Abort() : Catch : End Try

                    spinnerManager.ResumeSpinner(Nothing)
                    spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Anulowano przez użytkownika.")

                    ActivateInventorWindow()


                    Return
                End If

                ' dane z okna
                axesOpposed = okno.AxesOpposed


                spinnerManager.ResumeSpinner("Wstawianie elementów złącznych…")

                ' The final axis direction and millimetre offset are read from the window after it
                ' closes with a True result.
                WstawReszte(oAsm, oDef, edgesPresent, patternOcc, nativeEdge1, targetEdgeProxy_, discriminator, axesOpposed, okno.OffsetMm, modelPane, folderNormalia, tx)

                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0), "Gotowe. Obsłużono: " & edgesPresent.Count & " szt.")

            Catch exInner As Exception
                ' Any failure inside the transaction aborts it, so a half-inserted set of
                ' fasteners is not left in the model.
                Try : tx.Abort() : Catch : End Try

                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd: " & exInner.Message)
            End Try

        Catch ex As Exception

            ' The outer handler starts the spinner first, because it may not be running yet when
            ' an early step throws.
            spinnerManager.StartForInventor(_invApp, "Błąd krytyczny…")
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd: " & ex.Message)
        End Try
    End Sub


    ' Kroki, które Start wykonuje między wywołaniami spinnera.

    Private Sub PrzygotujFolder(oAsm As AssemblyDocument, ByRef modelPane As BrowserPane, ByRef folderNormalia As BrowserFolder)
        ' ===== BROWSER: aktywny pane + folder NORMALIA =====
        modelPane = GetModelBrowserPane(oAsm)
        ' The folder is looked up only when a usable pane was found.
        If modelPane IsNot Nothing Then
            folderNormalia = GetOrCreateFolder(modelPane, "NORMALIA")
        End If
    End Sub

    ''' <summary>
    ''' Pumps pending UI messages twice with a 150 ms pause between them before starting the second,
    ''' single-edge pick.
    ''' </summary>
    Private Function WybierzWzorzec() As EdgeProxy
        _invApp.UserInterfaceManager.DoEvents()
        Threading.Thread.Sleep(150)
        _invApp.UserInterfaceManager.DoEvents()

        ' ===== 2) Wybór krawędzi wzorca =====
        Return PickCircularEdgeSingle("Wskaż okrągłą krawędź na śrubie/kołku (WZORZEC).")
    End Function

    ''' <summary>
    ''' Its changes become visible right away but stay uncommitted until tx.End in WstawReszte.
    ''' </summary>
    Private Sub WstawWzorzec(oAsm As AssemblyDocument, oDef As AssemblyComponentDefinition, edgesPresent As List(Of EdgeProxy), patternOcc As ComponentOccurrence, nativeEdge1 As Edge,
                             axesOpposed As Boolean, modelPane As BrowserPane, folderNormalia As BrowserFolder,
                             ByRef tx As Transaction, ByRef targetEdgeProxy_ As EdgeProxy, ByRef discriminator As InsertConstraint)
        ' A single named transaction makes the whole insert a single undo step.
        tx = _invApp.TransactionManager.StartTransaction(oAsm, "ROBO Insert + Copy fasteners")

        ' Proxies the pattern edge in the pattern occurrence's context, because assembly
        ' constraints need assembly-context geometry.
        targetEdgeProxy_ = CreateEdgeProxyForOccurrence(patternOcc, nativeEdge1)


        ' edgesPresent(0), the first picked hole, always receives the original pattern occurrence;
        ' the offset starts at 0.
        discriminator = AddInsert(oDef, edgesPresent(0), targetEdgeProxy_, axesOpposed, 0.0)
        ' Rotation about the insert axis is locked on every constraint this class creates.
        TrySetLockRotation(discriminator, True)

        ' dodaj wzorzec do folderu NORMALIA
        If modelPane IsNot Nothing AndAlso folderNormalia IsNot Nothing Then
            AddOccurrenceToFolder(modelPane, folderNormalia, patternOcc)
        End If

        ' Updating and pumping UI lets the moved fastener render before the camera zooms to it.
        oAsm.Update()
        _invApp.UserInterfaceManager.DoEvents()
        ' A margin of 2.5 frames the fastener with room to see the surrounding hole.
        ZoomToOccurrence(patternOcc, 2.5)
    End Sub

    ' Callback okna: offset -> InsertConstraint
    Private Sub ZmienOffset(oAsm As AssemblyDocument, oDef As AssemblyComponentDefinition, edgesPresent As List(Of EdgeProxy), targetEdgeProxy_ As EdgeProxy,
                            ByRef discriminator As InsertConstraint, ax As Boolean, offMm As Double)
        ' Usuń i odtwórz dyskryminator z nowym offsetem
        Dim offCmToInsert = MmToInternalLength(oAsm, offMm)
        ' The old constraint is removed before a replacement is created, so the occurrence never
        ' carries two insert constraints. A failing delete is ignored.
        Try : discriminator.Delete() : Catch : End Try
        ' The ByRef parameter hands the new constraint back to the caller's variable, which is the
        ' captured closure local when called from the window.
        discriminator = AddInsert(oDef, edgesPresent(0), targetEdgeProxy_, ax, offCmToInsert)

        TrySetLockRotation(discriminator, True)

        ' Update and DoEvents make each offset preview visible while the dialog is still open.
        oAsm.Update()
        _invApp.UserInterfaceManager.DoEvents()
    End Sub

    ' axesOpposed i offsetMm: odpowiedź okna.
    Private Sub WstawReszte(oAsm As AssemblyDocument, oDef As AssemblyComponentDefinition, edgesPresent As List(Of EdgeProxy), patternOcc As ComponentOccurrence, nativeEdge1 As Edge,
                            targetEdgeProxy_ As EdgeProxy, ByRef discriminator As InsertConstraint, axesOpposed As Boolean, offsetMm As Double,
                            modelPane As BrowserPane, folderNormalia As BrowserFolder, tx As Transaction)
        ' The converted offset is computed once and reused for the first constraint and every
        ' copy, so all fasteners share the same depth.
        Dim offCm = MmToInternalLength(oAsm, offsetMm)

        ' Wymuś nowy offset na pierwszym
        ZmienOffset(oAsm, oDef, edgesPresent, targetEdgeProxy_, discriminator, axesOpposed, offsetMm)
        ' Usuń i dodaj pierwszy
        Try : discriminator.Delete() : Catch : End Try
        ' The first constraint is rebuilt with the confirmed axis direction and offset.
        discriminator = AddInsert(oDef, edgesPresent(0), targetEdgeProxy_, axesOpposed, offCm)


        TrySetLockRotation(discriminator, True)

        oAsm.Update()

        _invApp.UserInterfaceManager.DoEvents()

        ' =======================
        ' 4) Dla reszty wybranych otworów: DODAJ KOLEJNY WZORZEC (pełny occurrence) + wstaw do folderu
        ' =======================
        WstawKopie(oDef, edgesPresent, patternOcc, nativeEdge1, axesOpposed, offCm, modelPane, folderNormalia)
        ' =======================
        ' 5) Zakończ
        ' =======================
        tx.End()
    End Sub

    ''' <summary>
    ''' Adds one occurrence per remaining hole, each a fresh instance of the pattern's file with its
    ''' own insert constraint.
    ''' </summary>
    Private Sub WstawKopie(oDef As AssemblyComponentDefinition, edgesPresent As List(Of EdgeProxy), patternOcc As ComponentOccurrence, nativeEdge1 As Edge,
                           axesOpposed As Boolean, offCm As Double, modelPane As BrowserPane, folderNormalia As BrowserFolder)
        ' Starts at 1 because index 0 already holds the pattern; with 4 holes, 3 copies are added,
        ' and with 1 hole the loop does not run.
        For j = 1 To edgesPresent.Count - 1

            ' Each copy starts at the pattern's transform; the insert constraint then moves it
            ' onto its own hole.
            Dim Patternmanufac As ComponentOccurrence = AddOccurrenceInstanceLike(patternOcc, oDef)
            Dim targetEdgeProxy2_ As EdgeProxy = CreateEdgeProxyForOccurrence(Patternmanufac, nativeEdge1)

            ' Copies use the same axis flag and internal-unit offset as the first constraint.
            Dim discriminator2 As InsertConstraint = AddInsert(oDef, edgesPresent(j), targetEdgeProxy2_, axesOpposed, offCm)

            TrySetLockRotation(discriminator2, True)

            If modelPane IsNot Nothing AndAlso folderNormalia IsNot Nothing Then
                AddOccurrenceToFolder(modelPane, folderNormalia, Patternmanufac)
            End If



        Next
    End Sub

#Region "Pomocniki Inventor"

    ''' <summary>
    ''' dist is in the document's internal length units, as produced by MmToInternalLength.
    ''' </summary>
    Private Function AddInsert(asmDef As AssemblyComponentDefinition, edge1 As Object, edge2 As Object, axesOpposed As Boolean, dist As Double) As InsertConstraint
        Try
            ' Missing.Value leaves the two trailing optional arguments at their defaults. If that
            ' call throws, the catch retries with integer zeros.
            Return asmDef.Constraints.AddInsertConstraint(edge1, edge2, axesOpposed, dist, Missing.Value, Missing.Value)
        Catch
            ' fallback na starszy podpis (gdzie 0,0 to int)
            Return asmDef.Constraints.AddInsertConstraint(edge1, edge2, axesOpposed, dist, 0, 0)
        End Try
    End Function

    ''' <summary>
    ''' Maps a part-level edge into a given occurrence's assembly context.
    ''' </summary>
    Private Function CreateEdgeProxyForOccurrence(occ As ComponentOccurrence, nativeEdge As Edge) As EdgeProxy
        Dim obj As Object = Nothing
        ' The proxy comes back through the ByRef Object argument.
        occ.CreateGeometryProxy(nativeEdge, obj)
        Dim ep As EdgeProxy = TryCast(obj, EdgeProxy)
        ' Throwing here aborts the whole transaction through Start's inner handler.
        If ep Is Nothing Then Throw New Exception("Nie udało się utworzyć EdgeProxy na occurrence.")
        Return ep
    End Function

    ''' <summary>
    ''' Any exception from Pick, including cancellation, becomes Nothing, which callers treat as
    ''' "user finished".
    ''' </summary>
    Private Function SafePick(filter As SelectionFilterEnum, prompt As String) As Object
        Try
            ' Blocks until the user picks an entity that passes the filter or cancels.
            Return _invApp.CommandManager.Pick(filter, prompt)
        Catch
            Return Nothing
        End Try
    End Function

    ' Pojedyncza okrągła krawędź (np. WZORZEC)
    Private Function PickCircularEdgeSingle(prompt As String) As EdgeProxy
        ' Returns Nothing on cancel and also when the pick is not an EdgeProxy, which Start
        ' reports as no pattern edge chosen.
        Dim ans = SafePick(SelectionFilterEnum.kPartEdgeCircularFilter, prompt)
        If ans Is Nothing Then Return Nothing

        Dim ep = TryCast(ans, EdgeProxy)

        Return ep
    End Function

    ' Wiele okrągłych krawędzi + HighlightSet (kolorek)
    Private Function PickCircularEdgesMulti(oDoc As Document) As System.Collections.Generic.List(Of EdgeProxy)

        ' Picked hole edges, in pick order; the first one gets the pattern occurrence.
        Dim list As New List(Of EdgeProxy)()
        ' A temporary highlight set colors each chosen hole while picking continues.
        Dim hs As HighlightSet = oDoc.CreateHighlightSet()


        ' Loops until SafePick returns Nothing, so Esc or any pick error ends selection with the
        ' holes gathered so far.
        Do
            Dim ans = SafePick(SelectionFilterEnum.kPartEdgeCircularFilter, "Wskaż okrągłą krawędź otworu (ESC kończy)")
            If ans Is Nothing Then Exit Do

            Dim ep = TryCast(ans, EdgeProxy)
            If ep Is Nothing Then
                ' gdyby kiedyś Pick zwrócił coś innego, pomijamy
                Continue Do
            End If

            ' sprawdź duplikaty (po referencji)
            Dim duplicated As Boolean = False
            ' The Is comparison catches only the same object instance; a proxy with equal geometry
            ' but a different reference is added again.
            For Each e As EdgeProxy In list
                If e Is ep Then
                    duplicated = True
                    Exit For
                End If
            Next

            ' A duplicate neither changes the list nor the highlight.
            If duplicated Then
                ' już jest na liście – NIC nie robimy, lecimy dalej
                Continue Do
            End If

            ' dodajemy do listy
            list.Add(ep)

            ' Dodanie do HighlightSet – żeby od razu było widać kolor
            Try
                ' Jeśli EdgeProxy jest akceptowany, dodajemy jego
                hs.AddItem(ep)
            Catch
                ' Awaryjnie podświetlamy occurrence
                Try
                    ' When the edge proxy cannot be highlighted, its whole occurrence is
                    ' highlighted instead; the edge stays in the list either way.
                    hs.AddItem(ep.ContainingOccurrence)
                Catch
                    ' Nie udało się podświetlić – ignorujemy, ale nadal mamy EdgeProxy w liście
                End Try
            End Try

        Loop

        ' czyścimy kolory
        Try : hs.Clear() : Catch : End Try
        ' The highlight set is cleared and deleted, so coloring lasts only during selection.
        Try : hs.Delete() : Catch : End Try

        Return list
    End Function

#End Region

#Region "Pomocniki Inventor copy fasteners"


    ' Kopiowanie occurrence (takiego samego jak wzorzec) z tym samym transformem
    Private Function AddOccurrenceInstanceLike(srcOcc As ComponentOccurrence,
                                           asmDef As AssemblyComponentDefinition) As ComponentOccurrence
        ' The new occurrence references the same file on disk as the pattern.
        Dim path As String = CStr(srcOcc.Definition.Document.FullFileName)

        ' Kopiujemy transform źródłowego occurrence
        Dim m As Matrix = _invApp.TransientGeometry.CreateMatrix()
        ' Sixteen elements, indices 0 to 15, hold the 4x4 transformation matrix.
        Dim srcData(15) As Double
        srcOcc.Transformation.GetMatrixData(srcData)
        m.PutMatrixData(srcData)

        ' The new occurrence lands exactly where the source sits until a constraint moves it.
        Return asmDef.Occurrences.Add(path, m)
    End Function

#End Region

#Region "Pomocniki Inventor ZoomToOccurrence"

    ' Szybki helper: zoom do geometrii occurrence
    Private Sub ZoomToOccurrence(occ As ComponentOccurrence, Optional margin As Double = 1.25)
        ' A Nothing occurrence is ignored, so the zoom is optional for callers.
        If occ Is Nothing Then Exit Sub
        ZoomToBox(occ.RangeBox, margin)
    End Sub

    ' Zoom do boxa przez kamerę aktywnego widoku
    Private Sub ZoomToBox(rb As Box, Optional margin As Double = 1.25)
        If rb Is Nothing Then Exit Sub

        ' Moves the active view's camera to frame the box, keeping the current view direction and
        ' eye distance.
        Dim v As View = _invApp.ActiveView
        Dim cam As Camera = v.Camera
        Dim tg As TransientGeometry = _invApp.TransientGeometry

        ' Środek bounding boxu
        Dim pMin As Point = rb.MinPoint
        Dim pMax As Point = rb.MaxPoint
        ' Example: a box from (0,0,0) to (4,2,1) gives the center (2,1,0.5).
        Dim center As Point = tg.CreatePoint(
        (pMin.X + pMax.X) / 2.0,
        (pMin.Y + pMax.Y) / 2.0,
        (pMin.Z + pMax.Z) / 2.0)

        ' Kierunek patrzenia: od target do eye
        Dim tgt As Point = cam.Target
        Dim eye As Point = cam.Eye
        ' The eye-minus-target vector holds both the view direction and the distance.
        Dim dir As Vector = tg.CreateVector(eye.X - tgt.X, eye.Y - tgt.Y, eye.Z - tgt.Z)

        ' Ustawiamy target na środek modelu, zachowując orientację
        Dim newEye As Point = tg.CreatePoint(center.X, center.Y, center.Z)
        ' Shifting the new center by that vector keeps the same orientation and distance around
        ' the new target.
        newEye.TranslateBy(dir)

        cam.Target = center
        cam.Eye = newEye

        ' Rozmiar widoku -> SetExtents(width, height) + Apply
        Dim dx As Double = Math.Abs(pMax.X - pMin.X)
        Dim dy As Double = Math.Abs(pMax.Y - pMin.Y)
        Dim dz As Double = Math.Abs(pMax.Z - pMin.Z)
        Dim maxDim As Double = Math.Max(dx, Math.Max(dy, dz))
        ' A near-zero box would give zero extents, so it falls back to 1.0.
        If maxDim < 0.0001 Then maxDim = 1.0

        Dim aspect As Double = 1.0
        Try
            ' If the view size cannot be read, the aspect stays 1.0.
            aspect = v.Width / v.Height
        Catch
        End Try

        ' With maxDim 4, margin 2.5 and aspect 1.5, the height is 10 and the width is 15.
        Dim height As Double = maxDim * margin
        Dim width As Double = height * aspect

        cam.SetExtents(width, height)
        cam.Apply()
    End Sub

#End Region

#Region "Pomocniki Inventor GetOrCreateFolder"


    ' Zwraca pane z modelem (drzewo z częściami i złożeniami)
    Private Function GetModelBrowserPane(doc As AssemblyDocument) As BrowserPane
        ' Prefers the active pane, then the first pane that accepts a test folder, otherwise
        ' Nothing.
        If doc Is Nothing Then Return Nothing

        ' 1) Najprostsza wersja: spróbuj zwrócić aktywny pane
        Try
            ' Any error reading the active pane falls through to the probing loop.
            Dim active As BrowserPane = doc.BrowserPanes.ActivePane
            If active IsNot Nothing Then
                Return active
            End If
        Catch
            ' ignoruj
        End Try

        ' 2) Jeśli ActivePane niedostępne – spróbuj znaleźć pane, w którym da się
        '    dodać i usunąć folder tymczasowy (test modyfikowalności).
        Try
            ' Browser pane collections are 1-based.
            Dim cnt As Integer = doc.BrowserPanes.Count
            For i As Integer = 1 To cnt
                Dim pane As BrowserPane = doc.BrowserPanes.Item(i)
                If pane Is Nothing Then
                    Continue For
                End If

                ' Szybki test: jeżeli TopNode istnieje i dodanie folderu działa → panel traktowany jako modelowy
                Dim topNode As BrowserNode = Nothing
                Try
                    topNode = pane.TopNode
                Catch
                    topNode = Nothing
                End Try

                If topNode Is Nothing Then
                    Continue For
                End If

                ' Test: dodaj i od razu usuń folder tymczasowy
                Try
                    ' A pane that accepts a folder is returned after the test folder is deleted; a
                    ' pane that throws is skipped.
                    Dim tempFolder As BrowserFolder = pane.AddBrowserFolder("~tmp_test~")
                    If tempFolder IsNot Nothing Then
                        Try
                            tempFolder.Delete(True)
                        Catch
                            ' ignoruj
                        End Try
                        Return pane
                    End If
                Catch
                    ' nie udało się → to na pewno nie jest modelowy pane
                End Try
            Next
        Catch
            ' ignoruj
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the folder under the pane's top node whose name matches without regard to case,
    ''' creating it when absent. A blank name, a missing pane or an unreadable top node returns
    ''' Nothing.
    ''' </summary>
    Private Function GetOrCreateFolder(pane As BrowserPane, folderName As String) As BrowserFolder
        If pane Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(folderName) Then Return Nothing

        Dim topNode As BrowserNode = Nothing
        Try
            topNode = pane.TopNode
        Catch
        End Try

        If topNode Is Nothing Then
            Return Nothing
        End If

        ' spróbuj znaleźć istniejący folder
        Try
            ' An existing "normalia" or "NORMALIA" folder is reused, so repeated runs do not
            ' create duplicates.
            For Each folder As BrowserFolder In topNode.BrowserFolders
                If String.Equals(folder.Name, folderName, StringComparison.OrdinalIgnoreCase) Then
                    Return folder
                End If
            Next
        Catch
        End Try

        ' jeśli nie ma – utwórz
        Try
            ' The returned folder is not kept; the name search below finds it instead.
            pane.AddBrowserFolder(folderName)
        Catch
        End Try

        ' po utworzeniu – ponownie przeszukaj
        Try
            ' If creation failed or the folder is not under the top node, this search finds
            ' nothing and Nothing is returned.
            For Each folder As BrowserFolder In topNode.BrowserFolders
                If String.Equals(folder.Name, folderName, StringComparison.OrdinalIgnoreCase) Then
                    Return folder
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ' Dodaje dany occurrence do folderu w drzewie przeglądarki.
    Private Sub AddOccurrenceToFolder(pane As BrowserPane,
                                       folder As BrowserFolder,
                                       occ As ComponentOccurrence)

        ' Missing inputs make this a no-op, as does an occurrence without a browser node.
        If pane Is Nothing OrElse folder Is Nothing Then Exit Sub
        If occ Is Nothing Then Exit Sub

        ' Pobierz BrowserNode dla occurrence
        Dim node As BrowserNode = Nothing
        Try
            ' The occurrence's node in this pane is what gets moved into the folder.
            node = pane.GetBrowserNodeFromObject(occ)
        Catch
            node = Nothing
        End Try

        If node Is Nothing Then Exit Sub

        ' Najpierw spróbuj dodać bezpośrednio
        Try
            ' Three ways of moving the node are tried in order, and the method stops at the first
            ' that does not throw.
            folder.Add(node)
            Exit Sub
        Catch
            ' Jeśli nie zadziałało, spróbuj kolejnych sposobów
        End Try

        ' Drugi fallback: wywołanie późno wiązane AddBrowserNode
        Try
            ' Late-bound calls resolve at run time; a missing member throws and moves on to the
            ' next attempt.
            CObj(folder).AddBrowserNode(node)
            Exit Sub
        Catch
        End Try

        Try
            ' The last attempt moves the node from its own side; if this fails too, the occurrence
            ' stays where it was.
            CObj(node).MoveToFolder(folder)
            Exit Sub
        Catch
        End Try
    End Sub
#End Region

#Region "Pomocnik jednostek, param lockt i activacja okna"

    ''' <summary>
    ''' Converts millimetres to the value the constraint API expects for a length, through the
    ''' document's unit system.
    ''' </summary>
    Private Function MmToInternalLength(ByVal doc As Document, ByVal mm As Double) As Double
        ' Uniwersalnie: przez UnitsOfMeasure dokumentu
        Try
            Dim um As UnitsOfMeasure = doc.UnitsOfMeasure
            ' Invariant culture always writes a dot, so 2.5 becomes "2.5 mm" even under a locale
            ' that uses a decimal comma.
            Dim expr As String = mm.ToString(System.Globalization.CultureInfo.InvariantCulture) & " mm"
            ' If parsing fails, the fallback treats internal units as centimetres, so 5 mm gives
            ' 0.5.
            Return CDbl(um.GetValueFromExpression(expr, UnitsTypeEnum.kDefaultDisplayLengthUnits))
        Catch
            ' Fallback: w Inventorze wewnętrzne jednostki długości = CM
            Return mm * 0.1
        End Try
    End Function


    ''' <summary>
    ''' Works through CallByName, so the code compiles and runs whether or not the object exposes
    ''' LockRotation. Every failure is ignored, and the values read are discarded.
    ''' </summary>
    Private Sub TrySetLockRotation(ins As Object, value As Boolean)
        ' DEBUG bez debuggera: potwierdzenie, że COM obiekt jest żywy:
        If ins Is Nothing Then
            MsgBox("TrySetLockRotation: ins = Nothing")
            Exit Sub
        End If

        ' 1) Spróbuj odczytać (czy member istnieje w tej wersji API)
        Try
            ' Reads the property first; a missing member throws and is ignored.
            CallByName(ins, "LockRotation", CallType.Get)
        Catch
            ' nie ma w tej wersji API – gracefully pomijamy
        End Try

        ' 2) Ustaw na żądaną wartość
        Try
            ' Sets the property to the requested value.
            CallByName(ins, "LockRotation", CallType.Set, value)
        Catch
            ' nie ma możliwości ustawienia – bez problemu
        End Try

        ' 3) Odczyt po ustawieniu (diagnostyka)
        Try
            CallByName(ins, "LockRotation", CallType.Get)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Gives keyboard focus and activation back to Inventor's main window after the dialog; any
    ''' failure is ignored.
    ''' </summary>
    Private Sub ActivateInventorWindow()
        Try
            ' MainFrameHWND is an integer handle, so it is wrapped in an IntPtr for the user32
            ' calls.
            Dim h = New IntPtr(_invApp.MainFrameHWND)
            SetActiveWindow(h)
            SetFocus(h)
            _invApp.UserInterfaceManager.DoEvents()
        Catch
            ' ciche ignorowanie – UI Inventora może być chwilowo zablokowany (modal coś może)
        End Try
    End Sub

    ''' <summary>
    ''' Win32 calls that activate and focus a window by handle.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function SetActiveWindow(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetFocus(hWnd As IntPtr) As IntPtr
    End Function

#End Region

End Class
