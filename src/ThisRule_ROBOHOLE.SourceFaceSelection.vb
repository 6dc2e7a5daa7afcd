' Collects the source faces for a RoboHole operation through a synchronous pick session, and
' provides helpers that find faces in a copied feature that match a source plane or cylinder.
' SelectSourceFacesList seeds the shared _sourcePick* fields, starts the picker and pumps UI
' events until _sourcePickFinished is set or continueLoop or the mini-toolbar goes away. During
' that loop, OnPickerSourceFacePicked validates each click against those fields and appends
' accepted faces, and OnPickerSourceFacePickingFinished raises the flags that end the loop. The
' fields must be seeded before picking starts, because the picked handler ignores clicks while the
' list or target face is Nothing. Accepted faces and their edges are shown in red highlight sets
' that are cleared when the session ends, while resolved simplified features survive in
' _lastPickedSimplifiedFeatures.
Imports System.IO.Compression
Imports Inventor
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Point = Inventor.Point


Imports SD = System.Drawing
Imports SWF = System.Windows.Forms
Imports MessageBox = System.Windows.MessageBox
Imports System.Threading
Imports SysMath = System.Math

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ' NOWE: Podświetlenie wybranych powierzchni źródłowych
    ' Kopia resolved uproszczonych źródeł utrzymana po zakończeniu picka
    ' (SelectSourceFacesList resetuje _sourcePickSimplifiedFeatures).
    ' --- POCZĄTEK POPRAWKI: Pojedyncze, prawidłowe deklaracje ---
    ' --- KONIEC POPRAWKI ---

