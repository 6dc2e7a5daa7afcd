' Replaces measured holes in an Inventor part with native hole features, one transaction per
' group, and checks the result against the measured geometry. ExecuteGroup copies the body as a
' baseline and calls PrepareGroupByHealing. It then grounds every hole center on one hidden
' sketch, creates a single hole feature from the first item's parameters and, when needed, a
' mirrored back-recess feature. FindHole then reacquires each hole so the engine can verify face
' ownership, diameter and thread, and compare the body with an expected transient body.
' ExecuteLinkedCylinderComponent does the same for holes ending on another hole's cylinder:
' PrepareLinkedHolesByHealing fills them with one delete-face feature, then the target feature and
' one to-face feature per ending hole are cut. Any exception aborts the open transaction, which
' undoes every feature made in that run.
Imports Inventor
Imports System.Runtime.InteropServices

Partial Public Class RoboNativeEngine

    ''' <summary>
    ''' Decides whether two holes can share one hole feature. Kind, blind flag, drill point, thread
    ''' (case-insensitive), diameters, lengths and recess sizes must match within _tol, and angles
    ''' within 1e-6 rad. Directions must point the same way (dot &gt; 0.999999, so opposite holes
    ''' are kept apart). The offset between the A points, projected on the axis, must be within
    ''' _tol. Example: axis (0,0,1), a.A=(0,0,0), b.A=(5,3,0.2) gives a projection of 0.2, so they
    ''' group only if _tol &gt;= 0.2; this keeps all centers on the single sketch plane ExecuteGroup
    ''' builds through the first hole.
    ''' </summary>
    Private Function SameGroup(ByVal a As Hole, ByVal b As Hole) As Boolean
        If a.BackKind <> b.BackKind Then Return False
        ' BackKind is already equal here, so back dimensions are compared only when both holes
        ' have a back recess; holes without one ignore stale back values.
        If a.BackKind <> NativeHoleKind.None AndAlso
           (Math.Abs(a.BackDiameter - b.BackDiameter) > _tol OrElse
            Math.Abs(a.BackDepth - b.BackDepth) > _tol OrElse
            Math.Abs(a.BackAngle - b.BackAngle) > 0.000001) Then
            Return False
        End If
        Return a.Kind = b.Kind AndAlso a.IsBlind = b.IsBlind AndAlso
               a.HasDrillPoint = b.HasDrillPoint AndAlso
               Math.Abs(a.DrillPointAngle - b.DrillPointAngle) <= 0.000001 AndAlso
               String.Equals(a.Thread, b.Thread, StringComparison.OrdinalIgnoreCase) AndAlso
               Math.Abs(a.Diameter - b.Diameter) <= _tol AndAlso
               Math.Abs(a.Length - b.Length) <= _tol AndAlso
               Math.Abs(a.RecessDiameter - b.RecessDiameter) <= _tol AndAlso
               Math.Abs(a.RecessDepth - b.RecessDepth) <= _tol AndAlso
               Math.Abs(a.RecessAngle - b.RecessAngle) <= 0.000001 AndAlso
               a.EndsOnForeignCylinder = b.EndsOnForeignCylinder AndAlso
               (Not a.EndsOnForeignCylinder OrElse a.ForeignCylinderKey = b.ForeignCylinderKey) AndAlso
               a.Direction.DotProduct(b.Direction) > 0.999999 AndAlso
               Math.Abs(a.A.VectorTo(b.A).DotProduct(a.Direction.AsVector)) <= _tol
    End Function

    ''' <summary>
    ''' Finds the one hole in the current model that matches original. A fast pass keeps only
    ''' cylinders coaxial with original; if it finds nothing, a second pass scans every cylinder.
    ''' Zero matches or more than one both throw. A diameter of -1 (or any value &lt;= 0) disables
    ''' the diameter filter in FindHoleCandidates.
    ''' </summary>
    Private Function FindHole(ByVal doc As PartDocument, ByVal original As Hole, Optional ByVal diameter As Double = -1) As Hole
        Dim watch As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        Dim cylindersVisited As Integer = 0
        Dim profilesRead As Integer = 0
        Dim usedFallback As Boolean = False
        ' Stays -1 in the performance log when the candidate search itself throws before counting.
        Dim matchCount As Integer = -1
        Try
            Dim candidates As List(Of Hole) = FindHoleCandidates(doc, original, diameter, True, cylindersVisited, profilesRead)
            If candidates.Count = 0 Then
                usedFallback = True
                Log("REACQUIRE FALLBACK | entry=" & PointText(original.A) & " | sourceDmm=" & F(original.Diameter * 10.0))
                ' The same counters are passed again, so the log reports totals for both passes
                ' together.
                candidates = FindHoleCandidates(doc, original, diameter, False, cylindersVisited, profilesRead)
            End If
            matchCount = candidates.Count
            If matchCount <> 1 Then Throw New InvalidOperationException("REACQUIRE: liczba dopasowan=" & matchCount.ToString)
            Return candidates(0)
        Finally
            watch.Stop()
            Log("REACQUIRE PERF | elapsedMs=" & F(watch.Elapsed.TotalMilliseconds) &
                " | cylindersVisited=" & cylindersVisited.ToString &
                " | profilesRead=" & profilesRead.ToString &
                " | matches=" & matchCount.ToString &
                " | fallback=" & usedFallback.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Collects holes read from cylinder faces whose A matches original, plus B or the foreign
    ''' cylinder, plus the optional diameter. Faces SamePhysicalHole pairs with an earlier candidate
    ''' are merged rather than counted. The ByRef counters add to whatever the caller already holds.
    ''' </summary>
    Private Function FindHoleCandidates(ByVal doc As PartDocument,
                                        ByVal original As Hole,
                                        ByVal diameter As Double,
                                        ByVal useAxisFilter As Boolean,
                                        ByRef cylindersVisited As Integer,
                                        ByRef profilesRead As Integer) As List(Of Hole)
        Dim candidates As New List(Of Hole)()
        Dim body As SurfaceBody = GetBody(doc)
        For Each face As Face In body.Faces
            If face.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For
            cylindersVisited += 1
            ' The axis filter skips a cylinder unless its axis is parallel to the hole in either
            ' sense (Abs of the dot) and original.A lies within 10*_tol of the axis line. The
            ' cross product of base-to-A with the unit axis gives that perpendicular distance:
            ' base (0,0,0), axis (0,0,1), A=(0.3,0.4,5) gives 0.5.
            If useAxisFilter Then
                Dim cylinder As Cylinder = TryCast(face.Geometry, Cylinder)
                ' When the geometry cannot be cast to Cylinder, the face is not filtered and goes
                ' on to full profile reading.
                If cylinder IsNot Nothing Then
                    Dim axisDot As Double = Math.Abs(original.Direction.DotProduct(cylinder.AxisVector))
                    If axisDot < 0.999999 Then Continue For
                    Dim fromBase As Vector = cylinder.BasePoint.VectorTo(original.A)
                    Dim radial As Double = fromBase.CrossProduct(cylinder.AxisVector.AsVector()).Length
                    If radial > _tol * 10.0 Then Continue For
                End If
            End If

            profilesRead += 1
            Dim reason As String = ""
            Dim found As Hole = ReadHole(face, reason)

            ' A read that fails with this reason prefix is retried as a hole ending on a foreign
            ' cylinder; the second reason string is not used.
            If found Is Nothing AndAlso reason.StartsWith("EXPECTED_TWO_RING_LEVELS", StringComparison.Ordinal) Then
                Dim foreignReason As String = ""
                found = ReadHoleToForeignCylinder(face, foreignReason)
            End If

            If found Is Nothing Then Continue For
            If found.A.DistanceTo(original.A) > _tol Then Continue For

            ' For holes ending on a foreign cylinder, B is not compared; the radius and axis of
            ' the cylinder they end on identify them instead.
            If original.EndsOnForeignCylinder Then
                If Not found.EndsOnForeignCylinder Then Continue For
                If Math.Abs(found.ForeignCylinderRadius - original.ForeignCylinderRadius) > _tol Then Continue For
                If Not SameAxis(found.ForeignCylinderOrigin, found.ForeignCylinderAxis, original.ForeignCylinderOrigin, original.ForeignCylinderAxis) Then Continue For
            ElseIf found.B.DistanceTo(original.B) > _tol Then
                Continue For
            End If

            ' Applied after the position checks so it only narrows holes already located at the
            ' same place.
            If diameter > 0 AndAlso Math.Abs(found.Diameter - diameter) > _tol Then Continue For

            ' Linear search through earlier candidates; the first one SamePhysicalHole accepts
            ' receives the faces through MergeHoleFaces.
            Dim matchedGroup As Hole = Nothing
            For Each candidate As Hole In candidates
                If SamePhysicalHole(candidate, found) Then
                    matchedGroup = candidate
                    Exit For
                End If
            Next
            If matchedGroup Is Nothing Then
                candidates.Add(found)
            Else
                MergeHoleFaces(matchedGroup, found)
            End If
        Next

        Return candidates
    End Function

    ''' <summary>
    ''' Builds a reversed blind hole group that cuts the back recess from the far end of each
    ''' through hole. The source must have a back recess, be through and not end on a foreign
    ''' cylinder. The stem left between the two recesses must exceed _tol.
    ''' </summary>
    Private Function CreateBackRecessFeature(ByVal doc As PartDocument, ByVal sourceGroup As HoleGroup) As HoleFeature
        Dim backGroup As New HoleGroup()
        For Each original As Hole In sourceGroup.Items
            If original.BackKind = NativeHoleKind.None OrElse original.IsBlind OrElse original.EndsOnForeignCylinder Then
                Throw New InvalidOperationException("BACK_RECESS_INVALID_SOURCE")
            End If
            ' Example: Length 2.0, RecessDepth 0.5, BackDepth 0.3 gives stem 1.2.
            Dim stem As Double = original.Length - original.RecessDepth - original.BackDepth
            If stem <= _tol Then Throw New InvalidOperationException("BACK_RECESS_NO_CENTRAL_STEM")
            ' Back holes start at the source's B and point against the source direction, so they
            ' are cut from the opposite face.
            Dim backDirection As UnitVector = _app.TransientGeometry.CreateVector(-original.Direction.X, -original.Direction.Y, -original.Direction.Z).AsUnitVector
            Dim backHole As New Hole() With {
                .A = original.B.Copy,
                .Direction = backDirection,
                .IsBlind = True,
                .Thread = ""}
            ' A back counterbore becomes a plain drilled hole of the back diameter and depth,
            ' because only its wide part has to be cut from this side.
            If original.BackKind = NativeHoleKind.Counterbore Then
                backHole.Kind = NativeHoleKind.Drilled
                backHole.Diameter = original.BackDiameter
                backHole.Length = original.BackDepth
            ElseIf original.BackKind = NativeHoleKind.Countersink Then
                backHole.Kind = NativeHoleKind.Countersink
                backHole.Diameter = original.Diameter
                backHole.RecessDiameter = original.BackDiameter
                backHole.RecessDepth = original.BackDepth
                backHole.RecessAngle = original.BackAngle
                ' Continuing the example: 0.3 + 1.2/2 = 0.9, so the countersink's drill part
                ' reaches the middle of the stem.
                backHole.Length = original.BackDepth + stem / 2.0
            Else
                Throw New InvalidOperationException("BACK_RECESS_UNSUPPORTED_KIND")
            End If
            ' B is derived from A, the reversed direction and the length, so later reacquisition
            ' can compare it.
            backHole.B = Shift(backHole.A, backHole.Direction, backHole.Length)
            backGroup.Items.Add(backHole)
        Next
        Log("BACK RECESS CREATE | group=" & sourceGroup.Id & " | count=" & backGroup.Items.Count.ToString &
            " | kind=" & sourceGroup.Items(0).BackKind.ToString)
        Dim recessFeature As HoleFeature = CreateNativeHoleFeature(doc, backGroup, Nothing, Nothing)
        ' Attributes tag the feature with this run and group, and with Role BackRecess, so it can
        ' be told apart from the main feature.
        Put(recessFeature.AttributeSets, "EngineVersion", Version)
        Put(recessFeature.AttributeSets, "RunId", _runId)
        Put(recessFeature.AttributeSets, "GroupId", sourceGroup.Id)
        Put(recessFeature.AttributeSets, "Role", "BackRecess")
        Log("BACK RECESS CREATED | feature=" & recessFeature.Name & " | health=" & recessFeature.HealthStatus.ToString)
        Return recessFeature
    End Function

    ''' <summary>
    ''' Requires group.Id to be at least 8 characters long for the transaction name. All creation
    ''' parameters come from the first item; the other items supply only their center points and are
    ''' checked afterwards.
    ''' </summary>
    Private Sub ExecuteGroup(ByVal doc As PartDocument, ByVal group As HoleGroup)
        Dim tx As Transaction = _app.TransactionManager.StartTransaction(doc,
            "ROBONATIVE " & group.Id.Substring(0, 8))
        Try
            ' The body is copied before any change; it is the baseline for healing and for the
            ' final shape check.
            Dim original As SurfaceBody = _app.TransientBRep.Copy(GetBody(doc))
            Dim definition As PartComponentDefinition = doc.ComponentDefinition
            Dim rep As Hole = group.Items(0)
            Dim tapInfo As HoleTapInfo = Nothing
            ' The tap info is built before healing, from the first item's thread designation.
            If rep.Thread <> "" Then
                tapInfo = CreateTap(definition, rep)
            End If
            PrepareGroupByHealing(doc, group, original)
            ' u and v form an orthonormal pair perpendicular to the hole axis. The helper vector
            ' switches to Y when the axis is near X, so the cross product does not vanish. Axis
            ' (1,0,0) gives u=(0,0,1) and v=(0,-1,0), and u×v=(1,0,0), so the plane normal is the
            ' axis.
            Dim axis As Vector = rep.Direction.AsVector()
            Dim temp As Vector = _app.TransientGeometry.CreateVector(1, 0, 0)
            If Math.Abs(axis.X) > 0.9 Then temp = _app.TransientGeometry.CreateVector(0, 1, 0)
            Dim u As UnitVector = axis.CrossProduct(temp).AsUnitVector()
            Dim v As UnitVector = axis.CrossProduct(u.AsVector).AsUnitVector()
            ' The plane passes through the first item's A; the other centers are projected into it
            ' with ModelToSketchSpace, which is exact only because SameGroup keeps them coplanar.
            Dim plane As WorkPlane = definition.WorkPlanes.AddFixed(rep.A, u, v, True)
            plane.Visible = False
            Dim sketch As PlanarSketch = definition.Sketches.Add(plane, False)
            Dim centers As ObjectCollection = _app.TransientObjects.CreateObjectCollection()
            For Each item As Hole In group.Items
                Dim point As SketchPoint = sketch.SketchPoints.Add(sketch.ModelToSketchSpace(item.A), True)
                ' Grounding fixes each point so the solve cannot move a center.
                sketch.GeometricConstraints.AddGround(point)
                centers.Add(point)
            Next
            '' Keep diameter explicit, but let Inventor choose the compatible thread
            '' designation. This avoids thread-specific diameter dialogs.
            Dim diameterValue As Object = If(tapInfo Is Nothing, CType(rep.Diameter, Object), tapInfo)
            ' Updates are switched on and the sketch is solved and the document updated before
            ' health is read, otherwise the statuses could be stale.
            sketch.DeferUpdates = False
            sketch.Solve()
            CheckUpdate(doc)
            Log("HOLE INPUT | group=" & group.Id &
                " | planeHealth=" & plane.HealthStatus.ToString &
                " | sketchHealth=" & sketch.HealthStatus.ToString &
                " | points=" & centers.Count.ToString)
            If plane.HealthStatus <> HealthStatusEnum.kHealthy OrElse sketch.HealthStatus <> HealthStatusEnum.kHealthy Then
                Throw New InvalidOperationException("Nieprawidlowy stan plaszczyzny lub szkicu otworow.")
            End If
            ' Every group uses the negative extent direction relative to the plane built from the
            ' hole axis.
            Dim direction As PartFeatureExtentDirectionEnum = PartFeatureExtentDirectionEnum.kNegativeExtentDirection
            Log("HOLE CREATE | group=" & group.Id & " | direction=" & direction.ToString & " | " & Describe(rep))
            Dim feature As HoleFeature
            If rep.IsBlind Then
                ' A blind hole without a drill point is flat-bottomed and gets Nothing as its
                ' angle.
                Dim flatBottom As Boolean = Not rep.HasDrillPoint
                Dim drillAngle As Object = If(rep.HasDrillPoint, CType(rep.DrillPointAngle, Object), Nothing)
                Select Case rep.Kind
                    Case NativeHoleKind.Counterbore
                        feature = definition.Features.HoleFeatures.AddCBoreByDistanceExtent(centers, diameterValue,
                            rep.Length, direction, rep.RecessDiameter, rep.RecessDepth, flatBottom, drillAngle)
                    Case NativeHoleKind.Countersink
                        feature = definition.Features.HoleFeatures.AddCSinkByDistanceExtent(centers, diameterValue,
                            rep.Length, direction, rep.RecessDiameter, rep.RecessAngle, flatBottom, drillAngle)
                    Case Else
                        feature = definition.Features.HoleFeatures.AddDrilledByDistanceExtent(centers, diameterValue,
                            rep.Length, direction, flatBottom, drillAngle)
                End Select
            Else
                ' Through-all holes take no length, bottom or drill-point arguments; only the
                ' recess parameters differ by kind.
                Select Case rep.Kind
                    Case NativeHoleKind.Counterbore
                        feature = definition.Features.HoleFeatures.AddCBoreByThroughAllExtent(centers, diameterValue,
                            direction, rep.RecessDiameter, rep.RecessDepth)
                    Case NativeHoleKind.Countersink
                        feature = definition.Features.HoleFeatures.AddCSinkByThroughAllExtent(centers, diameterValue,
                            direction, rep.RecessDiameter, rep.RecessAngle)
                    Case Else
                        feature = definition.Features.HoleFeatures.AddDrilledByThroughAllExtent(centers, diameterValue,
                            direction)
                End Select
            End If
            sketch.Visible = False
            Log("HOLE CREATED | name=" & feature.Name & " | health=" & feature.HealthStatus.ToString)
            CheckUpdate(doc)
            Log("HOLE UPDATED | name=" & feature.Name & " | planeHealth=" & plane.HealthStatus.ToString &
                " | sketchHealth=" & sketch.HealthStatus.ToString &
                " | holeHealth=" & feature.HealthStatus.ToString)
            If feature.HealthStatus <> HealthStatusEnum.kHealthy Then
                Throw New InvalidOperationException("Stan cechy po aktualizacji: " & feature.HealthStatus.ToString)
            End If
            ' The fit tolerance may change the feature, so the document is updated and health
            ' checked again.
            ApplyFitToleranceIfRequested(feature, rep)
            CheckUpdate(doc)
            If feature.HealthStatus <> HealthStatusEnum.kHealthy Then
                Throw New InvalidOperationException("Stan cechy po nadaniu pasowania: " & feature.HealthStatus.ToString)
            End If
            Dim backRecessFeature As HoleFeature = Nothing
            ' The back recess is cut inside the same transaction, and the main feature's health is
            ' rechecked because the second cut can affect it.
            If rep.BackKind <> NativeHoleKind.None Then
                backRecessFeature = CreateBackRecessFeature(doc, group)
                CheckUpdate(doc)
                If feature.HealthStatus <> HealthStatusEnum.kHealthy OrElse backRecessFeature.HealthStatus <> HealthStatusEnum.kHealthy Then
                    Throw New InvalidOperationException("DOUBLE_RECESS_BAD_FEATURE_HEALTH")
                End If
            End If

            ' expected starts as the baseline, gains each measured hole volume and loses each
            ' created hole volume. It therefore models the part with old holes filled and new ones
            ' cut, and CheckShape compares it with the real body.
            Dim expected As SurfaceBody = _app.TransientBRep.Copy(original)
            For Each item As Hole In group.Items
                ' No diameter filter is passed because a tapped feature may legitimately change
                ' the diameter.
                Dim created As Hole = FindHole(doc, item, -1)
                VerifyRecess(item, created)
                ' Every profile face must belong to the new hole feature or the back recess,
                ' compared by feature name; a face left from other features aborts the group.
                For Each face In created.ProfileFaces
                    Dim owner As PartFeature = face.CreatedByFeature
                    Dim owned As Boolean = False
                    If owner IsNot Nothing Then
                        owned = (owner.Name = feature.Name)
                        If Not owned AndAlso backRecessFeature IsNot Nothing Then owned = (owner.Name = backRecessFeature.Name)
                    End If
                    If Not owned Then Throw New InvalidOperationException("Czesc profilu nie nalezy do nowych cech Otwor.")
                Next
                ' For tapped holes the allowed change is given in mm and divided by 10 to the
                ' model's centimetres: 0.2 mm becomes 0.02.
                Dim tolerance As Double = If(tapInfo Is Nothing, _tol, _opt.MaxThreadDiameterChangeMm / 10.0)
                Log("VERIFY HOLE | sourceMm=" & F(item.Diameter * 10.0) &
                    " | resultMm=" & F(created.Diameter * 10.0) &
                    " | " & Describe(created))
                If Math.Abs(created.Diameter - item.Diameter) > tolerance Then
                    Throw New InvalidOperationException("Srednica wynikowa odbiega od pomiaru.")
                End If
                ' Holes marked Interrupted must keep the measured diameter within _tol even when
                ' tapped.
                If item.Interrupted AndAlso Math.Abs(created.Diameter - item.Diameter) > _tol Then
                    Throw New InvalidOperationException("INTERSECTING_THREAD_DIAMETER_CHANGE: wymagana zgodnosc srednicy.")
                End If
                ' The feature's tapped state must agree with whether tap info was supplied.
                If feature.Tapped <> (tapInfo IsNot Nothing) Then
                    Throw New InvalidOperationException("Niezgodny stan gwintu.")
                End If
                VerifyBlindThreadDepth(feature, item)
                _app.TransientBRep.DoBoolean(expected, MakeHoleVolume(item), BooleanTypeEnum.kBooleanTypeUnion)
                _app.TransientBRep.DoBoolean(expected, MakeHoleVolume(created), BooleanTypeEnum.kBooleanTypeDifference)
            Next

            CheckShape(expected, GetBody(doc))
            Put(feature.AttributeSets, "EngineVersion", Version)
            Put(feature.AttributeSets, "GroupId", group.Id)
            Put(feature.AttributeSets, "RunId", _runId)
            ' Lengths are stored in mm (×10) and the angle in degrees: RecessAngle 1.5708 rad
            ' gives 90.
            Put(feature.AttributeSets, "SourceDiameterMm", F(rep.Diameter * 10.0))
            Put(feature.AttributeSets, "SourceLengthMm", F(rep.Length * 10.0))
            Put(feature.AttributeSets, "Thread", rep.Thread)
            Put(feature.AttributeSets, "HoleKind", rep.Kind.ToString)
            Put(feature.AttributeSets, "RecessDiameterMm", F(rep.RecessDiameter * 10.0))
            Put(feature.AttributeSets, "RecessDepthMm", F(rep.RecessDepth * 10.0))
            Put(feature.AttributeSets, "RecessAngleDeg", F(rep.RecessAngle * 180.0 / Math.PI))
            Put(feature.AttributeSets, "Count", group.Items.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))
            tx.End()
        Catch ex As Exception
            Try
                tx.Abort()
                Log("GROUP ROLLBACK | id=" & group.Id)
            Catch inner As Exception
                Throw New AggregateException("Nie udalo sie cofnac grupy. Przerwano przebieg.", ex, inner)
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Handles a target group together with the ending group whose holes end on the target's
    ''' cylinder. All holes are healed first, then the target feature is cut. One to-face feature
    ''' per ending hole follows, so the cylinder face each ending hole stops at already exists.
    ''' </summary>
    Private Sub ExecuteLinkedCylinderComponent(ByVal doc As PartDocument,
                                               ByVal targetGroup As HoleGroup,
                                               ByVal endingGroup As HoleGroup)
        Dim transactionName As String = "ROBONATIVE LINK " & targetGroup.Id.Substring(0, 8)
        Dim tx As Transaction = _app.TransactionManager.StartTransaction(doc, transactionName)
        Try
            Dim original As SurfaceBody = _app.TransientBRep.Copy(GetBody(doc))
            Dim allHoles As New List(Of Hole)()
            allHoles.AddRange(targetGroup.Items)
            allHoles.AddRange(endingGroup.Items)
            For Each item As Hole In allHoles
                ' Back recesses are rejected here because this path never creates back-recess
                ' features.
                If item.BackKind <> NativeHoleKind.None Then Throw New InvalidOperationException("DOUBLE_RECESS_IN_LINKED_COMPONENT_NOT_SUPPORTED")
            Next
            Log("LINK PREPARE | targetGroup=" & targetGroup.Id & " | endingGroup=" & endingGroup.Id & " | holes=" &
                allHoles.Count.ToString)
            PrepareLinkedHolesByHealing(doc, targetGroup.Id, endingGroup.Id, allHoles, original)
            Dim targetFeature As HoleFeature = CreateNativeHoleFeature(doc, targetGroup, Nothing, Nothing)
            CheckUpdate(doc)

            ' The expected body is the baseline with every measured hole filled, then each created
            ' hole removed as it is reacquired.
            Dim targetExpected As SurfaceBody = _app.TransientBRep.Copy(original)
            For Each item As Hole In allHoles
                _app.TransientBRep.DoBoolean(targetExpected, MakeHoleVolume(item), BooleanTypeEnum.kBooleanTypeUnion)
            Next
            For Each item As Hole In targetGroup.Items
                Dim created As Hole = FindHole(doc, item, -1)
                _app.TransientBRep.DoBoolean(targetExpected, MakeHoleVolume(created), BooleanTypeEnum.kBooleanTypeDifference)
            Next

            For Each item As Hole In endingGroup.Items
                ' The cylinder face is looked up only after the target feature exists, since that
                ' feature produced it.
                Dim targetCylinderFace As Face = FindForeignCylinderFace(doc, item)
                Dim featureToFace As HoleFeature = CreateNativeHoleFeature(doc, Nothing, item, targetCylinderFace)
                CheckUpdate(doc)
                Dim created As Hole = FindHole(doc, item, -1)
                _app.TransientBRep.DoBoolean(targetExpected, MakeHoleVolume(created), BooleanTypeEnum.kBooleanTypeDifference)
                Put(featureToFace.AttributeSets, "EngineVersion", Version)
                Put(featureToFace.AttributeSets, "RunId", _runId)
                Put(featureToFace.AttributeSets, "Role", "HoleToCylinder")
                ' Radius in cm times 20 gives diameter in mm: 0.5 gives 10.
                Put(featureToFace.AttributeSets, "TargetCylinderDiameterMm",
                    F(item.ForeignCylinderRadius * 20.0))
                Log("LINK TO_FACE CREATED | feature=" & featureToFace.Name &
                    " | sourceDmm=" & F(item.Diameter * 10.0) &
                    " | targetDmm=" & F(item.ForeignCylinderRadius * 20.0))
            Next

            ' The shape is checked once, after all ending holes are cut, because intermediate
            ' bodies still lack some holes.
            CheckShape(targetExpected, GetBody(doc))
            Put(targetFeature.AttributeSets, "EngineVersion", Version)
            Put(targetFeature.AttributeSets, "RunId", _runId)
            Put(targetFeature.AttributeSets, "Role", "TargetCylinder")
            Put(targetFeature.AttributeSets, "LinkedEndingGroupId", endingGroup.Id)
            tx.End()
        Catch ex As Exception
            Try
                tx.Abort()
                Log("LINK ROLLBACK | targetGroup=" & targetGroup.Id & " | endingGroup=" & endingGroup.Id)
            Catch inner As Exception
                Throw New AggregateException("Nie udalo sie cofnac komponentu powiazanego.", ex, inner)
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fills every hole of a linked component with one combined delete-face feature. For each
    ''' source, it checks that the measured volume holds no stock, collects its current profile
    ''' faces once each, and adds its volume to the expected body. The result must pass CheckHealing
    ''' and CheckShape.
    ''' </summary>
    Private Sub PrepareLinkedHolesByHealing(ByVal doc As PartDocument,
                                            ByVal targetGroupId As String,
                                            ByVal endingGroupId As String,
                                            ByVal holes As List(Of Hole),
                                            ByVal originalBody As SurfaceBody)
        Dim faces As FaceCollection = _app.TransientObjects.CreateFaceCollection()
        Dim usedKeys As New HashSet(Of Integer)()
        Dim expected As SurfaceBody = _app.TransientBRep.Copy(originalBody)
        For Each source As Hole In holes
            ' Target holes may already consume the original profile when another
            ' hole of the same target group is cut. Reacquire the remaining
            ' source hole in the current model before creating its fill feature.
            Dim profileSource As Hole = FindHole(doc, source, source.Diameter)
            VerifyRecess(source, profileSource)
            Dim fillVolume As SurfaceBody = MakeHoleVolume(source)
            ' The intersection is done on copies so originalBody and fillVolume stay intact;
            ' fillVolume is reused for the union below.
            Dim beforeFill As SurfaceBody = _app.TransientBRep.Copy(originalBody)
            _app.TransientBRep.DoBoolean(beforeFill,
                                         _app.TransientBRep.Copy(fillVolume),
                                         BooleanTypeEnum.kBooleanTypeIntersect)
            ' Volume is in cm³ and ×1000 gives mm³: 0.002 cm³ is 2 mm³. Stock above the limit
            ' means the measured profile is not a clean void.
            Dim remainingVoidMm3 As Double = BodyVolume(beforeFill) * 1000.0
            Log("LINK SOURCE VOID | Dmm=" & F(source.Diameter * 10.0) &
                " | stockMm3=" & F(remainingVoidMm3) &
                " | toFace=" & source.EndsOnForeignCylinder.ToString)
            If remainingVoidMm3 > _opt.MaxShapeErrorMm3 Then
                Throw New InvalidOperationException("LINK_SOURCE_PROFILE_CONTAINS_STOCK; mm3=" &
                    F(remainingVoidMm3))
            End If
            For Each face As Face In profileSource.ProfileFaces
                ' HashSet.Add returns False for a key already seen, so a face shared by a target
                ' and an ending hole enters the collection once.
                If Not usedKeys.Add(face.TransientKey) Then Continue For
                faces.Add(face)
                Log("LINK HEAL FACE | key=" & face.TransientKey.ToString & " | type=" & face.SurfaceType.ToString)
            Next
            _app.TransientBRep.DoBoolean(expected, fillVolume, BooleanTypeEnum.kBooleanTypeUnion)
        Next
        If faces.Count = 0 Then Throw New InvalidOperationException("LINK_HEAL_NO_FACES")
        Log("LINK HEAL START | mode=COMBINED | holes=" & holes.Count.ToString & " | faces=" & faces.Count.ToString)
        ' The True argument requests healing of the gaps left by the deleted faces.
        Dim healing As DeleteFaceFeature = doc.ComponentDefinition.Features.DeleteFaceFeatures.Add(faces, True)
        CheckUpdate(doc)
        Log("LINK HEAL CREATED | feature=" & healing.Name & " | health=" & healing.HealthStatus.ToString)
        If healing.HealthStatus <> HealthStatusEnum.kHealthy Then Throw New InvalidOperationException("LINK_HEAL_BAD_HEALTH")
        ' CheckHealing receives the untouched baseline, the expected filled body and the live
        ' body.
        CheckHealing(originalBody, expected, GetBody(doc))
        CheckShape(expected, GetBody(doc))
        Put(healing.AttributeSets, "EngineVersion", Version)
        Put(healing.AttributeSets, "RunId", _runId)
        Put(healing.AttributeSets, "Role", "LinkedHolePreparation")
        Put(healing.AttributeSets, "TargetGroupId", targetGroupId)
        Put(healing.AttributeSets, "EndingGroupId", endingGroupId)
        Put(healing.AttributeSets, "Count", holes.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Log("LINK HEAL READY | mode=COMBINED | feature=" & healing.Name)
    End Sub

    ''' <summary>
    ''' Fills one reacquired hole with its own delete-face feature. The expected body is the
    ''' caller's body before this step plus the measured hole volume. A caller chaining steps must
    ''' pass the body expected before each one. CheckShape is not called here at all.
    ''' </summary>
    Private Sub PrepareOneLinkedHoleByHealing(ByVal doc As PartDocument,
                                              ByVal source As Hole,
                                              ByVal expectedBeforeHealing As SurfaceBody,
                                              ByVal role As String,
                                              ByVal targetGroupId As String,
                                              ByVal endingGroupId As String,
                                              Optional ByVal deferGeometryCheck As Boolean = False)
        Dim current As Hole = FindHole(doc, source, source.Diameter)
        Dim faces As FaceCollection = _app.TransientObjects.CreateFaceCollection()
        Dim usedKeys As New HashSet(Of Integer)()
        For Each face As Face In current.ProfileFaces
            If usedKeys.Add(face.TransientKey) Then
                faces.Add(face)
                Log("LINK HEAL FACE | role=" & role & " | key=" & face.TransientKey.ToString &
                    " | type=" & face.SurfaceType.ToString)
            End If
        Next
        ' The role is appended to the error so the failing step can be identified.
        If faces.Count = 0 Then Throw New InvalidOperationException("LINK_HEAL_NO_FACES_" & role)

        Dim expected As SurfaceBody = _app.TransientBRep.Copy(expectedBeforeHealing)
        _app.TransientBRep.DoBoolean(expected, MakeHoleVolume(source), BooleanTypeEnum.kBooleanTypeUnion)
        Log("LINK HEAL START | role=" & role & " | Dmm=" & F(source.Diameter * 10.0) &
            " | faces=" & faces.Count.ToString)

        Dim healing As DeleteFaceFeature = doc.ComponentDefinition.Features.DeleteFaceFeatures.Add(faces, True)
        CheckUpdate(doc)
        Log("LINK HEAL CREATED | role=" & role & " | feature=" & healing.Name &
            " | health=" & healing.HealthStatus.ToString)
        If healing.HealthStatus <> HealthStatusEnum.kHealthy Then
            Throw New InvalidOperationException("LINK_HEAL_BAD_HEALTH_" & role)
        End If
        ' Deferral skips only CheckHealing; the health check above still runs.
        If deferGeometryCheck Then
            ' Healing the target hole also modifies the source cylinder wall.
            ' The source body comparison is therefore meaningful only after
            ' the target hole has been filled and the shared barrel has returned.
            Log("LINK HEAL CHECK DEFERRED | role=" & role & " | reason=remaining_target_hole_will_be_filled")
        Else
            CheckHealing(expectedBeforeHealing, expected, GetBody(doc))
        End If
        ' Attributes record the given role and both group ids so the healing feature can be traced
        ' to its component.
        Put(healing.AttributeSets, "EngineVersion", Version)
        Put(healing.AttributeSets, "RunId", _runId)
        Put(healing.AttributeSets, "Role", role)
        Put(healing.AttributeSets, "TargetGroupId", targetGroupId)
        Put(healing.AttributeSets, "EndingGroupId", endingGroupId)
        Log("LINK HEAL READY | role=" & role & " | feature=" & healing.Name)
    End Sub

End Class
