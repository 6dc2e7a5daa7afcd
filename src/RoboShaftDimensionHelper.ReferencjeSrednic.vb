' Builds diameter references for a shaft from the circular (end-on) drawing view, then uses them
' to set the dimension kind of each side-view segment. PobierzReferencjeSrednicZWidokuKolowego
' fits a circle to every circular curve through PobierzPewnaReferencjeSrednicyZKrzywejKolowej.
' That function uses the range box for full circles and three points for arcs. It then attaches
' matching thread candidates and merges references of nearly equal size. KlasyfikujSegmentyWalka
' takes that list and the chord-distance references, and for each segment picks Thread, Diameter,
' a chord kind or Unreliable. Sheet lengths become millimetres as length / scale * 10, with a
' non-positive scale treated as 1.
Imports Inventor

Partial Module RoboShaftDimensionHelper

    ' ============================================================
    ' NOWY MODELOWY SCIEZKA WIAROGODNYCH SREDNIC
    '
    ' Zasada:
    ' - nie skanujemy zarysu wzrokiem
    ' - biore pewna referencje srednicy z widoku kolowego
    ' - uzywam jej jako kotwicy prawdy
    ' ============================================================

    Private Function PobierzReferencjeSrednicZWidokuKolowego(sheet As Sheet, viewKolowy As DrawingView, skala As Double, tol As Double, enableLog As Boolean) As List(Of ShaftDiameterReference)
        ' Returned empty from every early exit, so callers get an empty list, never Nothing.
        Dim result As New List(Of ShaftDiameterReference)
        Dim tg As TransientGeometry = Nothing

        ' TransientGeometry is reached through the drawing document's parent application; any
        ' exception here leaves tg as Nothing and the function returns early.
        Try
            Dim drawDoc As DrawingDocument = TryCast(sheet.Parent, DrawingDocument)
            If drawDoc IsNot Nothing Then
                tg = drawDoc.Parent.TransientGeometry
            End If
        Catch
        End Try

        If tg Is Nothing Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIA REF FAIL | no TransientGeometry")
            Return result
        End If

        If sheet Is Nothing OrElse viewKolowy Is Nothing Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIA REF | no circular view - legacy mode")
            Return result
        End If

        Dim refs As New List(Of ShaftDiameterReference)()

        ' A failure on one curve is swallowed so the remaining curves are still examined; thread
        ' curves are skipped here and only attached later as candidates.
        For Each curve As DrawingCurve In viewKolowy.DrawingCurves(System.Reflection.Missing.Value)
            Try
                If curve Is Nothing Then Continue For
                If CzyKrzywaGwintu(curve) Then Continue For

                Dim shaftRef As ShaftDiameterReference = PobierzPewnaReferencjeSrednicyZKrzywejKolowej(curve, tg, skala, tol)
                If shaftRef Is Nothing Then Continue For

                refs.Add(shaftRef)

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIA REF RAW | diaMm=" & F(shaftRef.DiameterMm) & " | diaSheet=" & F(shaftRef.DiameterOnSheet) & " | source=" & shaftRef.SourceText)
            Catch
            End Try
        Next

        If refs.Count = 0 Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIA REF | circular view has no reliable circular refs")
            Return result
        End If

        ' The merge tolerance scales with the largest circle: for tol 0.01 and a largest sheet
        ' diameter of 4.0 it is Max(0.05, 0.04) = 0.05.
        Dim mainRef As ShaftDiameterReference = refs.OrderByDescending(Function(r) r.DiameterOnSheet).First()
        Dim mainDiaSheetTol As Double = Math.Max(tol * 5.0, mainRef.DiameterOnSheet * 0.01)

        ' Largest-first order matters to the merge below, because the first reference of a size
        ' group stays in the result unless a threaded one replaces it.
        refs = refs.
            OrderByDescending(Function(r) r.DiameterOnSheet).
            ToList()

        ' laczymy referencje z widoku kolowego z kandydatami gwintow.
        Dim threadCandidates As List(Of ThreadCurveCandidate) = PobierzGwintyZWidoku(sheet, viewKolowy)

        ' Threads are attached before merging so that the merge can prefer a threaded reference
        ' over an unthreaded one of the same size.
        For Each shaftRef As ShaftDiameterReference In refs
            shaftRef.ThreadCandidate = ZnajdzGwintDlaReferencjiSrednicy(shaftRef, threadCandidates, tol)
        Next

        For Each shaftRef As ShaftDiameterReference In refs
            ' Each result entry stands for one diameter group; a later reference within
            ' mainDiaSheetTol of an existing entry is dropped, or swapped in only when it has a
            ' thread and the kept one does not.
            Dim sameDiaRef As ShaftDiameterReference = result.FirstOrDefault(Function(r) Math.Abs(r.DiameterOnSheet - shaftRef.DiameterOnSheet) <= mainDiaSheetTol)

            If sameDiaRef Is Nothing Then
                result.Add(shaftRef)
            ElseIf shaftRef.HasThread AndAlso Not sameDiaRef.HasThread Then
                result.Remove(sameDiaRef)
                result.Add(shaftRef)
            End If
        Next

        ' Only logs the final references, largest millimetre diameter first; the returned list
        ' keeps its merge order.
        For Each shaftRef As ShaftDiameterReference In result.OrderByDescending(Function(x) x.DiameterMm)
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIA REF USE | diaMm=" & F(shaftRef.DiameterMm) & " | diaSheet=" & F(shaftRef.DiameterOnSheet) & " | source=" & shaftRef.SourceText & If(shaftRef.HasThread, " | thread=" & shaftRef.ThreadCandidate.Text, ""))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing unless the curve projects as a circle or circular arc whose fitted radius
    ''' exceeds 3 * tol. The sourceText records which fit was used.
    ''' </summary>
    Private Function PobierzPewnaReferencjeSrednicyZKrzywejKolowej(curve As DrawingCurve, tg As TransientGeometry, skala As Double, tol As Double) As ShaftDiameterReference
        If curve Is Nothing OrElse tg Is Nothing Then Return Nothing

        Dim curveType As Curve2dTypeEnum
        Try
            curveType = curve.ProjectedCurveType
        Catch
            Return Nothing
        End Try

        Dim isFullCircle As Boolean = (curveType = Curve2dTypeEnum.kCircleCurve2d)
        Dim isArc As Boolean = (curveType = Curve2dTypeEnum.kCircularArcCurve2d)

        If Not isFullCircle AndAlso Not isArc Then Return Nothing

        Dim circleCenter As Point2d = Nothing
        Dim circleRadius As Double = 0.0
        Dim sourceText As String = ""

        If isFullCircle Then
            If Not PobierzOkragZRangeBoxPelnegoOkregu(curve, tg, circleCenter, circleRadius, tol) Then Return Nothing
            sourceText = "full circle rangebox checked"
        Else
            If Not PobierzOkragZLuku3Punkty(curve, tg, circleCenter, circleRadius, tol) Then Return Nothing
            sourceText = "arc 3pt"
        End If

        ' Repeats the radius floor of the fitting helpers so that neither fit path can produce a
        ' near-point circle.
        If circleCenter Is Nothing OrElse circleRadius <= tol * 3.0 Then Return Nothing

        Dim scl As Double = If(skala > 0, skala, 1.0)

        ' Example: a fitted radius of 1.25 at scale 0.5 gives DiameterOnSheet 2.5 and DiameterMm
        ' 2.5 / 0.5 * 10 = 50. IsReliableArc is set only for arcs.
        Return New ShaftDiameterReference With {
            .Curve = curve,
            .Center = circleCenter,
            .DiameterOnSheet = circleRadius * 2.0,
            .DiameterMm = circleRadius * 2.0 / scl * 10.0,
            .IsFullCircle = isFullCircle,
            .IsReliableArc = isArc,
            .SourceText = sourceText
        }
    End Function

    ''' <summary>
    ''' Takes the centre and radius from the curve's 2D bounding box. The box must be larger than 5
    ''' * tol and close to square.
    ''' </summary>
    Private Function PobierzOkragZRangeBoxPelnegoOkregu(curve As DrawingCurve, tg As TransientGeometry, ByRef center As Point2d, ByRef radius As Double, tol As Double) As Boolean
        Try
            Dim rangeBox As Box2d = curve.Evaluator2D.RangeBox
            Dim dx As Double = Math.Abs(rangeBox.MaxPoint.X - rangeBox.MinPoint.X)
            Dim dy As Double = Math.Abs(rangeBox.MaxPoint.Y - rangeBox.MinPoint.Y)
            Dim maxDim As Double = Math.Max(dx, dy)

            If maxDim <= tol * 5.0 Then Return False
            ' Squareness check: for dx 2.0, dy 2.02 and tol 0.01 the difference 0.02 is within
            ' Max(0.05, 0.0606), so the curve is accepted.
            If Math.Abs(dx - dy) > Math.Max(tol * 5.0, maxDim * 0.03) Then Return False

            center = tg.CreatePoint2d(
                (rangeBox.MinPoint.X + rangeBox.MaxPoint.X) / 2.0,
                (rangeBox.MinPoint.Y + rangeBox.MaxPoint.Y) / 2.0
            )
            ' Averages the two half-extents, so the example above gives radius (2.0 + 2.02) / 4 =
            ' 1.005.
            radius = (dx + dy) / 4.0

            Return radius > tol * 3.0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the arc's start, mid and end points, which lie on the same circle, so their
    ''' circumcircle is the arc's circle.
    ''' </summary>
    Private Function PobierzOkragZLuku3Punkty(curve As DrawingCurve, tg As TransientGeometry, ByRef center As Point2d, ByRef radius As Double, tol As Double) As Boolean
        Try
            Dim p1 As Point2d = curve.StartPoint
            Dim p2 As Point2d = curve.MidPoint
            Dim p3 As Point2d = curve.EndPoint

            If p1 Is Nothing OrElse p2 Is Nothing OrElse p3 Is Nothing Then Return False

            Return WyznaczOkragZ3Punktow(p1, p2, p3, tg, center, radius, tol)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Computes the circumcircle of three points with the determinant formula. It returns False for
    ''' near-collinear points or a radius not above 3 * tol.
    ''' </summary>
    Private Function WyznaczOkragZ3Punktow(p1 As Point2d, p2 As Point2d, p3 As Point2d, tg As TransientGeometry, ByRef center As Point2d, ByRef radius As Double, tol As Double) As Boolean
        Try
            Dim ax As Double = p1.X
            Dim ay As Double = p1.Y
            Dim bx As Double = p2.X
            Dim bY As Double = p2.Y
            Dim cx As Double = p3.X
            Dim cy As Double = p3.Y

            ' d is twice the signed area of the triangle p1 p2 p3; it goes to zero when the points
            ' are collinear.
            Dim d As Double = 2.0 * (ax * (bY - cy) + bx * (cy - ay) + cx * (ay - bY))
            ' The floor Max(1e-7, tol * 0.001) prevents dividing by a tiny d, which would put the
            ' centre far away with a huge radius.
            If Math.Abs(d) <= Math.Max(0.0000001, tol * 0.001) Then Return False

            Dim ux As Double = ((ax * ax + ay * ay) * (bY - cy) + (bx * bx + bY * bY) * (cy - ay) + (cx * cx + cy * cy) * (ay - bY)) / d
            Dim uY As Double = ((ax * ax + ay * ay) * (cx - bx) + (bx * bx + bY * bY) * (ax - cx) + (cx * cx + cy * cy) * (bx - ax)) / d

            center = tg.CreatePoint2d(ux, uY)
            ' Any of the three points would give the same radius; p1 is used.
            radius = RoboDimensionGeometryHelper.Dystans2d(center, p1)

            Return radius > tol * 3.0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Among candidates that RoboThreadDimensionHelper.ThreadMatchesDiameterRef accepts, picks the
    ''' one with the smallest DiameterDistance. Nothing means no thread for this reference.
    ''' </summary>
    Private Function ZnajdzGwintDlaReferencjiSrednicy(ref As ShaftDiameterReference, threadCandidates As List(Of ThreadCurveCandidate), tol As Double) As ThreadCurveCandidate
        If ref Is Nothing OrElse threadCandidates Is Nothing Then Return Nothing

        Return threadCandidates.
            Where(Function(t) t IsNot Nothing AndAlso
                       RoboThreadDimensionHelper.ThreadMatchesDiameterRef(t, ref, tol)).
            OrderBy(Function(t) t.DiameterDistance).
            FirstOrDefault()
    End Function

    ''' <summary>
    ''' Sets Kind and the related references on each segment in place. It expects refs to come from
    ''' PobierzReferencjeSrednicZWidokuKolowego. Null lists are treated as empty.
    ''' </summary>
    Private Sub KlasyfikujSegmentyWalka(segments As List(Of ShaftSegment),
                                        refs As List(Of ShaftDiameterReference),
                                        chordDistanceRefs As List(Of ShaftChordDistanceReference),
                                        maWidokKolowy As Boolean,
                                        skala As Double,
                                        tol As Double,
                                        enableLog As Boolean)
        If segments Is Nothing Then Return
        If refs Is Nothing Then refs = New List(Of ShaftDiameterReference)()
        If chordDistanceRefs Is Nothing Then chordDistanceRefs = New List(Of ShaftChordDistanceReference)()

        Dim scl As Double = If(skala > 0, skala, 1.0)

        For Each segment As ShaftSegment In segments
            Dim diaMm As Double = segment.DiameterOnSheet / scl * 10.0

            ' A segment already flagged as threaded stays Thread and only gets the nearest
            ' diameter reference attached.
            If segment.HasThread Then
                segment.Kind = ShaftSegmentDimensionKind.Thread
                segment.DiameterReference = ZnajdzNajblizszaReferencjeSrednicy(diaMm, refs)
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND | Thread | diaMm=" & F(diaMm) & " | text=" & segment.ThreadCandidate.Text)
            Else
                Dim chordDistanceRef As ShaftChordDistanceReference = ZnajdzRozstawPlaskiDlaSegmentu(diaMm, chordDistanceRefs)
                ' The closest reference whose millimetre diameter is within tol * 6 of the
                ' segment's counts as an exact circular match.
                Dim arcRef As ShaftDiameterReference = refs.
                    Where(Function(r) Math.Abs(r.DiameterMm - diaMm) <= tol * 6.0).
                    OrderBy(Function(r) Math.Abs(r.DiameterMm - diaMm)).
                    FirstOrDefault()

                If arcRef IsNot Nothing Then

                    ' An exact arc match is overridden by chord spacing only when
                    ' CzyExactRefToPodejrzanyLukOdPlaskiegoZarysu treats that arc as coming from a
                    ' flat cut on a larger round.
                    If chordDistanceRef IsNot Nothing AndAlso CzyExactRefToPodejrzanyLukOdPlaskiegoZarysu(arcRef, refs, diaMm) Then
                        Dim chordKind As ShaftSegmentDimensionKind = RodzajSegmentuZRozstawuCieciw(chordDistanceRef)
                        segment.Kind = chordKind
                        segment.ChordDistanceReference = chordDistanceRef
                        Dim trueChordDiameterRef As ShaftDiameterReference = Nothing
                        If chordKind = ShaftSegmentDimensionKind.ChordDistance Then
                            trueChordDiameterRef = ZnajdzSredniceDlaRozstawuCieciw(chordDistanceRef, chordDistanceRefs, refs)
                            chordDistanceRef.DiameterReference = trueChordDiameterRef
                        End If
                        ' When no true diameter was found for the chord spacing, or the kind is
                        ' not ChordDistance, the matched arc reference stays attached.
                        segment.DiameterReference = If(trueChordDiameterRef, arcRef)
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND | " & segment.Kind.ToString() & " exact arc + chord spacing | sideMm=" & F(diaMm) & " | arcRefMm=" & F(arcRef.DiameterMm) & " | chordMm=" & F(chordDistanceRef.SpacingMm) & " | pairs=" & chordDistanceRef.PairCount.ToString() & " | prefix=" & chordDistanceRef.SymbolPrefix & If(trueChordDiameterRef Is Nothing, "", " | trueDiaMm=" & F(trueChordDiameterRef.DiameterMm)))
                    Else
                        ' A plain exact match takes its kind and thread candidate from the
                        ' reference itself.
                        segment.Kind = If(arcRef.HasThread, ShaftSegmentDimensionKind.Thread, ShaftSegmentDimensionKind.Diameter)
                        segment.DiameterReference = arcRef
                        If arcRef.HasThread Then segment.ThreadCandidate = arcRef.ThreadCandidate
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND | " & segment.Kind.ToString() & " | diaMm=" & F(diaMm) & " | refMm=" & F(arcRef.DiameterMm))
                    End If
                Else
                    ' Without an arc match, chord spacing alone decides the kind. The diameter
                    ' reference may stay Nothing here.
                    If chordDistanceRef IsNot Nothing Then
                        Dim chordKind As ShaftSegmentDimensionKind = RodzajSegmentuZRozstawuCieciw(chordDistanceRef)
                        segment.Kind = chordKind
                        segment.ChordDistanceReference = chordDistanceRef
                        Dim chordDiameterRef As ShaftDiameterReference = Nothing
                        If chordKind = ShaftSegmentDimensionKind.ChordDistance Then
                            chordDiameterRef = ZnajdzSredniceDlaRozstawuCieciw(chordDistanceRef, chordDistanceRefs, refs)
                            chordDistanceRef.DiameterReference = chordDiameterRef
                        End If
                        segment.DiameterReference = chordDiameterRef
                        If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND | " & segment.Kind.ToString() & " | sideMm=" & F(diaMm) & " | chordMm=" & F(chordDistanceRef.SpacingMm) & " | pairs=" & chordDistanceRef.PairCount.ToString() & " | prefix=" & chordDistanceRef.SymbolPrefix & If(chordDiameterRef Is Nothing, "", " | trueDiaMm=" & F(chordDiameterRef.DiameterMm)))
                    Else
                        ' A looser match on sheet size, Max(tol * 6, 3.5 % of the reference), only
                        ' marks the segment Unreliable and points it at the nearby true diameter.
                        Dim nearbyRef As ShaftDiameterReference = refs.
                            Where(Function(r) Math.Abs(r.DiameterOnSheet - segment.DiameterOnSheet) <= Math.Max(tol * 6.0, r.DiameterOnSheet * 0.035)).
                            OrderBy(Function(r) Math.Abs(r.DiameterOnSheet - segment.DiameterOnSheet)).
                            FirstOrDefault()

                        If nearbyRef IsNot Nothing Then
                            segment.Kind = ShaftSegmentDimensionKind.Unreliable
                            segment.DiameterReference = nearbyRef
                            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND | Unreliable | sideDiaMm=" & F(diaMm) & " | nearestTrueDiaMm=" & F(nearbyRef.DiameterMm))
                        Else
                            ' A segment noticeably narrower than some round is read as a flat or
                            ' chord cut of the next larger unthreaded diameter.
                            Dim largerArcRef As ShaftDiameterReference = ZnajdzWiekszaSredniceDlaCieciwy(diaMm, refs)

                            If largerArcRef IsNot Nothing Then
                                segment.Kind = ShaftSegmentDimensionKind.Unreliable
                                segment.DiameterReference = largerArcRef
                                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND | Unreliable chord/flat cut | sideDiaMm=" & F(diaMm) & " | trueDiaMm=" & F(largerArcRef.DiameterMm))
                            ElseIf maWidokKolowy AndAlso (refs.Count > 0 OrElse chordDistanceRefs.Count > 0) Then
                                segment.Kind = ShaftSegmentDimensionKind.Unreliable
                                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND | Unreliable no circular/chord confirmation | sideMm=" & F(diaMm))
                            Else
                                ' Falls back to Diameter only when there is no circular view, or
                                ' that view gave neither diameter nor chord references.
                                segment.Kind = ShaftSegmentDimensionKind.Diameter
                                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "SEG KIND LEGACY | kind=Diameter | x=" & F(segment.X1) & ".." & F(segment.X2) & " | diaMm=" & F(diaMm))
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unthreaded three-point arc counts as suspect when its diameter is within Max(0.8, 12 %)
    ''' of the segment's and some other unthreaded reference is over 1.2 times the segment. Example:
    ''' segment 30 mm, arc 30.5 mm and another reference of 40 mm (above 36) gives True.
    ''' </summary>
    Private Function CzyExactRefToPodejrzanyLukOdPlaskiegoZarysu(exactRef As ShaftDiameterReference, refs As List(Of ShaftDiameterReference), segDiaMm As Double) As Boolean
        If exactRef Is Nothing Then Return False
        If exactRef.HasThread Then Return False
        If exactRef.IsFullCircle Then Return False
        If Not exactRef.IsReliableArc Then Return False
        ' With no list to compare against, a qualifying arc is treated as suspect.
        If refs Is Nothing Then Return True

        Return refs.Any(Function(r)
                            If r Is Nothing OrElse r Is exactRef Then Return False
                            If r.HasThread Then Return False

                            Dim refMm As Double = r.DiameterMm
                            If refMm <= segDiaMm * 1.2 Then Return False

                            Return Math.Abs(exactRef.DiameterMm - segDiaMm) <= Math.Max(0.8, segDiaMm * 0.12)
                        End Function)
    End Function

    ''' <summary>
    ''' Returns the smallest unthreaded reference more than 5 % above the side size. Example: side
    ''' 20 mm with references 21, 25 and 40 gives 25, because 21 is not above 21.0.
    ''' </summary>
    Private Function ZnajdzWiekszaSredniceDlaCieciwy(sideSizeMm As Double, refs As List(Of ShaftDiameterReference)) As ShaftDiameterReference
        If refs Is Nothing OrElse refs.Count = 0 Then Return Nothing
        If sideSizeMm <= 0 Then Return Nothing

        Return refs.
            Where(Function(r)
                      If r Is Nothing Then Return False
                      If r.HasThread Then Return False
                      Return r.DiameterMm > sideSizeMm * 1.05
                  End Function).
            OrderBy(Function(r) r.DiameterMm).
            FirstOrDefault()
    End Function

End Module