#Region "Dopasowanie powierzchni w skopiowanej feature"

    ''' <summary>
    ''' Zwraca płaskie powierzchnie skopiowanej feature, które po przeniesieniu
    ''' do wystąpienia docelowego są współpłaszczyznowe z powierzchnią źródłową.
    ''' </summary>
    Private Function TryMatchPlaneFacesInFeature(copiedFeature As NonParametricBaseFeature, sourcePlaneProxy As FaceProxy, targetOcc As ComponentOccurrence, tol As Double) As List(Of Face)
        ' Returns the native faces of the copied feature, not their proxies; a failed guard gives
        ' an empty list and an error part way through gives the faces matched so far, never
        ' Nothing.
        Dim result As New List(Of Face)()
        If copiedFeature Is Nothing Then Return result
        If sourcePlaneProxy Is Nothing Then Return result
        If targetOcc Is Nothing Then Return result
        ' Coplanarity is only tested for a planar source, so any other source surface type returns
        ' the empty list.
        If sourcePlaneProxy.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return result

        Try
            For Each copiedFace As Face In copiedFeature.Faces
                If copiedFace Is Nothing Then Continue For
                If copiedFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For

                ' The copied face belongs to the part definition, so it is wrapped as a proxy in
                ' targetOcc's assembly space before comparing, because the source proxy's geometry
                ' is in assembly coordinates too.
                Dim copiedProxy As FaceProxy = Nothing
                Try
                    targetOcc.CreateGeometryProxy(copiedFace, copiedProxy)
                Catch
                    copiedProxy = Nothing
                End Try
                ' A face that cannot be proxied is skipped rather than aborting the scan.
                If copiedProxy Is Nothing Then Continue For

                Try
                    ' An error on one face is swallowed so the remaining faces are still tested;
                    ' tol is passed straight to IsCoplanarTo.
                    If sourcePlaneProxy.Geometry.IsCoplanarTo(copiedProxy.Geometry, tol) Then result.Add(copiedFace)
                Catch
                End Try
            Next
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Zwraca cylindryczne powierzchnie skopiowanej feature o tym samym promieniu
    ''' i osi co cylinder źródłowy (w zadanych tolerancjach).
    ''' </summary>
    Private Function TryMatchCylinderFacesInFeature(copiedFeature As NonParametricBaseFeature, sourceCylProxy As FaceProxy, targetOcc As ComponentOccurrence, Optional radiusTol As Double = 0.001, Optional axisDistTol As Double = 0.001, Optional angleTolDeg As Double = 0.5) As List(Of Face)
        Dim result As New List(Of Face)()
        If copiedFeature Is Nothing Then Return result
        If sourceCylProxy Is Nothing Then Return result
        If targetOcc Is Nothing Then Return result
        If sourceCylProxy.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return result

        Dim sourceCyl As Cylinder = Nothing
        Try
            sourceCyl = CType(sourceCylProxy.Geometry, Cylinder)
        Catch
            sourceCyl = Nothing
        End Try
        ' If the proxy geometry cannot be cast to Cylinder, no matching is possible and the empty
        ' list is returned.
        If sourceCyl Is Nothing Then Return result

        Dim sourceRadius As Double = sourceCyl.Radius
        Dim sourceAxis As UnitVector = sourceCyl.AxisVector
        Dim sourceBase As Point = sourceCyl.BasePoint
        If sourceAxis Is Nothing OrElse sourceBase Is Nothing Then Return result

        ' The unit axis is copied into a Vector because CrossProduct and Length are used on it
        ' below; the length guard protects the division in the axis-distance step.
        Dim tg As TransientGeometry = ThisApplication.TransientGeometry
        Dim axisVec As Vector = tg.CreateVector(sourceAxis.X, sourceAxis.Y, sourceAxis.Z)
        If axisVec Is Nothing OrElse axisVec.Length <= 0.0000001 Then Return result

        Try
            For Each copiedFace As Face In copiedFeature.Faces
                If copiedFace Is Nothing Then Continue For
                If copiedFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For

                Dim copiedProxy As FaceProxy = Nothing
                Try
                    targetOcc.CreateGeometryProxy(copiedFace, copiedProxy)
                Catch
                    copiedProxy = Nothing
                End Try
                If copiedProxy Is Nothing Then Continue For

                Dim copiedCyl As Cylinder = Nothing
                Try
                    copiedCyl = CType(copiedProxy.Geometry, Cylinder)
                Catch
                    copiedCyl = Nothing
                End Try
                If copiedCyl Is Nothing Then Continue For

                ' Radius is checked first: a source radius of 0.5 and a copied radius of 0.5008
                ' differ by 0.0008 and pass the default 0.001 tolerance.
                If Math.Abs(copiedCyl.Radius - sourceRadius) > radiusTol Then Continue For

                ' Abs on the dot product makes opposite axis directions count as parallel, and the
                ' clamp keeps Acos inside its domain despite rounding; e.g. dot 0.99996 gives
                ' about 0.51 degrees and is rejected by the default 0.5.
                Dim dot As Double = Math.Abs(copiedCyl.AxisVector.DotProduct(sourceAxis))
                dot = Math.Max(-1.0, Math.Min(1.0, dot))
                Dim angleDeg As Double = Math.Acos(dot) * 180.0 / Math.PI
                If angleDeg > angleTolDeg Then Continue For

                Dim copiedBase As Point = copiedCyl.BasePoint
                If copiedBase Is Nothing Then Continue For

                ' Axis distance is the perpendicular distance from the copied base point to the
                ' source axis line, |offset x axis| / |axis|. For offset (3,4,0) and axis (0,0,1)
                ' the cross product is (4,-3,0) with length 5, so the axes are 5 apart. One point
                ' suffices because the angle check has already passed.
                Dim offset As Vector = sourceBase.VectorTo(copiedBase)
                If offset Is Nothing Then Continue For

                Dim cross As Vector = offset.CrossProduct(axisVec)
                If cross Is Nothing Then Continue For

                Dim axisDist As Double = cross.Length / axisVec.Length
                If axisDist > axisDistTol Then Continue For

                result.Add(copiedFace)
            Next
        Catch
        End Try
        Return result
    End Function

#End Region

