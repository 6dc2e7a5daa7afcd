''' <summary>
''' METODA CENTERLINE: the target face's two centre lines, and the row of METODA LINI (count,
''' pitches, AUTO ROZSTAW, dowels on the outermost pair) on the long one. No edge is picked: the
''' face's own straight edges give its extent.
''' </summary>
Public Class RoboHolePattern_Wzor2_CenterLines
    Inherits RoboHolePattern_Wzor3_LineBetweenEdges

    Public Sub New(invApp As Inventor.Application, executor As IRoboHoleExecutor)
        MyBase.New(invApp, executor)
    End Sub

    ''' <summary>
    ''' The face's extent is taken along its longest straight edge and across it, so the centre
    ''' lines are those of its bounding rectangle in that direction; the long one runs along the
    ''' longest edge.
    ''' </summary>
    Public Overloads Function Execute(targetDef As Inventor.PartComponentDefinition, faceProxy As Inventor.FaceProxy, wz As WzSettings,
                                      prm As RoboHolePatternParams, autoPitch As Boolean) As Boolean
        Try
            Dim hs As PatternHoleSettings = Nothing
            Dim sk As Inventor.PlanarSketch = StartRowSketch(targetDef, faceProxy, wz, prm, "WZOR2", hs)
            Dim lines As New List(Of Inventor.SketchLine)
            For Each ed As Inventor.Edge In CType(faceProxy.NativeObject, Inventor.Face).Edges
                If IsLinearEdge(ed) Then lines.Add(ProjectConstructionLine(sk, ed, "WZOR2"))
            Next
            If lines.Count = 0 Then Throw New Exception("WZOR2: płaszczyzna nie ma krawędzi prostych.")

            Dim longest = lines(0)
            For Each ln In lines
                If ln.Length > longest.Length Then longest = ln
            Next
            Dim u = LineDir(longest)
            Dim v = _tg.CreateVector2d(-u.Y, u.X)
            Dim uMin = Double.MaxValue, uMax = Double.MinValue, vMin = Double.MaxValue, vMax = Double.MinValue
            For Each ln In lines
                For Each p In {ln.StartSketchPoint.Geometry, ln.EndSketchPoint.Geometry}
                    uMin = Math.Min(uMin, p.X * u.X + p.Y * u.Y) : uMax = Math.Max(uMax, p.X * u.X + p.Y * u.Y)
                    vMin = Math.Min(vMin, p.X * v.X + p.Y * v.Y) : vMax = Math.Max(vMax, p.X * v.X + p.Y * v.Y)
                Next
            Next
            Dim at = Function(s As Double, t As Double) _tg.CreatePoint2d(u.X * s + v.X * t, u.Y * s + v.Y * t)
            Dim uMid = (uMin + uMax) / 2.0, vMid = (vMin + vMax) / 2.0

            sk.SketchLines.AddByTwoPoints(at(uMid, vMin), at(uMid, vMax)).Construction = True
            Return LayOutRow(targetDef, sk, hs, prm, autoPitch, at(uMin, vMid), at(uMax, vMid), "WZOR2")
        Catch ex As Exception
            ReportError(ex, "Execute")
            Return False
        End Try
    End Function

End Class
