' Provides the geometry helpers a section-view hole dimensioning engine uses on drawing curves.
' They decide which side of the section a dimension goes on, find curves whose model length
' matches an expected diameter, and test curves for perpendicularity, alignment, shared endpoints
' and span. They also locate the current hole's axis on the sheet. CurrentHoleAxisCoord is the
' common anchor: the window, pair, distance and entry-side checks all measure along the same sheet
' axis that IsHorizontalSection selects. Points and projections go through the shared _inventor
' TransientGeometry. The Safe* readers turn missing or failing parameters into zero or Nothing
' instead of throwing.
Imports System.Windows

Partial Public Class RoboSectionHoleDimensionEngine

#Region "=== ENTRY SIDE DETECTION ==="
    ''' <summary>
    ''' Reads X, Y and Z by late binding, so any object exposing those properties works. It returns
    ''' False when a property is missing or not numeric, or when the sum of absolute components is
    ''' 1e-6 or less; that treats a zero vector as unusable. On failure the ByRef outputs may
    ''' already hold some components, so callers should trust them only when the result is True.
    ''' </summary>
    Private Function TryReadDirectVectorComponents(
    ByVal source As Object,
    ByRef vx As Double,
    ByRef vy As Double,
    ByRef vz As Double
) As Boolean

        Try
            vx = CDbl(CallByName(source, "X", CallType.Get))
            vy = CDbl(CallByName(source, "Y", CallType.Get))
            vz = CDbl(CallByName(source, "Z", CallType.Get))

            ' Uses the sum of absolute values rather than the Euclidean length, so (1e-7, 1e-7,
            ' 1e-7) still fails (3e-7 ≤ 1e-6).
            Return (Math.Abs(vx) + Math.Abs(vy) + Math.Abs(vz)) > 1.0E-06
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Projects a model-space direction onto the sheet by mapping both the origin and the vector
    ''' tip through the view and subtracting them. Only the component across the section line
    ''' decides the side: Y for horizontal sections, X otherwise. A projection within AXIS_TOL of
    ''' zero gives Auto, because the vector is then edge-on and shows no side.
    ''' </summary>
    Private Function SideOppositeProjectedModelVector(
    ByVal req As SectionHoleDimensionRequest,
    ByVal vx As Double,
    ByVal vy As Double,
    ByVal vz As Double
) As SectionPlacementSide

        If req Is Nothing OrElse req.View Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        Try

            ' Both points must go through ModelToSheetSpace, because the view's translation
            ' cancels only in the difference of two projected points.
            Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry
            Dim origin As Inventor.Point = tg.CreatePoint(0, 0, 0)
            Dim vectorEnd As Inventor.Point = tg.CreatePoint(vx, vy, vz)

            Dim originSheet As Inventor.Point2d = req.View.ModelToSheetSpace(origin)
            Dim vectorSheet As Inventor.Point2d = req.View.ModelToSheetSpace(vectorEnd)

            Dim sheetDx As Double = vectorSheet.X - originSheet.X
            Dim sheetDy As Double = vectorSheet.Y - originSheet.Y

            ' Example: for a horizontal section, a projected difference of (0.2, 0.4) gives
            ' sheetDy = 0.4 > 0, so the result is Top. For a vertical section the same vector
            ' gives sheetDx = 0.2, so the result is Right.
            If req.IsHorizontalSection Then
                If Math.Abs(sheetDy) <= AXIS_TOL Then
                    Return SectionPlacementSide.Auto
                End If

                ' View ngược chiều hướng chiếu -> ngoài picture nằm cùng chiều vector trên sheet
                If sheetDy > 0 Then
                    Return SectionPlacementSide.Top
                Else
                    Return SectionPlacementSide.Bottom
                End If
            End If

            If Math.Abs(sheetDx) <= AXIS_TOL Then
                Return SectionPlacementSide.Auto
            End If

            If sheetDx > 0 Then
                Return SectionPlacementSide.Right
            Else
                Return SectionPlacementSide.Left
            End If

        Catch ex As Exception
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("ENTRY SIDE MODEL VECTOR PROJECT FAIL | " & ex.GetType().Name & " | " & ex.Message)
            End If

            Return SectionPlacementSide.Auto
        End Try
    End Function

    ''' <summary>
    ''' Chooses, among profile line curves of the required diameter kind whose model length matches
    ''' expectedDiameter, the one whose midpoint lies farthest from the profile center across the
    ''' section axis. It then lets ResolveEntrySideFromCurvePosition turn that curve's position into
    ''' a side. It returns Auto when inputs are missing, the diameter is not positive, the center is
    ''' unknown or no curve matches.
    ''' </summary>
    Private Function ResolveEntrySideFromDiameterCurve(
        ByVal req As SectionHoleDimensionRequest,
        ByVal analysis As SectionHoleAnalysis,
        ByVal expectedDiameter As Double,
        ByVal label As String,
        ByRef sourceText As String
    ) As SectionPlacementSide

        If req Is Nothing OrElse analysis Is Nothing OrElse analysis.Profile Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        If expectedDiameter <= 0.0 Then
            Return SectionPlacementSide.Auto
        End If

        Dim requiredKind As CurveKind = RequiredDiameterKind(req)
        Dim centerPoint As Inventor.Point2d = GetProfileCenterPoint(analysis.Profile)

        If centerPoint Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        ' bestOffset starts at zero, but the Nothing check lets the first match win even at offset
        ' zero. Later curves replace it only when strictly farther, so ties keep the earlier
        ' curve.
        Dim bestCurve As CurveInfo = Nothing
        Dim bestOffset As Double = 0.0

        For Each info As CurveInfo In analysis.Profile.LineCurves
            If info Is Nothing OrElse info.Curve Is Nothing Then
                Continue For
            End If

            If info.Kind <> requiredKind Then
                Continue For
            End If

            If Not IsClose(info.ModelLength, expectedDiameter, LENGTH_TOL) Then
                Continue For
            End If

            Dim curveMidX As Double = (info.StartPoint.X + info.EndPoint.X) / 2.0
            Dim curveMidY As Double = (info.StartPoint.Y + info.EndPoint.Y) / 2.0

            Dim offset As Double

            If req.IsHorizontalSection Then
                ' Section ngang diameter nằm trên trục ngang, lệch lên/xuống tâm hole.
                offset = Math.Abs(curveMidY - centerPoint.Y)
            Else
                ' Section dọc diameter nằm trên trục đứng, lệch trái/phải tâm hole.
                offset = Math.Abs(curveMidX - centerPoint.X)
            End If

            ' Example: candidates with offsets 0.1 and 0.6 leave the 0.6 curve as best; a third at
            ' 0.6 would not replace it.
            If bestCurve Is Nothing OrElse offset > bestOffset Then
                bestCurve = info
                bestOffset = offset
            End If
        Next

        If bestCurve Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        ' The label passed on carries no "sheet " prefix, since the callee adds it once to the
        ' ByRef result.
        sourceText = "sheet " & label & " curve"

        Return ResolveEntrySideFromCurvePosition(
        req,
        analysis,
        bestCurve.Curve,
        label & " curve",
        sourceText
    )
    End Function

    ''' <summary>
    ''' Compares the curve's anchor point with the profile center along the cross axis: Y for
    ''' horizontal sections, X for vertical ones. The curve's side of the center becomes the
    ''' placement side. sourceText is written only once both points exist, so an early Auto return
    ''' leaves the caller's text as it was.
    ''' </summary>
    Private Function ResolveEntrySideFromCurvePosition(
        ByVal req As SectionHoleDimensionRequest,
        ByVal analysis As SectionHoleAnalysis,
        ByVal curve As Inventor.DrawingCurve,
        ByVal label As String,
        ByRef sourceText As String
    ) As SectionPlacementSide

        If req Is Nothing OrElse analysis Is Nothing OrElse curve Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        Dim curvePoint As Inventor.Point2d = SafeCurveAnchorPoint(curve)
        Dim centerPoint As Inventor.Point2d = GetProfileCenterPoint(analysis.Profile)

        If curvePoint Is Nothing OrElse centerPoint Is Nothing Then
            Return SectionPlacementSide.Auto
        End If

        sourceText = "sheet " & label

        If req.IsHorizontalSection Then
            ' A curve within AXIS_TOL of the center sits on the axis and shows no side, so Auto is
            ' returned rather than a guess.
            If Math.Abs(curvePoint.Y - centerPoint.Y) <= AXIS_TOL Then
                Return SectionPlacementSide.Auto
            End If

            ' Past the tolerance test, equality cannot occur, so using >= here cannot pick Top for
            ' a centered curve.
            If curvePoint.Y >= centerPoint.Y Then
                Return SectionPlacementSide.Top
            Else
                Return SectionPlacementSide.Bottom
            End If
        Else
            If Math.Abs(curvePoint.X - centerPoint.X) <= AXIS_TOL Then
                Return SectionPlacementSide.Auto
            End If

            If curvePoint.X >= centerPoint.X Then
                Return SectionPlacementSide.Right
            Else
                Return SectionPlacementSide.Left
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives a fixed side when no entry side can be derived: Top for horizontal sections, Left for
    ''' vertical ones or when req is Nothing.
    ''' </summary>
    Private Function DefaultThroughPlacementSide(ByVal req As SectionHoleDimensionRequest) As SectionPlacementSide
        If req IsNot Nothing AndAlso req.IsHorizontalSection Then
            Return SectionPlacementSide.Top
        End If

        Return SectionPlacementSide.Left
    End Function

    ''' <summary>
    ''' Mirrors a side across the hole. Auto and any other value stay Auto, so an unresolved side
    ''' stays unresolved.
    ''' </summary>
    Private Function OppositePlacementSide(ByVal side As SectionPlacementSide) As SectionPlacementSide
        Select Case side
            Case SectionPlacementSide.Top
                Return SectionPlacementSide.Bottom
            Case SectionPlacementSide.Bottom
                Return SectionPlacementSide.Top
            Case SectionPlacementSide.Left
                Return SectionPlacementSide.Right
            Case SectionPlacementSide.Right
                Return SectionPlacementSide.Left
            Case Else
                Return SectionPlacementSide.Auto
        End Select
    End Function
#End Region

#Region "=== FIND MODEL HOLE FROM DIAMETER EXPRESSION ==="
    ''' <summary>
    ''' Returns the first curve, in enumeration order, whose model length at the given scale is
    ''' within LENGTH_TOL of expectedLength. A non-positive expected length returns Nothing without
    ''' scanning.
    ''' </summary>
    Private Function FindCurveByModelLength(ByVal curves As IEnumerable(Of Inventor.DrawingCurve), ByVal expectedLength As Double, ByVal scale As Double) As Inventor.DrawingCurve
        If curves Is Nothing OrElse expectedLength <= 0.0 Then
            Return Nothing
        End If

        For Each curve As Inventor.DrawingCurve In curves
            If curve Is Nothing Then
                Continue For
            End If

            If IsClose(SafeCurveModelLength(curve, scale), expectedLength, LENGTH_TOL) Then
                Return curve
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Like FindCurveByModelLength, but among matching curves it picks the one whose start point is
    ''' closest to referenceCurve's start point. Without a usable reference, every distance stays 0,
    ''' and the strict &lt; comparison keeps the first match.
    ''' </summary>
    Private Function FindNearestCurveByLength(ByVal curves As IEnumerable(Of Inventor.DrawingCurve), ByVal expectedLength As Double, ByVal scale As Double, ByVal referenceCurve As Inventor.DrawingCurve) As Inventor.DrawingCurve
        If curves Is Nothing OrElse expectedLength <= 0.0 Then
            Return Nothing
        End If

        Dim bestCurve As Inventor.DrawingCurve = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each curve As Inventor.DrawingCurve In curves
            If curve Is Nothing Then
                Continue For
            End If

            If Not IsClose(SafeCurveModelLength(curve, scale), expectedLength, LENGTH_TOL) Then
                Continue For
            End If

            Dim dist As Double = 0.0

            If referenceCurve IsNot Nothing AndAlso referenceCurve.StartPoint IsNot Nothing AndAlso curve.StartPoint IsNot Nothing Then
                dist = curve.StartPoint.DistanceTo(referenceCurve.StartPoint)
            End If

            If bestCurve Is Nothing OrElse dist < bestDistance Then
                bestCurve = curve
                bestDistance = dist
            End If
        Next

        Return bestCurve
    End Function
#End Region

#Region "=== HELPER METHODS ==="
    ''' <summary>
    ''' The dot product of the two sheet direction vectors is not normalized, so the tolerance is in
    ''' squared sheet units. For example, two perpendicular segments have dot 0, and segments (1,0)
    ''' and (0.0005,1) give dot 0.0005 &lt; 0.001, so they count as perpendicular.
    ''' </summary>
    Private Function ArePerpendicular(ByVal curve1 As Inventor.DrawingCurve, ByVal curve2 As Inventor.DrawingCurve, Optional ByVal tolerance As Double = 0.001) As Boolean
        If curve1 Is Nothing OrElse curve2 Is Nothing Then Return False
        If curve1.StartPoint Is Nothing OrElse curve1.EndPoint Is Nothing Then Return False
        If curve2.StartPoint Is Nothing OrElse curve2.EndPoint Is Nothing Then Return False

        Dim vx1 As Double = curve1.EndPoint.X - curve1.StartPoint.X
        Dim vy1 As Double = curve1.EndPoint.Y - curve1.StartPoint.Y
        Dim vx2 As Double = curve2.EndPoint.X - curve2.StartPoint.X
        Dim vy2 As Double = curve2.EndPoint.Y - curve2.StartPoint.Y
        Dim dot As Double = vx1 * vx2 + vy1 * vy2

        Return Math.Abs(dot) < tolerance
    End Function

    ''' <summary>
    ''' Treats curves as parallel when the unnormalized cross product of their directions is under
    ''' tolerance. They must also be aligned: their midpoints must share an X or a Y within
    ''' tolerance. Two horizontal segments stacked at the same X midpoint, or lying on one line with
    ''' the same Y, both pass.
    ''' </summary>
    Private Function AreParallelAndAligned(ByVal curve1 As Inventor.DrawingCurve, ByVal curve2 As Inventor.DrawingCurve, Optional ByVal tolerance As Double = 0.001) As Boolean
        If curve1 Is Nothing OrElse curve2 Is Nothing Then Return False
        If curve1.StartPoint Is Nothing OrElse curve1.EndPoint Is Nothing Then Return False
        If curve2.StartPoint Is Nothing OrElse curve2.EndPoint Is Nothing Then Return False

        Dim vx1 As Double = curve1.EndPoint.X - curve1.StartPoint.X
        Dim vy1 As Double = curve1.EndPoint.Y - curve1.StartPoint.Y
        Dim vx2 As Double = curve2.EndPoint.X - curve2.StartPoint.X
        Dim vy2 As Double = curve2.EndPoint.Y - curve2.StartPoint.Y
        Dim cross As Double = vx1 * vy2 - vy1 * vx2

        If Math.Abs(cross) >= tolerance Then Return False

        Dim xAligned As Boolean = Math.Abs(curve1.MidPoint.X - curve2.MidPoint.X) < tolerance
        Dim yAligned As Boolean = Math.Abs(curve1.MidPoint.Y - curve2.MidPoint.Y) < tolerance
        Return xAligned OrElse yAligned
    End Function

    ''' <summary>
    ''' Only endpoints are compared, each against each, so curves that cross or touch mid-span do
    ''' not count as sharing a point.
    ''' </summary>
    Private Function HasCommonPoint(ByVal curve1 As Inventor.DrawingCurve, ByVal curve2 As Inventor.DrawingCurve, Optional ByVal tolerance As Double = 0.001) As Boolean
        If curve1 Is Nothing OrElse curve2 Is Nothing Then Return False
        If curve1.StartPoint Is Nothing OrElse curve1.EndPoint Is Nothing Then Return False
        If curve2.StartPoint Is Nothing OrElse curve2.EndPoint Is Nothing Then Return False

        Return curve1.StartPoint.DistanceTo(curve2.StartPoint) < tolerance OrElse
               curve1.StartPoint.DistanceTo(curve2.EndPoint) < tolerance OrElse
               curve1.EndPoint.DistanceTo(curve2.StartPoint) < tolerance OrElse
               curve1.EndPoint.DistanceTo(curve2.EndPoint) < tolerance
    End Function

    ''' <summary>
    ''' Checks whether the curve's midpoint falls inside the diameter curve's extent, widened by
    ''' toleranceOffset on both ends. The X extent is used when isHorizontal, the Y extent
    ''' otherwise. Example: a diameter from X=2 to X=6 with offset 0.1 accepts midpoints from 1.9 to
    ''' 6.1 inclusive.
    ''' </summary>
    Private Function IsMidpointInsideDiameterSpan(ByVal curve As Inventor.DrawingCurve, ByVal diameterCurve As Inventor.DrawingCurve, ByVal isHorizontal As Boolean, ByVal toleranceOffset As Double) As Boolean
        If curve Is Nothing OrElse diameterCurve Is Nothing Then Return False
        If curve.MidPoint Is Nothing Then Return False

        Dim minBound As Double
        Dim maxBound As Double
        Dim curveMidValue As Double

        If isHorizontal Then
            minBound = Math.Min(diameterCurve.StartPoint.X, diameterCurve.EndPoint.X) - toleranceOffset
            maxBound = Math.Max(diameterCurve.StartPoint.X, diameterCurve.EndPoint.X) + toleranceOffset
            curveMidValue = curve.MidPoint.X
        Else
            minBound = Math.Min(diameterCurve.StartPoint.Y, diameterCurve.EndPoint.Y) - toleranceOffset
            maxBound = Math.Max(diameterCurve.StartPoint.Y, diameterCurve.EndPoint.Y) + toleranceOffset
            curveMidValue = curve.MidPoint.Y
        End If

        Return curveMidValue >= minBound AndAlso curveMidValue <= maxBound
    End Function

    ''' <summary>
    ''' A zero-length curve passes both this test and IsVerticalCurve.
    ''' </summary>
    Private Function IsHorizontalCurve(ByVal curve As Inventor.DrawingCurve) As Boolean
        If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then
            Return False
        End If

        Return Math.Abs(curve.StartPoint.Y - curve.EndPoint.Y) < AXIS_TOL
    End Function

    Private Function IsVerticalCurve(ByVal curve As Inventor.DrawingCurve) As Boolean
        If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then
            Return False
        End If

        Return Math.Abs(curve.StartPoint.X - curve.EndPoint.X) < AXIS_TOL
    End Function

    ''' <summary>
    ''' Gives the low end of a curve's extent along X for horizontal, along Y otherwise; MaxAxis
    ''' gives the high end.
    ''' </summary>
    Private Function MinAxis(ByVal info As CurveInfo, ByVal horizontal As Boolean) As Double
        Return If(horizontal, Math.Min(info.StartPoint.X, info.EndPoint.X), Math.Min(info.StartPoint.Y, info.EndPoint.Y))
    End Function

    Private Function MaxAxis(ByVal info As CurveInfo, ByVal horizontal As Boolean) As Double
        Return If(horizontal, Math.Max(info.StartPoint.X, info.EndPoint.X), Math.Max(info.StartPoint.Y, info.EndPoint.Y))
    End Function

    ''' <summary>
    ''' Ranks curve kinds: Sloped 0, Vertical 1, Horizontal 2, and 9 for anything else, so an
    ''' ascending comparison puts sloped curves first.
    ''' </summary>
    Private Function CarrierScore(ByVal info As CurveInfo) As Integer
        Select Case info.Kind
            Case CurveKind.Sloped
                Return 0
            Case CurveKind.Vertical
                Return 1
            Case CurveKind.Horizontal
                Return 2
            Case Else
                Return 9
        End Select
    End Function

    ''' <summary>
    ''' Uses a per-axis box test with inclusive bounds, not a Euclidean distance, so points
    ''' differing by tol in both X and Y still match.
    ''' </summary>
    Private Function IsSamePoint(ByVal a As Inventor.Point2d, ByVal b As Inventor.Point2d, ByVal tol As Double) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return Math.Abs(a.X - b.X) <= tol AndAlso Math.Abs(a.Y - b.Y) <= tol
    End Function

    ''' <summary>
    ''' A missing point gives Double.MaxValue, so it ranks last in any nearest-distance search.
    ''' </summary>
    Private Function Distance2d(ByVal a As Inventor.Point2d, ByVal b As Inventor.Point2d) As Double
        If a Is Nothing OrElse b Is Nothing Then Return Double.MaxValue
        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Uses half of coneAngle as the angle whose tangent relates radial step to height. Example:
    ''' cone 2, thread 1 and angle π/2 give (2−1)/(2·tan(π/4)) = 0.5. A non-positive angle returns 0
    ''' instead of dividing by tan(0).
    ''' </summary>
    Private Function CalculateConeHeight(ByVal diameterCone As Double, ByVal diameterThread As Double, ByVal coneAngle As Double) As Double
        If coneAngle <= 0.0 Then Return 0.0
        Dim headAngle As Double = coneAngle / 2.0
        Return (diameterCone - diameterThread) / (2 * Math.Tan(headAngle))
    End Function

    ''' <summary>
    ''' Returns the slant length of the countersink cone from the radial step and the height that
    ''' half the angle gives. Example: 2 and 1 with π/2 give dX = 0.5, dY = 0.5/tan(π/4) = 0.5, and
    ''' a result of √0.5 ≈ 0.707.
    ''' </summary>
    Private Function CalculateConeLongest(ByVal csinkDiameter As Double, ByVal holeDiameter As Double, ByVal csinkAngleRad As Double) As Double
        If csinkAngleRad <= 0.0 Then Return 0.0
        Dim dX As Double = (csinkDiameter - holeDiameter) / 2.0
        Dim dY As Double = dX / Math.Tan(csinkAngleRad / 2.0)
        Return Math.Sqrt(dX ^ 2 + dY ^ 2)
    End Function

    ''' <summary>
    ''' Measures, along the section's axis coordinate, how far a curve's midpoint lies from the
    ''' current hole axis. Any missing input or unknown axis gives Double.MaxValue, so such curves
    ''' lose every nearest-to-axis comparison.
    ''' </summary>
    Private Function DistanceCurveInfoToCurrentHoleAxis(ByVal req As SectionHoleDimensionRequest,
                                                    ByVal analysis As SectionHoleAnalysis,
                                                    ByVal info As CurveInfo) As Double

        If req Is Nothing OrElse analysis Is Nothing OrElse info Is Nothing Then
            Return Double.MaxValue
        End If

        Dim holeAxisCoord As Double = CurrentHoleAxisCoord(req, analysis)
        Dim infoAxisCoord As Double = CurveInfoAxisCoord(req, info)

        If Double.IsNaN(holeAxisCoord) OrElse Double.IsNaN(infoAxisCoord) Then
            Return Double.MaxValue
        End If

        Return Math.Abs(infoAxisCoord - holeAxisCoord)
    End Function

    ''' <summary>
    ''' Averages the two curves' midpoints and returns a new Point2d halfway between them; both
    ''' infos must carry start and end points.
    ''' </summary>
    Private Function MidPointBetween(ByVal a As CurveInfo, ByVal b As CurveInfo) As Inventor.Point2d
        Dim x1 As Double = (a.StartPoint.X + a.EndPoint.X) / 2.0
        Dim y1 As Double = (a.StartPoint.Y + a.EndPoint.Y) / 2.0
        Dim x2 As Double = (b.StartPoint.X + b.EndPoint.X) / 2.0
        Dim y2 As Double = (b.StartPoint.Y + b.EndPoint.Y) / 2.0

        Return _inventor.TransientGeometry.CreatePoint2d((x1 + x2) / 2.0, (y1 + y2) / 2.0)
    End Function

    ''' <summary>
    ''' Accepts a curve when its axis coordinate lies within half the larger of the feature and hole
    ''' diameters, scaled to the sheet, plus a margin of at least 0.03. Example: diameters 10 and 8
    ''' at scale 0.5, with LENGTH_TOL·0.5 under 0.03, give 10·0.5/2 + 0.03 = 2.53. When the hole
    ''' axis cannot be found the check passes, so it never filters everything out.
    ''' </summary>
    Private Function CurveInfoInsideCurrentHoleWindow(ByVal req As SectionHoleDimensionRequest,
                                                  ByVal analysis As SectionHoleAnalysis,
                                                  ByVal info As CurveInfo,
                                                  ByVal featureDiameterModel As Double) As Boolean

        If req Is Nothing OrElse info Is Nothing Then Return False

        ' Passes featureDiameterModel so that the axis can come from exact diameter curves before
        ' the curve-group average.
        Dim holeAxisCoord As Double = CurrentHoleAxisCoord(req, analysis, featureDiameterModel)
        If Double.IsNaN(holeAxisCoord) Then Return True

        Dim infoAxisCoord As Double = CurveInfoAxisCoord(req, info)
        If Double.IsNaN(infoAxisCoord) Then Return False

        Dim windowModel As Double = Math.Max(featureDiameterModel, analysis.HoleDiameter)
        Dim halfWindowSheet As Double =
        windowModel * req.Scale / 2.0 +
        Math.Max(0.03, LENGTH_TOL * req.Scale)

        Dim ok As Boolean = Math.Abs(infoAxisCoord - holeAxisCoord) <= halfWindowSheet

        If Not ok AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("LOCAL WINDOW REJECT | center=" & Fmt(holeAxisCoord) &
            " | coord=" & Fmt(infoAxisCoord) &
            " | halfWindowSheet=" & Fmt(halfWindowSheet) &
            " | curve=" & info.ToLogText())
        End If

        Return ok
    End Function

    ''' <summary>
    ''' Requires the midpoint of the two curves' axis coordinates to sit on the hole axis within the
    ''' same minimum 0.03 margin. Example: coordinates 4.0 and 6.0 center at 5.0 and pass for an
    ''' axis at 5.02. An unknown axis accepts the pair; a curve without points rejects it.
    ''' </summary>
    Private Function PairCenteredOnCurrentHole(ByVal req As SectionHoleDimensionRequest,
                                           ByVal analysis As SectionHoleAnalysis,
                                           ByVal a As CurveInfo,
                                           ByVal b As CurveInfo) As Boolean

        Dim holeAxisCoord As Double = CurrentHoleAxisCoord(req, analysis)

        If Double.IsNaN(holeAxisCoord) Then Return True

        Dim coordA As Double = CurveInfoAxisCoord(req, a)
        Dim coordB As Double = CurveInfoAxisCoord(req, b)

        If Double.IsNaN(coordA) OrElse Double.IsNaN(coordB) Then Return False

        Dim pairCenter As Double = (coordA + coordB) / 2.0
        Dim tol As Double = Math.Max(0.03, LENGTH_TOL * req.Scale)

        Dim ok As Boolean = Math.Abs(pairCenter - holeAxisCoord) <= tol

        If Not ok AndAlso RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("LOCAL PAIR REJECT | center=" & Fmt(holeAxisCoord) &
            " | pairCenter=" & Fmt(pairCenter) &
            " | first=" & a.ToLogText() &
            " | second=" & b.ToLogText())
        End If

        Return ok
    End Function

    ''' <summary>
    ''' Finds the hole axis coordinate on the sheet through a fixed priority. First comes the median
    ''' of exact-diameter curves of the section's kind, then the mean of the request's curve-group
    ''' midpoints, then the shortest curve's midpoint, then the anchor curve's midpoint. NaN means
    ''' none applied, or an exception occurred.
    ''' </summary>
    Private Function CurrentHoleAxisCoord(ByVal req As SectionHoleDimensionRequest,
                                      ByVal analysis As SectionHoleAnalysis,
                                      Optional ByVal featureDiameterModel As Double = 0.0) As Double
        Try
            ' Ưu tiên 1: lấy trục từ các curve khớp diameter
            If req IsNot Nothing AndAlso analysis IsNot Nothing AndAlso
           analysis.Profile IsNot Nothing AndAlso featureDiameterModel > 0.0 Then

                ' This uses the section orientation directly, unlike RequiredDiameterKind in
                ' ResolveEntrySideFromDiameterCurve.
                Dim requiredKind As CurveKind = If(req.IsHorizontalSection,
                                               CurveKind.Horizontal,
                                               CurveKind.Vertical)

                Dim exactAxisCoords As New List(Of Double)

                For Each info As CurveInfo In analysis.Profile.LineCurves
                    If info Is Nothing Then Continue For
                    If info.Kind <> requiredKind Then Continue For

                    If Not IsClose(info.ModelLength, featureDiameterModel, LENGTH_TOL) Then
                        Continue For
                    End If

                    Dim coord As Double = CurveInfoAxisCoord(req, info)
                    If Not Double.IsNaN(coord) Then
                        exactAxisCoords.Add(coord)
                    End If
                Next

                ' Nếu có curve khớp, dùng trung vị của chúng làm axis
                If exactAxisCoords.Count > 0 Then
                    ' The median keeps one stray matching curve from shifting the axis. Example:
                    ' coordinates 3, 1, 2, 5 sort to 1, 2, 3, 5; the count is even, so the axis is
                    ' (2+3)/2 = 2.5. With three values, index 1 is taken.
                    exactAxisCoords.Sort()
                    Dim axisCoord As Double = If(exactAxisCoords.Count Mod 2 = 1,
                                                exactAxisCoords(exactAxisCoords.Count \ 2),
                                                (exactAxisCoords(exactAxisCoords.Count \ 2 - 1) +
                                                 exactAxisCoords(exactAxisCoords.Count \ 2)) / 2.0)

                    If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                        Log("CURRENT HOLE AXIS BY EXACT DIAMETER | featureDia=" & Fmt(featureDiameterModel) &
                        " | center=" & Fmt(axisCoord) & " | exactCount=" & exactAxisCoords.Count.ToString())
                    End If

                    Return axisCoord
                End If
            End If

            ' Ưu tiên 2: trung bình từ curve group
            If req IsNot Nothing AndAlso req.CurveGroup IsNot Nothing Then
                Dim centers As New List(Of Double)

                For Each curve As Inventor.DrawingCurve In req.CurveGroup
                    If curve Is Nothing OrElse curve.MidPoint Is Nothing Then Continue For
                    ' For horizontal sections the axis is measured in X, for vertical ones in Y,
                    ' matching CurveInfoAxisCoord.
                    centers.Add(If(req.IsHorizontalSection, curve.MidPoint.X, curve.MidPoint.Y))
                Next

                If centers.Count > 0 Then
                    Dim avg As Double = centers.Average()

                    If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                        Log("CURRENT HOLE AXIS BY CURVEGROUP | center=" & Fmt(avg) & " | count=" & centers.Count.ToString())
                    End If

                    Return avg
                End If
            End If

            ' Fallback 1: shortest curve (cò suốt)
            If analysis IsNot Nothing AndAlso analysis.ShortestCurve IsNot Nothing AndAlso analysis.ShortestCurve.MidPoint IsNot Nothing Then
                Return If(req.IsHorizontalSection, analysis.ShortestCurve.MidPoint.X, analysis.ShortestCurve.MidPoint.Y)
            End If

            ' Fallback 2: anchor curve
            If analysis IsNot Nothing AndAlso analysis.AnchorCurve IsNot Nothing AndAlso analysis.AnchorCurve.MidPoint IsNot Nothing Then
                Return If(req.IsHorizontalSection, analysis.AnchorCurve.MidPoint.X, analysis.AnchorCurve.MidPoint.Y)
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("CURRENT HOLE AXIS FAIL | " & ex.GetType().Name & " | " & ex.Message)
            End If
        End Try

        Return Double.NaN
    End Function