#Region "Wybieranie Powierzchni Źródłowej - ActionContext"

    ''' <summary>
    ''' Startuje wybór powierzchni źródłowej(ych). Ustawia stan picker'a
    ''' i czeka synchronicznie w pętli na wybór/ESC.
    ''' Obsługuje wiele wyborów - użytkownik klika kolejne płaszczyzny,
    ''' a każda jest dodawana do listy. Zakończenie wyboru następuje po
    ''' naciśnięciu ESC.
    ''' </summary>
    ''' <param name="targetFace">Powierzchnia docelowa (już wybrana).</param>
    ''' <param name="activeMode">Aktywny tryb fazy (otwór lub fasola).</param>
    ''' <param name="oDoc">Dokument, w którym tworzone jest podświetlenie.</param>
    ''' <returns>Lista FaceProxy powierzchni źródłowych lub Nothing przy anulowaniu.</returns>

    Public Function SelectSourceFacesList(targetFace As FaceProxy, activeMode As RoboHoleMode, oDoc As Document) As List(Of FaceProxy)
        ' result stays Nothing only when Finally finds no list to copy.
        Dim result As List(Of FaceProxy) = Nothing
        ' Captured in Finally before the flags are reset, so the ESC handling after the Try block
        ' still knows how the session ended.
        Dim sourcePickEscapeCleanupRequested As Boolean = False

        ' Inicjalizuj listę wybranych powierzchni źródłowych
        _sourcePickList = New List(Of FaceProxy)()
        ' These fields are the state that OnPickerSourceFacePicked reads; they are set before the
        ' picker starts so that the first click already has a target face and a list.
        _sourcePickTargetFace = targetFace
        _sourcePickMode = activeMode
        _sourcePickFinished = False
        _sourcePickEndedByEsc = False
        _sourcePickHighlight = Nothing
        _sourcePickEdgeHighlight = Nothing
        _sourcePickSimplifiedFeatures = New List(Of RoboSimplifiedSourceFeature)()
        ' Clearing the previous session's features here means a failed session cannot hand stale
        ' features on; Finally assigns this field again.
        _lastPickedSimplifiedFeatures = Nothing

        Try
            ' PODŚWIETLENIE WYBIERANYCH POWIERZCHNI: Używamy centralnej obsługi
            If oDoc IsNot Nothing Then
                ' Faces and their edges go into two separate red sets; without a document both
                ' stay Nothing and HighlightAcceptedSourceFace skips highlighting while still
                ' accepting faces.
                _sourcePickHighlight = oDoc.CreateHighlightSet()
                _sourcePickHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 0, 0, 1)
                _sourcePickEdgeHighlight = oDoc.CreateHighlightSet()
                _sourcePickEdgeHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 0, 0, 1)
            End If

            Dim pickPrompt As String = "Wybierz powierzchnię źródłową (płaska lub cylindryczna) (ESC aby zakończyć)."
            ' Both mode checks read _sourcePickMode, so they must run after it is set above;
            ' either mode changes the prompt and tells the picker to restrict picks to cylinders.
            Dim projectionInsertCylinderOnly As Boolean = IsProjectionInsertCylinderOnlySelectionMode()
            Dim slotInsertCylinderOnly As Boolean = IsSlotInsertCylinderOnlySelectionMode()

            If projectionInsertCylinderOnly Then
                pickPrompt = "Wybierz wyłącznie powierzchnie cylindryczne otworów źródłowych (ESC aby zakończyć)."
            ElseIf slotInsertCylinderOnly Then
                pickPrompt = "W trybie FASOLKA / KLUCZ + WSTAW NORMALIA wybieraj wyłącznie powierzchnie cylindryczne otworów źródłowych (ESC aby zakończyć)."
            End If

            _picker.BeginPickSourceFaces(pickPrompt, projectionInsertCylinderOnly OrElse slotInsertCylinderOnly)

            ' Synchroniczne oczekiwanie na zakończenie wyboru (ESC / MouseDown)
            ' Pick loop respektuje miniToolBar._toolBar — gdy mini-toolbar
            ' został zamknięty, wychodzimy z loop żeby UI miało szansę zwolnić.
            Do While continueLoop AndAlso Not _sourcePickFinished
                ' Leaving here does not set _sourcePickFinished or the ESC flag, so any faces
                ' accepted so far are still returned below, without the ESC path.
                If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then Exit Do
                Try
                    ' DoEvents lets the picker and its callbacks run on this thread while the loop
                    ' waits, and the 15 ms sleep keeps the wait from spinning the CPU.
                    ThisApplication.UserInterfaceManager.DoEvents()
                Catch
                End Try
                Thread.Sleep(15)
            Loop

        Catch ex As NotSupportedException
            ' NotSupportedException is rethrown to the caller, but Finally still clears highlights
            ' and state first; other errors only show a message and the faces collected so far are
            ' still processed.
            Throw
        Catch ex As Exception
            MsgBox("Błąd w SelectSourceFaces: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
            sourcePickEscapeCleanupRequested = _sourcePickEndedByEsc

            Dim simplifiedResult As List(Of RoboSimplifiedSourceFeature) = Nothing

            If _sourcePickList IsNot Nothing Then
                ' The lists are copied before the fields are set to Nothing below, so the caller
                ' owns a list that later sessions cannot change.
                result = New List(Of FaceProxy)(_sourcePickList)
            Else
                result = Nothing
            End If
            If _sourcePickSimplifiedFeatures IsNot Nothing Then
                simplifiedResult = New List(Of RoboSimplifiedSourceFeature)(_sourcePickSimplifiedFeatures)
            Else
                simplifiedResult = Nothing
            End If

            ' ----------------------------------------------------
            ' Zawsze resetuj podświetlanie (nawet po ESC)
            ' ----------------------------------------------------
            Try
                If _sourcePickHighlight IsNot Nothing Then _sourcePickHighlight.Clear()
            Catch
                ' Ignoruj błędy czyszczenia podświetlania
            End Try

            Try
                If _sourcePickEdgeHighlight IsNot Nothing Then _sourcePickEdgeHighlight.Clear()
            Catch
                ' Ignoruj błędy czyszczenia podświetlania
            End Try

            Try
                ' Stops a pick that is still running, e.g. after the loop left because the
                ' mini-toolbar closed or an exception occurred.
                If _picker IsNot Nothing AndAlso _picker.IsActive Then _picker.StopCurrentPick()
            Catch
            End Try

            ' Keeps the resolved simplified features available after the session, because
            ' _sourcePickSimplifiedFeatures is reset to Nothing below.
            _lastPickedSimplifiedFeatures = simplifiedResult
            _sourcePickHighlight = Nothing
            _sourcePickEdgeHighlight = Nothing

            ' ---- Czyszczenie zmiennych tymczasowych ----
            _sourcePickList = Nothing
            ' With the list and the target face set to Nothing, OnPickerSourceFacePicked drops any
            ' late click that arrives after the session.
            _sourcePickSimplifiedFeatures = Nothing
            _sourcePickTargetFace = Nothing
            _sourcePickFinished = False
            _sourcePickEndedByEsc = False
        End Try

        ' Przy ESC usuwamy ewentualny pozostalosc z waskiej ramki OLE2 / ActionContext,
        ' zeby po powrocie do dialogu i ponownym kliknieciu nie pojawialo sie puste pole.
        If sourcePickEscapeCleanupRequested Then
            Try
                ' Clears the active document's selection, then pumps events twice around a 120 ms
                ' pause so the UI settles before control returns to the dialog.
                CType(ThisApplication.ActiveDocument, Document).SelectSet.Clear()
            Catch
            End Try
            Try
                ThisApplication.UserInterfaceManager.DoEvents()
            Catch
            End Try
            Thread.Sleep(120)
            Try
                ThisApplication.UserInterfaceManager.DoEvents()
            Catch
            End Try
        End If

        ' Sprawdzamy, czy użytkownik zakończył wybór
        If Not continueLoop Then
            ' When continueLoop is false the whole run counts as cancelled, and even faces that
            ' were already accepted are dropped.
            Return Nothing
        Else
            ' Po ESC z zaakceptowanymi powierzchniami zwracamy je zamiast pokazywac
            ' modal "Nie wybrano zadnej plaszczyzny".
            If sourcePickEscapeCleanupRequested AndAlso result IsNot Nothing AndAlso result.Count > 0 Then
                Return result
            ElseIf result Is Nothing OrElse result.Count = 0 Then
                ' Validate po zakonczeniu: jesli nic nie zostalo wybrane
                MsgBox("Nie wybrano żadnej płaszczyzny z otworami lub fasolkami. " &
                       "Operacja została anulowana.", MsgBoxStyle.Exclamation)
                ' An empty selection, whether from ESC or from the mini-toolbar closing, shows the
                ' message and returns Nothing, which the caller cannot tell apart from a cancel.
                Return Nothing
            Else
                ' Reached when the loop ended without ESC, e.g. because the mini-toolbar closed,
                ' but faces had already been accepted.
                Return result
            End If
        End If
    End Function

    ''' <summary>
    ''' True only in Otwor mode with the mini-toolbar present and UseProjectionInsertFasteners on;
    ''' an error while reading the option counts as False.
    ''' </summary>
    Private Function IsProjectionInsertCylinderOnlySelectionMode() As Boolean
        If _sourcePickMode <> RoboHoleMode.Otwor OrElse miniToolBar Is Nothing Then Return False
        Try
            Return miniToolBar.UseProjectionInsertFasteners
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rule for Fasolka mode with UseSlotInsertFasteners; both checks read _sourcePickMode, so
    ''' they only make sense during a session.
    ''' </summary>
    Private Function IsSlotInsertCylinderOnlySelectionMode() As Boolean
        If _sourcePickMode <> RoboHoleMode.Fasolka OrElse miniToolBar Is Nothing Then Return False
        Try
            Return miniToolBar.UseSlotInsertFasteners
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the face to the face set and every edge of all its loops to the edge set; each step has
    ''' its own Try, so an edge failure still leaves the face highlighted, and the view is refreshed
    ''' at the end.
    ''' </summary>
    Private Sub HighlightAcceptedSourceFace(sourceFace As FaceProxy)
        If sourceFace Is Nothing Then Return
        Try
            If _sourcePickHighlight IsNot Nothing Then _sourcePickHighlight.AddItem(sourceFace)
        Catch ex As Exception
            Debug.Print("HighlightAcceptedSourceFace(face) ERROR: " & ex.Message)
        End Try
        Try
            If _sourcePickEdgeHighlight IsNot Nothing Then
                For Each edgeLoop As EdgeLoop In sourceFace.EdgeLoops
                    For Each edge As Edge In edgeLoop.Edges
                        _sourcePickEdgeHighlight.AddItem(edge)
                    Next
                Next
            End If
        Catch ex As Exception
            Debug.Print("HighlightAcceptedSourceFace(edges) ERROR: " & ex.Message)
        End Try
        Try : ThisApplication.ActiveView.Update() : Catch : End Try
    End Sub

    ''' <summary>
    ''' Callback wywoływany przez _picker po zakończeniu wyboru
    ''' (ESC / Stop). Ustawia flagę dla pętli w SelectSourceFaces.
    ''' </summary>
    Private Sub OnPickerSourceFacePickingFinished()
        ' Marks the session as ended by ESC, which lets SelectSourceFacesList return the accepted
        ' faces without showing the empty-selection message.
        _sourcePickEndedByEsc = True
        _sourcePickFinished = True
        Try : ThisApplication.StatusBarText = "Zakończono wybór powierzchni źródłowych." : Catch : End Try
    End Sub

