' Geometry tests and interactive picking: predicates sort edge loops by their arcs and lines and
' compare plane normals and cylinder axes by angle, while the Pick methods start a pick on _picker
' and wait until a matching OnPicker handler stores a result and sets a finished flag. Each wait
' resets its result and flag, pumps UI events with a 15 ms sleep until the flag is set,
' continueLoop turns False or miniToolBar (or its _toolBar) is Nothing, then stops any active pick
' and clears the fields again. Cancel handlers store Nothing and set the flag, so the waiting
' caller gets Nothing. The JOIN and WKRET face pickers repeat the pick until the face passes their
' checks, and both use the same _joinProjection fields. The batch sketch-point handler gathers
' unique points from one sketch on the target face until ESC.
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor


    ''' <summary>
    ''' True only for an inner loop made of exactly two circular arcs and two line segments whose
    ''' arc radii differ. A loop with equal radii fails here but can pass IsSlotEdgeLoop, so the two
    ''' tests split such four-edge loops between them.
    ''' </summary>
    Private Function IsKluczEdgeLoop(ByVal edgeLoop As Inventor.EdgeLoop) As Boolean
        If edgeLoop Is Nothing Then Return False
        If edgeLoop.IsOuterEdgeLoop Then Return False

        Dim arcs As New List(Of Inventor.Edge)
        Dim lines As New List(Of Inventor.Edge)

        ' The first edge that is neither an arc nor a line returns False at once, so splines or
        ' ellipses never reach the count check.
        For Each ed As Inventor.Edge In edgeLoop.Edges
            Select Case ed.GeometryType
                Case Inventor.CurveTypeEnum.kCircularArcCurve
                    arcs.Add(ed)
                Case Inventor.CurveTypeEnum.kLineSegmentCurve
                    lines.Add(ed)
                Case Else
                    Return False
            End Select
        Next

        ' Three arcs and one line, or any other mix, is rejected even when the loop has four
        ' edges.
        If arcs.Count <> 2 OrElse lines.Count <> 2 Then Return False

        Dim arc1 As Inventor.Arc3d = CType(arcs(0).Geometry, Inventor.Arc3d)
        Dim arc2 As Inventor.Arc3d = CType(arcs(1).Geometry, Inventor.Arc3d)

        ' The tolerance is 0.001 in the API's length units. Radii 0.5 and 0.3 give 0.2 and pass;
        ' 0.5 and 0.5005 give 0.0005 and count as equal, so the result is False.
        Return Math.Abs(arc1.Radius - arc2.Radius) > 0.001
    End Function

    ''' <summary>
    ''' True when the loop has exactly two arcs of one radius and two lines. Unlike IsKluczEdgeLoop
    ''' it does not test IsOuterEdgeLoop or Nothing, so an outer loop of this shape also passes.
    ''' </summary>
    Public Function IsSlotEdgeLoop(ByVal edgeLoop As Inventor.EdgeLoop) As Boolean
        ' Zbiera promienie arc-ów
        Dim arcCount As Integer = 0
        Dim lineCount As Integer = 0
        ' Holds the radius of the first arc met; every later arc is compared with it, not with the
        ' previous arc.
        Dim firstRadius As Double = 0
        Dim tol As Double = 0.001 ' tolerancja

        For Each ed As Inventor.Edge In edgeLoop.Edges
            If ed.GeometryType = Inventor.CurveTypeEnum.kCircularArcCurve Then
                Dim arc As Inventor.Arc3d = CType(ed.Geometry, Inventor.Arc3d)
                If arcCount = 0 Then
                    firstRadius = arc.Radius
                Else
                    ' musi mieć ten sam radius co pierwszy
                    If Math.Abs(arc.Radius - firstRadius) > tol Then Return False
                End If
                ' Counted only after the radius check, so a mismatching arc returns False before
                ' it is counted.
                arcCount += 1
            ElseIf ed.GeometryType = Inventor.CurveTypeEnum.kLineSegmentCurve Then
                lineCount += 1
            Else
                Return False ' jakiś inny typ geometrii → nie spełnia wymagań slot
            End If
        Next

        ' Example: radii 0.40 and 0.4005 differ by 0.0005 within tol, so with two lines the result
        ' is True; a third arc of equal radius makes arcCount 3 and gives False.
        Return (arcCount = 2) And (lineCount = 2)
    End Function


    ''' <summary>
    ''' Compares the two plane normals by the angle behind |dot|, so normals pointing in opposite
    ''' directions still count as parallel. Non-planar or Nothing faces give False before any
    ''' message. Callers in this file pass showMsg False and get only the Boolean.
    ''' </summary>
    Private Function AreFacesParallelWithMsg(ByVal f1 As Inventor.FaceProxy,
                                             ByVal f2 As Inventor.FaceProxy,
                                             Optional ByVal angleTolDeg As Double = 0.5,
                                             Optional ByVal showMsg As Boolean = True) As Boolean

        If f1 Is Nothing OrElse f2 Is Nothing Then Return False
        If f1.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface OrElse
       f2.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return False

        Dim pl1 As Inventor.Plane = CType(f1.Geometry, Inventor.Plane)
        Dim pl2 As Inventor.Plane = CType(f2.Geometry, Inventor.Plane)

        Dim n1 As Inventor.UnitVector = pl1.Normal
        Dim n2 As Inventor.UnitVector = pl2.Normal

        Dim dot As Double = n1.DotProduct(n2)
        Dim absDot As Double = Math.Abs(dot)

        ' absDot is never negative, so only the upper bound matters here; it stops rounding just
        ' above 1 from making Acos return NaN.
        Dim clamp As Double = Math.Min(1.0, Math.Max(-1.0, absDot))
        Dim angRad As Double = Math.Acos(clamp)
        Dim angDeg As Double = angRad * 180.0 / Math.PI

        ' With the default 0.5°, |dot| must be at least about 0.999962. Example: dot -0.99999996
        ' gives |dot| 0.99999996, an angle near 0.016°, so the faces are parallel.
        Dim isParallel As Boolean = (angDeg <= angleTolDeg)

        ' The dialog shows dot and |dot| to 15 decimals, the angle to 12, and an exclamation icon
        ' when the test fails.
        If showMsg Then

            Dim msg As String =
            "Test równoległości (normalne płaszczyzn)" & vbCrLf &
            String.Format("dot = {0:F15}   |dot| = {1:F15}", dot, absDot) & vbCrLf &
            String.Format("kąt = {0:F12}°   tolerancja = {1:F3}°", angDeg, angleTolDeg) & vbCrLf &
            String.Format("Wynik: {0}", If(isParallel, "RÓWNOLEGŁE", "NIE RÓWNOLEGŁE"))

            MsgBox(msg, If(isParallel, MsgBoxStyle.Information, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly), "ROBOHOLE – równoległość")
        End If

        Return isParallel
    End Function

    ''' <summary>
    ''' True when the cylinder axis lies along the plane normal within angleTolDeg, so the cylinder
    ''' runs straight through the plane. The axis direction sign does not matter because |dot| is
    ''' used.
    ''' </summary>
    Private Function IsCylinderAxisParallelToTargetNormal(ByVal cylFace As Inventor.FaceProxy,
                                                      ByVal targetPlaneFace As Inventor.FaceProxy,
                                                      ByVal angleTolDeg As Double) As Boolean
        If cylFace Is Nothing OrElse targetPlaneFace Is Nothing Then Return False
        If cylFace.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Return False
        If targetPlaneFace.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return False

        Dim cyl As Inventor.Cylinder = CType(cylFace.Geometry, Inventor.Cylinder)
        Dim axisDir As Inventor.UnitVector = cyl.AxisVector

        Dim pl As Inventor.Plane = CType(targetPlaneFace.Geometry, Inventor.Plane)
        Dim planeNormal As Inventor.UnitVector = pl.Normal

        ' UWAGA: dla osi walca wymagamy RÓWNOLEGŁOŚCI do normalnej płaszczyzny.
        ' Czyli traktujemy |dot| (kierunek osi bez znaczenia).
        Dim absDot As Double = Math.Abs(axisDir.DotProduct(planeNormal))
        ' Keeps the value in [0, 1] so Acos cannot return NaN for a result a hair above 1.
        absDot = Math.Max(0.0, Math.Min(1.0, absDot))

        Dim angRad As Double = Math.Acos(absDot)
        Dim angDeg As Double = angRad * 180.0 / Math.PI

        ' The angle is in [0°, 90°]; for example |dot| 0.99999 gives about 0.26°, which passes a
        ' 0.5° tolerance.
        Return (angDeg <= angleTolDeg)
    End Function

    ''' <summary>
    ''' True when the two planes meet at a right angle within angleTolDeg, judged from the angle
    ''' between their normals.
    ''' </summary>
    Private Function IsPlanePerpendicularToTargetFace(ByVal planeFace As Inventor.FaceProxy,
                                                      ByVal targetFace As Inventor.FaceProxy,
                                                      Optional ByVal angleTolDeg As Double = 0.5) As Boolean
        If planeFace Is Nothing OrElse targetFace Is Nothing Then Return False
        If planeFace.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return False
        If targetFace.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return False

        Dim pPlanar As Inventor.Plane = CType(planeFace.Geometry, Inventor.Plane)
        Dim pTarget As Inventor.Plane = CType(targetFace.Geometry, Inventor.Plane)

        Dim nPlanar As Inventor.UnitVector = pPlanar.Normal
        Dim nTarget As Inventor.UnitVector = pTarget.Normal

        ' Prostopadłość: dot(normal_wewn, normal_target) ≈ 0
        Dim absDot As Double = Math.Abs(nPlanar.DotProduct(nTarget))
        ' |dot| is already non-negative, so the clamp only caps it at 1 before Acos.
        absDot = Math.Max(-1.0, Math.Min(1.0, absDot))

        Dim angRad As Double = Math.Acos(absDot)
        Dim angDeg As Double = angRad * 180.0 / Math.PI

        ' Example: |dot| 0.005 gives an angle of about 89.71°, 0.29° from 90°, so the faces count
        ' as perpendicular with the default 0.5°.
        Return (Math.Abs(angDeg - 90.0) <= angleTolDeg)
    End Function

    ''' <summary>
    ''' Repeats the surface-type guards and then leaves the decision to the axis-versus-normal angle
    ''' test; no radius or position is checked.
    ''' </summary>
    Private Function IsCylinderValidForTarget(ByVal cylFace As Inventor.FaceProxy,
                                          ByVal targetFace As Inventor.FaceProxy,
                                          Optional ByVal angleTolDeg As Double = 0.5) As Boolean

        If cylFace Is Nothing OrElse targetFace Is Nothing Then Return False
        If cylFace.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Return False
        If targetFace.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return False

        ' Najważniejszy warunek: oś walca musi być równoległa do normalnej ścianki
        Return IsCylinderAxisParallelToTargetNormal(cylFace, targetFace, angleTolDeg)
    End Function

    ''' <summary>
    ''' While the Manual Insert toolbar mode and its edge pick are both active, the edge goes to the
    ''' manual insert handler and _edgePickFinished is left alone, so PickEdgeProxyWithRoboPicker
    ''' keeps waiting.
    ''' </summary>
    Private Sub OnPickerEdgePicked(ByVal edgeProxy As Inventor.EdgeProxy)
        If IsManualInsertToolbarModeActive() AndAlso IsManualInsertEdgePickActive() Then
            HandleManualInsertEdgePicked(edgeProxy)
            Exit Sub
        End If

        ' Setting the flag after the result ends the wait loop in PickEdgeProxyWithRoboPicker,
        ' which then reads _edgePickResult.
        _edgePickResult = edgeProxy
        _edgePickFinished = True
    End Sub

    ''' <summary>
    ''' In Manual Insert toolbar mode a cancel never finishes the ordinary edge pick: it is handed
    ''' to the manual insert handler or only logged.
    ''' </summary>
    Private Sub OnPickerEdgePickCancelled()
        If IsManualInsertToolbarModeActive() Then
            If IsManualInsertEdgePickActive() Then
                HandleManualInsertEdgePickCancelled()
            Else
                ManualInsertLog("EDGE CANCEL swallowed in Manual Insert toolbar mode")
            End If
            Exit Sub
        End If

        ' Outside toolbar mode the manual insert state is cleared, and Nothing plus the finished
        ' flag makes the waiting edge pick return Nothing.
        ClearManualInsertRuntimeState()
        _edgePickResult = Nothing
        _edgePickFinished = True
        Try
            ' Status bar failures are swallowed so a cancel always completes.
            ThisApplication.StatusBarText = "Wybór krawędzi anulowany."
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ends the wait in PickVertexProxyWithRoboPicker with the picked vertex.
    ''' </summary>
    Private Sub OnPickerVertexPicked(ByVal vertexProxy As Inventor.VertexProxy)
        _vertexPickResult = vertexProxy
        _vertexPickFinished = True
    End Sub

    ''' <summary>
    ''' Nothing with the finished flag makes PickVertexProxySafe show its warning and return
    ''' Nothing.
    ''' </summary>
    Private Sub OnPickerVertexPickCancelled()
        _vertexPickResult = Nothing
        _vertexPickFinished = True
        Try
            ThisApplication.StatusBarText = "Wybór punktu anulowany."
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ends the wait in PickSketchPointObjectWithRoboPicker; the object is stored untyped and
    ''' checked later by whoever uses it.
    ''' </summary>
    Private Sub OnPickerSketchPointPicked(ByVal sketchPointObj As Object)
        _sketchPointPickResult = sketchPointObj
        _sketchPointPickFinished = True
    End Sub

    Private Sub OnPickerSketchCirclePicked(ByVal sketchCircleObj As Object)
        _sketchCirclePickResult = sketchCircleObj
        _sketchCirclePickFinished = True
    End Sub

    ''' <summary>
    ''' One cancel handler serves both sketch picks, so it finishes the point wait and the circle
    ''' wait together, whichever one is running.
    ''' </summary>
    Private Sub OnPickerSketchEntityPickCancelled()
        _sketchPointPickResult = Nothing
        _sketchPointPickFinished = True
        _sketchCirclePickResult = Nothing
        _sketchCirclePickFinished = True
        Try
            ThisApplication.StatusBarText = "Wybór obiektu szkicu anulowany."
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Handles one click of a multi-point pick; it never sets _sketchPointBatchFinished, so picking
    ''' goes on until OnPickerSketchPointBatchFinished runs on ESC.
    ''' </summary>
    Private Sub OnPickerSketchPointBatchPicked(ByVal sketchPointObj As Object)
        ' Without a results list or target face no batch is set up, so the click is ignored
        ' without any message.
        If sketchPointObj Is Nothing Then Exit Sub
        If _sketchPointBatchResults Is Nothing Then Exit Sub
        If _sketchPointBatchTargetFace Is Nothing Then Exit Sub

        Dim pickedSketch As Inventor.PlanarSketch = Nothing
        If Not TryResolvePlanarSketchFromSketchObject(sketchPointObj, pickedSketch) Then
            Try
                ThisApplication.StatusBarText = _sketchPointBatchPhaseLabel & ": wskazany obiekt nie należy do szkicu 2D."
            Catch
            End Try
            Exit Sub
        End If

        ' A point from a sketch not tied to the batch target face is refused with a status message
        ' and not stored.
        If Not IsSketchOnTargetFace(pickedSketch, _sketchPointBatchTargetFace) Then
            Try
                ThisApplication.StatusBarText = _sketchPointBatchPhaseLabel & ": punkt nie leży na szkicu związanym z target face."
            Catch
            End Try
            Exit Sub
        End If

        ' The owner is the sketch fixed by earlier picks, or else the seed sketch given before the
        ' batch began.
        Dim currentOwnerSketch As Inventor.PlanarSketch =
        If(_sketchPointBatchResolvedOwnerSketch, _sketchPointBatchOwnerSketchSeed)

        ' With neither set, the first accepted point decides the sketch. Example: the first point
        ' from sketch A fixes A, and a later point from sketch B gets the one-sketch message.
        If currentOwnerSketch Is Nothing Then
            _sketchPointBatchResolvedOwnerSketch = pickedSketch
        ElseIf Not AreSamePlanarSketch(currentOwnerSketch, pickedSketch) Then
            Try
                ThisApplication.StatusBarText = _sketchPointBatchPhaseLabel & ": wszystkie punkty muszą pochodzić z jednego szkicu."
            Catch
            End Try
            Exit Sub
        End If

        ' The sketch checks run before this add, so the list only ever holds points from the owner
        ' sketch; a repeated point leaves the list and count unchanged.
        If Not AddSketchObjectUnique(_sketchPointBatchResults, sketchPointObj) Then
            Try
                ThisApplication.StatusBarText = _sketchPointBatchPhaseLabel & ": ten punkt został już wskazany."
            Catch
            End Try
            Exit Sub
        End If

        ' Highlighting happens only after the point is stored, so each highlighted point is in
        ' _sketchPointBatchResults.
        HighlightPickedSketchPoint(sketchPointObj, _sketchPointBatchHighlightKind)

        Try
            ' The status shows the running count, e.g. "wybrano 3 pkt" after three distinct
            ' points.
            ThisApplication.StatusBarText = _sketchPointBatchPhaseLabel & ": wybrano " & _sketchPointBatchResults.Count.ToString() & " pkt. ESC = zakończ."
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Both flags are set every time, so any finish through this handler is recorded as ended by
    ''' ESC, with whatever points were already gathered.
    ''' </summary>
    Private Sub OnPickerSketchPointBatchFinished()
        _sketchPointBatchEndedByEsc = True
        _sketchPointBatchFinished = True
        Try
            ThisApplication.StatusBarText = _sketchPointBatchPhaseLabel & ": zakończono wybór punktów."
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Blocks until the edge handlers set _edgePickFinished, continueLoop becomes False or the
    ''' toolbar is gone, then returns the picked edge or Nothing.
    ''' </summary>
    Private Function PickEdgeProxyWithRoboPicker(ByVal filter As Inventor.SelectionFilterEnum,
                                             ByVal prompt As String) As Inventor.EdgeProxy
        Dim result As Inventor.EdgeProxy = Nothing

        ' Clears any leftover result so a stale edge from an earlier pick cannot end this wait.
        _edgePickResult = Nothing
        _edgePickFinished = False

        Try
            _picker.BeginPickSingleEdge(filter, prompt, False)

            ' The loop ends in three ways; only the handlers set a result, so the other two exits
            ' usually return Nothing.
            While continueLoop AndAlso Not _edgePickFinished
                If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then
                    Exit While
                End If

                Try
                    ' DoEvents lets the UI deliver the picker's events on this thread; without it
                    ' the handlers could not run and the flag would never be set. Its errors are
                    ' ignored so the wait goes on.
                    ThisApplication.UserInterfaceManager.DoEvents()
                Catch
                End Try
                ' The 15 ms sleep keeps the poll from spinning the CPU, giving roughly 66 checks a
                ' second.
                System.Threading.Thread.Sleep(15)
            End While
        Catch ex As Exception
            MsgBox("Błąd podczas wyboru krawędzi: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
            ' The result is read in Finally so it is taken even when the wait ended by an
            ' exception.
            result = _edgePickResult
            Try
                If _picker IsNot Nothing AndAlso _picker.IsActive Then
                    _picker.StopCurrentPick()
                End If
            Catch
            End Try

            ' The fields are cleared after reading so the next edge pick starts from a clean
            ' state.
            _edgePickResult = Nothing
            _edgePickFinished = False
        End Try

        ' A False continueLoop wins over any edge already picked, so a stop request always yields
        ' Nothing.
        If Not continueLoop Then Return Nothing
        Return result
    End Function
    ''' <summary>
    ''' Same wait pattern as the edge pick, driven by the vertex handlers and their fields.
    ''' </summary>
    Private Function PickVertexProxyWithRoboPicker(ByVal prompt As String) As Inventor.VertexProxy
        Dim result As Inventor.VertexProxy = Nothing

        _vertexPickResult = Nothing
        _vertexPickFinished = False

        Try
            _picker.BeginPickSingleVertex(prompt)

            While continueLoop AndAlso Not _vertexPickFinished
                If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then
                    Exit While
                End If

                Try
                    ThisApplication.UserInterfaceManager.DoEvents()
                Catch
                End Try

                System.Threading.Thread.Sleep(15)
            End While

        Catch ex As Exception
            MsgBox("Błąd podczas wyboru punktu: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
            result = _vertexPickResult

            Try
                If _picker IsNot Nothing AndAlso _picker.IsActive Then
                    _picker.StopCurrentPick()
                End If
            Catch
            End Try

            _vertexPickResult = Nothing
            _vertexPickFinished = False
        End Try

        ' As with edges, a stop request discards a vertex that was already picked.
        If Not continueLoop Then Return Nothing

        Return result
    End Function
    ''' <summary>
    ''' Repeats a target-face pick until the face is planar, parallel to a planar source face and,
    ''' unless allowSameOccurrence is True, on another occurrence. ESC, a stop request or an error
    ''' returns Nothing.
    ''' </summary>
    Private Function PickJoinProjectionFace(ByVal sourceFace As Inventor.FaceProxy,
                                            Optional ByVal allowSameOccurrence As Boolean = False,
                                            Optional ByVal statusText As String = "",
                                            Optional ByVal promptText As String = "") As Inventor.FaceProxy

        If sourceFace Is Nothing Then Return Nothing

        While True
            Dim picked As Inventor.FaceProxy = Nothing

            ' Each attempt resets the shared _joinProjection fields, which
            ' PickJoinWkretDepthReferenceFace also uses, so only one of the two may wait at a
            ' time.
            _joinProjectionPickResult = Nothing
            _joinProjectionPickFinished = False
            _joinProjectionPickActive = True

            Try
                Try
                    ' Any pick still running is stopped first so the new target-face pick starts
                    ' alone.
                    If _picker IsNot Nothing AndAlso _picker.IsActive Then
                        _picker.StopCurrentPick()
                    End If
                Catch
                End Try

                Try
                    EnsureTopAssemblyContext()
                Catch
                End Try

                ' A blank or whitespace-only text falls back to the built-in JOIN MODE message;
                ' the same holds for the prompt below.
                Dim effectiveStatus As String = If(String.IsNullOrWhiteSpace(statusText),
                                                   "JOIN MODE: wskaż płaszczyznę, na którą będą rzutowane otwory.",
                                                   statusText)

                Dim effectivePrompt As String = If(String.IsNullOrWhiteSpace(promptText),
                                                   "JOIN MODE: wskaż płaszczyznę docelową rzutu",
                                                   promptText)

                Try
                    ThisApplication.StatusBarText = effectiveStatus
                Catch
                End Try

                _picker.BeginPickTargetFace(effectivePrompt)

                While continueLoop AndAlso Not _joinProjectionPickFinished
                    If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then
                        Exit While
                    End If

                    Try
                        ThisApplication.UserInterfaceManager.DoEvents()
                    Catch
                    End Try
                    System.Threading.Thread.Sleep(15)
                End While

                ' Nothing here means the pick ended without a face, e.g. after ESC or when the
                ' toolbar closed.
                picked = _joinProjectionPickResult
            Catch ex As Exception
                MsgBox("Błąd podczas wskazywania płaszczyzny docelowej JOIN MODE: " & ex.Message, MsgBoxStyle.Exclamation)
                picked = Nothing
            Finally
                _joinProjectionPickActive = False
                _joinProjectionPickFinished = False
                _joinProjectionPickResult = Nothing

                Try
                    If _picker IsNot Nothing AndAlso _picker.IsActive Then
                        _picker.StopCurrentPick()
                    End If
                Catch
                End Try
            End Try

            ' A stop request is checked before the face, so it returns Nothing even when a face
            ' was picked.
            If Not continueLoop Then Return Nothing
            If picked Is Nothing Then Return Nothing

            ' Rejections show a message and start a new pick instead of returning, so the user
            ' stays in the loop until a valid face or ESC.
            If picked.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then
                MsgBox("W JOIN MODE wskaż płaską powierzchnię docelową do rzutowania.",
                       MsgBoxStyle.Exclamation)
                Continue While
            End If

            ' With a non-planar source face no parallel test is made, and any planar target is
            ' accepted here.
            If sourceFace.SurfaceType = Inventor.SurfaceTypeEnum.kPlaneSurface Then
                If Not AreFacesParallelWithMsg(sourceFace, picked, 0.5, False) Then
                    MsgBox("Płaszczyzna docelowa JOIN MODE musi być równoległa do source face.",
                           MsgBoxStyle.Exclamation)
                    Continue While
                End If
            End If

            Try
                ' Occurrences are compared by reference; if reading ContainingOccurrence throws,
                ' the error is swallowed and the face is accepted.
                If (Not allowSameOccurrence) AndAlso
                   (sourceFace.ContainingOccurrence Is picked.ContainingOccurrence) Then
                    MsgBox("W JOIN MODE wskaż płaszczyznę docelową na innym komponencie niż source.",
                           MsgBoxStyle.Exclamation)
                    Continue While
                End If
            Catch
            End Try

            Return picked
        End While

        Return Nothing
    End Function
    ''' <summary>
    ''' Repeats a pick of a depth reference face until it is a plane parallel to a planar source
    ''' face or a cylinder whose axis lies parallel to that face; ESC or a stop returns Nothing.
    ''' </summary>
    Private Function PickJoinWkretDepthReferenceFace(ByVal sourceFace As Inventor.FaceProxy) As Inventor.FaceProxy
        If sourceFace Is Nothing Then Return Nothing

        While True
            Dim picked As Inventor.FaceProxy = Nothing

            ' Uses the same _joinProjection fields and wait loop as PickJoinProjectionFace, with
            ' BeginPickWkretDepthReferenceFace as the pick.
            _joinProjectionPickResult = Nothing
            _joinProjectionPickFinished = False
            _joinProjectionPickActive = True
            Try
                Try
                    If _picker IsNot Nothing AndAlso _picker.IsActive Then
                        _picker.StopCurrentPick()
                    End If
                Catch
                End Try
                Try
                    EnsureTopAssemblyContext()
                Catch
                End Try
                Try
                    ThisApplication.StatusBarText = "WKRET: wskaż referencję głębokości (płaszczyzna lub walec). ESC = pomiń."
                Catch
                End Try
                _picker.BeginPickWkretDepthReferenceFace("WKRET: wskaż referencję głębokości (płaszczyzna lub walec). ESC = pomiń.")

                While continueLoop AndAlso Not _joinProjectionPickFinished
                    If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then
                        Exit While
                    End If

                    Try
                        ThisApplication.UserInterfaceManager.DoEvents()
                    Catch
                    End Try
                    System.Threading.Thread.Sleep(15)
                End While

                picked = _joinProjectionPickResult
            Catch ex As Exception
                MsgBox("Błąd podczas wskazywania referencji głębokości WKRET: " & ex.Message, MsgBoxStyle.Exclamation)
                picked = Nothing
            Finally
                _joinProjectionPickActive = False
                _joinProjectionPickFinished = False
                _joinProjectionPickResult = Nothing
                Try
                    If _picker IsNot Nothing AndAlso _picker.IsActive Then
                        _picker.StopCurrentPick()
                    End If
                Catch
                End Try
            End Try

            If Not continueLoop Then Return Nothing
            If picked Is Nothing Then Return Nothing
            Try
                ' The same face is recognised by the same occurrence and a case-insensitive
                ' InternalName match; if that comparison throws, the check is skipped.
                If (sourceFace.ContainingOccurrence Is picked.ContainingOccurrence) AndAlso
                   String.Equals(sourceFace.InternalName, picked.InternalName, StringComparison.OrdinalIgnoreCase) Then
                    MsgBox("WKRET: wskaż inną powierzchnię niż wejściowa face otworu albo naciśnij ESC, aby pominąć.", MsgBoxStyle.Exclamation)
                    Continue While
                End If
            Catch
            End Try
            ' Both accepted branches need a planar source face; with a cylindrical source every
            ' pick is rejected, and only ESC ends the loop.
            Select Case picked.SurfaceType
                Case Inventor.SurfaceTypeEnum.kPlaneSurface
                    If sourceFace.SurfaceType = Inventor.SurfaceTypeEnum.kPlaneSurface Then
                        If Not AreFacesParallelWithMsg(sourceFace, picked, 0.5, False) Then
                            MsgBox("WKRET: referencyjna płaszczyzna musi być równoległa do source face.", MsgBoxStyle.Exclamation)
                            Continue While
                        End If
                    Else
                        MsgBox("WKRET: w tej wersji referencyjna płaszczyzna jest obsługiwana tylko dla płaskiej source face.", MsgBoxStyle.Exclamation)
                        Continue While
                    End If
                Case Inventor.SurfaceTypeEnum.kCylinderSurface
                    If sourceFace.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then
                        MsgBox("WKRET: w tej wersji referencja cylindryczna jest obsługiwana tylko dla płaskiej source face.", MsgBoxStyle.Exclamation)
                        Continue While
                    End If
                    ' Unlike IsCylinderValidForTarget, this needs the cylinder axis perpendicular
                    ' to the source normal, so the cylinder lies along the source face.
                    If Not IsWkretDepthReferenceCylinderValid(picked, sourceFace, 0.5) Then
                        MsgBox("WKRET: oś cylindra referencyjnego musi być równoległa do source face.", MsgBoxStyle.Exclamation)
                        Continue While
                    End If
                Case Else
                    MsgBox("WKRET: wskaż płaszczyznę lub powierzchnię cylindryczną. ESC = pomiń.", MsgBoxStyle.Exclamation)
                    Continue While
            End Select
            Return picked
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' True when the cylinder axis is at 90° to the planar source normal within the tolerance; any
    ''' exception from the geometry calls gives False.
    ''' </summary>
    Private Function IsWkretDepthReferenceCylinderValid(ByVal cylinderFace As Inventor.FaceProxy,
                                                        ByVal sourceFace As Inventor.FaceProxy,
                                                        Optional ByVal angleToleranceDeg As Double = 0.5) As Boolean
        If cylinderFace Is Nothing OrElse sourceFace Is Nothing Then Return False
        If cylinderFace.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Return False
        If sourceFace.SurfaceType <> Inventor.SurfaceTypeEnum.kPlaneSurface Then Return False

        Try
            Dim planarGeom As Inventor.Plane = TryCast(sourceFace.Geometry, Inventor.Plane)
            Dim cylGeom As Inventor.Cylinder = TryCast(cylinderFace.Geometry, Inventor.Cylinder)
            If planarGeom Is Nothing OrElse cylGeom Is Nothing Then Return False

            Dim planeNormal As Inventor.Vector = planarGeom.Normal.AsVector()
            Dim cylAxis As Inventor.Vector = cylGeom.AxisVector.AsVector()
            If planeNormal Is Nothing OrElse cylAxis Is Nothing Then Return False
            ' A zero-length vector has no direction, so it is refused before Normalize.
            If planeNormal.Length = 0.0 OrElse cylAxis.Length = 0.0 Then Return False

            planeNormal.Normalize()
            cylAxis.Normalize()

            ' AngleTo gives radians in [0, π]; being near π/2 on either side, the result does not
            ' depend on the axis sign.
            Dim angle As Double = planeNormal.AngleTo(cylAxis)
            Dim tol As Double = angleToleranceDeg * Math.PI / 180.0
            ' Example: the default 0.5° is about 0.00873 rad, so angles from about 1.5621 to
            ' 1.5795 rad pass.
            Return Math.Abs((Math.PI / 2.0) - angle) <= tol
        Catch
            Return False
        End Try
    End Function
    Private Function PickEdgeProxy(ByVal filter As Inventor.SelectionFilterEnum,
                               ByVal prompt As String) As Inventor.EdgeProxy
        ' A thin wrapper; every edge pick goes through the same polling wait.
        Return PickEdgeProxyWithRoboPicker(filter, prompt)
    End Function
    ''' <summary>
    ''' Returns the picked vertex, or warns and returns Nothing; the warning also shows after ESC or
    ''' a stop request.
    ''' </summary>
    Private Function PickVertexProxySafe(ByVal prompt As String) As Inventor.VertexProxy
        Dim vtx As Inventor.VertexProxy = PickVertexProxyWithRoboPicker(prompt)
        If vtx IsNot Nothing Then Return vtx

        MsgBox("Wybierz Vertex (punkt/narożnik) w TOP złożenia.", MsgBoxStyle.Exclamation)
        Return Nothing
    End Function
    ''' <summary>
    ''' Same wait as the other pick methods, ended by OnPickerSketchPointPicked or the shared sketch
    ''' cancel handler; the result is untyped.
    ''' </summary>
    Private Function PickSketchPointObjectWithRoboPicker(Optional ByVal prompt As String = "Wskaż punkt szkicu") As Object
        Dim result As Object = Nothing

        _sketchPointPickResult = Nothing
        _sketchPointPickFinished = False

        Try
            _picker.BeginPickSingleSketchPoint(prompt)

            While continueLoop AndAlso Not _sketchPointPickFinished
                If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then
                    Exit While
                End If

                Try
                    ThisApplication.UserInterfaceManager.DoEvents()
                Catch
                End Try

                System.Threading.Thread.Sleep(15)
            End While
        Catch ex As Exception
            MsgBox("Błąd podczas wyboru punktu szkicu: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
            result = _sketchPointPickResult

            Try
                If _picker IsNot Nothing AndAlso _picker.IsActive Then
                    _picker.StopCurrentPick()
                End If
            Catch
            End Try

            _sketchPointPickResult = Nothing
            _sketchPointPickFinished = False
        End Try

        ' A stop request returns Nothing even when a sketch point was already picked.
        If Not continueLoop Then Return Nothing

        Return result
    End Function

End Class
