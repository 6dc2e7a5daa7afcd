Imports Inventor

Partial Module RoboShaftDimensionHelper

    ''' <summary>
    ''' True for a plain diameter step at the largest diameter (within minJumpSheet): the overall
    ''' dimension of the part already gives it, so it gets no diameter of its own.
    ''' </summary>
    Private Function CzyTylkoCalkowiteGabaryty(seg As ShaftSegment, maxDiaSheet As Double, minJumpSheet As Double) As Boolean
        If seg Is Nothing Then Return False
        If seg.HasThread OrElse seg.Kind <> ShaftSegmentDimensionKind.Diameter Then Return False
        Return Math.Abs(seg.DiameterOnSheet - maxDiaSheet) <= minJumpSheet
    End Function

    ''' <summary>
    ''' Stopień ze ściętymi płaszczyznami: zwykły wymiar pionowy między górną i dolną linią (rozstaw
    ''' płaszczyzn), z prefiksem kształtu (□, SW) przed wartością, tekst na wspólnej wysokości.
    ''' </summary>
    Private Sub DodajWymiarPlaskiSegmentu(tg As TransientGeometry, sheet As Sheet, seg As ShaftSegment, wspolneYTekstu As Double, enableLog As Boolean)
        If tg Is Nothing OrElse sheet Is Nothing OrElse seg Is Nothing OrElse seg.TopLine Is Nothing OrElse seg.BottomLine Is Nothing Then Return

        Try
            Dim xCL As Double = SegmentCenterX(seg)
            Dim gTop As GeometryIntent = sheet.CreateGeometryIntent(seg.TopLine.Curve, tg.CreatePoint2d(xCL, seg.YTop))
            Dim gBot As GeometryIntent = sheet.CreateGeometryIntent(seg.BottomLine.Curve, tg.CreatePoint2d(xCL, seg.YBottom))

            Dim dimObj As LinearGeneralDimension = sheet.DrawingDimensions.GeneralDimensions.AddLinear(
                tg.CreatePoint2d(xCL, (seg.YTop + seg.YBottom) / 2), gBot, gTop, DimensionTypeEnum.kVerticalDimensionType, True)
            If dimObj Is Nothing Then Return

            Dim prefix As String = If(seg.ChordDistanceReference Is Nothing, "", If(seg.ChordDistanceReference.SymbolPrefix, ""))
            If prefix <> "" Then dimObj.Text.FormattedText = LorbetorHoleTableHelper.EscapeXml(prefix) & "<DimensionValue/>"
            dimObj.Text.Origin = tg.CreatePoint2d(xCL, wspolneYTekstu)

            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "DIM FLAT OK | kind=" & seg.Kind.ToString() & " | x=" & F(xCL) & " | prefix=" & prefix & " | sizeSheet=" & F(seg.DiameterOnSheet))
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIM FLAT FAIL | " & ex.Message)
        End Try
    End Sub

    ''' <summary>Nearest reference by diameter, within max(1 mm, 15 %); Nothing otherwise.</summary>
    Private Function ZnajdzNajblizszaReferencjeSrednicy(diaMm As Double, refs As List(Of ShaftDiameterReference)) As ShaftDiameterReference
        If refs Is Nothing OrElse diaMm <= 0 Then Return Nothing
        Return refs.
            Where(Function(r) r IsNot Nothing AndAlso Math.Abs(r.DiameterMm - diaMm) <= Math.Max(1.0, diaMm * 0.15)).
            OrderBy(Function(r) Math.Abs(r.DiameterMm - diaMm)).
            FirstOrDefault()
    End Function

    ''' <summary>
    ''' Chord spacing seen in the side view as the step's height: spacing within max(0.2 mm, 2 %)
    ''' of the side size, the closest one.
    ''' </summary>
    Private Function ZnajdzRozstawPlaskiDlaSegmentu(diaMm As Double, chordDistanceRefs As List(Of ShaftChordDistanceReference)) As ShaftChordDistanceReference
        If chordDistanceRefs Is Nothing OrElse diaMm <= 0 Then Return Nothing
        Return chordDistanceRefs.
            Where(Function(c) c IsNot Nothing AndAlso Math.Abs(c.SpacingMm - diaMm) <= Math.Max(0.2, diaMm * 0.02)).
            OrderBy(Function(c) Math.Abs(c.SpacingMm - diaMm)).
            FirstOrDefault()
    End Function

    ''' <summary>
    ''' A square or hexagon (two or more pairs of flats) is a Flat step; one pair of flats on a round
    ''' shaft is a ChordDistance step, whose true diameter is dimensioned on the round view.
    ''' </summary>
    Private Function RodzajSegmentuZRozstawuCieciw(chordDistanceRef As ShaftChordDistanceReference) As ShaftSegmentDimensionKind
        If chordDistanceRef Is Nothing Then Return ShaftSegmentDimensionKind.Unreliable
        Return If(chordDistanceRef.IsFlatShape, ShaftSegmentDimensionKind.Flat, ShaftSegmentDimensionKind.ChordDistance)
    End Function

    ''' <summary>
    ''' True diameter of a shaft with one pair of flats: the smallest unthreaded circle larger than
    ''' the spacing that is not itself the spacing of another pair.
    ''' </summary>
    Private Function ZnajdzSredniceDlaRozstawuCieciw(chordDistanceRef As ShaftChordDistanceReference,
                                                     chordDistanceRefs As List(Of ShaftChordDistanceReference),
                                                     refs As List(Of ShaftDiameterReference)) As ShaftDiameterReference
        If chordDistanceRef Is Nothing OrElse refs Is Nothing Then Return Nothing
        Dim otherSpacings = If(chordDistanceRefs, New List(Of ShaftChordDistanceReference)()).
            Where(Function(c) c IsNot Nothing AndAlso c IsNot chordDistanceRef).Select(Function(c) c.SpacingMm).ToList()
        Return ZnajdzWiekszaSredniceDlaCieciwy(chordDistanceRef.SpacingMm,
            refs.Where(Function(r) r IsNot Nothing AndAlso Not otherSpacings.Any(Function(s) Math.Abs(s - r.DiameterMm) <= 0.05)).ToList())
    End Function

    ''' <summary>
    ''' Pary równoległych prostych na widoku kołowym (płaszczyzny na wałku): odcinki o zbliżonej
    ''' długości, naprzeciw siebie. Pary o jednym rozstawie tworzą jedną referencję; liczba par
    ''' (kierunków) mówi o kształcie: 2 pary = kwadrat (□), 3 = sześciokąt (SW).
    ''' </summary>
    Private Function PobierzReferencjeRozstawowPlaskichZWidokuKolowego(viewKolowy As DrawingView, skala As Double, tol As Double, enableLog As Boolean) As List(Of ShaftChordDistanceReference)
        Dim result As New List(Of ShaftChordDistanceReference)
        If viewKolowy Is Nothing Then Return result

        Dim lines As New List(Of DrawingCurve)
        Try
            For Each curve As DrawingCurve In viewKolowy.DrawingCurves(System.Reflection.Missing.Value)
                If curve IsNot Nothing AndAlso curve.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d AndAlso Not CzyKrzywaGwintu(curve) Then lines.Add(curve)
            Next
        Catch
        End Try

        Dim scl As Double = If(skala > 0, skala, 1.0)
        Dim pairs As New List(Of ShaftChordPairCandidate)

        For i As Integer = 0 To lines.Count - 1
            For j As Integer = i + 1 To lines.Count - 1
                Dim a1 As Point2d = lines(i).StartPoint, a2 As Point2d = lines(i).EndPoint
                Dim b1 As Point2d = lines(j).StartPoint, b2 As Point2d = lines(j).EndPoint
                Dim lenA As Double = RoboDimensionGeometryHelper.Dystans2d(a1, a2)
                Dim lenB As Double = RoboDimensionGeometryHelper.Dystans2d(b1, b2)
                If lenA <= tol * 3.0 OrElse lenB <= tol * 3.0 Then Continue For
                If Math.Abs(lenA - lenB) > Math.Max(lenA, lenB) * 0.5 Then Continue For

                Dim ux As Double = (a2.X - a1.X) / lenA, uy As Double = (a2.Y - a1.Y) / lenA
                Dim vx As Double = (b2.X - b1.X) / lenB, vy As Double = (b2.Y - b1.Y) / lenB
                ' Parallel within about 1 degree, either sense.
                If Math.Abs(ux * vy - uy * vx) > 0.0175 Then Continue For

                ' Spacing across the pair, and the two must face each other along the line.
                Dim spacing As Double = Math.Abs((b1.X - a1.X) * -uy + (b1.Y - a1.Y) * ux)
                If spacing <= tol * 3.0 Then Continue For
                Dim sB1 As Double = (b1.X - a1.X) * ux + (b1.Y - a1.Y) * uy
                Dim sB2 As Double = (b2.X - a1.X) * ux + (b2.Y - a1.Y) * uy
                If Math.Min(lenA, Math.Max(sB1, sB2)) - Math.Max(0.0, Math.Min(sB1, sB2)) <= 0 Then Continue For

                Dim angle As Double = Math.Atan2(uy, ux) * 180.0 / Math.PI
                If angle < 0 Then angle += 180.0
                If angle >= 180.0 Then angle -= 180.0

                pairs.Add(New ShaftChordPairCandidate With {
                    .CurveA = lines(i), .CurveB = lines(j), .SpacingOnSheet = spacing,
                    .SpacingMm = spacing / scl * 10.0, .AngleDeg = angle, .PairLength = Math.Min(lenA, lenB)})
            Next
        Next

        For Each pair In pairs.OrderByDescending(Function(p) p.PairLength)
            Dim existing = result.FirstOrDefault(Function(c) Math.Abs(c.SpacingOnSheet - pair.SpacingOnSheet) <= tol * 5.0)
            If existing Is Nothing Then
                result.Add(New ShaftChordDistanceReference With {
                    .CurveA = pair.CurveA, .CurveB = pair.CurveB, .SpacingOnSheet = pair.SpacingOnSheet,
                    .SpacingMm = pair.SpacingMm, .PairCount = 1, .SymbolPrefix = ""})
                Continue For
            End If

            ' Another direction with the same spacing is another pair of the same shape.
            Dim firstAngle As Double = pairs.First(Function(p) p.CurveA Is existing.CurveA AndAlso p.CurveB Is existing.CurveB).AngleDeg
            Dim diff As Double = Math.Abs(pair.AngleDeg - firstAngle) Mod 180.0
            If Math.Min(diff, 180.0 - diff) > 5.0 Then existing.PairCount += 1
        Next

        For Each c In result
            c.IsFlatShape = c.PairCount >= 2
            c.SymbolPrefix = If(c.PairCount = 2, "□", If(c.PairCount >= 3, "SW", ""))
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                Log(enableLog, "CHORD REF | spacingMm=" & F(c.SpacingMm) & " | pairs=" & c.PairCount.ToString() & " | flatShape=" & c.IsFlatShape.ToString() & " | prefix=" & c.SymbolPrefix)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Stopnie z jedną parą płaszczyzn mają na widoku bocznym wymiar rozstawu; ich prawdziwą
    ''' średnicę dostaje łuk na widoku kołowym (raz na referencję).
    ''' </summary>
    Private Sub DodajSredniceDlaChordDistanceNaWidokuKolowym(tg As TransientGeometry, sheet As Sheet, viewKolowy As DrawingView, segments As List(Of ShaftSegment), enableLog As Boolean)
        If tg Is Nothing OrElse sheet Is Nothing OrElse viewKolowy Is Nothing OrElse segments Is Nothing Then Return

        Dim done As New HashSet(Of ShaftDiameterReference)
        For Each seg In segments
            If seg Is Nothing OrElse seg.Kind <> ShaftSegmentDimensionKind.ChordDistance Then Continue For
            Dim diaRef As ShaftDiameterReference = If(seg.ChordDistanceReference Is Nothing, Nothing, seg.ChordDistanceReference.DiameterReference)
            If diaRef Is Nothing OrElse diaRef.Curve Is Nothing OrElse diaRef.Center Is Nothing OrElse Not done.Add(diaRef) Then Continue For

            Try
                ' The text goes up and right of the circle, at 45 degrees, 1 cm outside it.
                Dim r As Double = diaRef.DiameterOnSheet / 2.0
                Dim textPoint As Point2d = tg.CreatePoint2d(diaRef.Center.X + (r + 1.0) * 0.7071, diaRef.Center.Y + (r + 1.0) * 0.7071)
                Dim intent As GeometryIntent = sheet.CreateGeometryIntent(diaRef.Curve)
                sheet.DrawingDimensions.GeneralDimensions.AddDiameter(textPoint, intent, False, True)
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIM CHORD TRUE DIA OK | diaMm=" & F(diaRef.DiameterMm))
            Catch ex As Exception
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "DIM CHORD TRUE DIA FAIL | " & ex.Message)
            End Try
        Next
    End Sub

End Module
