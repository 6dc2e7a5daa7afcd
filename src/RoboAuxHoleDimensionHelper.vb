Imports Inventor

''' <summary>
''' Otwory na rzutach pomocniczych (AUX n): wymiary bazowe (ordinate) środków otworów i opisy
''' otworów. Rzut pomocniczy leży wzdłuż krawędzi orientującej, więc osie u/v opisów biorą się z
''' jego najdłuższego odcinka; wymiary bazowe (poziome i pionowe na arkuszu) powstają tylko na
''' rzucie, którego ta krawędź jest pozioma albo pionowa.
''' </summary>
Friend Module RoboAuxHoleDimensionHelper

    ''' <summary>Sinus kąta, poniżej którego krawędź orientująca uchodzi za poziomą lub pionową.</summary>
    Private Const TOL_OSI As Double = 0.01

    Friend Sub WymiarujIOpiszRzutyPomocnicze(ByVal inventorApp As Inventor.Application,
                                              ByVal oSheet As Inventor.Sheet,
                                              ByVal oSkala As Double,
                                              ByVal tg As Inventor.TransientGeometry,
                                              Optional ByVal createdOrdinateSets As Dictionary(Of String, LorbetorSideOrdinateSetPair) = Nothing)
        If inventorApp Is Nothing OrElse oSheet Is Nothing OrElse tg Is Nothing Then Return

        Dim rzuty As New List(Of DrawingView)
        For Each v As DrawingView In oSheet.DrawingViews
            Try
                If v.ViewType = DrawingViewTypeEnum.kAuxiliaryDrawingViewType Then rzuty.Add(v)
            Catch
            End Try
        Next
        If rzuty.Count = 0 Then Return

        ' Margines jak na rzutach bocznych: skala ograniczona do 1.
        Dim marginOffset As Double = 0.5 * If(oSkala > 1, 1, oSkala)
        Dim placer As New RoboHybridRightHoleNotePlacer(inventorApp, oSheet, AddressOf RoboSideHoleDimensionHelper.UstawFormatOpisuOtworuBocznego,
                                                        New RoboHybridRightHoleNotePlacer.Options())

        For Each rzut In rzuty
            Try
                Dim os = KierunekKrawedziOrientujacej(rzut)
                If os Is Nothing Then Continue For
                Dim ux As Double = os.Item1, uy As Double = os.Item2

                If Math.Abs(uy) < TOL_OSI OrElse Math.Abs(ux) < TOL_OSI Then
                    WymiarujOtworyRzutu(inventorApp, oSheet, rzut, marginOffset, tg, createdOrdinateSets)
                End If

                ' v prostopadłe do u; opisy po stronie +v.
                placer.RunOnAuxiliaryView(rzut, ux, uy, -uy, ux, 1, rzut.Name)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Najdłuższy odcinek rzutu jako kierunek (ux, uy), zwrócony w prawo (ux ≥ 0); Nothing bez
    ''' odcinków.
    ''' </summary>
    Private Function KierunekKrawedziOrientujacej(rzut As DrawingView) As Tuple(Of Double, Double)
        Dim najdluzsza As DrawingCurve = Nothing
        Dim maxDl As Double = 0
        For Each c As DrawingCurve In rzut.DrawingCurves()
            Try
                If c.ProjectedCurveType <> Curve2dTypeEnum.kLineSegmentCurve2d Then Continue For
                Dim dl = RoboDimensionGeometryHelper.DlugoscKrzywej(c)
                If dl > maxDl Then maxDl = dl : najdluzsza = c
            Catch
            End Try
        Next
        If najdluzsza Is Nothing OrElse maxDl <= 0.000001 Then Return Nothing

        Dim ux As Double = (najdluzsza.EndPoint.X - najdluzsza.StartPoint.X) / maxDl
        Dim uy As Double = (najdluzsza.EndPoint.Y - najdluzsza.StartPoint.Y) / maxDl
        If ux < 0 OrElse (ux = 0 AndAlso uy < 0) Then ux = -ux : uy = -uy
        Return Tuple.Create(ux, uy)
    End Function

    ''' <summary>
    ''' Jak na rzutach bocznych: baza w skrajnym lewym i dolnym punkcie rzutu, potem środki
    ''' otworów (okręgi, które GeometriaHelper rozpoznaje jako otwór), bez duplikatów. Oba zbiory
    ''' powstają razem albo wcale.
    ''' </summary>
    Private Sub WymiarujOtworyRzutu(inventorApp As Inventor.Application, oSheet As Sheet, rzut As DrawingView, marginOffset As Double,
                                    tg As TransientGeometry, createdOrdinateSets As Dictionary(Of String, LorbetorSideOrdinateSetPair))
        Dim oTransObj As TransientObjects = inventorApp.TransientObjects
        Dim poziome As ObjectCollection = oTransObj.CreateObjectCollection()
        Dim pionowe As ObjectCollection = oTransObj.CreateObjectCollection()

        Dim intencje As List(Of GeometryIntent) = GeometriaHelper.GetViewIntentsOnGeometry(rzut)
        If intencje IsNot Nothing AndAlso intencje.Count > 0 Then
            poziome.Add(intencje.OrderBy(Function(i) CDbl(i.PointOnSheet.X)).First())
            pionowe.Add(intencje.OrderBy(Function(i) CDbl(i.PointOnSheet.Y)).First())
        End If

        For Each c As DrawingCurve In rzut.DrawingCurves()
            If c.ProjectedCurveType <> Curve2dTypeEnum.kCircleCurve2d Then Continue For
            Dim nazwy = GeometriaHelper.SprawdzCzyOtwor(c)
            If nazwy Is Nothing OrElse Not nazwy.Any(Function(n) Not String.IsNullOrEmpty(n)) Then Continue For
            Dim srodek As GeometryIntent = oSheet.CreateGeometryIntent(c, PointIntentEnum.kCenterPointIntent)
            If GeometriaHelper.CzyPunktJestDuplikatem(poziome, srodek, 0.001) Then Continue For
            poziome.Add(srodek)
            pionowe.Add(srodek)
        Next

        If poziome.Count < 2 OrElse pionowe.Count < 2 Then Return

        Dim placeHorizontal As Point2d = tg.CreatePoint2d(rzut.Center.X, rzut.Top - rzut.Height - marginOffset)
        Dim placeVertical As Point2d = tg.CreatePoint2d(rzut.Left - marginOffset, rzut.Center.Y)
        Dim zbiorPoziomy As OrdinateDimensionSet = oSheet.DrawingDimensions.OrdinateDimensionSets.Add(poziome, placeHorizontal, DimensionTypeEnum.kHorizontalDimensionType)
        Dim zbiorPionowy As OrdinateDimensionSet = oSheet.DrawingDimensions.OrdinateDimensionSets.Add(pionowe, placeVertical, DimensionTypeEnum.kVerticalDimensionType)

        If createdOrdinateSets IsNot Nothing Then
            createdOrdinateSets(rzut.Name) = New LorbetorSideOrdinateSetPair With {.HorizontalSet = zbiorPoziomy, .VerticalSet = zbiorPionowy}
        End If
    End Sub

End Module