#End Region

#Region "=== CURVE INFO -> MODEL AXIS HELPERS ==="
    ''' <summary>
    ''' Returns the curve's midpoint along the section's measuring axis: X for horizontal sections,
    ''' Y otherwise. It gives NaN on missing data so that callers can tell it apart from a real
    ''' coordinate.
    ''' </summary>
    Private Function CurveInfoAxisCoord(ByVal req As SectionHoleDimensionRequest,
                                    ByVal info As CurveInfo) As Double
        If req Is Nothing OrElse info Is Nothing Then Return Double.NaN
        If info.StartPoint Is Nothing OrElse info.EndPoint Is Nothing Then Return Double.NaN

        If req.IsHorizontalSection Then
            Return (info.StartPoint.X + info.EndPoint.X) / 2.0
        Else
            Return (info.StartPoint.Y + info.EndPoint.Y) / 2.0
        End If
    End Function

    ''' <summary>
    ''' Accepts a curve when its start point, end point or drawing-curve midpoint lies inside the
    ''' hole window, checked in that order. This is looser than CurveInfoInsideCurrentHoleWindow,
    ''' which tests only the midpoint coordinate.
    ''' </summary>
    Private Function CurveInfoTouchesCurrentHoleWindow(ByVal req As SectionHoleDimensionRequest,
                                                   ByVal analysis As SectionHoleAnalysis,
                                                   ByVal info As CurveInfo,
                                                   ByVal featureDiameterModel As Double) As Boolean
        If info Is Nothing Then Return False

        If PointInsideCurrentHoleWindow(req, analysis, info.StartPoint, featureDiameterModel) Then Return True
        If PointInsideCurrentHoleWindow(req, analysis, info.EndPoint, featureDiameterModel) Then Return True

        ' Reading the underlying drawing curve may throw; such a failure is treated as not
        ' touching rather than stopping the caller.
        Try
            If info.Curve IsNot Nothing AndAlso info.Curve.MidPoint IsNot Nothing Then
                If PointInsideCurrentHoleWindow(req, analysis, info.Curve.MidPoint, featureDiameterModel) Then Return True
            End If
        Catch
        End Try

        Return False
    End Function
