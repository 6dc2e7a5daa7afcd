' Records holes created in join capture mode as session holes.
' RegisterJoinSessionHoleFromCreatedFeature takes a freshly built hole feature and reads it
' through a capture seed (the feature's faces and cylinders) or, failing that, a plain feature
' snapshot. It then picks the live target face, the seat face and the available hole depth, and
' hands everything to RegisterJoinSessionHoleFromKnownData, which builds and adds the hole. State
' shared with the rest of the class includes the JoinCurrent* target context, the session hole
' list and two highlight sets that are only used when join debugging is on. The remaining helpers
' derive diameters, cylinder axes and axis positions of edge centres from Inventor geometry,
' working in centimetres.
Imports Inventor
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    Private Function RegisterJoinSessionHoleFromKnownData(
        ByVal sourceOccurrence As Inventor.ComponentOccurrence,
        ByVal sourceTargetFace As Inventor.FaceProxy,
        ByVal createdHoleFeature As Inventor.HoleFeature,
        ByVal axisOrigin As Inventor.Point,
        ByVal axisDirection As Inventor.UnitVector,
        ByVal holeKind As RoboJoinHoleKind,
        ByVal diameterMm As Double,
        ByVal isThrough As Boolean,
        ByVal threadDesignation As String,
        ByVal fitName As String,
        ByVal threadDepthMm As Double,
        ByVal dowelEmbedmentMm As Double,
        ByVal engagementMm As Double,
        ByVal availableHoleDepthMm As Double,
        ByVal headSide As RoboJoinHeadSide,
        ByVal seatFace As Inventor.FaceProxy,
        ByVal hasCounterbore As Boolean,
        ByVal counterboreDiameterMm As Double,
        ByVal counterboreDepthMm As Double,
        ByVal hasCountersink As Boolean,
        ByVal countersinkDiameterMm As Double,
        ByVal countersinkAngleDeg As Double,
        Optional ByVal debugName As String = "",
        Optional ByVal captureStage As String = "",
        Optional ByVal captureSource As String = "",
        Optional ByVal geometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
    ) As SessionHole
        ' Outside capture mode nothing is built or added, so callers must treat Nothing as "not
        ' registered" as well as "failed".
        If Not IsJoinCaptureModeActive() Then
            Return Nothing
        End If

        Dim effectiveDebugName As String = debugName
        ' A blank or whitespace-only name counts as missing, and the name is then built from kind,
        ' diameter and thread.
        If String.IsNullOrWhiteSpace(effectiveDebugName) Then
            effectiveDebugName = BuildJoinDebugName(holeKind, diameterMm, threadDesignation)
        End If

        Dim createdHole As SessionHole = BuildSessionHoleFromKnownData(
            sourceOccurrence,
            sourceTargetFace,
            createdHoleFeature,
            axisOrigin,
            axisDirection,
            holeKind,
            diameterMm,
            isThrough,
            threadDesignation,
            fitName,
            threadDepthMm,
            dowelEmbedmentMm,
            engagementMm,
            availableHoleDepthMm,
            headSide,
            seatFace,
            hasCounterbore,
            counterboreDiameterMm,
            counterboreDepthMm,
            hasCountersink,
            countersinkDiameterMm,
            countersinkAngleDeg,
            effectiveDebugName,
            captureStage,
            captureSource,
            geometryFlavor
        )

        ' When the builder declines, the session list and status bar are left untouched.
        If createdHole Is Nothing Then
            Return Nothing
        End If

        ' The hole is added before the status text is built, so the count shown already includes
        ' this hole.
        AddSessionHole(createdHole)

        ' A status bar failure is swallowed so that it cannot undo or hide a registration that has
        ' already happened.
        Try
            ThisApplication.StatusBarText =
                "JOIN MODE: zapisano otwór sesyjny. Liczba otworów w sesji = " &
                JoinSessionHoleCount.ToString()
        Catch
        End Try

        Return createdHole
    End Function

    Private Function RegisterJoinSessionHoleFromCreatedFeature(
        ByVal createdHoleFeature As Inventor.HoleFeature,
        ByVal axisOrigin As Inventor.Point,
        ByVal axisDirection As Inventor.UnitVector,
        ByVal knownHoleKind As RoboJoinHoleKind,
        ByVal knownThreadDepthMm As Double,
        ByVal knownDowelEmbedmentMm As Double,
        ByVal knownEngagementMm As Double,
        ByVal forcedIsThrough As Boolean,
        Optional ByVal fallbackThreadDesignation As String = "",
        Optional ByVal fallbackFitName As String = "",
        Optional ByVal explicitSeatFace As Inventor.FaceProxy = Nothing,
        Optional ByVal debugName As String = "",
        Optional ByVal geometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
    ) As SessionHole
        ' Each early exit below logs its own reason, so a missing hole can be traced to the first
        ' guard that failed.
        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature ENTER")
        If Not IsJoinCaptureModeActive() Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: IsJoinCaptureModeActive=False")
            Return Nothing
        End If

        If Not HasJoinExecutionContext() Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: HasJoinExecutionContext=False")
            Return Nothing
        End If

        If createdHoleFeature Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: createdHoleFeature Is Nothing")
            Return Nothing
        End If

        If axisOrigin Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: axisOrigin Is Nothing")
            Return Nothing
        End If

        If axisDirection Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: axisDirection Is Nothing")
            Return Nothing
        End If

        ' Versions older than 2024 take extra paths that map the stored stable face seed back to a
        ' live face, with a legacy resolver as the last resort.
        Dim isOlderThan2024 As Boolean = RoboInventorVersion.IsOlderThan(ThisApplication, 2024)
        ' The hint starts as the current target face and is replaced only when a stable seed
        ' resolves.
        Dim liveTargetFaceHint As Inventor.FaceProxy = JoinCurrentTargetFace

        ' If the seed does not resolve, only a log line is written and the current target face
        ' stays the hint.
        If isOlderThan2024 AndAlso Not JoinCurrentTargetFaceSeed Is Nothing Then
            Dim stableTargetFaceHint As Inventor.FaceProxy =
                ResolveStablePlanarFaceSeedToLiveFace(
                    JoinCurrentTargetFaceSeed,
                    JoinCurrentTargetOccurrence,
                    JoinCurrentTargetFace
                )

            If Not stableTargetFaceHint Is Nothing Then
                liveTargetFaceHint = stableTargetFaceHint
                JoinLog(
                    "[JOIN2020] RegisterJoinSessionHoleFromCreatedFeature stable target face resolved before capture seed | " &
                    JoinFaceText(liveTargetFaceHint)
                )
            Else
                JoinLog(
                    "[JOIN2020] RegisterJoinSessionHoleFromCreatedFeature stable target face MISS before capture seed"
                )
            End If
        End If

        Dim captureSeed As RoboJoinFeatureCaptureSeed = Nothing
        Dim snap As RoboJoinHoleFeatureSnapshot = Nothing

        ' A capture seed needs both the host occurrence and a face hint, and its snapshot is
        ' preferred when it builds. The seed can come back set even when this call returns False,
        ' and it is still used later for face resolution and depth, just not for its snapshot.
        If Not JoinCurrentTargetOccurrence Is Nothing AndAlso
           Not liveTargetFaceHint Is Nothing Then
            If TryBuildJoinFeatureCaptureSeed(
            createdHoleFeature,
            JoinCurrentTargetOccurrence,
            liveTargetFaceHint,
            captureSeed) Then

                snap = captureSeed.Snapshot
            End If
        End If

        ' This fallback reads the snapshot straight from the feature, without host faces or
        ' cylinders, and if it also fails nothing is registered.
        If snap Is Nothing Then
            If Not TryBuildJoinHoleFeatureSnapshot(createdHoleFeature, snap) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: TryBuildJoinHoleFeatureSnapshot=False")
                Return Nothing
            End If
        End If

        ' Guards against a snapshot builder that reports success but leaves the object empty.
        If snap Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: snap Is Nothing")
            Return Nothing
        End If

        ' Through-ness comes from the caller and never from the snapshot.
        Dim effectiveIsThrough As Boolean = forcedIsThrough
        Dim effectiveThread As String = snap.ThreadDesignation

        ' The feature's thread wins, and the fallback is used only when it is blank. The If
        ' operator turns a Nothing fallback into an empty string.
        If String.IsNullOrWhiteSpace(effectiveThread) Then
            effectiveThread = If(fallbackThreadDesignation, "")
        End If

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature SNAP | diameterMm=" & Math.Round(snap.DiameterMm, 3).ToString(CultureInfo.InvariantCulture) & " | isThrough=" & effectiveIsThrough.ToString() & " | thread=" & effectiveThread & " | fit=" & fallbackFitName & " | hasCBORE=" & snap.HasCounterbore.ToString() & " | hasCSINK=" & snap.HasCountersink.ToString())

        ' The hint's readability is checked once here and gates both the near-axis search and the
        ' final use of the hint itself.
        Dim currentTargetFaceOk As Boolean = IsFaceProxyReadableBasic(liveTargetFaceHint)
        Dim liveTargetFace As FaceProxy = Nothing

        ' Resolution order is stable seed (older versions only), then the face nearest the axis,
        ' then the legacy resolver (older versions only), then the raw hint. Each step runs only
        ' while the face is still Nothing.
        If isOlderThan2024 AndAlso Not JoinCurrentTargetFaceSeed Is Nothing Then
            liveTargetFace =
                ResolveStablePlanarFaceSeedToLiveFace(
                    JoinCurrentTargetFaceSeed,
                    JoinCurrentTargetOccurrence,
                    liveTargetFaceHint
                )
        End If

        ' On older versions an exception from the near-axis search is absorbed by switching to the
        ' legacy resolver, and on newer versions it propagates to the caller.
        If (liveTargetFace Is Nothing) AndAlso currentTargetFaceOk Then
            Try
                liveTargetFace = ResolveLiveJoinTargetFaceNearAxis(
                JoinCurrentTargetOccurrence,
                liveTargetFaceHint,
                axisOrigin)
            Catch ex As Exception
                If isOlderThan2024 Then
                    ' captureSeed may be Nothing here if the capture seed could not be built.
                    liveTargetFace = ResolveLiveJoinTargetFaceFromCreatedFeatureLegacy(captureSeed, axisOrigin)
                Else
                    Throw
                End If
            End Try
        End If

        If (liveTargetFace Is Nothing) AndAlso isOlderThan2024 Then
            liveTargetFace = ResolveLiveJoinTargetFaceFromCreatedFeatureLegacy(captureSeed, axisOrigin)
        End If

        If (liveTargetFace Is Nothing) AndAlso currentTargetFaceOk Then
            liveTargetFace = liveTargetFaceHint
        End If

        ' Without a live target face the hole is not registered at all.
        If liveTargetFace Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] liveTargetFace unresolved | legacy=" & isOlderThan2024.ToString() & " | currentTargetFaceOk=" & currentTargetFaceOk.ToString())
            Return Nothing
        End If

        ' The seed's host face is overwritten with the resolved live face, so debug output and
        ' later users of the seed see the face actually chosen.
        If Not captureSeed Is Nothing Then
            captureSeed.HostTargetFace = liveTargetFace
            DebugJoinFeatureCaptureSeed(captureSeed, "RegisterJoinSessionHoleFromCreatedFeature | " & debugName)
        End If

        ' An explicit seat face is kept only if it is readable and is not the same native face as
        ' the current target face. A seat equal to the target face is swapped for the freshly
        ' resolved live face, and a missing or unreadable seat falls back to it too.
        Dim seatToUse As Inventor.FaceProxy = explicitSeatFace

        If (seatToUse Is Nothing) OrElse Not IsFaceProxyReadableBasic(seatToUse) Then
            seatToUse = liveTargetFace
        ElseIf currentTargetFaceOk AndAlso AreSameNativeFaceSafe(seatToUse, JoinCurrentTargetFace) Then
            seatToUse = liveTargetFace
        End If

        ' Depth is measured or defaulted by kind and flavour, and a result of 0 means no available
        ' depth was determined.
        Dim availableHoleDepthMm As Double =
        ResolveJoinAvailableThreadDepthMmFromCapture(
            knownHoleKind,
            geometryFlavor,
            effectiveIsThrough,
            knownThreadDepthMm,
            knownDowelEmbedmentMm,
            axisOrigin,
            axisDirection,
            captureSeed
        )

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature AVAILABLE_HOLE | debugName=" & debugName & " | holeKind=" & knownHoleKind.ToString() & " | isThrough=" & effectiveIsThrough.ToString() & " | knownThreadDepthMm=" & knownThreadDepthMm.ToString(CultureInfo.InvariantCulture) & " | knownDowelEmbedmentMm=" & knownDowelEmbedmentMm.ToString(CultureInfo.InvariantCulture) & " | availableHoleDepthMm=" & availableHoleDepthMm.ToString("0.###", CultureInfo.InvariantCulture))

        ' The fallback name uses the snapshot diameter and the effective thread, so it matches the
        ' data passed on below.
        Dim effectiveDebugName As String = debugName
        If String.IsNullOrWhiteSpace(effectiveDebugName) Then
            effectiveDebugName = BuildJoinDebugName(knownHoleKind, snap.DiameterMm, effectiveThread)
        End If

        ' Occurrence, head side and the target context come from the current join state, and the
        ' stage is fixed to CREATED_FEATURE.
        Dim createdHole As SessionHole = RegisterJoinSessionHoleFromKnownData(
            JoinCurrentTargetOccurrence,
            liveTargetFace,
            createdHoleFeature,
            axisOrigin,
            axisDirection,
            knownHoleKind,
            snap.DiameterMm,
            effectiveIsThrough,
            effectiveThread,
            fallbackFitName,
            knownThreadDepthMm,
            knownDowelEmbedmentMm,
            knownEngagementMm,
            availableHoleDepthMm,
            JoinCurrentHeadSide,
            seatToUse,
            snap.HasCounterbore,
            snap.CounterboreDiameterMm,
            snap.CounterboreDepthMm,
            snap.HasCountersink,
            snap.CountersinkDiameterMm,
            snap.CountersinkAngleDeg,
            effectiveDebugName,
            "CREATED_FEATURE",
            ResolveJoinCaptureSourceLabel(""),
            geometryFlavor
        )

        ' The face seed, connection kind and mount references are set only after
        ' RegisterJoinSessionHoleFromKnownData has returned, and only when it produced a hole.
        If Not createdHole Is Nothing Then
            createdHole.SourceTargetFaceSeed = JoinCurrentTargetFaceSeed
            createdHole.ConnectionKind = JoinCurrentConnectionKind
            ApplyResolvedMountRefsToSessionHoleFromStoredContext(
                   createdHole,
                   createdHoleFeature,
                   axisOrigin)

            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: SessionHole OK | debugName=" & effectiveDebugName &
     " | isThrough=" & createdHole.IsThrough.ToString() &
     " | logicalSide=" & createdHole.LogicalSide.ToString() &
     " | captureStage=" & createdHole.CaptureStage &
     " | captureSource=" & createdHole.CaptureSource &
     " | availableHoleDepthMm=" & createdHole.AvailableHoleDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
        Else
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] RegisterJoinSessionHoleFromCreatedFeature EXIT: SessionHole=None | debugName=" & effectiveDebugName)
        End If

        Return createdHole
    End Function

    ''' <summary>
    ''' Every capture log line carries the same tag and is written only when the join file log flag
    ''' is on.
    ''' </summary>
    Private Sub JoinCaptureLog(ByVal text As String)
        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] " & text)
    End Sub

    Private Sub JoinCaptureLogSep(Optional ByVal title As String = Nothing)
        RoboLog.LogSepIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] " & title)
    End Sub

    ''' <summary>
    ''' Each highlight set is cleared in its own Try, so a failure on one still clears the other.
    ''' Both fields are then reset so that EnsureJoinCaptureDebugHighlights creates fresh sets.
    ''' </summary>
    Private Sub ClearJoinCaptureDebugVisuals()
        Try
            If Not _joinCaptureTargetFaceHighlight Is Nothing Then
                _joinCaptureTargetFaceHighlight.Clear()
            End If
        Catch
        End Try

        Try
            If Not _joinCaptureCylinderHighlight Is Nothing Then
                _joinCaptureCylinderHighlight.Clear()
            End If
        Catch
        End Try

        _joinCaptureTargetFaceHighlight = Nothing
        _joinCaptureCylinderHighlight = Nothing

        Try
            ThisApplication.ActiveView.Update()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The sets are created lazily on the active document, the target face in blue and the
    ''' cylinders in green, and any failure drops both so nothing half-built is kept.
    ''' </summary>
    Private Sub EnsureJoinCaptureDebugHighlights()
        If Not RoboLog.DEBUG_JOINMODE Then Return
        Try
            Dim oDoc As Inventor.Document = ThisApplication.ActiveDocument
            If oDoc Is Nothing Then
                Return
            End If

            If _joinCaptureTargetFaceHighlight Is Nothing Then
                _joinCaptureTargetFaceHighlight = oDoc.CreateHighlightSet()
                _joinCaptureTargetFaceHighlight.Color = ThisApplication.TransientObjects.CreateColor(0, 120, 255, 1.0)
            End If

            If _joinCaptureCylinderHighlight Is Nothing Then
                _joinCaptureCylinderHighlight = oDoc.CreateHighlightSet()
                _joinCaptureCylinderHighlight.Color = ThisApplication.TransientObjects.CreateColor(0, 255, 0, 1.0)
            End If
        Catch
            _joinCaptureTargetFaceHighlight = Nothing
            _joinCaptureCylinderHighlight = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Clearing before re-creating means each call shows only the latest seed's faces.
    ''' </summary>
    Private Sub ShowJoinFeatureCaptureDebugVisuals(ByVal seed As RoboJoinFeatureCaptureSeed)
        If Not RoboLog.DEBUG_JOINMODE Then Return
        If seed Is Nothing Then
            Return
        End If

        ClearJoinCaptureDebugVisuals()
        EnsureJoinCaptureDebugHighlights()

        Try
            If Not seed.HostTargetFace Is Nothing AndAlso Not _joinCaptureTargetFaceHighlight Is Nothing Then
                _joinCaptureTargetFaceHighlight.AddItem(seed.HostTargetFace)
            End If
        Catch
        End Try

        If Not seed.Cylinders Is Nothing Then
            ' Cylinders are highlighted one by one, so a face that cannot be added is skipped
            ' without stopping the rest.
            For Each cyl As ThisRule_ROBOHOLE.RoboJoinCapturedCylinder In seed.Cylinders
                If cyl Is Nothing Then Continue For
                If cyl.Face Is Nothing Then Continue For

                Try
                    If Not _joinCaptureCylinderHighlight Is Nothing Then
                        _joinCaptureCylinderHighlight.AddItem(cyl.Face)
                    End If
                Catch
                End Try
            Next
        End If

        Try
            ThisApplication.ActiveView.Update()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Collects the feature's face proxies in the host occurrence and the cylinders among them,
    ''' then builds a snapshot from that. The seed is assigned before HasBasicData is checked, so a
    ''' False result can still leave a seed in the ByRef argument.
    ''' </summary>
    Private Function TryBuildJoinFeatureCaptureSeed(
        ByVal createdHoleFeature As Inventor.HoleFeature,
        ByVal hostOccurrence As Inventor.ComponentOccurrence,
        ByVal hostTargetFace As Inventor.FaceProxy,
        ByRef seed As RoboJoinFeatureCaptureSeed
    ) As Boolean
        seed = Nothing
        If createdHoleFeature Is Nothing Then Return False
        If hostOccurrence Is Nothing Then Return False
        If hostTargetFace Is Nothing Then Return False

        Dim featureFaces As List(Of Inventor.FaceProxy) =
            GetHoleFeatureFaceProxies(createdHoleFeature, hostOccurrence)

        ' With no feature faces there is nothing to capture, and the ByRef seed stays Nothing.
        If featureFaces Is Nothing OrElse featureFaces.Count = 0 Then
            Return False
        End If

        ' The cylinder list may be empty, and then the snapshot's diameter must come from the
        ' thread or the feature itself.
        Dim cylinders As List(Of RoboJoinCapturedCylinder) =
            CollectJoinCapturedCylinders(featureFaces)

        Dim candidateSeed As New RoboJoinFeatureCaptureSeed()
        candidateSeed.CreatedHoleFeature = createdHoleFeature
        candidateSeed.HostOccurrence = hostOccurrence
        candidateSeed.HostTargetFace = hostTargetFace
        candidateSeed.FeatureFaces = featureFaces
        candidateSeed.Cylinders = cylinders

        Dim snapshot As RoboJoinHoleFeatureSnapshot = Nothing
        If Not TryBuildJoinHoleFeatureSnapshotFromCaptureSeed(candidateSeed, snapshot) Then
            Return False
        End If

        candidateSeed.Snapshot = snapshot

        seed = candidateSeed
        Return seed.HasBasicData()
    End Function

    ''' <summary>
    ''' Diameter priority is: thread nominal size if a thread is present, then the feature's own
    ''' diameter, then the smallest captured cylinder. Each step is tried only while the diameter is
    ''' still zero or negative.
    ''' </summary>
    Private Function TryBuildJoinHoleFeatureSnapshotFromCaptureSeed(
        ByVal seed As RoboJoinFeatureCaptureSeed,
        ByRef snapshot As RoboJoinHoleFeatureSnapshot
    ) As Boolean
        snapshot = Nothing

        If seed Is Nothing Then Return False
        If seed.CreatedHoleFeature Is Nothing Then Return False
        If seed.FeatureFaces Is Nothing OrElse seed.FeatureFaces.Count = 0 Then Return False

        Dim s As New RoboJoinHoleFeatureSnapshot()
        s.ThreadDesignation = GetHoleFeatureThreadDesignationSafe(seed.CreatedHoleFeature)
        s.HasThread = Not String.IsNullOrWhiteSpace(s.ThreadDesignation)

        If s.HasThread Then
            s.DiameterMm = ResolveJoinThreadNominalDiameterMm(s.ThreadDesignation)
        End If

        If s.DiameterMm <= 0.0 Then
            s.DiameterMm = GetHoleFeatureDiameterMmSafe(seed.CreatedHoleFeature)
        End If

        If s.DiameterMm <= 0.0 Then
            s.DiameterMm = ResolveJoinCapturedMainDiameterMm(seed.Cylinders)
        End If

        ' Counterbore and countersink are read whatever the diameter, but the snapshot is rejected
        ' below if no positive diameter was found.
        ReadHoleFeatureCounterboreSafe(
            seed.CreatedHoleFeature,
            s.HasCounterbore,
            s.CounterboreDiameterMm,
            s.CounterboreDepthMm
        )

        ReadHoleFeatureCountersinkSafe(
            seed.CreatedHoleFeature,
            s.HasCountersink,
            s.CountersinkDiameterMm,
            s.CountersinkAngleDeg
        )

        If s.DiameterMm <= 0.0 Then Return False

        snapshot = s
        Return True
    End Function

    ''' <summary>
    ''' Takes the smallest positive cylinder radius, so a wider counterbore cylinder in the same
    ''' feature does not win. Inventor radii are in centimetres, so radius × 2 × 10 gives the
    ''' diameter in mm: 0.25 cm gives 5 mm.
    ''' </summary>
    Private Function ResolveJoinCapturedMainDiameterMm(
        ByVal cylinders As List(Of RoboJoinCapturedCylinder)
    ) As Double
        If cylinders Is Nothing OrElse cylinders.Count = 0 Then Return 0.0

        Dim bestRadiusCm As Double = Double.MaxValue

        For Each cyl As RoboJoinCapturedCylinder In cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For
            If cyl.RadiusCm <= 0.0 Then Continue For

            If cyl.RadiusCm < bestRadiusCm Then
                bestRadiusCm = cyl.RadiusCm
            End If
        Next

        ' MaxValue is still there only when no cylinder was valid with a positive radius, and 0
        ' then signals "no diameter".
        If bestRadiusCm = Double.MaxValue Then Return 0.0
        Return bestRadiusCm * 20.0
    End Function

    ''' <summary>
    ''' Non-cylindrical faces are skipped silently, so the result may be shorter than the input or
    ''' empty, but never Nothing.
    ''' </summary>
    Private Function CollectJoinCapturedCylinders(
        ByVal featureFaces As List(Of Inventor.FaceProxy)
    ) As List(Of RoboJoinCapturedCylinder)
        Dim result As New List(Of RoboJoinCapturedCylinder)

        If featureFaces Is Nothing OrElse featureFaces.Count = 0 Then
            Return result
        End If

        For Each oFaceProxy As Inventor.FaceProxy In featureFaces
            Dim candidate As RoboJoinCapturedCylinder = Nothing

            If Not TryBuildJoinCapturedCylinder(oFaceProxy, candidate) Then Continue For
            result.Add(candidate)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Accepts only faces whose surface type is cylindrical and whose geometry casts to a Cylinder
    ''' with a positive radius, a base point and an axis.
    ''' </summary>
    Private Function TryBuildJoinCapturedCylinder(
        ByVal faceProxy As Inventor.FaceProxy,
        ByRef candidate As RoboJoinCapturedCylinder
    ) As Boolean
        candidate = Nothing

        If faceProxy Is Nothing Then Return False
        If faceProxy.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Return False

        Dim oCyl As Inventor.Cylinder = Nothing
        ' Reading Geometry can throw on a proxy that is no longer valid, and that is treated as
        ' "not a cylinder".
        Try
            oCyl = TryCast(faceProxy.Geometry, Inventor.Cylinder)
        Catch
            oCyl = Nothing
        End Try

        If oCyl Is Nothing Then Return False
        If oCyl.Radius <= 0.0 Then Return False
        If oCyl.BasePoint Is Nothing Then Return False
        If oCyl.AxisVector Is Nothing Then Return False

        Dim g As Inventor.TransientGeometry = ThisApplication.TransientGeometry

        ' The base point and axis are copied into new transient objects, and the radius stays in
        ' centimetres.
        Dim axisOrigin As Inventor.Point =
            g.CreatePoint(oCyl.BasePoint.X, oCyl.BasePoint.Y, oCyl.BasePoint.Z)

        Dim axisDirection As Inventor.UnitVector =
            g.CreateUnitVector(oCyl.AxisVector.X, oCyl.AxisVector.Y, oCyl.AxisVector.Z)

        Dim axis As RoboJoinAxisLine = CreateJoinAxisLine(axisOrigin, axisDirection)
        If axis Is Nothing OrElse Not axis.IsValid() Then Return False

        candidate = New RoboJoinCapturedCylinder()

        candidate.Face = faceProxy
        candidate.RadiusCm = oCyl.Radius
        candidate.Axis = axis
        candidate.AxisOrigin = axisOrigin
        candidate.AxisDirection = axisDirection

        Return candidate.IsValid()
    End Function

    ''' <summary>
    ''' Edge-based measurement is used for thread and dowel holes, and for clearance holes only when
    ''' they are through and of the fitted plain flavour. Every other case returns 0.
    ''' </summary>
    Private Function ResolveJoinAvailableThreadDepthMmFromCapture(
    ByVal knownHoleKind As RoboJoinHoleKind,
    ByVal geometryFlavor As RoboJoinHoleGeometryFlavor,
    ByVal isThrough As Boolean,
    ByVal knownThreadDepthMm As Double,
    ByVal knownDowelEmbedmentMm As Double,
    ByVal axisOrigin As Inventor.Point,
    ByVal axisDirection As Inventor.UnitVector,
    ByVal captureSeed As RoboJoinFeatureCaptureSeed
) As Double
        Dim shouldUseCylinderEdgeSampling As Boolean = False

        Select Case knownHoleKind

            Case RoboJoinHoleKind.Clearance
                shouldUseCylinderEdgeSampling =
                    isThrough AndAlso
                    geometryFlavor = RoboJoinHoleGeometryFlavor.FittedPlainHole

            Case RoboJoinHoleKind.Thread,
             RoboJoinHoleKind.Dowel
                shouldUseCylinderEdgeSampling = True

        End Select

        ' Kinds not listed in the Select, or a clearance hole that is blind or of another flavour,
        ' end here with depth 0.
        If Not shouldUseCylinderEdgeSampling Then
            JoinCaptureLog(
            "AvailableHoleDepth | skip | holeKind=" & knownHoleKind.ToString() &
            " | geometryFlavor=" & geometryFlavor.ToString() &
            " | isThrough=" & isThrough.ToString()
        )
            Return 0.0
        End If

        If axisOrigin Is Nothing OrElse axisDirection Is Nothing Then
            JoinCaptureLog("AvailableHoleDepth | skip | axis missing")
            Return 0.0
        End If

        Dim measuredThroughDepthMm As Double =
    MeasureJoinThroughThreadDepthMmFromCylinderAdjacentPlanarFaces(
        axisOrigin,
        axisDirection,
        captureSeed
    )

        ' A positive measurement always wins over the fallback. Example: a thread with a
        ' measurement of 0 and a known depth of 12 gives 12, a measurement of 8.5 gives 8.5, and a
        ' known depth of −3 with no measurement gives 0.
        Dim fallbackDepthMm As Double = 0.0
        Dim depthSourceLabel As String = ""
        Dim throughLabel As String = If(isThrough, "THROUGH", "BLIND")

        Select Case knownHoleKind
            Case RoboJoinHoleKind.Thread
                fallbackDepthMm = Math.Max(0.0, knownThreadDepthMm)
                depthSourceLabel = "THREAD"

            Case RoboJoinHoleKind.Dowel
                fallbackDepthMm = Math.Max(0.0, knownDowelEmbedmentMm)
                depthSourceLabel = "DOWEL"

            Case RoboJoinHoleKind.Clearance
                fallbackDepthMm = 0.0
                depthSourceLabel = "CLEARANCE"
        End Select

        Dim finalDepthMm As Double =
        If(measuredThroughDepthMm > 0.0, measuredThroughDepthMm, fallbackDepthMm)

        JoinCaptureLog(
        "AvailableHoleDepth | " & depthSourceLabel & " " & throughLabel &
        " | measuredMm=" & measuredThroughDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
        " | fallbackMm=" & fallbackDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
        " | finalMm=" & finalDepthMm.ToString("0.###", CultureInfo.InvariantCulture)
    )

        Return finalDepthMm
    End Function

    ''' <summary>
    ''' Returns the axis position, in cm, of the centre of every circular edge bounding the captured
    ''' cylinder faces whose centre lies on the given axis. The order follows cylinder and edge
    ''' enumeration, and shared edges may appear twice.
    ''' </summary>
    Private Function CollectJoinAxisParamsFromCylinderEdgeCenters(
    ByVal cylinders As List(Of RoboJoinCapturedCylinder),
    ByVal axisOrigin As Inventor.Point,
    ByVal axisDirection As Inventor.UnitVector
) As List(Of Double)
        Dim result As New List(Of Double)

        If cylinders Is Nothing OrElse cylinders.Count = 0 Then
            Return result
        End If

        If axisOrigin Is Nothing Then
            Return result
        End If

        If axisDirection Is Nothing Then
            Return result
        End If

        Dim axis As RoboJoinAxisLine = CreateJoinAxisLine(axisOrigin, axisDirection)
        If axis Is Nothing OrElse Not axis.IsValid() Then
            Return result
        End If

        For Each cyl As RoboJoinCapturedCylinder In cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For
            If cyl.Face Is Nothing Then Continue For

            ' Edges are mapped into the face's own occurrence, so a cylinder face whose occurrence
            ' cannot be read is skipped.
            Dim oFaceComp As Inventor.ComponentOccurrence = Nothing

            Try
                oFaceComp = cyl.Face.ContainingOccurrence
            Catch
                oFaceComp = Nothing
            End Try

            If oFaceComp Is Nothing Then Continue For

            For Each oEdgeObj As Inventor.Edge In cyl.Face.Edges
                If oEdgeObj Is Nothing Then Continue For

                Dim edgeProxy As Inventor.EdgeProxy = ToEdgeProxySafe(oEdgeObj, oFaceComp)
                If edgeProxy Is Nothing Then Continue For

                Dim axisParamCm As Double = 0.0

                If TryGetJoinAxisParamFromCylinderEdgeCenter(
                edgeProxy,
                axis,
                axisParamCm) Then

                    result.Add(axisParamCm)

                    JoinCaptureLog(
                    "AvailableThreadDepth | center fallback accepted edge" &
                    " | edge=" & JoinEdgeText(edgeProxy) &
                    " | axisParamCm=" & axisParamCm.ToString("0.######", CultureInfo.InvariantCulture)
                )
                End If
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Only round edges with a readable centre and a positive radius count. The centre must lie
    ''' within 0.001 cm (0.01 mm) of the axis, so a centre 0.002 cm off is rejected and logged.
    ''' </summary>
    Private Function TryGetJoinAxisParamFromCylinderEdgeCenter(
    ByVal edgeProxy As Inventor.EdgeProxy,
    ByVal axis As RoboJoinAxisLine,
    ByRef axisParamCm As Double
) As Boolean
        axisParamCm = 0.0

        If edgeProxy Is Nothing Then Return False
        If axis Is Nothing OrElse Not axis.IsValid() Then Return False
        If Not IsRoundCurveType(edgeProxy.GeometryType) Then Return False

        Dim center As Inventor.Point = Nothing
        Dim radiusCm As Double = 0.0
        If Not TryGetCircularEdgeCenterAndRadius(edgeProxy, center, radiusCm) Then Return False

        If center Is Nothing Then Return False
        If radiusCm <= 0.0 Then Return False

        Dim distToAxisCm As Double = DistancePointToAxisCm(center, axis)
        If distToAxisCm > 0.001 Then
            JoinCaptureLog(
            "AvailableThreadDepth | center fallback rejected edge off axis" &
            " | edge=" & JoinEdgeText(edgeProxy) &
            " | distToAxisCm=" & distToAxisCm.ToString("0.######", CultureInfo.InvariantCulture)
        )
            Return False
        End If

        ' The parameter is the centre's position along the axis measured from the axis origin, in
        ' cm.
        axisParamCm = ProjectPointToJoinAxisParamCm(
        axis.Origin,
        axis.Direction,
        center)

        Return True
    End Function

End Class
