' Places overall (extent) dimensions and outer-diameter dimensions on Inventor drawing views. The
' public entry subs first find the target view, by name or by a priority list. They then fill a
' GeometryIntent list through GeometriaHelper.CreateIntentList, using the view manager's
' SectionSketches, and hand that list to a private Create*OuterDimension routine. Those routines
' sort the intents along X or Y, dimension between the two extremes, and place the text just
' outside the view edge at an offset of margin times the view scale capped at 1. The overloads
' taking TransientGeometry let AddLinear errors propagate, whereas the Application overloads
' swallow them. WymiarujZewnetrznyKontur separately adds a diameter dimension, first trying a
' thread note and then attaching a shaft tolerance.
Imports Inventor

Friend Module RoboOuterDimensionHelper


    ''' <summary>
    ''' Dimensions both width and height of the first view on the sheet whose name equals
    ''' nazwaWidoku. Both dimensions reuse the same intent list. If no view matches, nothing is
    ''' placed.
    ''' </summary>
    Friend Sub WymiarujGabarytXY(oSheet As Inventor.Sheet,
                                        ByVal nazwaWidoku As String,
                                        ByVal oskala As Double,
                                        ByVal menadzerWidokow As UtworzWidoki,
                                        ByVal tg As Inventor.TransientGeometry)

        Dim listaGeometrii As New List(Of GeometryIntent)
        ' Base text offset in sheet units. It is multiplied by the capped scale inside the Create
        ' routines.
        Const margin As Double = 1.1

        For Each obecnyWidok As DrawingView In oSheet.DrawingViews
            If obecnyWidok.Name = nazwaWidoku Then
                GeometriaHelper.CreateIntentList(oSheet, obecnyWidok, listaGeometrii, menadzerWidokow.SectionSketches)
                CreateHorizontalOuterDimension(oSheet, obecnyWidok, listaGeometrii, margin, oskala, tg)
                CreateVerticalOuterDimension(oSheet, obecnyWidok, listaGeometrii, margin, oskala, tg)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Width-only variant, for example for shafts. Note that the parameter order differs from
    ''' WymiarujGabarytXY, with tg before menadzerWidokow.
    ''' </summary>
    Friend Sub WymiarujGabarytXWalek(oSheet As Inventor.Sheet,
                                             ByVal nazwaWidoku As String,
                                             ByVal oskala As Double,
                                             ByVal tg As Inventor.TransientGeometry,
                                             ByVal menadzerWidokow As UtworzWidoki)

        Dim listaGeometrii As New List(Of GeometryIntent)
        Const margin As Double = 1.1

        For Each obecnyWidok As DrawingView In oSheet.DrawingViews
            If obecnyWidok.Name = nazwaWidoku Then


                GeometriaHelper.CreateIntentList(oSheet, obecnyWidok, listaGeometrii, menadzerWidokow.SectionSketches)
                CreateHorizontalOuterDimension(oSheet, obecnyWidok, listaGeometrii, margin, oskala, tg)

                Exit For

            End If
        Next

    End Sub


    ''' <summary>
    ''' Searches every sheet of the document and stops after the first matching view. Only the
    ''' height is dimensioned, with margin 1.1 and scale 1, giving a fixed offset of 1.1.
    ''' </summary>
    Friend Sub WymiarujGabarytZBlacha(inventorApp As Inventor.Application,
                                    doc As Inventor.DrawingDocument,
                                    nazwaWidoku As String,
                                    menadzerWidokow As UtworzWidoki)

        Dim listaGeometrii As New List(Of GeometryIntent)

        For Each oSheet As Sheet In doc.Sheets
            For Each obecnyWidok As DrawingView In oSheet.DrawingViews
                If obecnyWidok.Name = nazwaWidoku Then
                    GeometriaHelper.CreateIntentList(oSheet, obecnyWidok, listaGeometrii, menadzerWidokow.SectionSketches)
                    CreateVerticalOuterDimension(inventorApp, oSheet, obecnyWidok, listaGeometrii, 1.1, 1)
                    Return
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Needs a view named WIDOK1 as a positional reference; without it, nothing is placed.
    ''' </summary>
    Friend Sub WymiarGabarytowyZ(inventorApp As Inventor.Application,
                                  oSheet As Sheet,
                                  oSkala As Double,
                                  menadzerWidokow As UtworzWidoki)

        Dim widokOne As DrawingView = Nothing
        For Each v As DrawingView In oSheet.DrawingViews
            If v.Name = "WIDOK1" Then
                widokOne = v
                Exit For
            End If
        Next
        If widokOne Is Nothing Then Return

        ' The order sets priority. "C" is accepted only as a simple (base) view, while the side
        ' and top/bottom names are accepted only as projected views. Names are compared ignoring
        ' case.
        Dim priorityNames = {"C", "WIDOK LEWY", "WIDOK PRAWY", "WIDOK DÓŁ", "WIDOK GÓRA"}
        Dim widokSimple As DrawingView = Nothing
        For Each name In priorityNames
            For Each v As DrawingView In oSheet.DrawingViews
                If String.Equals(v.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso
                   ((String.Equals(name, "C", StringComparison.OrdinalIgnoreCase) AndAlso v.ViewType = DrawingViewTypeEnum.kSimpleDrawingViewType) OrElse
                    (Not String.Equals(name, "C", StringComparison.OrdinalIgnoreCase) AndAlso v.ViewType = DrawingViewTypeEnum.kProjectedDrawingViewType)) Then
                    widokSimple = v
                    Exit For
                End If
            Next
            If widokSimple IsNot Nothing Then Exit For
        Next
        ' True only when the picked view is a simple view, which from the list can only be "C".
        Dim istnieje2Widoki = (widokSimple IsNot Nothing AndAlso widokSimple.ViewType = DrawingViewTypeEnum.kSimpleDrawingViewType)
        ' Fallback: takes the first simple view of any name. Reaching the position test below
        ' requires this path.
        If widokSimple Is Nothing Then
            For Each v As DrawingView In oSheet.DrawingViews
                If v.ViewType = DrawingViewTypeEnum.kSimpleDrawingViewType Then
                    widokSimple = v
                    istnieje2Widoki = True
                    Exit For
                End If
            Next
            If widokSimple Is Nothing Then Return
        End If

        Dim intencje As New List(Of GeometryIntent)
        GeometriaHelper.CreateIntentList(oSheet, widokSimple, intencje, menadzerWidokow.SectionSketches)

        ' Named views decide the direction directly. Side views get a horizontal dimension. Top
        ' and bottom views get a vertical dimension with a larger 2.5 margin, pushing the text
        ' further out.
        Select Case widokSimple.Name.ToUpperInvariant()
            Case "C", "WIDOK LEWY", "WIDOK PRAWY"
                CreateHorizontalOuterDimension(inventorApp, oSheet, widokSimple, intencje, 1.1, oSkala)
                Return
            Case "WIDOK DÓŁ", "WIDOK GÓRA"
                CreateVerticalOuterDimension(inventorApp, oSheet, widokSimple, intencje, 2.5, oSkala)
                Return
        End Select
        ' Direction follows how the two views are laid out. For example, a simple view centred at
        ' (10,40) against WIDOK1 at (12,10) gives width 2 and height 30, so the dimension is
        ' vertical.
        If istnieje2Widoki Then
            Dim width = Math.Abs(widokSimple.Center.X - widokOne.Center.X)
            Dim height = Math.Abs(widokSimple.Center.Y - widokOne.Center.Y)
            If height > width Then
                CreateVerticalOuterDimension(inventorApp, oSheet, widokSimple, intencje, 1.1, oSkala)
            Else
                CreateHorizontalOuterDimension(inventorApp, oSheet, widokSimple, intencje, 1.1, oSkala)
            End If

            Return
        End If
        CreateHorizontalOuterDimension(inventorApp, oSheet, widokSimple, intencje, 1.1, oSkala)

    End Sub
    ''' <summary>
    ''' Adds a diameter dimension to a circle or arc, placed diagonally away from the shaft intent
    ''' point. The active document is reached late-bound to read ActiveSheet, and this happens
    ''' before the null checks below.
    ''' </summary>
    Friend Sub WymiarujZewnetrznyKontur(inventorApp As Inventor.Application,
                                        shaftIntent As GeometryIntent,
                                        outerCurve As DrawingCurve)
        Dim activeSheet As Sheet = CType(inventorApp.ActiveDocument, Object).ActiveSheet
        Dim tg As TransientGeometry = inventorApp.TransientGeometry

        If outerCurve Is Nothing OrElse shaftIntent Is Nothing Then Return

        Try

            ' A circle's radius is half the larger side of its range box; for example, a box of
            ' 0..4 by 0..4 gives 2. An arc uses the centre-to-midpoint distance. Any other curve
            ' type leaves the radius at 0.
            Dim outerRadiusRaw As Double = 0.0
            If outerCurve.CurveType = CurveTypeEnum.kCircleCurve Then
                Dim box = outerCurve.Evaluator2D.RangeBox
                Dim dx As Double = box.MaxPoint.X - box.MinPoint.X
                Dim dy As Double = box.MaxPoint.Y - box.MinPoint.Y
                outerRadiusRaw = Math.Max(dx, dy) / 2.0
            ElseIf outerCurve.CurveType = CurveTypeEnum.kCircularArcCurve Then
                outerRadiusRaw = outerCurve.CenterPoint.DistanceTo(outerCurve.MidPoint)
            End If

            Dim outerIntent As GeometryIntent = activeSheet.CreateGeometryIntent(outerCurve)

            ' The text point is moved up-left by radius + 1. With radius 2, each coordinate shifts
            ' by about 2.121 (3/√2), clearing the circle.
            Dim startPoint = shaftIntent.PointOnSheet.Copy()
            Dim dirVec = tg.CreateVector2d(-1, 1)
            dirVec.Normalize()
            dirVec.ScaleBy(outerRadiusRaw + 1.0)
            startPoint.TranslateBy(dirVec)

            ' When the thread helper places a thread note, no diameter dimension is added.
            If RoboThreadDimensionHelper.DodajOpisGwintuKolowyNaZewnetrznejSrednicy(activeSheet, outerCurve, startPoint) Then Return

            Dim outerDim As DrawingDimension =
                CType(activeSheet.DrawingDimensions.GeneralDimensions.AddDiameter(startPoint, outerIntent, False, True),
                      DrawingDimension)

            ' The view scale comes from the curve's parent view. It defaults to 1 when the parent
            ' is missing, non-positive or throws.
            Dim roboViewScale As Double = 1.0
            Try
                Dim rv = outerCurve.Parent
                If rv IsNot Nothing AndAlso rv.Scale > 0.0 Then roboViewScale = rv.Scale
            Catch
            End Try
            ' Converts the sheet-measured diameter back to model size. For example, radius 10 at
            ' scale 0.5 gives 40.
            Dim roboScreenDiameter As Double = outerRadiusRaw * 2.0 / roboViewScale
            Dim resolution = RoboShaftDiameterToleranceHelper.ResolveFromDrawingCurve(outerCurve, roboScreenDiameter)

            ' A tolerance is applied only when a resolution exists and is not flagged as a
            ' conflict; otherwise the dimension stays plain.
            If resolution IsNot Nothing AndAlso Not resolution.IsConflict Then
                RoboShaftDiameterToleranceHelper.ApplyTolerance(outerDim, resolution)
            End If

        Catch : End Try

    End Sub

    ''' <summary>
    ''' Sorting by descending X makes first the rightmost intent and last the leftmost. An empty
    ''' list makes First throw, and nothing here catches it. The scale is capped at 1, so oskala 0.5
    ''' gives an offset of 0.55, while oskala 3 still gives 1.1.
    ''' </summary>
    Private Sub CreateHorizontalOuterDimension(sheet As Sheet,
                                      view As DrawingView,
                                      intents As List(Of GeometryIntent),
                                      margin As Double,
                                      oskala As Double,
                                      tg As TransientGeometry)

        Dim sorted = intents.OrderByDescending(Function(s) s.PointOnSheet.X).ToList()
        Dim skala = If(oskala > 1.0, 1.0, oskala)
        Dim wspolczynnikMarginesu As Double = margin * skala
        Dim first = sorted.First()
        Dim last = sorted.Last()
        ' Midpoint between the extremes; for example, X values 20 and 4 give 12.
        Dim srodekWymiaru = first.PointOnSheet.X + (last.PointOnSheet.X - first.PointOnSheet.X) / 2
        ' Position plus half the height is the top edge when Position is the view centre, so the
        ' dimension sits above the view.
        Dim obszarRZutni As Double = view.Position.Y + (view.Height / 2)
        Dim outerPoint As Point2d = tg.CreatePoint2d(srodekWymiaru, obszarRZutni + wspolczynnikMarginesu)
        sheet.DrawingDimensions.GeneralDimensions.AddLinear(outerPoint, first, last, DimensionTypeEnum.kHorizontalDimensionType)
    End Sub

    ''' <summary>
    ''' Vertical counterpart: first is the topmost intent and last the bottommost. The dimension is
    ''' placed left of the view's left edge at the same capped offset.
    ''' </summary>
    Private Sub CreateVerticalOuterDimension(sheet As Sheet,
                                         view As DrawingView,
                                         intents As List(Of GeometryIntent),
                                         margin As Double,
                                         oskala As Double,
                                         tg As TransientGeometry)

        Dim sorted = intents.OrderByDescending(Function(s) s.PointOnSheet.Y).ToList()
        Dim skala = If(oskala > 1.0, 1.0, oskala)
        Dim wspolczynnikMarginesu As Double = margin * skala
        Dim first = sorted.First()
        Dim last = sorted.Last()
        Dim srodekWymiaru = first.PointOnSheet.Y + (last.PointOnSheet.Y - first.PointOnSheet.Y) / 2
        Dim obszarRZutni As Double = view.Position.X - (view.Width / 2)
        Dim outerPoint As Point2d = tg.CreatePoint2d(obszarRZutni - wspolczynnikMarginesu, srodekWymiaru)
        sheet.DrawingDimensions.GeneralDimensions.AddLinear(outerPoint, first, last, DimensionTypeEnum.kVerticalDimensionType)


    End Sub

    ''' <summary>
    ''' Same placement as the TransientGeometry overload, but AddLinear failures are ignored, so no
    ''' dimension appears and no error is reported.
    ''' </summary>
    Private Sub CreateVerticalOuterDimension(inventorApp As Inventor.Application,
                                             sheet As Sheet,
                                             view As DrawingView,
                                             intents As List(Of GeometryIntent),
                                             margin As Double,
                                             oskala As Double)


        Dim sorted = intents.OrderByDescending(Function(s) s.PointOnSheet.Y).ToList()
        Dim skala = If(oskala > 1.0, 1.0, oskala)
        Dim wspolczynnikMarginesu As Double = margin * skala
        Dim first = sorted.First()
        Dim last = sorted.Last()
        Dim srodekWymiaru = first.PointOnSheet.Y + (last.PointOnSheet.Y - first.PointOnSheet.Y) / 2
        Dim obszarRZutni As Double = view.Position.X - (view.Width / 2)
        Dim outerPoint As Inventor.Point2d =
            inventorApp.TransientGeometry.CreatePoint2d(obszarRZutni - wspolczynnikMarginesu, srodekWymiaru)

        Try
            sheet.DrawingDimensions.GeneralDimensions.AddLinear(
                outerPoint, first, last, DimensionTypeEnum.kVerticalDimensionType)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same as the TransientGeometry horizontal overload, except that it skips extremes closer than
    ''' 0.01 in X, where the width would be zero, and it ignores AddLinear failures.
    ''' </summary>
    Private Sub CreateHorizontalOuterDimension(inventorApp As Inventor.Application,
                                               sheet As Sheet,
                                               view As DrawingView,
                                               intents As List(Of GeometryIntent),
                                               margin As Double,
                                               oskala As Double)

        Dim sorted = intents.OrderByDescending(Function(s) s.PointOnSheet.X).ToList()
        Dim skala = If(oskala > 1.0, 1.0, oskala)
        Dim wspolczynnikMarginesu As Double = margin * skala
        Dim first = sorted.First()
        Dim last = sorted.Last()
        Dim srodekWymiaru = first.PointOnSheet.X + (last.PointOnSheet.X - first.PointOnSheet.X) / 2
        Dim obszarRZutni As Double = view.Position.Y + (view.Height / 2)
        Dim outerPoint As Inventor.Point2d =
            inventorApp.TransientGeometry.CreatePoint2d(srodekWymiaru, obszarRZutni + wspolczynnikMarginesu)

        If Math.Abs(last.PointOnSheet.X - first.PointOnSheet.X) < 0.01 Then Return

        Try
            sheet.DrawingDimensions.GeneralDimensions.AddLinear(
                outerPoint, first, last, DimensionTypeEnum.kHorizontalDimensionType)
        Catch
        End Try
    End Sub


End Module
