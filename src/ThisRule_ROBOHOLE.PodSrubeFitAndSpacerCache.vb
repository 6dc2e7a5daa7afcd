' Keeps the Side B hole features of a PodSrubeFit join in line with the fitted row chosen by
' pre-resolution, and caches and names a spacer template part.
' ClearJoinPodSrubeFitRuntimeResolutionState resets the shared Side B fields, and
' RememberJoinPodSrubeFitSideBCreatedFeature fills them as each Side B hole is created.
' ApplyJoinPodSrubeFitSelectedRowToSideBGeometry then rewrites those holes from
' _joinPodSrubeFitLastPreResolution, and RefreshJoinPodSrubeFitSideBSessionAfterApply registers
' them again as Side B session holes. While it does so, it points the shared _joinCurrent* context
' at the remembered target and restores the context afterwards. The spacer helpers extract an
' embedded template into a per-Inventor-year folder under local application data, pick an output
' folder from the project workspace or the active document, and build file names from sanitised
' tokens.
Imports System.Globalization
Imports System.Threading
Imports Inventor
Imports System.IO
Imports System.IO.Compression

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "POD SRUBE FIT 1:1 RUNTIME EXECUTION STATE"

    ''' <summary>
    ''' Resets the Side B state that Remember, Apply and Refresh share. The head side falls back to
    ''' StartSide. An existing name list is emptied in place rather than replaced, so any code
    ''' holding a reference to it also sees it empty.
    ''' </summary>
    Private Sub ClearJoinPodSrubeFitRuntimeResolutionState()
        _joinPodSrubeFitLastPreResolution = Nothing
        _joinPodSrubeFitSideBTargetOccurrence = Nothing
        _joinPodSrubeFitSideBTargetFace = Nothing
        _joinPodSrubeFitSideBHeadSide = RoboJoinHeadSide.StartSide

        If _joinPodSrubeFitSideBFeatureNames Is Nothing Then
            _joinPodSrubeFitSideBFeatureNames = New List(Of String)()
        Else
            _joinPodSrubeFitSideBFeatureNames.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Records one hole feature created on Side B. Each guard logs its reason and returns without
    ''' touching state, so a feature is kept only when the current context is SideB with PodSrubeFit
    ''' and both the target occurrence and the face are set.
    ''' </summary>
    Private Sub RememberJoinPodSrubeFitSideBCreatedFeature(oHole As HoleFeature)
        If oHole Is Nothing Then
            JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | SKIP | oHole=Nothing")
            Exit Sub
        End If

        If Not HasJoinExecutionContext() Then
            JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | SKIP | HasJoinExecutionContext=False")
            Exit Sub
        End If

        If JoinCurrentLogicalSide <> RoboJoinLogicalSide.SideB Then
            JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | SKIP | logicalSide=" & JoinCurrentLogicalSide.ToString())
            Exit Sub
        End If

        If JoinCurrentConnectionKind <> RoboJoinConnectionKind.PodSrubeFit Then
            JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | SKIP | connectionKind=" & JoinCurrentConnectionKind.ToString())
            Exit Sub
        End If

        If JoinCurrentTargetOccurrence Is Nothing Then
            JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | SKIP | JoinCurrentTargetOccurrence=Nothing")
            Exit Sub
        End If

        If JoinCurrentTargetFace Is Nothing Then
            JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | SKIP | JoinCurrentTargetFace=Nothing")
            Exit Sub
        End If

        ' Creates the list lazily in case Clear has not run before the first Remember.
        If _joinPodSrubeFitSideBFeatureNames Is Nothing Then
            _joinPodSrubeFitSideBFeatureNames = New List(Of String)()
        End If

        ' The name is the only key Apply and Refresh use to find the feature again through
        ' FindJoinHoleFeatureByName, so a feature without a name cannot be tracked and is skipped.
        Dim featureName As String = If(SafeGetHoleFeatureName(oHole), "").Trim()
        If String.IsNullOrWhiteSpace(featureName) Then
            JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | SKIP | featureName empty")
            Exit Sub
        End If

        ' These three fields are overwritten on every accepted call, so the context of the last
        ' remembered feature wins. Every stored name is later looked up in this one occurrence.
        _joinPodSrubeFitSideBTargetOccurrence = JoinCurrentTargetOccurrence
        _joinPodSrubeFitSideBTargetFace = JoinCurrentTargetFace
        _joinPodSrubeFitSideBHeadSide = _joinCurrentHeadSide

        ' The duplicate check ignores case, so "Hole1" and "HOLE1" are stored once, keeping the
        ' first spelling.
        If Not _joinPodSrubeFitSideBFeatureNames.Any(
        Function(x As String) String.Equals(x, featureName, StringComparison.OrdinalIgnoreCase)
    ) Then
            _joinPodSrubeFitSideBFeatureNames.Add(featureName)
        End If

        JoinLog("RememberJoinPodSrubeFitSideBCreatedFeature | feature=" & featureName &
            " | occ=" & If(_joinPodSrubeFitSideBTargetOccurrence?.Name, "-"))
    End Sub

    ''' <summary>
    ''' Rewrites each remembered Side B hole to the selected fitted row. It returns True at once for
    ''' other connection kinds. It returns False on any missing input or on the first feature that
    ''' fails, and features updated before that stay updated. It returns True once all features are
    ''' rewritten and a document update has been tried.
    ''' </summary>
    Private Function ApplyJoinPodSrubeFitSelectedRowToSideBGeometry(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        Dim joinKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        If joinKind <> RoboJoinConnectionKind.PodSrubeFit Then Return True

        Dim resolution As RoboJoinFittedPreResolutionResult = _joinPodSrubeFitLastPreResolution
        If resolution Is Nothing OrElse resolution.SelectedMatch Is Nothing Then
            JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | preResolution result empty")
            Return False
        End If

        If _joinPodSrubeFitSideBTargetOccurrence Is Nothing Then
            JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | _joinPodSrubeFitSideBTargetOccurrence = Nothing")
            Return False
        End If

        If _joinPodSrubeFitSideBFeatureNames Is Nothing OrElse _joinPodSrubeFitSideBFeatureNames.Count = 0 Then
            JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | no remembered SideB features")
            Return False
        End If

        Dim targetDef As PartComponentDefinition =
        TryCast(_joinPodSrubeFitSideBTargetOccurrence.Definition, PartComponentDefinition)

        If targetDef Is Nothing Then
            JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | targetDef = Nothing")
            Return False
        End If

        ' The new counterbore depth is the row's base depth plus the mounting bonus. For example,
        ' base 5.5 plus bonus 0.5 gives 6.0 mm. A sum of zero or less rejects the whole apply.
        Dim baseCBoreDepthMm As Double = ResolveJoinSelectedCounterboreDepthMm(resolution)
        Dim mountingBonusMm As Double = ResolveJoinFitMountingCounterboreBonusMm(ctx)
        Dim newCBoreDepthMm As Double = baseCBoreDepthMm + mountingBonusMm

        If newCBoreDepthMm <= 0.0# Then
            JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | newCboreDepthMm <= 0")
            Return False
        End If

        ' If reading Wz.Through throws, the hole is treated as blind, which then requires a
        ' positive thread depth below.
        Dim isThrough As Boolean = False
        Try
            isThrough = (ctx.Req.Wz IsNot Nothing AndAlso ctx.Req.Wz.Through)
        Catch
            isThrough = False
        End Try

        ' The designation resolved from the row takes priority. The wizard's ScrewSize is used
        ' only when the resolved value is null or blank.
        Dim effectiveThreadDesignation As String = ""
        Try
            effectiveThreadDesignation = If(resolution.ResolvedThreadDesignation, "").Trim()
        Catch
            effectiveThreadDesignation = ""
        End Try

        If String.IsNullOrWhiteSpace(effectiveThreadDesignation) Then
            effectiveThreadDesignation = If(ctx.Req.Wz?.ScrewSize, "")
        End If

        If String.IsNullOrWhiteSpace(effectiveThreadDesignation) Then
            JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | effectiveThreadDesignation empty")
            Return False
        End If

        Dim userThreadDepthMm As Double = 0.0#
        Dim apiThreadDepthMm As Double = 0.0#
        Dim totalHoleDepthMm As Double = 0.0#

        ' For blind holes, a resolved thread length is rounded up to whole millimetres (11.2
        ' becomes 12); otherwise TapDepthMm is used. The thread depth given to the API starts at
        ' the face, so it includes the counterbore: counterbore 6 plus thread 12 gives 18, and the
        ' drill goes ThreadBlindExtraDrillMm deeper still.
        If Not isThrough Then
            Try
                If resolution IsNot Nothing AndAlso resolution.ResolvedThreadLengthMm > 0.0# Then
                    userThreadDepthMm = Math.Max(0.0#, Math.Ceiling(resolution.ResolvedThreadLengthMm))
                Else
                    userThreadDepthMm = Math.Max(0.0#, ctx.Req.TapDepthMm)
                End If
            Catch
                userThreadDepthMm = 0.0#
            End Try

            If userThreadDepthMm <= 0.0# Then
                JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | userThreadDepthMm <= 0 for blind variant")
                Return False
            End If

            apiThreadDepthMm = newCBoreDepthMm + userThreadDepthMm
            totalHoleDepthMm =
            apiThreadDepthMm + RoboHoleLimitPolicy.ThreadBlindExtraDrillMm

            ' This test fails only when ThreadBlindExtraDrillMm is zero or negative, which would
            ' leave the drill no deeper than the thread.
            If totalHoleDepthMm <= apiThreadDepthMm Then
                JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | invalid blind geometry | apiThreadDepthMm=" &
                    apiThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | totalHoleDepthMm=" &
                    totalHoleDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
                Return False
            End If
        End If

        JoinLogSep("POD SRUBE FIT APPLY SELECTED ROW TO SIDE B")
        JoinLog("SelectedRow=" & resolution.SelectedMatch.RowIndex.ToString() &
            " | SelectedShoulderLengthMm=" & resolution.SelectedMatch.LengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | GapMm=" & resolution.GapMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | BaseCboreDepthMm=" & baseCBoreDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | MountingBonusMm=" & mountingBonusMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | NewCboreDepthMm=" & newCBoreDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            If(isThrough,
            " | Through=True | resolvedThreadDesignation=" & If(effectiveThreadDesignation, "-"),
            " | resolvedThreadDesignation=" & If(effectiveThreadDesignation, "-") &
            " | userThreadDepthMm=" & userThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | apiThreadDepthMm=" & apiThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | totalHoleDepthMm=" & totalHoleDepthMm.ToString("0.###", CultureInfo.InvariantCulture)))

        ' Each name is looked up again in the target definition. A single missing feature aborts
        ' the whole apply.
        For Each featureName As String In _joinPodSrubeFitSideBFeatureNames
            If String.IsNullOrWhiteSpace(featureName) Then Continue For

            Dim targetHole As HoleFeature = FindJoinHoleFeatureByName(targetDef, featureName)
            If targetHole Is Nothing Then
                JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | feature not found | " & featureName)
                Return False
            End If

            Try
                Dim replacementTapInfo As HoleTapInfo = Nothing

                ' Through holes get a tap info with True and no depth. Blind holes get False and
                ' the API thread depth formatted as an invariant length string.
                If isThrough Then
                    replacementTapInfo = CreateTapInfoSafe(
                    targetDef,
                    effectiveThreadDesignation,
                    True,
                    Nothing
                )
                Else
                    replacementTapInfo = CreateTapInfoSafe(
                    targetDef,
                    effectiveThreadDesignation,
                    False,
                    FormatLengthMmInvariant(apiThreadDepthMm)
                )
                End If

                If replacementTapInfo Is Nothing Then
                    JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | replacementTapInfo = Nothing | feature=" & featureName)
                    Return False
                End If

                ' TapInfo is assigned late-bound, first as an object reference (Set) and then by
                ' value (Let). The method gives up only when both assignments throw.
                Try
                    CallByName(targetHole, "TapInfo", CallType.Set, replacementTapInfo)
                Catch
                    Try
                        CallByName(targetHole, "TapInfo", CallType.Let, replacementTapInfo)
                    Catch ex1 As Exception
                        JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | cannot replace TapInfo | feature=" & featureName & " | ex=" & ex1.Message)
                        Return False
                    End Try
                End Try

                ' The parameters below are edited on the tap info read back from the feature, not
                ' on replacementTapInfo.
                Dim refreshedTapInfo As HoleTapInfo = TryCast(targetHole.TapInfo, HoleTapInfo)
                If refreshedTapInfo Is Nothing Then
                    JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | refreshed TapInfo is not HoleTapInfo | feature=" & featureName)
                    Return False
                End If

                ' The counterbore depth is set for both variants. Thread depth and the distance
                ' extent in the positive direction are set only for blind holes, using the same
                ' depths as the tap info.
                SetJoinParameterMm(targetHole.CBoreDepth, newCBoreDepthMm)

                If Not isThrough Then
                    SetJoinParameterMm(refreshedTapInfo.ThreadDepth, apiThreadDepthMm)

                    targetHole.SetDistanceExtent(
                    FormatLengthMmInvariant(totalHoleDepthMm),
                    PartFeatureExtentDirectionEnum.kPositiveExtentDirection,
                    False
                )
                End If

                JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | UPDATED | feature=" & SafeGetHoleFeatureName(targetHole))
            Catch ex As Exception
                JoinLog("ApplyJoinPodSrubeFitSelectedRowToSideBGeometry | ERROR | feature=" & featureName & " | ex=" & ex.Message)
                Return False
            End Try
        Next

        ' Update2(True) is tried first and plain Update is the fallback. Failures of both are
        ' ignored, and the method still returns True.
        Try
            targetDef.Document.Update2(True)
        Catch
            Try
                targetDef.Document.Update()
            Catch
            End Try
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Registers the Side B session holes again from the features after Apply has changed them.
    ''' Every name is resolved before any state changes, so a missing feature fails early. The
    ''' shared _joinCurrent* context is then swapped to the remembered target, and the Finally block
    ''' restores the snapshot on every exit, including early False returns and exceptions.
    ''' </summary>
    Private Function RefreshJoinPodSrubeFitSideBSessionAfterApply(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False

        Dim joinKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        If joinKind <> RoboJoinConnectionKind.PodSrubeFit Then Return True

        If _joinPodSrubeFitSideBTargetOccurrence Is Nothing Then
            JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | _joinPodSrubeFitSideBTargetOccurrence = Nothing")
            Return False
        End If

        If _joinPodSrubeFitSideBTargetFace Is Nothing Then
            JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | _joinPodSrubeFitSideBTargetFace = Nothing")
            Return False
        End If

        If _joinPodSrubeFitSideBFeatureNames Is Nothing OrElse _joinPodSrubeFitSideBFeatureNames.Count = 0 Then
            JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | no remembered SideB features")
            Return False
        End If

        Dim targetDef As PartComponentDefinition =
        TryCast(_joinPodSrubeFitSideBTargetOccurrence.Definition, PartComponentDefinition)

        If targetDef Is Nothing Then
            JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | targetDef = Nothing")
            Return False
        End If

        ' The features are collected first so that a lookup failure returns before the context
        ' swap and before the Side B session is cleared.
        Dim featuresToRecapture As New List(Of HoleFeature)()
        For Each featureName As String In _joinPodSrubeFitSideBFeatureNames
            If String.IsNullOrWhiteSpace(featureName) Then Continue For

            Dim targetHole As HoleFeature = FindJoinHoleFeatureByName(targetDef, featureName)
            If targetHole Is Nothing Then
                JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | feature not found | " & featureName)
                Return False
            End If

            featuresToRecapture.Add(targetHole)
        Next

        If featuresToRecapture.Count = 0 Then
            JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | featuresToRecapture.Count = 0")
            Return False
        End If

        ' The snapshot must be taken before the fields below are overwritten, because Finally
        ' restores from it.
        Dim snap As RoboJoinRuntimeContextSnapshot = CaptureJoinRuntimeContextSnapshot()
        Try
            _joinCurrentTargetOccurrence = _joinPodSrubeFitSideBTargetOccurrence
            _joinCurrentTargetFace = _joinPodSrubeFitSideBTargetFace
            _joinCurrentHeadSide = _joinPodSrubeFitSideBHeadSide

            _joinCurrentLogicalSide = RoboJoinLogicalSide.SideB
            _joinCurrentConnectionKind = RoboJoinConnectionKind.PodSrubeFit
            ' Fit names are trimmed and upper-cased with the invariant culture; a null name
            ' becomes an empty string.
            _joinCurrentPrimaryFitName = If(ctx.Req.PrimaryFitName, "").Trim().ToUpperInvariant()
            _joinCurrentCounterboreFitName = If(ctx.Req.CounterboreFitName, "").Trim().ToUpperInvariant()

            ' The Side B raw session is cleared before any holes are registered again. If
            ' registration fails partway, the method returns False with only the holes registered
            ' so far in Side B.
            ClearJoinRawSessionBySide(RoboJoinLogicalSide.SideB)

            Dim isThrough As Boolean = False
            Try
                isThrough = (ctx.Req.Wz IsNot Nothing AndAlso ctx.Req.Wz.Through)
            Catch
                isThrough = False
            End Try

            ' This uses the same depth rule as Apply, but passes the user thread length rather
            ' than the depth measured from the face with the counterbore. A through hole passes 0.
            Dim knownThreadDepthMm As Double = 0.0#
            If Not isThrough Then
                Try
                    If _joinPodSrubeFitLastPreResolution IsNot Nothing AndAlso _joinPodSrubeFitLastPreResolution.ResolvedThreadLengthMm > 0.0# Then
                        knownThreadDepthMm = Math.Max(0.0#, Math.Ceiling(_joinPodSrubeFitLastPreResolution.ResolvedThreadLengthMm))
                    Else
                        knownThreadDepthMm = Math.Max(0.0#, ctx.Req.TapDepthMm)
                    End If
                Catch
                    knownThreadDepthMm = 0.0#
                End Try
            Else
                knownThreadDepthMm = 0.0#
            End If

            ' The designation falls back to ScrewSize just as in Apply. If reading the resolution
            ' throws, ScrewSize is used directly.
            Dim effectiveThreadDesignation As String = ""
            Try
                If _joinPodSrubeFitLastPreResolution IsNot Nothing Then
                    effectiveThreadDesignation = If(_joinPodSrubeFitLastPreResolution.ResolvedThreadDesignation, "").Trim()
                End If
                If String.IsNullOrWhiteSpace(effectiveThreadDesignation) Then
                    effectiveThreadDesignation = If(ctx.Req.Wz?.ScrewSize, "")
                End If
            Catch
                effectiveThreadDesignation = If(ctx.Req.Wz?.ScrewSize, "")
            End Try

            JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | recapture semantics | thread=" &
                If(effectiveThreadDesignation, "-") & " | knownThreadDepthMm=" & knownThreadDepthMm.ToString("0.###", CultureInfo.InvariantCulture))

            Dim fitName As String = If(ctx.Req.CounterboreFitName, "")
            ' The variant tag depends only on the through flag. The geometry flavor passed below
            ' is fixed to ThreadWithFittedCounterbore.
            Dim [variant] As String = If(isThrough, "JOIN_TAPPED_FIT_THROUGH", "JOIN_TAPPED_FIT_BLIND")

            For Each hole As HoleFeature In featuresToRecapture
                Dim cnt As Integer = RegisterJoinSessionHolesFromCapturedFeature(
                hole,
                RoboJoinHoleKind.Thread,
                knownThreadDepthMm,
                0.0#,
                0.0#,
                isThrough,
                effectiveThreadDesignation,
                fitName,
                Nothing,
                [variant],
                RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore
            )

                ' Any feature that registers zero holes, or fewer, aborts the refresh. The context
                ' is still restored by Finally.
                If cnt <= 0 Then
                    JoinLog("RefreshJoinPodSrubeFitSideBSessionAfterApply | recapture failed | feature=" & SafeGetHoleFeatureName(hole))
                    Return False
                End If
            Next

            JoinLogSep("SIDE B SESSION REFRESH AFTER APPLY")
            JoinLog(BuildJoinSessionDebugDump(
            GetJoinSessionHolesSnapshotBySide(RoboJoinLogicalSide.SideB),
            "AFTER_APPLY_PODSRUBEFIT_RECAPTURE | SIDE B"))

            Return True
        Finally
            RestoreJoinRuntimeContextSnapshot(snap)
        End Try
    End Function
#End Region

#Region "JOIN SPACER TEMPLATE CACHE / NAMING / USER PARAMETERS"

    ''' <summary>
    ''' Returns True only if the directory exists after the call. A blank path returns False without
    ''' logging, and exceptions are logged and turned into False.
    ''' </summary>
    Private Function EnsureDirectoryExistsSafe(path As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(path) Then Return False
            If Not System.IO.Directory.Exists(path) Then
                System.IO.Directory.CreateDirectory(path)
            End If
            Return System.IO.Directory.Exists(path)
        Catch ex As Exception
            JoinLog("EnsureDirectoryExistsSafe | FAIL | path=" & path & " | ex=" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The cache folder is local application data, then ROBO_SPACER_TEMPLATE_CACHE_FOLDER, then the
    ''' Inventor year folder, so each Inventor year keeps its own copy. Any exception gives "",
    ''' which callers treat as no cache.
    ''' </summary>
    Private Function GetRoboSpacerTemplateCacheFolderPath() As String
        Try
            Dim appDataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Dim inventorYearFolder As String = RoboInventorVersion.GetInventorYearFolderName(ThisApplication)
            Return System.IO.Path.Combine(appDataPath, ROBO_SPACER_TEMPLATE_CACHE_FOLDER, inventorYearFolder)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The cached file name is the resource suffix itself, the same suffix that Extract later
    ''' matches.
    ''' </summary>
    Private Function GetRoboSpacerTemplateCachedPath() As String
        Dim cacheFolder As String = GetRoboSpacerTemplateCacheFolderPath()
        If String.IsNullOrWhiteSpace(cacheFolder) Then Return ""
        Return System.IO.Path.Combine(cacheFolder, ROBO_SPACER_TEMPLATE_RESOURCE_SUFFIX)
    End Function

    ''' <summary>
    ''' Uses the first manifest resource whose name ends with the suffix, ignoring case.
    ''' FileMode.Create overwrites an existing file, and FileShare.Read lets other readers open it
    ''' during the copy. Success is judged only by the file existing afterwards.
    ''' </summary>
    Private Function ExtractEmbeddedResourceEndsWithToFile(resourceEndsWith As String, outputPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(resourceEndsWith) Then Return False
            If String.IsNullOrWhiteSpace(outputPath) Then Return False

            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            If asm Is Nothing Then Return False

            Dim matchedName As String = asm.GetManifestResourceNames().
            FirstOrDefault(Function(n) n.EndsWith(resourceEndsWith, StringComparison.OrdinalIgnoreCase))

            If String.IsNullOrWhiteSpace(matchedName) Then
                JoinLog("ExtractEmbeddedResourceEndsWithToFile | resource not found | suffix=" & resourceEndsWith)
                Return False
            End If

            Dim outDir As String = System.IO.Path.GetDirectoryName(outputPath)
            If Not EnsureDirectoryExistsSafe(outDir) Then Return False

            Using s As IO.Stream = asm.GetManifestResourceStream(matchedName)
                If s Is Nothing Then
                    JoinLog("ExtractEmbeddedResourceEndsWithToFile | stream = Nothing | resource=" & matchedName)
                    Return False
                End If

                Using fs As New IO.FileStream(outputPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                    s.CopyTo(fs)
                End Using
            End Using

            Dim ok As Boolean = System.IO.File.Exists(outputPath)
            JoinLog("ExtractEmbeddedResourceEndsWithToFile | " & If(ok, "OK", "FAIL") & " | resource=" & matchedName & " | out=" & outputPath)
            Return ok
        Catch ex As Exception
            JoinLog("ExtractEmbeddedResourceEndsWithToFile | ERROR | ex=" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A cache hit is only an existence test: a file already at the cached path is returned as it
    ''' is and is never extracted again. An empty return means no usable template.
    ''' </summary>
    Private Function EnsureRoboSpacerTemplateExtracted() As String
        Dim cachedPath As String = GetRoboSpacerTemplateCachedPath()
        If String.IsNullOrWhiteSpace(cachedPath) Then
            JoinLog("EnsureRoboSpacerTemplateExtracted | cachedPath empty")
            Return ""
        End If

        If System.IO.File.Exists(cachedPath) Then
            JoinLog("EnsureRoboSpacerTemplateExtracted | CACHE HIT | " & cachedPath)
            Return cachedPath
        End If

        If Not ExtractEmbeddedResourceEndsWithToFile(ROBO_SPACER_TEMPLATE_RESOURCE_SUFFIX, cachedPath) Then
            JoinLog("EnsureRoboSpacerTemplateExtracted | extract FAILED")
            Return ""
        End If

        JoinLog("EnsureRoboSpacerTemplateExtracted | OK | " & cachedPath)
        Return cachedPath
    End Function

    ''' <summary>
    ''' Tries the active project's workspace path when that directory exists, then the folder of the
    ''' active document's file, then returns "". Exceptions at each step are swallowed, so the
    ''' search falls through to the next source.
    ''' </summary>
    Private Function ResolveJoinWorkspaceRootFolder() As String
        Try
            If ThisApplication IsNot Nothing Then
                Dim oProject As Inventor.DesignProject = ThisApplication.DesignProjectManager.ActiveDesignProject
                If oProject IsNot Nothing Then
                    Dim wsPath As String = ""
                    Try
                        wsPath = If(oProject.WorkspacePath, "").Trim()
                    Catch
                        wsPath = ""
                    End Try

                    If Not String.IsNullOrWhiteSpace(wsPath) AndAlso System.IO.Directory.Exists(wsPath) Then
                        Return wsPath
                    End If
                End If
            End If
        Catch
        End Try

        Try
            Dim oDoc As Document = Nothing
            Try
                oDoc = ThisApplication.ActiveDocument
            Catch
                oDoc = Nothing
            End Try

            If oDoc IsNot Nothing Then
                Dim docPath As String = ""
                Try
                    docPath = If(oDoc.FullFileName, "").Trim()
                Catch
                    docPath = ""
                End Try

                If Not String.IsNullOrWhiteSpace(docPath) Then
                    Dim dir As String = System.IO.Path.GetDirectoryName(docPath)
                    If Not String.IsNullOrWhiteSpace(dir) AndAlso System.IO.Directory.Exists(dir) Then
                        Return dir
                    End If
                End If
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns "" when no workspace root can be found or the folder cannot be confirmed. Otherwise
    ''' it returns the root itself, with no subfolder.
    ''' </summary>
    Private Function GetRoboSpacerOutputFolder() As String
        Dim workspaceFolder As String = ResolveJoinWorkspaceRootFolder()
        If String.IsNullOrWhiteSpace(workspaceFolder) Then
            Return ""
        End If

        If Not EnsureDirectoryExistsSafe(workspaceFolder) Then Return ""
        Return workspaceFolder
    End Function

    ''' <summary>
    ''' Clamps negatives to 0, rounds to 3 decimals away from zero, drops trailing zeros, and swaps
    ''' the dot for "p". So 12.5 gives "12p5", 8 gives "8", 3.14159 gives "3p142" and -2 gives "0".
    ''' </summary>
    Private Function FormatRoboSpacerMmToken(valueMm As Double) As String
        Dim s As String = Math.Round(Math.Max(0.0#, valueMm), 3, MidpointRounding.AwayFromZero).
        ToString("0.###", CultureInfo.InvariantCulture)

        s = s.Replace("."c, "p"c)
        Return s
    End Function

    ''' <summary>
    ''' Replaces characters that are invalid in file names, plus space and . , / \ : ; with
    ''' underscores. It then collapses runs of underscores and trims them from both ends, so " St
    ''' 1.4301 " becomes "St_1_4301". Blank input gives "".
    ''' </summary>
    Private Function SanitizeRoboSpacerFileToken(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim s As String = value.Trim()
        Dim invalidChars = System.IO.Path.GetInvalidFileNameChars()

        For Each ch In invalidChars
            s = s.Replace(ch, "_"c)
        Next

        s = s.Replace(" "c, "_"c)
        s = s.Replace("."c, "_"c)
        s = s.Replace(","c, "_"c)
        s = s.Replace("/"c, "_"c)
        s = s.Replace("\"c, "_"c)
        s = s.Replace(":"c, "_"c)
        s = s.Replace(";"c, "_"c)

        Do While s.Contains("__")
            s = s.Replace("__", "_")
        Loop

        Return s.Trim("_"c)
    End Function

    ''' <summary>
    ''' For example, ID 8.5, OD 16, thickness 2 and a blank material give
    ''' "ROBOSPACER_ID8p5_OD16_SD2_MATDEFAULT". The material also falls back to DEFAULT when
    ''' sanitising leaves nothing.
    ''' </summary>
    Private Function BuildRoboSpacerFileBaseName(spec As RoboSpacerSpec) As String
        Dim matToken As String = SanitizeRoboSpacerFileToken(If(spec.MaterialName, "").Trim())
        If String.IsNullOrWhiteSpace(matToken) Then matToken = "DEFAULT"

        Return "ROBOSPACER" &
        "_ID" & FormatRoboSpacerMmToken(spec.InnerDiaMm) &
        "_OD" & FormatRoboSpacerMmToken(spec.OuterDiaMm) &
        "_SD" & FormatRoboSpacerMmToken(spec.ThicknessMm) &
        "_MAT" & matToken
    End Function

    ''' <summary>
    ''' Sets a user parameter's expression to an invariant millimetre length string. It returns
    ''' False for a null document, a blank name, a null definition or parameter, or any exception,
    ''' such as one from the parameter lookup, which is logged.
    ''' </summary>
    Private Function TrySetUserLengthParameterMm(partDoc As PartDocument, parameterName As String, valueMm As Double) As Boolean
        Try
            If partDoc Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(parameterName) Then Return False

            Dim pdef As PartComponentDefinition = partDoc.ComponentDefinition
            If pdef Is Nothing Then Return False

            Dim p As Parameter = CType(pdef.Parameters.UserParameters(parameterName), Parameter)
            If p Is Nothing Then Return False

            p.Expression = FormatLengthMmInvariant(valueMm)
            Return True
        Catch ex As Exception
            JoinLog("TrySetUserLengthParameterMm | FAIL | param=" & parameterName & " | valueMm=" & valueMm.ToString("0.###", CultureInfo.InvariantCulture) & " | ex=" & ex.Message)
            Return False
        End Try
    End Function
#End Region

#Region "JOIN RUNTIME CONTEXT - LOCAL SHARED SECTION"

#End Region

End Class
