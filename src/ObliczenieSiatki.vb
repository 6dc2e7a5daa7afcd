Imports Inventor

''' <summary>
''' Splits the working area into a grid of cells labelled column letter plus row number, such as
''' "C2". Columns run left to right and row 1 is at the top. It picks a drawing scale and
''' returns cell centres, boundaries and fit buffers in WynikiSiatki.
''' </summary>
Public Class ObliczenieSiatki
    ''' <summary>
    ''' The descending order is relied on: ObliczSiatke moves to smaller scales by increasing
    ''' the index. Other readers sort the list themselves before use. Because the list is shared
    ''' and mutable, any change to it affects every instance.
    ''' </summary>
    Public Shared ReadOnly ListaDopuszczalnychSkal As List(Of Double) = New List(Of Double) From {5, 2, 1, 0.5, 0.2}
    Private ReadOnly szerokoscWidokuGlowego As Double
    Private ReadOnly wysokoscWidokuGlownego As Double
    Private ReadOnly glebokoscWidokuGlownego As Double
    Private ReadOnly szerokoscPolaRoboczego As Double
    Private ReadOnly wysokoscPolaRoboczego As Double
    Private ReadOnly oXOffset As Double
    Private ReadOnly oYOffset As Double
    Private ReadOnly widokiIstnienia As Dictionary(Of String, Boolean)
    Private Const MARGIN_LEFT As Double = 2.0
    Private Const MARGIN_RIGHT As Double = 2.0
    Private Const MARGIN_BOTTOM As Double = 2.0
    Private Const MARGIN_TOP_NORMAL As Double = 2.0
    Private Const MARGIN_TOP_WITH_SECTION As Double = 3.0
    Private ReadOnly ThisApplication As Inventor.Application
    ' Wymiary komórek pobrane z zdefiniowaneWymiaryWidokow (witryny) - używane zamiast szerokoscWidokuGlowego / wysokoscWidokuGlownego
    Private ReadOnly wymiaryKomorekSpecjalnych As Dictionary(Of String, Tuple(Of Double, Double))

    ''' <summary>
    ''' A separate 2x2 calculation that uses its own margins and a continuous rounded scale. Its
    ''' cells are centred by the shared helpers, and its buffers are left at the structure's
    ''' default.
    ''' </summary>
    Public Function ObliczSiatke2x2(szerokoscWidoku As Double, wysokoscWidoku As Double, glebokoscWidoku As Double, szerokoscPolaRoboczego As Double, wysokoscPolaRoboczego As Double, widoki As Dictionary(Of String, Boolean), tg As TransientGeometry, Optional krokZaokraglenia As Double = 0.1) As WynikiSiatki
        ' Ustawienia marginesów
        Dim marginLeft As Double = 2.0
        ' Ustawienia dla 2x2 (bez przekrojów po lewej stronie i u góry)
        Dim marginTop As Double = MARGIN_TOP_WITH_SECTION ' 3.0 zamiast 2.0

        ' Tworzymy słownik widoków wraz z ich wymiarami i marginesami
        ' Bierzemy szerokoci A, B, C (szerokoscWidoku) i głbokoci (glebokoscWidoku) na poszczególne pozycje
        ' Szerokoci B i głbokoci D s takie same w 2x2 układzie, wic bierzemy t sam wielko
        Dim widokiWymiary As Dictionary(Of String, Tuple(Of Double, Double, Double, Double)) = New Dictionary(Of String, Tuple(Of Double, Double, Double, Double)) From {
            {"B1", Tuple.Create(szerokoscWidoku, wysokoscWidoku, marginLeft, marginTop)},
            {"C1", Tuple.Create(glebokoscWidoku, wysokoscWidoku, marginLeft, marginTop)},
            {"B2", Tuple.Create(szerokoscWidoku, glebokoscWidoku, marginLeft, marginTop)},
            {"C2", Tuple.Create(glebokoscWidoku, glebokoscWidoku, marginLeft, marginTop)}
        }

        ' Obliczamy realną skalę
        Dim realnaSkala As Double = Double.MaxValue

        ' Only views that are present and True take part. If none are, realnaSkala stays at
        ' Double.MaxValue, and the clamp below turns it into 5.
        For Each nazwa As String In widokiWymiary.Keys

            ' Sprawdzamy czy widok istnieje w słowniku
            If widoki.ContainsKey(nazwa) AndAlso widoki(nazwa) Then

                ' Pobieramy wymiary widoku używane do obliczeń siatki
                ' Szerokosc - szerokość widoku
                ' Wysokosc - wysokość widoku
                ' marginLeft - Margines z lewej
                ' marginTop - Margines z góry
                Dim sklaNazwaSzerokosc As Double = widokiWymiary.Item(nazwa).Item1
                Dim sklaNazwaWysokosc As Double = widokiWymiary.Item(nazwa).Item2
                Dim sklaNazwaMarginLeft As Double = widokiWymiary.Item(nazwa).Item3
                Dim sklaNazwaMarginTop As Double = widokiWymiary.Item(nazwa).Item4

                ' Obliczamy dostępną szerokość i wysokość po uwzględnieniu marginesów
                Dim dostepnaSzerokosc As Double = szerokoscPolaRoboczego / 2 - sklaNazwaMarginLeft
                ' Each view is fitted into half of the working area on each axis, minus a
                ' single left or top margin. For example, a 400 × 280 area with margins 2 and
                ' 3 gives 198 × 137 per view.
                Dim dostepnaWysokosc As Double = wysokoscPolaRoboczego / 2 - sklaNazwaMarginTop

                ' Obliczamy skalę dla danego widoku (aby zmieściły się w dostępnej przestrzeni)
                Dim skalaSzerokosc As Double = dostepnaSzerokosc / sklaNazwaSzerokosc
                Dim skalaWysokosc As Double = dostepnaWysokosc / sklaNazwaWysokosc

                ' Bierzemy mniejszą z dostępnych wielkości jako maksymalna możliwa skala
                Dim fillScale As Double = Math.Min(skalaSzerokosc, skalaWysokosc)

                ' Najmniejsza skala ze wszystkich widoków
                realnaSkala = Math.Min(realnaSkala, fillScale)

            End If
        Next

        ' Dobieramy docelową skalę z ograniczeniami 0.2 (pomniejszenie), 5 (powiększenie)
        realnaSkala = Math.Max(0.2, Math.Min(5.0, realnaSkala * 0.98)) ' Dajemy 2% marginesu

        ' This path rounds down to krokZaokraglenia instead of snapping to
        ' ListaDopuszczalnychSkal. For example, a fill scale of 0.734 becomes 0.719 after the
        ' 2% reserve, and then 0.7 with a 0.1 step. krokZaokraglenia must be greater than
        ' zero.
        Dim skaladokładna As Double = Math.Floor(realnaSkala / krokZaokraglenia) * krokZaokraglenia

        Dim skalaString As String
        If skaladokładna >= 1 Then
            skalaString = skaladokładna.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture) & ":1"
        Else
            ' Scales below 1 are written as a reciprocal with one decimal. For example, 0.7
            ' gives "1:1.4" and 2.5 gives "2.5:1". These labels need not match the fixed scale
            ' list.
            skalaString = "1:" & (1 / skaladokładna).ToString("0.0", System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Obliczamy wymiary po uwzględnieniu skali i dodaniu marginesów
        Dim szerokosci As Dictionary(Of String, Double) = New Dictionary(Of String, Double) From {
            {"B", szerokoscWidoku * skaladokładna + marginLeft},
            {"C", glebokoscWidoku * skaladokładna + marginLeft}
        }
        Dim wysokosci As Dictionary(Of Integer, Double) = New Dictionary(Of Integer, Double) From {
            {1, wysokoscWidoku * skaladokładna + marginTop},
            {2, glebokoscWidoku * skaladokładna + marginTop}
        }

        ' Obliczamy całkowitą szerokość (suma wszystkich kolumn) i wysokość (suma wszystkich wierszy)
        Dim skrajnaSzerokosc = szerokosci.Values.Sum()
        Dim skrajnaWysokosc = wysokosci.Values.Sum()

        ' Znając docelowy rozmiar całej siatki (w milimetrach) i dostępną przestrzeń roboczą
        ' funkcja oblicza faktyczne skale każdej kolumny i każdego wiersza
        ' Dzięki temu, nawet gdy słownik z wymiarami kolumn i pól roboczych nie ma tych samych rozmiarów,
        ' wymiar szerokosci obliczony z tych słowników pasuje do szerokosci przeznaczonej dla tych widoków
        ' (analogicznie z wysokoscia) minimalizując pustą przestrzeń na ekranie itp...
        Dim faktyczneSzerokosciSiatka As Dictionary(Of String, Double) = szerokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / skrajnaSzerokosc * szerokoscPolaRoboczego)
        Dim faktyczneWysokosciSiatka As Dictionary(Of Integer, Double) = wysokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / skrajnaWysokosc * wysokoscPolaRoboczego)

        Dim wynikSiatka As WynikiSiatki
        wynikSiatka.Skala = skalaString
        wynikSiatka.SkalaFinalnaObliczona = skaladokładna

        ' Obliczamy środki komórki dla każdej z komórki na siatce
        wynikSiatka.SrodkiKomorek = Me.ObliczSrodkiKomorek(faktyczneSzerokosciSiatka, faktyczneWysokosciSiatka, TypSiatki.Siatka2x2)

        ' 2x2 z przekrojami u góry: pomijamy C2 - witryna 1x2 zawiera tylko X1 i X2
        For Each klucz As String In wynikSiatka.SrodkiKomorek.Keys.ToList()
            ' The key list is copied with ToList before this loop, because assigning through
            ' the indexer while enumerating Keys would throw. Every cell except C2 is moved
            ' right by marginLeft / 2 = 1 mm. The Y coordinate is kept.
            If klucz <> "C2" Then
                Dim punkt As Point2d = wynikSiatka.SrodkiKomorek(klucz)
                wynikSiatka.SrodkiKomorek(klucz) = tg.CreatePoint2d(punkt.X + marginLeft / 2, punkt.Y)
            End If
        Next

        ' Obliczamy punkty skrajne dla rysunku przestrzeni, w którym będzie siatka
        wynikSiatka.SkrajnePunktyKolumn = Me.ObliczSkrajnePunktyKolumn(faktyczneSzerokosciSiatka, oXOffset)
        wynikSiatka.SkrajnePunktyWierszy = Me.ObliczSkrajnePunktyWierszy(faktyczneWysokosciSiatka, oYOffset)

        ' Obliczamy ile kolumn i wierszy zawiera widoki
        Dim kolumnyZWidokami As Integer = 0
        Dim wierszeZWidokami As Integer = 0
        Me.ObliczLiczbeKolumnIWierszyZWidokami(widoki, kolumnyZWidokami, wierszeZWidokami)
        wynikSiatka.LiczbaKolumn = kolumnyZWidokami
        wynikSiatka.LiczbaWierszy = wierszeZWidokami

        Return wynikSiatka

    End Function

    ''' <summary>
    ''' Fits the main view into one cell at a single uniform scale. It returns (fixed-scale
    ''' label, that scale as a number, clamped unsnapped scale).
    ''' </summary>
    Public Function ObliczSkale(szerokoscWidokuGlowego As Double, wysokoscWidokuGlownego As Double, szerokoscKomorkiC As Double, wysokoscKomorkiC As Double, widoki As Dictionary(Of String, Boolean), marginLeft As Double, marginRight As Double, marginBottom As Double, marginTopNormal As Double, marginTopWithSection As Double, typSiatki As TypSiatki) As Tuple(Of String, Double, Double)

        ' Wybieramy marginesy - górny margines z przekrojem, gdy siatka ma przekroje (C4, A2) lub jest typu 1x2 / 2x2
        Dim marginTop As Double = If((widoki.ContainsKey("C4") AndAlso widoki("C4")) OrElse (widoki.ContainsKey("A2") AndAlso widoki("A2")) OrElse typSiatki = TypSiatki.Siatka1x2 OrElse typSiatki = TypSiatki.Siatka2x2, marginTopWithSection, marginTopNormal)

        ' Obliczamy dostępny obszar roboczy (celownik) OD W W SKALI 1:1
        ' uwzględniając marginesy. Nie skalujemy jeszcze w dół (do jednej skali), bo
        ' chcemy móc powiększyć tylko po X lub tylko po Y jeśli ma więcej przestrzeni (w przypadku jeśli pośmy z X
        ' to potem po sprawdzeniu obliczamy skalę o Y, szukamy kolejnej pasującej skali od realnej o Y i oblicza optymalną o Y potem
        Dim dostepnaSzerokosc As Double = szerokoscKomorkiC - (marginLeft + marginRight)
        ' Worked example: a 238 × 150 cell with margins 2, 2, bottom 2 and top 3 leaves 234 ×
        ' 145. A 100 × 80 view then gives 2.34 and 1.81. The smaller, 1.81, snaps to "1:1" and
        ' is returned as (label, 1, 1.81), with the unsnapped but clamped scale third.
        Dim dostepnaWysokosc As Double = wysokoscKomorkiC - (marginTop + marginBottom)

        ' Obliczamy jak bardzo musimy "pomniejszyć" widoki w stosunku do celownika,
        ' aby mieściły się po obu osiach. Bierzemy mniejszą skalę - jest to oczywiste ze się zmieszczą
        Dim skalaSzerokosc As Double = dostepnaSzerokosc / szerokoscWidokuGlowego
        Dim skalaWysokosc As Double = dostepnaWysokosc / wysokoscWidokuGlownego
        ' The smaller axis scale is taken so the view fits both ways. The clamp to 0.2–5
        ' happens before snapping, so the snapped value always lies inside the list range.
        Dim skala As Double = Math.Min(skalaSzerokosc, skalaWysokosc)

        ' Ograniczamy skalę z góry do 5 i z dołu do 0.2
        skala = Math.Max(0.2, Math.Min(5.0, skala))

        ' Konwertujemy do skali stałej
        Dim realnaSkala As String = DopasujSkaleSztywno(skala)

        ' Konwertujemy silną skalę (string) z formatu 1:5 na właściwą liczby czyli 0.2
        Dim silnaSkala As Double

        If realnaSkala.Contains(":") Then
            ' Format: 1:20, 1:50, 1:100 itd.
            Dim parts As String() = realnaSkala.Split(":"c)
            ' Every label from DopasujSkaleSztywno contains ":". The ratio is therefore parsed
            ' back to a number: "1:5" gives 0.2 and "2:1" gives 2. This keeps silnaSkala equal
            ' to a list value.
            silnaSkala = CDbl(parts(0)) / CDbl(parts(1))
        Else
            silnaSkala = skala
        End If

        ' Zwracamy krotkę
        Return Tuple.Create(realnaSkala, silnaSkala, skala)
    End Function

    ' Oblicza środki dla komórek siatki na podstawie wymiarów kolumn i wierszy
    Private Function ObliczSrodkiKomorek(szerokosciKolumn As Dictionary(Of String, Double), wysokosciWierszy As Dictionary(Of Integer, Double), typ As TypSiatki) As Dictionary(Of String, Point2d)

        ' Inicjalizujemy słownik na wyniki
        Dim wynik As New Dictionary(Of String, Point2d)

        ' Inicjalizujemy pozycję początkową x, y po uwzględnieniu oOffset (przesunięcie układu współrzędnych)
        Dim x As Double
        ' Y starts at the top edge of the working area and moves down row by row. Rows are
        ' sorted ascending, so row 1 is always the topmost row.
        Dim y As Double = oYOffset + wysokoscPolaRoboczego

        ' Obliczamy offset dla siatek bez pełnych przekrojów
        Dim przekrojHDefault As Double = 2 ' Pojedynczy przekrój (np. dla siatki 2x2)
        Dim przekrojHWithSection As Double = 3 ' Pełny przekrój (np. dla 4x4)
        ' This gives (3 - 2) / 2 = 0.5 mm. Centres of rows that carry a section above them are
        ' moved down by half of the extra 1 mm of top margin.
        Dim sectionSpacingOffset As Double = (przekrojHWithSection - przekrojHDefault) / 2

        ' Pętla przez wszystkie dostępne numery wierszy posortowane
        For Each wiersz As Integer In wysokosciWierszy.Keys.OrderBy(Function(k) k)

            ' Resetujemy x dla każdego nowego wiersza
            x = oXOffset

            ' Pomijamy wiersze bez zdefiniowanych wymiarów
            If Not wysokosciWierszy.ContainsKey(wiersz) Then
                Continue For
            End If

            ' Odejmujemy wysokość aktualnego wiersza, aby przejść na poziom startu tabeli
            y -= wysokosciWierszy(wiersz)

            ' Sprawdzamy każdą kolumnę (A, B, C, D) dla aktualnego wiersza
            For Each kolumna As String In {"A", "B", "C", "D"}
                ' Pomijamy kolumny bez zdefiniowanej szerokości
                If Not szerokosciKolumn.ContainsKey(kolumna) Then
                    Continue For
                End If

                ' Obliczamy środek X i Y dla aktualnej komórki
                Dim srodekX As Double = x + szerokosciKolumn(kolumna) / 2
                ' Columns are visited in the fixed order A, B, C, D, whatever the dictionary
                ' order. A missing column is skipped without advancing x, so the next present
                ' column starts where the previous one ended.
                Dim srodekY As Double = y + wysokosciWierszy(wiersz) / 2

                ' Jeśli ma przekrój u góry to poprawiamy środek
                Dim needsVerticalOffset As Boolean
                ' These conditions read the instance's widokiIstnienia, not any dictionary
                ' passed to the calling method. Row 2 with A2, row 4 with C4, and row 1 of 1x2
                ' and 2x2 grids are shifted.
                If wiersz = 2 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso widokiIstnienia("A2") Then
                    needsVerticalOffset = True
                ElseIf wiersz = 4 AndAlso widokiIstnienia.ContainsKey("C4") AndAlso widokiIstnienia("C4") Then
                    needsVerticalOffset = True
                ElseIf wiersz = 1 AndAlso (typ = TypSiatki.Siatka1x2 OrElse typ = TypSiatki.Siatka2x2) Then
                    ' 1x2 i 2x2: X1 i B1 wyżej
                    needsVerticalOffset = True
                Else
                    needsVerticalOffset = False
                End If

                If needsVerticalOffset Then
                    srodekY -= sectionSpacingOffset
                End If

                ' Dodajemy do słownika utworzony nowy punkt
                wynik.Add($"{kolumna}{wiersz}", ThisApplication.TransientGeometry.CreatePoint2d(srodekX, srodekY))

                ' Inkrementujemy x o szerokość bieżącej szerokosci
                x += szerokosciKolumn(kolumna)

            Next kolumna
        Next wiersz

        Return wynik

    End Function

    ' Oblicza skrajne punkty (granice) kolumn siatki
    Private Function ObliczSkrajnePunktyKolumn(szerokosciKolumn As Dictionary(Of String, Double), offset As Double) As List(Of Double)

        ' Inicjalizujemy listę wyników przesunięciem
        Dim skrajnePunktyKolumn As New List(Of Double)

        ' Inicjalizujemy x zdefiniowanym przesunieciem i dodajemy to jako pierwszą wartość
        Dim x As Double = offset
        ' The result has one more entry than there are columns. For example, widths 60 and 40
        ' with offset 10 give [10, 70, 110]. Widths are taken in the dictionary's enumeration
        ' order. They line up with the A–D order used for centres only while callers build the
        ' dictionary in that order, as they do here.
        skrajnePunktyKolumn.Add(x)

        ' Pętla po wszystkich szerokościach dla wszystkich kolumn
        For Each kolumna In szerokosciKolumn.Values
            ' Przesuwamy x o szerokość obecnej kolumny i dodajemy to jako koleje wystąpienie do wyniku
            x += kolumna
            skrajnePunktyKolumn.Add(x)
        Next

        Return skrajnePunktyKolumn

    End Function

    ' Oblicza skrajne punkty (granice) wierszy siatki
    Private Function ObliczSkrajnePunktyWierszy(wysokosciWierszy As Dictionary(Of Integer, Double), offset As Double) As List(Of Double)

        ' Inicjalizujemy listę wyników przesunięciem
        Dim skrajnePunktyWierszy As New List(Of Double)

        ' Inicjalizujemy y zdefiniowanym przesunieciem i dodajemy to jako pierwszą wartość
        Dim y As Double = offset + wysokoscPolaRoboczego
        ' Row boundaries run top-down from oYOffset + working height. Each row is subtracted
        ' in ascending row order, matching ObliczSrodkiKomorek.
        skrajnePunktyWierszy.Add(y)

        ' Pętla po wszystkich uzyskanych numerch posortowanych dla wszystkich kolumn
        For Each wiersz In wysokosciWierszy.Keys.OrderBy(Function(k) k)
            ' Przesuwamy y o wysokosc obecnego wiersza i dodajemy to jako koleje wystąpienie do wyniku
            y -= wysokosciWierszy(wiersz)
            skrajnePunktyWierszy.Add(y)
        Next

        Return skrajnePunktyWierszy

    End Function

    ' Liczy ilosc unikalnych kolumn oraz unikalnych wierszy nazwanych
    ' w słowniku widoki ktore posiadaja wartość True
    Private Sub ObliczLiczbeKolumnIWierszyZWidokami(widoki As Dictionary(Of String, Boolean), ByRef kolumnyZWidokami As Integer, ByRef wierszeZWidokami As Integer)

        ' Używamy HashSet do przechowania unikalnych kluczy
        Dim seenKolumny As New HashSet(Of String)
        Dim seenWiersze As New HashSet(Of Integer)

        ' Przejście przez wszystkie klucze w słowniku widoki
        For Each klucz As String In widoki.Keys

            ' Sprawdzenie czy klucz ma wartość true czyli czy widok
            ' ma być na rysunku
            If widoki(klucz) Then

                ' Keys must be one column letter followed by a row number, such as "B1". An
                ' empty key fails in Substring, and a key with no number fails in CInt. Only
                ' True entries are counted, and duplicates of a column or row count once.
                Dim kolumna As String = klucz.Substring(0, 1)
                ' Przekonwertowanie numeru wiersza na Int32
                Dim wiersz As Integer = CInt(klucz.Substring(1))

                ' Dodanie kolumny i wiersza do zbiorów tylko wtedy, gdy klucze są unikalne
                seenKolumny.Add(kolumna)
                seenWiersze.Add(wiersz)

            End If
        Next

        ' Zwracamy ilość unikalnych wartości
        kolumnyZWidokami = seenKolumny.Count
        wierszeZWidokami = seenWiersze.Count

    End Sub

    ' Dopasowuje obliczoną skalę do wartości ze stałej listy tj (5, 2, 1, 0.5, 0.2)
    Public Function DopasujSkaleSztywno(realnaSkala As Double) As String

        ' Sortujemy listę rosnąco (0.2, 0.5, 1, 2, 5)
        Dim posortowaneSkale As List(Of Double) = ListaDopuszczalnychSkal.OrderBy(Function(x) x).ToList()

        ' Pętla po posortowanych skalach aby znaleźć i zwrócić największą skalę nie większą od podanej
        For i As Integer = 0 To posortowaneSkale.Count - 2

            ' This returns the largest allowed scale that does not exceed realnaSkala. For
            ' example, 0.7 gives 0.5 ("1:2"), 3 gives 2 ("2:1"), and exactly 0.5 stays 0.5.
            ' Inputs below 0.2 still return 0.2, and inputs of 5 or more fall through the loop
            ' to "5:1".
            If realnaSkala < posortowaneSkale(i + 1) Then
                Dim skalaOut As Double = posortowaneSkale(i)

                ' Formatuj dla zwrcenego wyniku powiększenia
                If skalaOut >= 1 Then
                    Return $"{CInt(skalaOut)}:1"
                Else
                    Return $"1:{CInt(1 / skalaOut)}"
                End If
            End If

        Next

        ' Zwróć ostatnie pasujące powiększenie
        Dim lastSkala As Double = posortowaneSkale.Last()
        If lastSkala >= 1 Then
            Return $"{CInt(lastSkala)}:1"
        Else
            Return $"1:{CInt(1 / lastSkala)}"
        End If

    End Function

    ''' Oblicza wymiary widoku dla konkretnej komórki siatki na podstawie jej pozycji względem widoku głównego
    Private Function ObliczWymiaryWidokuDlaKomorki(kolumna As String, wiersz As Integer, typ As TypSiatki, glownaKolumna As String, glownyWiersz As Integer, skala As Double) As (szerokosc As Double, wysokosc As Double)

        ' This uses the same view-to-cell mapping as PobierzWymiaryBazoweKomorki, multiplied
        ' by skala. It ignores the sizes supplied in wymiaryKomorek.
        If kolumna = glownaKolumna AndAlso wiersz = glownyWiersz Then
            ' Widok główny - używamy wymiary widoku głównego
            Return (szerokoscWidokuGlowego * skala, wysokoscWidokuGlownego * skala)
        ElseIf wiersz = glownyWiersz Then
            ' X2 lub B2 (wiersz 2) - używamy głębokość x wysokość
            Return (glebokoscWidokuGlownego * skala, wysokoscWidokuGlownego * skala)
        ElseIf kolumna = glownaKolumna Then
            ' X3 (rzut z góry) - używamy szerokość x głębokość
            Return (szerokoscWidokuGlowego * skala, glebokoscWidokuGlownego * skala)
        Else
            ' X4 (przekrój z góry) - obie wymiary to głębokość
            Return (glebokoscWidokuGlownego * skala, glebokoscWidokuGlownego * skala)
        End If

    End Function

    ''' Oblicza procent wypełnienia obszarów roboczych komórek siatki (średnia z wszystkich aktualnie używanych komórek)
    Private Function ObliczFillRatioXY(wynik As WynikiSiatki, typ As TypSiatki, skala As Double, glownaKolumna As String, glownyWiersz As Integer, kolumny As String(), wiersze As Integer()) As (fillX As Double, fillY As Double)

        ' Listy do przechowywania  ilorazów wypełnienia (widok / celownik)
        ' dla wszystkich komórek w slowniku SrodkiKomorek
        Dim ratiosX As New List(Of Double)
        Dim ratiosY As New List(Of Double)

        ' Iterowanie po wszystkich komórkach siatki
        For Each klucz As String In wynik.SrodkiKomorek.Keys

            ' Sprawdzamy czy widok dla komórki istnieje w widokiIstnienia
            If widokiIstnienia.ContainsKey(klucz) AndAlso widokiIstnienia(klucz) Then

                ' Parsowanie klucza - np. "B1" na kolumna="B", wiersz=1
                Dim kolumna As String = klucz.Substring(0, 1)
                Dim wiersz As Integer = Integer.Parse(klucz.Substring(1))

                ' Pobieramy indeks z tablic arrayów z nazwami kolumn (A, B, C, D) i wierszy (1, 2, 3, 4)
                Dim colIdx As Integer = Array.IndexOf(kolumny, kolumna)
                ' Boundary index i is mapped to the i-th entry of kolumny or wiersze. This
                ' assumes the boundary lists were built in the same order as these arrays.
                ' Cells whose column or row is not in them are skipped.
                Dim rowIdx As Integer = Array.IndexOf(wiersze, wiersz)

                ' Jeśli nie ma danego indeksu to omijamy
                If colIdx < 0 OrElse rowIdx < 0 Then Continue For

                ' --- PRECYZYJNE OBLICZENIE CELOWNIKA ---
                ' Szerokość celownika: różnica między obecną a następną kolumną w skrajnychPunktachKolumn pomniejszona o marginesy 2 + 2 mm
                Dim celownikWidth As Double = wynik.SkrajnePunktyKolumn(colIdx + 1) - wynik.SkrajnePunktyKolumn(colIdx) - 2 - 2

                ' Wysokość przekroju: 3 dla wiersza z przekrojem, 2 dla wiersza bez przekroju
                Dim offset As Double = 0
                If typ = TypSiatki.Siatka4x4 Then
                    ' Dla 4x4: Wział widoków z przekrojami wynosi 3mm, bez przekroju 2mm
                    If (wiersz = 2 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso widokiIstnienia("A2")) OrElse (wiersz = 4 AndAlso widokiIstnienia.ContainsKey("C4") AndAlso widokiIstnienia("C4")) Then
                        offset = 3 ' Przekrój w wierszu 2 lub 4
                    Else
                        offset = 2 ' Bez przekroju
                    End If
                ElseIf (typ = TypSiatki.Siatka2x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("B2") AndAlso widokiIstnienia("B2")) OrElse (typ = TypSiatki.Siatka1x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("C2") AndAlso widokiIstnienia("C2")) Then
                    ' Dla 2x2 i 1x2: Wział widoków z przekrojami wynosi 3mm, bez przekroju 2mm
                    offset = 3 ' Przekrój w wierszu 1
                Else
                    offset = 2 ' Bez przekroju
                End If

                ' Wysokość komórki: różnica w skrajnychPunktachWierszy
                Dim wysokoscKomorki As Double = wynik.SkrajnePunktyWierszy(rowIdx) - wynik.SkrajnePunktyWierszy(rowIdx + 1)
                ' Wysokość celownika: wysokość komórki pomniejszona o offset przekroju i margines
                Dim celownikHeight As Double = wysokoscKomorki - offset - 2

                ' --- PRECYZYJNE OBLICZENIE WIDOKU ---
                ' Wymiary widoku dla komórki przeskalowane bieżącą skalą
                Dim widokDims As (szerokosc As Double, wysokosc As Double) = ObliczWymiaryWidokuDlaKomorki(kolumna, wiersz, typ, glownaKolumna, glownyWiersz, skala)
                Dim widokWidth As Double = widokDims.szerokosc
                Dim widokHeight As Double = widokDims.wysokosc

                ' Dodajemy stosunki wypełnienia szerokosc(X) i wysokosc(Y) (do uzyskania średniej)
                ratiosX.Add(Math.Min(widokWidth / celownikWidth, 1.0))
                ' Each ratio is capped at 1, so an oversized view counts as full rather than
                ' pushing the average above 1.
                ratiosY.Add(Math.Min(widokHeight / wysokoscKomorki, 1.0))

            End If
        Next

        ' Obliczenie i zwrotka średnich z ratios X i Y - oznacza to ile dana skala jest potencjalnie optymalna z lewej do prawej i z góry do dołu
        Dim averageX As Double = If(ratiosX.Count > 0, ratiosX.Average, 1.0)
        ' With no existing view in the grid, both averages default to 1.0, which makes the
        ' buffer 1.
        Dim averageY As Double = If(ratiosY.Count > 0, ratiosY.Average, 1.0)

        Return (averageX, averageY)

    End Function

    ' Oblicza bufory bezpieczeństwa osobno dla osi X i Y na podstawie wypełnienia
    Private Function ObliczBuforBezpieczenstwaXY(widoki As Dictionary(Of String, Boolean), fillX As Double, fillY As Double) As (bufX As Double, bufY As Double)

        ' Oblicz osobno bufor dla X i dla Y i je zwróć
        Dim bufX As Double = ObliczBuforDlaFill(fillX)
        Dim bufY As Double = ObliczBuforDlaFill(fillY)

        Return (bufX, bufY)

    End Function

    ' Oblicza bufor z wypełnienia: przy wypełnieniu poniżej 0.6 bufor rośnie liniowo do 2, od 0.6 wynosi 1
    Private Function ObliczBuforDlaFill(fill As Double) As Double

        ' Zwróć bufor z matematycznego algorytmu
        ' Dla 0% - 2, dla 30% - 1.5, od 60% - 1

        If fill >= 0.6 Then Return 1
        ' The buffer falls linearly from 2 at fill 0 to 1 at fill 0.6, and stays at 1 from
        ' there up. For example, fill 0.3 gives 1.5. The fit test multiplies the working area
        ' by this buffer, so a 400 mm area at buffer 1.5 accepts a grid up to 600 mm. Fill
        ' values reach here capped at 1 by ObliczFillRatioXY.
        Return 2.0 - ((fill / 0.6) * 1)

    End Function

    ' Pobiera następną skalę z listy dopuszczalnych, większą od podanej
    Public Shared Function PobierzNastepnaSkale(poSkali As Double) As Double
        ' Unlike the index walk in ObliczSiatke, this sorts ascending and so returns the next
        ' larger scale. It returns -1 when poSkali is already the largest (5) or is not
        ' exactly equal to a list entry, because IndexOf compares doubles exactly.
        Dim listaPosortowana = ListaDopuszczalnychSkal.OrderBy(Function(s) s).ToList()
        Dim idx As Integer = listaPosortowana.IndexOf(poSkali)
        If idx >= 0 AndAlso idx < listaPosortowana.Count - 1 Then
            Return listaPosortowana(idx + 1)
        End If
        Return -1
    End Function

    Public Sub New(szerokoscX As Double, wysokoscY As Double, glebokoscZ As Double, szerokoscPola As Double, wysokoscPola As Double, xOffset As Double, yOffset As Double, widoki As Dictionary(Of String, Boolean), app As Inventor.Application, Optional wymiaryKomorek As Dictionary(Of String, Tuple(Of Double, Double)) = Nothing)
        Me.szerokoscWidokuGlowego = szerokoscX
        Me.wysokoscWidokuGlownego = wysokoscY
        Me.glebokoscWidokuGlownego = glebokoscZ
        Me.szerokoscPolaRoboczego = szerokoscPola
        Me.wysokoscPolaRoboczego = wysokoscPola
        Me.oXOffset = xOffset
        Me.oYOffset = yOffset
        ' The views dictionary is kept by reference, so later changes made by the caller
        ' through the same object are seen by every calculation.
        Me.widokiIstnienia = widoki
        Me.ThisApplication = app
        If wymiaryKomorek IsNot Nothing Then
            ' The supplied cell sizes are copied into a new case-insensitive dictionary, so
            ' "b1" and "B1" find the same entry. Without wymiaryKomorek an empty dictionary is
            ' created. An empty dictionary keeps ObliczSiatke on its normal path, because that
            ' path checks Count > 0.
            Me.wymiaryKomorekSpecjalnych = New Dictionary(Of String, Tuple(Of Double, Double))(wymiaryKomorek, StringComparer.OrdinalIgnoreCase)
        Else
            Me.wymiaryKomorekSpecjalnych = New Dictionary(Of String, Tuple(Of Double, Double))(StringComparer.OrdinalIgnoreCase)
        End If
    End Sub

    ' Oblicza siatkę 4x4 / 2x2 / 1x2 / 1x1
    Public Function ObliczSiatke(typ As TypSiatki) As WynikiSiatki

        ' Inicjalizacja obiektu wynikowego obliczenia
        Dim wynikSiatka As WynikiSiatki

        ' Definiujemy listę wszystkich potencjalnych kolumn (kolumny A do D)
        Dim kolumny As String()

        ' Definiujemy listę wszystkich potencjalnych wierszy
        Dim wiersze As Integer()

        ' Definiujemy kolumnę główną i wiersz główny
        Dim glownaKolumna As String
        ' Sets up the grid shape and the fixed position of the main view. The main cell is C2
        ' for 4x4 and B1 for 2x2, and C1 for 1x2 and 1x1. When cell sizes were supplied, the
        ' whole calculation goes to ObliczSiatkeZWymiaramiKomorek.
        Dim glownyWiersz As Integer

        ' Przypisujemy poszczególne args w zależności od typ'u
        Select Case typ
            Case TypSiatki.Siatka4x4
                ' Siatka 4x4 ma kolumny a do D i wiersze od 1 do 4
                kolumny = {"A", "B", "C", "D"}
                wiersze = {1, 2, 3, 4}

                ' Ustawiamy ustalona kolumnę (C) i ustalony wiersz (2)
                glownaKolumna = "C"
                glownyWiersz = 2

            Case TypSiatki.Siatka2x2
                ' Siatka 2x2 ma kolumny B i C oraz wiersze od 1 do 2
                kolumny = {"B", "C"}
                wiersze = {1, 2}

                ' Ustawiamy ustalona kolumnę (B) i ustalony wiersz (1)
                glownaKolumna = "B"
                glownyWiersz = 1

            Case TypSiatki.Siatka1x2
                ' Siatka 1x2 ma kolumnę C oraz wiersze od 1 do 2
                ' Ustawiamy ustalona kolumnę (C) i ustalony wiersz (1)

                kolumny = {"C"}
                wiersze = {1, 2}
                glownaKolumna = "C"
                glownyWiersz = 1

            Case TypSiatki.Siatka1x1
                ' Siatka 1x1 ma tylko jedną kolumnę i wiersz (C1)
                kolumny = {"C"}
                wiersze = {1}
                glownaKolumna = "C"
                glownyWiersz = 1

            ' Any other grid type throws before any size is computed.
            Case Else
                ' Jeżeli trafi w nas typ którego nie istnieje taki type siatki - wywalamy błąd
                Throw New NotImplementedException()
        End Select

        ' Sprawdzamy, czy wymiary komórek zostały przekazane specjalnie z witryny
        If Me.wymiaryKomorekSpecjalnych IsNot Nothing AndAlso Me.wymiaryKomorekSpecjalnych.Count > 0 Then

            ' Jeśli zostały przekazane, to używamy trybu obliczeń uwzględniającego wymiary komórek
            Return Me.ObliczSiatkeZWymiaramiKomorek(typ, kolumny, wiersze, glownaKolumna, glownyWiersz)

        End If

        ' Definiujemy słownik na szerokości oraz premię
        Dim szerokosci As New Dictionary(Of String, Double)

        ' Definiujemy słownik na wysokości oraz premię
        Dim wysokosci As New Dictionary(Of Integer, Double)

        ' Obliczanie całkowitej przestrzeni zajmowanej przez nazwane wszystkie widoki razem
        ' Dodajemy marginesy po bokach poszczególnych widoków to przestrzeni zajmowanej
        Dim calkowitaSzerokosc As Double = 0
        Dim calkowitaWysokosc As Double = 0

        ' Pętla po wszystkich kolumnach które potencjalnie będą pokazywane na rysunku
        For Each kolumna As String In kolumny

            ' Sprawdzamy, czy aktualna kolumna jest kolumną główną
            ' (zawierającą główny punkt zwymiarowania obiektu)
            If kolumna = glownaKolumna Then

                ' Ustawiamy szerokość -1 jako placeholder (szerokość kolumny głównej obliczana jest osobno po wyznaczeniu skali)
                szerokosci(kolumna) = -1

            Else

                ' Dla pozostałych kolumn sprawdzamy, czy widok w wierszu głównym istnieje
                Dim kolumnaSzerokoscWspolne = kolumna & glownyWiersz
                ' A side column gets a real width only when its view exists in the main row.
                ' Otherwise it gets 0.001 rather than 0. This keeps the column in the
                ' dictionary, so centres and boundaries still have an entry, but it takes
                ' almost no share of the working area.
                If widokiIstnienia.ContainsKey(kolumnaSzerokoscWspolne) AndAlso widokiIstnienia(kolumnaSzerokoscWspolne) Then

                    ' Jeżeli widok istnieje, ustawiamy jego głębokość z marginesami (2 + 2)
                    szerokosci(kolumna) = Me.glebokoscWidokuGlownego + 2.0 + 2.0

                Else

                    ' Jeżeli widok nie istnieje, ustawiamy jego margines jako brak obiektu (0.001) - dla metody dopasowania (fillPercentage)
                    szerokosci(kolumna) = 0.001

                End If

            End If

        Next

        ' Pętla po wszystkich potencjalnych wierszach, które mogą być pokazane na rysunku
        For Each wiersz As Integer In wiersze

            ' Sprawdzamy, czy aktualny wiersz jest wierszem głównym
            ' (zawierającym główny punkt zwymiarowania obiektu)
            If wiersz = glownyWiersz Then

                ' Ustawiamy wysokość -1 jako placeholder (wysokość wiersza głównego obliczana jest osobno po wyznaczeniu skali)
                wysokosci(wiersz) = -1

            Else
                ' Dla pozostałych wierszy ustawiamy przypisanie ich głównej kolumnie o numerze wiersza
                ' (np. dla kolumny X wiersz 1 i X wiersz 2 - przyłączamy (C dla opisanego, B dla 2x2)
                Dim wierszWysokoscWspolne = glownaKolumna & wiersz
                If widokiIstnienia.ContainsKey(wierszWysokoscWspolne) AndAlso widokiIstnienia(wierszWysokoscWspolne) Then

                    ' Jeżeli widok istnieje, ustawiamy głębokość + wysokość przekroju + margines
                    Dim wysokoscPrzekroju As Double
                    If typ = TypSiatki.Siatka4x4 Then
                        If (wiersz = 2 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso widokiIstnienia("A2")) OrElse (wiersz = 4 AndAlso widokiIstnienia.ContainsKey("C4") AndAlso widokiIstnienia("C4")) Then
                            wysokoscPrzekroju = 3
                        Else
                            wysokoscPrzekroju = 2
                        End If
                    ElseIf (typ = TypSiatki.Siatka2x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("B2") AndAlso widokiIstnienia("B2")) OrElse (typ = TypSiatki.Siatka1x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("C2") AndAlso widokiIstnienia("C2")) Then
                        wysokoscPrzekroju = 3
                    Else
                        wysokoscPrzekroju = 2
                    End If
                    wysokosci(wiersz) = Me.glebokoscWidokuGlownego + wysokoscPrzekroju + 2.0

                Else

                    ' W przeciwnym wypadku ustawiamy marginesy jako brak obiektu
                    wysokosci(wiersz) = 0.001

                End If

            End If

        Next

        ' Sumujemy tylko wymiary dodatnie - placeholdery -1 widoku głównego pomijamy
        Dim tylkoWidokiSzerokosci As Double = szerokosci.Where(Function(kvp) kvp.Value > 0).Sum(Function(kvp) kvp.Value)
        ' This is a first pass for estimating the main view's cell. Side cells are sized from
        ' the unscaled depth (1:1) plus margins, and the -1 placeholders are filtered out.
        ' Whatever is left of the working area becomes the main cell passed to ObliczSkale.
        ' Side cells are recomputed at the chosen scale further down.
        Dim tylkoWidokiWysokosci As Double = wysokosci.Where(Function(kvp) kvp.Value > 0).Sum(Function(kvp) kvp.Value)

        ' Pozostała przestrzeń dla widoku głównego
        Dim nowaSzerokosc As Double = szerokoscPolaRoboczego - tylkoWidokiSzerokosci
        Dim nowaWysokosc As Double = wysokoscPolaRoboczego - tylkoWidokiWysokosci

        ' Obliczamy skale dopasowuje do wymiary celownika
        Dim celOwnikData As Tuple(Of String, Double, Double) = Me.ObliczSkale(Me.szerokoscWidokuGlowego, Me.wysokoscWidokuGlownego, nowaSzerokosc, nowaWysokosc, Me.widokiIstnienia, MARGIN_LEFT, MARGIN_RIGHT, MARGIN_BOTTOM, MARGIN_TOP_NORMAL, MARGIN_TOP_WITH_SECTION, typ)
        ' celOwnikData.Item2 to skala dopasowana do listy dopuszczalnych, Item3 to skala matematyczna
        Dim skalaDokładna As Double = celOwnikData.Item2
        Dim SkalaMatematyczna As Double = celOwnikData.Item3


        ' Przeliczenie szerokości kolumn pobocznych dla wyznaczonej skali
        For Each kolumna In kolumny

            If kolumna <> glownaKolumna Then

                ' Jeżeli kolumna nie jest kolumną główną obliczamy jej szerokość tak samo jak powyżej przypisania but z przemnożeniem razy skala
                Dim kolumnaSzerokoscWspolne = kolumna & glownyWiersz
                If widokiIstnienia.ContainsKey(kolumnaSzerokoscWspolne) AndAlso widokiIstnienia(kolumnaSzerokoscWspolne) Then
                    szerokosci(kolumna) = Me.glebokoscWidokuGlownego * skalaDokładna + 2.0 + 2.0
                End If

            End If
        Next

        For Each wiersz As Integer In wiersze

            If wiersz <> glownyWiersz Then

                ' Jeżeli wiersz nie jest wierszem głównym obliczamy jego wysokość tak samo jak powyżej przypisania but z przemnożeniem razy skala
                Dim wierszWysokoscWspolne = glownaKolumna & wiersz
                If widokiIstnienia.ContainsKey(wierszWysokoscWspolne) AndAlso widokiIstnienia(wierszWysokoscWspolne) Then

                    ' Obliczamy margines przekroju na tej podstawie
                    Dim wysokoscPrzekroju As Double
                    If typ = TypSiatki.Siatka4x4 Then
                        If (wiersz = 2 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso widokiIstnienia("A2")) OrElse (wiersz = 4 AndAlso widokiIstnienia.ContainsKey("C4") AndAlso widokiIstnienia("C4")) Then
                            wysokoscPrzekroju = 3
                        Else
                            wysokoscPrzekroju = 2
                        End If
                    ElseIf (typ = TypSiatki.Siatka2x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("B2") AndAlso widokiIstnienia("B2")) OrElse (typ = TypSiatki.Siatka1x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("C2") AndAlso widokiIstnienia("C2")) Then
                        wysokoscPrzekroju = 3
                    Else
                        wysokoscPrzekroju = 2
                    End If

                    ' Wysokość wiersza = głębokość x skala + margines przekroju + 2
                    wysokosci(wiersz) = Me.glebokoscWidokuGlownego * skalaDokładna + wysokoscPrzekroju + 2.0

                End If

            End If

        Next

        ' Obliczamy margines przekroju wiersza głównego
        Dim wysokoscMargin4 As Double = If((typ = TypSiatki.Siatka4x4 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso widokiIstnienia("A2")) OrElse (typ = TypSiatki.Siatka2x2 AndAlso glownyWiersz = 1) OrElse (typ = TypSiatki.Siatka1x2 AndAlso glownyWiersz = 1), 3, 2)
        ' The main row always gets a 3 mm top margin in 2x2 and 1x2 grids, because
        ' glownyWiersz is 1 there. In 4x4 it gets 3 mm only when A2 exists.
        Dim wysokoscCelownikBezmargin As Double = Me.wysokoscWidokuGlownego * skalaDokładna + wysokoscMargin4


        ' Ustawiamy szerokość główną, plusujemy 4 dla obu stron po 2 aby dodać premię dla rowka poszerzenia linii
        szerokosci(glownaKolumna) = Me.szerokoscWidokuGlowego * skalaDokładna + 2 + 2

        ' Ustawiamy wysokość główną, dodajemy margines 2
        wysokosci(glownyWiersz) = wysokoscCelownikBezmargin + 2

        ' Inicjalizujemy SkrajnaSzerokosc oraz SkrajnaWysokosc
        wynikSiatka.SkrajnaSzerokoscSumaryczna = szerokosci.Values.Sum
        ' SkrajnaSzerokoscSumaryczna and SkrajnaWysokoscSumaryczna keep the unstretched sums.
        ' The fit test below compares these against the working area times the buffers, not
        ' the stretched sizes.
        wynikSiatka.SkrajnaWysokoscSumaryczna = wysokosci.Values.Sum

        ' Obliczanie całkowitej przestrzeni zajmowanej przez wszystkie widoki razem
        calkowitaSzerokosc = szerokosci.Values.Sum
        calkowitaWysokosc = wysokosci.Values.Sum


        ' Znając docelowy rozmiar całej siatki (w milimetrach) i dostępną przestrzeń roboczą
        ' funkcja oblicza faktyczne skale każdej kolumny i każdego wiersza
        ' Dzięki temu, nawet gdy słownik z wymiarami kolumn i pól roboczych nie ma tych samych rozmiarów,
        ' wymiar szerokosci obliczony z tych słowników pasuje do szerokosci przeznaczonej dla tych widoków
        ' (analogicznie z wysokoscia) minimalizując pustą przestrzeń na ekranie itp...
        Dim faktyczneSzerokosciSiatka As Dictionary(Of String, Double) = szerokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / calkowitaSzerokosc * szerokoscPolaRoboczego)
        ' The natural sizes are stretched proportionally so the columns exactly span the
        ' working area. For example, widths A 54, B 54, C 204, D 54 sum to 366. In a 400 mm
        ' area, column C becomes 204 / 366 * 400 ≈ 222.95. The total is never zero because
        ' every entry is at least 0.001 or a positive size.
        Dim faktyczneWysokosciSiatka As Dictionary(Of Integer, Double) = wysokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / calkowitaWysokosc * wysokoscPolaRoboczego)

        ' Inicjalizujemy wyniki i przeprowadzamy obliczenia
        wynikSiatka.Skala = celOwnikData.Item1
        wynikSiatka.SkalaFinalnaObliczona = skalaDokładna

        ' Obliczamy środki komórki dla każdej z komórki na siatce
        wynikSiatka.SrodkiKomorek = Me.ObliczSrodkiKomorek(faktyczneSzerokosciSiatka, faktyczneWysokosciSiatka, typ)

        ' Obliczamy punkty skrajne dla rysunku przestrzeni, w którym będzie siatka
        wynikSiatka.SkrajnePunktyKolumn = Me.ObliczSkrajnePunktyKolumn(faktyczneSzerokosciSiatka, oXOffset)
        wynikSiatka.SkrajnePunktyWierszy = Me.ObliczSkrajnePunktyWierszy(faktyczneWysokosciSiatka, oYOffset)

        ' Obliczamy ile kolumn i wierszy zawiera widoki
        Dim kolumnyZWidokami As Integer = 0
        Dim wierszeZWidokami As Integer = 0
        Me.ObliczLiczbeKolumnIWierszyZWidokami(widokiIstnienia, kolumnyZWidokami, wierszeZWidokami)
        wynikSiatka.LiczbaKolumn = kolumnyZWidokami
        wynikSiatka.LiczbaWierszy = wierszeZWidokami

        ' Obliczamy średnie wartości fillRatio (wypełnienie) przez poszczególne widoki
        Dim buforAvg As (fillX As Double, fillY As Double) = Me.ObliczFillRatioXY(wynikSiatka, typ, skalaDokładna, glownaKolumna, glownyWiersz, kolumny, wiersze)
        ' The buffers depend on how full the side cells are at the chosen scale. A sparse grid
        ' gets a buffer up to 2, which lets it exceed the working area before a smaller scale
        ' is tried.
        Dim bufforPotencjalny As (bufX As Double, bufY As Double) = Me.ObliczBuforBezpieczenstwaXY(widokiIstnienia, buforAvg.fillX, buforAvg.fillY)

        ' Zapisujemy bufory siatki
        wynikSiatka.BuforX = bufforPotencjalny.bufX
        wynikSiatka.BuforY = bufforPotencjalny.bufY

        Dim nazwaPliku = IO.Path.GetFileName((DirectCast(Me.ThisApplication.ActiveDocument, Inventor.Document)).DisplayName)

        ' Jeżeli siatka nie mieści się w polu roboczym z buforami, próbujemy kolejnych mniejszych skal
        If (wynikSiatka.SkrajnaSzerokoscSumaryczna > szerokoscPolaRoboczego * bufforPotencjalny.bufX OrElse
            wynikSiatka.SkrajnaWysokoscSumaryczna > wysokoscPolaRoboczego * bufforPotencjalny.bufY) AndAlso
            skalaDokładna > 0.2 Then

            ' Sprawdzamy kolejne mniejsze skale z listy
            Dim indexSkali As Integer = ListaDopuszczalnychSkal.IndexOf(skalaDokładna)
            ' ListaDopuszczalnychSkal is stored in descending order (5, 2, 1, 0.5, 0.2), so
            ' each step past indexSkali tries the next smaller standard scale. skalaDokładna
            ' is the ratio parsed from the label returned by DopasujSkaleSztywno, which is
            ' always one of the list values, so IndexOf finds it. Each candidate grid is
            ' rebuilt from scratch by ObliczSiatkeZeSkala.
            For nowaSkalaIdx As Integer = indexSkali + 1 To ListaDopuszczalnychSkal.Count - 1
                Dim skalaKandydat As Double = ListaDopuszczalnychSkal(nowaSkalaIdx)
                ' Obliczamy nowa siatkę z nową skalą a potem wymiary siatki
                wynikSiatka = Me.ObliczSiatkeZeSkala(typ, skalaKandydat)
                Dim nextBufor As (fillX As Double, fillY As Double) = Me.ObliczFillRatioXY(wynikSiatka, typ, skalaKandydat, glownaKolumna, glownyWiersz, kolumny, wiersze)
                ' Obliczamy nextbufor
                Dim nextBuforPotencjalny As (bufX As Double, bufY As Double) = Me.ObliczBuforBezpieczenstwaXY(widokiIstnienia, nextBufor.fillX, nextBufor.fillY)
                ' Przypisanie do wyniku buforów
                wynikSiatka.BuforX = nextBuforPotencjalny.bufX
                wynikSiatka.BuforY = nextBuforPotencjalny.bufY

                Dim vSkrajnaWysokosc As Double = wynikSiatka.SkrajnaWysokoscSumaryczna
                Dim vSkrajnaSzerokosc As Double = wynikSiatka.SkrajnaSzerokoscSumaryczna
                ' Jeżeli siatka dla tej skali mieści się z buforami - zwracamy ją
                If vSkrajnaWysokosc <= wysokoscPolaRoboczego * nextBuforPotencjalny.bufY AndAlso
                    vSkrajnaSzerokosc <= szerokoscPolaRoboczego * nextBuforPotencjalny.bufX Then

                    ' The first smaller scale whose grid fits within the buffered working area
                    ' is returned. If none fits, the grid for the last candidate tried, 0.2,
                    ' is what reaches the final Return.
                    Return wynikSiatka

                End If
            Next
        End If
        ' This is reached either when the first scale already fits, when it is already 0.2 so
        ' no smaller one is tried, or when no candidate fit.
        Return wynikSiatka

    End Function

    ''' <summary>
    ''' Builds a grid for a given scale without choosing one. It is used both from outside and
    ''' for each candidate in ObliczSiatke's fallback walk, and it fills every field of
    ''' WynikiSiatki including the buffers.
    ''' </summary>
    Public Function ObliczSiatkeZeSkala(typ As TypSiatki, skala As Double) As WynikiSiatki

        ' Inicjalizacja obiektu wynikowego obliczenia
        Dim wynikSiatka As WynikiSiatki

        ' Definiujemy listę wszystkich potencjalnych kolumn (kolumny A do D)
        Dim kolumny As String()

        ' Definiujemy listę wszystkich potencjalnych wierszy
        Dim wiersze As Integer()

        ' Definiujemy kolumnę główną i wiersz główny
        Dim glownaKolumna As String
        Dim glownyWiersz As Integer

        ' Przypisujemy poszczególne args w zależności od typ'u
        Select Case typ
            Case TypSiatki.Siatka4x4
                ' Siatka 4x4 ma kolumny a do D i wiersze od 1 do 4
                kolumny = {"A", "B", "C", "D"}
                wiersze = {1, 2, 3, 4}

                ' Ustawiamy ustalona kolumnę (C) i ustalony wiersz (2)
                glownaKolumna = "C"
                glownyWiersz = 2

            Case TypSiatki.Siatka2x2
                ' Siatka 2x2 ma kolumny B i C oraz wiersze od 1 do 2
                kolumny = {"B", "C"}
                wiersze = {1, 2}

                ' Ustawiamy ustalona kolumnę (B) i ustalony wiersz (1)
                glownaKolumna = "B"
                glownyWiersz = 1

            Case TypSiatki.Siatka1x2
                ' Siatka 1x2 ma kolumnę C oraz wiersze od 1 do 2
                ' Ustawiamy ustalona kolumnę (C) i ustalony wiersz (1)

                kolumny = {"C"}
                wiersze = {1, 2}
                glownaKolumna = "C"
                glownyWiersz = 1

            Case TypSiatki.Siatka1x1
                ' Siatka 1x1 ma tylko jedną kolumnę i wiersz (C1)
                kolumny = {"C"}
                wiersze = {1}
                glownaKolumna = "C"
                glownyWiersz = 1

            Case Else
                ' Jeżeli trafi w nas typ którego nie istnieje taki type siatki - wywalamy błąd
                Throw New NotImplementedException()
        End Select

        ' Sprawdzamy, czy wymiary komórek zostały przekazane specjalnie z witryny
        If Me.wymiaryKomorekSpecjalnych IsNot Nothing AndAlso Me.wymiaryKomorekSpecjalnych.Count > 0 Then

            ' Jeśli zostały przekazane, to używamy trybu obliczeń uwzględniającego wymiary komórek
            Return Me.ObliczSiatkeZWymiaramiKomorek(typ, kolumny, wiersze, glownaKolumna, glownyWiersz, skala)

        End If

        ' Definiujemy słownik na szerokości oraz przypisujemy mu odpowiednią szerokość
        ' Dla kolumny głównej ustawiamy wymiar szerokości głównej
        ' Dla pozostałych kolumn z widokiem ustawiamy głębokość widoku głównego przemnożoną przez skalę
        ' z marginesami

        Dim szerokosci As New Dictionary(Of String, Double)

        For Each kolumna As String In kolumny

            ' Sprawdzamy, czy aktualna kolumna jest kolumną główną
            ' (zawierającą główny punkt zwymiarowania obiektu)
            If kolumna = glownaKolumna Then

                ' Szerokość widoku głównego z marginesami (2 + 2)
                szerokosci(kolumna) = (Me.szerokoscWidokuGlowego * skala) + 2.0 + 2.0

            Else

                ' Dla pozostałych kolumn sprawdzamy, czy widok w wierszu głównym istnieje
                Dim kolumnaSzerokoscWspolne = kolumna & glownyWiersz
                If widokiIstnienia.ContainsKey(kolumnaSzerokoscWspolne) AndAlso
                    widokiIstnienia(kolumnaSzerokoscWspolne) Then

                    ' Jeżeli widok istnieje, ustawiamy jego głębokość z marginesami
                    szerokosci(kolumna) = (Me.glebokoscWidokuGlownego * skala) + 2.0 + 2.0

                Else

                    ' Jeżeli widok nie istnieje, ustawiamy jego margines jako brak obiektu (0.001 placeholder) - dla metody dopasowania
                    szerokosci(kolumna) = 0.001

                End If

            End If

        Next

        ' Definiujemy słownik na wysokości oraz premię
        Dim wysokosci As New Dictionary(Of Integer, Double)

        For Each wiersz As Integer In wiersze

            ' Sprawdzamy, czy aktualny wiersz jest wierszem głównym
            ' (zawierającym główny punkt zwymiarowania obiektu)
            ' Ustawiamy premię przekroju dla tego wiersza
            If wiersz = glownyWiersz Then

                ' Ustawiamy wysokość (2 dodatkowe mm marginesu) + przekrój
                Dim wysokoscPrzekroju As Double = If(((typ = TypSiatki.Siatka4x4 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso
                    widokiIstnienia("A2")) OrElse (typ = TypSiatki.Siatka2x2 AndAlso wiersz = 1) OrElse (typ =
                    TypSiatki.Siatka1x2 AndAlso wiersz = 1)), 3, 2)

                ' Unlike the first pass in ObliczSiatke, here the main column and row are
                ' sized directly from the given scale. The rules for side rows and sections
                ' are the same.
                wysokosci(wiersz) = (Me.wysokoscWidokuGlownego * skala) + wysokoscPrzekroju + 2

            Else

                ' Dla pozostałych wierszy ustawiamy przypisanie ich głównej kolumnie o numerze
                ' wiersza (np. dla kolumny X wiersz 1 i X wiersz 2 - przyłączamy (C dla
                ' opisanego, B dla 2x2)
                Dim wierszWysokoscWspolne = glownaKolumna & wiersz
                If widokiIstnienia.ContainsKey(wierszWysokoscWspolne) AndAlso
                    widokiIstnienia(wierszWysokoscWspolne) Then

                    ' Jeżeli widok istnieje, ustawiamy głębokość (2 dodatkowe mm
                    ' marginesu) + przekrój
                    Dim wysokoscPrzekroju As Double
                    If typ = TypSiatki.Siatka4x4 Then
                        If (wiersz = 2 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso widokiIstnienia("A2")) OrElse (wiersz = 4 AndAlso widokiIstnienia.ContainsKey("C4") AndAlso widokiIstnienia("C4")) Then
                            wysokoscPrzekroju = 3
                        Else
                            wysokoscPrzekroju = 2
                        End If
                    ElseIf (typ = TypSiatki.Siatka2x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("B2") AndAlso widokiIstnienia("B2")) OrElse (typ = TypSiatki.Siatka1x2 AndAlso wiersz = 1 AndAlso widokiIstnienia.ContainsKey("C2") AndAlso widokiIstnienia("C2")) Then
                        wysokoscPrzekroju = 3
                    Else
                        wysokoscPrzekroju = 2
                    End If

                    wysokosci(wiersz) = (Me.glebokoscWidokuGlownego * skala) + wysokoscPrzekroju + 2

                Else

                    ' W przeciwnym wypadku ustawiamy marginesy jako brak obiektu (placeholder)
                    wysokosci(wiersz) = 0.001

                End If

            End If

        Next

        ' Obliczamy nazwa
        Dim nazwa As String = If(skala >= 1, $"{CInt(skala)}:1", $"1:{CInt(Math.Ceiling(1.0 / skala))}")

        ' Obliczamy całkowitą szerokość widoków
        Dim calkowitaSzerokosc As Double = szerokosci.Values.Sum
        ' The label above comes from the scale itself. For non-list scales below 1 the
        ' denominator is rounded up, so 0.3 gives "1:4".
        Dim calkowitaWysokosc As Double = 0
        ' Obliczamy całkowitą wysokość widoków
        calkowitaWysokosc = wysokosci.Values.Sum
        Dim faktyczneSzerokosciSiatka As Dictionary(Of String, Double) = szerokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / calkowitaSzerokosc * szerokoscPolaRoboczego)
        Dim faktyczneWysokosciSiatka As Dictionary(Of Integer, Double) = wysokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / calkowitaWysokosc * wysokoscPolaRoboczego)

        ' Inicjalizujemy wyniki i przeprowadzamy obliczenia
        wynikSiatka.Skala = nazwa
        wynikSiatka.SkalaFinalnaObliczona = skala

        ' Obliczamy środki komórki dla każdej z komórki na siatce
        wynikSiatka.SrodkiKomorek = Me.ObliczSrodkiKomorek(faktyczneSzerokosciSiatka, faktyczneWysokosciSiatka, typ)

        ' Obliczamy punkty skrajne dla rysunku przestrzeni, w którym będzie siatka
        wynikSiatka.SkrajnePunktyKolumn = Me.ObliczSkrajnePunktyKolumn(faktyczneSzerokosciSiatka, oXOffset)
        wynikSiatka.SkrajnePunktyWierszy = Me.ObliczSkrajnePunktyWierszy(faktyczneWysokosciSiatka, oYOffset)
        ' Obliczamy ile kolumn i wierszy zawiera widoki
        Dim kolumnyZWidokami As Integer = 0
        Dim wierszeZWidokami As Integer = 0
        Me.ObliczLiczbeKolumnIWierszyZWidokami(widokiIstnienia, kolumnyZWidokami, wierszeZWidokami)
        wynikSiatka.LiczbaKolumn = kolumnyZWidokami
        wynikSiatka.LiczbaWierszy = wierszeZWidokami

        wynikSiatka.SkrajnaSzerokoscSumaryczna = szerokosci.Values.Sum()
        wynikSiatka.SkrajnaWysokoscSumaryczna = wysokosci.Values.Sum()

        ' Obliczamy zużycie powierzchni i Obliczamy bufory na ten parametr
        Dim fillData As (fillX As Double, fillY As Double) = Me.ObliczFillRatioXY(wynikSiatka, typ, skala, glownaKolumna, glownyWiersz, kolumny, wiersze)
        Dim bufferData As (bufX As Double, bufY As Double) = Me.ObliczBuforBezpieczenstwaXY(widokiIstnienia, fillData.fillX, fillData.fillY)
        wynikSiatka.BuforX = bufferData.bufX
        wynikSiatka.BuforY = bufferData.bufY

        Return wynikSiatka

    End Function

    ' Określa największą skalę, przy której widoki mieszczą się w zdefiniowanych wymiarach komórek
    Private Function ZnajdzNajwiekszaPasujacaSkaleKomorek(kolumny As String(), wiersze As Integer(), glownaKolumna As String, glownyWiersz As Integer, typ As TypSiatki) As Double

        ' Testujemy skale malejąco - pierwsza, dla której siatka mieści się z tolerancją 8%, jest zwracana
        For Each skala As Double In ListaDopuszczalnychSkal.OrderByDescending(Function(s) s)
            ' Each candidate scale gets fresh minimum sizes. These dictionaries are always
            ' assigned by the ByRef call before they are summed.
            Dim minSzerokosci As Dictionary(Of String, Double) = Nothing
            Dim minWysokosci As Dictionary(Of Integer, Double) = Nothing
            ' Obliczenie minimalnych wymiarów
            PoliczMinimalneWymiaryKomorek(skala, kolumny, wiersze, glownaKolumna, glownyWiersz, typ, minSzerokosci, minWysokosci)

            ' sumujemy minimalne wymiary
            Dim sumaS As Double = minSzerokosci.Values.Sum()
            Dim sumaW As Double = minWysokosci.Values.Sum()

            ' Sprawdzamy czy wymiar sumaryczny mieści się w polu roboczym z tolerancją
            If sumaS <= szerokoscPolaRoboczego * 1.08 AndAlso sumaW <= wysokoscPolaRoboczego * 1.08 Then
                ' Scales are tried from 5 downward. A scale is accepted when the minimum grid
                ' fits within 8% over the working area; for example, a 400 mm area accepts up
                ' to 432 mm.
                Return skala
            End If
        Next
        ' If no scale fits even with the tolerance, the smallest scale, 0.2, is returned
        ' anyway.
        Return ListaDopuszczalnychSkal.Min()

    End Function


    ' Liczymy minimalne wymiary kolumn i wierszy dla podanej skali z marginesami i przekrojami
    Private Sub PoliczMinimalneWymiaryKomorek(skala As Double, kolumny As String(), wiersze As Integer(), glownaKolumna As String, glownyWiersz As Integer, typ As TypSiatki, ByRef minSzerokosci As Dictionary(Of String, Double), ByRef minWysokosci As Dictionary(Of Integer, Double))

        ' Inicjalizujemy słowniki wyników
        minSzerokosci = New Dictionary(Of String, Double)()
        ' The output dictionaries are replaced, not cleared, so any dictionaries the caller
        ' passed in are left untouched.
        minWysokosci = New Dictionary(Of Integer, Double)()

        ' Iterujemy po kolumnach (szerokości)
        For Each kolumna As String In kolumny

            ' Inicjalizujemy lokalny placeholder szerokościowych danych
            Dim maxSzerokosc As Double = 0.001

            ' Iterujemy przez wszystkie wiersze obecne
            For Each wiersz As Integer In wiersze

                ' Tworzymy klucz z obecnego widoku/kolumny w kwadrancie
                Dim klucz As String = kolumna & wiersz.ToString()

                ' Sprawdzamy czy widok istnieje
                If Not widokiIstnienia.ContainsKey(klucz) OrElse Not widokiIstnienia(klucz) Then
                    ' Jeżeli nie - kontynuujemy
                    Continue For
                End If

                ' Wymiar bazowy widoku mnożymy razy skala + 2 + 2 (marginesy z lewej i z prawej)
                Dim baseDims As Tuple(Of Double, Double) = Me.PobierzWymiaryBazoweKomorki(klucz, kolumna, wiersz, glownaKolumna, glownyWiersz)
                ' A column's width is the widest existing view in any of its rows, not only
                ' the main row. Columns with no view keep 0.001 so they stay present without
                ' taking space.
                Dim minWidth As Double = baseDims.Item1 * skala + 2.0 + 2.0

                maxSzerokosc = Math.Max(maxSzerokosc, minWidth)

            Next

            minSzerokosci(kolumna) = maxSzerokosc
        Next

        ' Iterujemy po wierszach (wysokości)
        For Each wiersz As Integer In wiersze

            ' Inicjalizujemy lokalny placeholder wysokościowych danych
            Dim maxWysokosc As Double = 0.001
            ' Here only 4x4 rows with a section (row 2 with A2, row 4 with C4) get a 3 mm top
            ' margin. Rows in 2x2 and 1x2 grids get 2 mm.
            Dim topMargin As Double = PobierzMarginTopDlaWiersza(wiersz, typ)

            ' Iterujemy przez wszystkie kolumny obecne
            For Each kolumna As String In kolumny

                ' Tworzymy klucz z obecnego widoku/kolumny w kwadrancie
                Dim klucz As String = kolumna & wiersz.ToString()

                ' Sprawdzamy czy widok istnieje
                If Not widokiIstnienia.ContainsKey(klucz) OrElse Not widokiIstnienia(klucz) Then
                    ' Jeżeli nie - kontynuujemy
                    Continue For
                End If

                ' Wymiar bazowy widoku mnożymy razy skala + wysokość przekroju + 2
                Dim baseDims As Tuple(Of Double, Double) = Me.PobierzWymiaryBazoweKomorki(klucz, kolumna, wiersz, glownaKolumna, glownyWiersz)
                Dim minHeight As Double = baseDims.Item2 * skala + topMargin + 2.0

                maxWysokosc = Math.Max(maxWysokosc, minHeight)
            Next

            minWysokosci(wiersz) = maxWysokosc
        Next

    End Sub

    ' Wyciąga wymiar bazowy dla każdej z komórki w siatce
    Private Function PobierzWymiaryBazoweKomorki(cellKey As String, kolumna As String, wiersz As Integer, glownaKolumna As String, glownyWiersz As Integer) As Tuple(Of Double, Double)
        ' We define the base dimensions for each cell, from specific dimensions or standard logic
        If wymiaryKomorekSpecjalnych IsNot Nothing AndAlso wymiaryKomorekSpecjalnych.ContainsKey(cellKey) Then

            ' Sizes supplied in wymiaryKomorek take precedence over the front, side and top
            ' mapping below. The lookup ignores case because the constructor built the
            ' dictionary with OrdinalIgnoreCase.
            Return wymiaryKomorekSpecjalnych(cellKey)

        End If

        ' Również sprawdzamy stałe bazę dla układu normalnego - tj widoki przodem, boczne, z góry
        If kolumna = glownaKolumna AndAlso wiersz = glownyWiersz Then
            ' Mapping: the main cell is width × height, and other cells in the main row are
            ' depth × height. Other cells in the main column are width × depth, and all
            ' remaining cells are depth × depth.
            Return Tuple.Create(szerokoscWidokuGlowego, wysokoscWidokuGlownego)
        ElseIf wiersz = glownyWiersz Then
            Return Tuple.Create(glebokoscWidokuGlownego, wysokoscWidokuGlownego)
        ElseIf kolumna = glownaKolumna Then
            Return Tuple.Create(szerokoscWidokuGlowego, glebokoscWidokuGlownego)
        Else
            Return Tuple.Create(glebokoscWidokuGlownego, glebokoscWidokuGlownego)
        End If

    End Function

    ' Pobiera wysokość przekroju (górny margines) dla wiersza w danym typie siatki
    Private Function PobierzMarginTopDlaWiersza(wiersz As Integer, typ As TypSiatki) As Double
        ' 4x4: wiersz 2 z przekrojem A2 LUB wiersz 4 z przekrojem C4 → górny margines 3
        If typ = TypSiatki.Siatka4x4 Then
            ' This matches the section rule used for 4x4 in ObliczSiatke, where row 2 checks
            ' A2 and row 4 checks C4.
            If (wiersz = 2 AndAlso widokiIstnienia.ContainsKey("A2") AndAlso widokiIstnienia("A2")) OrElse (wiersz = 4 AndAlso widokiIstnienia.ContainsKey("C4") AndAlso widokiIstnienia("C4")) Then
                Return 3.0
            End If
        End If
        ' Domyślnie (2x2, 1x2, 4x4 bez przekroju)
        Return 2.0


    End Function

    Private Function SkalaDoubleNaTekst(skala As Double) As String
        ' CInt rounds to the nearest integer, with halves going to the even neighbour. List
        ' values give exact labels: 0.2 gives "1:5" and 2 gives "2:1".
        Return If(skala >= 1, CInt(skala).ToString() & ":1", "1:" & CInt(1 / skala).ToString())
    End Function

    ' Obliczanie siatki dla trybu wymiarów komórek
    Private Function ObliczSiatkeZWymiaramiKomorek(typ As TypSiatki, kolumny As String(), wiersze As Integer(), glownaKolumna As String, glownyWiersz As Integer, Optional wymuszonaSkala As Double = -1) As WynikiSiatki

        ' Inicjalizacja obiektu wynikowego obliczenia
        Dim wynikSiatka As WynikiSiatki

        Dim znalezionaSkala As Double
        ' A scale of zero or below, including the default -1, means no forced scale, so the
        ' largest fitting one is searched for instead.
        If wymuszonaSkala > 0 Then
            ' wymuszona skala jest zdefinioowana przez użytkownika
            znalezionaSkala = wymuszonaSkala
        Else
            ' This search uses only the supplied or derived cell sizes, with no buffers.
            znalezionaSkala = Me.ZnajdzNajwiekszaPasujacaSkaleKomorek(kolumny, wiersze, glownaKolumna, glownyWiersz, typ)
        End If

        Dim szerokosci As Dictionary(Of String, Double) = Nothing
        Dim wysokosci As Dictionary(Of Integer, Double) = Nothing
        Me.PoliczMinimalneWymiaryKomorek(znalezionaSkala, kolumny, wiersze, glownaKolumna, glownyWiersz, typ, szerokosci, wysokosci)

        ' Sumujemy szerokości kolumn i wysokości wierszy
        Dim calkowitaSzerokosc As Double = szerokosci.Values.Sum()
        Dim calkowitaWysokosc As Double = wysokosci.Values.Sum()

        ' Rozkładamy pole robocze proporcjonalnie do wymiarów kolumn i wierszy
        Dim finalneSzerokosciSiatka As Dictionary(Of String, Double) = szerokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / calkowitaSzerokosc * Me.szerokoscPolaRoboczego)
        ' Each column and row has at least 0.001, so these divisions always have a non-zero
        ' total.
        Dim finalneWysokosciSiatka As Dictionary(Of Integer, Double) = wysokosci.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value / calkowitaWysokosc * Me.wysokoscPolaRoboczego)

        ' Inicjalizujemy wyniki i przeprowadzamy obliczenia
        wynikSiatka.Skala = Me.SkalaDoubleNaTekst(znalezionaSkala)
        wynikSiatka.SkalaFinalnaObliczona = znalezionaSkala

        ' Obliczamy środki komórki dla każdej z komórki na siatce
        wynikSiatka.SrodkiKomorek = Me.ObliczSrodkiKomorek(finalneSzerokosciSiatka, finalneWysokosciSiatka, typ)

        ' Obliczamy punkty skrajne dla rysunku przestrzeni, w którym będzie siatka
        wynikSiatka.SkrajnePunktyKolumn = Me.ObliczSkrajnePunktyKolumn(finalneSzerokosciSiatka, Me.oXOffset)
        wynikSiatka.SkrajnePunktyWierszy = Me.ObliczSkrajnePunktyWierszy(finalneWysokosciSiatka, Me.oYOffset)

        wynikSiatka.SkrajnaSzerokoscSumaryczna = calkowitaSzerokosc
        wynikSiatka.SkrajnaWysokoscSumaryczna = calkowitaWysokosc

        ' Obliczamy ile kolumn i wierszy zawiera widoki
        Dim kolumnyZWidokami As Integer = 0
        Dim wierszeZWidokami As Integer = 0
        Me.ObliczLiczbeKolumnIWierszyZWidokami(widokiIstnienia, kolumnyZWidokami, wierszeZWidokami)
        wynikSiatka.LiczbaKolumn = kolumnyZWidokami
        wynikSiatka.LiczbaWierszy = wierszeZWidokami

        ' W trybie wymiarów komórek bufory są neutralne
        wynikSiatka.BuforX = 1.0
        ' Buffers are fixed at 1.0 here, so a later fit check against them compares the raw
        ' sums with the working area.
        wynikSiatka.BuforY = 1.0

        Return wynikSiatka

    End Function


    ' Wynik obliczenia siatki
    ' (do widoków, skal, kolumn, rzędów)
    Public Structure WynikiSiatki

        ' Skala w postaci tekstowej (np. 1:2, 5:1)
        Public Skala As String

        ' Przechowuje środki komórek w siatce
        Public SrodkiKomorek As Dictionary(Of String, Point2d)

        ' Punkty skrajne (granice) kolumn
        Public SkrajnePunktyKolumn As List(Of Double)

        ' Punkty skrajne (granice) wierszy
        Public SkrajnePunktyWierszy As List(Of Double)

        ' Przechowuje realną skalę
        Public SkalaFinalnaObliczona As Double

        ' Liczba kolumn w siatce (ilość kolumn)
        Public LiczbaKolumn As Integer

        ' Liczba wierszy w siatce (ilość wierszy)
        Public LiczbaWierszy As Integer

        ' Szerokość całej siatki ze wszystkimi widokami (po lewo prawo wektor X)
        Public SkrajnaSzerokoscSumaryczna As Double

        ' Wysokość całej siatki ze wszystkimi widokami (wysokossciowy)
        Public SkrajnaWysokoscSumaryczna As Double

        ' Bufor skali zalezny od realnego procentu zajetosci (X fill (szerokosc na celownik))
        Public BuforX As Double

        ' Bufor skali zalezny od realnego procentu zajetosci (Y fill (wysokosc w pionie))
        Public BuforY As Double

    End Structure

End Class
