''' <summary>
''' METODA LINI: holes in a row on the line midway between two parallel edges, running along a third
''' edge. The row (shared with METODA CENTERLINE) is symmetric about the middle of its working axis:
''' an odd count puts a hole in the middle (so the request's PatternMiddleMode, which no control
''' sets, is not read), and PITCH k is the distance between the two holes of the k-th pair counted
''' from the middle. With KOŁKI the outermost pair are the dowels (so the toolbar's count, 3-6 with
''' dowels, holds them). OFFSET is METODA OFFSETU's alone. Holes, dowels and sketch are made as
''' METODA OFFSETU makes them.
''' </summary>
Public Class RoboHolePattern_Wzor3_LineBetweenEdges
    Inherits RoboHolePattern_Wzor1_OffsetCornersAndDowels

    Public Sub New(invApp As Inventor.Application, executor As IRoboHoleExecutor)
        MyBase.New(invApp, executor)
    End Sub

    ''' <summary>
    ''' The working axis is the third edge laid onto the midline of edges 1 and 2: it runs along
    ''' edge 3 and ends where edge 3 ends (plainest reading of "parallel to the third").
    ''' </summary>
    Public Function Execute(targetDef As Inventor.PartComponentDefinition, faceProxy As Inventor.FaceProxy, wz As WzSettings,
                            prm As RoboHolePatternParams, autoPitch As Boolean,
                            e1 As Inventor.EdgeProxy, e2 As Inventor.EdgeProxy, e3 As Inventor.EdgeProxy) As Boolean
        Try
            Dim hs As PatternHoleSettings = Nothing
            Dim sk As Inventor.PlanarSketch = StartRowSketch(targetDef, faceProxy, wz, prm, "WZOR3", hs)
            Dim l1 = ProjectConstructionLine(sk, e1.NativeObject, "WZOR3")
            Dim l2 = ProjectConstructionLine(sk, e2.NativeObject, "WZOR3")
            Dim l3 = ProjectConstructionLine(sk, e3.NativeObject, "WZOR3")
            ' The same parallel tolerance as METODA OFFSETU's border matching (about 11.5°).
            If Math.Abs(Dot2(LineDir(l1), LineDir(l2))) < 0.98 Then
                Throw New Exception("WZOR3: krawędzie 1 i 2 muszą być równoległe.")
            End If

            ' A point of the midline: halfway between edge 1's midpoint and its foot on edge 2.
            Dim m1 = MidPointOfLine(l1)
            Dim f2 = FootOnLine(m1, l2.StartSketchPoint.Geometry, LineDir(l2))
            Dim c = _tg.CreatePoint2d((m1.X + f2.X) / 2.0, (m1.Y + f2.Y) / 2.0)
            Dim axisStart = FootOnLine(l3.StartSketchPoint.Geometry, c, LineDir(l3))
            Dim axisEnd = FootOnLine(l3.EndSketchPoint.Geometry, c, LineDir(l3))
            Return LayOutRow(targetDef, sk, hs, prm, autoPitch, axisStart, axisEnd, "WZOR3")
        Catch ex As Exception
            ReportError(ex, "Execute")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The sketch on the planar target face a row is laid out in. The hole settings are read
    ''' first, so a bad depth leaves no sketch behind.
    ''' </summary>
    Protected Function StartRowSketch(targetDef As Inventor.PartComponentDefinition, faceProxy As Inventor.FaceProxy, wz As WzSettings,
                                      prm As RoboHolePatternParams, tag As String, ByRef hs As PatternHoleSettings) As Inventor.PlanarSketch
        Dim face As Inventor.Face = faceProxy.NativeObject
        If Not IsPlanarFace(face) Then
            Throw New Exception(tag & ": wymagana płaska płaszczyzna (Planar Face).")
        End If
        hs = ReadHoleSettings(CType(targetDef.Document, Inventor.PartDocument).UnitsOfMeasure, wz, prm, tag)
        Return targetDef.Sketches.Add(face, False)
    End Function

    ''' <summary>
    ''' The foot of p on the line through origin along the unit direction dir.
    ''' </summary>
    Private Function FootOnLine(p As Inventor.Point2d, origin As Inventor.Point2d, dir As Inventor.Vector2d) As Inventor.Point2d
        Dim t As Double = (p.X - origin.X) * dir.X + (p.Y - origin.Y) * dir.Y
        Return _tg.CreatePoint2d(origin.X + dir.X * t, origin.Y + dir.Y * t)
    End Function

    ''' <summary>
    ''' The row on the working axis from a to b (sketch units, cm): the axis as a construction line,
    ''' a sketch point a hole, then the screw and dowel holes through the executor.
    ''' </summary>
    Protected Function LayOutRow(targetDef As Inventor.PartComponentDefinition, sk As Inventor.PlanarSketch, hs As PatternHoleSettings,
                                 prm As RoboHolePatternParams, autoPitch As Boolean, a As Inventor.Point2d, b As Inventor.Point2d,
                                 tag As String) As Boolean
        Dim doc As Inventor.PartDocument = CType(targetDef.Document, Inventor.PartDocument)
        Dim axisLine = sk.SketchLines.AddByTwoPoints(a, b)
        axisLine.Construction = True
        Dim lengthCm As Double = Distance(a, b)
        If lengthCm <= 0.0 Then Throw New Exception(tag & ": oś robocza ma zerową długość.")
        Dim dir = _tg.CreateVector2d((b.X - a.X) / lengthCm, (b.Y - a.Y) / lengthCm)

        Dim count As Integer = Math.Max(1, prm.HoleCount)
        Dim pitches As List(Of Double) = If(autoPitch, AutoPitchesCm(count, lengthCm, hs, tag), ManualPitchesCm(count, prm, doc.UnitsOfMeasure, tag))
        Dim offsets As New List(Of Double)
        If count Mod 2 = 1 Then offsets.Add(0.0)
        For Each p In pitches
            offsets.Add(-p / 2.0)
            offsets.Add(p / 2.0)
        Next
        ' Dowels need a screw beside them, so a row of fewer than 3 holes has none.
        Dim dowelCount As Integer = If(hs.UseDowels AndAlso count >= 3, 2, 0)

        Dim ts As Inventor.TransientObjects = _inv.TransientObjects
        Dim internalColl As Inventor.ObjectCollection = ts.CreateObjectCollection()
        Dim externalColl As Inventor.ObjectCollection = ts.CreateObjectCollection()
        For i = 0 To offsets.Count - 1
            Dim sp = sk.SketchPoints.Add(_tg.CreatePoint2d((a.X + b.X) / 2.0 + dir.X * offsets(i), (a.Y + b.Y) / 2.0 + dir.Y * offsets(i)), False)
            If i >= offsets.Count - dowelCount Then externalColl.Add(sp) Else internalColl.Add(sp)
        Next

        MakeHoles(targetDef, hs, internalColl, externalColl)
        sk.Solve()
        doc.Update()
        Return True
    End Function

    Private Function ManualPitchesCm(count As Integer, prm As RoboHolePatternParams, uom As Inventor.UnitsOfMeasure, tag As String) As List(Of Double)
        Dim exprs() As String = {NzStr(prm.Pitch1Expr, "60 mm"), NzStr(prm.Pitch2Expr, "120 mm"), NzStr(prm.Pitch3Expr, "180 mm")}
        Dim result As New List(Of Double)
        For k = 0 To count \ 2 - 1
            Dim v As Double = CDbl(uom.GetValueFromExpression(exprs(k), Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))
            If v <= 0 Then Throw New Exception(tag & ": PITCH " & (k + 1).ToString() & " musi być > 0.")
            result.Add(v)
        Next
        Return result
    End Function

    ''' <summary>
    ''' AUTO ROZSTAW: equal gaps, the widest on the WZOR3 step grid that keeps the outer hole
    ''' outlines the end margin inside the axis ends; the result must leave the minimum material
    ''' between outlines, the minimum first pitch and, for 4 holes, the minimum dowel-pair pitch.
    ''' An outline is the screw's nominal size or the dowel's diameter, the larger.
    ''' </summary>
    Private Function AutoPitchesCm(count As Integer, lengthCm As Double, hs As PatternHoleSettings, tag As String) As List(Of Double)
        Dim result As New List(Of Double)
        If count < 2 Then Return result
        Dim holeMm As Double = 0.0
        WzSettingsHelper.TryParseNominalMmFromSpec(hs.ScrewSize, holeMm)
        If hs.UseDowels Then holeMm = Math.Max(holeMm, hs.DowelDiaInternal * 10.0)
        Dim stepMm As Double = RoboHoleLimitPolicy.Wzor3AutoPitchStepMm
        Dim roomMm As Double = lengthCm * 10.0 - 2.0 * RoboHoleLimitPolicy.Wzor3AutoPitchEndMarginMm - holeMm
        Dim gapMm As Double = Math.Floor(roomMm / (count - 1) / stepMm + 0.000000001) * stepMm
        For k = 1 To count \ 2
            result.Add(If(count Mod 2 = 1, 2 * k, 2 * k - 1) * gapMm / 10.0)
        Next

        Dim fail As String = Nothing
        If gapMm - holeMm < RoboHoleLimitPolicy.Wzor3MinMaterialMm Then
            fail = "minimalny materiał " & RoboHoleLimitPolicy.Wzor3MinMaterialMm.ToString() & " mm"
        ElseIf result(0) * 10.0 < RoboHoleLimitPolicy.Wzor3AutoPitchMinPitch1Mm Then
            fail = "min. Pitch1 " & RoboHoleLimitPolicy.Wzor3AutoPitchMinPitch1Mm.ToString() & " mm"
        ElseIf count = 4 AndAlso hs.UseDowels AndAlso result(1) * 10.0 < RoboHoleLimitPolicy.Wzor3MinDowelPairPitchMmFor4Holes Then
            fail = "min. pitch kołków " & RoboHoleLimitPolicy.Wzor3MinDowelPairPitchMmFor4Holes.ToString() & " mm"
        End If
        If fail IsNot Nothing Then
            Throw New Exception(tag & ": AUTO ROZSTAW – oś robocza za krótka dla " & count.ToString() & " otworów (" & fail & ").")
        End If
        Return result
    End Function

End Class
