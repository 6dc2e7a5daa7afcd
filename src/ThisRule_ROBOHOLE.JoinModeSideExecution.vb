' Runs the two sides of a join operation and the extra pass-through parts between them. Side A
' builds a derived request from the picked source face and runs pattern mode on it in a separate
' context tagged SideA. It then snapshots and validates the holes it made and stores them in
' ctx.JoinSession. Side B reads that session: it validates the context, collects the source faces,
' prepares the anchor sketch, copied bodies and work sketch on the target, projects each session
' hole onto the work sketch, turns the points into target hole requests and executes them.
' Intermediate parts reuse the same Side B path by temporarily swapping the target fields on ctx
' and restoring them in a Finally.
Imports System.Globalization
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Leaves ctx.JoinSession untouched on every False return and replaces it only at the end,
    ''' after the snapshot has been validated. ctx.Req serves only as input to the builder. Pattern
    ''' mode runs on a separate context, so the caller's ctx is not passed to ExecutePatternMode.
    ''' </summary>
    Private Function ExecuteJoinModeSideA(
    ctx As RoboHoleExecutionContext _
    ) As Boolean


        ' Both guards return False silently, with no message box and no log line.
        If ctx Is Nothing Then Return False
        If ctx.Req Is Nothing Then Return False

        JoinLogSep("SIDE A START")
        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeSideA ENTER")

        ' =====================================================================
        ' 1. Zbuduj request dla strony źródłowej
        '    SideA ma być kopią fizycznej operacji z wyjątkiem:
        '    - ActiveMode = Wzorce
        '    - UseAssociative = False
        ' =====================================================================
        Dim sourceReq As RoboHoleOperationRequest = BuildJoinModeSideAOperationRequest(ctx.Req)
        ' Nothing comes back when req lacks any of JoinSourceFace, JoinSourceOccurrence or
        ' JoinSourceDefinition.
        If sourceReq Is Nothing Then
            MsgBox("JOIN MODE: nie udało się zbudować requestu source.", MsgBoxStyle.Exclamation)
            JoinLog("SIDE A | sourceReq = Nothing")
            Return False
        End If

        ' =====================================================================
        ' 2. Stwórz NOWY execution context dla source
        ' =====================================================================
        Dim sourceCtx As RoboHoleExecutionContext = CreateExecutionContext(sourceReq)
        ' A fresh context is built from sourceReq, so whatever pattern mode writes into its
        ' context lands in sourceCtx and not in the caller's ctx.
        If sourceCtx Is Nothing Then
            MsgBox("JOIN MODE: nie udało się utworzyć source execution context.", MsgBoxStyle.Exclamation)
            JoinLog("SIDE A | sourceCtx = Nothing")
            Return False
        End If

        ' =====================================================================
        ' 3. Wykonaj standardową operację na stronie źródłowej
        ' =====================================================================
        Try
            ' Begin sits inside the Try, so EndJoinExecutionContext in the Finally runs on every
            ' path: success, a False return from pattern mode, or an exception.
            BeginJoinExecutionContext(sourceReq, RoboJoinLogicalSide.SideA)

            JoinLog("SIDE A | ExecutePatternMode START")

            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeSideA BEFORE ExecutePatternMode")

            ' A False result returns immediately, but the Finally still closes the SideA join
            ' context before control leaves.
            If Not ExecutePatternMode(sourceCtx) Then
                JoinLog("SIDE A | ExecutePatternMode = False")
                Return False
            End If

            JoinLog("SIDE A | ExecutePatternMode OK")
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeSideA AFTER ExecutePatternMode")
        Finally
            EndJoinExecutionContext()
        End Try

        ' Logged after the join context is closed, so it reflects the state the snapshot below
        ' will read.
        LogJoinBothSessions("AFTER_SIDEA_CAPTURE")

        ' =====================================================================
        ' 4. Zbuduj executable session snapshot i zapisz w JoinSession
        ' =====================================================================
        Dim sideASession = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideA, True)
        ' The snapshot is taken for SideA with the same True flag that SideB later uses. Nothing
        ' or zero holes means pattern mode produced nothing usable, and that counts as failure.
        If sideASession Is Nothing OrElse sideASession.Count = 0 Then
            JoinLog("SIDE A | sideASession empty")
            Return False
        End If

        If Not ValidateJoinSessionForExecution(sideASession, True) Then
            JoinLog("SIDE A | validation failed")
            Return False
        End If

        ' This is the only place in this file that writes JoinSession. SideB,
        ' ValidateJoinExecutionContext and the intermediate targets all read it from here.
        ctx.JoinSession = sideASession
        JoinLog("SIDE A | READY | count=" & ctx.JoinSession.Count.ToString())
        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeSideA EXIT | OK")

        Return True
    End Function

    ''' <summary>
    ''' Builds a new request whose target is the picked join source, with mode forced to Wzorce and
    ''' associativity off. Wz, Prm and both point lists are rebuilt as new objects, so forcing
    ''' Through, UseDowels, TapDepthExpr or clearing dowel points changes only the copy and never
    ''' the objects held by req.
    ''' </summary>
    Private Function BuildJoinModeSideAOperationRequest(
    req As RoboHoleOperationRequest _
    ) As RoboHoleOperationRequest

        ' Any missing join source field yields Nothing, which ExecuteJoinModeSideA reports as a
        ' failed source request.
        If req Is Nothing Then Return Nothing
        If req.JoinSourceFace Is Nothing Then Return Nothing
        If req.JoinSourceOccurrence Is Nothing Then Return Nothing
        If req.JoinSourceDefinition Is Nothing Then Return Nothing

        Dim sourceReq As RoboHoleOperationRequest = New RoboHoleOperationRequest()

        ' =====================================================================
        ' SideA = kopia fizycznej operacji Execute.
        ' Target to pickniętą strona źródłowa z JOIN MODE,
        ' ActiveMode = Wzorce, UseAssociative = False.
        ' =====================================================================
        sourceReq.TargetFace = req.JoinSourceFace
        ' The source occurrence and definition become the target of this request, together with
        ' the source face assigned just above.
        sourceReq.TargetOccurrence = req.JoinSourceOccurrence
        sourceReq.TargetDefinition = req.JoinSourceDefinition
        sourceReq.ConnectionKind = req.ConnectionKind
        sourceReq.UseRegulation = req.UseRegulation

        ' An Unknown kind is resolved from the fastener family of req.Wz, or from an empty string
        ' when req.Wz is Nothing. The kind checks below then see the resolved value.
        If sourceReq.ConnectionKind = RoboJoinConnectionKind.Unknown Then
            sourceReq.ConnectionKind = ResolveConnectionKind(
            If(req.Wz IsNot Nothing, req.Wz.FastenerFamily, ""))
        End If

        JoinLog("SIDE A BUILD | connectionKind=" & sourceReq.ConnectionKind.ToString() &
            " | sourceOcc=" & If(sourceReq.TargetOccurrence IsNot Nothing, sourceReq.TargetOccurrence.Name, ""))
        sourceReq.ActiveMode = RoboHoleMode.Wzorce
        sourceReq.UseAssociative = False

        ' Copied as-is; the pass-through kind checks below may still force ThroughHoles to True.
        sourceReq.ThroughHoles = req.ThroughHoles
        sourceReq.TypFasolka = req.TypFasolka
        sourceReq.TypOtworu = req.TypOtworu
        sourceReq.SlotHeight = req.SlotHeight

        ' When req.Wz is Nothing, sourceReq.Wz is not assigned here, and every later access to it
        ' is guarded by a Nothing check.
        If req.Wz IsNot Nothing Then
            sourceReq.Wz = New WzSettings() With {
            .FastenerFamily = req.Wz.FastenerFamily,
            .ScrewSize = req.Wz.ScrewSize,
            .DowelSize = req.Wz.DowelSize,
            .DowelFit = req.Wz.DowelFit,
            .PrimaryFitName = req.Wz.PrimaryFitName,
            .CounterboreFitName = req.Wz.CounterboreFitName,
            .Through = req.Wz.Through,
            .Gniazdo = req.Wz.Gniazdo
        }
        End If

        ' Both kind checks force through holes. Wz.Through is set only when a Wz copy exists, so a
        ' request without one gets only ThroughHoles set.
        If IsPodSrubeConnectionKind(sourceReq.ConnectionKind) Then
            ' Dla part-to-part "POD ŚRUBĘ" chcemy zawsze otwory przelotowe
            sourceReq.ThroughHoles = True
            If sourceReq.Wz IsNot Nothing Then
                sourceReq.Wz.Through = True
            End If
        End If

        ' Same forcing as above, plus a log line with the dowel permission for this kind.
        If IsPrzelotConnectionKind(sourceReq.ConnectionKind) Then
            ' Dla part-to-part "WKRET PRZELOTOWY" chcemy zawsze otwory/gniazda przelotowe
            sourceReq.ThroughHoles = True
            If sourceReq.Wz IsNot Nothing Then
                sourceReq.Wz.Through = True
            End If

            JoinLog("SIDE A BUILD | PRZELOT semantics forced through | kind=" & sourceReq.ConnectionKind.ToString() &
                " | allowsDowels=" & AllowsDowels(sourceReq.ConnectionKind).ToString())

        End If

        ' UseDowels is cleared on the copy when the kind does not allow dowels. With no req.Prm,
        ' no copy is made, and the tap-depth override below is then skipped.
        If req.Prm IsNot Nothing Then
            sourceReq.Prm = New RoboHolePatternParams() With {
            .HoleCount = req.Prm.HoleCount,
            .Pitch1Expr = req.Prm.Pitch1Expr,
            .Pitch2Expr = req.Prm.Pitch2Expr,
            .Pitch3Expr = req.Prm.Pitch3Expr,
            .OffsetExpr = req.Prm.OffsetExpr,
            .TapDepthExpr = req.Prm.TapDepthExpr,
            .DowelDepthExpr = req.Prm.DowelDepthExpr,
            .UseDowels = req.Prm.UseDowels,
            .DowelMode = req.Prm.DowelMode
        }
            If Not AllowsDowels(sourceReq.ConnectionKind) Then
                sourceReq.Prm.UseDowels = False
            End If
        End If

        ' Plain value copies of fit, depth and mounting settings. TapDepthMm may still be replaced
        ' by the override below.
        sourceReq.DowelMm = req.DowelMm
        sourceReq.DowelFit = req.DowelFit
        sourceReq.PrimaryFitName = req.PrimaryFitName
        sourceReq.CounterboreFitName = req.CounterboreFitName
        sourceReq.FitMounting = req.FitMounting
        sourceReq.JoinMinimumCounterboreDepthMm = req.JoinMinimumCounterboreDepthMm
        sourceReq.DowelDepthMm = req.DowelDepthMm
        sourceReq.WkretResolvedHoleDepthMm = req.WkretResolvedHoleDepthMm
        sourceReq.WkretResolvedFastenerMaxLengthMm = req.WkretResolvedFastenerMaxLengthMm
        sourceReq.TapDepthMm = req.TapDepthMm
        ' All five conditions must hold, and the Through check sees the value after any forcing
        ' above. For example, kind Wkret with Wz.Through False and WkretResolvedHoleDepthMm = 12.5
        ' sets TapDepthMm to 12.5 and TapDepthExpr to the formatted 12.5. If Through was True or
        ' the depth was 0, TapDepthMm keeps req.TapDepthMm.
        If sourceReq.ConnectionKind = RoboJoinConnectionKind.Wkret AndAlso
           sourceReq.Prm IsNot Nothing AndAlso
           sourceReq.Wz IsNot Nothing AndAlso
           Not sourceReq.Wz.Through AndAlso
           req.WkretResolvedHoleDepthMm > 0.0 Then
            sourceReq.TapDepthMm = req.WkretResolvedHoleDepthMm
            sourceReq.Prm.TapDepthExpr = FormatLengthMmInvariant(req.WkretResolvedHoleDepthMm)
            JoinLog("SIDE A | WKRET resolved hole depth applied | TapDepthMm=" &
                    sourceReq.TapDepthMm.ToString(CultureInfo.InvariantCulture) &
                    " | TapDepthExpr=" & sourceReq.Prm.TapDepthExpr)
        End If
        ' Key, direction and pattern selection are copied unchanged, so SideA lays out the same
        ' pattern the user chose.
        sourceReq.BuildKey = req.BuildKey
        sourceReq.DirectionEdgeData = req.DirectionEdgeData
        sourceReq.KeyDirectionSign = req.KeyDirectionSign
        sourceReq.SelectedPattern = req.SelectedPattern
        sourceReq.PatternAutoPitch = req.PatternAutoPitch
        sourceReq.PatternMiddleMode = req.PatternMiddleMode
        sourceReq.PatternCircleMode = req.PatternCircleMode

        sourceReq.WzorEdge1 = req.WzorEdge1
        sourceReq.WzorEdge2 = req.WzorEdge2
        sourceReq.WzorEdge3 = req.WzorEdge3
        sourceReq.WzorEdge4 = req.WzorEdge4

        sourceReq.FromSketchSourceSketch = req.FromSketchSourceSketch

        ' New lists decouple the copy from req, and a Nothing source becomes an empty list, so
        ' later code never sees Nothing in either point list.
        If req.FromSketchHolePoints IsNot Nothing Then
            sourceReq.FromSketchHolePoints = New List(Of SketchPoint)(req.FromSketchHolePoints)
        Else
            sourceReq.FromSketchHolePoints = New List(Of SketchPoint)()
        End If

        If req.FromSketchDowelPoints IsNot Nothing Then
            sourceReq.FromSketchDowelPoints = New List(Of SketchPoint)(req.FromSketchDowelPoints)
        Else
            sourceReq.FromSketchDowelPoints = New List(Of SketchPoint)()
        End If
        ' For fitted-screw kinds the dowel points are dropped on the source side, whatever the
        ' input list held.
        If UsesFittedScrewBinding(sourceReq.ConnectionKind) Then
            sourceReq.FromSketchDowelPoints = New List(Of SketchPoint)()
        End If

        ' Diagnostic only; it records the final through and dowel state for pass-through kinds.
        If IsPrzelotConnectionKind(sourceReq.ConnectionKind) Then
            JoinLog("SIDE A BUILD | final PRZELOT request | kind=" & sourceReq.ConnectionKind.ToString() &
                " | ThroughHoles=" & sourceReq.ThroughHoles.ToString() &
                " | WzThrough=" & If(sourceReq.Wz IsNot Nothing, sourceReq.Wz.Through.ToString(), "NULL") &
                " | UseDowels=" & If(sourceReq.Prm IsNot Nothing, sourceReq.Prm.UseDowels.ToString(), "NULL") &
                " | DowelPoints=" & If(sourceReq.FromSketchDowelPoints IsNot Nothing, sourceReq.FromSketchDowelPoints.Count.ToString(), "NULL"))
        End If

        Return sourceReq
    End Function

    ''' <summary>
    ''' targetRequests is reset to Nothing first and assigned only just before True, so any False
    ''' return or exception leaves it Nothing. The three early returns before the outer Try skip
    ''' CleanupAfterSourceDrivenMode. Every exit inside the Try reaches it through the Finally.
    ''' </summary>
    Private Function ExecuteJoinModeSideB(
    ctx As RoboHoleExecutionContext,
    ByRef targetRequests As List(Of RoboJoinTargetHoleRequest)
) As Boolean

        targetRequests = Nothing

        If ctx Is Nothing Then Return False

        JoinLogSep("SIDE B START")
        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeSideB ENTER")

        ' Requires the JoinSession stored by SideA, plus TargetOccurrence, TargetFace and
        ' TargetDefinition on ctx.
        If Not ValidateJoinExecutionContext(ctx) Then
            JoinLog("SIDE B | ValidateJoinExecutionContext = False")
            Return False
        End If

        ' Fills ctx.EffectiveSourceFaces, which the status bar text below reads.
        If Not PrepareJoinModeSourceFaces(ctx) Then
            JoinLog("SIDE B | PrepareJoinModeSourceFaces = False")
            Return False
        End If
        ' Debug dumps are shown only for the FromSketch pattern: here, after projection and after
        ' request building.
        If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso
           ctx.Req.SelectedPattern = RoboHolePattern.FromSketch Then
            ShowJoinInfo(BuildJoinSessionDebugDump(ctx.JoinSession, "AFTER_REFRESH_MOUNTREFS"), "JOIN DEBUG")
        End If
        Dim projectedPoints As List(Of RoboJoinProjectedPoint) = Nothing
        Dim targetHoleRequests As List(Of RoboJoinTargetHoleRequest) = Nothing
        Dim sideBSession As List(Of SessionHole) = Nothing

        Try
            ' The status bar update sits in its own Try with an empty Catch, so a failure to set
            ' the text never aborts the operation.
            Try
                ThisApplication.StatusBarText =
            BuildJoinSessionSummary(ctx.JoinSession) & " | source faces=" & ctx.EffectiveSourceFaces.Count.ToString()
            Catch
            End Try

            ' On success, ctx has non-empty JoinCopiedSurfaceBodies and a WorkSketch, which the
            ' projection step requires.
            If Not PrepareJoinModeGeometry(ctx) Then
                JoinLog("SIDE B | PrepareJoinModeGeometry = False")
                Return False
            End If

            ' The projection returns an empty list rather than Nothing when it cannot run. Holes
            ' it cannot place are dropped, so the count can be below the session count.
            projectedPoints = RzutujJoinSessionNaSzkic(ctx)
            If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso
   ctx.Req.SelectedPattern = RoboHolePattern.FromSketch Then
                ShowJoinInfo(BuildJoinProjectedPointsDebugDump(projectedPoints), "JOIN DEBUG")
            End If

            If projectedPoints Is Nothing OrElse projectedPoints.Count = 0 Then
                MsgBox("JOIN MODE: nie udało się zrzutować żadnego punktu z bieżącej sesji na szkic docelowy.",
               MsgBoxStyle.Exclamation)
                JoinLog("SIDE B | projectedPoints empty")
                Return False
            End If

            ' Converts each projected point into an executable request for the target. An empty
            ' result is reported to the user below.
            targetHoleRequests = BuildJoinTargetHoleRequests(ctx, projectedPoints)
            If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso
               ctx.Req.SelectedPattern = RoboHolePattern.FromSketch Then
                ShowJoinInfo(BuildJoinTargetRequestsDebugDump(targetHoleRequests), "JOIN DEBUG")
            End If

            If targetHoleRequests Is Nothing OrElse targetHoleRequests.Count = 0 Then
                MsgBox("JOIN MODE: nie udało się zbudować requestów wykonawczych dla targetu.",
               MsgBoxStyle.Exclamation)
                JoinLog("SIDE B | targetRequests empty")
                Return False
            End If
            ' Every count read here is non-empty at this point, having been checked by the steps
            ' above.
            Try
                ThisApplication.StatusBarText =
            BuildJoinSessionSummary(ctx.JoinSession) & " | source faces=" & ctx.EffectiveSourceFaces.Count.ToString() &
            " | copied bodies=" & ctx.JoinCopiedSurfaceBodies.Count.ToString() &
            " | projected points=" & projectedPoints.Count.ToString() &
            " | target requests=" & targetHoleRequests.Count.ToString()
            Catch
            End Try
            ' The request summary is shown to the user before any target hole is created.
            ShowJoinInfo(
    BuildJoinTargetHoleRequestSummary(targetHoleRequests),
    "JOIN MODE"
)
            ' The main target passes True; intermediate pass-through parts pass False for the same
            ' argument.
            If Not ExecuteJoinTargetHoleRequests(ctx, targetHoleRequests, True) Then
                JoinLog("SIDE B | ExecuteJoinTargetHoleRequests = False")
                Return False
            End If

            ' The target document is updated before the SideB snapshot, so the snapshot reads the
            ' holes just executed.
            UpdateJoinTargetDocumentAfterSideB(ctx)
            sideBSession = BuildExecutableJoinSessionSnapshotForSide(RoboJoinLogicalSide.SideB, True)
            If sideBSession Is Nothing OrElse sideBSession.Count = 0 Then
                JoinLog("SIDE B | sideBSession empty")
                Return False
            End If

            If Not ValidateJoinSessionForExecution(sideBSession, True) Then
                JoinLog("SIDE B | sideBSession validation failed")
                Return False
            End If

            ' The output is published only after execution, snapshot and validation have all
            ' succeeded.
            targetRequests = targetHoleRequests
            JoinLog("SIDE B | READY | targetRequests=" & targetRequests.Count.ToString() &
        " | sideBSession=" & sideBSession.Count.ToString())
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeSideB EXIT | OK")

            Return True

        Catch ex As Exception
            ' Only the message is logged. Throw without an argument rethrows the same exception
            ' with its stack, and the Finally still runs.
            JoinLog("SIDE B | EXCEPTION: " & ex.Message)
            Throw
        Finally
            ' Runs on success, on every False return inside the Try, and on exceptions.
            CleanupAfterSourceDrivenMode(ctx)
        End Try
    End Function
    ''' <summary>
    ''' Absence counts as success: a Nothing ctx or request, a non-pass-through kind, or an empty
    ''' face list all return True. The loop stops at the first failing part, and parts already
    ''' processed keep their holes.
    ''' </summary>
    Private Function ExecuteJoinModePrzelotExtraThroughTargets(
    ctx As RoboHoleExecutionContext
) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return True
        If Not IsPrzelotConnectionKind(ctx.Req.ConnectionKind) Then Return True
        If ctx.Req.JoinExtraThroughFaces Is Nothing OrElse
       ctx.Req.JoinExtraThroughFaces.Count = 0 Then
            Return True
        End If

        JoinLogSep("PRZELOT EXTRA THROUGH TARGETS START")
        JoinLog("PRZELOT EXTRA THROUGH TARGETS | kind=" & ctx.Req.ConnectionKind.ToString() &
            " | count=" & ctx.Req.JoinExtraThroughFaces.Count.ToString())

        For Each extraInput In ctx.Req.JoinExtraThroughFaces
            ' Nothing entries are skipped rather than treated as failures.
            If extraInput Is Nothing Then Continue For

            If Not ExecuteJoinModePrzelotIntermediateTarget(ctx, extraInput) Then
                JoinLog("PRZELOT EXTRA THROUGH TARGETS | FAILED | pickIndex=" &
                    extraInput.PickIndex.ToString())
                Return False
            End If
        Next

        JoinLog("PRZELOT EXTRA THROUGH TARGETS | OK")
        Return True
    End Function

    ''' <summary>
    ''' Temporarily turns ctx into a SideB context for one intermediate part, then restores 16
    ''' backed-up values in the Finally. JoinSession is not swapped, so the same session holes are
    ''' projected onto the intermediate face.
    ''' </summary>
    Private Function ExecuteJoinModePrzelotIntermediateTarget(
    ctx As RoboHoleExecutionContext,
    extraInput As RoboJoinThroughFaceInput
) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        ' These guards return before the backup and the Try, so nothing on ctx changes and no
        ' cleanup runs for bad input.
        If extraInput Is Nothing OrElse extraInput.Face Is Nothing Then Return False
        If extraInput.Occurrence Is Nothing OrElse extraInput.Definition Is Nothing Then Return False

        ' ==========================================================
        ' BACKUP FINAL KONTEKSTU
        ' W PRZELOCIE część pośrednia jest w SideB osobnym źródłem.
        ' Nie wolno zostawić ctx.Req.Target/ctx.Target* jako elementu pośredniego,
        ' bo Validate/Prepare/Execute SideB po zakończeniu nadal pracuje na ctx.
        ' ==========================================================
        Dim backupCtxTargetFace = ctx.TargetFace
        Dim backupCtxTargetOccurrence = ctx.TargetOccurrence
        Dim backupCtxTargetDefinition = ctx.TargetDefinition

        Dim backupReqTargetFace = ctx.Req.TargetFace
        Dim backupReqTargetOccurrence = ctx.Req.TargetOccurrence
        Dim backupReqTargetDefinition = ctx.Req.TargetDefinition

        Dim backupAnchorSketch = ctx.AnchorSketch
        Dim backupWorkSketch = ctx.WorkSketch
        Dim backupCopiedSurfaceBodies = ctx.JoinCopiedSurfaceBodies
        Dim backupEffectiveSourceFaces = ctx.EffectiveSourceFaces

        Dim backupOccsGrounded = ctx.OccurrencesGroundedStatus
        Dim backupWasTargetGrounded = ctx.WasTargetGrounded
        Dim backupDidGroundTarget = ctx.DidGroundTarget

        Dim backupReqTargetOriginalVisible = ctx.Req.TargetOriginalVisible
        Dim backupReqTargetVisibilityCaptured = ctx.Req.TargetVisibilityCaptured
        Dim backupReqTargetHiddenDeferredRestore = ctx.Req.TargetHiddenDeferredRestore

        Try
            ' ==========================================================
            ' PODSTAW KONTEKST POD CZĘŚĆ POŚREDNIĄ
            ' Od tego momentu Build/Prepare/Execute traktuje extraInput
            ' jak zwykły SideB target.
            ' ==========================================================
            ctx.TargetFace = extraInput.Face
            ctx.TargetOccurrence = extraInput.Occurrence
            ctx.TargetDefinition = extraInput.Definition

            ' Both ctx and ctx.Req get the intermediate target. ValidateJoinExecutionContext reads
            ' the ctx copies, so leaving either pair stale would mix two parts.
            ctx.Req.TargetFace = extraInput.Face
            ctx.Req.TargetOccurrence = extraInput.Occurrence
            ctx.Req.TargetDefinition = extraInput.Definition

            ' Wyzeruj szkice i geometrię target-specific,
            ' żeby Prepare utworzył je na aktualnej części pośredniej.
            ctx.AnchorSketch = Nothing
            ' EffectiveSourceFaces is not cleared here because PrepareJoinModeSourceFaces below
            ' reassigns it from the session.
            ctx.WorkSketch = Nothing
            ctx.JoinCopiedSurfaceBodies = Nothing

            ' Reset status grounded dla bieżącej części
            ctx.OccurrencesGroundedStatus = New Dictionary(Of Inventor.ComponentOccurrence, Boolean)()
            ' A new dictionary is assigned rather than clearing the old one, so the final target's
            ' grounding record stays intact for the restore.
            ctx.WasTargetGrounded = False
            ctx.DidGroundTarget = False

            ' Visibility state starts as not captured, so this part's own visibility is handled
            ' independently of the final target's.
            ctx.Req.TargetOriginalVisible = True
            ctx.Req.TargetVisibilityCaptured = False
            ctx.Req.TargetHiddenDeferredRestore = False

            JoinLogSep("PRZELOT EXTRA TARGET START")
            JoinLog("PRZELOT EXTRA TARGET | pickIndex=" & extraInput.PickIndex.ToString() &
                " | role=" & extraInput.Role &
                " | occ=" & JoinOccurrenceDebugName(extraInput.Occurrence))

            ' ==========================================================
            ' JEDNA ŚCIEŻKA SIDEB DLA CZĘŚCI POŚREDNIEJ
            ' ==========================================================
            If Not ValidateJoinExecutionContext(ctx) Then Return False
            ' The same Validate, Prepare and Project sequence as SideB, without debug dumps or
            ' status bar text.
            If Not PrepareJoinModeSourceFaces(ctx) Then Return False
            If Not PrepareJoinModeGeometry(ctx) Then Return False

            Dim extraProjectedPoints As List(Of RoboJoinProjectedPoint) = RzutujJoinSessionNaSzkic(ctx)
            If extraProjectedPoints Is Nothing OrElse extraProjectedPoints.Count = 0 Then
                MsgBox("PRZELOT: nie udało się zrzutować punktów na element pośredni.",
                   MsgBoxStyle.Exclamation,
                   "JOIN MODE")
                JoinLog("PRZELOT EXTRA TARGET | projectedPoints empty")
                Return False
            End If

            Dim extraTargetRequests = BuildJoinTargetHoleRequests(ctx, extraProjectedPoints)
            If extraTargetRequests Is Nothing OrElse extraTargetRequests.Count = 0 Then
                MsgBox("PRZELOT: nie udało się zbudować otworów dla elementu pośredniego.",
                   MsgBoxStyle.Exclamation,
                   "JOIN MODE")
                JoinLog("PRZELOT EXTRA TARGET | targetRequests empty")
                Return False
            End If

            JoinLog("PRZELOT EXTRA TARGET | " & BuildJoinTargetHoleRequestSummary(extraTargetRequests))

            ' Passes False where the main SideB passes True.
            If Not ExecuteJoinTargetHoleRequests(ctx, extraTargetRequests, False) Then
                JoinLog("PRZELOT EXTRA TARGET | ExecuteJoinTargetHoleRequests=False")
                Return False
            End If

            ' Unlike SideB, no session snapshot or validation follows for intermediate parts.
            UpdateJoinTargetDocumentAfterSideB(ctx)
            JoinLog("PRZELOT EXTRA TARGET | OK")

            Return True

        Finally
            ' ==========================================================
            ' POWRÓT DO WŁAŚCIWEGO TARGETU OPERACJI
            ' ==========================================================
            CleanupAfterSourceDrivenMode(ctx)

            ' Cleanup runs before the restore, while ctx still points at the intermediate part, so
            ' it acts on that part's sketches, bodies and grounding. The restore then returns ctx
            ' to the final target, including on exceptions.
            ctx.TargetFace = backupCtxTargetFace
            ctx.TargetOccurrence = backupCtxTargetOccurrence
            ctx.TargetDefinition = backupCtxTargetDefinition

            ctx.Req.TargetFace = backupReqTargetFace
            ctx.Req.TargetOccurrence = backupReqTargetOccurrence
            ctx.Req.TargetDefinition = backupReqTargetDefinition

            ctx.AnchorSketch = backupAnchorSketch
            ctx.WorkSketch = backupWorkSketch
            ctx.JoinCopiedSurfaceBodies = backupCopiedSurfaceBodies
            ctx.EffectiveSourceFaces = backupEffectiveSourceFaces

            ' The original dictionary reference comes back, so grounding recorded for the final
            ' target before this call is preserved.
            ctx.OccurrencesGroundedStatus = backupOccsGrounded
            ctx.WasTargetGrounded = backupWasTargetGrounded
            ctx.DidGroundTarget = backupDidGroundTarget

            ctx.Req.TargetOriginalVisible = backupReqTargetOriginalVisible
            ctx.Req.TargetVisibilityCaptured = backupReqTargetVisibilityCaptured
            ctx.Req.TargetHiddenDeferredRestore = backupReqTargetHiddenDeferredRestore
        End Try
    End Function
    ''' <summary>
    ''' Checks run in order and stop at the first failure. Each failure shows its own message,
    ''' except the session validation, which shows none here. Only the ctx target fields are
    ''' checked; the ctx.Req copies are not.
    ''' </summary>
    Private Function ValidateJoinExecutionContext(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing Then Return False

        If ctx.JoinSession Is Nothing OrElse ctx.JoinSession.Count = 0 Then
            MsgBox("JOIN MODE: brak otworów w sesji wykonawczej.", MsgBoxStyle.Exclamation)
            Return False
        End If

        If Not ValidateJoinSessionForExecution(ctx.JoinSession, True) Then
            Return False
        End If

        If ctx.TargetOccurrence Is Nothing Then
            MsgBox("JOIN MODE: brak TargetOccurrence.", MsgBoxStyle.Exclamation)
            Return False
        End If

        If ctx.TargetFace Is Nothing Then
            MsgBox("JOIN MODE: brak TargetFace.", MsgBoxStyle.Exclamation)
            Return False
        End If

        If ctx.TargetDefinition Is Nothing Then
            MsgBox("JOIN MODE: brak TargetDefinition.", MsgBoxStyle.Exclamation)
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' True only when the intent is ThreadOnTarget and the geometry flavor is
    ''' ThreadWithFittedCounterbore. A Nothing request gives False.
    ''' </summary>
    Private Function IsJoinThreadWithFittedCounterboreRequest(req As RoboJoinTargetHoleRequest) As Boolean
        If req Is Nothing Then Return False
        If req.Intent <> RoboJoinTargetHoleIntent.ThreadOnTarget Then Return False
        Return req.GeometryFlavor = RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore
    End Function
    ''' <summary>
    ''' On success, both ctx.EffectiveSourceFaces and the class field sourceFaceList point to the
    ''' same list instance. On failure, neither is changed.
    ''' </summary>
    Private Function PrepareJoinModeSourceFaces(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing Then Return False

        Dim sourceFaces As List(Of FaceProxy) = BuildJoinSourceFacesFromSession(ctx.JoinSession)
        If sourceFaces Is Nothing OrElse sourceFaces.Count = 0 Then
            MsgBox("JOIN MODE: nie udało się zbudować listy źródłowych płaszczyzn z bieżącej sesji.",
                   MsgBoxStyle.Exclamation)
            Return False
        End If

        ctx.EffectiveSourceFaces = sourceFaces
        sourceFaceList = sourceFaces

        Return True
    End Function
    ''' <summary>
    ''' Walks the session in order and passes each non-Nothing source face through
    ''' AddFaceProxyUnique. Empty or Nothing input yields an empty list, never Nothing.
    ''' </summary>
    Private Function BuildJoinSourceFacesFromSession(joinSession As List(Of SessionHole)) As List(Of FaceProxy)
        Dim result As New List(Of FaceProxy)()

        If joinSession Is Nothing OrElse joinSession.Count = 0 Then Return result

        For Each h In joinSession
            If h Is Nothing Then Continue For
            If h.SourceTargetFace Is Nothing Then Continue For
            AddFaceProxyUnique(result, h.SourceTargetFace)
        Next

        Return result
    End Function
    ''' <summary>
    ''' Fixed order: grounding, anchor sketch, copy bodies, update documents, work sketch. The
    ''' Inventor version picks the copy path: an application older than 2024 refreshes source bodies
    ''' and uses the validating legacy copy, otherwise the standard copy runs. Any exception becomes
    ''' a False return with a message, and partial results stay on ctx for the caller's cleanup.
    ''' </summary>
    Private Function PrepareJoinModeGeometry(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing Then Return False

        Dim isLegacy As Boolean = RoboInventorVersion.IsOlderThan(ThisApplication, 2024)
        Try
            JoinLog("[SIDEB] PrepareJoinModeGeometry START | legacy=" & isLegacy.ToString())

            JoinLog("[SIDEB] before ApplyAssociativeGroundingIfNeeded")
            ApplyAssociativeGroundingIfNeeded(ctx)

            JoinLog("[SIDEB] before CreateExecutionAnchorSketch")
            If Not CreateExecutionAnchorSketch(ctx) Then
                JoinLog("[SIDEB] CreateExecutionAnchorSketch=False")
                MsgBox("JOIN MODE: nie udało się utworzyć AnchorSketch.", MsgBoxStyle.Exclamation)
                Return False
            End If

            If isLegacy Then
                RefreshJoinSourceBodiesBeforeCopy(ctx)
            End If

            JoinLog("[SIDEB] before CopySurfaceBodiesForExecution")
            If isLegacy Then
                ctx.JoinCopiedSurfaceBodies = CopySurfaceBodiesForExecutionWithValidationLegacy(ctx)
            Else
                ctx.JoinCopiedSurfaceBodies = CopySurfaceBodiesForExecution(ctx)
            End If

            ' Logs -1 for Nothing, to tell it apart from an empty collection.
            JoinLog("[SIDEB] after CopySurfaceBodiesForExecution | count=" &
        If(ctx.JoinCopiedSurfaceBodies Is Nothing, -1, ctx.JoinCopiedSurfaceBodies.Count).ToString())

            If ctx.JoinCopiedSurfaceBodies Is Nothing OrElse ctx.JoinCopiedSurfaceBodies.Count = 0 Then
                JoinLog("[SIDEB] copied surface bodies empty")
                MsgBox("JOIN MODE: kopiowanie source body nie zwróciło żadnej geometrii.", MsgBoxStyle.Exclamation)
                Return False
            End If

            JoinLog("[SIDEB] before UpdateDocumentsAfterCopy")
            ' The target definition is updated after the copy and before the work sketch is
            ' created on it.
            UpdateDocumentsAfterCopy(ctx.TargetDefinition)

            JoinLog("[SIDEB] before CreateExecutionWorkSketch")
            If Not CreateExecutionWorkSketch(ctx) Then
                JoinLog("[SIDEB] CreateExecutionWorkSketch=False")
                MsgBox("JOIN MODE: nie udało się utworzyć WorkSketch.", MsgBoxStyle.Exclamation)
                Return False
            End If

            JoinLog("[SIDEB] PrepareJoinModeGeometry OK")
            Return True
        Catch ex As NotSupportedException
            JoinLog("[SIDEB] PrepareJoinModeGeometry NotSupportedException: " & ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "ROBOHOLE - JOIN MODE")
            Debug.Print("JOIN MODE geometry prep ERROR: " & ex.ToString())
            Return False
        Catch ex As Exception
            JoinLog("[SIDEB] PrepareJoinModeGeometry ERROR: " & ex.ToString())
            MsgBox("JOIN MODE - błąd przygotowania geometrii: " & ex.Message, MsgBoxStyle.Critical, "ROBOHOLE")
            Debug.Print("JOIN MODE geometry prep ERROR: " & ex.ToString())
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Always returns a list, empty when the session, copied bodies or work sketch is missing.
    ''' Holes that are invalid, have no source face or lack a valid axis are skipped, as are
    ''' projections without a SketchPoint. For example, six session holes with one invalid axis
    ''' yield at most five points.
    ''' </summary>
    Private Function RzutujJoinSessionNaSzkic(ctx As RoboHoleExecutionContext) As List(Of RoboJoinProjectedPoint)
        Dim result As New List(Of RoboJoinProjectedPoint)()

        If ctx Is Nothing Then Return result
        If ctx.JoinSession Is Nothing OrElse ctx.JoinSession.Count = 0 Then Return result
        If ctx.JoinCopiedSurfaceBodies Is Nothing OrElse ctx.JoinCopiedSurfaceBodies.Count = 0 Then Return result
        If ctx.WorkSketch Is Nothing Then Return result

        For Each h In ctx.JoinSession
            If h Is Nothing Then Continue For
            If Not h.IsValid() Then Continue For
            If h.SourceTargetFace Is Nothing Then Continue For
            If h.Axis Is Nothing OrElse Not h.Axis.IsValid() Then Continue For

            Dim projected = ProjectSingleJoinSessionHoleToSketch(ctx, h)
            If projected IsNot Nothing AndAlso projected.SketchPoint IsNot Nothing Then
                result.Add(projected)
            End If
        Next

        Return result
    End Function

End Class
