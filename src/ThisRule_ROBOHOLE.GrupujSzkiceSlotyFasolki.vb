' Groups a sketch's circles and slot-shaped closed paths into center points keyed by diameter,
' then turns each group into hole features or slot cuts. GrupujSzkice rebuilds the shared
' GroupedHole dictionary, and UtworzSlotyLubFasolki must run after it, because it reads that
' dictionary. For each diameter key it asks HoleMapResolver for a hole type and spec, then either
' calls a hole routine on the grouped points or draws slot or keyhole profiles around them and
' cuts them by extrusion. The key helpers build rounded, invariant-culture strings so that
' identical geometry yields identical text. The face helpers match FaceProxy lists against
' RoboSimplifiedSourceFeature entries by native face identity.
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "old"

    ''' <summary>
    ''' Builds an identity string for a circular edge in sketch coordinates from its center, its
    ''' radius rounded to 6 decimals, and its two endpoints. The endpoints are sorted, so the same
    ''' arc gives the same key whichever way it runs. Non-arc geometry, a failed projection or any
    ''' exception returns an empty string, which callers must treat as no key.
    ''' </summary>
    Private Function BuildProjectedArcKey(ed As Inventor.Edge, sketch As PlanarSketch) As String
        Try
            Dim arc = TryCast(ed.Geometry, Inventor.Arc3d)
            If arc Is Nothing Then Return ""

            ' Center and endpoints are mapped into sketch space, while the radius is taken
            ' unchanged from the model arc.
            Dim center2d = sketch.ModelToSketchSpace(arc.Center)
            Dim p0_2d = sketch.ModelToSketchSpace(arc.StartPoint)
            Dim p1_2d = sketch.ModelToSketchSpace(arc.EndPoint)

            If center2d Is Nothing OrElse p0_2d Is Nothing OrElse p1_2d Is Nothing Then
                Return ""
            End If

            Dim k0 As String = FormatPoint2dKey(p0_2d)
            Dim k1 As String = FormatPoint2dKey(p1_2d)

            Dim endsKey As String
            ' Endpoints are ordered by ordinal text, not by number. For example, k0 "7.5|0" and k1
            ' "12.5|0" give endsKey "12.5|0|7.5|0", because "1" sorts before "7".
            If String.CompareOrdinal(k0, k1) <= 0 Then
                endsKey = k0 & "|" & k1
            Else
                endsKey = k1 & "|" & k0
            End If

            ' For center (10,0), radius 2.5 and ends (7.5,0) and (12.5,0), the result is
            ' "A|10|0|2.5|12.5|0|7.5|0".
            Return "A|" &
               FormatPoint2dKey(center2d) & "|" &
               Math.Round(arc.Radius, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" &
               endsKey

        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Rounds each coordinate to 6 decimals (Math.Round's default midpoint-to-even) and formats it
    ''' with invariant culture, so the decimal separator is always a dot. Coordinates that differ
    ''' only beyond the sixth decimal give the same text; 1.0000004 and 1.0000001 both become "1". A
    ''' Nothing point gives an empty string.
    ''' </summary>
    Private Function FormatPoint2dKey(p As Point2d) As String
        If p Is Nothing Then Return ""
        Return Math.Round(p.X, 6).ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" &
           Math.Round(p.Y, 6).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the simplified features that pass ShouldUseSimplifiedProjectionFeature and own at
    ''' least one of the source faces, added through AddSimplifiedFeatureUnique in the order of
    ''' simplifiedFeatures. Nothing or empty input on either side returns an empty list rather than
    ''' Nothing.
    ''' </summary>
    Private Function FindSimplifiedFeaturesForSourceFaces(sourceFaces As List(Of FaceProxy), simplifiedFeatures As List(Of RoboSimplifiedSourceFeature)) As List(Of RoboSimplifiedSourceFeature)
        Dim result As New List(Of RoboSimplifiedSourceFeature)

        If sourceFaces Is Nothing OrElse sourceFaces.Count = 0 Then Return result
        If simplifiedFeatures Is Nothing OrElse simplifiedFeatures.Count = 0 Then Return result

        For Each feature In simplifiedFeatures
            If feature Is Nothing Then Continue For
            If Not ShouldUseSimplifiedProjectionFeature(feature) Then Continue For

            If DoesAnySourceFaceBelongToSimplifiedFeature(sourceFaces, feature) Then
                AddSimplifiedFeatureUnique(result, feature)
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' A feature matches when its SeedFace, or any entry in its Faces, is the same native face as
    ''' any source face according to AreSameNativeFace. The method returns at the first match, and
    ''' Nothing entries are skipped.
    ''' </summary>
    Private Function DoesAnySourceFaceBelongToSimplifiedFeature(sourceFaces As List(Of FaceProxy), feature As RoboSimplifiedSourceFeature) As Boolean
        If sourceFaces Is Nothing OrElse feature Is Nothing Then Return False

        For Each sourceFace In sourceFaces
            If sourceFace Is Nothing Then Continue For

            If feature.SeedFace IsNot Nothing AndAlso AreSameNativeFace(feature.SeedFace, sourceFace) Then
                Return True
            End If

            If feature.Faces IsNot Nothing Then
                For Each f In feature.Faces
                    If f Is Nothing Then Continue For
                    If AreSameNativeFace(f, sourceFace) Then
                        Return True
                    End If
                Next
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Uses the same SeedFace-then-Faces matching for a single face against a list of features, but
    ''' applies no ShouldUseSimplifiedProjectionFeature filter. Every non-Nothing feature in the
    ''' list is considered.
    ''' </summary>
    Private Function IsFaceCoveredBySimplifiedFeatures(face As FaceProxy, features As List(Of RoboSimplifiedSourceFeature)) As Boolean
        If face Is Nothing Then Return False
        If features Is Nothing OrElse features.Count = 0 Then Return False

        For Each feature In features
            If feature Is Nothing Then Continue For

            If feature.SeedFace IsNot Nothing AndAlso AreSameNativeFace(feature.SeedFace, face) Then
                Return True
            End If

            If feature.Faces IsNot Nothing Then
                For Each f In feature.Faces
                    If f Is Nothing Then Continue For
                    If AreSameNativeFace(f, face) Then
                        Return True
                    End If
                Next
            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' Fills GroupedHole with one ObjectCollection of SketchPoints per diameter key. The key is the
    ''' resolver's TargetDiameter, or the drawn diameter when resolver is Nothing. Circles are
    ''' grouped in the Otwor and Fasolka modes, while closed paths of two arcs and two lines are
    ''' added only in Otwor mode.
    ''' </summary>
    Private Sub GrupujSzkice(Sketch As PlanarSketch,
                         activeMode As RoboHoleMode,
                         resolver As HoleMapResolver,
                         makeThreadFromRanges As Boolean)

        ' A fresh dictionary on every call keeps points from an earlier pass out of this one. Keys
        ' are Doubles compared exactly, so 8 and 8.0000001 would form separate groups.
        GroupedHole = New Dictionary(Of Double, ObjectCollection)
        Dim tg As TransientObjects = ThisApplication.TransientObjects
        ' Creates the collection for a key the first time that key is seen, then appends the
        ' point.
        Dim addGroupedPoint As Action(Of Double, Object) =
        Sub(keyDiameter As Double, pointObj As Object)
            Dim col As ObjectCollection = Nothing
            If Not GroupedHole.TryGetValue(keyDiameter, col) Then
                col = tg.CreateObjectCollection()
                GroupedHole.Add(keyDiameter, col)
            End If
            col.Add(pointObj)
        End Sub

        ' Only TargetDiameter is used from the resolve result; makeThreadFromRanges is passed
        ' through unchanged.
        Dim resolveDiameterTarget As Func(Of Double, Double) =
        Function(drawingDiameter As Double) As Double
            If resolver Is Nothing Then
                Return drawingDiameter
            End If
            Return resolver.Resolve(drawingDiameter, makeThreadFromRanges).TargetDiameter
        End Function

        If activeMode = RoboHoleMode.Otwor OrElse activeMode = RoboHoleMode.Fasolka Then
            ' The duplicate key is the center plus the drawn diameter. Two circles both centered
            ' at (5,5) with diameter 6 give "5|5|6", so only the first is grouped, while
            ' concentric circles of different sizes are both kept.
            Dim seenCircles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each circle As SketchCircle In Sketch.SketchCircles
                Dim drawingDiameter As Double = circle.Radius * 2
                ' Deduplication uses the drawn diameter, but grouping uses the resolved target.
                ' Two different drawn sizes that resolve to the same target therefore end up in
                ' one collection.
                Dim targetDiameter As Double = resolveDiameterTarget(drawingDiameter)
                Dim dupKey As String =
                FormatPoint2dKey(circle.CenterSketchPoint.Geometry) & "|" &
                Math.Round(drawingDiameter, 6).ToString(System.Globalization.CultureInfo.InvariantCulture)

                If seenCircles.Contains(dupKey) Then Continue For
                seenCircles.Add(dupKey)
                ' The circle's own center point is grouped; no new sketch point is created for
                ' circles.
                addGroupedPoint(targetDiameter, circle.CenterSketchPoint)
            Next
        End If

        If activeMode = RoboHoleMode.Otwor Then
            Dim solidProfile As Profile = Nothing
            Try
                ' AddForSolid can throw when the sketch has no closed region. That case is treated
                ' like having no profile: the method returns and keeps the circle groups already
                ' collected.
                solidProfile = Sketch.Profiles.AddForSolid()
            Catch
                solidProfile = Nothing
            End Try
            If solidProfile Is Nothing Then Return

            For Each pathItem As ProfilePath In solidProfile
                If Not pathItem.Closed Then Continue For

                Dim arcs As New List(Of SketchArc)
                Dim lines As New List(Of SketchLine)

                ' Only arcs and lines are counted. Any other entity in a path is ignored and does
                ' not disqualify the path.
                For Each pe As ProfileEntity In pathItem
                    Dim ent As SketchEntity = pe.SketchEntity
                    If TypeOf ent Is SketchArc Then
                        arcs.Add(DirectCast(ent, SketchArc))
                    ElseIf TypeOf ent Is SketchLine Then
                        lines.Add(DirectCast(ent, SketchLine))
                    End If
                Next

                ' Only paths made of exactly two arcs and two lines are treated as slots. A circle
                ' path or a rectangle falls through here, since circles were already handled
                ' above.
                If arcs.Count <> 2 OrElse lines.Count <> 2 Then
                    Continue For
                End If

                Dim r1 As Double = arcs(0).Geometry.Radius
                Dim r2 As Double = arcs(1).Geometry.Radius

                ' Radii within 0.001 sketch units count as equal and are treated as a symmetric
                ' slot, centered by construction. For example, r1 = 0.4 and r2 = 0.4005 give a key
                ' diameter of 0.8.
                If Math.Abs(r1 - r2) <= 0.001 Then

                    Dim oneFeatureD As Double = r1 * 2
                    Dim targetDiameter As Double = resolveDiameterTarget(oneFeatureD)
                    Dim slotCenterPoint As SketchPoint =
                    CreateSlotCenterPointByConstruction(Sketch, arcs, lines, True)
                    addGroupedPoint(targetDiameter, slotCenterPoint)

                Else
                    ' With unequal radii, the point goes on the smaller arc's center. For r1 = 0.5
                    ' and r2 = 0.3, arcs(1) is chosen and the key diameter is 0.6; on a tie within
                    ' the else branch, arcs(0) wins.
                    Dim smallerArc As SketchArc = If(r1 <= r2, arcs(0), arcs(1))
                    Dim keyDiameter As Double = smallerArc.Geometry.Radius * 2
                    Dim targetDiameter As Double = resolveDiameterTarget(keyDiameter)

                    Dim gc As Point2d = smallerArc.Geometry.Center
                    Dim skPt As SketchPoint = Sketch.SketchPoints.Add(gc, False)
                    ' Grounding holds the new point fixed against later constraint solves.
                    Sketch.GeometricConstraints.AddGround(skPt)
                    addGroupedPoint(targetDiameter, skPt)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Finds a slot's center as the intersection of the line through the two arc centers and the
    ''' line through the midpoints of the two straight sides, then adds a grounded SketchPoint
    ''' there. For arc centers (0,0) and (4,0) with side midpoints (2,1) and (2,-1), the lines y=0
    ''' and x=2 meet at (2,0).
    ''' </summary>
    Private Function CreateSlotCenterPointByConstruction(
        sketch As PlanarSketch,
        arcs As List(Of SketchArc),
        lines As List(Of SketchLine),
        Optional keepConstruction As Boolean = False) As SketchPoint

        If sketch Is Nothing Then Throw New ArgumentNullException(NameOf(sketch))
        ' Wrong counts throw instead of returning Nothing, so GrupujSzkice only calls this after
        ' checking for two arcs and two lines.
        If arcs Is Nothing OrElse arcs.Count <> 2 Then Throw New Exception("Fasolka musi zawierać dokładnie 2 łuki.")
        If lines Is Nothing OrElse lines.Count <> 2 Then Throw New Exception("Fasolka musi zawierać dokładnie 2 linie.")

        Dim tg As TransientGeometry = ThisApplication.TransientGeometry

        Dim oneArcCenter As SketchPoint = arcs(0).CenterSketchPoint
        Dim SecondArcCenter As SketchPoint = arcs(1).CenterSketchPoint

        If oneArcCenter Is Nothing OrElse SecondArcCenter Is Nothing Then
            Throw New Exception("Nie udało się pobrać środków łuków fasolki.")
        End If

        Dim midPtL1 As Point2d = lines(0).Geometry.MidPoint
        Dim midPtL2 As Point2d = lines(1).Geometry.MidPoint

        ' The side midpoints become grounded sketch points so that the helper line can be drawn
        ' between fixed sketch points.
        Dim midSkL1 As SketchPoint = sketch.SketchPoints.Add(midPtL1, False)
        Dim midSkL2 As SketchPoint = sketch.SketchPoints.Add(midPtL2, False)

        sketch.GeometricConstraints.AddGround(midSkL1)
        sketch.GeometricConstraints.AddGround(midSkL2)

        ' This line is built on the arcs' existing center points, so it is attached to the slot
        ' geometry itself.
        Dim lineByArcCenters As SketchLine = sketch.SketchLines.AddByTwoPoints(oneArcCenter, SecondArcCenter)
        lineByArcCenters.Construction = True

        Dim lineByMidPts As SketchLine = sketch.SketchLines.AddByTwoPoints(midSkL1, midSkL2)
        lineByMidPts.Construction = True

        Dim lines_intersect As ObjectsEnumerator = Nothing

        Try
            ' The intersection is computed on the lines' transient 2D geometry. An exception is
            ' rethrown with its message appended, and an empty result throws below.
            lines_intersect = lineByArcCenters.Geometry.IntersectWithCurve(lineByMidPts.Geometry)
        Catch ex As Exception
            Throw New Exception("Nie udało się wyznaczyć przecięcia osi fasolki: " & ex.Message)
        End Try

        If lines_intersect Is Nothing OrElse lines_intersect.Count = 0 Then
            Throw New Exception("Linie pomocnicze fasolki nie przecinają się.")
        End If

        ' ObjectsEnumerator indexing is 1-based, so this takes the first intersection point.
        Dim intersect_point As Point2d = TryCast(lines_intersect.Item(1), Point2d)
        If intersect_point Is Nothing Then
            Throw New Exception("Nie udało się odczytać punktu przecięcia linii fasolki.")
        End If

        Dim centerSketchPoint As SketchPoint = sketch.SketchPoints.Add(intersect_point, False)
        sketch.GeometricConstraints.AddGround(centerSketchPoint)

        ' Each helper is deleted inside its own Try, so one failed delete does not stop the
        ' others. The lines are removed before the midpoints they use, and the grounded center
        ' point always stays.
        If Not keepConstruction Then
            Try
                lineByArcCenters.Delete()
            Catch
            End Try

            Try
                lineByMidPts.Delete()
            Catch
            End Try

            Try
                midSkL1.Delete()
            Catch
            End Try

            Try
                midSkL2.Delete()
            Catch
            End Try
        End If

        Return centerSketchPoint
    End Function
    ''' <summary>
    ''' For every group in GroupedHole, resolves the key with threads enabled and dispatches on the
    ''' mode. In Otwor mode it creates hole features at the grouped points by hole type. In Fasolka
    ''' mode it draws a slot or keyhole around each point, creates holes at the resulting points,
    ''' and cuts the combined profiles by extrusion. It relies on GroupedHole having been filled by
    ''' GrupujSzkice for the same sketch.
    ''' </summary>
    Private Sub UtworzSlotyLubFasolki(targetDef As PartComponentDefinition,
                                      Sketch As PlanarSketch,
                                      typOtworu As String,
                                      typFasolka As String,
                                      resolver As HoleMapResolver,
                                      throughHoles As Boolean,
                                      activeMode As RoboHoleMode,
                                      directionEdgeData As DirectionEdgeSnapshot,
                                      slotHeight As Double,
                                      tapDepthMm As Double,
                                      dowelDepthMm As Double,
                                      buildKey As Boolean,
                                      keyDirectionSign As Integer)

        For Each kvp In GroupedHole
            ' The key is the diameter stored during grouping, which may already be a resolver
            ' output. It is resolved again here with True, whatever makeThreadFromRanges was
            ' during grouping.
            Dim drawingDiameter As Double = kvp.Key
            Dim shapeCollection As ObjectCollection = kvp.Value
            Dim tg As TransientObjects = ThisApplication.TransientObjects

            Dim resolved As HoleResolveResult = Nothing
            If resolver IsNot Nothing Then
                resolved = resolver.Resolve(drawingDiameter, True)
            End If
            ' A group counts as resolved only when the match is exact, the type is not UNKNOWN and
            ' the spec is not blank. Anything else falls back to plain holes sized by the key.
            Dim isResolved As Boolean = resolved IsNot Nothing AndAlso resolved.IsExact AndAlso
                                Not resolved.HoleType.Equals("UNKNOWN", StringComparison.OrdinalIgnoreCase) AndAlso
                                Not String.IsNullOrWhiteSpace(resolved.Spec)
            Dim holeType As String = If(isResolved, resolved.HoleType, "")
            Dim holeSpec As String = If(isResolved, resolved.Spec, "")

            If activeMode = RoboHoleMode.Otwor Then
                If isResolved Then
                    ' THREADED creates a clearance-info hole whose head style comes from
                    ' typOtworu, with both spellings of STOŻEK mapping to the same style. THROUGH
                    ' and SPECIAL_GWINT create tapped holes, either through or to tapDepthMm.
                    ' SPECIAL_KOLEK creates fitted plain holes. Any other type shows a message and
                    ' skips only that group.
                    Select Case holeType.ToUpperInvariant()
                        Case "THREADED"
                            Select Case typOtworu.ToUpperInvariant()
                                Case "IMBUS"
                                    WykonajOtwZClearanceInfo(targetDef, shapeCollection, holeSpec, "IMBUS")
                                Case "STOŻEK", "STOZEK"
                                    WykonajOtwZClearanceInfo(targetDef, shapeCollection, holeSpec, "STOŻEK")
                                Case Else
                                    WykonajOtwZClearanceInfo(targetDef, shapeCollection, holeSpec, "BRAK")
                            End Select
                        Case "THROUGH", "SPECIAL_GWINT"
                            If throughHoles Then
                                WykonajOtwGwintowanyPrzechodni(targetDef, shapeCollection, holeSpec)
                            Else
                                WykonajOtwGwintowanyNieprzechodni(targetDef, shapeCollection, holeSpec, tapDepthMm)
                            End If
                        Case "SPECIAL_KOLEK"
                            If throughHoles Then
                                WykonajOtwZwyklyPrzechodniZPasowaniem(targetDef, shapeCollection, drawingDiameter, holeSpec)
                            Else
                                WykonajOtwZwyklyNieprzechodniZPasowaniem(targetDef, shapeCollection, drawingDiameter, dowelDepthMm, holeSpec)
                            End If
                        Case Else
                            MsgBox("Nieznany typ otworu: " & holeType, vbExclamation)
                    End Select
                Else
                    If throughHoles Then
                        WykonajOtwZwyklyPrzechodni(targetDef, shapeCollection, drawingDiameter)
                    Else
                        ' The blind plain-hole fallback uses dowelDepthMm, not tapDepthMm.
                        WykonajOtwZwyklyNieprzechodni(targetDef, shapeCollection, drawingDiameter, dowelDepthMm)
                    End If
                End If
            ElseIf activeMode = RoboHoleMode.Fasolka Then
                ' These are per-group accumulators. allPointsCollection and Prof1 feed one hole
                ' call and one extrusion on the main sketch, and Prof2Of feeds the offset sketch.
                ' The main, off and Prof2Offset collections are used only when buildKey is set.
                Dim allPointsCollection As ObjectCollection = tg.CreateObjectCollection()
                Dim Prof1 As New List(Of Profile)
                Dim Prof2Of As New List(Of Profile)

                Dim mainPointsCollection As ObjectCollection = tg.CreateObjectCollection()
                Dim offPointsCollection As ObjectCollection = tg.CreateObjectCollection()
                Dim Prof2Offset As New List(Of Profile)

                Dim slotLength As Double = 0
                Dim slotOffsetDistance As Double = 0
                Dim slotWidth As Double = 0
                Dim oneFeatureD = drawingDiameter
                ' Nothing becomes an empty string and the value is trimmed, so the comparisons
                ' below never see Nothing.
                Dim dlFasolki = (If(typFasolka, "").Trim())

                Dim useThreadedSlots As Boolean = isResolved AndAlso
                                                  String.Equals(holeType, "THREADED", StringComparison.OrdinalIgnoreCase)

                Dim offsetSketch As PlanarSketch = Nothing
                ' The extra sketch on the same plane is created only for threaded IMBUS slots
                ' without buildKey, and one is created per diameter group.
                If Not buildKey Then
                    If useThreadedSlots AndAlso dlFasolki.Equals("IMBUS", StringComparison.OrdinalIgnoreCase) Then
                        offsetSketch = targetDef.Sketches.Add(Sketch.PlanarEntity)
                    End If
                End If

                If useThreadedSlots Then
                    Dim slotKeyMode As String = If(buildKey, "IMBUS", dlFasolki)
                    ' The catalog is tried first, then clearance info as a fallback. Only positive
                    ' values override the defaults, so a zero leaves oneFeatureD at the key
                    ' diameter and slotWidth and slotOffsetDistance at 0.
                    If Not TryGetFasolkaDimensionsFromCatalog(holeSpec, slotKeyMode, oneFeatureD, slotWidth, slotOffsetDistance) Then
                        Dim clearanceInfoSlot As HoleClearanceInfo =
                            CreateClearanceInfoSafe(targetDef, "DIN", "Wkręt z łbem walcowym gniazdowym DIN EN ISO 4762", holeSpec)

                        Dim slotDims As Tuple(Of Double, Double, Double) =
                            GetSlotDimensionsFromClearanceInfo(clearanceInfoSlot, slotKeyMode, targetDef, Sketch, shapeCollection)

                        If slotDims IsNot Nothing Then
                            If slotDims.Item1 > 0 Then oneFeatureD = slotDims.Item1
                            If slotDims.Item2 > 0 Then slotWidth = slotDims.Item2
                            If slotDims.Item3 > 0 Then slotOffsetDistance = slotDims.Item3
                        End If
                    End If
                End If

                For Each holePoint As SketchPoint In shapeCollection
                    If buildKey Then
                        Dim keyholeDiameter As Double = drawingDiameter
                        Dim keyholeSizeZ As Double = drawingDiameter * 2
                        If useThreadedSlots Then
                            If oneFeatureD > 0 Then keyholeDiameter = oneFeatureD
                            If slotWidth > 0 Then keyholeSizeZ = slotWidth
                        End If
                        ' The keyhole size must exceed its diameter. A diameter of 6 with a
                        ' slotWidth of 5 becomes a size of 12.
                        If keyholeSizeZ <= keyholeDiameter Then keyholeSizeZ = keyholeDiameter * 2

                        Dim keyholeParts = AddKeyholeToSketchFromSnapshot(Sketch, holePoint, keyholeDiameter,
                                                           keyholeSizeZ, directionEdgeData, slotHeight,
                                                           keyDirectionSign)
                        ' slotLength keeps the value from the last point only, and later serves as
                        ' the diameter of every through hole at the off points in this group.
                        slotLength = keyholeSizeZ
                        If keyholeParts.Item1 IsNot Nothing Then
                            mainPointsCollection.Add(keyholeParts.Item1)
                        End If
                        If keyholeParts.Item2 IsNot Nothing Then
                            offPointsCollection.Add(keyholeParts.Item2)
                        End If
                        If keyholeParts.Item3 IsNot Nothing Then
                            Prof2Offset.Add(keyholeParts.Item3)
                            ' Both branches end the iteration, so the slot drawing below is never
                            ' reached when buildKey is set.
                            Continue For
                        End If
                        Continue For
                    End If

                    Dim slotDiameter As Double = drawingDiameter
                    If useThreadedSlots AndAlso oneFeatureD > 0 Then
                        slotDiameter = oneFeatureD
                    End If

                    ' The three cases draw the same slot; only IMBUS also builds the matching slot
                    ' on the offset sketch.
                    Select Case dlFasolki.ToUpperInvariant()
                        Case "IMBUS"
                            Dim slotTuple = AddSlotsToSketchFromSnapshot(Sketch, holePoint, slotDiameter, directionEdgeData, slotHeight)
                            Dim slotColl As ObjectCollection = slotTuple.Item1
                            Dim slotProf As Profile = slotTuple.Item2

                            If slotColl IsNot Nothing AndAlso slotProf IsNot Nothing Then
                                For Each p As SketchPoint In slotColl
                                    allPointsCollection.Add(p)
                                Next
                                Prof1.Add(slotProf)

                                ' dodaj fasolki (otwory) po przeciwnej stronie, jeśli trzeba
                                If useThreadedSlots AndAlso offsetSketch IsNot Nothing AndAlso slotWidth > 0 Then
                                    Dim slotOffTuple As (ObjectCollection, Profile) = (Nothing, Nothing)
                                    Dim pt1 As SketchPoint = Nothing
                                    Dim pt2 As SketchPoint = Nothing
                                    Dim OfPt1 As SketchPoint = Nothing
                                    Dim OfPt2 As SketchPoint = Nothing

                                    ' ObjectCollection indexing is 1-based, and the first two
                                    ' returned points are used as the slot ends. If projecting a
                                    ' point into offsetSketch fails, a free point with the same
                                    ' sketch coordinates is added there instead.
                                    If slotColl IsNot Nothing AndAlso slotColl.Count >= 2 Then
                                        pt1 = TryCast(slotColl.Item(1), SketchPoint)
                                        pt2 = TryCast(slotColl.Item(2), SketchPoint)
                                    End If

                                    If pt1 IsNot Nothing AndAlso pt2 IsNot Nothing Then
                                        OfPt1 = TryProjectSketchPointToSketch(offsetSketch, pt1)
                                        OfPt2 = TryProjectSketchPointToSketch(offsetSketch, pt2)

                                        If OfPt1 Is Nothing Then
                                            OfPt1 = offsetSketch.SketchPoints.Add(pt1.Geometry, False)
                                        End If

                                        If OfPt2 Is Nothing Then
                                            OfPt2 = offsetSketch.SketchPoints.Add(pt2.Geometry, False)
                                        End If

                                        slotOffTuple = AddSlotsToSketchUsingArcCenters(offsetSketch, OfPt1, OfPt2, slotWidth)
                                    End If

                                    ' If either end point is missing, the tuple stays (Nothing,
                                    ' Nothing) and no offset profile is recorded.
                                    Dim OfSlotProf As Profile = slotOffTuple.Item2

                                    If OfSlotProf IsNot Nothing Then
                                        Prof2Of.Add(OfSlotProf)
                                    End If
                                End If
                            End If

                        Case "BRAK"
                            Dim slotTuple = AddSlotsToSketchFromSnapshot(Sketch, holePoint, slotDiameter, directionEdgeData, slotHeight)
                            Dim slotColl As ObjectCollection = slotTuple.Item1
                            Dim slotProf As Profile = slotTuple.Item2

                            If slotColl IsNot Nothing AndAlso slotProf IsNot Nothing Then
                                For Each p As SketchPoint In slotColl
                                    allPointsCollection.Add(p)
                                Next
                                Prof1.Add(slotProf)
                            End If

                        Case Else
                            Dim slotTuple = AddSlotsToSketchFromSnapshot(Sketch, holePoint, slotDiameter, directionEdgeData, slotHeight)
                            Dim slotColl As ObjectCollection = slotTuple.Item1
                            Dim slotProf As Profile = slotTuple.Item2

                            If slotColl IsNot Nothing AndAlso slotProf IsNot Nothing Then
                                For Each p As SketchPoint In slotColl
                                    allPointsCollection.Add(p)
                                Next
                                Prof1.Add(slotProf)
                            End If
                    End Select
                Next
                ' In key mode, holes go at the main points (clearance-info holes when threaded,
                ' otherwise plain holes of the key diameter). Plain through holes of slotLength
                ' diameter go at the off points, and the collected cover profiles are cut in a
                ' single extrusion.
                If buildKey Then
                    If mainPointsCollection IsNot Nothing AndAlso mainPointsCollection.Count > 0 Then
                        If useThreadedSlots Then
                            WykonajOtwZClearanceInfo(targetDef, mainPointsCollection, holeSpec, "BRAK")
                        Else
                            WykonajOtwZwyklyPrzechodni(targetDef, mainPointsCollection, drawingDiameter)
                        End If
                    End If
                    If offPointsCollection IsNot Nothing AndAlso offPointsCollection.Count > 0 AndAlso slotLength > 0 Then
                        WykonajOtwZwyklyPrzechodni(targetDef, offPointsCollection, slotLength)
                    End If
                    If Prof2Offset.Count > 0 Then
                        Dim keyholeCoverProfile = CombineProfiles(Prof2Offset, Sketch)
                        If keyholeCoverProfile IsNot Nothing Then
                            Dim keyholeCoverExtrude = CreateSlotExtrude(targetDef, keyholeCoverProfile)
                            If keyholeCoverExtrude Is Nothing Then
                                MsgBox("Nie udało się utworzyć wyciągnięcia dla profilu KLUCZA.")
                            End If
                        End If
                    End If
                Else
                    If allPointsCollection.Count > 0 Then
                        ' Only an IMBUS value produces IMBUS heads; BRAK and every other value use
                        ' BRAK.
                        If useThreadedSlots Then
                            Dim dlFasolkiUpper As String = dlFasolki.ToUpperInvariant()
                            If dlFasolkiUpper = "IMBUS" Then
                                WykonajOtwZClearanceInfo(targetDef, allPointsCollection, holeSpec, "IMBUS")
                            ElseIf dlFasolkiUpper = "BRAK" Then
                                WykonajOtwZClearanceInfo(targetDef, allPointsCollection, holeSpec, "BRAK")
                            Else
                                WykonajOtwZClearanceInfo(targetDef, allPointsCollection, holeSpec, "BRAK")
                            End If
                        Else
                            WykonajOtwZwyklyPrzechodni(targetDef, allPointsCollection, drawingDiameter)
                        End If
                    End If
                    ' All main slot profiles of the group are combined and cut in one extrusion. A
                    ' failure is reported with a message box and does not stop the remaining
                    ' groups.
                    If Prof1.Count > 0 Then
                        Dim facerotarionProfile = CombineProfiles(Prof1, Sketch)
                        If facerotarionProfile IsNot Nothing Then
                            Dim facerotationExtrude = CreateSlotExtrude(targetDef, facerotarionProfile)
                            If facerotationExtrude Is Nothing Then
                                MsgBox("Nie udało się utworzyć wyciągnięcia dla głównych profili.")
                            End If
                        End If
                    End If
                    ' Offset-sketch profiles are cut to slotOffsetDistance, the value taken from
                    ' the catalog or the clearance info.
                    If useThreadedSlots AndAlso Prof2Of.Count > 0 Then
                        Dim OfProfile = CombineProfiles(Prof2Of, offsetSketch)
                        If OfProfile IsNot Nothing Then
                            Dim OfExtrude = CreateSlotExtrudeWithDepth(targetDef, OfProfile, slotOffsetDistance)
                            If OfExtrude Is Nothing Then
                                MsgBox("Nie udało się utworzyć wyciągnięcia dla offsetowanych profili.")
                            End If
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Projects a point into another sketch and returns the result only when it is a SketchPoint. A
    ''' Nothing argument, an exception or any other result type returns Nothing, and callers then
    ''' fall back to adding a plain point.
    ''' </summary>
    Private Function TryProjectSketchPointToSketch(targetSketch As PlanarSketch, sourcePoint As SketchPoint) As SketchPoint
        If targetSketch Is Nothing Then Return Nothing
        If sourcePoint Is Nothing Then Return Nothing

        Try
            Dim projectedObj = targetSketch.AddByProjectingEntity(sourcePoint)

            ' najpierw próbujemy wprost zrzutować do SketchPoint
            Dim projectedPoint = TryCast(projectedObj, SketchPoint)
            If projectedPoint IsNot Nothing Then
                Return projectedPoint
            End If

            ' jeżeli Inventor zwrócił SketchEntity, też ogarnijmy punkt
            Dim projectedEntity = TryCast(projectedObj, SketchEntity)
            If TypeOf projectedEntity Is SketchPoint Then
                Return DirectCast(projectedEntity, SketchPoint)
            End If
        Catch
        End Try

        Return Nothing
    End Function

#End Region
End Class
