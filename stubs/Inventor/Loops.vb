' Stand-in for Autodesk Inventor's API: a face's edge loops, found from its edges where no caller set
' them. Edges that meet end to end make one loop; a closed edge (a circle) is a loop alone. On a plane
' the widest loop is the outer one and the others are its holes; on any other surface every loop is
' outer.
Namespace Inventor
    Partial Public Class EdgeLoops
        Friend Shared Function OfFace(face As Face) As EdgeLoops
            Dim groups As New List(Of List(Of Edge))
            For Each e As Edge In If(TryCast(face.GetValue("Edges"), IEnumerable), New Edge() {})
                Dim joined = groups.Where(Function(g) g.Any(Function(x) Meet(x, e))).ToList()
                Dim merged As New List(Of Edge) From {e}
                For Each g In joined
                    merged.AddRange(g)
                    groups.Remove(g)
                Next
                groups.Add(merged)
            Next
            Dim widths = groups.Select(AddressOf Width).ToList()
            Dim outer = If(TypeOf face.GetValue("Geometry") Is Plane AndAlso groups.Count > 0, widths.IndexOf(widths.Max()), -1)
            Dim loops As New EdgeLoops()
            For i = 0 To groups.Count - 1
                Dim l As New EdgeLoop()
                l.SetValue("Edges", New Edges(groups(i)))
                l.IsOuterEdgeLoop = outer < 0 OrElse i = outer
                loops.AddItem(l)
            Next
            Return loops
        End Function

        Private Shared Function Ends(e As Edge) As List(Of Point)
            Dim g = TryCast(e.Geometry, StubObject)
            If g Is Nothing Then Return New List(Of Point)
            Return {g.GetValue("StartPoint"), g.GetValue("EndPoint")}.OfType(Of Point)().ToList()
        End Function

        Private Shared Function Meet(a As Edge, b As Edge) As Boolean
            Return Ends(a).Any(Function(p) Ends(b).Any(Function(q) Math.Abs(p.X - q.X) + Math.Abs(p.Y - q.Y) + Math.Abs(p.Z - q.Z) < 0.000001))
        End Function

        ' The span of a loop's end points, or its circle's diameter.
        Private Shared Function Width(loopEdges As List(Of Edge)) As Double
            Dim pts = loopEdges.SelectMany(AddressOf Ends).ToList()
            Dim span = If(pts.Count = 0, 0.0, Math.Sqrt((pts.Max(Function(p) p.X) - pts.Min(Function(p) p.X)) ^ 2 +
                                                         (pts.Max(Function(p) p.Y) - pts.Min(Function(p) p.Y)) ^ 2 +
                                                         (pts.Max(Function(p) p.Z) - pts.Min(Function(p) p.Z)) ^ 2))
            Dim circles = loopEdges.Select(Function(e) TryCast(e.Geometry, Circle)).Where(Function(c) c IsNot Nothing)
            Return Math.Max(span, If(circles.Any(), circles.Max(Function(c) 2 * CDbl(c.Radius)), 0.0))
        End Function
    End Class
End Namespace
