Imports COMMON_LOG
Imports System.IO
Imports System.ComponentModel
Imports System.Net.Mime.MediaTypeNames
Imports System.Drawing.Text
Imports ROBO_SHARED

Public Class ShaftDetector

#Region "Public"
    ''' <summary>
    ''' Source of TransientGeometry, used to build the 2D points in FindShaftViewOnDrawing.
    ''' </summary>
    Private ReadOnly _app As Inventor.Application
    ''' <summary>
    ''' The constructor overwrites this, so it refers to the most recently constructed detector.
    ''' </summary>
    Public Shared Current As ShaftDetector
    ''' <summary>
    ''' AnalyzeBody resets these result properties to their defaults and fills them only when the
    ''' body passes every test, so a failed analysis leaves IsShaft False with a zero radius,
    ''' diameter and length.
    ''' </summary>
    Public Property IsShaft As Boolean
    Public Property AxisRadius As Double
    Public Property AxisDiameter As Double
    Public Property AxisLengthExact As Double
    Public Property Axis As Inventor.UnitVector
    Public Property AxisPoint As Inventor.Point
#End Region

    ''' <summary>
    ''' Scratch values written by IsBodyACylinder before its length-to-radius check, so they can
    ''' hold numbers even when that check fails; AnalyzeBody copies them into the public properties
    ''' only on success.
    ''' </summary>
    Private _lastROuter As Double
    Private _lastAxialLen As Double
    Private _lastAxisPoint As Inventor.Point

    Public Sub New(app As Inventor.Application)
        _app = app
        ShaftDetector.Current = Me
    End Sub

    ''' <summary>
    ''' Clears the previous result, runs the cylinder test and publishes axis, point, radius,
    ''' diameter and length only if it passes. Example: a body whose largest parallel cylinder has
    ''' radius 1 and whose vertices span 5 along the axis gives ratio 5, which lies within the
    ''' default range [0.25, infinity), so IsShaft becomes True with AxisDiameter 2.
    ''' </summary>
    Public Sub AnalyzeBody(body As Inventor.SurfaceBody,
                           Optional tolAbs As Double = 0.001,
                           Optional angTolDeg As Double = 1.0,
                           Optional minLenToRadius As Double = 0.25,
                           Optional maxLenToRadius As Double = Double.PositiveInfinity)

        ResetResult()

        Dim axisU As Inventor.UnitVector = Nothing
        Dim ok = IsBodyACylinder(body, tolAbs, axisU, angTolDeg, minLenToRadius, maxLenToRadius)

        If ok Then
            Me.IsShaft = True
            Me.Axis = axisU
            Me.AxisPoint = _lastAxisPoint
            Me.AxisRadius = _lastROuter
            Me.AxisDiameter = 2.0 * _lastROuter
            Me.AxisLengthExact = _lastAxialLen
        End If
    End Sub

    ''' <summary>
    ''' Chooses a seed axis from the largest-radius cylinder, cone or torus face, picks an outer
    ''' radius with cylinders taking priority over tori, then cones, then the seed radius, rejects
    ''' the body if any vertex lies farther from the axis than that radius plus tolerance, and
    ''' finally checks the axial length-to-radius ratio. axisU is set only when True is returned.
    ''' </summary>
    Private Function IsBodyACylinder(body As Inventor.SurfaceBody,
                                     tolAbs As Double,
                                     ByRef axisU As Inventor.UnitVector,
                                     Optional angTolDeg As Double = 1.0,
                                     Optional minLenToRadius As Double = 0.25,
                                     Optional maxLenToRadius As Double = Double.PositiveInfinity) As Boolean
        axisU = Nothing
        Dim tg = _app.TransientGeometry
        ' IsParallelTo receives this tolerance in radians, so the degree argument is converted
        ' once here.
        Dim ang_rad = angTolDeg * Math.PI / 180.0

        Dim cyls = body.Faces.Cast(Of Inventor.Face)().Where(Function(f) f.SurfaceType = Inventor.SurfaceTypeEnum.kCylinderSurface).ToList()
        Dim cones = body.Faces.Cast(Of Inventor.Face)().Where(Function(f) f.SurfaceType = Inventor.SurfaceTypeEnum.kConeSurface).ToList()
        Dim tori = body.Faces.Cast(Of Inventor.Face)().Where(Function(f) f.SurfaceType = Inventor.SurfaceTypeEnum.kTorusSurface).ToList()
        If cyls.Count = 0 AndAlso cones.Count = 0 AndAlso tori.Count = 0 Then Return False

        Dim axisList As New List(Of Tuple(Of Inventor.UnitVector, Inventor.Point, Double))

        For Each f In cyls
            Dim c = CType(f.Geometry, Inventor.Cylinder)
            axisList.Add(Tuple.Create(c.AxisVector, c.BasePoint, c.Radius))
        Next

        ' A cone has no single radius, so each one contributes the largest distance of its own
        ' vertices from its own axis.
        For Each f In cones
            Dim k = CType(f.Geometry, Inventor.Cone)
            Dim u = k.AxisVector
            Dim p = k.BasePoint
            Dim maxR = MaxRadOnFacesAlongAxis({f}, u, p)
            axisList.Add(Tuple.Create(u, p, maxR))
        Next

        ' Major plus minor radius is the outermost radius of the torus around its axis.
        For Each f In tori
            Dim t = CType(f.Geometry, Inventor.Torus)
            Dim u = t.AxisVector
            Dim p = t.CenterPoint
            Dim rPossible = t.MajorRadius + t.MinorRadius
            axisList.Add(Tuple.Create(u, p, rPossible))
        Next

        If axisList.Count = 0 Then Return False
        ' OrderByDescending is stable, so on equal radii the first entry wins, and cylinders were
        ' added before cones and tori.
        Dim seed = axisList.OrderByDescending(Function(x) x.Item3).First()
        Dim axU As Inventor.UnitVector = seed.Item1
        Dim axP As Inventor.Point = seed.Item2
        ' Clamping keeps a negative value out of the fallback radius, which would otherwise reach
        ' the <= 0 rejection below.
        Dim rSeed = Math.Max(seed.Item3, 0.0)

        ' Only direction is compared with the seed axis, not position, so any cylinder whose axis
        ' is parallel within the angle tolerance counts.
        Dim rMaxCyl As Double = 0.0
        For Each f In cyls
            Dim c = CType(f.Geometry, Inventor.Cylinder)
            If c.AxisVector.IsParallelTo(axU, ang_rad) Then
                If c.Radius > rMaxCyl Then rMaxCyl = c.Radius
            End If
        Next

        ' Tori are consulted only when no parallel cylinder was found.
        If rMaxCyl = 0.0 AndAlso tori.Count > 0 Then
            For Each f In tori
                Dim t = CType(f.Geometry, Inventor.Torus)
                If t.AxisVector.IsParallelTo(axU, ang_rad) Then
                    Dim rr = t.MajorRadius + t.MinorRadius
                    If rr > rMaxCyl Then rMaxCyl = rr
                End If
            Next
        End If

        Dim rMaxOther As Double = 0.0
        ' The cone fallback measures every cone's vertices against the seed axis, not each cone's
        ' own axis.
        If rMaxCyl = 0.0 AndAlso cones.Count > 0 Then
            rMaxOther = MaxRadOnFacesAlongAxis(cones, axU, axP)
        End If

        ' Example: with no parallel cylinder and no parallel torus, and cones whose vertices give
        ' 0, the seed radius is used; if that is also 0 the body is rejected.
        Dim rCandidate As Double = If(rMaxCyl > 0.0, rMaxCyl, If(rMaxOther > 0.0, rMaxOther, rSeed))
        If rCandidate <= 0.0 Then Return False

        ' Because the axis vector has unit length, the length of (vertex - axis point) x axis is
        ' the vertex's perpendicular distance from the axis line; the maximum over every vertex of
        ' the body is kept.
        Dim axV = axU.AsVector()
        Dim maxRadial As Double = 0.0
        For Each f In body.Faces
            For Each v In f.Vertices
                Dim r1 = axP.VectorTo(v.Point)
                Dim cross = r1.CrossProduct(axV)
                Dim d = cross.Length
                If d > maxRadial Then maxRadial = d
            Next
        Next

        ' The tolerance is the larger of the absolute value and 1e-4 of the radius. Example:
        ' radius 50 with tolAbs 0.001 gives rTol 0.005, so a vertex at 50.004 passes and one at
        ' 50.006 rejects the body.
        Dim rTol = Math.Max(tolAbs, rCandidate * 0.0001)
        If maxRadial > (rCandidate + rTol) Then
            Return False
        End If

        ' The projection of each vertex onto the axis gives its axial position, and the span is
        ' the length. If the body has no vertices, sMax - sMin is negative infinity, so the ratio
        ' check below rejects it.
        Dim sMin = Double.PositiveInfinity
        Dim sMax = Double.NegativeInfinity
        For Each f In body.Faces
            For Each v In f.Vertices
                Dim ax = axP.VectorTo(v.Point)
                Dim s = ax.DotProduct(axV)
                If s < sMin Then sMin = s
                If s > sMax Then sMax = s
            Next
        Next
        Dim axialLen = sMax - sMin
        ' These are stored before the ratio test, which is why AnalyzeBody reads them only after a
        ' True result.
        _lastROuter = rCandidate
        _lastAxialLen = axialLen
        _lastAxisPoint = axP

        ' Example: axial length 2 and radius 10 give ratio 0.2, below the default minimum 0.25, so
        ' a flat disc is rejected.
        Dim ratio = axialLen / rCandidate
        If ratio < minLenToRadius Then Return False
        If ratio > maxLenToRadius Then Return False

        axisU = axU
        Return True
    End Function

    ''' <summary>
    ''' Uses the same cross-product distance as the radial check in IsBodyACylinder; it returns 0
    ''' when the faces have no vertices.
    ''' </summary>
    Private Function MaxRadOnFacesAlongAxis(faces As IEnumerable(Of Inventor.Face),axisU As Inventor.UnitVector,axisP As Inventor.Point) As Double
        Dim maxR As Double = 0.0
        Dim axV = axisU.AsVector()
        For Each f In faces
            For Each v In f.Vertices
                Dim r1 = axisP.VectorTo(v.Point)
                Dim cross = r1.CrossProduct(axV)
                Dim d = cross.Length
                If d > maxR Then maxR = d
            Next
        Next
        Return maxR
    End Function

    ''' <summary>
    ''' Searches the named views in the caller's order and returns the first one where the largest
    ''' circle or arc, at most 15 in radius, encloses every sampled curve point. The tuple holds the
    ''' found flag, the view, a center-point intent on that curve, and the curve itself. It requires
    ''' a prior successful AnalyzeBody.
    ''' </summary>
    Public Function FindShaftViewOnDrawing(sheet As Inventor.Sheet,
                                           viewNames As IEnumerable(Of String)) _
                                           As Tuple(Of Boolean, Inventor.DrawingView, Inventor.GeometryIntent, Inventor.DrawingCurve)

        If Me.IsShaft = False Then
            Return Tuple.Create(Of Boolean, Inventor.DrawingView, Inventor.GeometryIntent, Inventor.DrawingCurve)(False, Nothing, Nothing, Nothing)
        End If
        If sheet Is Nothing OrElse viewNames Is Nothing Then
            Return Tuple.Create(Of Boolean, Inventor.DrawingView, Inventor.GeometryIntent, Inventor.DrawingCurve)(False, Nothing, Nothing, Nothing)
        End If

        Dim tg = _app.TransientGeometry
        ' Slack added to the enclosing radius, in the same sheet units as the curve points.
        Dim offsetTol As Double = 0.1


        ' Names that match no view on the sheet are skipped; the first name that matches is taken.
        For Each viewName As String In viewNames
            Dim targetView As Inventor.DrawingView = Nothing
            For Each v As Inventor.DrawingView In sheet.DrawingViews
                If v.Name = viewName Then
                    targetView = v
                    Exit For
                End If
            Next
            If targetView Is Nothing Then Continue For


            Dim centerLinePoint As Inventor.Point2d = Nothing
            Dim maxRadius As Double = 0.0
            Dim leftmostLineIntent As Inventor.GeometryIntent = Nothing

            Dim allPoints As New List(Of Inventor.Point2d)
            Dim leftmostLineRef As Inventor.DrawingCurve = Nothing
            ' Each curve backed by a model edge plays two roles: non-circle curves, arcs included,
            ' add their endpoints and midpoint to allPoints, and circles and arcs on an outer edge
            ' loop compete as the enclosing center.
            For Each sect As Inventor.DrawingCurve In targetView.DrawingCurves()
                Dim lineEdge = TryCast(sect.ModelGeometry, Inventor.Edge)
                If lineEdge Is Nothing Then Continue For

                If sect.CurveType <> Inventor.CurveTypeEnum.kCircleCurve Then

                    ' Curves whose evaluator throws simply add no points.
                    Try
                        Dim ev2d = sect.Evaluator2D
                        Dim startPt(1), endPt(1) As Double
                        ev2d.GetEndPoints(startPt, endPt)
                        allPoints.Add(tg.CreatePoint2d(startPt(0), startPt(1)))
                        allPoints.Add(tg.CreatePoint2d(endPt(0), endPt(1)))

                        Dim paramStart, paramEnd As Double
                        ev2d.GetParamExtents(paramStart, paramEnd)
                        ' GetPointAtParam takes parameter and result arrays, hence the one-element
                        ' and two-element buffers.
                        Dim midParam(0) As Double
                        midParam(0) = (paramStart + paramEnd) / 2.0
                        Dim midPtArray(1) As Double
                        ev2d.GetPointAtParam(midParam, midPtArray)
                        allPoints.Add(tg.CreatePoint2d(midPtArray(0), midPtArray(1)))
                    Catch
                    End Try
                End If
                If sect.ProjectedCurveType <> Inventor.Curve2dTypeEnum.kCircleCurve2d AndAlso sect.ProjectedCurveType <> Inventor.Curve2dTypeEnum.kCircularArcCurve2d Then Continue For

                Dim LineEdg = TryCast(sect.ModelGeometry, Inventor.Edge)
                If LineEdg Is Nothing Then Continue For

                For Each eu As Inventor.EdgeUse In LineEdg.EdgeUses
                    ' Only the first edge use on an outer loop is examined, because of the Exit
                    ' For below.
                    If Not eu.EdgeLoop.IsOuterEdgeLoop Then Continue For
                    Dim ccP = sect.CenterPoint

                    If ccP Is Nothing Then Continue For
                    Dim r As Double = 0.0
                    ' For a full circle, half the larger bounding-box side gives the radius, and
                    ' its center and one rim point are added to allPoints so the circle itself is
                    ' checked for containment.
                    If sect.CurveType = Inventor.CurveTypeEnum.kCircleCurve Then
                        Dim bb = sect.Evaluator2D.RangeBox
                        Dim dx = bb.MaxPoint.X - bb.MinPoint.X
                        Dim dy = bb.MaxPoint.Y - bb.MinPoint.Y
                        r = Math.Max(dx, dy) / 2.0
                        If r > 15 Then Continue For
                        allPoints.Add(ccP)
                        allPoints.Add(tg.CreatePoint2d(ccP.X + r, ccP.Y))
                    ElseIf sect.CurveType = Inventor.CurveTypeEnum.kCircularArcCurve Then
                        Dim midP = sect.MidPoint
                        r = ccP.DistanceTo(midP)
                        If r > 15 Then Continue For
                    End If
                    ' The strict comparison keeps the first curve among equal radii.
                    If r > maxRadius Then
                        centerLinePoint = ccP
                        maxRadius = r
                        leftmostLineIntent = sheet.CreateGeometryIntent(sect, Inventor.PointIntentEnum.kCenterPointIntent)
                        leftmostLineRef = sect
                    End If
                    Exit For
                Next
            Next
            ' The view is accepted only if every collected point lies within the chosen radius
            ' plus offsetTol of the center. Example: radius 5 accepts a point at distance 5.08 but
            ' not one at 5.2.
            If centerLinePoint IsNot Nothing AndAlso leftmostLineIntent IsNot Nothing AndAlso leftmostLineRef IsNot Nothing Then
                Dim allInside As Boolean = True
                For Each pt As Inventor.Point2d In allPoints
                    If centerLinePoint.DistanceTo(pt) > maxRadius + offsetTol Then
                        allInside = False
                        Exit For
                    End If
                Next

                If allInside Then
                    Return Tuple.Create(True, targetView, leftmostLineIntent, leftmostLineRef)
                End If
            End If
        Next

        Return Tuple.Create(Of Boolean, Inventor.DrawingView, Inventor.GeometryIntent, Inventor.DrawingCurve)(False, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Also clears the scratch fields, so values from an earlier body cannot leak into a new
    ''' result.
    ''' </summary>
    Private Sub ResetResult()
        Me.IsShaft = False
        Me.Axis = Nothing
        Me.AxisPoint = Nothing
        Me.AxisRadius = 0.0
        Me.AxisDiameter = 0.0
        Me.AxisLengthExact = 0.0
        _lastROuter = 0.0
        _lastAxialLen = 0.0
        _lastAxisPoint = Nothing
    End Sub

End Class
