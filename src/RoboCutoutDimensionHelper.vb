Imports Inventor

''' <summary>
''' Wymiary bazowe (ordinate) wycięć, które znalazł RoboCutoutDetector, na jednym widoku: środki
''' łuków wycięcia oraz końce jego odcinków trafiają do zbioru poziomego (różne X) i pionowego
''' (różne Y). Istniejące zbiory widoku (z otworów bocznych) są uzupełniane; brakujące powstają od
''' bazy widoku. Do tego wymiary promieni łuków wycięć.
''' </summary>
Friend Module RoboCutoutDimensionHelper

    Private Const LOG_FILE As String = "ROBO_CUTOUT_DIMENSION_log.txt"
    Private Const TOL_PUNKTU As Double = 0.001
    ''' <summary>Środek łuku z rzutu punktu modelu musi leżeć tak blisko (cm arkusza).</summary>
    Private Const TOL_RZUTU As Double = 0.01

    Friend Class Options
        Public Property ClearLog As Boolean = True
        Public Property EnableLog As Boolean = True
        ''' <summary>Brakujący zbiór poziomy/pionowy powstaje; inaczej te punkty są pomijane.</summary>
        Public Property CreateOrdinateSetsWhenMissing As Boolean = True
        ''' <summary>Bez podanej bazy baza to skrajny punkt widoku.</summary>
        Public Property AutoResolveOriginWhenMissing As Boolean = True
        ''' <summary>Baza jak w ROBO DRAW: WIDOK PRAWY od prawej, WIDOK GÓRA od góry, inne od lewej i od dołu.</summary>
        Public Property UseRobodrawOriginPolicy As Boolean = True
        ''' <summary>Promienie wycięć od krawędzi.</summary>
        Public Property AddRadiusDimensions As Boolean = False
        ''' <summary>Wycięcia zamknięte (wewnątrz ściany) też są wymiarowane.</summary>
        Public Property DimensionClosedCutouts As Boolean = False
        ''' <summary>Na WIDOK1 wycięcia zamknięte nie dostają wymiarów bazowych (opisuje je tabela konturu wew.).</summary>
        Public Property SkipClosedCutoutOrdinateOnMainView As Boolean = False
        Public Property AddClosedCutoutRadiusDimensions As Boolean = False
        ''' <summary>Najwięcej tyle wymiarów promieni wycięć zamkniętych na widok.</summary>
        Public Property MaxClosedCutoutRadiusDimensions As Integer = 8
        Public Property LogEveryMappedCurve As Boolean = False
        ''' <summary>Wycięcie bez krzywych z krawędzi: łuki widoku w rzutach jego punktów charakterystycznych.</summary>
        Public Property EnableProjectedGeometryFallback As Boolean = False
    End Class

    ''' <summary>
    ''' horizontalSet / verticalSet: zbiory widoku do uzupełnienia (Nothing = brak). origin: baza
    ''' nowych zbiorów (Nothing = wg opcji). Krzywe szkiców przekrojów nie są bazą.
    ''' </summary>
    Friend Sub WymiarujWycieciaNaWidoku(inventorApp As Inventor.Application,
                                        oSheet As Inventor.Sheet,
                                        view As Inventor.DrawingView,
                                        cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D),
                                        opt As Options,
                                        horizontalSet As OrdinateDimensionSet,
                                        verticalSet As OrdinateDimensionSet,
                                        origin As GeometryIntent,
                                        sectionSketches As List(Of DrawingSketch))
        If opt Is Nothing Then opt = New Options()
        If opt.ClearLog Then RoboLog.ClearLogFile(LOG_FILE, "ROBODRAW", RoboLog.ENABLE_CUTOUT_DIMENSION_LOG)
        If inventorApp Is Nothing OrElse oSheet Is Nothing OrElse view Is Nothing OrElse cutouts Is Nothing OrElse cutouts.Count = 0 Then Return

        Dim czyWidokGlowny As Boolean = String.Equals(view.Name.Trim(), "WIDOK1", StringComparison.OrdinalIgnoreCase)
        Dim poziome As New List(Of GeometryIntent)
        Dim pionowe As New List(Of GeometryIntent)
        Dim lukiOtwartych As New List(Of DrawingCurve)
        Dim lukiZamknietych As New List(Of DrawingCurve)

        For Each cut In cutouts
            If cut Is Nothing Then Continue For
            Dim otwarte As Boolean = (cut.Kind = RoboCutoutDetector.RoboCutoutKind.OpenEdgeCutout)
            If Not otwarte AndAlso Not opt.DimensionClosedCutouts Then
                Log(opt, "CUTOUT SKIP | view=" & view.Name & " | key=" & cut.StableKey & " | reason=closed_cutouts_off")
                Continue For
            End If

            Dim krzywe = KrzyweWycieciaNaWidoku(view, cut, opt)
            If krzywe.Count = 0 Then
                Log(opt, "CUTOUT SKIP | view=" & view.Name & " | key=" & cut.StableKey & " | reason=no_curves")
                Continue For
            End If

            For Each c In krzywe
                If RoboRadiusDimensionHelper.CzyLuk(c) Then
                    If otwarte Then lukiOtwartych.Add(c) Else lukiZamknietych.Add(c)
                End If
            Next

            If Not otwarte AndAlso czyWidokGlowny AndAlso opt.SkipClosedCutoutOrdinateOnMainView Then
                Log(opt, "CUTOUT ORDINATE SKIP | view=" & view.Name & " | key=" & cut.StableKey & " | reason=internal_contour_table")
                Continue For
            End If

            For Each intent In PunktyWyciecia(oSheet, krzywe)
                If Not poziome.Any(Function(i) Math.Abs(i.PointOnSheet.X - intent.PointOnSheet.X) < TOL_PUNKTU) Then poziome.Add(intent)
                If Not pionowe.Any(Function(i) Math.Abs(i.PointOnSheet.Y - intent.PointOnSheet.Y) < TOL_PUNKTU) Then pionowe.Add(intent)
            Next
            Log(opt, "CUTOUT MAPPED | view=" & view.Name & " | key=" & cut.StableKey & " | curves=" & krzywe.Count.ToString())
        Next

        DodajDoZbioru(inventorApp, oSheet, view, poziome, horizontalSet, origin, DimensionTypeEnum.kHorizontalDimensionType, opt, sectionSketches)
        DodajDoZbioru(inventorApp, oSheet, view, pionowe, verticalSet, origin, DimensionTypeEnum.kVerticalDimensionType, opt, sectionSketches)

        If opt.AddRadiusDimensions Then RoboRadiusDimensionHelper.WymiarujPromienieRaz(oSheet, lukiOtwartych)
        If opt.AddClosedCutoutRadiusDimensions Then RoboRadiusDimensionHelper.WymiarujPromienieRaz(oSheet, lukiZamknietych, opt.MaxClosedCutoutRadiusDimensions)
    End Sub

    ''' <summary>
    ''' Krzywe widoku z krawędzi wycięcia i jego innych reprezentacji (druga strona, pogłębienie).
    ''' </summary>
    Private Function KrzyweWycieciaNaWidoku(view As DrawingView, cut As RoboCutoutDetector.RoboCutoutFeature3D, opt As Options) As List(Of DrawingCurve)
        Dim result As New List(Of DrawingCurve)
        For Each rep In LorbetorCutoutViewCoverageHelper.PobierzReprezentacje(cut)
            For Each edge In rep.SourceEdges.Concat(rep.RadiusEdges)
                If edge Is Nothing Then Continue For
                Try
                    For Each c As DrawingCurve In view.DrawingCurves(edge)
                        If result.Contains(c) Then Continue For
                        result.Add(c)
                        If opt.LogEveryMappedCurve Then Log(opt, "CURVE | view=" & view.Name & " | key=" & cut.StableKey & " | type=" & c.ProjectedCurveType.ToString())
                    Next
                Catch
                End Try
            Next
        Next
        If result.Count > 0 OrElse Not opt.EnableProjectedGeometryFallback Then Return result

        ' Rzut punktów charakterystycznych (środki łuków) na arkusz i łuki widoku o tych środkach.
        For Each p In cut.CharacteristicPoints
            Dim naArkuszu As Point2d = Nothing
            Try
                naArkuszu = view.ModelToSheetSpace(p)
            Catch
            End Try
            If naArkuszu Is Nothing Then Continue For
            For Each c As DrawingCurve In view.DrawingCurves()
                If Not RoboRadiusDimensionHelper.CzyLuk(c) OrElse result.Contains(c) Then Continue For
                If RoboDimensionGeometryHelper.PunktyBlisko(c.CenterPoint, naArkuszu, TOL_RZUTU) Then result.Add(c)
            Next
        Next
        If result.Count > 0 Then Log(opt, "CUTOUT FALLBACK | view=" & view.Name & " | key=" & cut.StableKey & " | curves=" & result.Count.ToString())
        Return result
    End Function

    ''' <summary>Środki łuków i okręgów oraz oba końce odcinków.</summary>
    Private Function PunktyWyciecia(oSheet As Sheet, krzywe As List(Of DrawingCurve)) As List(Of GeometryIntent)
        Dim result As New List(Of GeometryIntent)
        For Each c In krzywe
            Try
                If c.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d OrElse c.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Then
                    result.Add(oSheet.CreateGeometryIntent(c, PointIntentEnum.kCenterPointIntent))
                ElseIf c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d Then
                    result.Add(oSheet.CreateGeometryIntent(c, c.StartPoint))
                    result.Add(oSheet.CreateGeometryIntent(c, c.EndPoint))
                End If
            Catch
            End Try
        Next
        Return result.Where(Function(i) i IsNot Nothing AndAlso i.PointOnSheet IsNot Nothing).ToList()
    End Function

    ''' <summary>
    ''' Punkty trafiają do istniejącego zbioru (AddMember) albo do nowego zbioru od bazy; bez bazy
    ''' i bez zbioru nic nie powstaje.
    ''' </summary>
    Private Sub DodajDoZbioru(inventorApp As Inventor.Application, oSheet As Sheet, view As DrawingView, punkty As List(Of GeometryIntent),
                              zbior As OrdinateDimensionSet, origin As GeometryIntent, typ As DimensionTypeEnum, opt As Options,
                              sectionSketches As List(Of DrawingSketch))
        If punkty.Count = 0 Then Return
        Dim poziomy As Boolean = (typ = DimensionTypeEnum.kHorizontalDimensionType)

        If zbior IsNot Nothing Then
            For Each p In punkty
                Try
                    zbior.AddMember(p)
                Catch ex As Exception
                    Log(opt, "ADD MEMBER FAIL | view=" & view.Name & " | err=" & RoboCutoutDetector.OneLine(ex.Message))
                End Try
            Next
            Return
        End If

        If Not opt.CreateOrdinateSetsWhenMissing Then Return
        Dim baza As GeometryIntent = origin
        If baza Is Nothing AndAlso opt.AutoResolveOriginWhenMissing Then baza = BazaWidoku(oSheet, view, poziomy, opt, sectionSketches)
        If baza Is Nothing Then
            Log(opt, "SET SKIP | view=" & view.Name & " | reason=no_origin")
            Return
        End If

        Dim kolekcja As ObjectCollection = inventorApp.TransientObjects.CreateObjectCollection()
        kolekcja.Add(baza)
        For Each p In punkty
            Dim wsp As Double = If(poziomy, p.PointOnSheet.X, p.PointOnSheet.Y)
            Dim wspBazy As Double = If(poziomy, baza.PointOnSheet.X, baza.PointOnSheet.Y)
            If Math.Abs(wsp - wspBazy) < TOL_PUNKTU Then Continue For
            kolekcja.Add(p)
        Next
        If kolekcja.Count < 2 Then Return

        ' Miejsce zbioru jak na rzutach bocznych: pod widokiem, z lewej (WIDOK PRAWY: z prawej).
        Dim tg As TransientGeometry = inventorApp.TransientGeometry
        Dim miejsce As Point2d
        If poziomy Then
            miejsce = tg.CreatePoint2d(view.Center.X, view.Top - view.Height - 0.5)
        ElseIf String.Equals(view.Name.Trim(), "WIDOK PRAWY", StringComparison.OrdinalIgnoreCase) AndAlso opt.UseRobodrawOriginPolicy Then
            miejsce = tg.CreatePoint2d(view.Left + view.Width + 0.5, view.Center.Y)
        Else
            miejsce = tg.CreatePoint2d(view.Left - 0.5, view.Center.Y)
        End If
        Try
            oSheet.DrawingDimensions.OrdinateDimensionSets.Add(kolekcja, miejsce, typ)
            Log(opt, "SET CREATED | view=" & view.Name & " | type=" & If(poziomy, "H", "V") & " | members=" & kolekcja.Count.ToString())
        Catch ex As Exception
            Log(opt, "SET FAIL | view=" & view.Name & " | err=" & RoboCutoutDetector.OneLine(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Skrajny punkt geometrii widoku (bez szkiców przekrojów): w zasadzie ROBO DRAW prawy na
    ''' WIDOK PRAWY i górny na WIDOK GÓRA, inaczej lewy / dolny.
    ''' </summary>
    Private Function BazaWidoku(oSheet As Sheet, view As DrawingView, poziomy As Boolean, opt As Options, sectionSketches As List(Of DrawingSketch)) As GeometryIntent
        Dim intencje As New List(Of GeometryIntent)
        Try
            GeometriaHelper.CreateIntentList(oSheet, view, intencje, sectionSketches)
        Catch
        End Try
        intencje = intencje.Where(Function(i) i IsNot Nothing AndAlso i.PointOnSheet IsNot Nothing).ToList()
        If intencje.Count = 0 Then Return Nothing

        Dim nazwa As String = view.Name.Trim().ToUpperInvariant()
        If poziomy Then
            If opt.UseRobodrawOriginPolicy AndAlso nazwa = "WIDOK PRAWY" Then Return intencje.OrderByDescending(Function(i) CDbl(i.PointOnSheet.X)).First()
            Return intencje.OrderBy(Function(i) CDbl(i.PointOnSheet.X)).First()
        End If
        If opt.UseRobodrawOriginPolicy AndAlso nazwa = "WIDOK GÓRA" Then Return intencje.OrderByDescending(Function(i) CDbl(i.PointOnSheet.Y)).First()
        Return intencje.OrderBy(Function(i) CDbl(i.PointOnSheet.Y)).First()
    End Function

    Private Sub Log(opt As Options, text As String)
        Try
            RoboLog.LogLineToFileIf(opt.EnableLog AndAlso RoboLog.ENABLE_CUTOUT_DIMENSION_LOG, LOG_FILE, text, "ROBODRAW")
        Catch
        End Try
    End Sub

End Module
