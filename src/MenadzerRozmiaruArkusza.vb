' Chooses a drawing sheet size and a view-placement grid for one drawing sheet, stepping the sheet
' up through A4, A3, A2, A1 and A0 until the computed scale and the table fit. Each pass builds a
' ParametryArkusza for the current sheet, passes it to ObliczSiatkeDlaTypu, and copies the
' resulting WynikiSiatki fields (scale, column/row counts, edge lists, cell centres) into the
' public properties for callers to read. The grid type fixed in the constructor selects the
' occupied-cell map, the working area and the view dimensions used throughout. Dopasuj or
' DopasujBlachaZgieta must run before the result properties hold values.
Imports Inventor
Public Class MenadzerRozmiaruArkusza
    Private ReadOnly tg As TransientGeometry
    Private ReadOnly analiza As AnalizaTabeliIRzutow
    Private ReadOnly menadzerWidokow As UtworzWidoki
    ''' <summary>
    ''' Holds the symbol variants picked in Dopasuj and the template name used when a throwaway test
    ''' drawing is opened.
    ''' </summary>
    Private ReadOnly ustawieniaUzytkownika As SymbolSettings
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly widokiIstnienia As Dictionary(Of String, Boolean)
    Private ReadOnly rodzajSiatki As TypSiatki
    Private ReadOnly szerokoscPartsList As Double
    Private ReadOnly rodzajSymbolu As TypSymbolu

    ''' <summary>
    ''' Recomputed after every sheet-size change; CzyWiekszaSkalaZmiesciSieNaAktualnymArkuszu
    ''' compares its working area against a larger sheet's layout.
    ''' </summary>
    Public Property Parametry As ParametryArkusza
    Public Property WynikiSiatka As ObliczenieSiatki.WynikiSiatki
    Public Property Skala As String
    Public Property LiczbaKolumn As Integer
    Public Property LiczbaWierszy As Integer
    Public Property SkrajeKolumn As List(Of Double)
    Public Property SkrajeWierszy As List(Of Double)
    Public Property SrodkiKomorek As Dictionary(Of String, Point2d)
    ''' <summary>
    ''' Re-parses Skala on every read, so it always matches the last stored scale text, e.g. "1:2"
    ''' gives 0.5.
    ''' </summary>
    Public ReadOnly Property SkalaDouble As Double
        Get
            Return ObliczSkalaJakoDouble(Me.Skala)
        End Get
    End Property

    ''' <summary>
    ''' Returns the field itself, so callers and the grid calculator share one dictionary instance.
    ''' </summary>
    Public ReadOnly Property WidokiIstnieniaPubliczne As Dictionary(Of String, Boolean)
        Get
            Return widokiIstnienia
        End Get
    End Property
    Public Sub New(tg As TransientGeometry,
                   analiza As AnalizaTabeliIRzutow,
                   menadzerWidokow As UtworzWidoki,
                   ustawienia As SymbolSettings,
                   app As Inventor.Application,
                   typ As TypSiatki,
                   typSymbolu As TypSymbolu,
                   Optional szerokoscPartsList As Double = 0)

        Me.tg = tg
        Me.analiza = analiza
        Me.menadzerWidokow = menadzerWidokow
        Me.ustawieniaUzytkownika = ustawienia
        Me._inventor = app
        Me.rodzajSiatki = typ
        ' Must run after menadzerWidokow and rodzajSiatki are assigned above, because the
        ' occupied-cell map is built from the view list and the grid type.
        Me.widokiIstnienia = WypelnijWidokiIstnieniaRozpoznaj()
        Me.rodzajSymbolu = typSymbolu
        Me.szerokoscPartsList = szerokoscPartsList
    End Sub
    ''' <summary>
    ''' oSheet may be enlarged in place; the typSymbolu argument, not the rodzajSymbolu field,
    ''' selects the symbol set and the ParametryArkusza variant here.
    ''' </summary>
    Public Sub Dopasuj(ByRef oSheet As Sheet, typSymbolu As TypSymbolu)

        Dim SymbolInfoLineD As SymbolInfo
        Dim SymbolInfoLineG As SymbolInfo
        Dim SymbolInfoPartsG As SymbolInfo

        ' Any value other than Sheet or Assy falls back to the generic symbol set.
        Select Case typSymbolu
            Case TypSymbolu.Sheet
                SymbolInfoLineD = ustawieniaUzytkownika.SymbolInfoLD_SHEET
                SymbolInfoLineG = ustawieniaUzytkownika.SymbolInfoLG_SHEET
                SymbolInfoPartsG = ustawieniaUzytkownika.SymbolInfoPG_SHEET
            Case TypSymbolu.Assy
                SymbolInfoLineD = ustawieniaUzytkownika.SymbolInfoLD_ASSY
                SymbolInfoLineG = ustawieniaUzytkownika.SymbolInfoLG_ASSY
                SymbolInfoPartsG = ustawieniaUzytkownika.SymbolInfoPG_ASSY
            Case Else
                SymbolInfoLineD = ustawieniaUzytkownika.SymbolInfoLD
                SymbolInfoLineG = ustawieniaUzytkownika.SymbolInfoLG
                SymbolInfoPartsG = ustawieniaUzytkownika.SymbolInfoPG
        End Select
        ' ---------- Krok 1.0 ----------
        Dim maxIteracje As Integer = 4
        Dim licznik As Integer = 0
        Dim minSkala As Double = 1
        ' The first layout is computed on the sheet as it was passed in, before any enlargement.
        Parametry = New ParametryArkusza(oSheet, tg, ustawieniaUzytkownika, typSymbolu, analiza.SzerokoscTabeli, analiza.SzerokoscTabeliKonturu, analiza.WysokoscTabeli, analiza.SzerokoscTabeliKonturuWew, analiza.WysokoscTabeliKonturuWew)
        WynikiSiatka = ObliczSiatkeDlaTypu(Parametry)
        Skala = WynikiSiatka.Skala
        LiczbaKolumn = WynikiSiatka.LiczbaKolumn
        LiczbaWierszy = WynikiSiatka.LiczbaWierszy
        SkrajeKolumn = WynikiSiatka.SkrajnePunktyKolumn
        SkrajeWierszy = WynikiSiatka.SkrajnePunktyWierszy
        SrodkiKomorek = WynikiSiatka.SrodkiKomorek
        ' For assembly sheets the table height alone can force larger sheets. The loop stops once
        ' the table fits the working area, or when ZwiekszRozmiarArkusza reports A0 or an
        ' unrecognised size.
        If typSymbolu = TypSymbolu.Assy Then

            While analiza.WysokoscTabeli > Parametry.WysokoscPolaRoboczego
                If Not ZwiekszRozmiarArkusza(oSheet) Then Exit While
                Parametry = New ParametryArkusza(oSheet, tg, ustawieniaUzytkownika, typSymbolu, analiza.SzerokoscTabeli, analiza.SzerokoscTabeliKonturu, analiza.WysokoscTabeli, analiza.SzerokoscTabeliKonturuWew, analiza.WysokoscTabeliKonturuWew)
                WynikiSiatka = ObliczSiatkeDlaTypu(Parametry)
                Skala = WynikiSiatka.Skala
                LiczbaKolumn = WynikiSiatka.LiczbaKolumn
                LiczbaWierszy = WynikiSiatka.LiczbaWierszy
                SkrajeKolumn = WynikiSiatka.SkrajnePunktyKolumn
                SkrajeWierszy = WynikiSiatka.SkrajnePunktyWierszy
                SrodkiKomorek = WynikiSiatka.SrodkiKomorek
            End While
        End If
        ' The condition is checked with the bar left by the previous pass. A 1:2 scale keeps
        ' looping after pass 1, while the bar is still 1, but stops after pass 2 once the bar has
        ' become 0.5.
        While ObliczSkalaJakoDouble(Skala) < minSkala AndAlso licznik < maxIteracje
            If licznik >= 1 Then minSkala = 0.5
            ' Before enlarging the sheet, tries to keep the current size at the scale a larger
            ' sheet would allow; on success that layout is already stored.
            If CzyWiekszaSkalaZmiesciSieNaAktualnymArkuszu(oSheet, minSkala) Then
                Exit While
            End If
            If Not ZwiekszRozmiarArkusza(oSheet) Then
                Exit While
            End If
            Parametry = New ParametryArkusza(oSheet, tg, ustawieniaUzytkownika, typSymbolu, analiza.SzerokoscTabeli, analiza.SzerokoscTabeliKonturu, analiza.WysokoscTabeli, analiza.SzerokoscTabeliKonturuWew, analiza.WysokoscTabeliKonturuWew)
            WynikiSiatka = ObliczSiatkeDlaTypu(Parametry)
            Skala = WynikiSiatka.Skala
            LiczbaKolumn = WynikiSiatka.LiczbaKolumn
            LiczbaWierszy = WynikiSiatka.LiczbaWierszy
            SkrajeKolumn = WynikiSiatka.SkrajnePunktyKolumn
            SkrajeWierszy = WynikiSiatka.SkrajnePunktyWierszy
            SrodkiKomorek = WynikiSiatka.SrodkiKomorek
            ' Counted only after a real enlargement, so exits through either Exit While leave the
            ' counter unchanged.
            licznik += 1

        End While
    End Sub
    ''' <summary>
    ''' Computes the layout once on the current sheet with no enlargement. It then shifts every cell
    ''' centre and column edge right by the sheet-metal working-area width, while row edges stay
    ''' untouched.
    ''' </summary>
    Public Sub DopasujBlachaZgieta(ByRef oSheet As Sheet)

        Parametry = New ParametryArkusza(oSheet, tg, ustawieniaUzytkownika, rodzajSymbolu, analiza.SzerokoscTabeli, analiza.SzerokoscTabeliKonturu, analiza.WysokoscTabeli, analiza.SzerokoscTabeliKonturuWew, analiza.WysokoscTabeliKonturuWew)
        WynikiSiatka = ObliczSiatkeDlaTypu(Parametry)
        Skala = WynikiSiatka.Skala
        LiczbaKolumn = WynikiSiatka.LiczbaKolumn
        LiczbaWierszy = WynikiSiatka.LiczbaWierszy

        SkrajeWierszy = WynikiSiatka.SkrajnePunktyWierszy
        Dim nowyKolumnyIWiersze As New Dictionary(Of String, Inventor.Point2d)
        For Each kvp In WynikiSiatka.SrodkiKomorek
            nowyKolumnyIWiersze.Add(kvp.Key, tg.CreatePoint2d(kvp.Value.X + Parametry.SzerokoscPolaRoboczegoBlacha, kvp.Value.Y))
        Next
        SrodkiKomorek = nowyKolumnyIWiersze
        ' Example: with a shift of 20, column edges 5 and 15 become 25 and 35, matching the
        ' shifted centres.
        SkrajeKolumn = WynikiSiatka.SkrajnePunktyKolumn.Select(Function(x) x + Parametry.SzerokoscPolaRoboczegoBlacha).ToList()
    End Sub

    ''' <summary>
    ''' Returns one grid layout for the given sheet parameters. wymuszonaSkala keeps its default of
    ''' -1 when there is no forced scale; any positive value skips the fitting routines and lays the
    ''' grid out at that scale.
    ''' </summary>
    Private Function ObliczSiatkeDlaTypu(parametryArkusza As ParametryArkusza,
                                   Optional wymuszonaSkala As Double = -1) As ObliczenieSiatki.WynikiSiatki

        Dim poleRoboczeDlaSiatki = PobierzPoleRoboczeDlaSiatki(parametryArkusza)
        Dim szerokoscWidoku As Double
        Dim wysokoscWidoku As Double
        Dim glebokoscWidoku As Double
        ' The 2x2 grid is sized from the bent-part view dimensions; every other grid type uses the
        ' main view.
        If rodzajSiatki = TypSiatki.Siatka2x2 Then
            szerokoscWidoku = menadzerWidokow.SzerokoscWidokuZagiety
            wysokoscWidoku = menadzerWidokow.WysokoscWidokuZagiety
            glebokoscWidoku = menadzerWidokow.GlebokoscWidokuZagiety
        Else
            szerokoscWidoku = menadzerWidokow.SzerokoscWidokuGlownego
            wysokoscWidoku = menadzerWidokow.WysokoscWidokuGlownego
            glebokoscWidoku = menadzerWidokow.GlebokoscWidokuGlownego
        End If
        ' Uses auxiliary-view and relocated-section sizes at scale 1, keyed by label, so the
        ' calculator can reserve room for them.
        Dim wymiaryAux = PobierzWymiaryKomorekAuxDlaSiatki()
        Dim siatka As New ObliczenieSiatki(szerokoscWidoku,
                                           wysokoscWidoku,
                                           glebokoscWidoku,
                                           poleRoboczeDlaSiatki.Item1,
                                           poleRoboczeDlaSiatki.Item2,
                                           parametryArkusza.XOffset,
                                           parametryArkusza.YOffset,
                                           widokiIstnienia,
                                           _inventor,
                                           wymiaryAux)


        ' Only CzyWiekszaSkalaZmiesciSieNaAktualnymArkuszu passes a scale here, to reproduce a
        ' larger sheet's scale on the current one.
        If wymuszonaSkala > 0 Then
            Return siatka.ObliczSiatkeZeSkala(rodzajSiatki, wymuszonaSkala)
        End If

        If rodzajSiatki = TypSiatki.Siatka2x2 Then
            Return siatka.ObliczSiatke2x2(szerokoscWidoku,
                                          wysokoscWidoku,
                                          glebokoscWidoku,
                                          poleRoboczeDlaSiatki.Item1,
                                          poleRoboczeDlaSiatki.Item2,
                                          widokiIstnienia,
                                          _inventor.TransientGeometry, 0.1)
        End If

        Return siatka.ObliczSiatke(rodzajSiatki)
    End Function
    ''' <summary>
    ''' Raises the sheet one ISO size and renames it to the landscape label. It also writes the new
    ''' label to the document's FORMAT user property. Returns False, with nothing changed, for A0 or
    ''' any size outside A4–A1.
    ''' </summary>
    Public Function ZwiekszRozmiarArkusza(sheet As Sheet) As Boolean
        ' Matches on the enum member's name text, so custom or unlisted sizes fall to Case Else.
        Dim currentSize As String = sheet.Size.ToString()
        Dim nowyFormat As String = Nothing
        Select Case currentSize
            Case "kA4DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA3DrawingSheetSize
                sheet.Name = "A3 POZIOMO"
                nowyFormat = sheet.Name
            Case "kA3DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA2DrawingSheetSize
                sheet.Name = "A2 POZIOMO"
                nowyFormat = sheet.Name
            Case "kA2DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA1DrawingSheetSize
                sheet.Name = "A1 POZIOMO"
                nowyFormat = sheet.Name
            Case "kA1DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA0DrawingSheetSize
                sheet.Name = "A0 POZIOMO"
                nowyFormat = sheet.Name
            Case "kA0DrawingSheetSize"
                Return False
            Case Else
                Return False
        End Select
        Dim userProps As Inventor.PropertySet = sheet.Parent.PropertySets.Item("Inventor User Defined Properties")
        ' Caps the value at 10 characters. Each label set above, such as "A3 POZIOMO", is exactly
        ' 10 characters, so none is shortened.
        PropertyHelper.UstawPropertyBezpiecznie(userProps, "FORMAT", If(nowyFormat.Length > 10, nowyFormat.Substring(0, 10), nowyFormat))
        ' Updates the sheet so the size change is applied before callers build new
        ' ParametryArkusza from it.
        sheet.Update()
        Return True
    End Function
    ''' <summary>
    ''' Turns "n:m" text into n divided by m, parsed with the invariant culture, e.g. "1:2" → 0.5,
    ''' "2:1" → 2, "1.5:1" → 1.5. Empty text, null or text without a colon yields 1. Only the first
    ''' two colon-separated parts are read.
    ''' </summary>
    Public Function ObliczSkalaJakoDouble(tekstSkali As String) As Double
        If Not String.IsNullOrEmpty(tekstSkali) AndAlso tekstSkali.Contains(":") Then
            Dim czesci() As String = tekstSkali.Split(":"c)

            Dim licznik As Double = Convert.ToDouble(czesci(0), System.Globalization.CultureInfo.InvariantCulture)
            Dim mianownik As Double = Convert.ToDouble(czesci(1), System.Globalization.CultureInfo.InvariantCulture)

            Return licznik / mianownik
        End If
        Return 1
    End Function
    ''' <summary>
    ''' Builds the map of grid cells already taken, keyed by cell name. The 1x1 grid has a single
    ''' cell, C1, and is always marked as taken. An unknown grid type throws.
    ''' </summary>
    Private Function WypelnijWidokiIstnieniaRozpoznaj() As Dictionary(Of String, Boolean)
        Select Case rodzajSiatki
            Case TypSiatki.Siatka4x4
                Dim slownik = WypelnijWidoki4x4(menadzerWidokow.ListaWidokow)
                ' Reservation order matters: auxiliary projections mark their cells first, then
                ' relocated sections may release C4 and claim their own cells.
                DodajRezerwacjeRzutowPomocniczych(slownik)
                DodajRezerwacjePrzeniesionychPrzekrojow(slownik)
                Return slownik
            Case TypSiatki.Siatka2x2
                Return WypelnijWidoki2x2(menadzerWidokow.ListaWidokow)
            Case TypSiatki.Siatka1x2
                Return WypelnijWidoki1x2(menadzerWidokow.ListaWidokow)
            Case TypSiatki.Siatka1x1
                Return New Dictionary(Of String, Boolean)() From {{"C1", True}}
            Case Else
                Throw New NotImplementedException("Nieobsługiwany typ siatki.")
        End Select
    End Function
    ''' <summary>
    ''' All 16 cells start free. Each recognised view name marks a cell around C2, which holds the
    ''' base view: left in B2, right in D2, top in C1, bottom in C3. Unrecognised names are ignored,
    ''' and a name listed twice just sets the same cell again.
    ''' </summary>
    Private Shared Function WypelnijWidoki4x4(lista As List(Of String)) As Dictionary(Of String, Boolean)

        Dim slownik As New Dictionary(Of String, Boolean) From {
        {"A1", False}, {"A2", False}, {"A3", False}, {"A4", False},
        {"B1", False}, {"B2", False}, {"B3", False}, {"B4", False},
        {"C1", False}, {"C2", False}, {"C3", False}, {"C4", False},
        {"D1", False}, {"D2", False}, {"D3", False}, {"D4", False}
    }

        For Each widok In lista
            Select Case widok
                Case "WIDOK1"
                    slownik("C2") = True
                ' "C" shares B2 with the left view, so whichever is present, B2 is marked once.
                Case "WIDOK LEWY", "C"
                    slownik("B2") = True
                Case "WIDOK PRAWY"
                    slownik("D2") = True
                Case "WIDOK GÓRA"
                    slownik("C1") = True
                Case "WIDOK DÓŁ"
                    slownik("C3") = True
                Case "A"
                    slownik("C4") = True
                Case "B"
                    slownik("A2") = True
            End Select
        Next

        Return slownik
    End Function
    ''' <summary>
    ''' Two-cell layout: the base view takes C1 and the thickness view takes C2.
    ''' </summary>
    Private Shared Function WypelnijWidoki1x2(lista As List(Of String)) As Dictionary(Of String, Boolean)
        Dim slownik As New Dictionary(Of String, Boolean) From {
            {"C1", False}, {"C2", False}
        }
        For Each widok In lista
            Select Case widok
                Case "WIDOK1"
                    slownik("C1") = True
                Case "WIDOK BLACHA GRUBOSC"
                    slownik("C2") = True
            End Select
        Next
        Return slownik
    End Function
    ''' <summary>
    ''' Four-cell layout. Only B1, B2 and C1 can be marked from the view list; C2 is never marked
    ''' here and stays False.
    ''' </summary>
    Private Shared Function WypelnijWidoki2x2(lista As List(Of String)) As Dictionary(Of String, Boolean)
        Dim slownik As New Dictionary(Of String, Boolean) From {
            {"B1", False}, {"B2", False}, {"C1", False}, {"C2", False}
        }
        For Each widok In lista
            Select Case widok
                Case "BLACHA PO GIECIU"
                    slownik("B1") = True
                Case "WIDOK BLACHA DÓŁ"
                    slownik("B2") = True
                Case "WIDOK BLACHA PRAWY"
                    slownik("C1") = True
            End Select
        Next
        Return slownik
    End Function
    ''' <summary>
    ''' Returns the working-area width and height (Item1, Item2) that match the grid type. The 4x4
    ''' and 1x1 grids share the general working area; the 1x2 and 2x2 grids use the flat and bent
    ''' sheet-metal areas.
    ''' </summary>
    Private Function PobierzPoleRoboczeDlaSiatki(parametryArkusza As ParametryArkusza) As Tuple(Of Double, Double)
        Select Case rodzajSiatki
            Case TypSiatki.Siatka4x4
                Return Tuple.Create(parametryArkusza.SzerokoscPolaRoboczego, parametryArkusza.WysokoscPolaRoboczego)
            Case TypSiatki.Siatka1x2
                Return Tuple.Create(parametryArkusza.SzerokoscPolaRoboczegoBlacha, parametryArkusza.WysokoscPolaRoboczegoBlacha)
            Case TypSiatki.Siatka2x2
                Return Tuple.Create(parametryArkusza.SzerokoscPolaRoboczegoBlachaZagieta, parametryArkusza.WysokoscPolaRoboczegoBlachaZagieta)
            Case TypSiatki.Siatka1x1
                Return Tuple.Create(parametryArkusza.SzerokoscPolaRoboczego, parametryArkusza.WysokoscPolaRoboczego)
            Case Else
                Throw New NotImplementedException()
        End Select
    End Function
    ''' <summary>
    ''' Draws a marker sketch of the layout. Each value in srodkiWierszy becomes a horizontal line
    ''' across the full sheet width, and each value in SrodkiKolumn a vertical line across the full
    ''' height. Every cell centre gets a small circle of radius 0.25. Lines default to magenta and
    ''' points to red when no colour is given.
    ''' </summary>
    Public Sub RysujLinieNaSzkicu(oSheet As Sheet,
                                  srodkiWierszy As List(Of Double),
                                  SrodkiKolumn As List(Of Double),
                                  srodkiKomorekKlasa As Dictionary(Of String, Point2d),
                                  Optional kolorLinii As Inventor.Color = Nothing,
                                  Optional kolorPunktu As Inventor.Color = Nothing)
        Dim szkic1 As DrawingSketch = oSheet.Sketches.Add()
        Dim tg As TransientGeometry = _inventor.TransientGeometry


        ' Geometry is added between Edit and ExitEdit so the sketch is left out of edit mode
        ' afterwards.
        szkic1.Edit()

        If kolorLinii Is Nothing Then kolorLinii = _inventor.TransientObjects.CreateColor(255, 0, 255)
        If kolorPunktu Is Nothing Then kolorPunktu = _inventor.TransientObjects.CreateColor(255, 0, 0)


        For Each line In srodkiWierszy
            Dim startPoint As Point2d = tg.CreatePoint2d(0, line)
            Dim endPoint As Point2d = tg.CreatePoint2d(oSheet.Width, line)
            Dim sketchLine = szkic1.SketchLines.AddByTwoPoints(startPoint, endPoint)
            sketchLine.OverrideColor = kolorLinii
        Next


        For Each line In SrodkiKolumn
            Dim startPoint As Point2d = tg.CreatePoint2d(line, 0)
            Dim endPoint As Point2d = tg.CreatePoint2d(line, oSheet.Height)
            Dim sketchLine = szkic1.SketchLines.AddByTwoPoints(startPoint, endPoint)
            sketchLine.OverrideColor = kolorLinii
        Next


        For Each center In srodkiKomorekKlasa.Values
            Dim circle = szkic1.SketchCircles.AddByCenterRadius(center, 0.25)
            circle.OverrideColor = kolorPunktu
        Next

        szkic1.ExitEdit()
    End Sub
    ''' <summary>
    ''' Checks whether the next larger sheet would allow a scale the current sheet can still hold.
    ''' This applies only to the 4x4 grid, and only when at least one buffer factor differs from 1
    ''' by 0.001 or more. On success it stores a layout for the current sheet at that scale and
    ''' returns True.
    ''' </summary>
    Private Function CzyWiekszaSkalaZmiesciSieNaAktualnymArkuszu(oSheet As Sheet, minimalnaSkala As Double) As Boolean
        If rodzajSiatki <> TypSiatki.Siatka4x4 Then
            Return False
        End If
        If Math.Abs(WynikiSiatka.BuforX - 1) < 0.001 AndAlso
       Math.Abs(WynikiSiatka.BuforY - 1) < 0.001 Then
            Return False
        End If
        Dim nextSize As DrawingSheetSizeEnum = PobierzWiekszyArkusz(oSheet.Size)
        ' PobierzWiekszyArkusz gives the enum's zero value for A0 and unlisted sizes, meaning
        ' there is no larger size to test.
        If nextSize = 0 Then Return False


        ' The test sheet lives in a separate drawing opened from the user's template with False
        ' for visibility, so the real sheet is never resized here.
        Dim testDoc As Document = _inventor.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject,
                                            _inventor.FileOptions.TemplatesPath & ustawieniaUzytkownika.Szablon,
                                            False)

        Try
            Dim testSheet As Sheet = CType(testDoc, Object).Sheets(1)
            testSheet.Size = nextSize

            Dim testParametry As New ParametryArkusza(testSheet, tg, ustawieniaUzytkownika, rodzajSymbolu, analiza.SzerokoscTabeli, analiza.SzerokoscTabeliKonturu, analiza.WysokoscTabeli, analiza.SzerokoscTabeliKonturuWew, analiza.WysokoscTabeliKonturuWew)

            Dim testWynikiSiatka = ObliczSiatkeDlaTypu(testParametry)
            ' A larger sheet whose scale is still under the required minimum cannot help, so the
            ' current size is not kept.
            If testWynikiSiatka.SkalaFinalnaObliczona < minimalnaSkala Then
                Return False
            End If
            ' Compares the larger sheet's layout extents with the current working area widened by
            ' the buffer factors. Example: extents of 300 against a width of 280 with BuforX 1.1
            ' pass, since 300 ≤ 308.
            Dim zmiescilaSie = (testWynikiSiatka.SkrajnaSzerokoscSumaryczna <= Parametry.SzerokoscPolaRoboczego * testWynikiSiatka.BuforX) And
                       (testWynikiSiatka.SkrajnaWysokoscSumaryczna <= Parametry.WysokoscPolaRoboczego * testWynikiSiatka.BuforY)
            If zmiescilaSie Then
                ' Recomputes on the current sheet's parameters with the scale forced, so cell
                ' positions match this sheet rather than the test sheet.
                Dim wynik = ObliczSiatkeDlaTypu(Parametry, testWynikiSiatka.SkalaFinalnaObliczona)
                WynikiSiatka = wynik
                Skala = wynik.Skala
                LiczbaKolumn = wynik.LiczbaKolumn
                LiczbaWierszy = wynik.LiczbaWierszy
                SkrajeKolumn = wynik.SkrajnePunktyKolumn
                SkrajeWierszy = wynik.SkrajnePunktyWierszy
                SrodkiKomorek = wynik.SrodkiKomorek
                Return True
            End If

        Finally
            ' Closes the test drawing on every path, including the early Return statements, with
            ' True passed as the skip-save flag.
            testDoc.Close(True)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Maps each size from A4 to A1 to the next larger ISO size. A0 and any other size return
    ''' Nothing, which becomes the enum's zero value.
    ''' </summary>
    Private Function PobierzWiekszyArkusz(currentSize As DrawingSheetSizeEnum) As DrawingSheetSizeEnum
        Select Case currentSize
            Case DrawingSheetSizeEnum.kA4DrawingSheetSize
                Return DrawingSheetSizeEnum.kA3DrawingSheetSize
            Case DrawingSheetSizeEnum.kA3DrawingSheetSize
                Return DrawingSheetSizeEnum.kA2DrawingSheetSize
            Case DrawingSheetSizeEnum.kA2DrawingSheetSize
                Return DrawingSheetSizeEnum.kA1DrawingSheetSize
            Case DrawingSheetSizeEnum.kA1DrawingSheetSize
                Return DrawingSheetSizeEnum.kA0DrawingSheetSize
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Marks every cell that the view manager assigned to an auxiliary projection. Cell names
    ''' outside the current grid are skipped instead of added.
    ''' </summary>
    Private Sub DodajRezerwacjeRzutowPomocniczych(widoki As Dictionary(Of String, Boolean))
        If widoki Is Nothing OrElse menadzerWidokow Is Nothing Then Exit Sub
        For Each komorka In menadzerWidokow.KomorkiRzutowPomocniczych.Values
            If widoki.ContainsKey(komorka) Then
                widoki(komorka) = True
            End If

        Next
    End Sub
    Private Sub DodajRezerwacjePrzeniesionychPrzekrojow(widoki As Dictionary(Of String, Boolean))
        If widoki Is Nothing OrElse menadzerWidokow Is Nothing Then Exit Sub

        For Each para In menadzerWidokow.KomorkiPrzeniesionychPrzekrojow
            ' A relocated section keyed "A" (case-insensitive) releases C4, which
            ' WypelnijWidoki4x4 marks for view "A". If that section's target is C4 itself, the
            ' next step marks it again.
            If String.Equals(para.Key, "A", StringComparison.OrdinalIgnoreCase) Then
                If widoki.ContainsKey("C4") Then
                    widoki("C4") = False
                End If
            End If

            If widoki.ContainsKey(para.Value) Then
                widoki(para.Value) = True
            End If
        Next
    End Sub
    ''' <summary>
    ''' Collects the unscaled size of each auxiliary projection and relocated section, keyed by
    ''' label and compared case-insensitively. Entries with a blank label or a non-positive width or
    ''' height are skipped. Any exception stops collection and returns what was gathered so far.
    ''' </summary>
    Private Function PobierzWymiaryKomorekAuxDlaSiatki() As Dictionary(Of String, Tuple(Of Double, Double))
        Dim wynik As New Dictionary(Of String, Tuple(Of Double, Double))(StringComparer.OrdinalIgnoreCase)
        Try
            If menadzerWidokow Is Nothing Then Return wynik
            Dim gabaryty = menadzerWidokow.PobierzGabarytyRzutowPomocniczychBezSkali()
            If gabaryty IsNot Nothing Then
                For Each para In gabaryty
                    Dim etykieta = para.Item2
                    Dim szer = para.Item3
                    Dim wys = para.Item4

                    If String.IsNullOrWhiteSpace(etykieta) Then Continue For
                    If szer <= 0 OrElse wys <= 0 Then Continue For

                    ' Labels seen twice keep the larger width and the larger height separately,
                    ' e.g. (3, 5) and (4, 2) give (4, 5).
                    If wynik.ContainsKey(etykieta) Then
                        Dim istniejace = wynik(etykieta)
                        wynik(etykieta) = Tuple.Create(Math.Max(istniejace.Item1, szer), Math.Max(istniejace.Item2, wys))
                    Else
                        wynik(etykieta) = Tuple.Create(szer, wys)
                    End If
                Next
            End If
            ' Sections are merged into the same dictionary, so a section sharing a label with a
            ' projection widens that entry instead of adding a new one.
            Dim gabarytyPrzekroje = menadzerWidokow.PobierzGabarytyPrzeniesionychPrzekrojowBezSkali()
            For Each para In gabarytyPrzekroje
                Dim etykieta = para.Item2
                Dim szer = para.Item3
                Dim wys = para.Item4

                If String.IsNullOrWhiteSpace(etykieta) Then Continue For
                If szer <= 0 OrElse wys <= 0 Then Continue For
                If wynik.ContainsKey(etykieta) Then
                    Dim istniejace = wynik(etykieta)
                    wynik(etykieta) = Tuple.Create(Math.Max(istniejace.Item1, szer), Math.Max(istniejace.Item2, wys))
                Else
                    wynik(etykieta) = Tuple.Create(szer, wys)
                End If
            Next
        Catch
        End Try

        Return wynik
    End Function
End Class
