' Collects GeometryIntents from the curves of an Inventor drawing view, thins them by section
' sketches, tolerance groups and duplicates, and tells whether a circular edge comes from a hole
' feature. It also turns intents into offset sheet points, shapes those points into a stepped path
' and draws that path as sketch lines. The class keeps no state, so everything flows through
' arguments. Methods taking a List ByRef may replace the caller's list with a new one. The
' point-list helpers and DrawLine share the List(Of Point2d) shape, so their outputs can be fed
' into one another.
Imports Inventor
Imports iTextSharp.text.pdf

''' <summary>
''' Holds only Shared members and cannot be inherited, so it is used without creating an instance.
''' </summary>
Public NotInheritable Class GeometriaHelper

    ''' <summary>
    ''' Appends intents for the curves of one view to the caller's list. Circles, arcs and ellipses
    ''' get quadrant, end and start intents, and lines get end and start intents. Curves of any
    ''' other projected type add nothing. Curves that come from the optional section sketches, or
    ''' whose model geometry is a SketchLine, are skipped. When sectionSketches is Nothing, only the
    ''' SketchLine test applies.
    ''' </summary>
    Public Shared Sub CreateIntentList(
            sheet As Sheet,
            view As DrawingView,
            ByRef intents As List(Of GeometryIntent),
            Optional sectionSketches As List(Of DrawingSketch) = Nothing)

        ' --- KROK 1: Filtrowanie geometrii szkicowych ---
        Dim sketchedCurves As New HashSet(Of DrawingCurve)()

        ' Builds the set of drawing curves on every view of the sheet that were projected from a
        ' section-sketch entity. The cost grows with sketches × entities × views × curves, and no
        ' view is skipped even if it is not the target view.
        If sectionSketches IsNot Nothing Then
            For Each sketch In sectionSketches
                For Each sketchEntity As SketchEntity In sketch.SketchEntities
                    For Each sheetView As DrawingView In sheet.DrawingViews
                        For Each drawingCurve As DrawingCurve In sheetView.DrawingCurves()
                            ' Compares object identity with Is rather than equality, so a curve
                            ' joins the set only when its ModelGeometry is the very entity object
                            ' returned by the sketch.
                            If drawingCurve.ModelGeometry Is sketchEntity Then
                                sketchedCurves.Add(drawingCurve)
                            End If
                        Next
                    Next
                Next
            Next
        End If

        ' --- KROK 2: Generowanie intentów ---
        For Each curve As DrawingCurve In view.DrawingCurves()

            ' The HashSet makes this lookup cheap, and that is why the expensive identity scan is
            ' done once before the loop.
            If sketchedCurves.Contains(curve) Then
                Continue For
            End If

            ' Drops curves whose model geometry is a SketchLine. AddIntent repeats the same test,
            ' so a sketch line is excluded even when intents are built by another route.
            If CzyKrzywaSzkicowaDoPominieciaWGabarycie(view, curve) Then
                Continue For
            End If

            Select Case curve.ProjectedCurveType

                Case Curve2dTypeEnum.kCircleCurve2d,
                     Curve2dTypeEnum.kCircularArcCurve2d,
                     Curve2dTypeEnum.kEllipseFullCurve2d,
                     Curve2dTypeEnum.kEllipticalArcCurve2d
                    ' Quadrant intents pass onCurveCheck = True, so a quadrant point is kept only
                    ' if IntentIsOnCurve confirms it lies on the curve. This matters for arcs and
                    ' elliptical arcs whose sweep may not reach a given quadrant.
                    AddIntent(sheet, intents, curve, PointIntentEnum.kCircularLeftPointIntent, True)
                    AddIntent(sheet, intents, curve, PointIntentEnum.kCircularRightPointIntent, True)
                    AddIntent(sheet, intents, curve, PointIntentEnum.kCircularTopPointIntent, True)
                    AddIntent(sheet, intents, curve, PointIntentEnum.kCircularBottomPointIntent, True)
                    ' End and start intents are added without the on-curve test. For full circles
                    ' or ellipses these intents may fail to be created, and AddIntent then
                    ' silently adds nothing.
                    AddIntent(sheet, intents, curve, PointIntentEnum.kEndPointIntent, False)
                    AddIntent(sheet, intents, curve, PointIntentEnum.kStartPointIntent, False)

                Case Curve2dTypeEnum.kLineCurve2d,
                     Curve2dTypeEnum.kLineSegmentCurve2d
                    AddIntent(sheet, intents, curve, PointIntentEnum.kEndPointIntent, False)
                    AddIntent(sheet, intents, curve, PointIntentEnum.kStartPointIntent, False)

            End Select
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when the curve's ModelGeometry reports the COM type name SketchLine,
    ''' compared case-insensitively. Nothing, unreadable geometry or any exception gives False, so
    ''' on failure the curve is kept rather than skipped.
    ''' </summary>
    Private Shared Function CzyKrzywaSzkicowaDoPominieciaWGabarycie(view As DrawingView, curve As DrawingCurve) As Boolean
        Try

            ' Bezpieczne pobieranie ModelGeometry
            If curve Is Nothing Then
                Return False
            End If

            Dim model As Object = Nothing
            Try
                ' Reading ModelGeometry is wrapped in its own Try, because a throw here should
                ' simply mean "not a sketch line".
                model = curve.ModelGeometry
            Catch
                Return False
            End Try

            If model Is Nothing Then
                Return False
            End If

            ' TypeName on a COM object yields its interface name, so the test relies on the name
            ' rather than on ObjectTypeEnum.
            Dim nazwaTypu As String = TypeName(model)

            ' Jeżeli to SketchLine – zawsze pomijamy
            If nazwaTypu.Equals("SketchLine", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

        Catch
            ' failsafe – jeżeli coś poszło nie tak to nie blokujemy działania
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Performs the same SketchLine-by-type-name test, but without a view argument. AddIntent calls
    ''' it for each intent it builds, and any failure yields False.
    ''' </summary>
    Private Shared Function CzyKrzywaPomocniczaLubSzkicowa(curve As DrawingCurve) As Boolean
        Try
            ' --- KROK 1: Bezpieczne ignorowanie szkicu, jeśli jest pusty ---
            If curve Is Nothing Then
                Return False
            End If

            ' --- KROK 2: Szkic pełnoprawny ---
            Dim model As Object = Nothing
            Try
                model = curve.ModelGeometry
            Catch
                Return False
            End Try

            If model Is Nothing Then
                Return False
            End If

            Dim nazwaTypu As String = TypeName(model)

            ' Jeżeli to SketchLine – zawsze pomijamy
            If nazwaTypu.Equals("SketchLine", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Catch
            ' failsafe – jeżeli coś poszło nie tak to nie blokujemy działania
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Creates one intent of the requested kind on the curve and appends it when the intent and its
    ''' sheet point exist. With onLineCheck it also requires IntentIsOnCurve to pass. Nothing
    ''' geometry, sketch-line geometry or any exception leaves the list unchanged.
    ''' </summary>
    Private Shared Sub AddIntent(sheet As Sheet,
                                 ByRef intents As List(Of GeometryIntent),
                                 geometry As DrawingCurve,
                                 intentPlace As Object,
                                 onLineCheck As Boolean)
        Try
            If geometry Is Nothing Then Return
            If CzyKrzywaPomocniczaLubSzkicowa(geometry) Then Return

            ' CreateGeometryIntent can throw for an intent kind that does not fit the curve. The
            ' outer Catch swallows that, so callers may request every kind without checking first.
            Dim intent As GeometryIntent = sheet.CreateGeometryIntent(geometry, intentPlace)
            If intent IsNot Nothing AndAlso intent.PointOnSheet IsNot Nothing Then
                If onLineCheck Then
                    If IntentIsOnCurve(intent) Then
                        intents.Add(intent)
                    End If
                Else
                    intents.Add(intent)
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the intent's sheet point lies on its own curve, using the 2D evaluator's
    ''' point inversion. A call failure counts as off the curve.
    ''' </summary>
    Private Shared Function IntentIsOnCurve(intent As GeometryIntent) As Boolean
        ' Assumes the intent geometry is a DrawingCurve. The only caller runs inside a Try, so a
        ' failed cast just drops the intent.
        Dim drawingCurve = DirectCast(intent.Geometry, DrawingCurve)
        Dim point2D = intent.PointOnSheet
        Dim points(1) As Double
        points(0) = point2D.X
        points(1) = point2D.Y

        ' The output arrays start empty and GetParamAtPoint sizes and fills them, one entry per
        ' input point. Only one point (two coordinates) is passed here.
        Dim param(-1) As Double
        Dim posOnCurve(-1) As Double
        Dim tangent(-1) As Double
        Dim SolutionNature(-1) As SolutionNatureEnum

        Try
            drawingCurve.Evaluator2D.GetParamAtPoint(points, param, posOnCurve, tangent, SolutionNature)
        Catch ex As Exception
            Return False
        End Try

        ' Any nature other than kNotOnEntitySolution is accepted as on the curve.
        If SolutionNature(0) = SolutionNatureEnum.kNotOnEntitySolution Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True as soon as any intent sits on a full circle whose edge SprawdzCzyOtwor maps to
    ''' at least one non-empty name. The placeholder names "REFERENCE" and "IMPORT STEP" also count.
    ''' Arcs are not examined, and an empty list gives False.
    ''' </summary>
    Public Shared Function CzyZawieraOtwor(intents As List(Of GeometryIntent)) As Boolean
        For Each intent In intents
            Dim geometry = intent.Geometry

            If geometry.Type = ObjectTypeEnum.kDrawingCurveObject Then
                Dim krzywaRysunku = DirectCast(geometry, DrawingCurve)

                If krzywaRysunku.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Then

                    Dim INTERFACES = SprawdzCzyOtwor(krzywaRysunku)

                    ' A returned set contains only names or placeholders, so in practice any
                    ' element ends the search with True.
                    For Each [INTERFACE] As String In INTERFACES
                        If Not String.IsNullOrEmpty([INTERFACE]) Then
                            Return True
                        End If
                    Next

                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the names of hole features behind a drawing curve's model edge. Nothing, missing
    ''' geometry or non-edge geometry gives an empty set. The HashSet removes repeats, so two faces
    ''' of the same hole yield one name.
    ''' </summary>
    Public Shared Function SprawdzCzyOtwor(oLiniaOtworow As DrawingCurve) As HashSet(Of String)
        Dim otworyNazwyBaz As New HashSet(Of String)

        If oLiniaOtworow Is Nothing OrElse oLiniaOtworow.ModelGeometry Is Nothing Then
            Return otworyNazwyBaz
        End If

        ' =========================================================
        ' 1. OBSŁUGA MODELU GŁÓWNEGO (Część)
        ' =========================================================
        If oLiniaOtworow.ModelGeometry.Type = ObjectTypeEnum.kEdgeObject Then
            ' Each face bordering the edge is examined, and the feature that created that face
            ' decides which names are added.
            Dim krawedz As Edge = oLiniaOtworow.ModelGeometry

            For Each oFace As Face In krawedz.Faces
                Dim feature As PartFeature = oFace.CreatedByFeature

                ' A face made directly by a hole feature contributes that hole's name.
                If feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kHoleFeatureObject Then
                    Dim otworZBazy As HoleFeature = feature
                    otworyNazwyBaz.Add(otworZBazy.Name)

                ElseIf feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kMirrorFeatureObject Then
                    ' A mirrored face contributes the names of the mirror's parents that are
                    ' holes. Non-hole parents add nothing.
                    Dim oMirror As MirrorFeature = feature
                    For Each parent As PartFeature In oMirror.ParentFeatures
                        If parent.Type = ObjectTypeEnum.kHoleFeatureObject Then
                            Dim otworZBazy As HoleFeature = parent
                            otworyNazwyBaz.Add(otworZBazy.Name)
                        End If
                    Next
                ElseIf feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kReferenceFeatureObject Then
                    ' For a reference feature linked to a file, the names of all hole features in
                    ' the referenced part are added, not only those touching this edge. An
                    ' unlinked reference adds the placeholder "REFERENCE".
                    Dim oRefFeature As ReferenceFeature = feature
                    Dim oRefComp = oRefFeature.ReferenceComponent
                    If oRefComp IsNot Nothing AndAlso oRefComp.LinkedToFile Then
                        Dim docDesc = oRefComp.ReferencedDocumentDescriptor
                        If docDesc IsNot Nothing Then
                            Dim oPartDoc As PartDocument = TryCast(docDesc.ReferencedDocument, PartDocument)
                            If oPartDoc IsNot Nothing Then
                                For Each otwor As PartFeature In oPartDoc.ComponentDefinition.Features.HoleFeatures
                                    otworyNazwyBaz.Add(otwor.Name)
                                Next
                            End If
                        End If
                    Else
                        otworyNazwyBaz.Add("REFERENCE")
                    End If
                ElseIf feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kGenericFeatureObject Then
                    ' A face from a generic feature adds the placeholder "IMPORT STEP", so
                    ' CzyZawieraOtwor treats it as a hole.
                    otworyNazwyBaz.Add("IMPORT STEP")
                ElseIf feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kDirectEditFeatureObject Then
                    Dim oDirectEditFeature As DirectEditFeature = feature
                    Dim faceToHoleMap As New Dictionary(Of String, String)

                    ' --- KROK A: Budowanie mapy Twarz -> Otwór z OBSŁUGĄ DUPLIKATÓW ---
                    Dim oPartDef As PartComponentDefinition = feature.Parent
                    ' Maps each hole face's InternalName to the first hole that lists it, in
                    ' feature order. Later holes sharing a face never overwrite the entry. The map
                    ' covers every hole in the part definition owning the feature.
                    For Each otwor As HoleFeature In oPartDef.Features.HoleFeatures
                        For Each oHoleFace As Face In otwor.Faces
                            ' Sprawdzamy, czy nasza mapa ZAWIERA JUŻ klucz dla tej twarzy.
                            If Not faceToHoleMap.ContainsKey(oHoleFace.InternalName) Then
                                ' Dopiero jeśli go NIE MA, dodajemy go do mapy.
                                ' Dzięki temu pierwszy napotkany otwór w Strukturze Modelu
                                ' "obsadza" twarz i wygrywa każdy konflikt.
                                faceToHoleMap.Add(oHoleFace.InternalName, otwor.Name)
                            End If
                        Next
                    Next

                    ' --- KROK B: Sprawdzanie "dziur" edycji bezpośredniej ---
                    For Each oDirectEditOperation As DirectEditOperation In oDirectEditFeature.DirectEditOperations
                        ' Every face of every direct-edit operation is checked, not just faces
                        ' near this edge. Each face whose InternalName belongs to a hole adds that
                        ' hole's name.
                        For Each oDirectEditFace As Face In oDirectEditOperation.Faces
                            Dim uniqueID As String = oDirectEditFace.InternalName

                            If faceToHoleMap.ContainsKey(uniqueID) Then
                                ' Kluczowy przypadek: Twarz należy do otworu (ale jest zmodyfikowana)
                                otworyNazwyBaz.Add(faceToHoleMap(uniqueID))
                            Else
                            End If
                        Next
                    Next
                ElseIf feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kRectangularPatternFeatureObject Then
                    ' Rectangular, circular and sketch-driven patterns are handled alike: only
                    ' parent features that are holes contribute their names.
                    Dim oPatternFeature As RectangularPatternFeature = feature

                    ' Iterujemy po elementach, które zostały powielone
                    For Each oParent In oPatternFeature.ParentFeatures
                        ' Sprawdzamy, czy oryginał to otwór
                        If oParent.Type = ObjectTypeEnum.kHoleFeatureObject Then
                            Dim otwor As HoleFeature = oParent
                            otworyNazwyBaz.Add(otwor.Name)
                        End If
                    Next
                ElseIf feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kCircularPatternFeatureObject Then
                    ' Rzutowanie na wzorzec kołowy
                    Dim oPatternFeature As CircularPatternFeature = feature

                    ' Iterujemy po elementach, które zostały powielone
                    For Each oParent In oPatternFeature.ParentFeatures
                        ' Sprawdzamy, czy oryginał to otwór
                        If oParent.Type = ObjectTypeEnum.kHoleFeatureObject Then
                            Dim otwor As HoleFeature = oParent
                            otworyNazwyBaz.Add(otwor.Name)
                        End If
                    Next
                ElseIf feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kSketchDrivenPatternFeatureObject Then
                    ' Rzutowanie na wzorzec sterowany szkicem
                    Dim oPatternFeature As SketchDrivenPatternFeature = feature

                    ' Iterujemy po elementach, które zostały powielone
                    For Each oParent In oPatternFeature.ParentFeatures
                        ' Sprawdzamy, czy oryginał to otwór
                        If oParent.Type = ObjectTypeEnum.kHoleFeatureObject Then
                            Dim otwor As HoleFeature = oParent
                            otworyNazwyBaz.Add(otwor.Name)
                        End If
                    Next
                End If
            Next
        Else
        End If

        ' Edges whose faces come from other feature types leave the set empty.
        Return otworyNazwyBaz
    End Function

    ''' <summary>
    ''' Returns a new list without the intents whose curve was projected from any section-sketch
    ''' entity. The input list is not changed. Intents whose geometry is not a DrawingCurve are
    ''' always kept. Unlike CreateIntentList, sectionSketches must not be Nothing here.
    ''' </summary>
    Public Shared Function FiltrujIntentZPrzekroju(
            sheet As Sheet,
            intents As List(Of GeometryIntent),
            sectionSketches As List(Of DrawingSketch)
        ) As List(Of GeometryIntent)

        Dim sketchedCurves As New HashSet(Of DrawingCurve)()

        For Each sketch In sectionSketches
            For Each sketchEntity As SketchEntity In sketch.SketchEntities
                For Each sheetView As DrawingView In sheet.DrawingViews
                    For Each drawingCurve As DrawingCurve In sheetView.DrawingCurves()
                        If drawingCurve.ModelGeometry Is sketchEntity Then
                            sketchedCurves.Add(drawingCurve)
                        End If
                    Next
                Next
            Next
        Next

        ' --- KROK 2: Filtrowanie intentów ---
        Return intents.Where(
                Function(i) As Boolean
                    ' TryCast yields Nothing for non-curve geometry, and the Is Nothing branch
                    ' then keeps such intents instead of throwing.
                    Dim curve = TryCast(i.Geometry, DrawingCurve)

                    ' Dla każdego intentu sprawdzamy, czy jego geometria
                    ' NIE JEST element naszego pre-obliczonego zbioru szkicu.
                    Return curve Is Nothing OrElse Not sketchedCurves.Contains(curve)
                End Function
            ).ToList()

    End Function

    ''' <summary>
    ''' Groups intents into rows whose sheet Y differs from the row's first Y by less than 0.001,
    ''' and keeps one intent per row. For the view named "WIDOK PRAWY" the kept intent is the one
    ''' with the smallest X; otherwise it is the one with the largest X. Example: Y values 5.0000,
    ''' 5.0008 and 5.0015 form two rows, because 5.0015 is compared with the key 5.0000, not with
    ''' 5.0008.
    ''' </summary>
    Public Shared Function FiltrujDlaVertical(points As ObjectCollection, viewName As String, oTO As TransientObjects) As ObjectCollection
        Dim filtered As ObjectCollection = oTO.CreateObjectCollection()

        Dim groupedPoints As New Dictionary(Of Double, GeometryIntent)()
        Dim yTolerance As Double = 0.001
        ' The view name must match this exact text, and any other name uses the largest-X rule.
        Dim isRightView As Boolean = (viewName = "WIDOK PRAWY")

        For Each intent As GeometryIntent In points
            Dim yValue As Double = intent.PointOnSheet.Y
            Dim xValue As Double = intent.PointOnSheet.X

            Dim matchedY As Double? = Nothing
            ' Rows are searched linearly and the first key within tolerance wins, so the cost
            ' grows with points × rows.
            For Each existingY As Double In groupedPoints.Keys
                If Math.Abs(existingY - yValue) < yTolerance Then
                    matchedY = existingY
                    Exit For
                End If
            Next

            If matchedY.HasValue Then
                Dim existingIntent = groupedPoints(matchedY.Value)
                Dim existingX = existingIntent.PointOnSheet.X

                ' A replacement needs a strictly better X, so on ties the intent seen first stays.
                If (isRightView AndAlso xValue < existingX) OrElse
                    (Not isRightView AndAlso xValue > existingX) Then
                    groupedPoints(matchedY.Value) = intent
                End If
            Else
                ' A new row is keyed by the Y of its first intent, and that key never changes even
                ' when the row's intent is replaced.
                groupedPoints.Add(yValue, intent)
            End If
        Next

        For Each intent In groupedPoints.Values
            filtered.Add(intent)
        Next

        Return filtered
    End Function

    ''' <summary>
    ''' Does the same as FiltrujDlaVertical with the axes swapped. Intents are grouped into columns
    ''' by X within 0.001 of the column's first X, and the intent with the highest Y is kept. An
    ''' equal Y keeps the earlier intent.
    ''' </summary>
    Public Shared Function FiltrujDlaHorizontal(points As ObjectCollection, oTO As TransientObjects) As ObjectCollection
        Dim filtered As ObjectCollection = oTO.CreateObjectCollection()
        Dim groupedPoints As New Dictionary(Of Double, GeometryIntent)()
        Const xTolerance As Double = 0.001

        ' Filtruj punkty do mapy
        For Each intent As GeometryIntent In points
            Dim xValue As Double = intent.PointOnSheet.X
            Dim yValue As Double = intent.PointOnSheet.Y

            Dim matchedX As Double? = Nothing

            ' Znajdź punkt z zbliżoną wartością X
            For Each existingX As Double In groupedPoints.Keys
                If Math.Abs(existingX - xValue) < xTolerance Then
                    matchedX = existingX
                    Exit For
                End If
            Next

            If matchedX.HasValue Then
                ' The stored intent's Y is the comparison base, while the dictionary key keeps the
                ' column's first X.
                Dim existingIntent As GeometryIntent = groupedPoints(matchedX.Value)
                Dim existingY As Double = existingIntent.PointOnSheet.Y

                ' Bierzemy punkt z WYŻSZĄ wartością Y
                If yValue > existingY Then
                    groupedPoints(matchedX.Value) = intent
                End If
            Else
                groupedPoints.Add(xValue, intent)
            End If
        Next

        ' Dodaj gruped punkty do kolekcji wyjściowej
        For Each intent As GeometryIntent In groupedPoints.Values
            filtered.Add(intent)
        Next

        Return filtered
    End Function

    ''' <summary>
    ''' Builds intents of eight kinds for every curve of the view and keeps those whose sheet point
    ''' lies on their curve. A missing view, curves that cannot be read or zero curves return
    ''' Nothing rather than an empty list, so callers must test for Nothing.
    ''' </summary>
    Public Shared Function GetViewIntentsOnGeometry(oView As DrawingView) As List(Of GeometryIntent)
        If oView Is Nothing Then Return Nothing

        Dim oDrawingCurves As DrawingCurvesEnumerator = Nothing
        Try
            oDrawingCurves = oView.DrawingCurves()
        Catch
        End Try
        If oDrawingCurves Is Nothing OrElse oDrawingCurves.Count = 0 Then Return Nothing

        Dim resultIntents As New List(Of GeometryIntent)()
        ' The view's Parent is used as the sheet that creates the intents.
        Dim oSheet = oView.Parent

        ' Kinds that do not apply to a curve type throw or give Nothing, and they are skipped
        ' below.
        Dim pointIntentTypes As PointIntentEnum() = {
            PointIntentEnum.kCenterPointIntent,
            PointIntentEnum.kCircularRightPointIntent,
            PointIntentEnum.kCircularTopPointIntent,
            PointIntentEnum.kCircularBottomPointIntent,
            PointIntentEnum.kCircularLeftPointIntent,
            PointIntentEnum.kEndPointIntent,
            PointIntentEnum.kMidPointIntent,
            PointIntentEnum.kStartPointIntent
        }

        For Each curve As DrawingCurve In oDrawingCurves
            For Each pointIntent In pointIntentTypes
                Dim intent As GeometryIntent = Nothing
                Try
                    ' A failed creation leaves intent as Nothing and only that kind is skipped.
                    ' The loop goes on with the next kind.
                    intent = oSheet.CreateGeometryIntent(curve, pointIntent)
                Catch
                End Try

                If intent IsNot Nothing Then
                    ' 1. Z intentu wyciągamy punkt 2D
                    Dim point2D As Point2d = intent.PointOnSheet
                    If point2D Is Nothing Then Continue For

                    ' 2. Przygotowujemy płaską tablicę 2 elementów: [X, Y]
                    Dim points(1) As Double
                    points(0) = point2D.X ' Współrzędna X
                    points(1) = point2D.Y ' Współrzędna Y

                    ' 3. Przygotowujemy puste tablice na parametry wyjściowe
                    Dim param(-1) As Double
                    Dim posOnCurve(-1) As Double
                    Dim tangent(-1) As Double
                    Dim SolutionNature(-1) As SolutionNatureEnum

                    ' 4. Wywołujemy metodę
                    Try
                        curve.Evaluator2D.GetParamAtPoint(points, param, posOnCurve, tangent, SolutionNature)
                    Catch ex As Exception
                        Continue For
                    End Try

                    ' 5. Sprawdzamy wynik dla naszego punktu (w tablicy SolutionNature, pod indeksem [0])
                    If SolutionNature(0) = SolutionNatureEnum.kNotOnEntitySolution Then
                        ' This on-curve test is the same one IntentIsOnCurve performs, but it is
                        ' applied to every kind, including the center and midpoint.
                        Continue For
                    Else
                    End If

                    ' Jeśli punkt jest na krzywej, dodajemy go do listy
                    resultIntents.Add(intent)
                End If
            Next
        Next

        ' One curve can contribute several intents, for example the four quadrants of a full
        ' circle that all pass the test.
        Return resultIntents
    End Function

    ''' <summary>
    ''' Reports whether any intent in the collection lies within tolerance of the new intent on both
    ''' X and Y separately, which is a square window, strict on the edge. Example with tolerance
    ''' 0.01: (1, 1) and (1.005, 1.009) are duplicates.
    ''' </summary>
    Public Shared Function CzyPunktJestDuplikatem(collection As ObjectCollection, newIntent As GeometryIntent, tolerance As Double) As Boolean
        For Each intent As GeometryIntent In collection
            Dim existingPoint = intent.PointOnSheet
            Dim newPoint = newIntent.PointOnSheet

            ' Sprawdzamy, czy odległość w X i Y jest mniejsza niż tolerancja
            ' Jeśli tak, to uznajemy punkty za duplikaty
            If Math.Abs(existingPoint.X - newPoint.X) < tolerance AndAlso
               Math.Abs(existingPoint.Y - newPoint.Y) < tolerance Then
                Return True ' Punkt jest duplikatem
            End If
        Next

        Return False ' Punkt nie jest duplikatem
    End Function

    ''' <summary>
    ''' Uses the true distance from DistanceTo, so the tolerance is a circle rather than the square
    ''' window used by the other duplicate checks. An empty list gives False.
    ''' </summary>
    Public Shared Function IsPointInList(point As Inventor.Point2d, list As List(Of Inventor.Point2d), tolerance As Double) As Boolean
        For Each otherPoint In list
            Dim distance = point.DistanceTo(otherPoint)

            If distance < tolerance Then
                Return True ' Punkt jest już w liście
            End If
        Next

        Return False ' Punkt nie znajduje się w liście
    End Function

    ''' <summary>
    ''' Returns False when any used point is within tolerance on both axes, meaning the spot is
    ''' taken.
    ''' </summary>
    Private Shared Function IsTextPositionAvailable(textPoint As Inventor.Point2d, usedPoints As List(Of Inventor.Point2d), tolerance As Double) As Boolean
        For Each usedPoint In usedPoints
            If Math.Abs(textPoint.X - usedPoint.X) < tolerance AndAlso
                   Math.Abs(textPoint.Y - usedPoint.Y) < tolerance Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Tries up to five moves upward by 1.5 × adjustedScale until the point leaves the used spots.
    ''' If that fails, it restarts from the original point and tries up to five moves downward.
    ''' Example: a scale of 0.2 gives steps of 0.3, so the point can move up to 1.5 up or down. If
    ''' every try is taken, the last downward point is returned anyway.
    ''' </summary>
    Public Shared Function AdjustTextPosition(textPoint As Inventor.Point2d, usedPoints As List(Of Inventor.Point2d), adjustedScale As Double, tg As Inventor.TransientGeometry) As Inventor.Point2d
        Dim yStep = 1.5 * adjustedScale
        Dim adjustedPoint = textPoint
        Dim maxShiftAttempts = 5

        ' Przesunięcie w górę
        Dim attempts = 0
        ' The availability test uses a fixed 0.001 window, independent of the step size.
        While Not IsTextPositionAvailable(adjustedPoint, usedPoints, 0.001) AndAlso attempts < maxShiftAttempts
            adjustedPoint = tg.CreatePoint2d(adjustedPoint.X, adjustedPoint.Y + yStep)
            attempts += 1
        End While

        ' Jeśli nadal nie znaleziono wolnego miejsca, przesuń w dół
        If Not IsTextPositionAvailable(adjustedPoint, usedPoints, 0.001) Then
            ' The downward search starts from the original point, not from the last upward
            ' position.
            adjustedPoint = textPoint
            attempts = 0
            While Not IsTextPositionAvailable(adjustedPoint, usedPoints, 0.001) AndAlso attempts < maxShiftAttempts
                adjustedPoint = tg.CreatePoint2d(adjustedPoint.X, adjustedPoint.Y - yStep)
                attempts += 1
            End While
        End If

        Return adjustedPoint
    End Function

    ''' <summary>
    ''' Turns each intent into a point shifted right by half its curve's range-box width plus a 0.1
    ''' margin. Example: a circle spanning X 2 to 3 with the intent at X 2.5 gives X 3.1. The list
    ''' is returned, and the result has one point per intent, in the same order.
    ''' </summary>
    Public Shared Function UpdatePointsWithRadiusX(OtworyDoPrzekroju As List(Of GeometryIntent), tg As TransientGeometry)
        Dim points2DList As New List(Of Point2d)()

        For Each oIntent As GeometryIntent In OtworyDoPrzekroju
            Dim oPoint As Point2d = oIntent.PointOnSheet
            Dim oRangeBox = oIntent.Geometry.Evaluator2D.RangeBox
            ' Half the box width equals the radius only for a full circle. For an arc, the value
            ' reflects the arc's own extent.
            Dim radius As Object = (oRangeBox.MaxPoint.X - oRangeBox.MinPoint.X) / 2  ' Promień łuku

            ' Dodaj promień do oPoint.X
            Dim marginDisplacement As Double = 0.1
            Dim updatedPointX As Double = oPoint.X + radius + marginDisplacement
            Dim updatedPoint2d As Point2d = tg.CreatePoint2d(updatedPointX, oPoint.Y)
            points2DList.Add(updatedPoint2d)
        Next

        Return points2DList
    End Function

    ''' <summary>
    ''' Inserts a corner point between each pair of neighbours, so the path moves first along Y and
    ''' then along X. Example: [A, B, C] becomes [A, (A.X, B.Y), B, (B.X, C.Y), C]. Lists with fewer
    ''' than two points are left unchanged.
    ''' </summary>
    Public Shared Sub InsertPointsX(points2DList As List(Of Inventor.Point2d), oTg As Inventor.TransientGeometry)
        If points2DList.Count < 2 Then
            Return
        End If

        Dim i As Integer = 1
        While i <= points2DList.Count - 1
            Dim point1 As Point2d = points2DList(i)
            Dim point2 As Point2d = points2DList(i - 1)

            ' Obliczenie punktu na przecięciu linii
            Dim newPoint As Point2d = oTg.CreatePoint2d(point2.X, point1.Y)
            ' Inserting at i pushes point1 to i + 1, so the next original pair starts two places
            ' on.
            points2DList.Insert(i, newPoint)

            ' Count grows inside the loop, and the While condition reads it again on each pass, so
            ' every original pair is handled exactly once.
            i += 2
        End While
    End Sub

    ''' <summary>
    ''' Does the same as InsertPointsX with the corner reversed: the corner takes point1's X and
    ''' point2's Y, so the path moves first along X and then along Y.
    ''' </summary>
    Public Shared Sub InsertPointsY(points2DList As List(Of Inventor.Point2d), oTg As Inventor.TransientGeometry)

        If points2DList.Count < 2 Then
            Return
        End If

        Dim i As Integer = 1
        While i <= points2DList.Count - 1
            Dim point1 As Point2d = points2DList(i)
            Dim point2 As Point2d = points2DList(i - 1)

            ' Obliczenie punktu na przecięciu linii
            Dim newPoint As Point2d = oTg.CreatePoint2d(point1.X, point2.Y)
            points2DList.Insert(i, newPoint)

            i += 2
        End While
    End Sub

    ''' <summary>
    ''' Adds a start point left of the view, at the view's left edge minus the margin and the first
    ''' point's Y. It then sorts by X and appends an end point right of the view with the last
    ''' point's Y. Example: center X 10, width 8, margin 1 gives X 5 and X 15. An empty list is left
    ''' unchanged. The caller's list is replaced by the new sorted list.
    ''' </summary>
    Public Shared Sub AddAndSortPointsX(ByRef points2DList As List(Of Inventor.Point2d), oView As Inventor.DrawingView, oTg As Inventor.TransientGeometry, marginSectionX As Double)
        If points2DList.Count > 0 Then
            ' Pobierz współrzędną Y pierwszego punktu
            Dim yFirstPoint As Double = points2DList(0).Y

            ' Utwórz nowy punkt
            Dim newPoint As Point2d = oTg.CreatePoint2d(oView.Center.X - oView.Width / 2 - marginSectionX, yFirstPoint)
            points2DList.Add(newPoint)

            ' Posortuj listę na podstawie wartości X
            points2DList = points2DList.OrderBy(Function(point) point.X).ToList()

            ' Dodaj punkt kontrolny na podstawie ostatniego punktu
            Dim yLastPoint As Double = points2DList.Last().Y ' Pobierz wartość Y ostatniego punktu
            ' The end point is added after sorting, so it is always last, whatever its X.
            Dim newControlPoint As Point2d = oTg.CreatePoint2d(oView.Center.X + oView.Width / 2 + marginSectionX, yLastPoint)
            points2DList.Add(newControlPoint)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Does the same as AddAndSortPointsX on the vertical axis: it adds a start point below the
    ''' view's bottom edge minus the margin, sorts by Y, and appends an end point above the top edge
    ''' at the last point's X.
    ''' </summary>
    Public Shared Sub AddAndSortPointsY(ByRef points2DList As List(Of Inventor.Point2d), oView As Inventor.DrawingView, oTg As Inventor.TransientGeometry, marginSectionY As Double)
        If points2DList.Count > 0 Then
            ' Pobierz współrzędną X pierwszego punktu
            Dim xFirstPoint As Double = points2DList(0).X

            ' Utwórz nowy punkt
            Dim newPointY As Point2d = oTg.CreatePoint2d(xFirstPoint, oView.Center.Y - oView.Height / 2 - marginSectionY)
            points2DList.Add(newPointY)

            ' Posortuj listę na podstawie wartości Y
            points2DList = points2DList.OrderBy(Function(point) point.Y).ToList()

            ' Dodaj punkt kontrolny na podstawie ostatniego punktu
            Dim xLastPoint As Double = points2DList.Last().X ' Pobierz wartość X ostatniego punktu
            Dim newControlPointY As Point2d = oTg.CreatePoint2d(xLastPoint, oView.Center.Y + oView.Height / 2 + marginSectionY)
            points2DList.Add(newControlPointY)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Does the same as UpdatePointsWithRadiusX but upward: the shift is half the range-box height
    ''' plus 0.1, and X stays unchanged.
    ''' </summary>
    Public Shared Function UpdatePointsWithRadiusY(selectedGeometryList As List(Of GeometryIntent), oTg As TransientGeometry)
        Dim points2DList As New List(Of Point2d)

        For Each oIntent As GeometryIntent In selectedGeometryList
            Dim oPoint As Point2d = oIntent.PointOnSheet
            Dim oRangeBox = oIntent.Geometry.Evaluator2D.RangeBox
            Dim radius As Object = (oRangeBox.MaxPoint.Y - oRangeBox.MinPoint.Y) / 2

            ' Dodaj promień do oPoint.Y
            Dim marginDisplacement As Double = 0.1
            Dim updatedPointY As Double = oPoint.Y + radius + marginDisplacement
            Dim updatedPoint2d As Point2d = oTg.CreatePoint2d(oPoint.X, updatedPointY)
            points2DList.Add(updatedPoint2d)

        Next

        Return points2DList
    End Function

    ''' <summary>
    ''' Keeps the first point of each cluster whose X and Y both differ by less than the tolerance,
    ''' and preserves the original order. The caller's list is then replaced by the new list. The
    ''' cost grows with the square of the point count.
    ''' </summary>
    Public Shared Sub RemoveDuplicatesFromPointsList(ByRef points2DList As List(Of Point2d), tolerancja As Double)
        Dim uniquePoints As New List(Of Point2d)

        For Each point As Point2d In points2DList
            Dim isDuplicate As Boolean = False

            ' Sprawdź, czy punkt już istnieje w uniquePoints z uwzględnieniem tolerancji
            For Each existingPoint As Point2d In uniquePoints
                ' Each point is compared only with points already kept, so a point near a dropped
                ' one can still survive if it is outside every kept point's window.
                If Math.Abs(existingPoint.X - point.X) < tolerancja AndAlso
                   Math.Abs(existingPoint.Y - point.Y) < tolerancja Then
                    isDuplicate = True
                    Exit For
                End If
            Next

            ' Dodaj punkt do listy unikalnych, jeśli nie jest duplikatem
            If Not isDuplicate Then
                uniquePoints.Add(point)
            End If
        Next

        ' Zaktualizuj listę wskaźnikiem do uniquePoints bez duplikatów
        points2DList = uniquePoints
    End Sub

    ''' <summary>
    ''' Adds a ground constraint to every line and merges each line's end point with the next line's
    ''' start point, so the lines form one fixed, connected chain. The list order must match the
    ''' path order.
    ''' </summary>
    Public Shared Sub DodanieWiazanSzkicu(ByRef sketchLinesList As List(Of SketchLine), oSketch As DrawingSketch)
        ' Dodanie wiązań pomiędzy liniami
        For i As Integer = 0 To sketchLinesList.Count - 1
            oSketch.GeometricConstraints.AddGround(sketchLinesList(i))

            If i < sketchLinesList.Count - 1 Then
                Dim oGeomSkSP1 As SketchPoint = sketchLinesList(i).EndSketchPoint
                Dim oGeomSkSP2 As SketchPoint = sketchLinesList(i + 1).StartSketchPoint

                ' Merge joins the two sketch points into one shared point. This relies on
                ' consecutive lines meeting where DrawLine placed them.
                oGeomSkSP1.Merge(oGeomSkSP2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts sheet points to sketch space and adds a line between each consecutive pair. With n
    ''' points, n − 1 lines are appended to the caller's list, which is also returned. At least one
    ''' point is needed, because index 0 is read before the loop.
    ''' </summary>
    Public Shared Function DrawLine(ByRef points2DList As List(Of Point2d), oSketch As Sketch, ByRef sketchLinesList As List(Of SketchLine))
        ' Rysowanie linii
        Dim prevScreenPoint = oSketch.SheetToSketchSpace(points2DList(0))
        Dim currScreenPoint As Point2d

        For i As Integer = 1 To points2DList.Count - 1
            currScreenPoint = oSketch.SheetToSketchSpace(points2DList(i))
            Dim currSketchLine As SketchLine = oSketch.SketchLines.AddByTwoPoints(prevScreenPoint, currScreenPoint)
            sketchLinesList.Add(currSketchLine)
            prevScreenPoint = currScreenPoint ' Ustaw bieżący punkt jako poprzedni dla kolejnej iteracji
        Next

        Return sketchLinesList
    End Function

    ''' <summary>
    ''' Evaluates the surface normal at the face's PointOnFace and returns it as a vector.
    ''' </summary>
    Public Shared Function GetNormalVectorAtPoint(face As Inventor.Face, tg As Inventor.TransientGeometry) As Inventor.Vector
        Dim evaluator = face.Evaluator
        Dim pointOnFace = face.PointOnFace

        Dim param(2) As Double
        param(0) = pointOnFace.X
        param(1) = pointOnFace.Y
        param(2) = pointOnFace.Z

        Dim norm(2) As Double
        ' The evaluator reads the point as three coordinates and fills norm with the normal's
        ' three components.
        evaluator.GetNormalAtPoint(param, norm)

        Return tg.CreateVector(norm(0), norm(1), norm(2))
    End Function

End Class
