Imports Inventor

''' <summary>
''' Tabele rysunku po analizie: tabela otworów w lewym górnym rogu ramki (pod symbolem), pod nią
''' tabela konturu zewnętrznego i konturu wewnętrznego, oraz lista części. Tabele zbudowane już
''' w analizie (AnalizaTabeliIRzutow) są przenoszone na miejsce, a nie tworzone drugi raz.
''' </summary>
Public Class TworzenieTabel

    Private Const ATTR_SET_KONTUR As String = "ROBO_KONTUR"

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _analiza As AnalizaTabeliIRzutow

    Public Sub New(app As Inventor.Application, analiza As AnalizaTabeliIRzutow)
        _inventor = app
        _analiza = analiza
    End Sub

    ''' <summary>
    ''' Tabela otworów na lewej krawędzi ramki, o wysokość symbolu LG pod jej górą. Wałek bierze
    ''' tabelę ze swojego widoku kołowego; tabela służąca tylko analizie nie trafia na rysunek.
    ''' </summary>
    Public Function UtworzTabeleOtworow(oSheet As Sheet, view As DrawingView, czyWalek As Boolean, widokWalka As DrawingView,
                                        srodekWalka As GeometryIntent, wysokoscSymLG As Double, widoki As UtworzWidoki) As HoleTable
        If oSheet Is Nothing Then Return Nothing
        If _analiza IsNot Nothing AndAlso _analiza.TabelaOtworowTylkoDoAnalizy Then Return Nothing

        Dim punkt As Point2d = _inventor.TransientGeometry.CreatePoint2d(oSheet.Border.RangeBox.MinPoint.X, oSheet.Border.RangeBox.MaxPoint.Y - wysokoscSymLG)

        Dim tabela As HoleTable = If(_analiza Is Nothing, Nothing, _analiza.TabelaOtworowZAnalizy)
        If tabela IsNot Nothing Then
            tabela.Position = punkt
            Return tabela
        End If

        Dim widokTabeli As DrawingView = If(czyWalek AndAlso widokWalka IsNot Nothing, widokWalka, view)
        If widokTabeli Is Nothing Then Return Nothing
        If czyWalek AndAlso srodekWalka IsNot Nothing AndAlso Not widokTabeli.HasOriginIndicator Then widokTabeli.CreateOriginIndicator(srodekWalka)
        Return LorbetorHoleTableHelper.UtworzTabeleOtworow(_inventor, oSheet, widokTabeli, punkt, True, True)
    End Function

    ''' <summary>
    ''' Tabela konturu zaczyna się na lewej krawędzi pod tabelą otworów (nie wyżej niż pod symbolem).
    ''' </summary>
    Public Function ObliczPunktWstawieniaKonturu(tabelaOtworow As HoleTable, leftTopCorner As Point2d, wysokoscSymLG As Double, tg As TransientGeometry) As Point2d
        If tabelaOtworow Is Nothing OrElse leftTopCorner Is Nothing Then Return leftTopCorner
        Return tg.CreatePoint2d(leftTopCorner.X, Math.Min(tabelaOtworow.RangeBox.MinPoint.Y, leftTopCorner.Y - wysokoscSymLG))
    End Function

    ''' <summary>
    ''' Tabela konturu zewnętrznego (ze znacznikami punktów konturu z analizy) w punkcie wstawienia,
    ''' bez tabeli z analizy budowana z punktów ROBO_KONTUR modelu; jej etykiety rozkłada
    ''' RoboContourHoleTagLayoutRunner.
    ''' </summary>
    Public Sub DodajWskaznikiOrazTabeleKonturu(oSheet As Sheet, view As DrawingView, punkt As Point2d, widoki As UtworzWidoki)
        If oSheet Is Nothing OrElse view Is Nothing OrElse punkt Is Nothing Then Return
        Dim tabela As HoleTable = If(_analiza Is Nothing, Nothing, _analiza.TabelaKonturuZAnalizy)
        If tabela Is Nothing Then
            tabela = UtworzTabeleZPunktowKonturu(oSheet, view, punkt)
            If _analiza IsNot Nothing Then _analiza.TabelaKonturuZAnalizy = tabela
        Else
            tabela.Position = punkt
        End If
        ' The contour table's tags are then spread around their points.
        If tabela IsNot Nothing Then RoboContourHoleTagLayoutRunner.Execute(_inventor, view, tabela, _analiza)
    End Sub

    ''' <summary>Tabela konturu wewnętrznego z analizy, pod tabelą konturu zewnętrznego, jeśli jest.</summary>
    Public Function UtworzTabeleKonturuWew(oSheet As Sheet, view As DrawingView, punkt As Point2d, wysokoscSymLG As Double, widoki As UtworzWidoki) As HoleTable
        If oSheet Is Nothing OrElse punkt Is Nothing OrElse _analiza Is Nothing Then Return Nothing
        Dim tabela As HoleTable = _analiza.TabelaKonturuWewZAnalizy
        If tabela Is Nothing Then Return Nothing

        Dim y As Double = punkt.Y
        If _analiza.TabelaKonturuZAnalizy IsNot Nothing Then y = Math.Min(y, _analiza.TabelaKonturuZAnalizy.RangeBox.MinPoint.Y)
        tabela.Position = _inventor.TransientGeometry.CreatePoint2d(punkt.X, y)
        Return tabela
    End Function

    Public Sub TworzenieListyCzesci(doc As DrawingDocument, isAutomatic As Boolean, punktWstawienia As Point2d)
        LorbetorPartsListHelper.TworzenieListyCzesci(doc, isAutomatic, punktWstawienia, TemplateBindingResolver.ResolveForInventor(_inventor))
    End Sub

    Public Function UtworzTabeleOtworowZUwzglRodzajuPrzesuniecia(sheet As Sheet, view As DrawingView, staraPozycja As Point2d, zakresRamkiStaregoArkusza As Box2d,
                                                                 parametry As ParametryArkusza, ustawienia As SymbolSettings, czyZmienionoRozmiar As Boolean) As HoleTable
        Return LorbetorHoleTableHelper.UtworzTabeleOtworowZUwzglRodzajuPrzesuniecia(_inventor, sheet, view, staraPozycja, zakresRamkiStaregoArkusza, parametry, ustawienia, czyZmienionoRozmiar)
    End Function

    ''' <summary>Kopia rysunku: tabela konturu z punktów ROBO_KONTUR modelu widoku, w podanym punkcie.</summary>
    Public Sub DodajTabeleKonturuDlaKopiowanegoRysunku(sheet As Sheet, view As DrawingView, punkt As Point2d)
        If sheet Is Nothing OrElse view Is Nothing OrElse punkt Is Nothing Then Return
        UtworzTabeleZPunktowKonturu(sheet, view, punkt)
    End Sub

    ''' <summary>
    ''' Znacznik na każdym punkcie konturu (WorkPoint z zestawem atrybutów ROBO_KONTUR) modelu widoku,
    ''' ten, który punkt ma już w widoku, albo nowy, i tabela tych znaczników; Nothing, gdy punktów
    ''' jest mniej niż trzy.
    ''' </summary>
    Private Function UtworzTabeleZPunktowKonturu(sheet As Sheet, view As DrawingView, punkt As Point2d) As HoleTable
        Dim part As PartDocument = TryCast(view.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
        If part Is Nothing Then Return Nothing

        Dim selection As ObjectCollection = _inventor.TransientObjects.CreateObjectCollection()
        ' KonturProcessor puts a bent sheet-metal part's points on its flat pattern.
        Dim blacha As SheetMetalComponentDefinition = TryCast(part.ComponentDefinition, SheetMetalComponentDefinition)
        Dim punkty As WorkPoints = If(blacha?.FlatPattern IsNot Nothing AndAlso RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(part), blacha.FlatPattern.WorkPoints, part.ComponentDefinition.WorkPoints)
        For Each wp As WorkPoint In punkty
            Try
                If wp.AttributeSets Is Nothing OrElse Not wp.AttributeSets.NameIsUsed(ATTR_SET_KONTUR) Then Continue For
                ' A mark the point already has in this view (a copied view brings its marks) is taken.
                Dim naArkuszu As Point2d = view.ModelToSheetSpace(wp.Point)
                Dim cm As Centermark = Nothing
                For Each m As Centermark In sheet.Centermarks
                    If m.AttachedEntity Is wp AndAlso CType(m.Position, Point2d).DistanceTo(naArkuszu) < 0.000001 Then cm = m : Exit For
                Next
                If cm Is Nothing Then cm = sheet.Centermarks.AddByWorkFeature(wp, view)
                If cm IsNot Nothing Then selection.Add(cm)
            Catch
            End Try
        Next
        If selection.Count < 3 Then Return Nothing

        Try
            Dim tabela As HoleTable = sheet.HoleTables.AddSelected(selection, punkt)
            ' COPY IDW tells the contour table from the hole table by this title.
            tabela.Title = "KONTUR"
            Return tabela
        Catch
            Return Nothing
        End Try
    End Function

End Class
