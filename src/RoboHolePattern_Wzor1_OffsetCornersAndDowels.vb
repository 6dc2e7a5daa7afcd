' Drills a pattern of screw holes, with optional dowel holes, on a planar face of an Inventor
' part. ExecuteLinear projects four straight edges into a new sketch and shifts each one toward
' the outline's centroid by the offset. It intersects those shifted lines into four corner points
' and draws a construction quadrilateral that is parametrically tied to the edges. ExecuteCircle
' places four points at 0/90/180/270 degrees on a circle offset from a projected circular edge,
' plus two dowel points at 45/225 degrees. Both methods read the settings first, then hand the
' internal and external point collections to MakeHoles, which calls the executor. Only after that
' are the sketch solved and the document updated.
Imports System.Globalization

Public Class RoboHolePattern_Wzor1_OffsetCornersAndDowels
    ' Prywatne zmienne no dostępu do aplikacji invnetor oraz obszaru narzędziowego
    Protected ReadOnly _inv As Inventor.Application
    ''' <summary>
    ''' Performs the actual hole features. Each Execute method refuses to run while this is Nothing.
    ''' </summary>
    Private ReadOnly _exec As IRoboHoleExecutor
    ''' <summary>
    ''' Cached in the constructor from invApp, so invApp must not be Nothing when the object is
    ''' built.
    ''' </summary>
    Protected ReadOnly _tg As Inventor.TransientGeometry

    ''' <summary>
    ''' Distance in database units of the two probe points on either side of a border line's
    ''' midpoint; comparing their distances to the centroid tells which side is inward.
    ''' </summary>
    Private Const EPS_SIDE As Double = 0.01 ' bezpieczny oversize tnących
    ''' <summary>
    ''' Tolerance for treating two intersection points as the same corner. It is also the smallest
    ''' inner radius accepted before the circle pattern switches to an outward offset.
    ''' </summary>
    Private Const PT_TOL As Double = 0.000001

    ''' <summary>
    ''' The executor may be Nothing here; the Execute methods check it and report an error instead.
    ''' </summary>
    Public Sub New(invApp As Inventor.Application, executor As IRoboHoleExecutor)
        _inv = invApp
        _exec = executor
        _tg = invApp.TransientGeometry
    End Sub

    ''' <summary>
    ''' Called from ReadHoleSettings with the family string already trimmed and upper-cased.
    ''' </summary>
    Private Shared Function ResolveFastHoleExecutionMode(family As String) As RoboHoleFastHoleExecutionMode
        Return RoboHoleFastHoleExecutionModeResolver.FromLegacyFastenerFamily(family)
    End Function

    ' ============================================================
    '  WZÓR 1 – LINEAR
    ' ============================================================
    Public Sub ExecuteLinear(
    targetDef As Inventor.PartComponentDefinition,
    faceProxy As Inventor.FaceProxy,
    wz As WzSettings,
    prm As RoboHolePatternParams,
    e1 As Inventor.EdgeProxy,
    e2 As Inventor.EdgeProxy,
    e3 As Inventor.EdgeProxy,
    e4 As Inventor.EdgeProxy
)
        ' The four edges may arrive in any order, because the corners are recomputed from
        ' intersections and then sorted. Every exception below, including invalid casts and API
        ' failures, ends in ReportError rather than reaching the caller.
        Try
            If targetDef Is Nothing OrElse faceProxy Is Nothing Then
                Throw New Exception("WZOR1: targetDef/faceProxy = Nothing.")
            End If

            If e1 Is Nothing OrElse e2 Is Nothing OrElse e3 Is Nothing OrElse e4 Is Nothing Then
                Throw New Exception("WZOR1: e1-e4 = Nothing.")
            End If

            If _exec Is Nothing Then
                Throw New Exception("WZOR1: brak executor (IRoboHoleExecutor).")
            End If

            ' A missing parameter object falls back to defaults, so the offset expression below
            ' gets its own fallback value.
            If prm Is Nothing Then prm = New RoboHolePatternParams()

            ' The cast throws when the component's document is not a part document; the outer
            ' Catch reports it.
            Dim doc As Inventor.PartDocument = CType(targetDef.Document, Inventor.PartDocument)
            Dim uom As Inventor.UnitsOfMeasure = doc.UnitsOfMeasure
            Dim ts As Inventor.TransientObjects = _inv.TransientObjects

            ' The checks run on the native face and edges, because EdgeBelongsToFace compares
            ' InternalName values of native faces.
            Dim face As Inventor.Face = faceProxy.NativeObject
            If Not IsPlanarFace(face) Then
                Throw New Exception("WZOR1: wymagana płaska płaszczyzna (Planar Face).")
            End If

            Dim offsetExpr As String = NzStr(prm.OffsetExpr, "10 mm")
            ' GetValueFromExpression returns database length units (centimetres), so "10 mm"
            ' yields 1.0. Zero and negative offsets are rejected.
            Dim offsetVal As Double = CDbl(uom.GetValueFromExpression(offsetExpr, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))
            If offsetVal <= 0 Then
                Throw New Exception("WZOR1: offset musi być > 0.")
            End If

            ' Settings are read before the sketch exists, so an invalid depth aborts without
            ' leaving a sketch in the part.
            Dim hs As PatternHoleSettings = ReadHoleSettings(uom, wz, prm, "WZOR1")
            Dim useDowels As Boolean = hs.UseDowels

            Dim allEdges() As Inventor.Edge = {e1.NativeObject, e2.NativeObject, e3.NativeObject, e4.NativeObject}

            ' All four edges are validated before anything is created, so a single bad edge leaves
            ' the part untouched.
            For Each ed In allEdges
                If Not EdgeBelongsToFace(ed, face) Then
                    Throw New Exception("WZOR1: wybrana krawędź nie należy do wybranej płaszczyzny.")
                End If
                If Not IsLinearEdge(ed) Then
                    Throw New Exception("WZOR1 (LINEAR): wymagane krawędzie proste (Line/LineSegment).")
                End If
            Next

            Dim sk As Inventor.PlanarSketch = targetDef.Sketches.Add(face, False)

            Dim borderLines As New List(Of Inventor.SketchLine)
            For Each ed In allEdges
                borderLines.Add(ProjectConstructionLine(sk, ed, "WZOR1"))
            Next

            ' The centroid of the border endpoints decides the inward side of each line. The
            ' extension makes every offset line long enough to cross its neighbours.
            Dim centroid As Inventor.Point2d = ComputeCentroid(borderLines)
            Dim extension As Double = ComputeExtension(borderLines, offsetVal)

            Dim offsetLines As New List(Of Inventor.SketchLine)
            For Each bl In borderLines
                Dim p1 = bl.StartSketchPoint.Geometry
                Dim p2 = bl.EndSketchPoint.Geometry

                Dim dir = _tg.CreateVector2d(p2.X - p1.X, p2.Y - p1.Y)
                dir.Normalize()

                ' nrm is the line direction rotated 90 degrees counter-clockwise; which side it
                ' points to depends on the edge's start/end order, hence the probe test below.
                Dim nrm = _tg.CreateVector2d(-dir.Y, dir.X)
                nrm.Normalize()

                Dim midB = _tg.CreatePoint2d((p1.X + p2.X) / 2.0, (p1.Y + p2.Y) / 2.0)
                Dim pt1 = _tg.CreatePoint2d(midB.X + nrm.X * EPS_SIDE, midB.Y + nrm.Y * EPS_SIDE)
                Dim pt2 = _tg.CreatePoint2d(midB.X - nrm.X * EPS_SIDE, midB.Y - nrm.Y * EPS_SIDE)

                Dim d1 = Distance(pt1, centroid)
                Dim d2 = Distance(pt2, centroid)

                Dim nDirOut = _tg.CreateVector2d(nrm.X, nrm.Y)
                ' nDirOut is flipped when the first probe is farther from the centroid, so it
                ' always points to the side nearer the centroid. Example: border (0,0)-(10,0) with
                ' centroid (5,5) gives nrm=(0,1), probes (5,0.01) at about 4.99 and (5,-0.01) at
                ' about 5.01, so no flip and the shift goes upward.
                If d1 > d2 Then
                    nDirOut.ScaleBy(-1)
                End If

                ' Each endpoint is moved by offsetVal along nDirOut and pushed outward along the
                ' line by extension. This lets adjacent offset lines intersect even when the
                ' projected edges are short or do not meet.
                Dim startOff = _tg.CreatePoint2d(p1.X + nDirOut.X * offsetVal - dir.X * extension, p1.Y + nDirOut.Y * offsetVal - dir.Y * extension)
                Dim endOff = _tg.CreatePoint2d(p2.X + nDirOut.X * offsetVal + dir.X * extension, p2.Y + nDirOut.Y * offsetVal + dir.Y * extension)

                Dim offLine = sk.SketchLines.AddByTwoPoints(startOff, endOff)
                offLine.Construction = True
                offsetLines.Add(offLine)
            Next

            If offsetLines.Count <> 4 Then
                Throw New Exception("WZOR1: oczekiwano 4 offsetowych linii.")
            End If

            ' The four offset lines are split into two roughly parallel pairs, and each line of
            ' one pair is intersected with each line of the other.
            Dim geomCorners As List(Of Inventor.Point2d) = ComputeCornersFrom4OffsetLines(offsetLines)
            ' Clockwise order around the mean point lets consecutive corners form the sides of the
            ' quadrilateral.
            Dim orderedGeom As List(Of Inventor.Point2d) = OrderClockwise_NoLinq(geomCorners)

            Dim cornerPts As New List(Of Inventor.SketchPoint)
            For Each gp In orderedGeom
                ' These points later become the screw-hole centres; they are independent of the
                ' offset lines, so deleting those lines does not remove them.
                cornerPts.Add(sk.SketchPoints.Add(gp, False))
            Next

            Dim offsetCornerLines As New List(Of Inventor.SketchLine)
            For i = 0 To 3
                Dim np1 As Inventor.SketchPoint = cornerPts(i)
                ' Mod 4 closes the loop, so the fourth side runs from the last corner back to the
                ' first.
                Dim np2 As Inventor.SketchPoint = cornerPts(((i + 1) Mod 4))

                Dim l = sk.SketchLines.AddByTwoPoints(np1, np2)
                l.Construction = True
                offsetCornerLines.Add(l)
            Next

            ' Each quadrilateral side is made parallel to its best-matching projected edge and
            ' given an offset dimension, so it follows the part edges. A side with no projected
            ' edge within about 11 degrees (|dot| ≥ 0.98) is left unconstrained.
            For Each bl In offsetCornerLines
                Dim baseLine As Inventor.SketchLine = FindBestBaseLineForBorder(borderLines, bl)
                If baseLine Is Nothing Then Continue For

                sk.GeometricConstraints.AddParallel(bl, baseLine, True, True)

                Dim midB As Inventor.Point2d = MidPointOfLine(bl)
                Dim nBase As Inventor.Vector2d = NormalOfLine(baseLine)

                ' The two placement points lie 0.6 × offset on either side of the side's midpoint.
                ' TryAddOffsetDim uses the second only if the first is rejected.
                Dim offsetDimLength As Double = offsetVal * 0.6
                Dim dimPt1 = _tg.CreatePoint2d(midB.X + nBase.X * offsetDimLength, midB.Y + nBase.Y * offsetDimLength)
                Dim dimPt2 = _tg.CreatePoint2d(midB.X - nBase.X * offsetDimLength, midB.Y - nBase.Y * offsetDimLength)

                Dim odc = TryAddOffsetDim(sk, baseLine, bl, dimPt1, dimPt2)
                If odc IsNot Nothing Then
                    ' Binding the user's expression, not the numeric value, keeps the dimension
                    ' editable in the user's own units.
                    odc.Parameter.Expression = offsetExpr
                End If
            Next

            Dim dowelPts As New List(Of Inventor.SketchPoint)
            If useDowels Then
                ' Dowel points sit at the midpoints of the quadrilateral sides chosen by
                ' DowelMode. The midpoint constraint keeps them centred if the sketch re-solves.
                Dim dowelInitialLines As List(Of Inventor.SketchLine) = SelectDowelLines_ByTwoPairs(offsetCornerLines, prm.DowelMode)
                For Each dl In dowelInitialLines
                    Dim midP As Inventor.Point2d = MidPointOfLine(dl)
                    Dim sp = sk.SketchPoints.Add(midP, False)
                    sk.GeometricConstraints.AddMidpoint(sp, dl)
                    dowelPts.Add(sp)
                Next
            End If

            For Each olLine In offsetLines
                Try
                    ' The temporary offset lines are no longer needed once the corners exist; a
                    ' failed delete is ignored because it does not affect the holes.
                    olLine.Delete()
                Catch
                End Try
            Next

            Dim internalColl As Inventor.ObjectCollection = ts.CreateObjectCollection()
            For Each sp In cornerPts
                internalColl.Add(sp)
            Next

            Dim externalColl As Inventor.ObjectCollection = ts.CreateObjectCollection()
            For Each dwl In dowelPts
                externalColl.Add(dwl)
            Next

            ' Corner points go to screw holes, and midpoint points (empty when dowels are off) go
            ' to dowel holes. Solve and Update run only after both hole calls succeed.
            MakeHoles(targetDef, hs, internalColl, externalColl)

            sk.Solve()
            doc.Update()

        Catch ex As Exception
            ReportError(ex, "ExecuteLinear")
        End Try
    End Sub

    ' ============================================================
    '  WZÓR 1 – CIRCULAR
    ' ============================================================
    Public Sub ExecuteCircle(
    targetDef As Inventor.PartComponentDefinition,
    faceProxy As Inventor.FaceProxy,
    wz As WzSettings,
    prm As RoboHolePatternParams,
    circularEdge As Inventor.EdgeProxy
)
        ' The circular edge must be a full circle or a circular arc lying on the chosen planar
        ' face. All failures are reported through ReportError.
        Try
            If targetDef Is Nothing OrElse faceProxy Is Nothing Then
                Throw New Exception("WZOR1: targetDef/faceProxy = Nothing.")
            End If

            If circularEdge Is Nothing Then
                Throw New Exception("WZOR1: circularEdge = Nothing.")
            End If

            If _exec Is Nothing Then
                Throw New Exception("WZOR1: brak executor (IRoboHoleExecutor).")
            End If

            If prm Is Nothing Then prm = New RoboHolePatternParams()

            Dim doc As Inventor.PartDocument = CType(targetDef.Document, Inventor.PartDocument)
            Dim uom As Inventor.UnitsOfMeasure = doc.UnitsOfMeasure
            Dim ts As Inventor.TransientObjects = _inv.TransientObjects

            Dim face As Inventor.Face = faceProxy.NativeObject
            If Not IsPlanarFace(face) Then
                Throw New Exception("WZOR1: wymagana płaska płaszczyzna (Planar Face).")
            End If

            Dim edgeCircular As Inventor.Edge = circularEdge.NativeObject
            ' The geometry type is checked before face membership, so a straight edge gets the
            ' more specific message.
            If Not IsCircularEdge(edgeCircular) Then
                Throw New Exception("WZOR1(CIRCLE): krawędź nie jest kołem/łukiem kołowym.")
            End If
            If Not EdgeBelongsToFace(edgeCircular, face) Then
                Throw New Exception("WZOR1(CIRCLE): krawędź nie należy do wybranej płaszczyzny.")
            End If

            Dim offsetExpr As String = NzStr(prm.OffsetExpr, "10 mm")
            Dim offsetVal As Double = CDbl(uom.GetValueFromExpression(offsetExpr, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))
            If offsetVal <= 0 Then
                Throw New Exception("WZOR1(CIRCLE): offset musi być > 0.")
            End If

            Dim hs As PatternHoleSettings = ReadHoleSettings(uom, wz, prm, "WZOR1")
            Dim useDowels As Boolean = hs.UseDowels

            Dim sk As Inventor.PlanarSketch = targetDef.Sketches.Add(face, False)

            ' Projection can return either a SketchCircle or a SketchArc; both expose a centre
            ' point and a radius, and anything else aborts.
            Dim projObj = sk.AddByProjectingEntity(edgeCircular)
            Dim projCircle As Inventor.SketchCircle = TryCast(projObj, Inventor.SketchCircle)
            Dim projArc As Inventor.SketchArc = TryCast(projObj, Inventor.SketchArc)

            Dim centerPt As Inventor.Point2d
            Dim origRadius As Double

            If projCircle IsNot Nothing Then
                centerPt = projCircle.CenterSketchPoint.Geometry
                origRadius = projCircle.Radius
                projCircle.Construction = True
            ElseIf projArc IsNot Nothing Then
                centerPt = projArc.CenterSketchPoint.Geometry
                origRadius = projArc.Radius
                projArc.Construction = True
            Else
                Throw New Exception("WZOR1(CIRCLE): projekcja nie dała SketchCircle/SketchArc.")
            End If

            Dim innerRadius As Double = origRadius - offsetVal
            ' When the offset would leave a radius at or below PT_TOL, the circle is offset
            ' outward instead. Example: radius 0.5 cm with offset 1 cm gives -0.5, so 1.5 cm is
            ' used.
            If innerRadius <= PT_TOL Then
                innerRadius = origRadius + offsetVal
            End If

            Dim circ As Inventor.SketchCircle = sk.SketchCircles.AddByCenterRadius(centerPt, innerRadius)
            circ.Construction = True

            ' Wycentrowanie okręgu wewnętrznego z projekcją brzegu kołowego
            Dim origCtr As Inventor.SketchPoint = Nothing
            If projCircle IsNot Nothing Then
                origCtr = projCircle.CenterSketchPoint
            Else
                origCtr = projArc.CenterSketchPoint
            End If
            Dim circCtr As Inventor.SketchPoint = circ.CenterSketchPoint
            ' The coincident constraint ties the new circle to the projected centre. A failed
            ' merge is ignored because the constraint already holds the centres together.
            sk.GeometricConstraints.AddCoincident(circCtr, origCtr)
            Try
                circCtr.Merge(origCtr)
            Catch
            End Try

            Dim dimLocPt = _tg.CreatePoint2d(centerPt.X + innerRadius * 1.1, centerPt.Y)
            Dim dimRad = sk.DimensionConstraints.AddRadius(circ, dimLocPt, False)
            ' The radius is written as a fixed value in display units, so it does not follow later
            ' edits of the offset expression.
            dimRad.Parameter.Expression =
                uom.GetStringFromValue(innerRadius, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits)

            Dim centerOfCircle As Inventor.SketchPoint = circ.CenterSketchPoint

            ' Punkt odniesienia dla wymiarów kątowych (0 stopni, na prawo od środka)
            Dim lePt = _tg.CreatePoint2d(centerPt.X + innerRadius, centerPt.Y)
            ' This point at angle 0 on the circle is the third point of every angle dimension
            ' below. All pattern angles are therefore measured from the +X direction through the
            ' centre.
            Dim leaderTriPt = sk.SketchPoints.Add(lePt, False)
            sk.GeometricConstraints.AddCoincident(leaderTriPt, circ)

            Dim internalColl As Inventor.ObjectCollection = ts.CreateObjectCollection()
            Dim externalColl As Inventor.ObjectCollection = ts.CreateObjectCollection()
            Dim extList As New List(Of Inventor.SketchPoint)
            Dim dowelList As New List(Of Inventor.SketchPoint)

            ' 4 narożniki wewnętrzne – zgodnie z kątem matematycznym 0,90,180,270
            For i As Integer = 0 To 3
                ' Angles step by π/2; for example, i = 1 gives (cx, cy + r), the top of the
                ' circle.
                Dim ayi As Double = (Math.PI / 2.0) * CDbl(i)
                Dim px As Double = centerPt.X + innerRadius * Math.Cos(ayi)
                Dim py As Double = centerPt.Y + innerRadius * Math.Sin(ayi)
                Dim pIn = _tg.CreatePoint2d(px, py)
                Dim spIn = sk.SketchPoints.Add(pIn, False)
                ' extList keeps the four hole points for the angle dimensions that are added
                ' later.
                extList.Add(spIn)
                internalColl.Add(spIn)

                ' Being coincident with the circle lets the point slide only around it until an
                ' angle dimension fixes it.
                sk.GeometricConstraints.AddCoincident(spIn, circ)
            Next

            ' 2 kołki przy kątach 45 i 225 (tylko w trybie z kołkami)
            If useDowels Then
                Dim dowelAngles() As Double = {Math.PI / 4.0, 5 * Math.PI / 4.0}

                For Each ang In dowelAngles
                    Dim dx As Double = centerPt.X + innerRadius * Math.Cos(ang)
                    Dim dy As Double = centerPt.Y + innerRadius * Math.Sin(ang)
                    Dim pDwl = _tg.CreatePoint2d(dx, dy)
                    Dim spDwl = sk.SketchPoints.Add(pDwl, False)
                    dowelList.Add(spDwl)
                    externalColl.Add(spDwl)

                    sk.GeometricConstraints.AddCoincident(spDwl, circ)
                Next
            End If

            ' Dodatkowe 2 wymiary kątowe dla kołków:
            ' 45 deg oraz 225 deg, powiązane z centerOfCircle i leaderTriPt.
            If dowelList.Count = 2 Then
                ' Pierwszy z kołków: 45 stopni
                Try
                    Dim p45 As Inventor.Point2d = dowelList(0).Geometry
                    Dim p45Loc = _tg.CreatePoint2d(
                        (p45.X + centerPt.X) / 2.0,
                        (p45.Y + centerPt.Y) / 2.0
                    )
                    ' The dimension text is placed halfway between the dowel and the centre. If
                    ' the API rejects the dimension, the dowel stays constrained only to the
                    ' circle.
                    Dim dimAng45 = sk.DimensionConstraints.AddThreePointAngle(
                        dowelList(0), centerOfCircle, leaderTriPt, p45Loc, False
                    )
                    dimAng45.Parameter.Expression = "45 deg"
                Catch
                    ' celowo pusty catch
                End Try

                ' Drugi z kołków: 225 stopni
                Try
                    Dim p225 As Inventor.Point2d = dowelList(1).Geometry
                    Dim p225Loc = _tg.CreatePoint2d(
                        (p225.X + centerPt.X) / 2.0,
                        (p225.Y + centerPt.Y) / 2.0
                    )
                    Dim dimAng225 = sk.DimensionConstraints.AddThreePointAngle(
                        dowelList(1), centerOfCircle, leaderTriPt, p225Loc, False
                    )
                    dimAng225.Parameter.Expression = "225 deg"
                Catch
                    ' celowo pusty catch
                End Try
            End If

            ' --- wymiary kątowe dla otworów wewnętrznych: 0,90,180,270 ---
            Dim angExprs() As String = {"0 deg", "90 deg", "180 deg", "270 deg"}

            ' extList always holds four points here, so Math.Min only guards the indexing into
            ' angExprs.
            For i As Integer = 0 To Math.Min(extList.Count, 4) - 1
                Try
                    Dim p = extList(i).Geometry
                    Dim loc = _tg.CreatePoint2d((p.X + centerPt.X) / 2.0, (p.Y + centerPt.Y) / 2.0)
                    Dim dimAng = sk.DimensionConstraints.AddThreePointAngle(
                    extList(i), centerOfCircle, leaderTriPt, loc, False
                )
                    ' Each failed angle dimension is skipped individually, so the remaining points
                    ' still receive theirs.
                    dimAng.Parameter.Expression = angExprs(i)
                Catch
                    ' celowo pusty catch
                End Try
            Next

            ' Screw holes go at the four circle points; the external collection is empty unless
            ' dowels are on.
            MakeHoles(targetDef, hs, internalColl, externalColl)

            sk.Solve()
            doc.Update()

        Catch ex As Exception
            ReportError(ex, "ExecuteCircle")
        End Try
    End Sub

    ' ============================================================
    '  Shared by the patterns (METODA CENTERLINE and METODA LINI inherit them)
    ' ============================================================

    ''' <summary>
    ''' The screw and dowel settings a pattern's holes are made with: depths in millimetres, as the
    ''' executor takes them, and the dowel diameter in database units.
    ''' </summary>
    Protected Class PatternHoleSettings
        Public ExecutionMode As RoboHoleFastHoleExecutionMode
        Public ScrewSize As String
        Public Gniazdo As String
        Public Through As Boolean
        Public UseDowels As Boolean
        Public TapDepthMm As Double
        Public DowelDepthMm As Double
        Public DowelDiaInternal As Double
        Public DowelFit As String
    End Class

    ''' <summary>
    ''' Reads the settings before any sketch is made, so a bad depth leaves nothing behind. tag
    ''' starts each error message ("WZOR1").
    ''' </summary>
    Protected Function ReadHoleSettings(uom As Inventor.UnitsOfMeasure, wz As WzSettings, prm As RoboHolePatternParams, tag As String) As PatternHoleSettings
        ' When wz is Nothing the defaults are family "GWINT", size "M8", seat "BRAK", and a
        ' through hole. Strings are trimmed and upper-cased so the comparisons in MakeHoles are
        ' case-insensitive.
        Dim fastenerFamily As String = NzStr(wz?.FastenerFamily, "GWINT").Trim().ToUpperInvariant()
        Dim screwSize As String = NzStr(wz?.ScrewSize, "M8").Trim().ToUpperInvariant()
        Dim gniazdo As String = NzStr(wz?.Gniazdo, "BRAK").Trim().ToUpperInvariant()
        Dim through As Boolean = (wz Is Nothing OrElse wz.Through)
        Dim useDowels As Boolean = (prm IsNot Nothing AndAlso prm.UseDowels)

        Dim tapDepthMm As Double = 0.0
        Dim dowelDepthMm As Double = 0.0
        Dim executionMode As RoboHoleFastHoleExecutionMode = ResolveFastHoleExecutionMode(fastenerFamily)
        ' A tap depth is needed only for blind threaded holes. A dowel depth is needed only for
        ' blind dowel holes, so through patterns skip both expressions.
        Dim needTapDepth As Boolean = (executionMode = RoboHoleFastHoleExecutionMode.Thread AndAlso Not through)
        Dim needDowelDepth As Boolean = (useDowels AndAlso Not through)

        If needTapDepth Then
            Dim tapExpr As String = NzStr(prm.TapDepthExpr, "10 mm")
            Dim tapVal As Double = CDbl(uom.GetValueFromExpression(tapExpr, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))
            ' The database-unit value is converted to millimetres for the executor: "10 mm" gives
            ' 1.0 cm and then 10.0. A non-positive result aborts.
            tapDepthMm = uom.ConvertUnits(tapVal, Inventor.UnitsTypeEnum.kDatabaseLengthUnits, Inventor.UnitsTypeEnum.kMillimeterLengthUnits)
            If tapDepthMm <= 0 Then
                Throw New Exception(tag & ": Głębokość ↓GWINT musi być > 0.")
            End If
        End If

        If needDowelDepth Then
            Dim dowelDepthExpr As String = NzStr(prm.DowelDepthExpr, "10 mm")
            Dim ddVal As Double = CDbl(uom.GetValueFromExpression(dowelDepthExpr, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))
            dowelDepthMm = uom.ConvertUnits(ddVal, Inventor.UnitsTypeEnum.kDatabaseLengthUnits, Inventor.UnitsTypeEnum.kMillimeterLengthUnits)
            If dowelDepthMm <= 0 Then
                Throw New Exception(tag & ": Głębokość ↓KOŁEK musi być > 0.")
            End If
        End If

        Dim dowelDia_internalCm As Double = 0.0
        If useDowels Then
            Dim dowelSize As String = NzStr(wz?.DowelSize, "Ø8 H7")
            ' Item1 of the parsed spec is taken as the dowel diameter in millimetres.
            Dim parsed = WzSettingsHelper.ParseDowelSpec(dowelSize)
            Dim dowelDiaMm As Double = parsed.Item1
            ' InvariantCulture keeps a decimal point rather than a comma. For example, 8 becomes
            ' "8 mm", which GetValueFromExpression turns into 0.8 database units.
            Dim dowelDiaCadExpr As String = dowelDiaMm.ToString(CultureInfo.InvariantCulture) & " mm"
            dowelDia_internalCm = CDbl(uom.GetValueFromExpression(dowelDiaCadExpr, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))
        End If

        Dim hs As New PatternHoleSettings() With {
            .ExecutionMode = executionMode, .ScrewSize = screwSize, .Gniazdo = gniazdo, .Through = through,
            .UseDowels = useDowels, .TapDepthMm = tapDepthMm, .DowelDepthMm = dowelDepthMm,
            .DowelDiaInternal = dowelDia_internalCm, .DowelFit = "H7"}
        ' Any non-blank fit from wz replaces the "H7" default after being normalised to upper
        ' case.
        If wz IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(wz.DowelFit) Then
            hs.DowelFit = wz.DowelFit.Trim().ToUpperInvariant()
        End If
        Return hs
    End Function

    ''' <summary>
    ''' Screw holes at the internal points (clearance, through or blind thread by the settings),
    ''' fitted dowel holes at the external ones.
    ''' </summary>
    Protected Sub MakeHoles(targetDef As Inventor.PartComponentDefinition, hs As PatternHoleSettings,
                            internalColl As Inventor.ObjectCollection, externalColl As Inventor.ObjectCollection)
        ' An empty collection skips the executor call entirely, so the dowel branch costs nothing
        ' when dowels are off.
        If internalColl.Count > 0 Then
            If hs.ExecutionMode = RoboHoleFastHoleExecutionMode.Clearance Then
                ' The seat text is reduced to one of three values, "IMBUS", "STOŻEK" (also
                ' accepting "STOZEK") or "BRAK". Any other text becomes "BRAK".
                Dim selectedClearanceSeatType As String =
                    If(hs.Gniazdo = "IMBUS", "IMBUS",
                       If(hs.Gniazdo = "STOŻEK" OrElse hs.Gniazdo = "STOZEK", "STOŻEK", "BRAK"))
                _exec.WykonajOtwZClearanceInfo(targetDef, internalColl, hs.ScrewSize, selectedClearanceSeatType)
            ElseIf hs.Through Then
                _exec.WykonajOtwGwintowanyPrzechodni(targetDef, internalColl, hs.ScrewSize)
            Else
                _exec.WykonajOtwGwintowanyNieprzechodni(targetDef, internalColl, hs.ScrewSize, hs.TapDepthMm)
            End If
        End If

        If externalColl.Count > 0 Then
            ' Dowel holes use the same Through flag as the screw holes, with the diameter in
            ' database units and the depth in millimetres.
            If hs.Through Then
                _exec.WykonajOtwZwyklyPrzechodniZPasowaniem(targetDef, externalColl, hs.DowelDiaInternal, hs.DowelFit)
            Else
                _exec.WykonajOtwZwyklyNieprzechodniZPasowaniem(targetDef, externalColl, hs.DowelDiaInternal, hs.DowelDepthMm, hs.DowelFit)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Errors are never rethrown; the caller sees only the message box, and any sketch created
    ''' before the failure stays in the part. The not-supported message is shown unchanged as a
    ''' warning, and every other error is prefixed with the class and method name.
    ''' </summary>
    Protected Sub ReportError(ex As Exception, methodName As String)
        ' The not-supported message is recognised by a fixed substring match.
        If IsClearanceInfoNotSupportedMessage(ex.Message) Then
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ROBOHOLE")
        Else
            ' GetType().Name gives the runtime class, so a derived pattern's name appears in the
            ' message.
            MsgBox("Błąd w " & Me.GetType().Name & "." & methodName & ": " & ex.Message,
                   MsgBoxStyle.Critical, "ROBOHOLE")
        End If
    End Sub

    ''' <summary>
    ''' Throws when the projected entity is not a straight sketch line. Marking it as construction
    ''' keeps it out of sketch profiles.
    ''' </summary>
    Protected Function ProjectConstructionLine(sk As Inventor.PlanarSketch, ed As Inventor.Edge, tag As String) As Inventor.SketchLine
        Dim ln As Inventor.SketchLine = TryCast(sk.AddByProjectingEntity(ed), Inventor.SketchLine)
        If ln Is Nothing Then
            Throw New Exception(tag & ": rzutowanie nie dało SketchLine.")
        End If
        ln.Construction = True
        Return ln
    End Function

    ' ============================================================
    '  Helper functions
    ' ============================================================

    Protected Function NzStr(v As Object, fallback As String) As String
        If v Is Nothing Then Return fallback
        Dim s As String = TryCast(v, String)
        If s Is Nothing Then s = v.ToString()
        If String.IsNullOrWhiteSpace(s) Then Return fallback
        Return s
    End Function

    Protected Function IsPlanarFace(f As Inventor.Face) As Boolean
        ' A face counts as planar only when its geometry object is an Inventor Plane.
        Return TypeOf f.Geometry Is Inventor.Plane
    End Function

    Protected Function IsLinearEdge(e As Inventor.Edge) As Boolean
        ' Accepts both bounded segments and infinite line geometry.
        Return TypeOf e.Geometry Is Inventor.LineSegment OrElse TypeOf e.Geometry Is Inventor.Line
    End Function

    Private Function IsCircularEdge(e As Inventor.Edge) As Boolean
        ' Accepts full circles and circular arcs, which ExecuteCircle projects the same way.
        Return TypeOf e.Geometry Is Inventor.Circle OrElse TypeOf e.Geometry Is Inventor.Arc3d
    End Function

    ''' <summary>
    ''' Looks for the face among those bordering the edge by comparing InternalName values, so both
    ''' arguments must be native objects rather than proxies.
    ''' </summary>
    Private Function EdgeBelongsToFace(e As Inventor.Edge, f As Inventor.Face) As Boolean
        Dim faceName = f.InternalName
        For Each obj In e.Faces
            Dim face As Inventor.Face = TryCast(obj, Inventor.Face)
            If face IsNot Nothing AndAlso face.InternalName = faceName Then
                Return True
            End If
        Next
        Return False
    End Function

    ' --- helpery do 2-liniowych offsetów po prostych ---

    Private Function ComputeCentroid(lines As List(Of Inventor.SketchLine)) As Inventor.Point2d
        ' Each line adds both endpoints, so shared corners count twice. With four closed edges the
        ' result is the mean of eight points; an empty list gives the origin.
        Dim sx As Double = 0.0
        Dim sy As Double = 0.0
        Dim n As Integer = 0

        For Each ln In lines
            Dim p1 = ln.StartSketchPoint.Geometry
            Dim p2 = ln.EndSketchPoint.Geometry
            sx += p1.X : sy += p1.Y : n += 1
            sx += p2.X : sy += p2.Y : n += 1
        Next

        If n = 0 Then
            Return _tg.CreatePoint2d(0, 0)
        End If

        Return _tg.CreatePoint2d(sx / n, sy / n)
    End Function

    Private Function ComputeExtension(lines As List(Of Inventor.SketchLine), offsetVal As Double) As Double
        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue

        For Each ln In lines
            Dim p1 = ln.StartSketchPoint.Geometry
            Dim p2 = ln.EndSketchPoint.Geometry
            minX = Math.Min(minX, Math.Min(p1.X, p2.X))
            minY = Math.Min(minY, Math.Min(p1.Y, p2.Y))
            maxX = Math.Max(maxX, Math.Max(p1.X, p2.X))
            maxY = Math.Max(maxY, Math.Max(p1.Y, p2.Y))
        Next

        Dim dx As Double = maxX - minX
        Dim dy As Double = maxY - minY
        Dim diag As Double = Math.Sqrt(dx * dx + dy * dy)

        ' Example: a 10 × 5 cm outline with a 1 cm offset has a diagonal of about 11.18, giving
        ' 55.9 + 20 + 10 = 85.9 cm of extension at each end.
        Return diag * 5.0 + offsetVal * 20.0 + 10.0
    End Function

    Private Function TryAddOffsetDim(sk As Inventor.PlanarSketch,
                                     baseLine As Inventor.SketchLine,
                                     entity As Inventor.SketchEntity,
                                     dimPt1 As Inventor.Point2d,
                                     dimPt2 As Inventor.Point2d) As Inventor.OffsetDimConstraint
        ' Tries the first placement point, then the second. Returns Nothing if both fail, and the
        ' caller then skips setting the expression.
        Try
            Return sk.DimensionConstraints.AddOffset(baseLine, entity, dimPt1, False, False)
        Catch
            Try
                Return sk.DimensionConstraints.AddOffset(baseLine, entity, dimPt2, False, False)
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    ' następne helpery

    Protected Function LineDir(sl As Inventor.SketchLine) As Inventor.Vector2d
        ' Returns the unit vector from the start point to the end point; the callers compare such
        ' vectors with Dot2.
        Dim p1 = sl.StartSketchPoint.Geometry
        Dim p2 = sl.EndSketchPoint.Geometry
        Dim v = _tg.CreateVector2d(p2.X - p1.X, p2.Y - p1.Y)
        v.Normalize()
        Return v
    End Function

    ''' <summary>
    ''' Solves for the intersection of the two infinite lines with a parametric form along line a.
    ''' Nearly parallel lines (|denom| &lt; 1e-12) give Nothing.
    ''' </summary>
    Private Function IntersectInfiniteLines(a As Inventor.SketchLine, b As Inventor.SketchLine) As Inventor.Point2d
        Dim p1 = a.StartSketchPoint.Geometry
        Dim p2 = a.EndSketchPoint.Geometry
        Dim p3 = b.StartSketchPoint.Geometry
        Dim p4 = b.EndSketchPoint.Geometry

        Dim x1 As Double = p1.X, y1 As Double = p1.Y
        Dim x2 As Double = p2.X, y2 As Double = p2.Y
        Dim x3 As Double = p3.X, y3 As Double = p3.Y
        Dim x4 As Double = p4.X, y4 As Double = p4.Y

        Dim dx1 As Double = x2 - x1
        Dim dy1 As Double = y2 - y1
        Dim dx2 As Double = x4 - x3
        Dim dy2 As Double = y4 - y3

        Dim denom As Double = dx1 * dy2 - dy1 * dx2
        If Math.Abs(denom) < 0.000000000001 Then
            Return Nothing
        End If

        ' Example: a from (0,0) to (2,0) and b from (1,-1) to (1,1) give denom = 4 and t = 0.5, so
        ' the intersection is (1,0).
        Dim t As Double = ((x3 - x1) * dy2 - (y3 - y1) * dx2) / denom

        Dim x As Double = x1 + t * dx1
        Dim y As Double = y1 + t * dy1

        Return _tg.CreatePoint2d(x, y)
    End Function

    Private Function OrderClockwiseSketchPoints(pts As List(Of Inventor.SketchPoint)) As List(Of Inventor.SketchPoint)
        Dim cx As Double = 0.0
        Dim cy As Double = 0.0

        For Each sp In pts
            Dim p = sp.Geometry
            cx += p.X
            cy += p.Y
        Next
        cx /= pts.Count
        cy /= pts.Count

        Dim angList As New List(Of AngleSP)

        For Each sp In pts
            Dim p = sp.Geometry
            Dim a = Math.Atan2(p.Y - cy, p.X - cx)
            angList.Add(New AngleSP(sp, a))
        Next

        angList.Sort(Function(u, v) v.A.CompareTo(u.A))

        Dim res As New List(Of Inventor.SketchPoint)
        For i = 0 To angList.Count - 1
            res.Add(angList(i).SP)
        Next

        Return res
    End Function

    Private Structure AngleSP
        Public ReadOnly SP As Inventor.SketchPoint
        Public ReadOnly A As Double
        Public Sub New(point As Inventor.SketchPoint, angle As Double)
            SP = point
            A = angle
        End Sub
    End Structure

    Private Function ContainsPoint(list As List(Of Inventor.Point2d), p As Inventor.Point2d) As Boolean
        For Each q In list
            If Math.Abs(q.X - p.X) < PT_TOL AndAlso Math.Abs(q.Y - p.Y) < PT_TOL Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Plain 2D dot product. For unit vectors its absolute value measures parallelism, with 1
    ''' meaning parallel and 0 meaning perpendicular.
    ''' </summary>
    Protected Function Dot2(a As Inventor.Vector2d, b As Inventor.Vector2d) As Double
        Return a.X * b.X + a.Y * b.Y
    End Function

    Protected Function Distance(a As Inventor.Point2d, b As Inventor.Point2d) As Double
        Dim dx = a.X - b.X
        Dim dy = a.Y - b.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Midpoint of the line's current endpoint geometry, used for dimension placement and dowel
    ''' positions.
    ''' </summary>
    Protected Function MidPointOfLine(sl As Inventor.SketchLine) As Inventor.Point2d
        Dim p1 = sl.StartSketchPoint.Geometry
        Dim p2 = sl.EndSketchPoint.Geometry
        Return _tg.CreatePoint2d((p1.X + p2.X) / 2.0, (p1.Y + p2.Y) / 2.0)
    End Function

    ''' <summary>
    ''' The left-hand normal of the line's direction, used to place offset-dimension text on either
    ''' side of a side's midpoint.
    ''' </summary>
    Private Function NormalOfLine(sl As Inventor.SketchLine) As Inventor.Vector2d
        Dim dir = LineDir(sl)
        Dim n = _tg.CreateVector2d(-dir.Y, dir.X)
        n.Normalize()
        Return n
    End Function

    ''' <summary>
    ''' Picks the projected edge most parallel to the given side, ignoring any with |dot| below
    ''' 0.98. Within 1e-5 of the best parallelism, the edge whose infinite line is nearest the
    ''' side's midpoint wins; Nothing means no edge qualified.
    ''' </summary>
    Private Function FindBestBaseLineForBorder(baseLines As List(Of Inventor.SketchLine),
                                               border As Inventor.SketchLine) As Inventor.SketchLine
        Dim dirBorder = LineDir(border)
        Dim midB = MidPointOfLine(border)

        Dim bestLine As Inventor.SketchLine = Nothing
        Dim bestDot As Double = -1.0
        Dim bestDist As Double = Double.MaxValue

        For Each bl In baseLines
            Dim dirBase = LineDir(bl)
            Dim D = Math.Abs(Dot2(dirBorder, dirBase))
            If D < 0.98 Then Continue For

            Dim p1 = bl.StartSketchPoint.Geometry
            Dim p2 = bl.EndSketchPoint.Geometry

            Dim dist = PointToInfiniteLineDistance(midB, p1, p2)

            If D > bestDot + 0.00001 Then
                bestDot = D
                bestDist = dist
                bestLine = bl
            ElseIf Math.Abs(D - bestDot) <= 0.00001 AndAlso dist < bestDist Then
                bestDist = dist
                bestLine = bl
            End If
        Next

        Return bestLine
    End Function

    Private Function PointToInfiniteLineDistance(p As Inventor.Point2d,
                                                 a As Inventor.Point2d,
                                                 b As Inventor.Point2d) As Double
        Dim x1 As Double = a.X
        Dim y1 As Double = a.Y
        Dim x2 As Double = b.X
        Dim y2 As Double = b.Y
        Dim x0 As Double = p.X
        Dim y0 As Double = p.Y

        Dim dx = x2 - x1
        Dim dy = y2 - y1
        Dim denom = Math.Sqrt(dx * dx + dy * dy)
        ' A degenerate segment returns Double.MaxValue, so it never wins a distance tie.
        If denom < 0.000000000001 Then Return Double.MaxValue

        ' The cross product of the line direction and the point offset gives twice the triangle
        ' area; dividing by the segment length yields the perpendicular distance.
        Dim num = Math.Abs(dx * (y1 - y0) - (x1 - x0) * dy)
        Return num / denom
    End Function

    ''' <summary>
    ''' Requires exactly four lines. Each line of the first pair is intersected with each line of
    ''' the second, giving at most four distinct corners.
    ''' </summary>
    Private Function ComputeCornersFrom4OffsetLines(lines As List(Of Inventor.SketchLine)) As List(Of Inventor.Point2d)
        If lines Is Nothing OrElse lines.Count <> 4 Then
            Throw New Exception("WZOR1: oczekiwano 4 offset-linii.")
        End If

        Dim pair1 As List(Of Inventor.SketchLine) = Nothing
        Dim pair2 As List(Of Inventor.SketchLine) = Nothing
        SplitLinesByLongestAndMostParallel(lines, pair1, pair2)

        If pair1 Is Nothing OrElse pair2 Is Nothing OrElse pair1.Count <> 2 OrElse pair2.Count <> 2 Then
            Throw New Exception("WZOR1: nie udało się podzielić offset-linii na pary 2+2.")
        End If

        Dim corners As New List(Of Inventor.Point2d)

        For Each l1 In pair1
            For Each l2 In pair2
                Dim pInt = IntersectInfiniteLines(l1, l2)
                If pInt IsNot Nothing Then
                    AddUniquePoint(corners, pInt)
                End If
            Next
        Next

        ' Fewer than four remain when lines across the pairs are nearly parallel or when two
        ' intersections fall within PT_TOL of each other.
        If corners.Count <> 4 Then
            Throw New Exception("WZOR1: nie uzyskano 4 narożników z przecięć offset-linii.")
        End If

        Return corners
    End Function

    ''' <summary>
    ''' Adds p unless a point already in the list lies within PT_TOL of it on both axes.
    ''' </summary>
    Private Sub AddUniquePoint(list As List(Of Inventor.Point2d), p As Inventor.Point2d)
        For Each q In list
            If Math.Abs(q.X - p.X) < PT_TOL AndAlso Math.Abs(q.Y - p.Y) < PT_TOL Then
                Return
            End If
        Next
        list.Add(p)
    End Sub

    Private Structure AnglePoint
        Public ReadOnly P As Inventor.Point2d
        Public ReadOnly A As Double
        Public Sub New(point As Inventor.Point2d, angle As Double)
            P = point
            A = angle
        End Sub
    End Structure

    ''' <summary>
    ''' Sorts points by descending Atan2 angle around their mean, which is clockwise in sketch
    ''' coordinates. Example: the corners of a square about the origin come out as (-1,1), (1,1),
    ''' (1,-1), (-1,-1).
    ''' </summary>
    Private Function OrderClockwise_NoLinq(points As List(Of Inventor.Point2d)) As List(Of Inventor.Point2d)
        If points Is Nothing OrElse points.Count = 0 Then
            Return New List(Of Inventor.Point2d)
        End If

        Dim cx As Double = 0.0
        Dim cy As Double = 0.0

        For Each p In points
            cx += p.X
            cy += p.Y
        Next

        cx /= points.Count
        cy /= points.Count

        Dim angList As New List(Of AnglePoint)

        For Each p In points
            Dim ay = Math.Atan2(p.Y - cy, p.X - cx)
            angList.Add(New AnglePoint(p, ay))
        Next

        angList.Sort(Function(u, v) v.A.CompareTo(u.A))

        Dim res As New List(Of Inventor.Point2d)
        For i = 0 To angList.Count - 1
            res.Add(angList(i).P)
        Next

        Return res
    End Function

    ''' <summary>
    ''' With fewer than four lines, all of them are returned. Otherwise the long pair is the longest
    ''' line plus its most parallel partner and the short pair is the other two; any unlisted mode
    ''' falls back to the long pair.
    ''' </summary>
    Private Function SelectDowelLines_ByTwoPairs(
    borderLines As List(Of Inventor.SketchLine),
    mode As RoboHoleDowelMode
) As List(Of Inventor.SketchLine)

        If borderLines Is Nothing OrElse borderLines.Count = 0 Then
            Return New List(Of Inventor.SketchLine)
        End If

        If borderLines.Count < 4 Then
            Return New List(Of Inventor.SketchLine)(borderLines)
        End If

        Dim pLong As List(Of Inventor.SketchLine) = Nothing
        Dim pShort As List(Of Inventor.SketchLine) = Nothing
        SplitLinesByLongestAndMostParallel(borderLines, pLong, pShort)

        Select Case mode
            Case RoboHoleDowelMode.AllSides
                Return New List(Of Inventor.SketchLine)(borderLines)
            Case RoboHoleDowelMode.LongSides
                Return pLong
            Case RoboHoleDowelMode.ShortSides
                Return pShort
            Case Else
                Return pLong
        End Select
    End Function

    ''' <summary>
    ''' pair1 gets the longest line (the first one wins a length tie) and the other line with the
    ''' highest |dot| against it; pair2 gets the rest. With two or fewer lines, all go into pair1
    ''' and pair2 stays empty.
    ''' </summary>
    Private Sub SplitLinesByLongestAndMostParallel(
    lines As List(Of Inventor.SketchLine),
    ByRef pair1 As List(Of Inventor.SketchLine),
    ByRef pair2 As List(Of Inventor.SketchLine)
)
        pair1 = New List(Of Inventor.SketchLine)
        pair2 = New List(Of Inventor.SketchLine)

        If lines Is Nothing OrElse lines.Count = 0 Then Return

        If lines.Count <= 2 Then
            pair1.AddRange(lines)
            Return
        End If

        Dim idxMax As Integer = 0
        Dim lenMax As Double = -1.0
        For i = 0 To lines.Count - 1
            Dim L = lines(i).Length
            If L > lenMax Then
                lenMax = L
                idxMax = i
            End If
        Next

        Dim baseL = lines(idxMax)
        Dim dirBase = LineDir(baseL)

        Dim idxPar As Integer = -1
        Dim bestDot As Double = -1.0

        For i = 0 To lines.Count - 1
            If i = idxMax Then Continue For

            Dim dirL = LineDir(lines(i))
            Dim d = Math.Abs(Dot2(dirBase, dirL))
            If d > bestDot Then
                bestDot = d
                idxPar = i
            End If
        Next

        pair1.Add(baseL)
        If idxPar >= 0 Then pair1.Add(lines(idxPar))

        For i = 0 To lines.Count - 1
            If i = idxMax Then Continue For
            If i = idxPar Then Continue For
            pair2.Add(lines(i))
        Next
    End Sub

    ''' <summary>
    ''' Blank messages never match. Otherwise a case-insensitive substring search recognises the
    ''' executor's not-supported text.
    ''' </summary>
    Private Function IsClearanceInfoNotSupportedMessage(msg As String) As Boolean
        If String.IsNullOrWhiteSpace(msg) Then Return False
        Return msg.IndexOf("obsługiwana od wersji Inventor 2020.1", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Class
