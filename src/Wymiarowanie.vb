' Adds automatic dimensions, hole notes, fillet radii, centerlines and center marks to an Inventor
' part drawing. WymiarujZwyklaCzesc drives it by calling the other public methods in a fixed order
' on the active sheet. Views are recognised by name (WIDOK1 as the base view, the four WIDOK
' LEWY/PRAWY/GÓRA/DÓŁ side views, WIDOK ISO) and by numeric ViewType values. Geometry intents come
' from GeometriaHelper together with the section sketches held by the view manager given to the
' constructor. The sheet scale, capped at 1, shrinks text offsets on reduced drawings. The last
' step writes threaded-insert notes into the user-defined properties UWAGA6 to UWAGA8.
Imports Inventor

Public Class Wymiarowanie

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _tg As TransientGeometry
    ''' <summary>
    ''' Supplies ListaWidokow, the names of views that may receive ordinate dimensions, and
    ''' SectionSketches, which is passed into every intent list built here.
    ''' </summary>
    Private ReadOnly _menadzerWidokow As UtworzWidoki

    Public Sub New(inventorApp As Inventor.Application, menadzerWidokow As UtworzWidoki)
        _inventor = inventorApp
        ' Cached once because every text position and anchor point below is created through this
        ' factory.
        _tg = inventorApp.TransientGeometry
        _menadzerWidokow = menadzerWidokow
    End Sub
    ''' <summary>
    ''' Order matters: overall and ordinate dimensions, notes and radii must all exist before
    ''' PorzadkowanieWymiarow centres and arranges them. Section dimensioning is isolated so that
    ''' its failure cannot stop the later steps.
    ''' </summary>
    Public Sub WymiarujZwyklaCzesc(drawingDoc As DrawingDocument, menadzerSiatki As MenadzerRozmiaruArkusza)

        Dim sheet As Sheet = drawingDoc.ActiveSheet
        Dim skala As Double = menadzerSiatki.SkalaDouble


        ' The XY overall dimensions need the base view, so they are skipped when no view is named
        ' WIDOK1. WymiarGabarytowyZ repeats this lookup itself and returns early in the same case.
        Dim baseView = sheet.DrawingViews.Cast(Of DrawingView)().
        FirstOrDefault(Function(v) v.Name = "WIDOK1")

        If baseView IsNot Nothing Then
            WymiarujGabarytXY(baseView, skala)
        End If
        WymiarGabarytowyZ(sheet, skala)

        ' 3. Wymiarowanie przekrojów
        Try
            ' Any exception from section dimensioning is swallowed so that the hole, radius and
            ' centerline steps still run.
            Dim wymiarowaniePrzekrojow As New WymiarowaniePrzekrojowNowe(sheet, _inventor)
            wymiarowaniePrzekrojow.UruchomWymiarowanie()
        Catch
            ' Kontynuuj mimo błędu
        End Try

        ' False selects hole-centre mode rather than the mode that measures from the largest
        ' cylinder.
        WymiarowanieOtwNaRzutachBocznych(sheet, _menadzerWidokow.ListaWidokow, skala, False)
        OpisywanieOtwNaRzutachBocznych(sheet, skala)
        WymiarowaniePromieniBaseView(sheet)
        DodajOsieSymetriiNaRysunkach(drawingDoc)
        UtworzLinieSrodkoweXY(drawingDoc)

        PorzadkowanieWymiarow(drawingDoc)
        ' Runs last because it only writes document properties and does not touch the sheet
        ' geometry.
        InformacjaOTulejachGwintowanych(drawingDoc)

    End Sub


    ''' <summary>
    ''' Wymiarowanie gabarytowe XY
    ''' </summary>
    Public Sub WymiarujGabarytXY(view As DrawingView, skala As Double)
        Dim intents As New List(Of GeometryIntent)
        ' Collects candidate points of the view, including section sketch points, on the view's
        ' parent sheet. The horizontal and vertical dimensions below then span the extreme points
        ' of this one list.
        GeometriaHelper.CreateIntentList(view.Parent, view, intents, _menadzerWidokow.SectionSketches)
        CreateHorizontalOuterDimension(view, intents, 1.1, skala)
        CreateVerticalOuterDimension(view, intents, 1.1, skala)
    End Sub

    Public Sub WymiarGabarytowyZ(sheet As Sheet, skala As Double)
        ' Materialised once so the base view and the target view are both picked from the same
        ' snapshot of the sheet's views.
        Dim allViews = sheet.DrawingViews.Cast(Of DrawingView)().ToList()
        Dim baseView = allViews.FirstOrDefault(Function(v) v.Name = "WIDOK1")
        If baseView Is Nothing Then Return

        Dim targetNames = {"WIDOK LEWY", "WIDOK PRAWY", "WIDOK DÓŁ", "WIDOK GÓRA"}
        ' Takes the first view of type 10504 whose name is one of the four side views. Only one
        ' side view ever receives the third overall dimension.
        Dim targetView = allViews.FirstOrDefault(Function(v) v.ViewType = 10504 AndAlso targetNames.Contains(v.Name))

        Dim useGaborytGóraLogic = False
        If targetView Is Nothing Then
            ' Obsługa przypadku v10503
            targetView = allViews.FirstOrDefault(Function(v) v.ViewType = 10503)
            If targetView Is Nothing Then Return
            useGaborytGóraLogic = True
        End If

        Dim intents As New List(Of GeometryIntent)
        GeometriaHelper.CreateIntentList(sheet, targetView, intents, _menadzerWidokow.SectionSketches)

        ' Left and right views get a horizontal span, and top and bottom views a vertical one. The
        ' vertical case uses a larger 2.5 margin, which places its text further from the view.
        If {"WIDOK LEWY", "WIDOK PRAWY"}.Contains(targetView.Name) Then
            CreateHorizontalOuterDimension(targetView, intents, 1.1, skala)
        ElseIf {"WIDOK DÓŁ", "WIDOK GÓRA"}.Contains(targetView.Name) Then
            CreateVerticalOuterDimension(targetView, intents, 2.5, skala)
        ElseIf useGaborytGóraLogic Then
            ' Analiza względnego położenia dla v10503
            Dim deltaX = Math.Abs(targetView.Center.X - baseView.Center.X)
            Dim deltaY = Math.Abs(targetView.Center.Y - baseView.Center.Y)

            If deltaY > deltaX Then
                CreateVerticalOuterDimension(targetView, intents, 1.1, skala)
            Else
                CreateHorizontalOuterDimension(targetView, intents, 1.1, skala)
            End If
        Else
            CreateHorizontalOuterDimension(targetView, intents, 1.1, skala)
        End If
    End Sub

    Private Sub CreateHorizontalOuterDimension(view As DrawingView, intents As List(Of GeometryIntent), margin As Double, skala As Double)
        Dim sheet As Sheet = view.Parent
        ' Sorted right to left, so the first item is the rightmost point and the last is the
        ' leftmost. Ties keep their list order.
        Dim points = intents.OrderByDescending(Function(s) s.PointOnSheet.X).ToList()
        If points.Count < 2 Then Return

        ' The scale is capped at 1 before scaling the margin. For example, skala 2 gives 1 × 1.1 =
        ' 1.1, while skala 0.5 gives 0.5 × 1.1 = 0.55.
        Dim adjustedMargin = If(skala > 1, 1, skala) * margin
        Dim p1 = points.First()
        Dim p2 = points.Last()

        ' Skips a zero-width span (under 0.01 sheet units), because a horizontal dimension between
        ' two points in the same column would measure nothing.
        If Math.Abs(p2.PointOnSheet.X - p1.PointOnSheet.X) < 0.01 Then Return
        ' Text goes midway between the two points horizontally. Vertically it sits above the
        ' view's top edge (Position is the view centre) by the adjusted margin.
        Dim textPosition = _tg.CreatePoint2d(
        (p1.PointOnSheet.X + p2.PointOnSheet.X) / 2,
        view.Position.Y + view.Height / 2 + adjustedMargin
    )


        ' A rejected dimension is ignored so that the remaining steps continue.
        Try
            sheet.DrawingDimensions.GeneralDimensions.AddLinear(
            textPosition, p1, p2, DimensionTypeEnum.kHorizontalDimensionType
        )
        Catch
        End Try
    End Sub

    Private Sub CreateVerticalOuterDimension(view As DrawingView, intents As List(Of GeometryIntent), margin As Double, skala As Double)
        Dim sheet As Sheet = view.Parent
        ' Sorted top to bottom, so the dimension spans the highest and lowest points. Unlike the
        ' horizontal variant, there is no minimum-span check.
        Dim points = intents.OrderByDescending(Function(s) s.PointOnSheet.Y).ToList()
        If points.Count < 2 Then Return

        Dim adjustedMargin = If(skala > 1, 1, skala) * margin
        Dim p1 = points.First()
        Dim p2 = points.Last()

        ' Text sits left of the view's left edge by the adjusted margin, at the vertical midpoint
        ' of the two points.
        Dim textPosition = _tg.CreatePoint2d(
        view.Position.X - view.Width / 2 - adjustedMargin,
        (p1.PointOnSheet.Y + p2.PointOnSheet.Y) / 2
    )

        Try
            sheet.DrawingDimensions.GeneralDimensions.AddLinear(
            textPosition, p1, p2, DimensionTypeEnum.kVerticalDimensionType
        )
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Wymiaruje otwory na rzutach bocznych.
    ''' Domyślnie wymiaruje środki otworów, ale dla widoków WALEK wymiaruje skrajne krańce walca.
    ''' </summary>
    Public Sub WymiarowanieOtwNaRzutachBocznych(sheet As Sheet, widokiDoPrzetworzenia As List(Of String), skala As Double, isWalek As Boolean)
        ' Parametry bezpieczeństwa
        Dim objGeom As TransientObjects = _inventor.TransientObjects
        ' Offsets scale with the sheet but never grow beyond their scale-1 values. The offset is
        ' 0.5 at scale 1 or above, and 0.25 at scale 0.5.
        Dim correctedScale As Double = If(skala > 1, 1, skala)
        Dim baseOffset As Double = 0.5 * correctedScale
        ' Tolerance in sheet units used when testing whether a hole centre is already in the X
        ' collection.
        Dim epsilon As Double = 0.001

        ' Lista widoków bocznych do przetworzenia


        Dim bocznyWidok() As [String] = {"WIDOK LEWY", "WIDOK PRAWY", "WIDOK DÓŁ", "WIDOK GÓRA"}
        For Each view As DrawingView In sheet.DrawingViews
            ' A view is processed only if it appears in the caller's list and is also one of the
            ' four side views.
            If Not widokiDoPrzetworzenia.Contains(view.Name) OrElse Not bocznyWidok.Contains(view.Name) Then Continue For

            ' Pobranie najpierw centrów krzywych (do wymiarowania otworów) i potem wybranie z nich punktów
            Dim constructionIntents = GeometriaHelper.GetViewIntentsOnGeometry(view)

            If constructionIntents.Count = 0 Then Continue For

            ' Inicjalizacja kolekcji punktów wymiarowania:
            Dim pointsToDimX = objGeom.CreateObjectCollection()
            Dim pointsToDimY = objGeom.CreateObjectCollection()

            ' Starting at the extreme opposite values guarantees that the first intent sets all
            ' four extremes. Strict comparisons mean a tie keeps the earlier intent.
            Dim minX As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue
            Dim minY As Double = Double.MaxValue
            Dim maxY As Double = Double.MinValue

            Dim p1 As GeometryIntent = Nothing
            Dim p2 As GeometryIntent = Nothing
            Dim p3 As GeometryIntent = Nothing
            Dim p4 As GeometryIntent = Nothing

            ' Zmienne dla WALKA:
            Dim selectedOuterIntent As GeometryIntent = Nothing
            Dim largestDiameter As Double = 0.0
            Dim outerGrabPoint As GeometryIntent = Nothing

            For Each constructionIntent In constructionIntents
                Dim pt = constructionIntent.PointOnSheet

                ' Logika wyszukiwania skrajnych punktów
                If pt.X < minX Then
                    minX = pt.X
                    p1 = constructionIntent
                End If
                If pt.X > maxX Then
                    maxX = pt.X
                    p2 = constructionIntent
                End If
                If pt.Y < minY Then
                    minY = pt.Y
                    p4 = constructionIntent
                End If
                If pt.Y > maxY Then
                    maxY = pt.Y
                    p3 = constructionIntent
                End If

                ' Specyficzna logika dla widoków WALKA: znajdź cylinder o największej średnicy
                If isWalek Then
                    ' Jeżeli krzywa jest okręgiem
                    Dim krzywaRysunku As DrawingCurve = TryCast(constructionIntent.Geometry, DrawingCurve)
                    ' For cylinder views, only projected circles backed by a model Edge with
                    ' Circle geometry count. The diameter comes from the model radius, not the
                    ' projected size, and the largest one wins.
                    If (krzywaRysunku IsNot Nothing) AndAlso (krzywaRysunku.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d) Then
                        Dim circleEdge As Edge = TryCast(krzywaRysunku.ModelGeometry, Edge)
                        Dim circleGeo As Circle = TryCast(If(circleEdge IsNot Nothing, circleEdge.Geometry, Nothing), Circle)

                        If circleGeo IsNot Nothing Then
                            Dim currentDiameter = 2 * circleGeo.Radius
                            If currentDiameter > largestDiameter Then
                                largestDiameter = currentDiameter
                                selectedOuterIntent = sheet.CreateGeometryIntent(krzywaRysunku, PointIntentEnum.kCenterPointIntent)
                            End If
                        End If
                    End If
                End If
            Next

            ' Logika grupowania i dodawania punktów z obsługą WALKA:

            outerGrabPoint = If((isWalek AndAlso selectedOuterIntent IsNot Nothing), selectedOuterIntent,
                    If(view.Name.Contains("LEWY"), p1,
                    If(view.Name.Contains("PRAWY"), p2,
                    If(view.Name.Contains("GÓRA"), p1, p4))))

            ' In cylinder mode both origins are the centre of the largest circle. Otherwise the X
            ' origin is the leftmost point for LEWY and GÓRA, the rightmost for PRAWY and the
            ' lowest for any other name. The Y origin is the lowest point for LEWY/PRAWY and the
            ' highest otherwise.
            Dim innerGrabPoint = If((isWalek AndAlso selectedOuterIntent IsNot Nothing), selectedOuterIntent,
                    If(view.Name.Contains("LEWY") OrElse view.Name.Contains("PRAWY"), p4, p3))

            ' The origin points are added before any hole centres, so each collection starts with
            ' them.
            If outerGrabPoint IsNot Nothing Then pointsToDimX.Add(outerGrabPoint)
            If innerGrabPoint IsNot Nothing Then pointsToDimY.Add(innerGrabPoint)

            ' Every circle that SprawdzCzyOtwor reports as belonging to a hole contributes its
            ' centre to both collections. Duplicates are checked only against the X collection, so
            ' a rejected centre is left out of both.
            For Each curve As DrawingCurve In view.DrawingCurves
                If curve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Then
                    Dim uniqueConstructionIntents = GeometriaHelper.SprawdzCzyOtwor(curve)
                    If uniqueConstructionIntents IsNot Nothing AndAlso uniqueConstructionIntents.Any() Then
                        Dim circleExtremes = sheet.CreateGeometryIntent(curve, PointIntentEnum.kCenterPointIntent)
                        If Not GeometriaHelper.CzyPunktJestDuplikatem(pointsToDimX, circleExtremes, epsilon) Then
                            pointsToDimX.Add(circleExtremes)
                            pointsToDimY.Add(circleExtremes)
                        End If
                    End If
                End If
            Next

            ' Filtrowanie kolekcji pod kątem duplikatów:
            pointsToDimX = GeometriaHelper.FiltrujDlaHorizontal(pointsToDimX, objGeom)
            ' The vertical filter also receives the view name, so its result can depend on which
            ' side view is processed.
            pointsToDimY = GeometriaHelper.FiltrujDlaVertical(pointsToDimY, view.Name, objGeom)

            ' Both ordinate sets need at least an origin and one more point. Otherwise neither set
            ' is created for the view.
            If pointsToDimX.Count > 1 AndAlso pointsToDimY.Count > 1 Then
                ' The X set is anchored below the view's bottom edge (Top minus Height), and the Y
                ' set left of the left edge. Both sit baseOffset outside the view.
                Dim posAnchorPointX = _tg.CreatePoint2d(view.Center.X, view.Top - view.Height - baseOffset)
                Dim posAnchorPointY = _tg.CreatePoint2d(view.Left - baseOffset, view.Center.Y)

                ' For the right view, the vertical ordinate set moves to the right edge.
                If view.Name = "WIDOK PRAWY" Then
                    posAnchorPointY = _tg.CreatePoint2d(view.Left + view.Width + baseOffset, view.Center.Y)
                End If

                sheet.DrawingDimensions.OrdinateDimensionSets.Add(pointsToDimX, posAnchorPointX, DimensionTypeEnum.kHorizontalDimensionType)
                sheet.DrawingDimensions.OrdinateDimensionSets.Add(pointsToDimY, posAnchorPointY, DimensionTypeEnum.kVerticalDimensionType)
            End If
        Next
    End Sub

    Public Sub OpisywanieOtwNaRzutachBocznych(sheet As Sheet, skala As Double)
        ' Parametry bezpieczeństwa
        Dim objGeom As TransientObjects = _inventor.TransientObjects
        Dim usedPositions As New List(Of Point2d)
        Dim epsilon As Double = 0.001
        Dim ScaleCorrected As Double = If(skala > 1, 1, skala)
        Dim angleSet() As [Double] = {0, 0.5, 0.5, 0}
        ' Pętla po widokach. Tutaj wewnątrz pętli znajdują się wszystkie obliczenia, ponieważ zależą one od danego widoku.

        For Each view As DrawingView In sheet.DrawingViews
            ' Skips the base view, the isometric view and any view of type 10503. Every other view
            ' is processed, but only the four side-view names get a computed text position.
            If Not (view.Name <> "WIDOK1" AndAlso view.Name <> "WIDOK ISO") OrElse view.ViewType = 10503 Then Continue For
            Dim baseOffset As Double = 0.5 * ScaleCorrected
            Dim VViewMaxY As [Double] = view.Center.Y
            Dim VViewHight As [Double] = view.Height


            ' Keeps circles that SprawdzCzyOtwor links to at least one feature other than the
            ' entries IMPORT STEP and REFERENCE, which are removed before counting.
            Dim allCurves = view.DrawingCurves.Cast(Of DrawingCurve)().
                        Where(Function(c) c.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d).
                        Where(Function(c)
                                  Dim features = GeometriaHelper.SprawdzCzyOtwor(c)
                                  If features Is Nothing Then Return False
                                  features.Remove("IMPORT STEP")
                                  features.Remove("REFERENCE")
                                  Return features.Count > 0
                              End Function).ToList()


            ' Sorting by centre along the view's long direction makes the index i follow the hole
            ' order. The top and bottom views rely on this for their alternating text offsets.
            If view.Name.Contains("LEWY") OrElse view.Name.Contains("PRAWY") Then
                allCurves.Sort(Function(a, b) a.CenterPoint.Y.CompareTo(b.CenterPoint.Y))
            Else
                allCurves.Sort(Function(a, b) a.CenterPoint.X.CompareTo(b.CenterPoint.X))
            End If

            ' Counts every curve, including skipped duplicates, so the alternation pattern below
            ' advances on each curve.
            Dim i As Integer = 0
            For Each curve In allCurves
                ' Pobieranie rzeczywistej średnicy otworu
                Dim rangeBox = curve.Evaluator2D.RangeBox
                ' Half the projected width scaled by 1.75 and the capped scale. For example, a
                ' circle 1.0 wide at scale 1 gives 0.875, which is used as the sideways text
                ' offset.
                Dim holeDia = (rangeBox.MaxPoint.X - rangeBox.MinPoint.X) / 2 * 1.75 * ScaleCorrected

                ' Domyślna (zerowa) pozycja tekstu
                Dim textPos = _tg.CreatePoint2d(0, 0)

                ' Logika pozycjonowania tekstu w zależności od widoku
                Select Case view.Name
                    Case "WIDOK LEWY", "WIDOK PRAWY"
                        ' Text is placed along a 35° leader. With the circle centre 2 units from
                        ' the view edge, leaderLength = 2 / cos35° + 0.5 ≈ 2.94. The text then
                        ' lands about 2.41 across and 1.69 up, roughly 0.41 beyond the view edge.
                        Dim angle = 35.0 * (Math.PI / 180.0)

                        Dim centerX = (rangeBox.MaxPoint.X + rangeBox.MinPoint.X) / 2
                        Dim centerY = (rangeBox.MaxPoint.Y + rangeBox.MinPoint.Y) / 2
                        ' The right view measures to its left edge and leads leftwards. All other
                        ' views in this case measure to the right edge and lead rightwards.
                        Dim viewPositionX = If(view.Name = "WIDOK PRAWY",
                        view.Center.X - view.Width / 2,
                        view.Center.X + view.Width / 2.0)

                        Dim distanceToTextOrigin = Math.Abs(viewPositionX - centerX)
                        Dim leaderLength = (distanceToTextOrigin / Math.Cos(angle)) + 0.5

                        Dim stopX As [Object] = If(view.Name = "WIDOK PRAWY", (centerX - (leaderLength * Math.Cos(angle))), centerX + (leaderLength * Math.Cos(angle)))
                        Dim stopY As [Object] = centerY + (leaderLength * Math.Sin(angle))
                        textPos = _tg.CreatePoint2d(stopX, stopY)

                    Case "WIDOK GÓRA", "WIDOK DÓŁ"
                        ' Offsets follow a cycle of four by index. For i = 0, 1 the x offset is
                        ' −holeDia and for i = 2, 3 it is +holeDia. The y offsets run 0, 0.5, 0.5,
                        ' 0 (times the capped scale), above the view's top edge plus baseOffset.
                        Dim xOffset As Double = If((i \ 2) Mod 2 = 0, -holeDia, holeDia)
                        Dim yOffset As Double = angleSet(i Mod 4) * ScaleCorrected
                        textPos = _tg.CreatePoint2d(curve.CenterPoint.X + xOffset,
                    VViewMaxY + VViewHight / 2 + baseOffset + yOffset)
                End Select

                ' usedPositions is shared by all views in this call, so text is nudged away from
                ' points recorded in any earlier view too. For any view not matched above, the
                ' adjustment starts from (0, 0).
                textPos = GeometriaHelper.AdjustTextPosition(textPos, usedPositions, ScaleCorrected, _tg)

                ' A circle whose centre matches an already annotated centre within epsilon gets no
                ' note, which prevents repeated notes on concentric edges. A centre is recorded
                ' only after a successful Add.
                If Not GeometriaHelper.IsPointInList(curve.CenterPoint, usedPositions, epsilon) Then
                    Try
                        Dim note = sheet.DrawingNotes.HoleThreadNotes.Add(textPos, curve, False)
                        note.ArrowheadsInside = False
                        note.LeaderFromCenter = False
                        note.SingleDimensionLine = True
                        usedPositions.Add(curve.CenterPoint)
                    Catch
                    End Try
                End If

                i += 1
            Next

        Next
    End Sub

    ''' <summary>
    ''' Wymiarowanie promieni zaokrągleń
    ''' </summary>
    Public Sub WymiarowaniePromieniBaseView(sheet As Sheet)
        If sheet.DrawingViews.Count = 0 Then Return
        ' Only the first view of the sheet (the collection is 1-based) gets fillet radii.
        Dim widokBazowy = sheet.DrawingViews.Item(1)
        ' Wrapping all radii in one transaction makes them a single undo step. Any failure aborts
        ' it and removes every radius added in this call.
        Dim trans As Transaction = _inventor.TransactionManager.StartTransaction(DirectCast(sheet.Parent, _Document), "DODAJ PROMIENIE ZAKRAGLEŃ")

        Try
            ' Fillet features exist only on parts. For any other referenced document, the
            ' transaction is aborted and nothing is added.
            Dim partDoc As PartDocument = TryCast(widokBazowy.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
            If partDoc Is Nothing Then
                trans.Abort()
                Return
            End If

            For Each filletFeature As FilletFeature In partDoc.ComponentDefinition.Features.FilletFeatures
                ' Only drawing curves generated by this fillet in the base view are considered. A
                ' fillet not visible there is skipped.
                Dim crvs = widokBazowy.DrawingCurves(filletFeature)
                If crvs.Count = 0 Then
                    Continue For
                End If

                For Each drawingCrv As DrawingCurve In crvs
                    Dim geomIntent = sheet.CreateGeometryIntent(drawingCrv)
                    Dim centerOnSheet = drawingCrv.CenterPoint
                    Dim midPoint = drawingCrv.MidPoint

                    ' Curves without a centre or midpoint, such as straight tangent edges, cannot
                    ' take a radius and are skipped.
                    If centerOnSheet Is Nothing OrElse midPoint Is Nothing Then
                        Continue For
                    End If

                    ' Text is pushed outward past the arc's midpoint by 40% of the
                    ' centre-to-midpoint vector. For example, with the centre at (0, 0) and
                    ' midpoint (2, 0), the text goes to (2.8, 0).
                    Dim direction = centerOnSheet.VectorTo(midPoint)

                    direction.ScaleBy(0.4)
                    Dim textPoint = midPoint.Copy
                    textPoint.TranslateBy(direction)
                    sheet.DrawingDimensions.GeneralDimensions.AddRadius(textPoint, geomIntent, False, False, False)
                Next
            Next
            trans.End()

        Catch
            trans.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Dodaje osie symetrii na rysunkach
    ''' </summary>
    Public Sub DodajOsieSymetriiNaRysunkach(drawing As DrawingDocument)
        For Each sheet As Sheet In drawing.Sheets
            For Each view As DrawingView In sheet.DrawingViews
                ' Applies to every view on every sheet, not only the active sheet used by the
                ' other steps.
                view.SetAutomatedCenterlineSettings()
            Next
        Next
    End Sub


    Public Sub PorzadkowanieWymiarow(drawing As DrawingDocument)
        Dim rzutBazowy As Sheet

        Try

            rzutBazowy = drawing.ActiveSheet


            ' Only linear and angular general dimensions are re-centred. Ordinate sets, radii and
            ' notes keep their positions.
            For Each dim1 As DrawingDimension In rzutBazowy.DrawingDimensions
                If TypeOf dim1 Is LinearGeneralDimension OrElse TypeOf dim1 Is AngularGeneralDimension Then
                    dim1.CenterText()
                End If
            Next

            ' Runs the arrange command by its control definition name after centring. Any failure
            ' is swallowed, so the remaining steps still run.
            _inventor.CommandManager.ControlDefinitions("DrawingArrangeDimensionsCmd").Execute()

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Tworzy linie środkowe dla rzutów bocznych, z pominięciem widoku bazowego, izometrii i przekroju.
    ''' </summary>
    Public Sub UtworzLinieSrodkoweXY(drawing As DrawingDocument)
        Dim sheet As Sheet = drawing.ActiveSheet
        Dim centerPointIntents As New List(Of GeometryIntent)
        ' All centerlines and center marks below belong to this one transaction, closed after
        ' CreateMarks returns.
        Dim trans As Transaction = _inventor.TransactionManager.StartTransaction(DirectCast(drawing, _Document), "GENERUJ LINIE ŚRODKOWE")

        ' Zbieranie punktów dla linii środkowych
        For Each view As DrawingView In sheet.DrawingViews

            ' Skips the base view, the isometric view and view types 10499 and 10503, so only the
            ' other views contribute centre points.
            If view.Name = "WIDOK1" OrElse view.Name = "WIDOK ISO" OrElse view.ViewType = 10499 OrElse view.ViewType = 10503 Then
                Continue For
            End If

            Dim uniqueConstructionIntents As New List(Of GeometryIntent)

            GeometriaHelper.CreateIntentList(sheet, view, uniqueConstructionIntents, _menadzerWidokow.SectionSketches)

            ' Only centre-point intents are kept. Centre points from all remaining views go into
            ' one list, so pairing in CreateMarks compares coordinates across views.
            centerPointIntents.AddRange(uniqueConstructionIntents.Where(Function(i) i.PointIntentType = PointIntentEnum.kCenterPointIntent))

        Next

        ' Tworzenie linii środkowych
        CreateMarks(sheet, centerPointIntents)

        trans.End()
    End Sub

    ''' <summary>
    ''' Szuka kolinearnych punktów i łączy je liniami środkowymi, a pozostałe punkty oznacza jako Marki
    ''' </summary>
    Private Sub CreateMarks(sheet As Sheet, centerPointIntents As List(Of GeometryIntent))
        ' Holds every intent joined by at least one centerline. Lookups compare object references,
        ' and repeats are harmless.
        Dim usedIntents As New List(Of GeometryIntent)
        ' Sortowanie punktów od góry do dołu
        Dim sortedPointsY As List(Of GeometryIntent) = centerPointIntents.OrderByDescending(Function(i) i.PointOnSheet.Y).ToList()
        ' Iteracja po punktach w celu znalezienia par kolinearnych
        For i As Integer = 0 To sortedPointsY.Count - 2
            For j As Integer = i + 1 To sortedPointsY.Count - 1
                ' Every pair with the same Y (within 1e-6) is joined, not just neighbours. Three
                ' points on one row therefore produce three centerlines, for pairs 1–2, 1–3 and
                ' 2–3.
                If Math.Abs(sortedPointsY(i).PointOnSheet.Y - sortedPointsY(j).PointOnSheet.Y) < 0.000001 Then
                    CreateCenterLine(sheet, sortedPointsY(i), sortedPointsY(j))
                    usedIntents.Add(sortedPointsY(i))
                    usedIntents.Add(sortedPointsY(j))
                End If
            Next
        Next

        ' Sortowanie punktów od prawej do lewej
        Dim sortedPointsX As List(Of GeometryIntent) = centerPointIntents.OrderByDescending(Function(i) i.PointOnSheet.X).ToList()
        ' Iteracja po punktach w celu znalezienia par kolinearnych
        For i As Integer = 0 To sortedPointsX.Count - 2
            For j As Integer = i + 1 To sortedPointsX.Count - 1
                ' The same pairwise test is repeated on X for vertical alignment. A point can be
                ' joined both horizontally and vertically.
                If Math.Abs(sortedPointsX(i).PointOnSheet.X - sortedPointsX(j).PointOnSheet.X) < 0.000001 Then
                    CreateCenterLine(sheet, sortedPointsX(i), sortedPointsX(j))
                    usedIntents.Add(sortedPointsX(i))
                    usedIntents.Add(sortedPointsX(j))
                End If
            Next
        Next

        ' Pozostałe punkty oznacz jako Marki
        For Each intent As GeometryIntent In centerPointIntents
            ' Points that were never paired receive a center mark instead, so every collected
            ' centre gets exactly one of the two treatments.
            If Not usedIntents.Contains(intent) Then
                sheet.Centermarks.Add(intent, True, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tworzenie linii środkowych
    ''' </summary>
    Private Sub CreateCenterLine(sheet As Sheet, intent1 As GeometryIntent, intent2 As GeometryIntent)
        Try
            Dim geoms As ObjectCollection = _inventor.TransientObjects.CreateObjectCollection()
            geoms.Add(intent1)
            geoms.Add(intent2)
            ' A failed centerline is ignored so the remaining pairs and marks are still created.
            sheet.Centerlines.Add(geoms)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uzupełnienie uwag na rysunku dla tulei gwintowanych
    ''' </summary>
    Public Shared Sub InformacjaOTulejachGwintowanych(doc As DrawingDocument)
        Dim SheetList As Sheet = doc.ActiveSheet
        ' Reads the part from the first view of the active sheet. If it is not a part document,
        ' the properties are left untouched.
        Dim view As DrawingView = SheetList.DrawingViews.Item(1)


        Dim partDoc As PartDocument = TryCast(view.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
        If partDoc Is Nothing Then Return

        'Czyszczenie uwag na rysunku.
        Dim propSetUstawienieUwag As PropertySet
        propSetUstawienieUwag = doc.PropertySets.Item("Inventor User Defined Properties")

        ' All three notes are reset to a single space before refilling. A slot not filled below
        ' therefore shows no text from an earlier value.
        PropertyHelper.UstawPropertyBezpiecznie(propSetUstawienieUwag, "UWAGA6", " ")
        PropertyHelper.UstawPropertyBezpiecznie(propSetUstawienieUwag, "UWAGA7", " ")
        PropertyHelper.UstawPropertyBezpiecznie(propSetUstawienieUwag, "UWAGA8", " ")

        Dim pf As PartFeatures = partDoc.ComponentDefinition.Features
        Dim holeTypes As New HashSet(Of String)()

        ' Sprawdzenie dla HoleFeatures
        Dim compDef As PartComponentDefinition = partDoc.ComponentDefinition
        Dim objects As Object = Nothing
        Dim endPosition As Object = Nothing
        ' Returns the end-of-part marker object. The loop compares features to it by reference.
        compDef.GetEndOfPartPosition(objects, endPosition)
        Dim poKoncuCzesci As Boolean = False

        For Each feature As PartFeature In pf
            ' Tylko features przed aktualną pozycją końca części
            If poKoncuCzesci Then Exit For
            ' The feature equal to the marker is still processed, and the loop exits on the next
            ' iteration. Later features are ignored.
            If feature Is objects Then poKoncuCzesci = True
            If TypeOf feature Is HoleFeature Then
                Dim holeFeat = CType(feature, HoleFeature)
                If holeFeat.Suppressed Then Continue For

                Dim tapInfo = holeFeat.TapInfo
                ' Only tapped holes have TapInfo. Plain holes are skipped.
                If tapInfo Is Nothing Then Continue For

                Dim tap As String = ""

                ' Only these four thread designations map to a note. Any other designation leaves
                ' no entry.
                Select Case tapInfo.ThreadDesignation
                    Case "M16x1.5"
                        tap = "Pod otwory M16x1,5 wkręcić ""na kleju"" tuleje gwintowane M16x1,5/M12"
                    Case "M14x1.5"
                        tap = "Pod otwory M14x1,5 wkręcić ""na kleju"" tuleje gwintowane M14x1,5/M10"
                    Case "M12x1.5"
                        tap = "Pod otwory M12x1,5 wkręcić ""na kleju"" tuleje gwintowane M12x1,5/M8"
                    Case "M10x1.5"
                        tap = "Pod otwory M10x1,5 wkręcić ""na kleju"" tuleje gwintowane M10x1,5/M6"
                    Case Else
                        Continue For
                End Select

                ' The HashSet keeps one note per distinct text, so several holes of the same
                ' thread produce a single line.
                holeTypes.Add(tap)
            End If
        Next

        ' Notes are numbered from 6 and written to UWAGA6–UWAGA8. For example, two distinct
        ' threads give "6. …" and "7. …", and a fourth distinct thread is dropped when linec
        ' passes 8.
        Dim linec As Integer = 6
        For Each holeType In holeTypes
            Dim lineStr As String = linec.ToString() & ". " & holeType
            Select Case linec
                Case 6
                    PropertyHelper.UstawPropertyBezpiecznie(propSetUstawienieUwag, "UWAGA6", lineStr)
                Case 7
                    PropertyHelper.UstawPropertyBezpiecznie(propSetUstawienieUwag, "UWAGA7", lineStr)
                Case 8
                    PropertyHelper.UstawPropertyBezpiecznie(propSetUstawienieUwag, "UWAGA8", lineStr)
            End Select
            linec += 1
            If linec > 8 Then Exit For
        Next
    End Sub

End Class
