' Re-captures the Side B thread session holes after thread-insert groups have been applied, and
' works out the binding and usable length for a screw join. The Side B refresh points the shared
' _joinCurrent* context fields at the Side B target and rebuilds the Side B session store from
' named hole features. It then restores the snapshot it took before touching them. The screw
' binding passes through a chain of early-return checks, each logging its own reason. The length
' is taken from a reference length on the request and a session-derived length, then from the
' request's tap depth, while two geometric helpers measure from the source plane to a planar or
' cylindrical depth-reference face.
Imports System.Globalization
Imports System.Threading
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
Implements IRoboHoleExecutor

    ''' <summary>
    ''' Returns True when there is nothing to do or every feature of every group was recaptured.
    ''' Returns False on a missing context, target, face or definition, a blank carrier thread, a
    ''' missing feature or a failed registration.
    ''' </summary>
    Private Function RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply(
    ctx As RoboHoleExecutionContext,
    groups As List(Of ProjectionGwintInsertGroup)) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            Return False
        End If

        If groups Is Nothing OrElse groups.Count = 0 Then
            Return True
        End If

        ' These Side B target fields must already be set before this runs; the method reads them
        ' but never assigns them.
        If _joinThreadInsertSideBTargetOccurrence Is Nothing Then
            JoinLog("RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply | SideBTargetOccurrence = Nothing")
            Return False
        End If

        If _joinThreadInsertSideBTargetFace Is Nothing Then
            JoinLog("RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply | SideBTargetFace = Nothing")
            Return False
        End If

        Dim targetDef = TryCast(_joinThreadInsertSideBTargetOccurrence.Definition, PartComponentDefinition)
        If targetDef Is Nothing Then
            JoinLog("RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply | targetDef = Nothing")
            Return False
        End If

        ' The snapshot is taken before any _joinCurrent* field is written, so the Finally below
        ' restores them on every exit, including each Return False inside the loops.
        Dim contextSnapshot = CaptureJoinRuntimeContextSnapshot()

        ' The stored face and its seed are resolved to a face usable for recapture. A Nothing
        ' result aborts before any context field or session entry changes.
        Dim stableSideBTargetFace As FaceProxy = ResolveThreadInsertStableTargetFaceForRecapture(
        _joinThreadInsertSideBTargetOccurrence,
        _joinThreadInsertSideBTargetFace,
        _joinThreadInsertSideBTargetFaceSeed,
        "PROJ GWINT SideB group refresh")

        If stableSideBTargetFace Is Nothing Then
            JoinLog("RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply | stableSideBTargetFace = Nothing")
            Return False
        End If

        Try
            _joinCurrentTargetOccurrence = _joinThreadInsertSideBTargetOccurrence
            _joinCurrentTargetFace = stableSideBTargetFace
            _joinCurrentTargetFaceSeed = _joinThreadInsertSideBTargetFaceSeed
            _joinCurrentHeadSide = _joinThreadInsertSideBHeadSide
            _joinCurrentLogicalSide = RoboJoinLogicalSide.SideB
            _joinCurrentConnectionKind = RoboJoinConnectionKind.Gwint
            ' Fit names are blanked so that values left over from a previous connection do not
            ' leak into the thread registrations.
            _joinCurrentPrimaryFitName = ""
            _joinCurrentCounterboreFitName = ""

            Dim sideBStore As List(Of SessionHole) = GetJoinSessionStore(RoboJoinLogicalSide.SideB)
            ' ToList copies the retained entries before the clear, so clearing the store cannot
            ' empty this list. Re-adding them afterwards means only Thread-kind entries are
            ' replaced by the recapture.
            Dim retainedSideBHoles As List(Of SessionHole) = sideBStore.
            Where(Function(x) x IsNot Nothing AndAlso x.HoleKind <> RoboJoinHoleKind.Thread).
            ToList()

            ClearJoinRawSessionBySide(RoboJoinLogicalSide.SideB)
            For Each keptHole In retainedSideBHoles
                sideBStore.Add(keptHole)
            Next

            ' Evaluated once and applied to every group, so all groups in one refresh share the
            ' same through or blind treatment.
            Dim sideBIsThrough As Boolean = ResolveJoinThreadInsertIsThrough(ctx)

            For Each g In groups
                If g Is Nothing Then Continue For
                ' A group without a pre-resolution aborts the whole refresh, whereas a Nothing
                ' group or one with no feature names is only skipped.
                If g.PreResolution Is Nothing Then Return False
                If g.FeatureNames Is Nothing OrElse g.FeatureNames.Count = 0 Then Continue For

                Dim carrierThread As String = If(g.PreResolution.ResolvedCarrierThreadDesignation, "").Trim()
                If String.IsNullOrWhiteSpace(carrierThread) Then
                    JoinLog("RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply | carrierThread empty | thread=" & g.ThreadDesignation)
                    Return False
                End If

                ' Through holes register with depth 0; blind holes take the depth the carrier
                ' thread requires, derived from the group's pre-resolution.
                Dim threadDepthMm As Double =
                If(sideBIsThrough,
                0.0,
                ResolveJoinThreadInsertRequiredCarrierThreadDepthMm(g.PreResolution))

                Dim profileTag As String =
                If(sideBIsThrough,
                "JOIN_THREADINSERT_TAPPED_THROUGH",
                "JOIN_THREADINSERT_TAPPED_BLIND")

                For Each featureName In g.FeatureNames
                    If String.IsNullOrWhiteSpace(featureName) Then Continue For

                    Dim cf As HoleFeature = FindJoinHoleFeatureByName(targetDef, featureName)
                    If cf Is Nothing Then
                        JoinLog("RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply | feature not found | " & featureName)
                        Return False
                    End If

                    ' Each named feature is registered as a Thread hole carrying the carrier
                    ' designation, not the group's own ThreadDesignation. A count of zero or less
                    ' means nothing was captured.
                    Dim regCount As Integer =
                    RegisterJoinSessionHolesFromCapturedFeature(
                    cf,
                    RoboJoinHoleKind.Thread,
                    threadDepthMm,
                    0.0,
                    0.0,
                    sideBIsThrough,
                    carrierThread,
                    "",
                    Nothing,
                    profileTag,
                    RoboJoinHoleGeometryFlavor.DefaultGeometry)

                    If regCount <= 0 Then
                        JoinLog("RefreshProjectionGwintThreadInsertGroupsSideBSessionAfterApply | recapture failed | feature=" & featureName)
                        Return False
                    End If
                Next
            Next

            ' The Side B dump is logged only on the success path, after every group has been
            ' registered.
            JoinLogSep("PROJ-INSERT GWINT THREAD INSERT GROUP SESSION REFRESH")
            JoinLog(BuildJoinSessionDebugDump(GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB), "AFTER_GROUP_THREADINSERT | SideB"))

            Return True

        Finally
            RestoreJoinRuntimeContextSnapshot(contextSnapshot)
        End Try

    End Function

    ''' <summary>
    ''' Case-insensitive comparison, so a profile code of "setscrew" also qualifies.
    ''' </summary>
    Private Function IsJoinSetScrewBinding(binding As FastenerBindingRow) As Boolean
        Return String.Equals(
        ResolveJoinBindingScrewProfileCode(binding),
        "SetScrew",
        StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the binding named on the request only if it resolves and passes every check below;
    ''' otherwise it returns Nothing. The order of the checks decides which reason is logged first.
    ''' </summary>
    Private Function ResolveJoinWkretSelectedBinding(
    ctx As RoboHoleExecutionContext) As FastenerBindingRow

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("ResolveJoinWkretSelectedBinding | ctx/req = Nothing")
            Return Nothing
        End If

        Dim bindingName As String = If(ctx.Req.JoinSelectedScrewBindingDisplayName, "").Trim()
        If String.IsNullOrWhiteSpace(bindingName) Then
            JoinLog("ResolveJoinWkretSelectedBinding | JoinSelectedScrewBindingDisplayName empty")
            Return Nothing
        End If

        Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(bindingName)
        If binding Is Nothing Then
            JoinLog("ResolveJoinWkretSelectedBinding | binding not found | " & bindingName)
            Return Nothing
        End If

        ' Kind is trimmed and compared without regard to case, so " screw " passes.
        If Not String.Equals(
    If(binding.Kind, "").Trim(),
    "Screw",
    StringComparison.OrdinalIgnoreCase) Then

            JoinLog("ResolveJoinWkretSelectedBinding | binding is not Screw | " & bindingName)
            Return Nothing

        End If

        If binding.UsageFitted Then
            JoinLog("ResolveJoinWkretSelectedBinding | binding has UsageFitted=True | " & bindingName)
            Return Nothing
        End If

        If Not IsJoinSetScrewBinding(binding) Then
            JoinLog(
    "ResolveJoinWkretSelectedBinding | binding must have ScrewProfile=SetScrew | " & _
    bindingName & " | profile=" & binding.ScrewProfile)
            Return Nothing
        End If

        ' Both column names must be non-blank, otherwise the binding is rejected.
        If String.IsNullOrWhiteSpace(If(binding.PrimaryColumnName, "").Trim()) Then
            JoinLog("ResolveJoinWkretSelectedBinding | empty PrimaryColumnName | " & bindingName)
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(If(binding.LengthColumnName, "").Trim()) Then
            JoinLog("ResolveJoinWkretSelectedBinding | empty LengthColumnName | " & bindingName)
            Return Nothing
        End If

        Return binding
    End Function

    ''' <summary>
    ''' A representative thread from the Side A session takes precedence. Otherwise the request's
    ''' Wz.ScrewSize is used, and an empty string results when neither is available.
    ''' </summary>
    Private Function ResolveJoinRequestedWkretThreadDesignation(
    ctx As RoboHoleExecutionContext) As String

        Dim sessionHoles As List(Of SessionHole) = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
        Dim sessionThread As String = ResolveJoinRepresentativeThreadDesignationFromSideASession(sessionHoles)

        If Not String.IsNullOrWhiteSpace(sessionThread) Then
            Return sessionThread.Trim()
        End If

        Dim userThread As String = ""
        Try
            ' Any exception raised while reading the property chain is caught and treated as no
            ' user size.
            userThread = If(ctx?.Req?.Wz?.ScrewSize, "").Trim()
        Catch
            userThread = ""
        End Try

        Return If(userThread, "").Trim()
    End Function

    ''' <summary>
    ''' Picks, in order: the smaller of the request's resolved maximum and the session length when
    ''' both are positive; either one alone when positive; otherwise the request's tap depth. Every
    ''' result is rounded to three decimals, and 0 means no length could be found.
    ''' </summary>
    Private Function ResolveJoinRequestedWkretLengthMm(
    ctx As RoboHoleExecutionContext) As Double

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            Return 0.0
        End If

        ' The active source session is preferred. A Side A snapshot is used only when that session
        ' is missing or empty.
        Dim sourceSession As List(Of SessionHole) = ctx.ActiveJoinSourceSession
        If sourceSession Is Nothing OrElse sourceSession.Count = 0 Then
            sourceSession = GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideA)
        End If

        Dim requestedThreadDesignation As String = ResolveJoinRequestedWkretThreadDesignation(ctx)
        Dim requestedThreadDiameterMm As Double = 0.0

        If Not String.IsNullOrWhiteSpace(requestedThreadDesignation) Then
            ' The parse result is ignored. If parsing fails, the diameter stays 0 and is passed to
            ' the session lookup as it is.
            TryParseJoinDiameterMm(requestedThreadDesignation, requestedThreadDiameterMm)
        End If

        Dim sessionReadyLengthMm As Double = ResolveJoinRepresentativeWkretUsableLengthMmFromSession(
        sourceSession,
        requestedThreadDiameterMm)

        Dim resolvedFastenerMaxLengthMm As Double = 0.0
        Try
            ' Negative request values are clamped to 0, and any exception while reading them also
            ' yields 0, so both count as unavailable.
            resolvedFastenerMaxLengthMm = Math.Max(0.0, ctx.Req.WkretResolvedFastenerMaxLengthMm)
        Catch
            resolvedFastenerMaxLengthMm = 0.0
        End Try

        ' Example: a resolved maximum of 40 and a session length of 35.2 give min = 35.2, so the
        ' screw never exceeds either limit.
        If resolvedFastenerMaxLengthMm > 0.0 AndAlso sessionReadyLengthMm > 0.0 Then
            Dim usableLengthMm As Double = Math.Min(resolvedFastenerMaxLengthMm, sessionReadyLengthMm)

            JoinLog(
            "ResolveJoinRequestedWkretLengthMm | using min(resolvedReference, session) = " &
            usableLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | resolvedReferenceMm=" & resolvedFastenerMaxLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | sessionMm=" & sessionReadyLengthMm.ToString("0.###", CultureInfo.InvariantCulture))

            ' Midpoint rounding goes away from zero at three decimals; for example, 12.3456
            ' becomes 12.346.
            Return Math.Round(usableLengthMm, 3, MidpointRounding.AwayFromZero)
        End If

        If resolvedFastenerMaxLengthMm > 0.0 Then
            JoinLog(
            "ResolveJoinRequestedWkretLengthMm | using resolvedReference = " &
            resolvedFastenerMaxLengthMm.ToString("0.###", CultureInfo.InvariantCulture))

            Return Math.Round(resolvedFastenerMaxLengthMm, 3, MidpointRounding.AwayFromZero)
        End If

        If sessionReadyLengthMm > 0.0 Then
            JoinLog(
            "ResolveJoinRequestedWkretLengthMm | using session geometry = " &
            sessionReadyLengthMm.ToString("0.###", CultureInfo.InvariantCulture))

            Return Math.Round(sessionReadyLengthMm, 3, MidpointRounding.AwayFromZero)
        End If

        ' The tap depth is returned even when it is 0, and that 0 signals that no source produced
        ' a length.
        Dim tapDepthFallbackMm As Double = 0.0
        Try
            tapDepthFallbackMm = Math.Max(0.0, ctx.Req.TapDepthMm)
        Catch
            tapDepthFallbackMm = 0.0
        End Try

        If tapDepthFallbackMm > 0.0 Then
            JoinLog(
            "ResolveJoinRequestedWkretLengthMm | geometry unavailable, fallback to user depth = " &
            tapDepthFallbackMm.ToString("0.###", CultureInfo.InvariantCulture))
        Else
            JoinLog(
            "ResolveJoinRequestedWkretLengthMm | no resolved reference, no session geometry, no user fallback")
        End If

        Return Math.Round(tapDepthFallbackMm, 3, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Both faces must be planar. The gap is the distance between the two root points, projected
    ''' onto the source plane's unit normal, in absolute value. Inventor geometry is in centimetres,
    ''' hence the factor of 10. Example: root points 2.5 cm apart along a normal of (0,0,1) give 25
    ''' mm.
    ''' </summary>
    Private Function ResolveJoinWkretReferencePlaneMaxLengthMm(
    sourceFace As FaceProxy,
    referenceFace As FaceProxy) As Double

        If sourceFace Is Nothing OrElse referenceFace Is Nothing Then Return 0.0
        If sourceFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return 0.0
        If referenceFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return 0.0

        Try
            Dim sourcePlane As Plane = TryCast(sourceFace.Geometry, Plane)
            Dim refPlane As Plane = TryCast(referenceFace.Geometry, Plane)

            If sourcePlane Is Nothing OrElse refPlane Is Nothing Then Return 0.0

            Dim tg As TransientGeometry = ThisApplication.TransientGeometry

            Dim sourcePoint As Point = sourcePlane.RootPoint
            Dim refPoint As Point = refPlane.RootPoint
            If sourcePoint Is Nothing OrElse refPoint Is Nothing Then Return 0.0

            Dim normal As Vector = sourcePlane.Normal.AsVector()
            If normal Is Nothing Then Return 0.0
            If normal.Length <= 0.0 Then Return 0.0
            ' Normalising is needed because a dot product with a non-unit normal would scale the
            ' measured distance.
            normal.Normalize()

            Dim v As Vector = tg.CreateVector(
            refPoint.X - sourcePoint.X,
            refPoint.Y - sourcePoint.Y,
            refPoint.Z - sourcePoint.Z)

            Dim dist As Double = Math.Abs(v.DotProduct(normal))

            Dim maxLenMm As Double = Math.Max(0.0, dist * 10.0)

            JoinLog($"ResolveJoinWkretReferencePlaneMaxLengthMm | distanceMm={maxLenMm.ToString("0.###", CultureInfo.InvariantCulture)}")

            Return maxLenMm

        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' The source face must be planar and the reference face cylindrical. The base point's offset
    ''' along the source normal, minus the radius, gives the clearance to the cylinder surface.
    ''' </summary>
    Private Function ResolveJoinWkretReferenceCylinderMaxLengthMm(
    sourceFace As FaceProxy,
    referenceFace As FaceProxy) As Double

        If sourceFace Is Nothing OrElse referenceFace Is Nothing Then Return 0.0
        If sourceFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Return 0.0
        If referenceFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return 0.0

        Try
            Dim sourcePlane As Plane = TryCast(sourceFace.Geometry, Plane)
            Dim refCyl As Cylinder = TryCast(referenceFace.Geometry, Cylinder)

            If sourcePlane Is Nothing OrElse refCyl Is Nothing Then Return 0.0
            If refCyl.BasePoint Is Nothing Then Return 0.0
            If refCyl.Radius <= 0.0# Then Return 0.0

            Dim tg As TransientGeometry = ThisApplication.TransientGeometry

            Dim sourcePoint As Point = sourcePlane.RootPoint
            If sourcePoint Is Nothing Then Return 0.0

            Dim normal As Vector = sourcePlane.Normal.AsVector()
            If normal Is Nothing Then Return 0.0
            If normal.Length <= 0.0 Then Return 0.0
            normal.Normalize()

            Dim v As Vector = tg.CreateVector(
            refCyl.BasePoint.X - sourcePoint.X,
            refCyl.BasePoint.Y - sourcePoint.Y,
            refCyl.BasePoint.Z - sourcePoint.Z)

            ' distancia: od source plane do osi walu
            Dim distToAxis As Double = Math.Abs(v.DotProduct(normal))

            ' zostawiamy ostatni promień wału jako zapas
            Dim surfaceDist As Double = distToAxis - refCyl.Radius
            ' Example: 3.0 cm to the axis with a 1.0 cm radius gives 20 mm. A base point closer
            ' than the radius would go negative and is clamped to 0.
            Dim maxLenMm As Double = Math.Max(0.0, surfaceDist * 10.0)

            JoinLog(
            "ResolveJoinWkretReferenceCylinderMaxLengthMm | " &
            "planeToAxisMm=" & (distToAxis * 10.0).ToString("0.###", CultureInfo.InvariantCulture) & " | " &
            "radiusMm=" & (refCyl.Radius * 10.0).ToString("0.###", CultureInfo.InvariantCulture) & " | " &
            "usableMm=" & maxLenMm.ToString("0.###", CultureInfo.InvariantCulture))

            Return maxLenMm

        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on the reference face type only; each helper checks the source face itself. Every
    ''' failure path yields 0, which callers can read as no reference limit.
    ''' </summary>
    Private Function ResolveJoinWkretReferenceMaxLengthMm(
    ctx As RoboHoleExecutionContext) As Double

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            Return 0.0
        End If

        Dim sourceFace As FaceProxy = ctx.Req.JoinSourceFace
        Dim referenceFace As FaceProxy = ctx.Req.WkretDepthReferenceFace

        ' NOWY PLAN PROJ-WKRET:
        ' WkretDepthReferenceFace może być ustawiane z targetów SideB/topFace
        ' co siedzi na dziurze z targetu, a JoinSourceFace nie musi pochodzić
        ' z samego setupu strony źródłowej. Tutaj nie robimy już twardego reject.

        If sourceFace Is Nothing OrElse referenceFace Is Nothing Then
            JoinLog("ResolveJoinWkretReferenceMaxLengthMm | no depth reference")
            Return 0.0
        End If

        ' Only planar and cylindrical references are supported; any other type is logged and
        ' returns 0.
        Select Case referenceFace.SurfaceType

            Case SurfaceTypeEnum.kPlaneSurface
                Return ResolveJoinWkretReferencePlaneMaxLengthMm(sourceFace, referenceFace)

            Case SurfaceTypeEnum.kCylinderSurface
                Return ResolveJoinWkretReferenceCylinderMaxLengthMm(sourceFace, referenceFace)

            Case Else
                JoinLog("ResolveJoinWkretReferenceMaxLengthMm | unsupported surfaceType=" & referenceFace.SurfaceType.ToString())
                Return 0.0

        End Select

    End Function

End Class
