Imports Inventor

Partial Public Class UtworzWidoki

    ''' <summary>
    ''' Po analizie: oznacza widoki bez otworów i wycięć oraz powtarzające te same otwory
    ''' (lewy/prawy, góra/dół), po czym je usuwa. Przekroje, rzuty pomocnicze i widoki chronione
    ''' przez audyt zostają; jeden widok boczny zostaje zawsze (grubość), dla wałka jego widok
    ''' kołowy, poza tym widok prawy.
    ''' </summary>
    Public Sub AnalizujIKasujWidoki(analizator As AnalizaTabeliIRzutow)
        DoUsuniecia.Clear()

        Dim chronione As New List(Of String)(_widokiChronionePrzezAux)
        chronione.AddRange(ListaPrzekrojow.Where(Function(v) v IsNot Nothing).Select(Function(v) v.Name))
        chronione.AddRange(_rzutyPomocnicze.Where(Function(v) v IsNot Nothing).Select(Function(v) v.Name))

        Dim walek As Boolean = analizator IsNot Nothing AndAlso analizator.WynikWalek IsNot Nothing AndAlso analizator.WynikWalek.Item1
        Dim doZachowania As DrawingView = If(walek, analizator.WynikWalek.Item2, ZnajdzWidokPoNazwie(_oSheet, "WIDOK PRAWY"))
        If walek AndAlso doZachowania IsNot Nothing Then chronione.Add(doZachowania.Name)

        KasujNiepotrzebneWidoki(ListaWidokow, _oSheet, True, doZachowania, chronione)
        ' The right view is only preferred when neither side shows anything; a right view that
        ' repeats less than the left one is still dropped as a duplicate.
        Dim chronionyDuplikat As DrawingView = If(walek, doZachowania, Nothing)
        KasujDublowaneWidokiRzuty(ZnajdzWidokPoNazwie(_oSheet, "WIDOK LEWY"), ZnajdzWidokPoNazwie(_oSheet, "WIDOK PRAWY"), True, chronionyDuplikat)
        KasujDublowaneWidokiRzuty(ZnajdzWidokPoNazwie(_oSheet, "WIDOK GÓRA"), ZnajdzWidokPoNazwie(_oSheet, "WIDOK DÓŁ"), True, chronionyDuplikat)
        For Each name In chronione
            DoUsuniecia.Remove(name)
        Next

        If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("ANALYZE AND DELETE | marked=" & NamesToLog(DoUsuniecia) & " | protected=" & NamesToLog(chronione))
        FinalizujUsuwanieWidokow(_oSheet, ListaWidokow, DoUsuniecia, 2, analizator IsNot Nothing AndAlso analizator.Is3D)
    End Sub

    ''' <summary>
    ''' Widoki w środkach komórek siatki (typ "1x1", "1x2", "2x2", "4x4", jak w
    ''' MenadzerRozmiaruArkusza). Komórka niezajęta według widokiIstnienia nie przyjmuje widoku. W
    ''' siatce 4x4 rzuty pomocnicze i przeniesione przekroje idą do swoich komórek, a oznaczenia
    ''' rzutów pomocniczych są potem dosuwane.
    ''' </summary>
    Public Sub PrzesunWidokiNaPozycje(typSiatki As String, srodkiKomorek As Dictionary(Of String, Point2d), widokiIstnienia As Dictionary(Of String, Boolean), oSheet As Sheet, lista As List(Of String))
        If srodkiKomorek Is Nothing OrElse oSheet Is Nothing OrElse lista Is Nothing Then Return
        Dim siatka4x4 As Boolean = String.Equals(typSiatki, "4x4", StringComparison.OrdinalIgnoreCase)

        ' The base view goes first, so views aligned to it follow and then take their own cells.
        For Each nazwa In lista.OrderBy(Function(n) If(n = "WIDOK1", 0, 1)).ToList()
            If siatka4x4 AndAlso (_komorkiRzutowPomocniczych.ContainsKey(nazwa) OrElse _komorkiPrzeniesionychPrzekrojow.ContainsKey(nazwa)) Then Continue For
            Dim komorka As String = KomorkaWidoku(typSiatki, nazwa)
            If komorka Is Nothing OrElse Not srodkiKomorek.ContainsKey(komorka) Then Continue For
            If widokiIstnienia IsNot Nothing AndAlso widokiIstnienia.ContainsKey(komorka) AndAlso Not widokiIstnienia(komorka) Then Continue For

            Dim widok As DrawingView = ZnajdzWidokPoNazwie(oSheet, nazwa)
            If widok Is Nothing Then Continue For
            Try
                widok.Position = srodkiKomorek(komorka)
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("VIEW MOVE OK | view=" & nazwa & " | cell=" & komorka)
            Catch ex As Exception
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("VIEW MOVE FAIL | view=" & nazwa & " | " & ex.Message)
            End Try
        Next

        If siatka4x4 Then
            PrzesunRzutyPomocniczeNaPozycje(srodkiKomorek)
            PrzesunPrzeniesionePrzekrojeNaPozycje(srodkiKomorek)
            OdswiezRysunekPrzedKorektaAuxMarkerow()
            DosunOznaczeniaRzutowPomocniczych()
        End If
    End Sub

    ''' <summary>Standard cell of a view in each grid, the one MenadzerRozmiaruArkusza reserves for it.</summary>
    Private Shared Function KomorkaWidoku(typSiatki As String, nazwa As String) As String
        Select Case typSiatki
            Case "1x1"
                Return If(nazwa = "WIDOK1", "C1", Nothing)
            Case "1x2"
                Select Case nazwa
                    Case "WIDOK1" : Return "C1"
                    Case "WIDOK BLACHA GRUBOSC" : Return "C2"
                End Select
            Case "2x2"
                Select Case nazwa
                    Case "BLACHA PO GIECIU" : Return "B1"
                    Case "WIDOK BLACHA DÓŁ" : Return "B2"
                    Case "WIDOK BLACHA PRAWY" : Return "C1"
                End Select
            Case "4x4"
                Select Case nazwa
                    Case "WIDOK1" : Return "C2"
                    Case "WIDOK LEWY", "C" : Return "B2"
                    Case "WIDOK PRAWY" : Return "D2"
                    Case "WIDOK GÓRA" : Return "C1"
                    Case "WIDOK DÓŁ" : Return "C3"
                    Case "A" : Return "C4"
                    Case "B" : Return "A2"
                End Select
        End Select
        Return Nothing
    End Function

    Public Function PobierzPrzekrojPoNazwie(nazwa As String) As DrawingView
        If String.IsNullOrWhiteSpace(nazwa) Then Return Nothing
        Return ListaPrzekrojow.FirstOrDefault(Function(v) v IsNot Nothing AndAlso String.Equals(v.Name, nazwa, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Etykiety wszystkich przekrojów ("A-A", bez skali) na jednej odległości nad widokiem.</summary>
    Public Sub SynchronizujEtykietyPrzekrojow(odstep As Double)
        Dim tg As TransientGeometry = _inventor.TransientGeometry
        For Each przekroj In ListaPrzekrojow
            If przekroj IsNot Nothing Then UstawEtykietePrzekroju(przekroj, tg, odstep)
        Next
    End Sub

    ''' <summary>
    ''' Po zmianie skali wolne końce linii przekrojów A i B wracają margines (cm arkusza) poza
    ''' widok: wymiar pierwszego i ostatniego odcinka szkicu jest liczony od jego punktu
    ''' wewnętrznego do krawędzi widoku powiększonej o margines.
    ''' </summary>
    Public Sub AktualizujWymiaryLiniiPrzekrojowAB(margines As Double)
        For i As Integer = 0 To Math.Min(ListaPrzekrojow.Count, SectionSketches.Count) - 1
            Dim przekroj = ListaPrzekrojow(i)
            If przekroj Is Nothing OrElse (przekroj.Name <> "A" AndAlso przekroj.Name <> "B") Then Continue For
            Dim widokBazowy As DrawingView = _viewGlowny
            If widokBazowy Is Nothing Then Continue For
            Try
                Dim sketch As DrawingSketch = SectionSketches(i)
                Dim wymiary As New List(Of Object)
                For Each d As Object In sketch.DimensionConstraints
                    wymiary.Add(d)
                Next
                If wymiary.Count < 2 Then Continue For

                Dim osX As Boolean = przekroj.Name = "A"
                Dim lewoDol As Double = If(osX, widokBazowy.Left - margines, widokBazowy.Top - widokBazowy.Height - margines)
                Dim prawoGora As Double = If(osX, widokBazowy.Left + widokBazowy.Width + margines, widokBazowy.Top + margines)
                UstawDlugoscOdcinka(sketch, wymiary(0), osX, lewoDol)
                UstawDlugoscOdcinka(sketch, wymiary(wymiary.Count - 1), osX, prawoGora)
                sketch.Solve()
            Catch ex As Exception
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("SECTION LINE UPDATE FAIL | view=" & przekroj.Name & " | " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Długość odcinka = od jego punktu leżącego w widoku do współrzędnej krawędzi (X dla A, Y dla
    ''' B), przeliczona do przestrzeni szkicu.
    ''' </summary>
    Private Sub UstawDlugoscOdcinka(sketch As DrawingSketch, wymiar As Object, osX As Boolean, krawedz As Double)
        Dim p1 As Point2d = sketch.SketchToSheetSpace(wymiar.PointOne.Geometry)
        Dim p2 As Point2d = sketch.SketchToSheetSpace(wymiar.PointTwo.Geometry)
        Dim wewn As Point2d = If(Math.Abs(If(osX, p1.X, p1.Y) - krawedz) > Math.Abs(If(osX, p2.X, p2.Y) - krawedz), p1, p2)
        Dim tg As TransientGeometry = _inventor.TransientGeometry
        Dim cel As Point2d = sketch.SheetToSketchSpace(If(osX, tg.CreatePoint2d(krawedz, wewn.Y), tg.CreatePoint2d(wewn.X, krawedz)))
        Dim wewnSketch As Point2d = sketch.SheetToSketchSpace(wewn)
        wymiar.Parameter.Value = Math.Abs(If(osX, cel.X - wewnSketch.X, cel.Y - wewnSketch.Y))
    End Sub

    ''' <summary>
    ''' Po zmianie skali linia półprzekroju C znów wychodzi margines poza widok wałka: pionowy
    ''' odcinek na pół wysokości widoku plus margines, poziomy na pół szerokości plus margines
    ''' (w jednostkach szkicu, czyli przez skalę widoku).
    ''' </summary>
    Public Sub AktualizujWymiaryLiniiPolprzekrojuC(margines As Double)
        If Not _polprzekrojWalkaCActive OrElse _polprzekrojWalkaCBaseView Is Nothing Then Return
        Dim i As Integer = ListaPrzekrojow.FindIndex(Function(v) v IsNot Nothing AndAlso v.Name = "C")
        If i < 0 OrElse i >= SectionSketches.Count Then Return

        Try
            Dim sketch As DrawingSketch = SectionSketches(i)
            Dim widok As DrawingView = _polprzekrojWalkaCBaseView
            Dim skala As Double = If(widok.Scale > 0, widok.Scale, 1.0)
            Dim wymiary As New List(Of Object)
            For Each d As Object In sketch.DimensionConstraints
                wymiary.Add(d)
            Next
            If wymiary.Count < 2 Then Return
            wymiary(0).Parameter.Value = (widok.Height / 2.0 + margines) / skala
            wymiary(1).Parameter.Value = (widok.Width / 2.0 + margines) / skala
            sketch.Solve()
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("HALF SECTION C LINE UPDATE FAIL | " & ex.Message)
        End Try
    End Sub

End Class