#End Region

#Region "Ustawianie Podświetlenia Powierzchni"

    ''' <summary>
    ''' Callback wywoływany przez _picker po pomyślnym pickingu powierzchni źródłowej.
    ''' </summary>
    Private Sub OnPickerSourceFacePicked(sourceFace As FaceProxy)
        ' --------------------------------------------------------
        ' Kontynuacja pętli
        ' --------------------------------------------------------
        If Not continueLoop Then Return

        If sourceFace Is Nothing Then Return

        ' --------------------------------------------------------
        ' Wybrano powierzchnię źródłową
        ' --------------------------------------------------------
        If _sourcePickList Is Nothing Then Return
        ' The list and the target face are Nothing outside a running session, because
        ' SelectSourceFacesList clears them in Finally, so clicks arriving then are dropped.
        If _sourcePickTargetFace Is Nothing Then Return

        ' --------------------------------------------------------
        ' Walidacja — wybrane NIE może należeć do części docelowej.
        ' --------------------------------------------------------
        If sourceFace.ContainingOccurrence.Definition Is _sourcePickTargetFace.ContainingOccurrence.Definition Then
            ' Comparing definitions rejects a face from any occurrence of the target's part, not
            ' only from the same occurrence.
            MsgBox("Wybrana płaszczyzna należy do części docelowej. Wybierz inną płaszczyznę.",
                                MsgBoxStyle.Exclamation)
            Return
        End If

        ' ==================================================
        '  WALIDACJA: wspólna dla trybów OTWÓR / FASOLKA +
        '  WSTAW NORMALIA — akceptujemy wyłącznie cylindry,
        '  których oś jest prostopadła do płaszczyzny docelowej.
        ' ==================================================
        Dim projectionInsertCylinderOnly As Boolean = IsProjectionInsertCylinderOnlySelectionMode()
        Dim slotInsertCylinderOnly As Boolean = IsSlotInsertCylinderOnlySelectionMode()

        ' In the cylinder-only modes each face must be a cylinder whose axis is within 0.5 degrees
        ' of the target normal; faces accepted on this path skip the simplified-feature lookup and
        ' the hole, slot and key checks below.
        If projectionInsertCylinderOnly OrElse slotInsertCylinderOnly Then
            Try
                If sourceFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then
                    Dim msg = If(projectionInsertCylinderOnly, "W trybie OTWÓR + WSTAW NORMALIA wybieraj wyłącznie powierzchnie cylindryczne otworów.", "W trybie FASOLKA / KLUCZ + WSTAW NORMALIA wybieraj wyłącznie powierzchnie cylindryczne otworów.")
                    MsgBox(msg, MsgBoxStyle.Information)
                    Return
                End If
                If Not IsCylinderAxisParallelToTargetNormal(sourceFace, _sourcePickTargetFace, 0.5) Then
                    MsgBox("Oś cylindra nie jest prostopadła do płaszczyzny docelowej.",
                       MsgBoxStyle.Information)
                    Return
                End If
            Catch ex As NotSupportedException
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Return
            Catch ex As Exception
                MsgBox("Błąd podczas porównywania geometrii cylindra: " & ex.Message, MsgBoxStyle.Exclamation)
                Return
            End Try
            ' PRZELOT-only guard dla plane-first: jeżeli source cylinder należy do
            ' otworu z pogłębieniem, sygnalizujemy i NIE dodajemy go do listy.
            ' W trybie plane-first wybrane cylindry są stroną nakrętki.
            If IsProjectionInsertPlaneFirstPrzelotSourceCounterboreGuardActive() Then
                Dim faceSeatName As String = ""
                ' faceSeatName is passed to the check and is shown in brackets only when it is not
                ' blank.
                If IsProjectionInsertPrzelotSourceCylinderWithHeadSeat(sourceFace, _sourcePickTargetFace, faceSeatName) Then
                    MsgBox("PRZELOT: wskazany cylinder należy do otworu z pogłębieniem " & If(String.IsNullOrWhiteSpace(faceSeatName), "", "(" & faceSeatName & ")") & "." & vbCrLf & "W trybie plane-first wybrane cylindry są stroną nakrętki, więc muszą być otworami przelotowymi bez pogłębienia.", MsgBoxStyle.Exclamation, "ROBOHOLE")
                    Return
                End If
            End If

            ' The face is added first and then highlighted; a rejected face returns earlier, so it
            ' is neither stored nor highlighted.
            AddFaceProxyUnique(_sourcePickList, sourceFace)
            HighlightAcceptedSourceFace(sourceFace)
            Return
        End If

        ' --------------------------------------------------------
        ' WALIDACJA: sprawdz surface type source vs target
        ' --------------------------------------------------------
        Try
            ' ===========================================
            ' Płaska source → musi być równoległa do docelowej
            ' ===========================================
            Select Case sourceFace.SurfaceType

                ' Planes must be parallel to the target within 0.5, and cylinders need their axis
                ' along the target normal within 0.5; any other surface type is refused with a
                ' message.
                Case SurfaceTypeEnum.kPlaneSurface
                    If Not AreFacesParallelWithMsg(sourceFace, _sourcePickTargetFace, 0.5, False) Then
                        MsgBox("Wybrana płaszczyzna nie jest równoległa do docelowej.",
                               MsgBoxStyle.Information)
                        Return
                    End If


                    ' ===========================================
                    ' Cylindryczna source → oś musi być
                    ' prostopadła do powierzchni docelowej
                    ' ===========================================
                Case SurfaceTypeEnum.kCylinderSurface
                    If Not IsCylinderAxisParallelToTargetNormal(sourceFace, _sourcePickTargetFace, 0.5) Then
                        MsgBox("Oś cylindra nie jest prostopadła do płaszczyzny docelowej.",
                               MsgBoxStyle.Information)
                        Return
                    End If

                Case Else
                    ' ===========================================
                    ' Inny typ powierzchni
                    ' ===========================================
                    MsgBox("Wybierz powierzchnię płaską lub cylindryczną.",
                           MsgBoxStyle.Information)
                    Return
            End Select
        Catch ex As NotSupportedException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return
        Catch ex As Exception
            MsgBox("Błąd podczas porównywania geometrii: " & ex.Message, MsgBoxStyle.Exclamation)
            Return
        End Try

        ' =======================================================
        '  SIMPLIFIED SOURCE — jeżeli klik trafia w uproszczony otwór,
        '  uzupełniamy także źródłową feature, żeby algorytm nie gubił
        '  tej informacji i nie próbował jej odzyskiwać później z
        '  surowej geometrii.
        ' =======================================================
        Try
            ' A resolved simplified feature that passes ShouldUseSimplifiedProjectionFeature adds
            ' both the feature and the face and returns early, so such a face is accepted even if
            ' it would fail the content checks below.
            Dim resolvedSimplifiedAdded As Boolean = False
            Dim resolvedSimplifiedFeature = ResolveSimplifiedSourceFeature(sourceFace, _sourcePickTargetFace)
            If resolvedSimplifiedFeature IsNot Nothing AndAlso
               resolvedSimplifiedFeature.IsResolved AndAlso
               ShouldUseSimplifiedProjectionFeature(resolvedSimplifiedFeature) Then
                If _sourcePickSimplifiedFeatures Is Nothing Then
                    _sourcePickSimplifiedFeatures = New List(Of RoboSimplifiedSourceFeature)()
                End If
                AddSimplifiedFeatureUnique(_sourcePickSimplifiedFeatures, resolvedSimplifiedFeature)
                AddFaceProxyUnique(_sourcePickList, sourceFace)
                HighlightResolvedSimplifiedFeature(resolvedSimplifiedFeature)
                resolvedSimplifiedAdded = True
            End If
            If resolvedSimplifiedAdded Then
                ' Errors in the simplified lookup are swallowed, so the click continues to the
                ' ordinary content checks below.
                Return
            End If
        Catch
            ' best-effort only - nie blokujemy zwykłego wyboru
        End Try

        ' --------------------------------------------------------
        ' Walidacja: czy powierzchnia zawiera otwory lub klucze
        ' --------------------------------------------------------
        Select Case _sourcePickMode
            Case RoboHoleMode.Fasolka
                ' W trybie fasolka: fasolki powstają z otworów, więc nie filtrujemy
                ' PCD/kluczy - walidujemy jedynie obecność otworów.
                If ContainsHoles(sourceFace) OrElse ContainsOuterCircle(sourceFace) Then
                    ' Clicking the same face twice keeps a single entry in the list.
                    AddFaceProxyUnique(_sourcePickList, sourceFace)
                    HighlightAcceptedSourceFace(sourceFace)
                Else
                    MsgBox("W trybie FASOLKA wybierz powierzchnię z OTWORAMI (fasolki powstaną z otworów).",
                           MsgBoxStyle.Information)
                    Return
                End If

            Case Else
                ' Outside Fasolka mode a face is also accepted with slots or key loops, in
                ' addition to circular holes or a single circular outer loop.
                Dim canAcceptPcdSource As Boolean = ContainsHoles(sourceFace) OrElse
                                                    ContainsOuterCircle(sourceFace) OrElse
                                                    ContainsSlots(sourceFace)
                If canAcceptPcdSource OrElse ContainsKlucze(sourceFace) Then
                    AddFaceProxyUnique(_sourcePickList, sourceFace)
                    HighlightAcceptedSourceFace(sourceFace)
                Else
                    MsgBox("Na tej powierzchni nie ma otworów ani fasolek ani okrągłego obrysu.",
                           MsgBoxStyle.Information)
                    Return
                End If
        End Select
    End Sub

    ' Ensures _acceptedEdgeHighlight exists, creating it on the current
    ' ActiveDocument when it is missing.
#End Region

#Region "Ustawianie Podświetlenia Pickowanej Krawędzi"

    ''' <summary>
    ''' The set is created on the active document at first use, not on the document passed to
    ''' SelectSourceFacesList; if creation fails the field stays Nothing and edge highlighting is
    ''' skipped.
    ''' </summary>
    Private Sub EnsureAcceptedEdgeHighlight()
        If _acceptedEdgeHighlight IsNot Nothing Then Return
        Try
            Dim activeDoc As Document = ThisApplication.ActiveDocument
            If activeDoc Is Nothing Then Return
            _acceptedEdgeHighlight = activeDoc.CreateHighlightSet()
            _acceptedEdgeHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 0, 0, 1)
        Catch
            _acceptedEdgeHighlight = Nothing
        End Try
    End Sub

    ' Param typ: EdgeProxy (z raycastu) dodajemy bezposrednio do HighlightSet.
    Private Sub HighlightAcceptedEdge(edgeProxy As EdgeProxy)
        ' The edge proxy is added as it is; if no set could be created the edge is simply not
        ' highlighted, and the view is refreshed either way.
        If edgeProxy Is Nothing Then Return
        Try
            EnsureAcceptedEdgeHighlight()
            If _acceptedEdgeHighlight IsNot Nothing Then
                _acceptedEdgeHighlight.AddItem(edgeProxy)
            End If
        Catch
            ' Best-effort - proxy moze byc juz nieaktualne
        End Try
        Try : ThisApplication.ActiveView.Update() : Catch : End Try
    End Sub

