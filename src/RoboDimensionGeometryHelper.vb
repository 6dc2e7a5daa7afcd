''' <summary>
''' Supplies the planar geometry tests used when placing dimensions on Inventor drawing curves.
''' These cover distance and chord length, endpoint proximity, horizontal and vertical checks,
''' perpendicular and parallel checks, near-right-angle detection, a fixed-tolerance number compare
''' and a case-insensitive substring test. Every function is stateless and reads only its arguments.
''' Each works only from curve start, end and mid points, so arcs are treated by their chords. Null
''' handling differs between functions: some return a neutral value on Nothing, while the helpers
''' with no guards let the exception propagate to the caller.
''' </summary>
Friend Module RoboDimensionGeometryHelper

    ''' <summary>
    ''' Straight-line distance between two points. A missing point yields 0 instead of an error, so
    ''' a zero result cannot distinguish a missing point from coincident ones.
    ''' </summary>
    Friend Function Dystans2d(p1 As Inventor.Point2d, p2 As Inventor.Point2d) As Double
        If p1 Is Nothing OrElse p2 Is Nothing Then Return 0
        Dim dx = p2.X - p1.X
        Dim dy = p2.Y - p1.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Chord length from start to end point, not the true arc length, so a closed circle whose
    ''' endpoints coincide gives 0.
    ''' </summary>
    Friend Function DlugoscKrzywej(curve As Inventor.DrawingCurve) As Double
        If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then
            Return 0.0
        End If

        Dim dx = curve.EndPoint.X - curve.StartPoint.X
        Dim dy = curve.EndPoint.Y - curve.StartPoint.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Box test: each axis must differ by at most tol, inclusive. For example, (0,0) and (0.5,0.5)
    ''' with tol 0.5 count as close even though their true distance is about 0.707.
    ''' </summary>
    Friend Function PunktyBlisko(a As Inventor.Point2d, b As Inventor.Point2d, tol As Double) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return Math.Abs(a.X - b.X) <= tol AndAlso Math.Abs(a.Y - b.Y) <= tol
    End Function
    ''' <summary>
    ''' Fixed 0.001 tolerance on the Y difference. There is no null guard, so a curve without
    ''' endpoints throws.
    ''' </summary>
    Friend Function IsHorizontalCurve(curve As Inventor.DrawingCurve) As Boolean
        Return Math.Abs(curve.StartPoint.Y - curve.EndPoint.Y) < 0.001
    End Function
    Friend Function IsVerticalCurve(curve As Inventor.DrawingCurve) As Boolean
        Return Math.Abs(curve.StartPoint.X - curve.EndPoint.X) < 0.001
    End Function


    ''' <summary>
    ''' True when any of the four start/end pairings touch within the box tolerance. Curve direction
    ''' therefore does not matter.
    ''' </summary>
    Friend Function CzyKrzyweSaPolaczone(a As Inventor.DrawingCurve, b As Inventor.DrawingCurve, tol As Double) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False

        Return PunktyBlisko(a.StartPoint, b.StartPoint, tol) OrElse
               PunktyBlisko(a.StartPoint, b.EndPoint, tol) OrElse
               PunktyBlisko(a.EndPoint, b.StartPoint, tol) OrElse
               PunktyBlisko(a.EndPoint, b.EndPoint, tol)
    End Function

    ''' <summary>
    ''' Unlike CzyKrzyweSaPolaczone, this uses true Euclidean distance with a strict comparison and
    ''' has no null guards.
    ''' </summary>
    Friend Function HasCommonPoint(curve1 As Inventor.DrawingCurve, curve2 As Inventor.DrawingCurve, Optional tolerance As Double = 0.001) As Boolean

        If curve1.StartPoint.DistanceTo(curve2.StartPoint) < tolerance OrElse
           curve1.StartPoint.DistanceTo(curve2.EndPoint) < tolerance OrElse
           curve1.EndPoint.DistanceTo(curve2.StartPoint) < tolerance OrElse
           curve1.EndPoint.DistanceTo(curve2.EndPoint) < tolerance Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares the raw dot product of the unnormalised direction vectors, so the result scales
    ''' with both lengths. For example, (10,0.01) and (0,10) give a dot product of 0.1, which fails
    ''' the default 0.001 tolerance.
    ''' </summary>
    Friend Function ArePerpendicular(curve1 As Inventor.DrawingCurve, curve2 As Inventor.DrawingCurve, Optional tolerance As Double = 0.001) As Boolean

        If curve1.StartPoint Is Nothing OrElse curve1.EndPoint Is Nothing Then Return False
        If curve2.StartPoint Is Nothing OrElse curve2.EndPoint Is Nothing Then Return False

        Dim vec1 = curve1.EndPoint.VectorTo(curve1.StartPoint)
        Dim vec2 = curve2.EndPoint.VectorTo(curve2.StartPoint)

        Dim dot = vec1.X * vec2.X + vec1.Y * vec2.Y
        Return Math.Abs(dot) < tolerance
    End Function


    ''' <summary>
    ''' The raw cross product must be near zero for the curves to count as parallel. Then at least
    ''' one midpoint coordinate must match, meaning the curves sit on a common horizontal or
    ''' vertical line of centres.
    ''' </summary>
    Friend Function AreParallelAndAligned(curve1 As Inventor.DrawingCurve, curve2 As Inventor.DrawingCurve, Optional tolerance As Double = 0.001) As Boolean

        Dim vec1 = curve1.EndPoint.VectorTo(curve1.StartPoint)
        Dim vec2 = curve2.EndPoint.VectorTo(curve2.StartPoint)

        Dim cross = vec1.X * vec2.Y - vec1.Y * vec2.X
        Dim areParallel = Math.Abs(cross) < tolerance
        If Not areParallel Then Return False

        Dim mid1 = curve1.MidPoint
        Dim mid2 = curve2.MidPoint

        Dim sameX = Math.Abs(mid1.X - mid2.X) < tolerance
        Dim sameY = Math.Abs(mid1.Y - mid2.Y) < tolerance

        Return sameX OrElse sameY
    End Function

    ''' <summary>
    ''' Accepts angles whose absolute cosine is below 0.15, roughly 81.4° to 98.6° either way.
    ''' Degenerate curves (length ≤ 0.0001) and any exception both count as a right angle, so
    ''' callers get a permissive answer on bad input.
    ''' </summary>
    Friend Function CzyKatOkoło90Stopni(a As Inventor.DrawingCurve, b As Inventor.DrawingCurve) As Boolean
        Try
            Dim dx1 = a.EndPoint.X - a.StartPoint.X
            Dim dy1 = a.EndPoint.Y - a.StartPoint.Y
            Dim dx2 = b.EndPoint.X - b.StartPoint.X
            Dim dy2 = b.EndPoint.Y - b.StartPoint.Y

            Dim dlugosc1 = Math.Sqrt(dx1 * dx1 + dy1 * dy1)
            Dim dlugosc2 = Math.Sqrt(dx2 * dx2 + dy2 * dy2)

            If dlugosc1 <= 0.0001 OrElse dlugosc2 <= 0.0001 Then Return True

            Dim cosinusKata = Math.Abs((dx1 * dx2 + dy1 * dy2) / (dlugosc1 * dlugosc2))
            Return cosinusKata < 0.15
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Absolute tolerance of 1e-6, independent of the magnitude of the values.
    ''' </summary>
    Friend Function AreEqual(d1 As Double, d2 As Double) As Boolean
        Return Math.Abs(d1 - d2) < 0.000001
    End Function

    ''' <summary>
    ''' Null, empty or whitespace-only strings on either side give False, not a match. The search is
    ''' ordinal and ignores case.
    ''' </summary>
    Friend Function ContainsIgnoreCase(haystack As String, needle As String) As Boolean
        If String.IsNullOrWhiteSpace(haystack) OrElse String.IsNullOrWhiteSpace(needle) Then Return False
        Return haystack.IndexOf(needle, StringComparison.OrdinalIgnoreCase) >= 0
    End Function
End Module
