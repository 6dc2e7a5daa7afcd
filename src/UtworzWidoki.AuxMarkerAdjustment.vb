' Moves the short sketch line that marks an AUX direction so it sits at a scale-adjusted distance
' from an orientation edge on the sheet, then centres it along that edge; it also places and
' measures relocated section views. UstawDystansOznaczeniaAux drives the marker work: it reads the
' edge ends, picks the marker through ZnajdzKreskeMarkeraAux and shifts only the marker line
' perpendicular to the edge with PrzesunSketchLine. It then hands the expected midpoint to
' WycentrujOznaczenieAuxWzdluzOsi, which moves the whole marker sketch in one MoveSketchObjects
' call. Both move helpers convert a sheet-space delta into sketch space and wrap the move in
' Edit/ExitEdit. ZnajdzDrawingCurve2DWidokuDlaAux is a separate direction-based edge search that
' skips sketch lines, and the two section-view methods share the _komorkiPrzeniesionychPrzekrojow
' map of view name to cell key, looking views up on _oSheet.
Imports System.Globalization
Imports Inventor

Partial Public Class UtworzWidoki
    ''' <summary>
    ''' Minimum length, in sheet units, of a computed translation; a shorter move in either marker
    ''' step counts as already done and is skipped, so repeated calls on a placed marker leave the
    ''' sketch alone.
    ''' </summary>
    Private Const TOLERANCJA_GABARYTU_Z_Z_PRZEKROJU As Double = 0.001

    ' Ustawia dystans oznaczenia AUX za pomocą edycji osobnego SketchLine.
    ' Działa w dwóch krokach:
    ' 1) odsuwa SketchLine markera tylko prostopadle do krawędzi orientacji,
    ' 2) potem wyśrodkowuje markera wzdłuż krawędzi orientacji.
    Private Sub UstawDystansOznaczeniaAux(auxName As String, parentView As Inventor.DrawingView, orientationEdge As Inventor.DrawingCurve, Optional offsetCm As Double = 2.0)

        Try

            ' A failure to read the edge, find the marker or get its midpoint ends the method with
            ' nothing moved; each skip is logged with its reason when logging is on.
            If parentView Is Nothing OrElse orientationEdge Is Nothing Then Exit Sub

            Dim edgeP1 As Inventor.Point2d = Nothing
            Dim edgeP2 As Inventor.Point2d = Nothing

            If Not PobierzKonceKrzywejNaArkuszu(orientationEdge, edgeP1, edgeP2) Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK 2STEP SKIP | " & auxName & " | brak koncow orientationEdge")
                Exit Sub
            End If

            Dim edgeDeltaX As Double = edgeP2.X - edgeP1.X
            Dim edgeDeltaY As Double = edgeP2.Y - edgeP1.Y
            Dim edgeLen As Double = Math.Sqrt(edgeDeltaX * edgeDeltaX + edgeDeltaY * edgeDeltaY)

            ' An edge shorter than 1e-6 has no usable direction, so the method stops before
            ' dividing by its length.
            If edgeLen < 0.000001 Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK 2STEP SKIP | " & auxName & " | edgeLen=0")
                Exit Sub
            End If

            ' Unit vector along the edge and its normal rotated +90 degrees; edge (0,0)→(4,0)
            ' gives (1,0) and (0,1), and reversing the edge flips both, which the sign choice
            ' below cancels out.
            Dim edgeUnitX As Double = edgeDeltaX / edgeLen
            Dim edgeUnitY As Double = edgeDeltaY / edgeLen
            Dim perpUnitX As Double = -edgeUnitY
            Dim perpUnitY As Double = edgeUnitX

            ' Wybór SketchLine markera.
            Dim markerCurve As Inventor.DrawingCurve = ZnajdzKreskeMarkeraAux(parentView, orientationEdge)

            If markerCurve Is Nothing Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK 2STEP SKIP | " & auxName & " | brak SketchLine markera")
                Exit Sub
            End If

            Dim markerMid As Inventor.Point2d = PobierzSrodekKrzywejNaArkuszu(markerCurve)

            If markerMid Is Nothing Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK 2STEP SKIP | " & auxName & " | brak srodka markera")
                Exit Sub
            End If

            ' The marker midpoint is measured from the edge midpoint; perpOffset is its signed
            ' distance from the edge line, positive on the side the perpendicular points to.
            Dim edgeMidX As Double = (edgeP1.X + edgeP2.X) / 2.0
            Dim edgeMidY As Double = (edgeP1.Y + edgeP2.Y) / 2.0
            Dim rx As Double = markerMid.X - edgeMidX
            Dim ry As Double = markerMid.Y - edgeMidY

            Dim perpOffset As Double = rx * perpUnitX + ry * perpUnitY
            Dim desiredOffset As Double = offsetCm

            ' The requested distance is multiplied by the view scale, so offsetCm = 2 on a 0.5
            ' view gives 1.0 on the sheet; if Scale cannot be read the raw value is used.
            Try
                desiredOffset = offsetCm * parentView.Scale
            Catch
                desiredOffset = offsetCm
            End Try

            ' The marker stays on the side of the edge it already occupies; a marker exactly on
            ' the edge line (perpOffset = 0) goes to the positive side.
            Dim signedDesired As Double = desiredOffset
            If perpOffset < 0 Then signedDesired = -desiredOffset

            ' 1) najpierw odsunięcie prostopadłe.
            Dim perpDeltaX As Double = perpUnitX * (signedDesired - perpOffset)
            Dim perpDeltaY As Double = perpUnitY * (signedDesired - perpOffset)
            Dim perpDelta As Double = Math.Sqrt(perpDeltaX * perpDeltaX + perpDeltaY * perpDeltaY)
            ' After a successful move this midpoint is set to the measured midpoint plus the
            ' applied delta rather than re-read from the curve, so centring works from the
            ' expected position.
            Dim midAfterPerpendicular As Inventor.Point2d = markerMid

            ' Worked case: edge (0,0)→(4,0), marker midpoint (3,1.2) and desired 1.0 give
            ' perpOffset 1.2 and delta (0,−0.2), so only the marker line moves down by 0.2; a
            ' failed move stops before centring, while a skipped move still lets centring run.
            If perpDelta >= TOLERANCJA_GABARYTU_Z_Z_PRZEKROJU Then
                If PrzesunSketchLine(markerCurve, perpDeltaX, perpDeltaY) Then
                    midAfterPerpendicular = _inventor.TransientGeometry.CreatePoint2d(markerMid.X + perpDeltaX, markerMid.Y + perpDeltaY)
                    If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK OFFSET OK | " & auxName & " | from=" & F4(perpOffset) & " | to=" & F4(signedDesired) & " | dx=" & F4(perpDeltaX) & " | dy=" & F4(perpDeltaY))
                Else
                    If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK OFFSET FAIL | " & auxName & " | dx=" & F4(perpDeltaX) & " | dy=" & F4(perpDeltaY))
                    Exit Sub
                End If
            Else
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK OFFSET SKIP | " & auxName & " | already ok | offset=" & F4(perpOffset))
            End If

            ' 2) dopiero potem centrowanie wzdłuż edge dla SketchLine.
            WycentrujOznaczenieAuxWzdluzOsi(auxName, markerCurve, edgeP1, edgeP2, midAfterPerpendicular)

        Catch ex As Exception
            ' Exceptions from either step are logged and swallowed, so callers never see a failure
            ' from this method.
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK 2STEP FAIL | " & auxName & " | " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the whole marker sketch along the orientation edge so the given midpoint projects onto
    ''' the edge midpoint; the translation is parallel to the edge, so the perpendicular distance
    ''' set earlier is kept.
    ''' </summary>
    Private Sub WycentrujOznaczenieAuxWzdluzOsi(auxName As String, markerCurve As Inventor.DrawingCurve, edgeP1 As Inventor.Point2d, edgeP2 As Inventor.Point2d, markerMid As Inventor.Point2d)

        Try

            ' Any missing input ends the method with nothing moved.
            If markerCurve Is Nothing OrElse edgeP1 Is Nothing OrElse edgeP2 Is Nothing OrElse markerMid Is Nothing Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK AXIS SKIP | " & auxName & " | brak danych")
                Exit Sub
            End If

            Dim dx As Double = edgeP2.X - edgeP1.X
            Dim dy As Double = edgeP2.Y - edgeP1.Y
            Dim len As Double = Math.Sqrt(dx * dx + dy * dy)

            If len < 0.000001 Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK AXIS SKIP | " & auxName & " | edgeLen=0")
                Exit Sub
            End If

            Dim unitX As Double = dx / len
            Dim unitY As Double = dy / len

            ' Oś odniesienia = krawędź orientacji.
            Dim edgeMidX As Double = (edgeP1.X + edgeP2.X) / 2.0
            Dim edgeMidY As Double = (edgeP1.Y + edgeP2.Y) / 2.0

            ' Bieżąca pozycja środka markera wzdłuż osi.
            Dim rx As Double = markerMid.X - edgeMidX
            Dim ry As Double = markerMid.Y - edgeMidY
            ' along is the signed distance from the edge midpoint measured along the edge;
            ' continuing the example, midpoint (3,1.0) against edge midpoint (2,0) gives along = 1
            ' and translation (−1,0), bringing the midpoint to (2,1.0).
            Dim along As Double = rx * unitX + ry * unitY

            ' Przesunięcie wyśrodkowujące marker wzdłuż osi.
            Dim translateX As Double = unitX * (-along)
            Dim translateY As Double = unitY * (-along)
            Dim translateLen As Double = Math.Sqrt(translateX * translateX + translateY * translateY)

            ' A shift shorter than the tolerance counts as already centred, and the sketch is not
            ' opened for editing.
            If translateLen < TOLERANCJA_GABARYTU_Z_Z_PRZEKROJU Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK AXIS SKIP | " & auxName & " | already centered | along=" & F4(along))
                Exit Sub
            End If

            ' Jeden ruch całego sketcha markera.
            Dim movedObjects As Integer = 0

            ' Here every entity of the marker sketch moves together, so other marker entities keep
            ' their place relative to the line; a failure is only logged.
            If PrzesunCalySketchMarkeraAux(markerCurve, translateX, translateY, movedObjects) Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK AXIS WHOLE SKETCH OK | " & auxName & " | alongFrom=" & F4(along) & " | alongTo=0 | dx=" & F4(translateX) & " | dy=" & F4(translateY) & " | objects=" & movedObjects.ToString())
            Else
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK AXIS WHOLE SKETCH FAIL | " & auxName & " | alongFrom=" & F4(along) & " | dx=" & F4(translateX) & " | dy=" & F4(translateY))
            End If

        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK AXIS FAIL | " & auxName & " | " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Moves all collected entities of the DrawingSketch that owns the curve's SketchLine by a
    ''' sheet-space delta; returns True only when both MoveSketchObjects and ExitEdit complete, and
    ''' reports the collected count through movedObjects.
    ''' </summary>
    Private Function PrzesunCalySketchMarkeraAux(curve As Inventor.DrawingCurve, deltaXSheet As Double, deltaYSheet As Double, ByRef movedObjects As Integer) As Boolean

        ' Reset first so every exit before collection reports 0.
        movedObjects = 0

        Try

            If curve Is Nothing Then Return False

            Dim sl As Inventor.SketchLine = PobierzSketchLineZDrawingCurve(curve)
            If sl Is Nothing Then Return False

            ' Only a SketchLine whose Parent is a DrawingSketch is handled; any other parent gives
            ' False.
            Dim sk As Inventor.DrawingSketch = TryCast(sl.Parent, Inventor.DrawingSketch)
            If sk Is Nothing Then Return False

            Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry
            Dim originSheet As Inventor.Point2d = tg.CreatePoint2d(0.0, 0.0)
            Dim movedSheet As Inventor.Point2d = tg.CreatePoint2d(deltaXSheet, deltaYSheet)

            ' Mapping both the sheet origin and the delta point through SheetToSketchSpace and
            ' subtracting cancels the sketch's position offset, leaving a vector that carries only
            ' the rotation and scaling between sheet and sketch.
            Dim originSketch As Inventor.Point2d = sk.SheetToSketchSpace(originSheet)
            Dim movedSketch As Inventor.Point2d = sk.SheetToSketchSpace(movedSheet)
            Dim moveVectorSketch As Inventor.Vector2d = tg.CreateVector2d(movedSketch.X - originSketch.X, movedSketch.Y - originSketch.Y)

            ' Entities are gathered by property name through late binding; a collection the sketch
            ' does not expose is skipped silently, and the SketchLine itself arrives through
            ' SketchLines.
            Dim movedObjectsTemp As Inventor.ObjectCollection = _inventor.TransientObjects.CreateObjectCollection()

            ' Przenosimy CAŁY sketch markera AUX, nie pojedyncze punkty.
            AddSketchCollectionObjectsSafe(sk, "SketchLines", movedObjectsTemp, movedObjects)
            AddSketchCollectionObjectsSafe(sk, "SketchArcs", movedObjectsTemp, movedObjects)
            AddSketchCollectionObjectsSafe(sk, "SketchCircles", movedObjectsTemp, movedObjects)
            AddSketchCollectionObjectsSafe(sk, "SketchEllipses", movedObjectsTemp, movedObjects)
            AddSketchCollectionObjectsSafe(sk, "SketchSplines", movedObjectsTemp, movedObjects)
            AddSketchCollectionObjectsSafe(sk, "SketchPoints", movedObjectsTemp, movedObjects)
            AddSketchCollectionObjectsSafe(sk, "TextBoxes", movedObjectsTemp, movedObjects)
            AddSketchCollectionObjectsSafe(sk, "SketchTexts", movedObjectsTemp, movedObjects)

            ' If no entity could be read, the marker line alone is moved so the call still acts on
            ' something.
            If movedObjectsTemp.Count = 0 Then
                movedObjectsTemp.Add(sl)
                movedObjects = 1
            End If

            ' More than ten entities means the sketch is left untouched and False is returned;
            ' movedObjects then still holds the collected count.
            If movedObjectsTemp.Count > 10 Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK WHOLE SKETCH GUARD | too many objects=" & movedObjectsTemp.Count.ToString())
                Return False
            End If

            ' MoveSketchObjects runs inside Edit; on any failure ExitEdit is still attempted so
            ' the drawing is not left in sketch edit, and a failure of that call is ignored.
            Try
                sk.Edit()
                sk.MoveSketchObjects(movedObjectsTemp, moveVectorSketch, False, True)
                sk.ExitEdit()
                Return True
            Catch
                Try
                    sk.ExitEdit()
                Catch
                End Try
                Return False
            End Try

        Catch
            ' For failures outside the move block, whichever DrawingSketch the application is
            ' editing is closed, without checking that it is this one.
            Try
                If TypeOf _inventor.ActiveEditObject Is Inventor.DrawingSketch Then
                    CType(_inventor.ActiveEditObject, Inventor.DrawingSketch).ExitEdit()
                End If
            Catch
            End Try
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Adds each non-null item of the named sketch collection to objects and raises count once per
    ''' successful Add; a missing property, a non-enumerable value or a failing item is skipped
    ''' without raising.
    ''' </summary>
    Private Sub AddSketchCollectionObjectsSafe(sk As Inventor.DrawingSketch, collectionPropertyName As String, objects As Inventor.ObjectCollection, ByRef count As Integer)
        Try
            If sk Is Nothing OrElse objects Is Nothing Then Exit Sub
            Dim col As Object = CallByName(sk, collectionPropertyName, CallType.Get)
            If col Is Nothing Then Exit Sub
            For Each obj As Object In CType(col, System.Collections.IEnumerable)
                Try
                    If obj IsNot Nothing Then
                        objects.Add(obj)
                        count += 1
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Moves only the SketchLine behind the curve, using the same sheet-to-sketch vector conversion
    ''' and Edit/ExitEdit handling as the whole-sketch move; returns True only when the move and
    ''' ExitEdit succeed.
    ''' </summary>
    Private Function PrzesunSketchLine(curve As Inventor.DrawingCurve, deltaXSheet As Double, deltaYSheet As Double) As Boolean

        Try

            If curve Is Nothing Then Return False

            Dim sl As Inventor.SketchLine = PobierzSketchLineZDrawingCurve(curve)
            If sl Is Nothing Then Return False

            Dim sk As Inventor.DrawingSketch = TryCast(sl.Parent, Inventor.DrawingSketch)
            If sk Is Nothing Then Return False

            Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry
            Dim originSheet As Inventor.Point2d = tg.CreatePoint2d(0.0, 0.0)
            Dim movedSheet As Inventor.Point2d = tg.CreatePoint2d(deltaXSheet, deltaYSheet)

            Dim originSketch As Inventor.Point2d = sk.SheetToSketchSpace(originSheet)
            Dim movedSketch As Inventor.Point2d = sk.SheetToSketchSpace(movedSheet)
            Dim moveVectorSketch As Inventor.Vector2d = tg.CreateVector2d(movedSketch.X - originSketch.X, movedSketch.Y - originSketch.Y)

            Dim objs As Inventor.ObjectCollection = _inventor.TransientObjects.CreateObjectCollection()
            objs.Add(sl)

            Try
                sk.Edit()
                sk.MoveSketchObjects(objs, moveVectorSketch, False, True)
                sk.ExitEdit()
                Return True
            Catch
                Try
                    sk.ExitEdit()
                Catch
                End Try
                Return False
            End Try

        Catch
            Try
                If TypeOf _inventor.ActiveEditObject Is Inventor.DrawingSketch Then
                    CType(_inventor.ActiveEditObject, Inventor.DrawingSketch).ExitEdit()
                End If
            Catch
            End Try
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the curve's end points on the sheet, preferring StartPoint and EndPoint and falling
    ''' back to Evaluator2D.GetEndPoints when either is Nothing or throws.
    ''' </summary>
    Private Function PobierzKonceKrzywejNaArkuszu(curve As Inventor.DrawingCurve, ByRef p1 As Inventor.Point2d, ByRef p2 As Inventor.Point2d) As Boolean

        Try

            If curve Is Nothing Then Return False

            Try
                p1 = curve.StartPoint
                p2 = curve.EndPoint
                If p1 IsNot Nothing AndAlso p2 IsNot Nothing Then Return True
            Catch
            End Try

            ' GetEndPoints fills two-element X,Y arrays; from here the result is True unless the
            ' evaluator throws, and on False p1 and p2 may still hold values from the first
            ' attempt.
            Dim sp As Double() = New Double(1) {}
            Dim ep As Double() = New Double(1) {}
            curve.Evaluator2D.GetEndPoints(sp, ep)
            p1 = _inventor.TransientGeometry.CreatePoint2d(sp(0), sp(1))
            p2 = _inventor.TransientGeometry.CreatePoint2d(ep(0), ep(1))
            Return True

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Picks the sketch line in the view that is short and most nearly parallel to the orientation
    ''' edge; distance from the edge is not scored, and strict comparison keeps the first of equal
    ''' scores in DrawingCurves order.
    ''' </summary>
    Private Function ZnajdzKreskeMarkeraAux(parentView As Inventor.DrawingView, orientationEdge As Inventor.DrawingCurve) As Inventor.DrawingCurve

        Try

            If parentView Is Nothing OrElse orientationEdge Is Nothing Then Return Nothing

            Dim edgeP1 As Inventor.Point2d = Nothing
            Dim edgeP2 As Inventor.Point2d = Nothing

            If Not PobierzKonceKrzywejNaArkuszu(orientationEdge, edgeP1, edgeP2) Then Return Nothing

            Dim edgeDeltaX As Double = edgeP2.X - edgeP1.X
            Dim edgeDeltaY As Double = edgeP2.Y - edgeP1.Y
            Dim edgeLen As Double = Math.Sqrt(edgeDeltaX * edgeDeltaX + edgeDeltaY * edgeDeltaY)
            If edgeLen < 0.000001 Then Return Nothing

            Dim edgeUnitX As Double = edgeDeltaX / edgeLen
            Dim edgeUnitY As Double = edgeDeltaY / edgeLen

            ' Marker AUX to krótka kreska SketchLine równoległa do krawędzi orientacji.
            Dim bestCurve As Inventor.DrawingCurve = Nothing
            Dim bestScore As Double = Double.MaxValue

            For Each dc As Inventor.DrawingCurve In parentView.DrawingCurves()
                Try
                    If Not CzyDrawingCurveJestSketchLine(dc) Then
                        Continue For
                    End If

                    Dim p1 As Inventor.Point2d = Nothing
                    Dim p2 As Inventor.Point2d = Nothing

                    If Not PobierzKonceKrzywejNaArkuszu(dc, p1, p2) Then Continue For

                    Dim dx As Double = p2.X - p1.X
                    Dim dy As Double = p2.Y - p1.Y
                    Dim candidateLen As Double = Math.Sqrt(dx * dx + dy * dy)
                    ' Zero-length lines are dropped before the division, and lines over 3.0 sheet
                    ' units are not taken as markers.
                    If candidateLen < 0.000001 Then Continue For

                    ' Tylko krótkie SketchLine.
                    If candidateLen > 3.0 Then Continue For

                    dx /= candidateLen
                    dy /= candidateLen

                    ' Liczy się równoległość do krawędzi orientacji, niezależnie od zwrotu.
                    Dim parallel As Double = Math.Abs(dx * edgeUnitX + dy * edgeUnitY)

                    ' parallel is the absolute cosine of the angle to the edge, so 0.95 admits
                    ' lines within about 18 degrees either way.
                    If parallel < 0.95 Then Continue For

                    ' Misalignment weighs far more than length: a perfectly parallel line of
                    ' length 1.0 scores 1.0, while one at parallel 0.99 and length 0.5 scores 1.5
                    ' and loses.
                    Dim score As Double = (1.0 - parallel) * 100.0 + candidateLen
                    If score < bestScore Then
                        bestScore = score
                        bestCurve = dc
                    End If
                Catch
                End Try
            Next

            Return bestCurve

        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a sheet midpoint: MidPoint if available, otherwise the average of the end points,
    ''' and only when both fail, CenterPoint; Nothing when all three fail.
    ''' </summary>
    Private Function PobierzSrodekKrzywejNaArkuszu(curve As Inventor.DrawingCurve) As Inventor.Point2d

        Try

            If curve Is Nothing Then Return Nothing

            Try
                If curve.MidPoint IsNot Nothing Then Return curve.MidPoint
            Catch
            End Try

            Dim p1 As Inventor.Point2d = Nothing
            Dim p2 As Inventor.Point2d = Nothing

            If PobierzKonceKrzywejNaArkuszu(curve, p1, p2) Then
                Return _inventor.TransientGeometry.CreatePoint2d((p1.X + p2.X) / 2.0, (p1.Y + p2.Y) / 2.0)
            End If

            Try
                If curve.CenterPoint IsNot Nothing Then Return curve.CenterPoint
            Catch
            End Try

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Checks the COM type name of ModelGeometry, so curves backed by model edges or by other
    ''' sketch entities give Nothing.
    ''' </summary>
    Private Function PobierzSketchLineZDrawingCurve(curve As Inventor.DrawingCurve) As Inventor.SketchLine

        Try

            If curve Is Nothing Then Return Nothing

            Dim g As Object = curve.ModelGeometry
            If g Is Nothing Then Return Nothing

            If TypeName(g).Equals("SketchLine", StringComparison.OrdinalIgnoreCase) Then
                Return TryCast(g, Inventor.SketchLine)
            End If

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Searches the parent view for an ordinary straight edge running along the sheet image of a
    ''' direction lying in the plane with normal requiredNormal, scoring candidates by alignment,
    ''' distance from the projected faceCenter and length.
    ''' </summary>
    Private Function ZnajdzDrawingCurve2DWidokuDlaAux(parentView As Inventor.DrawingView, requiredNormal As Inventor.UnitVector, faceCenter As Inventor.Point, tg As Inventor.TransientGeometry) As Inventor.DrawingCurve

        Try

            If parentView Is Nothing OrElse requiredNormal Is Nothing OrElse faceCenter Is Nothing OrElse tg Is Nothing Then Return Nothing

            Dim viewDir As Inventor.UnitVector = PobierzKierunekPatrzeniaWidokuLocal(parentView)
            If viewDir Is Nothing Then Return Nothing

            ' Krzywa na arkuszu po rzucie płaszczyzny na widok powstaje z kierunku AUX:
            ' projVec = viewDir × requiredNormal.
            Dim projVec As Inventor.Vector = viewDir.AsVector().CrossProduct(requiredNormal.AsVector())
            ' The cross product is perpendicular to the viewing direction, so it lies parallel to
            ' the sheet, and perpendicular to requiredNormal, so it lies in the plane; when the
            ' two are parallel it is near zero and no edge can be chosen.
            If projVec Is Nothing OrElse projVec.Length < 0.000001 Then Return Nothing
            projVec.Normalize()

            ' Projecting faceCenter and faceCenter plus projVec gives the 2D direction, and
            ' p0sheet also serves as the reference point for candidate distances.
            Dim p0model As Inventor.Point = faceCenter
            Dim p1model As Inventor.Point = tg.CreatePoint(faceCenter.X + projVec.X, faceCenter.Y + projVec.Y, faceCenter.Z + projVec.Z)
            Dim p0sheet As Inventor.Point2d = parentView.ModelToSheetSpace(p0model)
            Dim p1sheet As Inventor.Point2d = parentView.ModelToSheetSpace(p1model)

            Dim dir2dX As Double = p1sheet.X - p0sheet.X
            Dim dir2dY As Double = p1sheet.Y - p0sheet.Y
            Dim dir2dLen As Double = Math.Sqrt(dir2dX * dir2dX + dir2dY * dir2dY)
            If dir2dLen < 0.000001 Then Return Nothing
            dir2dX /= dir2dLen : dir2dY /= dir2dLen

            Dim bestCurve As Inventor.DrawingCurve = Nothing
            Dim bestScore As Double = Double.MaxValue
            Dim bestLen As Double = 0.0
            Dim bestParallel As Double = 0.0
            Dim bestDist As Double = 0.0
            Dim candidates As Integer = 0

            For Each dc As Inventor.DrawingCurve In parentView.DrawingCurves()
                Try
                    If dc Is Nothing Then Continue For
                    ' Only straight segments that are not sketch lines are candidates.
                    If dc.ProjectedCurveType <> Inventor.Curve2dTypeEnum.kLineSegmentCurve2d Then Continue For
                    ' SketchLine jest obsługiwane dedykowaną ścieżką markera. Ta funkcja to fallback geometryczny.
                    If CzyDrawingCurveJestSketchLine(dc) Then Continue For

                    Dim p1 As Inventor.Point2d = Nothing
                    Dim p2 As Inventor.Point2d = Nothing
                    If Not PobierzKonceKrzywejNaArkuszu(dc, p1, p2) Then Continue For

                    Dim ex As Double = p2.X - p1.X
                    Dim ey As Double = p2.Y - p1.Y
                    Dim elen As Double = Math.Sqrt(ex * ex + ey * ey)
                    ' W przekroju odrzucamy krótkie krawędzie, poza nim tylko bardzo krótkie.
                    If TypeOf parentView Is Inventor.SectionDrawingView Then
                        If elen < 1.5 Then Continue For
                    Else
                        If elen < 0.25 Then Continue For
                    End If
                    ex /= elen : ey /= elen

                    Dim parallel As Double = Math.Abs(ex * dir2dX + ey * dir2dY)
                    ' 0.965 is stricter than the marker search and admits about 15 degrees of
                    ' deviation.
                    If parallel < 0.965 Then Continue For

                    Dim mx As Double = (p1.X + p2.X) / 2.0
                    Dim my As Double = (p1.Y + p2.Y) / 2.0
                    Dim dx As Double = mx - p0sheet.X
                    Dim dy As Double = my - p0sheet.Y
                    Dim dist As Double = Math.Sqrt(dx * dx + dy * dy)

                    ' candidates counts each segment that passed all filters and is used only in
                    ' the log.
                    candidates += 1

                    Dim lengthBonus As Double
                    If TypeOf parentView Is Inventor.SectionDrawingView Then
                        ' W przekrojach dłuższe krawędzie są wyraźnie premiowane.
                        lengthBonus = elen * 2.0
                    Else
                        lengthBonus = elen * 0.02
                    End If

                    ' Lower scores win: in a section view a length 10 edge at distance 3 scores 3
                    ' − 20 = −17 and beats a length 2 edge at distance 1 (1 − 4 = −3); outside
                    ' sections the bonuses are 0.2 and 0.04, giving 2.8 and 0.96, so the nearer
                    ' edge wins.
                    Dim score As Double = (1.0 - parallel) * 1000.0 + dist - lengthBonus
                    If score < bestScore Then
                        bestScore = score
                        bestCurve = dc
                        bestLen = elen
                        bestParallel = parallel
                        bestDist = dist
                    End If
                Catch
                End Try
            Next

            ' End points are read again only to enrich the log line; the returned curve does not
            ' depend on them.
            If bestCurve IsNot Nothing Then
                Dim p1best As Inventor.Point2d = Nothing
                Dim p2best As Inventor.Point2d = Nothing
                Dim ptxt As String = ""

                If PobierzKonceKrzywejNaArkuszu(bestCurve, p1best, p2best) Then
                    ptxt = " | start=(" & F4(p1best.X) & ", " & F4(p1best.Y) & ") | end=(" & F4(p2best.X) & ", " & F4(p2best.Y) & ")"
                End If

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX EDGE FALLBACK 2D | parent=" & parentView.Name & " | candidates=" & candidates.ToString() & " | len=" & Math.Round(bestLen, 3).ToString(CultureInfo.InvariantCulture) & " | parallel=" & Math.Round(bestParallel, 3).ToString(CultureInfo.InvariantCulture) & " | dist=" & Math.Round(bestDist, 3).ToString(CultureInfo.InvariantCulture) & ptxt)
            Else
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX EDGE FALLBACK 2D FAIL | parent=" & parentView.Name & " | candidates=" & candidates.ToString())
            End If

            Return bestCurve

        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX EDGE FALLBACK 2D ERROR | parent=" & If(parentView Is Nothing, "NULL", parentView.Name) & " | " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Moves each relocated section view to the centre of its cell: map keys are view names and
    ''' values are cell keys into srodkiKomorek; blank names, unknown cells or views not found on
    ''' _oSheet are skipped.
    ''' </summary>
    Private Sub PrzesunPrzeniesionePrzekrojeNaPozycje(srodkiKomorek As Dictionary(Of String, Point2d))

        If srodkiKomorek Is Nothing Then
            Exit Sub
        End If

        For Each komorka In _komorkiPrzeniesionychPrzekrojow

            If String.IsNullOrWhiteSpace(komorka.Key) Then
                Continue For
            End If
            If String.IsNullOrWhiteSpace(komorka.Value) Then
                Continue For
            End If
            If Not srodkiKomorek.ContainsKey(komorka.Value) Then
                Continue For
            End If

            Dim widok As DrawingView =
                ZnajdzWidokPoNazwie(_oSheet, komorka.Key)

            If widok Is Nothing Then
                Continue For
            End If

            Try
                ' PrzerwijWyrownanieWidoku is called before Position is set; a failure for one
                ' view is logged and the loop continues with the next.
                PrzerwijWyrownanieWidoku(widok)
                widok.Position = srodkiKomorek(komorka.Value)
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("SECTION MOVE OK | view=" & komorka.Key & " | cell=" & komorka.Value)
            Catch ex As Exception
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("SECTION MOVE FAIL | view=" & komorka.Key & " | " & ex.Message)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Lists each relocated section view found on _oSheet as (view name, cell key, width, height),
    ''' with the size divided by the view scale so it is given at scale 1.
    ''' </summary>
    Public Function PobierzGabarytyPrzeniesionychPrzekrojowBezSkali() As List(Of Tuple(Of String, String, Double, Double))

        Dim wynik As New List(Of Tuple(Of String, String, Double, Double))

        Try

            For Each komorka In _komorkiPrzeniesionychPrzekrojow

                Try

                    Dim widok As Inventor.DrawingView =
                        ZnajdzWidokPoNazwie(_oSheet, komorka.Key)

                    If widok Is Nothing Then Continue For

                    Dim skala As Double = 1.0
                    Try
                        skala = widok.Scale
                    Catch
                        skala = 1.0
                    End Try
                    ' A scale that cannot be read or is not positive is treated as 1, which also
                    ' guards the division; a 6 by 4 view at scale 0.5 gives 12 by 8.
                    If skala <= 0 Then skala = 1.0

                    Dim szerokoscBezSkali As Double = widok.Width / skala
                    Dim wysokoscBezSkali As Double = widok.Height / skala
                    ' Views with a non-positive size are left out, and an error on one entry skips
                    ' only that entry, so the list may be shorter than the map or empty.
                    If szerokoscBezSkali <= 0 OrElse wysokoscBezSkali <= 0 Then Continue For

                    ' Nazwa widoku -> komórka.
                    wynik.Add(New Tuple(Of String, String, Double, Double)(widok.Name, komorka.Value, szerokoscBezSkali, wysokoscBezSkali))

                Catch
                End Try
            Next

        Catch
        End Try

        Return wynik

    End Function

End Class
