Imports Inventor

''' <summary>
''' Pomocnicza klasa do tworzenia stylowanych wymiarów gięć na arkuszach blach.
''' </summary>
Friend Module LorbetorSheetMetalDimensionHelper

    ''' <summary>
    ''' Tworzy Notatki Gięcia (Bend Notes) dla rozwinięcia blachy.
    ''' </summary>
    ''' <param name="oDoc">Dokument rysunkowy.</param>
    Friend Sub AddBendNotesToDrawing(oDoc As DrawingDocument)
        ' With no document nothing is annotated and no error is raised.
        If oDoc Is Nothing Then
            Return
        End If

        For Each oSheet As Sheet In oDoc.Sheets
            For Each oview As DrawingView In oSheet.DrawingViews
                ' Sprawdzanie po nazwie widoku
                If oview.Name = "WIDOK1" Then
                    ' Every view named WIDOK1 on every sheet is handled, and only bend-up and
                    ' bend-down edges get notes.
                    Dim oBendCurves As New System.Collections.Generic.List(Of DrawingCurve)
                    For Each oDrawingCurve As DrawingCurve In oview.DrawingCurves()
                        If oDrawingCurve.EdgeType = DrawingEdgeTypeEnum.kBendDownEdge Then
                            oBendCurves.Add(oDrawingCurve)
                        ElseIf oDrawingCurve.EdgeType = DrawingEdgeTypeEnum.kBendUpEdge Then
                            oBendCurves.Add(oDrawingCurve)
                        End If
                    Next

                    Dim szt As Sheet = oview.Parent
                    ' Notes are added to the sheet that owns the view, which is the sheet being
                    ' iterated.
                    Dim opopo As BendNotes = szt.DrawingNotes.BendNotes

                    For Each linia As DrawingCurve In oBendCurves
                        opopo.Add(linia)
                    Next

                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Wymiaruje wszystkie linie gięcia na widoku rozwinięcia.
    ''' </summary>
    ''' <param name="inventorApp">Instancja aplikacji Inventor.</param>
    ''' <param name="oSheet">Arkusz rysunkowy Tab. Widoki Rozwinięcie.</param>
    ''' <param name="tg">Obiekt Transient Geometry.</param>
    Friend Sub WymiarujGieciaNaRozwinieciu(inventorApp As Inventor.Application, oSheet As Inventor.Sheet, tg As Inventor.TransientGeometry, menadzerWidokow As UtworzWidoki)
        If inventorApp Is Nothing OrElse oSheet Is Nothing Then Return

        ' Cast() zwraca IEnumerable(Of DrawingView)
        Dim oDrawingView As DrawingView = oSheet.DrawingViews.Cast(Of DrawingView)().FirstOrDefault(Function(v As DrawingView) v.Name = "WIDOK1")

        ' Only the first view named WIDOK1 on this sheet is dimensioned, unlike the bend notes,
        ' which cover every match.
        If oDrawingView Is Nothing Then
            Return
        End If

        Dim oBendCurves As New System.Collections.Generic.List(Of DrawingCurve)
        For Each oDrawingCurve As DrawingCurve In oDrawingView.DrawingCurves(Type.Missing)
            If oDrawingCurve.EdgeType = DrawingEdgeTypeEnum.kBendDownEdge Then
                oBendCurves.Add(oDrawingCurve)
            ElseIf oDrawingCurve.EdgeType = DrawingEdgeTypeEnum.kBendUpEdge Then
                oBendCurves.Add(oDrawingCurve)
            End If
        Next

        ' Without bend lines no dimensions are made, even if interior loop intents exist.
        If oBendCurves.Count = 0 Then
            Return
        End If

        ' --- 3. Przygotuj kolekcje i obliczenia ---
        Dim transObj As TransientObjects = inventorApp.TransientObjects
        ' Each set is created only with at least two points. The horizontal baseline sits 0.5 cm
        ' below the view bottom, at the view's centre X. For example, Top 25 and Height 15 give Y
        ' 9.5.
        Dim horizPoints As ObjectCollection = transObj.CreateObjectCollection()
        Dim vertPoints As ObjectCollection = transObj.CreateObjectCollection()

        ' Definicja odsunięcia linii bazowej od widoku (w cm)
        Dim zageszczenie As Double = 0.5

        ' --- DODATKOWY DO PUNKTÓW ZE SZKICÓW GIĘĆ ( KRAWĘDZIE DOTYCZĄCE BLACHY I LUKU NEWTRALNEGO)  ---
        ' 4. Przejdź przez WSZYSTKIE szkice Giec (Interior Loops) na komponencie
        ' Używamy pomocniczej metody do zebrania intencji.
        Dim allInteriorIntents As New List(Of GeometryIntent)
        ' This call may leave the list empty. The lookups below then yield Nothing and add no
        ' point.
        GeometriaHelper.CreateIntentList(oSheet, oDrawingView, allInteriorIntents, menadzerWidokow.SectionSketches)

        ' The leftmost interior point gives the horizontal set a reference, so a single vertical
        ' bend line still reaches two points.
        Dim minXIntent As GeometryIntent = allInteriorIntents.OrderBy(Function(i) i.PointOnSheet.X).FirstOrDefault()
        If Not (minXIntent Is Nothing) Then horizPoints.Add(minXIntent)

        Dim minYIntent As GeometryIntent = allInteriorIntents.OrderBy(Function(i) i.PointOnSheet.Y).FirstOrDefault()
        If Not (minYIntent Is Nothing) Then vertPoints.Add(minYIntent)

        ' --- KONIEC DODATKU DO PUNKTÓW ZE SZKICÓW GIĘĆ ( KRAWĘDZIE DOTYCZĄCE BLACHY I LUKU NEWTRALNEGO)  ---

        Dim CreatePointOffsetFromExtremity = Function(curve As DrawingCurve, pt As Point2d) As GeometryIntent
                                                 ' The intent binds the dimension to that point on
                                                 ' the curve rather than to a loose sheet position.
                                                 Return oSheet.CreateGeometryIntent(curve, pt) ' pt to punkt krańcowy
                                             End Function


        ' --- Przejdź przez KAŻDĄ linię gięcia ---
        For Each oCurve As DrawingCurve In oBendCurves

            Dim startPoint As Point2d = oCurve.StartPoint
            Dim endPoint As Point2d = oCurve.EndPoint
            ' A 0.001 cm tolerance decides orientation. A line shorter than that on both axes
            ' falls to the diagonal branch.
            Dim dX As Double = Math.Abs(endPoint.X - startPoint.X)
            Dim dY As Double = Math.Abs(endPoint.Y - startPoint.Y)

            ' Klasyfikacja linii gięcia
            If dX < 0.001 AndAlso dY >= 0.001 Then
                ' Linia PIONOWA. Należy do Set 1 (Poziomy).
                ' Wybieramy punkt dolny (mniejsza wartość Y).
                Dim pointBase As Point2d = If(startPoint.Y < endPoint.Y, startPoint, endPoint)
                ' Only X matters for a vertical line, so its lower endpoint is used.
                horizPoints.Add(CreatePointOffsetFromExtremity(oCurve, pointBase))
            ElseIf dY < 0.001 AndAlso dX >= 0.001 Then
                ' Linia POZIOMA. Należy do Set 2 (Pionowy).
                ' Wybieramy punkt prawy (większa wartość X).
                Dim pointBase As Point2d = If(startPoint.X > endPoint.X, startPoint, endPoint)
                ' Only Y matters for a horizontal line, so its right endpoint is used.
                vertPoints.Add(CreatePointOffsetFromExtremity(oCurve, pointBase))
            Else
                ' Linia UKOŚNA. Należy do obu setów.
                horizPoints.Add(CreatePointOffsetFromExtremity(oCurve, startPoint))
                ' Diagonal lines add both endpoints to both sets.
                horizPoints.Add(CreatePointOffsetFromExtremity(oCurve, endPoint))
                vertPoints.Add(CreatePointOffsetFromExtremity(oCurve, startPoint))
                vertPoints.Add(CreatePointOffsetFromExtremity(oCurve, endPoint))


            End If

        Next


        ' --- 5. Utwórz wymiar ordynatowy ---
        Try
            ' 5a. Wymiary poziome (od X)
            If horizPoints.Count > 1 Then
                ' 1. Punkt bazowy pod widokiem, w osi środka widoku
                Dim ordinateBasePoint As Point2d = tg.CreatePoint2d(oDrawingView.Center.X, oDrawingView.Top - oDrawingView.Height - zageszczenie)


                ' 2. Tworzymy TYLKO JEDEN set. Inventor użyje domyślnego odsunięcia.
                Dim verticalSet As OrdinateDimensionSet =
                    oSheet.DrawingDimensions.OrdinateDimensionSets.Add(horizPoints, ordinateBasePoint, DimensionTypeEnum.kHorizontalDimensionType)
                verticalSet.Precision = 1
            End If

            ' 5b. Wymiary pionowe (od Y)
            If vertPoints.Count > 1 Then
                Dim ordinateBasePoint As Point2d

                ' 1. Tworzymy TYLKO JEDEN set. Inventor użyje domyślnego odsunięcia.
                ' Musimy ustawić OrdinateBaseline (Start Point) na zewnątrz.
                ' Używamy minimalnej wartości Y ze zbioru, a linię bazową ustawiamy na zewnątrz (prawo)
                ' Jawne rzutowanie (Cast) vertPoints do IEnumerable(Of GeometryIntent)
                Dim minYValue As Double = Enumerable.Min(vertPoints.Cast(Of GeometryIntent)(), Function(i) i.PointOnSheet.Y)
                ' The baseline sits 0.5 cm right of the view, at the lowest collected Y. For
                ' example, Left 10 and Width 20 give X 30.5.
                ordinateBasePoint = tg.CreatePoint2d(oDrawingView.Left + oDrawingView.Width + zageszczenie, minYValue)

                ' Despite its name, this set measures Y values.
                Dim horizontalSet As OrdinateDimensionSet =
                    oSheet.DrawingDimensions.OrdinateDimensionSets.Add(vertPoints, ordinateBasePoint, DimensionTypeEnum.kVerticalDimensionType)
                horizontalSet.Precision = 1

            End If

        Catch ex As Exception
            ' Any failure ends silently, and a horizontal set made before the failure stays on the
            ' sheet.
            Return
        End Try

    End Sub

End Module
