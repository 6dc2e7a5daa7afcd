Imports Inventor

''' <summary>
''' Wymiary promieni na rysunku ROBO DRAW: zaokrąglenia widoku bazowego, łuki konturu opisanego
''' tabelą konturu, łuki zewnętrznego obrysu bez tabeli i zaokrąglenia wałka. Poza widokiem bazowym
''' każdy promień dostaje jeden wymiar na widok, nawet gdy kilka łuków ma ten sam promień.
''' </summary>
Friend Module RoboRadiusDimensionHelper

    ''' <summary>Dwa promienie (w cm arkusza) różniące się mniej niż o tyle są tym samym promieniem.</summary>
    Private Const TOL_PROMIENIA As Double = 0.001

    ''' <summary>
    ''' Zaokrąglenia (FilletFeatures) widoczne w pierwszym widoku arkusza; robi to już
    ''' Wymiarowanie.WymiarowaniePromieniBaseView, więc tu tylko je wywołujemy.
    ''' </summary>
    Friend Sub WymiarowaniePromieniBaseView(inventorApp As Inventor.Application, oSheet As Inventor.Sheet)
        If inventorApp Is Nothing OrElse oSheet Is Nothing Then Return
        Call New Wymiarowanie(inventorApp, Nothing).WymiarowaniePromieniBaseView(oSheet)
    End Sub

    ''' <summary>
    ''' Tabela konturu podaje tylko punkty konturu (znaczniki środka w punktach roboczych), więc
    ''' łuk, którego oba końce leżą (z tolerancją tol) na znacznikach tabeli, dostaje wymiar promienia.
    ''' </summary>
    Friend Sub WymiarowaniePromieniKonturuNaWidoku(inventorApp As Inventor.Application,
                                                   oSheet As Inventor.Sheet,
                                                   view As Inventor.DrawingView,
                                                   centermarksKonturu As List(Of Centermark),
                                                   tol As Double)
        If inventorApp Is Nothing OrElse oSheet Is Nothing OrElse view Is Nothing OrElse centermarksKonturu Is Nothing Then Return

        Dim punkty As New List(Of Point2d)
        For Each cm In centermarksKonturu
            Try
                If cm IsNot Nothing AndAlso cm.Position IsNot Nothing Then punkty.Add(cm.Position)
            Catch
            End Try
        Next
        If punkty.Count = 0 Then Return

        Dim lukiKonturu As New List(Of DrawingCurve)
        For Each curve As DrawingCurve In view.DrawingCurves()
            If Not CzyLuk(curve) Then Continue For
            If punkty.Any(Function(p) RoboDimensionGeometryHelper.PunktyBlisko(p, curve.StartPoint, tol)) AndAlso
               punkty.Any(Function(p) RoboDimensionGeometryHelper.PunktyBlisko(p, curve.EndPoint, tol)) Then
                lukiKonturu.Add(curve)
            End If
        Next

        WymiarujPromienieRaz(oSheet, lukiKonturu)
    End Sub

    ''' <summary>
    ''' Bez tabeli konturu: łuki zewnętrznego obrysu widoku. Obrys to łańcuch krzywych połączonych
    ''' końcami (z tolerancją tol), do którego należy krzywa najbardziej wysunięta w lewo.
    ''' </summary>
    Friend Sub WymiarowaniePromieniZewnetrznegoObrysuBezTabeli(inventorApp As Inventor.Application,
                                                              oSheet As Inventor.Sheet,
                                                              view As Inventor.DrawingView,
                                                              tol As Double)
        If inventorApp Is Nothing OrElse oSheet Is Nothing OrElse view Is Nothing Then Return

        Dim krzywe As New List(Of DrawingCurve)
        For Each curve As DrawingCurve In view.DrawingCurves()
            If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then Continue For
            krzywe.Add(curve)
        Next
        If krzywe.Count = 0 Then Return

        Dim skrajna As DrawingCurve = krzywe.OrderBy(Function(c) Math.Min(CDbl(c.StartPoint.X), CDbl(c.EndPoint.X))).First()
        Dim obrys As New HashSet(Of DrawingCurve) From {skrajna}
        Dim doSprawdzenia As New Queue(Of DrawingCurve)
        doSprawdzenia.Enqueue(skrajna)
        While doSprawdzenia.Count > 0
            Dim biezaca = doSprawdzenia.Dequeue()
            For Each c In krzywe
                If obrys.Contains(c) Then Continue For
                If RoboDimensionGeometryHelper.CzyKrzyweSaPolaczone(biezaca, c, tol) Then
                    obrys.Add(c)
                    doSprawdzenia.Enqueue(c)
                End If
            Next
        End While

        WymiarujPromienieRaz(oSheet, krzywe.Where(Function(c) obrys.Contains(c) AndAlso CzyLuk(c)).ToList())
    End Sub

    ''' <summary>
    ''' Zaokrąglenia na widoku bocznym wałka: każdy łuk widoku, jeden wymiar na promień.
    ''' </summary>
    Friend Sub WymiarowaniePromieniWalkaNaWidoku(inventorApp As Inventor.Application,
                                                 oSheet As Inventor.Sheet,
                                                 view As Inventor.DrawingView)
        If inventorApp Is Nothing OrElse oSheet Is Nothing OrElse view Is Nothing Then Return

        Dim luki As New List(Of DrawingCurve)
        For Each curve As DrawingCurve In view.DrawingCurves()
            If CzyLuk(curve) Then luki.Add(curve)
        Next
        WymiarujPromienieRaz(oSheet, luki)
    End Sub

    ''' <summary>
    ''' Jeden wymiar na każdy różny promień, w kolejności łuków. Zwraca liczbę dodanych wymiarów;
    ''' maxWymiarow ogranicza ich liczbę (0 = bez limitu). Błąd jednego wymiaru nie przerywa reszty.
    ''' </summary>
    Friend Function WymiarujPromienieRaz(oSheet As Inventor.Sheet, luki As IEnumerable(Of DrawingCurve), Optional maxWymiarow As Integer = 0) As Integer
        Dim wymiarowane As New List(Of Double)
        Dim dodane As Integer = 0
        ' Łuk, który ma już wymiar (np. zaokrąglenie z WymiarowaniePromieniBaseView), ma już swój promień.
        Dim juzWymiarowane = KrzyweZWymiarem(oSheet)
        For Each luk In luki
            If juzWymiarowane.Contains(luk) Then wymiarowane.Add(PromienNaArkuszu(luk))
        Next
        For Each luk In luki
            If maxWymiarow > 0 AndAlso dodane >= maxWymiarow Then Exit For
            Dim r As Double = PromienNaArkuszu(luk)
            If r <= 0 Then Continue For
            If wymiarowane.Any(Function(x) Math.Abs(x - r) < TOL_PROMIENIA) Then Continue For
            If DodajWymiarPromienia(oSheet, luk) Then
                wymiarowane.Add(r)
                dodane += 1
            End If
        Next
        Return dodane
    End Function

    ''' <summary>
    ''' Tekst za środkiem łuku, od środka okręgu, o 40% promienia, jak w WymiarowaniePromieniBaseView.
    ''' </summary>
    Friend Function DodajWymiarPromienia(oSheet As Inventor.Sheet, luk As DrawingCurve) As Boolean
        Try
            Dim centerOnSheet As Point2d = luk.CenterPoint
            Dim midPoint As Point2d = luk.MidPoint
            If centerOnSheet Is Nothing OrElse midPoint Is Nothing Then Return False

            Dim direction = centerOnSheet.VectorTo(midPoint)
            direction.ScaleBy(0.4)
            Dim textPoint As Point2d = midPoint.Copy
            textPoint.TranslateBy(direction)
            Dim geomIntent = oSheet.CreateGeometryIntent(luk)
            oSheet.DrawingDimensions.GeneralDimensions.AddRadius(textPoint, geomIntent, False, False, False)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function KrzyweZWymiarem(oSheet As Inventor.Sheet) As HashSet(Of Object)
        Dim result As New HashSet(Of Object)
        Try
            For Each d In oSheet.DrawingDimensions.GeneralDimensions
                Try
                    result.Add(d.Intent.Geometry)
                Catch
                End Try
            Next
        Catch
        End Try
        Return result
    End Function

    Friend Function CzyLuk(curve As DrawingCurve) As Boolean
        If curve Is Nothing Then Return False
        Try
            Return curve.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d
        Catch
            Return False
        End Try
    End Function

    Private Function PromienNaArkuszu(luk As DrawingCurve) As Double
        Try
            Return RoboDimensionGeometryHelper.Dystans2d(luk.CenterPoint, luk.MidPoint)
        Catch
            Return 0
        End Try
    End Function

End Module
