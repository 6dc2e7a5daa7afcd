' Finds sketch geometry from copied bodies and projects it into a planar sketch, and locates
' circular edges of a created hole. RzutujNaSzkicOK2 takes a map from body name to source face
' proxies and, for each name, looks up the copied body in the target part (FindSurfaceBodyByName).
' When RoboInventorVersion.IsOlderThan(ThisApplication, 2024) is true, it can also use a
' NonParametricBaseFeature held in _joinLegacyCopiedFeaturesByBodyName. Simplified features are
' projected first. Each remaining source face is then matched to faces of the copy by geometry
' (coplanar planes, or cylinders with equal radius and a shared axis), and the matches are
' projected according to the active mode. The whole document is updated once at the end.
Imports Inventor
Imports System.Math
Imports System.Windows.Forms
Imports System.Threading
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor



    ''' <summary>
    ''' Picks, among the round edges of the created hole's faces whose circle centre lies on the
    ''' hole axis, the one farthest from referencePoint. It also returns the planar face next to
    ''' that edge as the seat, and the circle centre. Returns True only when some edge qualified;
    ''' all three ByRef outputs are reset first, so on False they are Nothing.
    ''' </summary>
    Private Function TryFindCreatedHoleEdgeFarthestFromReferenceLegacy(
        sh As SessionHole,
        hostOcc As ComponentOccurrence,
        referencePoint As Point,
        ByRef fixedEdge As EdgeProxy,
        ByRef fixedSeatFace As FaceProxy,
        ByRef fixedCenter As Point) As Boolean

        fixedEdge = Nothing
        fixedSeatFace = Nothing
        fixedCenter = Nothing

        If sh Is Nothing OrElse sh.CreatedHoleFeature Is Nothing Then Return False
        If sh.Axis Is Nothing OrElse Not sh.Axis.IsValid Then Return False
        If referencePoint Is Nothing Then Return False

        ' A Nothing hostOcc is not an error; the hole's source occurrence is used instead, and
        ' only when both are missing does the search give up.
        If hostOcc Is Nothing Then hostOcc = sh.SourceOccurrence
        If hostOcc Is Nothing Then Return False

        Dim createdFaceProxies As List(Of FaceProxy) =
            GetHoleFeatureFaceProxies(sh.CreatedHoleFeature, hostOcc)

        If createdFaceProxies Is Nothing OrElse createdFaceProxies.Count = 0 Then Return False

        ' Starting the best distance and radius at -1 means the first qualifying edge always wins,
        ' because any real distance (zero or more) exceeds -1 plus the 1e-7 margin.
        Dim bestReferenceDistanceCm As Double = -1.0
        Dim bestRadiusCm As Double = -1.0
        Dim bestAxisDistanceCm As Double = Double.MaxValue

        For Each fp In createdFaceProxies
            If fp Is Nothing Then Continue For

            Dim faceOcc As ComponentOccurrence = Nothing

            Try
                ' If reading the containing occurrence throws or gives Nothing, the face is
                ' treated as belonging to hostOcc, so the edge proxy is still built in a usable
                ' context.
                faceOcc = fp.ContainingOccurrence
            Catch
                faceOcc = hostOcc
            End Try

            If faceOcc Is Nothing Then faceOcc = hostOcc

            Try
                ' An exception anywhere in this face's edge loop is swallowed by the Catch below.
                ' It drops the face's remaining edges but keeps any best candidate already
                ' recorded from earlier edges or faces.
                For Each ed As Edge In fp.Edges
                    If ed Is Nothing Then Continue For
                    If Not IsRoundCurveType(ed.GeometryType) Then Continue For

                    Dim edgeProxy As EdgeProxy = ToEdgeProxySafe(ed, faceOcc)
                    If edgeProxy Is Nothing Then Continue For

                    Dim circleCenter As Point = Nothing
                    Dim circleRadius As Double = 0.0

                    If Not TryGetCircularEdgeCenterAndRadius(edgeProxy, circleCenter, circleRadius) Then Continue For
                    If circleCenter Is Nothing Then Continue For

                    Dim axisDistanceCm As Double = DistancePointToAxisCm(circleCenter, sh.Axis)
                    ' Distances are in centimetres, so only circles whose centre lies within 0.02
                    ' cm (0.2 mm) of the hole axis count. Concentric edges of the hole pass, while
                    ' off-axis round edges are ignored.
                    If axisDistanceCm > 0.02 Then Continue For

                    Dim referenceDistanceCm As Double = DistanceBetweenPointsCmLegacy(circleCenter, referencePoint)

                    Dim candidateSeatFace As FaceProxy = GetAdjacentPlanarFaceFromEdgeExcludingFace(edgeProxy, fp)
                    ' When no planar face other than fp borders the edge, the session hole's own
                    ' seat face is reported instead.
                    If candidateSeatFace Is Nothing Then candidateSeatFace = sh.SeatFace

                    Dim isBetterCandidate As Boolean = False

                    ' Ranking is lexicographic with a 1e-7 cm tie margin: the larger reference
                    ' distance first, then the larger radius, then the smaller axis offset. For
                    ' example, two circles both 3.0 cm from the reference with radii 0.5 and 0.6
                    ' resolve to the 0.6 one. Exact ties keep the first edge found.
                    If referenceDistanceCm > bestReferenceDistanceCm + 0.0000001 Then
                        isBetterCandidate = True
                    ElseIf Math.Abs(referenceDistanceCm - bestReferenceDistanceCm) <= 0.0000001 AndAlso circleRadius > bestRadiusCm + 0.0000001 Then
                        isBetterCandidate = True
                    ElseIf Math.Abs(referenceDistanceCm - bestReferenceDistanceCm) <= 0.0000001 AndAlso
               Math.Abs(circleRadius - bestRadiusCm) <= 0.0000001 AndAlso
               axisDistanceCm < bestAxisDistanceCm Then
                        isBetterCandidate = True
                    End If

                    If isBetterCandidate Then
                        bestReferenceDistanceCm = referenceDistanceCm
                        bestRadiusCm = circleRadius
                        bestAxisDistanceCm = axisDistanceCm

                        fixedEdge = edgeProxy
                        fixedSeatFace = candidateSeatFace
                        fixedCenter = circleCenter
                    End If
                Next
            Catch
            End Try
        Next

        ' The log line reports the winning distance and radius, or a MISS when no edge qualified.
        If fixedEdge IsNot Nothing Then
            JoinLog("[JOIN2020] TryFindCreatedHoleEdgeFarthestFromReferenceLegacy OK | center=" &
                    If(fixedCenter Is Nothing, "<center none>", JoinPoint3dText(fixedCenter)) &
                    " | refDistCm=" & bestReferenceDistanceCm.ToString("0.######", CultureInfo.InvariantCulture) &
                    " | radiusCm=" & bestRadiusCm.ToString("0.######", CultureInfo.InvariantCulture) &
                    " | seat=" & DescribeFaceProxySurface(fixedSeatFace))
        Else
            JoinLog("[JOIN2020] TryFindCreatedHoleEdgeFarthestFromReferenceLegacy MISS")
        End If

        Return (fixedEdge IsNot Nothing)
    End Function

    ''' <summary>
    ''' For each body name in the dictionary, this finds the copied geometry in targetOcc's part,
    ''' projects the matching simplified features, and then projects circles (and, in Otwor mode,
    ''' slots) from the faces of the copy that match the remaining source faces. Every body is
    ''' wrapped in its own Try whose empty Catch drops that body silently, so a failure in one body
    ''' does not stop the next.
    ''' </summary>
    Private Sub RzutujNaSzkicOK2(
    copiedSurfaceBodyDict As Dictionary(Of String, System.Collections.Generic.List(Of FaceProxy)),
    targetOcc As ComponentOccurrence,
    oFirstSketch As Inventor.PlanarSketch,
    activeMode As RoboHoleMode,
    Optional simplifiedFeatures As List(Of RoboSimplifiedSourceFeature) = Nothing)

        'Przypisuje Imported Kopie do FaceProxy


        If copiedSurfaceBodyDict Is Nothing OrElse copiedSurfaceBodyDict.Count = 0 Then Exit Sub
        ' Both the target occurrence and the sketch are required; without them nothing is
        ' projected and the final document update is skipped as well.
        If targetOcc Is Nothing OrElse oFirstSketch Is Nothing Then Exit Sub
        ' sprawdzamy geomtrię czy istnieje w utworzonej kopii w komponencie

        For Each kvp In copiedSurfaceBodyDict

            '   targetdef to obszar aktywny
            Try
                Dim surfaceBodyName As String = kvp.Key
                Dim sourceFaces As List(Of FaceProxy) = kvp.Value


                If String.IsNullOrWhiteSpace(surfaceBodyName) Then Continue For
                If sourceFaces Is Nothing OrElse sourceFaces.Count = 0 Then Continue For

                Dim targetDef As PartComponentDefinition
                targetDef = TryCast(targetOcc.Definition, PartComponentDefinition)

                ' Exit Sub here leaves the whole loop and also skips the document Update at the
                ' end, unlike the Exit For used when the copy is missing.
                If targetDef Is Nothing Then
                    MsgBox("Nie udało się pobrać PartComponentDefinition dla części docelowej.", MsgBoxStyle.Critical)
                    Exit Sub
                End If


                Dim foundBody As SurfaceBody = FindSurfaceBodyByName(targetDef, surfaceBodyName)


                Dim legacyCopiedFeature As NonParametricBaseFeature = Nothing
                ' The legacy copied feature is only consulted when the version check passes and a
                ' feature was stored under exactly this body name. On newer versions only the
                ' named surface body is used.
                If RoboInventorVersion.IsOlderThan(ThisApplication, 2024) AndAlso
                   _joinLegacyCopiedFeaturesByBodyName IsNot Nothing AndAlso
                   _joinLegacyCopiedFeaturesByBodyName.ContainsKey(surfaceBodyName) Then

                    legacyCopiedFeature = _joinLegacyCopiedFeaturesByBodyName(surfaceBodyName)
                End If

                ' When neither a body nor a legacy feature exists yet, all remaining bodies are
                ' abandoned. Because this is Exit For rather than Exit Sub, the document Update
                ' below still runs.
                If foundBody Is Nothing AndAlso legacyCopiedFeature Is Nothing Then
                    MsgBox("Skopiowana geometria nie jest jeszcze gotowa do dalszej operacji." & vbCrLf & vbCrLf &
                           "Uruchom ROBOHOLE jeszcze raz.",
           MsgBoxStyle.Information, "ROBOHOLE")
                    Exit For
                End If

                ' ===== JOIN SUPPORT: rzutuj uproszczone feature'y, a koliste regiony tylko gdy NIE mają szczytu =====

                Dim simplifiedSources As List(Of RoboSimplifiedSourceFeature) =
                    FindSimplifiedFeaturesForSourceFaces(sourceFaces, simplifiedFeatures)

                ' Only resolved simplified features are projected. An exception for one of them is
                ' shown to the user and the loop moves on to the next.
                If simplifiedSources IsNot Nothing AndAlso simplifiedSources.Count > 0 Then
                    For Each usf In simplifiedSources
                        If usf Is Nothing OrElse Not usf.IsResolved Then Continue For
                        Try
                            ProjectSimplifiedFeatureToSketch(usf, foundBody, targetOcc, oFirstSketch, legacyCopiedFeature)
                        Catch ex As Exception
                            MsgBox("Błąd rzutowania uproszczonego feature: " & ex.Message, MsgBoxStyle.Exclamation)
                        End Try
                    Next
                End If

                ' Koliste regiony — zawsze, niezależnie od simplified_sources
                Dim remainingSourceFaces As New System.Collections.Generic.List(Of FaceProxy)()
                For Each sf In sourceFaces
                    If sf Is Nothing Then Continue For
                    ' Faces already covered by a projected simplified feature are left out so the
                    ' same geometry is not projected a second time. AddFaceProxyUnique also
                    ' collapses duplicate entries in the source list.
                    If IsFaceCoveredBySimplifiedFeatures(sf, simplifiedSources) Then Continue For
                    AddFaceProxyUnique(remainingSourceFaces, sf)
                Next

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                    "[PROJDBG] BODY=" & surfaceBodyName &
                    " | sourceFaces=" & sourceFaces.Count.ToString() &
                    " | matchedSimplified=" & If(simplifiedSources Is Nothing, "0", simplifiedSources.Count.ToString()) &
                    " | remainingFaces=" & remainingSourceFaces.Count.ToString())

                For Each fp In remainingSourceFaces
                    If fp Is Nothing Then Continue For

                    RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                        "[PROJDBG] SOURCE_FACE | occ=" & GetOccurrencePathKey(fp) &
                        " | surf=" & fp.SurfaceType.ToString())

                    Dim matchingFaces As List(Of Face) = Nothing

                    ' The named body is tried first; the legacy feature below is searched only
                    ' when the body is missing or gave no match for this face.
                    If foundBody IsNot Nothing Then
                        matchingFaces = FindMatchingFacesInCopiedBody(foundBody, fp, targetOcc)
                    End If


                    If (matchingFaces Is Nothing OrElse matchingFaces.Count = 0) AndAlso legacyCopiedFeature IsNot Nothing Then
                        matchingFaces = FindMatchingFacesInCopiedFeature(legacyCopiedFeature, fp, targetOcc)
                    End If

                    ' A source face with no counterpart in the copy is skipped without a message.
                    If matchingFaces Is Nothing OrElse matchingFaces.Count = 0 Then
                        Continue For
                    End If

                    RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                      "[PROJDBG] MATCHED_FACES | occ=" & GetOccurrencePathKey(fp) &
                      " | count=" & If(matchingFaces Is Nothing, "0", matchingFaces.Count.ToString()))

                    For Each bodyFace In matchingFaces
                        If bodyFace Is Nothing Then Continue For

                        Try


                            ' Otwor mode projects circles from planar and cylindrical faces and
                            ' also slot outlines from planar faces. Fasolka mode projects circles
                            ' only. Any other mode projects nothing for the face.
                            If activeMode = RoboHoleMode.Otwor Then

                                ProjectHolesOrCylinderCirclesInternal(bodyFace, oFirstSketch)

                                If bodyFace.SurfaceType = SurfaceTypeEnum.kPlaneSurface Then
                                    ProjectSlotsInternal(bodyFace, oFirstSketch)
                                End If

                            ElseIf activeMode = RoboHoleMode.Fasolka Then

                                ProjectHolesOrCylinderCirclesInternal(bodyFace, oFirstSketch)

                            End If

                        Catch ex As Exception
                            MsgBox("Błąd rzutowania automatycznego: " & ex.Message, MsgBoxStyle.Exclamation)
                        End Try

                    Next

                Next

                ' The short pause and DoEvents after each body let the application process pending
                ' UI messages before the next body is handled.
                Thread.Sleep(50)
                ThisApplication.UserInterfaceManager.DoEvents()

            Catch

            End Try

        Next

        ' A single update of the active document after all bodies makes the projected sketch
        ' entities take effect.
        CType(ThisApplication.ActiveDocument, Inventor.Document).Update()

    End Sub


    ''' <summary>
    ''' Looks up a body by name, ignoring case. The part's SurfaceBodies are searched first, then
    ''' the bodies owned by each NonParametricBaseFeature, and the first match wins. Nothing means
    ''' the body does not exist yet, and callers treat that as "copy not ready".
    ''' </summary>
    Private Function FindSurfaceBodyByName(targetDef As PartComponentDefinition, surfaceBodyName As String) As SurfaceBody

        If targetDef Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(surfaceBodyName) Then Return Nothing

        ' 1) najpierw próbujemy znaleźć body w zwykłym SurfaceBodies
        Try
            For Each sb As SurfaceBody In targetDef.SurfaceBodies
                If sb Is Nothing Then Continue For

                ' A body whose Name cannot be read gets an empty name. Since the requested name is
                ' never blank, such a body never matches.
                Dim sbName As String = ""
                Try
                    sbName = sb.Name
                Catch
                    sbName = ""
                End Try

                If String.Equals(sbName, surfaceBodyName, StringComparison.OrdinalIgnoreCase) Then
                    Return sb
                End If
            Next
        Catch ex As Exception
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[PROJ] FindSurfaceBodyByName targetDef.SurfaceBodies failed | " & ex.Message)
        End Try

        ' 2) fallback: szukamy body w NonParametricBaseFeatures
        Try
            For Each feat As NonParametricBaseFeature In targetDef.Features.NonParametricBaseFeatures
                If feat Is Nothing Then Continue For

                Dim featSurfaceBodies As SurfaceBodies = Nothing
                ' A feature whose bodies cannot be read is logged and skipped, so the search
                ' continues with the other features.
                Try
                    featSurfaceBodies = feat.SurfaceBodies
                Catch ex As Exception
                    RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                       "[PROJ] FindSurfaceBodyByName baseFeature.SurfaceBodies failed | " & ex.Message)
                    Continue For
                End Try

                If featSurfaceBodies Is Nothing Then Continue For

                For Each sb As SurfaceBody In featSurfaceBodies
                    If sb Is Nothing Then Continue For

                    Dim sbName As String = ""
                    Try
                        sbName = sb.Name
                    Catch
                        sbName = ""
                    End Try

                    If String.Equals(sbName, surfaceBodyName, StringComparison.OrdinalIgnoreCase) Then
                        Return sb
                    End If
                Next
            Next
        Catch ex As Exception
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                          "[PROJ] FindSurfaceBodyByName NonParametricBaseFeatures failed | " & ex.Message)
        End Try

        ' 3) body nie zostało jeszcze utworzone
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives a printable feature name: a placeholder for Nothing or for a Name property that
    ''' throws, so it never raises.
    ''' </summary>
    Private Function SafeFeatureNameForProjection(feature As NonParametricBaseFeature) As String
        If feature Is Nothing Then Return "<Nothing>"
        Try
            Return feature.Name
        Catch
            Return "<Name ERROR>"
        End Try
    End Function

    ''' <summary>
    ''' Matches only plane and cylinder source faces, with 0.001 cm tolerances. Any other surface
    ''' type yields an empty list. The result is never Nothing. If matching throws, the exception is
    ''' logged and the list stays empty, so the caller can move on to the legacy feature path.
    ''' </summary>
    Private Function FindMatchingFacesInCopiedBody(foundBody As SurfaceBody, sourceFace As FaceProxy, targetOcc As ComponentOccurrence) As List(Of Face)
        Dim result As New List(Of Face)
        If sourceFace Is Nothing OrElse foundBody Is Nothing Then Return result
        Try
            Select Case sourceFace.SurfaceType
                Case SurfaceTypeEnum.kPlaneSurface
                    result.AddRange(TryMatchPlaneFaces(foundBody, sourceFace, targetOcc, 0.001))
                Case SurfaceTypeEnum.kCylinderSurface
                    result.AddRange(TryMatchCylinderFaces(foundBody, sourceFace, targetOcc))
            End Select
        Catch ex As Exception
            ' SurfaceBody mogła być już zmieniona/nieczytelna – źródło kalibracji nie jest
            ' wtedy używalne. Worker dla feature-based powinien w takiej sytuacji iść dalej
            ' do matchingu po NonParametricBaseFeature (bez wyjątku).
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                "[JOIN2020] FindMatchingFacesInCopiedBody failed / unreadable SurfaceBody | " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the body's own cylindrical faces (not proxies) whose proxy in targetOcc has the same
    ''' radius, a parallel axis and the same axis line as the source cylinder. Both cylinders are
    ''' read through proxies, so the comparison happens in one assembly space. targetOcc must not be
    ''' Nothing here.
    ''' </summary>
    Private Function TryMatchCylinderFaces(
    foundBody As SurfaceBody,
    sourceCylProxy As FaceProxy,
    targetOcc As ComponentOccurrence,
    Optional radiusTol As Double = 0.001,
    Optional axisDistTol As Double = 0.001,
    Optional angleTolDeg As Double = 0.5) As List(Of Face)

        Dim result As New List(Of Face)

        If sourceCylProxy Is Nothing OrElse foundBody Is Nothing Then Return result
        If Not (sourceCylProxy.SurfaceType = SurfaceTypeEnum.kCylinderSurface) Then Return result

        Dim srcCyl = CType(sourceCylProxy.Geometry, Cylinder)
        Dim srcRad = srcCyl.Radius
        Dim srcAxis = srcCyl.AxisVector
        Dim srcBase = srcCyl.BasePoint

        Dim tg = ThisApplication.TransientGeometry
        Dim srcAxisVec = tg.CreateVector(srcAxis.X, srcAxis.Y, srcAxis.Z)

        For Each bodyFace As Face In foundBody.Faces
            If Not (bodyFace.SurfaceType = SurfaceTypeEnum.kCylinderSurface) Then Continue For

            Dim fpInTarget As FaceProxy = Nothing
            targetOcc.CreateGeometryProxy(bodyFace, fpInTarget)
            If fpInTarget Is Nothing Then Continue For

            Dim tgtCyl = CType(fpInTarget.Geometry, Cylinder)

            ' 1) ten sam średnica
            If Math.Abs(tgtCyl.Radius - srcRad) > radiusTol Then Continue For

            ' 2) ta sama oś (równoległość)
            Dim dot = Math.Abs(tgtCyl.AxisVector.DotProduct(srcAxis))
            dot = Math.Max(-1.0, Math.Min(1.0, dot))
            Dim angleDeg = Math.Acos(dot) * 180.0 / Math.PI
            If angleDeg > angleTolDeg Then Continue For

            ' 3) ta sama oś w przestrzeni (dystans osi)
            Dim w2 = srcBase.VectorTo(tgtCyl.BasePoint)
            Dim cross = w2.CrossProduct(srcAxisVec)
            Dim axisDist = cross.Length / srcAxisVec.Length
            If axisDist > axisDistTol Then Continue For

            result.Add(bodyFace)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns every planar face of the body whose proxy in targetOcc is coplanar with the source
    ''' plane within tol. Several faces can match, such as separate faces lying in one plane. There
    ''' are no null checks here, so the caller must supply a body and a source face.
    ''' </summary>
    Private Function TryMatchPlaneFaces(
    foundBody As SurfaceBody,
    sourcePlaneProxy As FaceProxy,
    targetOcc As ComponentOccurrence,
    tol As Double) As List(Of Face)

        Dim result As New List(Of Face)

        For Each bodyFace As Face In foundBody.Faces
            If Not (bodyFace.SurfaceType = SurfaceTypeEnum.kPlaneSurface) Then Continue For

            Dim fpInTarget As FaceProxy = Nothing
            targetOcc.CreateGeometryProxy(bodyFace, fpInTarget)
            If fpInTarget Is Nothing Then Continue For

            ' Użyj Inventor API do sprawdzenia coplanarności
            If sourcePlaneProxy.Geometry.IsCoplanarTo(fpInTarget.Geometry, tol) Then
                result.Add(bodyFace)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Routes planar faces to hole-circle projection and cylindrical faces to edge-circle
    ''' projection; other surface types are ignored.
    ''' </summary>
    Private Sub ProjectHolesOrCylinderCirclesInternal(oSelectedFace As Inventor.Face, sk As Inventor.PlanarSketch)

        If oSelectedFace Is Nothing OrElse sk Is Nothing Then Exit Sub

        If oSelectedFace.SurfaceType = SurfaceTypeEnum.kPlaneSurface Then
            ' zostaw dotychczasowe zachowanie dla płaszczyzn
            ProjectHolesInternal(oSelectedFace, sk)

        ElseIf oSelectedFace.SurfaceType = SurfaceTypeEnum.kCylinderSurface Then
            ProjectCylinderCirclesInternal(oSelectedFace, sk)

        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Projects every full-circle edge of the cylinder as construction geometry. Arcs and other
    ''' curves are skipped. If nothing was projected, the user is told to pick an end face instead.
    ''' </summary>
    Private Sub ProjectCylinderCirclesInternal(cylFace As Inventor.Face, sk As Inventor.PlanarSketch)

        Dim hasAnyCircle As Boolean = False

        For Each ed As Inventor.Edge In cylFace.Edges
            If ed.GeometryType = CurveTypeEnum.kCircleCurve Then
                Dim o As Object = sk.AddByProjectingEntity(ed)
                Dim se As Inventor.SketchEntity = TryCast(o, Inventor.SketchEntity)
                If se IsNot Nothing Then
                    se.Construction = True
                    hasAnyCircle = True
                End If
            End If
        Next

        If Not hasAnyCircle Then
            MsgBox("Na tej powierzchni cylindrycznej nie znaleziono okrągłej krawędzi do rzutowania. " &
               "Jeśli to 'gładki walec', wybierz czoło (płaską powierzchnię) albo zrób tryb wskazania okręgu.",
               MsgBoxStyle.Information)
        End If

    End Sub

    ''' <summary>
    ''' On a planar face, each inner loop made of a single full circle (a hole) is projected as
    ''' construction geometry. The outer contour is projected only when no hole was found and the
    ''' outer loop is itself one circle. For example, a washer-shaped face projects just its hole,
    ''' while a plain disc projects its outer circle.
    ''' </summary>
    Public Sub ProjectHolesInternal(oSelectedFace As Inventor.Face, oFirstSketch As Inventor.PlanarSketch)
        ' === rzutowanie otworów ===
        Dim projectedCount As Integer = 0
        Dim outerCircleEdge As Edge = Nothing

        For Each oEdgeLoop As EdgeLoop In oSelectedFace.EdgeLoops
            ' If several outer loops were single circles, only the last one seen is kept.
            If oEdgeLoop.IsOuterEdgeLoop AndAlso oEdgeLoop.Edges.Count = 1 AndAlso oEdgeLoop.Edges(1).GeometryType = CurveTypeEnum.kCircleCurve Then
                outerCircleEdge = oEdgeLoop.Edges(1)
            End If

            ' Obsługa otworów (wewnętrznych konturów)
            ' Dzięki temu blokowi podczas uruchamia addbyprojection oprócz rzutowania edżów otaczających fasetki zostaną zrzutowane też kontury wewne.

            If Not oEdgeLoop.IsOuterEdgeLoop AndAlso oEdgeLoop.Edges.Count = 1 AndAlso oEdgeLoop.Edges(1).GeometryType = CurveTypeEnum.kCircleCurve Then
                Dim oEdge As Edge = oEdgeLoop.Edges(1)
                Dim oProjectedEntity As Inventor.SketchEntity = oFirstSketch.AddByProjectingEntity(oEdge)
                If Not oProjectedEntity Is Nothing Then
                    oProjectedEntity.Construction = True
                    projectedCount += 1
                End If
            End If
        Next

        ' === zawsze rzutuj zewnetrzny kontur fasetki, także gdy jest tylko jeden planarny face i nie ma płaskich faz (fasolki, stopki) ===
        If projectedCount = 0 AndAlso Not outerCircleEdge Is Nothing Then
            Dim oOuterProjected As Inventor.SketchEntity = oFirstSketch.AddByProjectingEntity(outerCircleEdge)
            If Not oOuterProjected Is Nothing Then
                oOuterProjected.Construction = True
                projectedCount += 1
            End If
        End If

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG,
                      "[PROJDBG] ProjectHolesInternal | projectedCount=" & projectedCount.ToString() &
                      " | hasOuterCircle=" & If(outerCircleEdge Is Nothing, "False", "True"))

    End Sub

    ''' <summary>
    ''' For each loop on the face that IsSlotEdgeLoop or IsKluczEdgeLoop recognizes, all of the
    ''' loop's edges are gathered into a collection and then projected as normal (non-construction)
    ''' sketch geometry.
    ''' </summary>
    Public Sub ProjectSlotsInternal(oSelectedFace As Inventor.Face, oFirstSketch As Inventor.PlanarSketch)
        For Each oEdgeLoop As EdgeLoop In oSelectedFace.EdgeLoops
            If IsSlotEdgeLoop(oEdgeLoop) OrElse IsKluczEdgeLoop(oEdgeLoop) Then

                Dim oEdges As ObjectCollection = ThisApplication.TransientObjects.CreateObjectCollection()
                For Each oSlotEdge As Edge In oEdgeLoop.Edges
                    oEdges.Add(oSlotEdge)
                Next

                For Each oSlotEdge As Edge In oEdges
                    Dim oProjectedEntity As Inventor.SketchEntity = oFirstSketch.AddByProjectingEntity(oSlotEdge)
                    ' A failed projection shows a message and ends the whole method. Edges
                    ' projected before the failure stay in the sketch, and later loops are not
                    ' processed.
                    If oProjectedEntity Is Nothing Then
                        MsgBox("Nie udało się zrzutować krawędzi.")
                        Exit Sub
                    End If
                    oProjectedEntity.Construction = False
                Next
            End If
        Next
    End Sub


    ''' <summary>
    ''' Converts a sketch point into assembly coordinates: sketch 2D to part model space, then
    ''' through the occurrence transformation. Any failure, including a point whose parent is not a
    ''' planar sketch, returns Nothing rather than throwing.
    ''' </summary>
    Private Function ConvertSketchPointToAssemblyPointSafe(sp As Inventor.SketchPoint, occ As ComponentOccurrence) As Inventor.Point
        If sp Is Nothing Then Return Nothing
        If occ Is Nothing Then Return Nothing

        Try
            Dim sk As Inventor.PlanarSketch = TryCast(sp.Parent, Inventor.PlanarSketch)
            If sk Is Nothing Then Return Nothing

            ' Punkt 2D w lokalnym układzie szkicu (cm)
            Dim p2 As Inventor.Point2d = sp.Geometry
            If p2 Is Nothing Then Return Nothing

            ' 1) Sketch (2D) -> part model space (3D)
            Dim pModel As Inventor.Point = sk.SketchToModelSpace(p2)
            If pModel Is Nothing Then Return Nothing

            ' 2) Odporna kopia 3D -> transient (unika "Object doesn't support this property or method")
            Dim tg = ThisApplication.TransientGeometry
            ' The transform is applied to this new transient point, so the sketch point itself is
            ' left unchanged. If the occurrence has no transformation, the part-space coordinates
            ' are returned.
            Dim pTrans As Inventor.Point = tg.CreatePoint(pModel.X, pModel.Y, pModel.Z)

            ' 3) part model space -> assembly model space
            Dim m As Inventor.Matrix = occ.Transformation
            If Not m Is Nothing Then
                pTrans.TransformBy(m)
            End If

            Return pTrans

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This is the legacy-feature counterpart of FindMatchingFacesInCopiedBody and uses the same
    ''' tolerances (0.001 cm for radius and axis offset, 0.5 degrees for angle). Unlike the body
    ''' path, exceptions are swallowed without logging. The result is always a list, empty when any
    ''' argument is missing, the surface type is not handled, or matching fails.
    ''' </summary>
    Private Function FindMatchingFacesInCopiedFeature(
copiedFeature As NonParametricBaseFeature,
sourceFace As FaceProxy,
targetOcc As ComponentOccurrence) As List(Of Face)

        Dim result As New List(Of Face)

        If copiedFeature Is Nothing Then Return result
        If sourceFace Is Nothing Then Return result
        If targetOcc Is Nothing Then Return result

        Try
            Select Case sourceFace.SurfaceType
                Case SurfaceTypeEnum.kPlaneSurface ' plane
                    result.AddRange(TryMatchPlaneFacesInFeature(copiedFeature, sourceFace, targetOcc, 0.001))
                Case SurfaceTypeEnum.kCylinderSurface ' cylinder
                    result.AddRange(TryMatchCylinderFacesInFeature(copiedFeature, sourceFace, targetOcc, 0.001, 0.001, 0.5))
            End Select
        Catch
        End Try

        Return result

    End Function


End Class