#End Region

#Region "=== HOLE WINDOW / IDENTITY HELPERS ==="
    ''' <summary>
    ''' Applies the window test to a single point. The axis here comes without the feature diameter,
    ''' so it is taken from the curve group or a fallback curve rather than from exact diameter
    ''' curves. An unknown axis accepts every point.
    ''' </summary>
    Private Function PointInsideCurrentHoleWindow(ByVal req As SectionHoleDimensionRequest,
                                               ByVal analysis As SectionHoleAnalysis,
                                               ByVal point As Inventor.Point2d,
                                               ByVal featureDiameterModel As Double) As Boolean
        If req Is Nothing OrElse point Is Nothing Then Return False

        Dim holeAxisCoord As Double = CurrentHoleAxisCoord(req, analysis)
        If Double.IsNaN(holeAxisCoord) Then Return True

        Dim pointAxisCoord As Double = If(req.IsHorizontalSection, point.X, point.Y)

        ' The window width falls back first to the feature diameter and then to 1.0 model unit, so
        ' a missing or zero diameter still yields a usable window.
        Dim windowModel As Double = Math.Max(featureDiameterModel, If(analysis Is Nothing, 0.0, analysis.HoleDiameter))
        If windowModel <= 0.0 Then windowModel = featureDiameterModel
        If windowModel <= 0.0 Then windowModel = 1.0

        Dim halfWindowSheet As Double =
        windowModel * req.Scale / 2.0 +
        Math.Max(0.03, LENGTH_TOL * req.Scale)

        Return Math.Abs(pointAxisCoord - holeAxisCoord) <= halfWindowSheet
    End Function

    ''' <summary>
    ''' Returns 0 when the axis is unknown, so every point then ties as nearest; this differs from
    ''' DistanceCurveInfoToCurrentHoleAxis, which returns MaxValue.
    ''' </summary>
    Private Function DistancePointToCurrentHoleAxis(ByVal req As SectionHoleDimensionRequest,
                                                ByVal analysis As SectionHoleAnalysis,
                                                ByVal point As Inventor.Point2d) As Double
        If req Is Nothing OrElse point Is Nothing Then Return Double.MaxValue

        Dim holeAxisCoord As Double = CurrentHoleAxisCoord(req, analysis)
        If Double.IsNaN(holeAxisCoord) Then Return 0.0

        Dim pointAxisCoord As Double = If(req.IsHorizontalSection, point.X, point.Y)
        Return Math.Abs(pointAxisCoord - holeAxisCoord)
    End Function

    ''' <summary>
    ''' Moves a boundary point onto the centerline along the measuring axis. For horizontal sections
    ''' it takes X from the centerline start and keeps the boundary Y; otherwise it keeps X and
    ''' takes Y from the centerline. Any missing input or failure returns the boundary point
    ''' unchanged.
    ''' </summary>
    Private Function CenterlineAxisPointForDiameterCandidate(ByVal req As SectionHoleDimensionRequest,
                                                         ByVal boundaryPoint As Inventor.Point2d,
                                                         ByVal centerLine As Inventor.Centerline) As Inventor.Point2d
        If req Is Nothing OrElse boundaryPoint Is Nothing OrElse centerLine Is Nothing Then Return boundaryPoint

        Try
            If req.IsHorizontalSection Then
                Return _inventor.TransientGeometry.CreatePoint2d(centerLine.StartPoint.X, boundaryPoint.Y)
            Else
                Return _inventor.TransientGeometry.CreatePoint2d(boundaryPoint.X, centerLine.StartPoint.Y)
            End If
        Catch
            Return boundaryPoint
        End Try
    End Function

    ''' <summary>
    ''' Looks up the direct hole map before the pattern map, so a curve present in both resolves to
    ''' its direct hole feature.
    ''' </summary>
    Private Function GetMappedHole(ByVal curve As Inventor.DrawingCurve,
                               ByVal curveToHoleMap As Dictionary(Of Inventor.DrawingCurve, Inventor.HoleFeature),
                               ByVal curveToPatternMap As Dictionary(Of Inventor.DrawingCurve, Inventor.HoleFeature)) As Inventor.HoleFeature
        If curve Is Nothing Then Return Nothing

        If curveToHoleMap IsNot Nothing AndAlso curveToHoleMap.ContainsKey(curve) Then
            Return curveToHoleMap(curve)
        End If

        If curveToPatternMap IsNot Nothing AndAlso curveToPatternMap.ContainsKey(curve) Then
            Return curveToPatternMap(curve)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches by reference first, then by case-insensitive name from SafeName. A blank name never
    ''' matches, so two unnamed features are not treated as the same.
    ''' </summary>
    Private Function SameHoleFeature(ByVal a As Inventor.HoleFeature, ByVal b As Inventor.HoleFeature) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If Object.ReferenceEquals(a, b) Then Return True

        Dim idA As String = SafeName(a)
        Dim idB As String = SafeName(b)

        Return Not String.IsNullOrWhiteSpace(idA) AndAlso
           String.Equals(idA, idB, System.StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

#Region "=== COPY CẤU TRÚC ==="
    ''' <summary>
    ''' Tapped holes with tap info report TapInfo.MinorDiameterMin divided by ten; other holes
    ''' report the HoleDiameter parameter value. Any failure gives 0, which callers such as the
    ''' window helpers treat as no diameter.
    ''' </summary>
    Private Function GetHoleDiameter(ByVal hole As Inventor.HoleFeature) As Double
        Try
            If hole Is Nothing Then Return 0.0

            If hole.Tapped AndAlso hole.TapInfo IsNot Nothing Then
                Return hole.TapInfo.MinorDiameterMin / 10.0
            Else
                Return SafeParamValue(hole.HoleDiameter)
            End If
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 both for a missing parameter and for a failed read, so callers cannot tell either
    ''' case from a real zero value.
    ''' </summary>
    Private Function SafeParamValue(ByVal param As Inventor.Parameter) As Double
        Try
            If param Is Nothing Then Return 0.0
            Return CDbl(param.Value)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Gives Nothing on a missing parameter or a failed read, leaving callers to treat the
    ''' tolerance as absent.
    ''' </summary>
    Private Function SafeParamTolerance(ByVal param As Inventor.Parameter) As Inventor.Tolerance
        Try
            If param Is Nothing Then Return Nothing
            Return param.Tolerance
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns ThreadDepth.Value as read, without the divide-by-ten used for the thread diameters,
    ''' and 0 when any part of the chain is missing or throws.
    ''' </summary>
    Private Function SafeThreadDepth(ByVal hole As Inventor.HoleFeature) As Double
        Try
            If hole IsNot Nothing AndAlso hole.TapInfo IsNot Nothing AndAlso hole.TapInfo.ThreadDepth IsNot Nothing Then
                Return hole.TapInfo.ThreadDepth.Value
            End If
        Catch
        End Try

        Return 0.0
    End Function

    ''' <summary>
    ''' Divides TapInfo.MajorDiameterMax by ten, as GetHoleDiameter does for the minor diameter, and
    ''' gives 0 on a missing hole, missing tap info or an exception.
    ''' </summary>
    Private Function SafeMajorThreadDiameter(ByVal hole As Inventor.HoleFeature) As Double
        Try
            If hole Is Nothing OrElse hole.TapInfo Is Nothing Then Return 0.0
            Return hole.TapInfo.MajorDiameterMax / 10.0
        Catch
            Return 0.0
        End Try
    End Function
#End Region


End Class