#End Region

#Region "Wyznaczanie powierzchni elementów"

    ''' <summary>
    ''' Clears and drops the set, so the next HighlightAcceptedEdge creates a fresh one on whichever
    ''' document is active at that time.
    ''' </summary>
    Private Sub ClearAcceptedEdgeHighlight()
        Try
            If _acceptedEdgeHighlight IsNot Nothing Then _acceptedEdgeHighlight.Clear()
        Catch
        End Try
        _acceptedEdgeHighlight = Nothing
        Try : ThisApplication.ActiveView.Update() : Catch : End Try
    End Sub

#End Region

#Region "Przetwarzanie geometrii"

    ''' <summary>
    ''' A hole is an inner loop made of exactly one full-circle edge; Edges is 1-based, so Edges(1)
    ''' is that edge, and a hole whose loop has several edges is not found.
    ''' </summary>
    Private Function ContainsHoles(face As FaceProxy) As Boolean
        For Each edgeLoop As Inventor.EdgeLoop In face.EdgeLoops
            If Not edgeLoop.IsOuterEdgeLoop AndAlso edgeLoop.Edges.Count = 1 Then
                If edgeLoop.Edges(1).GeometryType = Inventor.CurveTypeEnum.kCircleCurve Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Function ContainsSlots(face As FaceProxy) As Boolean
        For Each edgeLoop As Inventor.EdgeLoop In face.EdgeLoops
            If edgeLoop.IsOuterEdgeLoop Then Continue For

            Dim arcEdges As New List(Of Inventor.Edge)
            Dim lineEdges As New List(Of Inventor.Edge)

            For Each e As Inventor.Edge In edgeLoop.Edges
                If e.GeometryType = Inventor.CurveTypeEnum.kCircularArcCurve Then
                    arcEdges.Add(e)
                ElseIf e.GeometryType = Inventor.CurveTypeEnum.kLineSegmentCurve Then
                    lineEdges.Add(e)
                End If
            Next

            If arcEdges.Count = 2 AndAlso lineEdges.Count = 2 Then
                Dim arc1 = CType(arcEdges(0).Geometry, Inventor.Arc3d)
                Dim arc2 = CType(arcEdges(1).Geometry, Inventor.Arc3d)

                If Math.Abs(arc1.Radius - arc2.Radius) > 0.001 Then Continue For

                Dim line1 = CType(lineEdges(0).Geometry, Inventor.LineSegment)
                Dim line2 = CType(lineEdges(1).Geometry, Inventor.LineSegment)

                If line1.Direction.IsParallelTo(line2.Direction) Then
                    ' Because the lines are parallel, the distance from line2's start point to
                    ' line1 is the gap between the two lines.
                    Dim dist As Double = line1.DistanceTo(line2.StartPoint)

                    If Math.Abs(dist - 2 * arc1.Radius) <= 0.001 Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True as soon as any loop, inner or outer, passes IsKluczEdgeLoop.
    ''' </summary>
    Private Function ContainsKlucze(face As FaceProxy) As Boolean
        For Each edgeLoop As EdgeLoop In face.EdgeLoops
            If IsKluczEdgeLoop(edgeLoop) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function ContainsOuterCircle(face As FaceProxy) As Boolean
        ' Szukamy zewnętrznego loopa, który jest pojedynczym kółkiem
        For Each loop1 As EdgeLoop In face.EdgeLoops
            ' Only an outer loop made of one full circle counts, e.g. the face of a round disc, so
            ' a face bounded by a circle with no inner holes can still be picked.
            If loop1.IsOuterEdgeLoop AndAlso loop1.Edges.Count = 1 Then
                Dim edge = loop1.Edges(1)
                If edge.GeometryType = CurveTypeEnum.kCircleCurve Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

#End Region

End Class
