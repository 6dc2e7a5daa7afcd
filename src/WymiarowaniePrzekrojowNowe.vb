Imports Inventor

''' <summary>
''' Wymiarowanie otworów na przekrojach: dla każdego przekroju zbiera krzywe otworów, przypisuje je
''' do operacji otworów (bezpośrednio albo przez szyk) i przekazuje silnikowi
''' RoboSectionHoleDimensionEngine, który dodaje średnice, głębokości i opisy gwintów.
''' </summary>
Public Class WymiarowaniePrzekrojowNowe

    Private ReadOnly _sheet As Sheet
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _menadzerWidokow As UtworzWidoki
    Private ReadOnly _tabelaOtworow As HoleTable

    Public Sub New(sheet As Sheet, inventorApp As Inventor.Application,
                   Optional menadzerWidokow As UtworzWidoki = Nothing,
                   Optional tabelaOtworow As HoleTable = Nothing)
        _sheet = sheet
        _inventor = inventorApp
        _menadzerWidokow = menadzerWidokow
        _tabelaOtworow = tabelaOtworow
    End Sub

    Public Sub UruchomWymiarowanie()
        If _sheet Is Nothing Then Return

        Dim engine As New RoboSectionHoleDimensionEngine(_inventor)
        Dim otworyZTabeli As HashSet(Of String) = NazwyOtworowZTabeli()

        For Each przekroj In PobierzPrzekroje()
            Dim krzywe As New HashSet(Of DrawingCurve)()
            Dim mapaOtworow As New Dictionary(Of DrawingCurve, HoleFeature)()
            Dim mapaSzykow As New Dictionary(Of DrawingCurve, HoleFeature)()

            Try
                For Each krzywa As DrawingCurve In przekroj.DrawingCurves
                    If krzywa Is Nothing Then Continue For
                    krzywe.Add(krzywa)

                    Dim zSzyku As Boolean
                    Dim otwor As HoleFeature = OtworKrzywej(krzywa, zSzyku)
                    If otwor Is Nothing Then Continue For
                    If otworyZTabeli IsNot Nothing AndAlso Not otworyZTabeli.Contains(NazwaObiektu(otwor)) Then Continue For

                    If zSzyku Then
                        mapaSzykow(krzywa) = otwor
                    Else
                        mapaOtworow(krzywa) = otwor
                    End If
                Next
            Catch
                Continue For
            End Try

            If mapaOtworow.Count = 0 AndAlso mapaSzykow.Count = 0 Then Continue For

            engine.ProcessHoles(krzywe, _sheet, przekroj, CzyPrzekrojPoziomy(przekroj), przekroj.Scale, mapaOtworow, mapaSzykow)
        Next
    End Sub

    ''' <summary>
    ''' Przekroje utworzone przez menadżera widoków, a bez niego (lub gdy ich nie ma) wszystkie
    ''' przekroje arkusza.
    ''' </summary>
    Private Function PobierzPrzekroje() As List(Of DrawingView)
        Dim wynik As New List(Of DrawingView)()

        If _menadzerWidokow IsNot Nothing AndAlso _menadzerWidokow.ListaPrzekrojow IsNot Nothing Then
            For Each p In _menadzerWidokow.ListaPrzekrojow
                If p IsNot Nothing Then wynik.Add(p)
            Next
        End If
        If wynik.Count > 0 Then Return wynik

        For Each v As DrawingView In _sheet.DrawingViews
            If v IsNot Nothing AndAlso v.ViewType = DrawingViewTypeEnum.kSectionDrawingViewType Then wynik.Add(v)
        Next
        Return wynik
    End Function

    ''' <summary>
    ''' Przekrój leży pod lub nad swoim widokiem bazowym, gdy linia cięcia jest pozioma (przekrój A
    ''' wzdłuż X); obok widoku, gdy jest pionowa.
    ''' </summary>
    Private Function CzyPrzekrojPoziomy(przekroj As DrawingView) As Boolean
        Try
            Dim baza As DrawingView = przekroj.ParentView
            If baza Is Nothing Then Return True
            Dim dx As Double = Math.Abs(przekroj.Center.X - baza.Center.X)
            Dim dy As Double = Math.Abs(przekroj.Center.Y - baza.Center.Y)
            Return dy >= dx
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Otwór, do którego należy krawędź krzywej: operacja otworu wprost z jej ściany, albo otwór
    ''' macierzysty szyku lub lustra (wtedy zSzyku = True).
    ''' </summary>
    Private Function OtworKrzywej(krzywa As DrawingCurve, ByRef zSzyku As Boolean) As HoleFeature
        zSzyku = False
        Dim krawedz As Edge = Nothing
        Try
            krawedz = TryCast(krzywa.ModelGeometry, Edge)
        Catch
        End Try
        If krawedz Is Nothing Then Return Nothing

        For Each sciana As Face In krawedz.Faces
            Dim operacja As Object = Nothing
            Try
                operacja = sciana.CreatedByFeature
            Catch
                Continue For
            End Try
            If TypeOf operacja Is HoleFeature Then Return DirectCast(operacja, HoleFeature)
        Next

        Dim zRodzica As HoleFeature = RoboSideHoleDimensionHelper.PobierzHoleFeatureZKrzywej(krzywa)
        If zRodzica IsNot Nothing Then zSzyku = True
        Return zRodzica
    End Function

    ''' <summary>
    ''' Nazwy otworów z tabeli otworów analizy: przekroje powstały dla tych otworów, więc tylko one są
    ''' wymiarowane. Bez tabeli, gdy jest już usunięta lub nie wskazuje żadnego otworu: Nothing (bez
    ''' ograniczenia).
    ''' </summary>
    Private Function NazwyOtworowZTabeli() As HashSet(Of String)
        If _tabelaOtworow Is Nothing Then Return Nothing

        Dim nazwy As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            For Each wiersz As HoleTableRow In _tabelaOtworow.HoleTableRows
                Dim krzywa As DrawingCurve = Nothing
                Try
                    krzywa = TryCast(wiersz.ReferencedHole, DrawingCurve)
                Catch
                End Try
                If krzywa Is Nothing Then Continue For

                Dim zSzyku As Boolean
                Dim otwor As HoleFeature = OtworKrzywej(krzywa, zSzyku)
                If otwor IsNot Nothing Then nazwy.Add(NazwaObiektu(otwor))
            Next
        Catch
            Return Nothing
        End Try

        Return If(nazwy.Count = 0, Nothing, nazwy)
    End Function

    Private Shared Function NazwaObiektu(o As Object) As String
        Try
            Return CStr(CallByName(o, "Name", CallType.Get))
        Catch
            Return ""
        End Try
    End Function

End Class
