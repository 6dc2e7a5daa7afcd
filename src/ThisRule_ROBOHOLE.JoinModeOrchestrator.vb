' Drives the ROBOHOLE join mode: a two-step face pick for projection inserts in przelot-like
' modes, and the ordered pipeline that turns one execution context into holes, inserts and
' fasteners. In the pick flow, cylinder faces clicked first are collected and highlighted. A plane
' click hands them over as a pending list and schedules execution at once. Ending the pick without
' a plane hands them over too, and a Windows Forms timer restarts target picking once the picker
' is no longer active. Fields on the partial class carry this state between the picker callbacks
' and the timer tick. The orchestrator clears per-kind resolution state, resolves the connection
' kind and runs side A, optional side B, the kind-specific pre-resolution, geometry apply and
' session refresh steps, session selection, direct inserts, and then the recipe-gated fastener,
' catalog and insert steps, stopping at the first failure, with cleanup in a Finally block.
Imports Inventor
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Json
Imports System.Windows.Forms

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor


    ''' <summary>
    ''' Picker callback for one face during the projection-insert first pick. Cylinder faces
    ''' accumulate as sources, and each click extends the highlight. A plane face ends the step: it
    ''' copies the collected cylinders into the pending list and schedules execution with that plane
    ''' as the target. Any other surface type only shows a message and leaves the collected state
    ''' untouched.
    ''' </summary>
    Private Sub OnPickerProjectionInsertFirstFacePicked(ByVal faceProxy As Inventor.FaceProxy)
        ' A session whose continueLoop is False ignores late picks, and a Nothing face is dropped
        ' without touching state.
        If Not continueLoop Then Exit Sub
        If faceProxy Is Nothing Then Exit Sub

        ' Outside the przelot-like first-pick mode, collected cylinders are discarded (True
        ' argument) and plain target picking restarts. A failure while stopping the current pick
        ' is swallowed so the restart still happens.
        If Not IsProjectionInsertPrzelotLikeFirstPickMode() Then
            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Try
                StopPickTargetFace()
            Catch
            End Try
            BeginPickTargetFace()
            Exit Sub
        End If

        Select Case faceProxy.SurfaceType

            Case SurfaceTypeEnum.kCylinderSurface
                ' The source list is created lazily, so Nothing here means no cylinder has been
                ' collected in this round yet.
                If _projectionInsertCylinderFirstSources Is Nothing Then
                    _projectionInsertCylinderFirstSources = New List(Of Inventor.FaceProxy)()
                End If
                ' The count shown in the status bar further down is this list's Count, so it grows
                ' only by what AddFaceProxyUnique actually keeps.
                AddFaceProxyUnique(_projectionInsertCylinderFirstSources, faceProxy)

                ' Highlighting is best-effort. A failure while adding items or updating the view
                ' is swallowed and does not undo the pick already recorded in the source list.
                Try
                    If _projectionInsertCylinderFirstHighlight IsNot Nothing Then
                        _projectionInsertCylinderFirstHighlight.AddItem(faceProxy)
                    End If


                    If _projectionInsertCylinderFirstEdgeHighlight IsNot Nothing Then
                        ' Edges from every loop of the face are added. A cylinder bounded by a
                        ' loop at each end therefore gets its edges highlighted at both ends.
                        For Each lp As EdgeLoop In faceProxy.EdgeLoops
                            For Each ed As Edge In lp.Edges
                                _projectionInsertCylinderFirstEdgeHighlight.AddItem(ed)
                            Next
                        Next
                    End If

                    ThisApplication.ActiveView.Update()

                Catch
                End Try

                Try
                    ' Fork mode (WIDEŁKI) and the normal mode differ only in the prompt text. Both
                    ' tell the user that ESC closes the cylinder selection before the plane is
                    ' picked.
                    If miniToolBar IsNot Nothing AndAlso miniToolBar.ProjectionInsertForkModeRequested Then
                        ThisApplication.StatusBarText =
                            "WIDEŁKI: wybrane cylindry: " &
                            _projectionInsertCylinderFirstSources.Count.ToString() &
                            ". ESC kończy wybór, potem wskaż pierwszą płaszczyznę."
                    Else
                        ThisApplication.StatusBarText =
                            "Wybrane cylindry strony łba: " &
                            _projectionInsertCylinderFirstSources.Count.ToString() &
                            ". ESC kończy wybór, potem wskaż płaszczyznę."
                    End If
                Catch
                End Try

            ' In fork mode a plane is refused until at least one source cylinder exists, and the
            ' user keeps picking. Outside fork mode a plane with no cylinders still proceeds as a
            ' plain plane pick.
            Case SurfaceTypeEnum.kPlaneSurface
                If miniToolBar IsNot Nothing AndAlso miniToolBar.ProjectionInsertForkModeRequested Then
                    If _projectionInsertCylinderFirstSources Is Nothing OrElse
                       _projectionInsertCylinderFirstSources.Count = 0 Then
                        MsgBox("PRZELOT FIT WIDEŁKI: najpierw wskaż cylindry źródłowe.", vbInformation, "ROBOHOLE")
                        Exit Sub
                    End If
                End If

                ' The pending list is a new List built from the sources before the runtime is
                ' cleared, so it is independent of whatever that call resets. With no cylinders,
                ' the full clear (True) runs instead and nothing is pending.
                If _projectionInsertCylinderFirstSources IsNot Nothing AndAlso
                   _projectionInsertCylinderFirstSources.Count > 0 Then

                    _projectionInsertCylinderFirstPending = New List(Of Inventor.FaceProxy)(_projectionInsertCylinderFirstSources)
                    ClearProjectionInsertPrzelotFirstPickRuntime(False)
                Else
                    ClearProjectionInsertPrzelotFirstPickRuntime(True)
                End If

                ' Toolbar input is locked before execution is queued, so further toolbar input is
                ' blocked while this plane pick is being processed.
                miniToolBar.IsInputLocked = True
                ' Execution is only scheduled here, not run inline inside the picker callback,
                ' with the plane as the picked face.
                ScheduleRunExecuteOperation(faceProxy)

            Case Else
                MsgBox("Wybierz płaszczyznę albo cylinder otworu.", vbInformation)
        End Select
    End Sub


    ''' <summary>
    ''' Called when picking ends without a plane. With cylinders collected, they become the pending
    ''' list, the waiting flag is set, the face highlight and the source list are dropped, and a
    ''' timer restarts picking for the target plane. With none, the whole first-pick runtime is
    ''' cleared and the status bar reports the cancel.
    ''' </summary>
    Private Sub OnPickerProjectionInsertFirstPickFinished()
        If _projectionInsertCylinderFirstSources IsNot Nothing AndAlso
           _projectionInsertCylinderFirstSources.Count > 0 Then
            _projectionInsertCylinderFirstPending = New List(Of Inventor.FaceProxy)(_projectionInsertCylinderFirstSources)
            _projectionInsertWaitingForTargetAfterCylinders = True
            Try
                If _projectionInsertCylinderFirstHighlight IsNot Nothing Then
                    _projectionInsertCylinderFirstHighlight.Clear()
                End If
            Catch
            End Try
            ' Dropping the sources means any later cylinder pick starts a fresh list. The pending
            ' copy made above keeps the chosen faces for the target step.
            _projectionInsertCylinderFirstSources = Nothing
            _projectionInsertCylinderFirstHighlight = Nothing
            ScheduleProjectionInsertTargetAfterCylinderPick()
        Else
            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Try
                ThisApplication.StatusBarText = "Wybór anulowany."
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' The timer is created once, and its Tick handler is attached only at creation, so repeated
    ''' scheduling never adds a second handler. Stop followed by Start restarts the countdown, so
    ''' several calls within one interval collapse into one tick.
    ''' </summary>
    Private Sub ScheduleProjectionInsertTargetAfterCylinderPick()
        If _projectionInsertTargetAfterCylinderTimer Is Nothing Then
            _projectionInsertTargetAfterCylinderTimer = New System.Windows.Forms.Timer()
            AddHandler _projectionInsertTargetAfterCylinderTimer.Tick, AddressOf ProjectionInsertTargetAfterCylinderTimer_Tick
        End If

        ' This 180 ms is both the first delay and the polling period, because the tick reschedules
        ' itself while the picker is still active.
        _projectionInsertTargetAfterCylinderTimer.Interval = 180
        Try
            _projectionInsertTargetAfterCylinderTimer.Stop()
            _projectionInsertTargetAfterCylinderTimer.Start()
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Stopping first makes the timer behave as a one-shot; it runs again only through
    ''' ScheduleProjectionInsertTargetAfterCylinderPick. The guards below require a live session, an
    ''' existing toolbar, the waiting flag and a non-empty pending list before a new pick may begin.
    ''' </summary>
    Private Sub ProjectionInsertTargetAfterCylinderTimer_Tick(sender As Object, e As EventArgs)
        Try
            _projectionInsertTargetAfterCylinderTimer.Stop()
        Catch
        End Try

        If Not continueLoop Then Exit Sub
        If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then
            Exit Sub
        End If
        If Not _projectionInsertWaitingForTargetAfterCylinders Then
            Exit Sub
        End If

        ' Waiting with nothing pending cannot lead to a target step, so the whole runtime is
        ' cleared instead of starting a pick.
        If _projectionInsertCylinderFirstPending Is Nothing OrElse
           _projectionInsertCylinderFirstPending.Count = 0 Then
            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Exit Sub
        End If

        ' A new pick is not started while the previous picker is still active. The tick re-arms
        ' and checks again 180 ms later, for as long as the picker stays active.
        If _picker IsNot Nothing AndAlso _picker.IsActive Then
            ScheduleProjectionInsertTargetAfterCylinderPick()
            Return
        End If

        Try
            ThisApplication.ActiveDocument.SelectSet.Clear()
        Catch
        End Try

        ' DoEvents, a 120 ms sleep, and DoEvents again let Inventor process the selection clear
        ' and queued UI messages before the new pick starts. The sleep blocks the UI thread for
        ' that time.
        Try
            ThisApplication.UserInterfaceManager.DoEvents()
        Catch
        End Try
        System.Threading.Thread.Sleep(120)
        Try
            ThisApplication.UserInterfaceManager.DoEvents()
        Catch
        End Try

        Try
            ThisApplication.StatusBarText =
                "PRZELOT/FIT: wskaż płaszczyznę po drugiej stronie wybranych cylindrów."
        Catch
        End Try
        ' The guard flag and its start time are set together, right before the pick begins, so
        ' elapsed time is measured from the start of this target pick.
        _projectionInsertTargetAfterCylinderCancelGuardActive = True
        _projectionInsertTargetAfterCylinderStartedAt = DateTime.Now
        BeginPickTargetFace()
    End Sub

    ''' <summary>
    ''' Runs the whole join for one context and returns True only if every step required by the
    ''' connection kind succeeds. It returns False on a Nothing ctx or Req, on POD ŚRUBĘ FIT with a
    ''' socket other than BRAK, or at the first failing step. Exceptions are not caught here; they
    ''' pass to the caller after cleanup.
    ''' </summary>
    Private Function ExecuteJoinModeOrchestrator(ctx As RoboHoleExecutionContext) As Boolean
        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator ENTER")

        If ctx Is Nothing Then
            Return False
        End If

        If ctx.Req Is Nothing Then
            Return False
        End If

        JoinLogSep("ORCHESTRATOR START")
        JoinLog(BuildJoinConnectionDebugSummary(ctx))
        ' Resolution state for every kind is cleared up front, whatever kind this run uses, so a
        ' row chosen in an earlier run cannot leak into this one.
        ClearJoinGwintFitRuntimeResolutionState()
        ClearJoinThreadInsertRuntimeResolutionState()
        ClearJoinPodSrubeFitRuntimeResolutionState()
        ClearJoinPrzelotRuntimeResolutionState()
        ClearJoinPrzelotFitRuntimeResolutionState()

        Dim connectionKind = ResolveJoinConnectionKindFromContext(ctx)

        ' POD ŚRUBĘ FIT is limited to the BRAK socket. The socket is trimmed and upper-cased, and
        ' a missing Wz or Gniazdo becomes "", which is not BRAK and is refused too. Example: "
        ' brak " becomes "BRAK" and passes; "IMBUS" is logged and refused with a message. This
        ' check sits before the Try, so the Finally cleanup does not run for it.
        If connectionKind = RoboJoinConnectionKind.PodSrubeFit Then
            Dim gniazdoUpper As String = ""
            Try
                gniazdoUpper = If(ctx.Req.Wz?.Gniazdo, "").Trim().ToUpperInvariant()
            Catch
                gniazdoUpper = ""
            End Try
            If Not String.Equals(gniazdoUpper, "BRAK", StringComparison.OrdinalIgnoreCase) Then
                JoinLog("ORCHESTRATOR | PODSRUBEFIT TEMP BLOCK NON-BRAK | gniazdo=" & gniazdoUpper)
                MsgBox("POD ŚRUBĘ FIT w tej kompilacji obsługuje tylko wariant BRAK." & vbCrLf & vbCrLf &
                       "IMBUS dodamy w kolejnym etapie.",
                       vbInformation)
                Return False
            End If
        End If
        ' These lists start as Nothing and are passed from step to step. The count logs treat
        ' Nothing as 0. success becomes True only at the end of the Try, so the closing success
        ' handling after Finally runs only on a full pass.
        Dim sideBTargets As List(Of RoboJoinTargetHoleRequest) = Nothing
        Dim sideBSessionHoles As List(Of SessionHole) = Nothing
        Dim fastenerRequests As List(Of RoboJoinFastenerRequest) = Nothing
        Dim resolvedFasteners As List(Of RoboJoinResolvedFastener) = Nothing
        Dim success As Boolean = False

        Try
            ' WKRĘT resolves its own data before side A. It is also the one kind for which
            ' ShouldRunJoinSideB returns False.
            If connectionKind = RoboJoinConnectionKind.Wkret Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinWkretPreSideAResolution")
                If Not ExecuteJoinWkretPreSideAResolution(ctx) Then
                    JoinLog("ORCHESTRATOR | WKRET PRE-SIDEA RESOLUTION FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | WKRET PRE-SIDEA RESOLUTION | OK")
            End If

            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinModeSideA")
            If Not ExecuteJoinModeSideA(ctx) Then
                JoinLog("ORCHESTRATOR | SIDE A FAILED")
                Return False
            End If

            ' When side B is skipped, sideBTargets is still set to an empty list, not Nothing, so
            ' fastener planning is handed a list either way.
            If ShouldRunJoinSideB(ctx) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinModeSideB")
                If Not ExecuteJoinModeSideB(ctx, sideBTargets) Then
                    JoinLog("ORCHESTRATOR | SIDE B FAILED")
                    Return False
                End If
            Else
                sideBTargets = New List(Of RoboJoinTargetHoleRequest)()
                JoinLog("ORCHESTRATOR | SIDE B SKIPPED BY CONNECTION RECIPE | kind=" & RoboJoinConnectionMeta.Caption(connectionKind))
            End If

            ' For przelot kinds, the extra through targets are handled after both sides, and
            ' before any insert or session-selection step.
            If IsPrzelotConnectionKind(connectionKind) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinModePrzelotExtraThroughTargets")
                If Not ExecuteJoinModePrzelotExtraThroughTargets(ctx) Then
                    JoinLog("ORCHESTRATOR | PRZELOT EXTRA THROUGH TARGETS FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | PRZELOT EXTRA THROUGH TARGETS | OK")
            End If


            ' The thread-insert branch first resolves the row. GWINT then changes and rescans side
            ' A, and POD ŚRUBĘ changes and rescans side B, before the direct insert. Any other
            ' kind that passes ShouldUseJoinThreadInsert goes straight from pre-resolution to the
            ' direct insert.
            If ShouldUseJoinThreadInsert(ctx) Then

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinThreadInsertPreResolution")
                If Not ExecuteJoinThreadInsertPreResolution(ctx) Then
                    JoinLog("ORCHESTRATOR | THREAD INSERT PRE-RESOLUTION FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | THREAD INSERT PRE-RESOLUTION | OK")

                ' Zakres jeszcze przed połączeniami: szukamy inserta w SIDE A.
                ' Dlatego zmiana geometrii musi nastąpić po PRE-RESOLUTION, a przed
                ' ExecuteJoinModeFastenerPlanning / CatalogResolution / InsertExecution.

                If connectionKind = RoboJoinConnectionKind.Gwint Then

                    RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ApplyJoinThreadInsertSelectedRowToSideAGeometry")
                    If Not ApplyJoinThreadInsertSelectedRowToSideAGeometry(ctx) Then
                        JoinLog("ORCHESTRATOR | THREAD INSERT APPLY TO SIDE A FAILED")
                        Return False
                    End If
                    JoinLog("ORCHESTRATOR | THREAD INSERT APPLY TO SIDE A | OK")

                    ' Po realnej zmianie SIDE A ponownie skanujemy aktywny .ipt.
                    ' Dopiero taki refresh pozwala wykryć cylindry widocznej dziury gwintowanej.
                    RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE RefreshJoinThreadInsertSideASessionAfterApply")
                    If Not RefreshJoinThreadInsertSideASessionAfterApply(ctx) Then
                        JoinLog("ORCHESTRATOR | THREAD INSERT SIDE A SESSION REFRESH FAILED")
                        Return False
                    End If
                    JoinLog("ORCHESTRATOR | THREAD INSERT SIDE A SESSION REFRESH | OK")

                End If


                ' POD ŚRUBĘ: insertem TH2-NKR jest dla SIDE B.
                ' Dlatego zmiana geometrii B musi być wykonana przed fastenerami/catalogiem/insertem.
                If connectionKind = RoboJoinConnectionKind.PodSrube Then

                    RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ApplyJoinThreadInsertSelectedRowToSideBGeometry")
                    If Not ApplyJoinThreadInsertSelectedRowToSideBGeometry(ctx) Then
                        JoinLog("ORCHESTRATOR | THREAD INSERT APPLY TO SIDE B FAILED")
                        Return False
                    End If
                    JoinLog("ORCHESTRATOR | THREAD INSERT APPLY TO SIDE B | OK")

                    RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE RefreshJoinThreadInsertSideBSessionAfterApply")
                    If Not RefreshJoinThreadInsertSideBSessionAfterApply(ctx) Then
                        JoinLog("ORCHESTRATOR | THREAD INSERT SIDE B SESSION REFRESH FAILED")
                        Return False
                    End If
                    JoinLog("ORCHESTRATOR | THREAD INSERT SIDE B SESSION REFRESH | OK")

                End If


                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinThreadInsertDirectInsert")
                ' The direct insert comes after any apply and refresh above, so it works on the
                ' rescanned session rather than the pre-change geometry.
                If Not ExecuteJoinThreadInsertDirectInsert(ctx) Then
                    JoinLog("ORCHESTRATOR | THREAD INSERT DIRECT INSERT FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | THREAD INSERT DIRECT INSERT | OK")

            End If

            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinGwintFitPreResolution")
            ' The outcome is logged as SELECTED_ROW_FOUND or NO_VALID_ROW before the failure
            ' check, so the log records it either way. The GWINT FIT direct insert itself runs
            ' later, after session selection.
            If connectionKind = RoboJoinConnectionKind.GwintFit Then
                Dim gwintFitPrepared As Boolean = ExecuteJoinGwintFitPreResolution(ctx)

                JoinLog("ORCHESTRATOR | GWINT FIT PRE-RESOLUTION | " &
                        If(gwintFitPrepared, "SELECTED_ROW_FOUND", "NO_VALID_ROW"))

                If Not gwintFitPrepared Then
                    JoinLog("ORCHESTRATOR | GWINT FIT PRE-RESOLUTION FAILED")
                    Return False
                End If


                ' GWINT FIT:
                ' PRE-RESOLUTION znajduje najlepszą dopuszczalną linię tabeli,
                ' ale nie zmienia geometrii dziury.
                '
                ' Tutaj, po odpaleniu:
                '   - modelu SIDE A,
                '   - parentów catalog hole,
                '   - wyboru aktywnego .ipt,
                ' stosujemy wybraną linię bezpośrednio do geometrii dziury SIDE A.

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ApplyJoinGwintFitSelectedRowToSideAGeometry")

                If Not ApplyJoinGwintFitSelectedRowToSideAGeometry(ctx) Then
                    JoinLog("ORCHESTRATOR | GWINT FIT APPLY SELECTED ROW TO SIDE A FAILED")
                    Return False
                End If

                JoinLog("ORCHESTRATOR | GWINT FIT APPLY SELECTED ROW TO SIDE A | OK")

                ' GWINT FIT:
                ' Po realnej zmianie geometrii SIDE A ponownie skanujemy aktywny .ipt.
                ' Dzięki temu widoczna w zdjęciu Inventora późniejsza wkręcona gwintowana
                ' może wejść do SideBTargets i dostać śrubę zgodnie z NAP.
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE RefreshJoinGwintFitSideASessionAfterApply")

                If Not RefreshJoinGwintFitSideASessionAfterApply(ctx) Then
                    JoinLog("ORCHESTRATOR | GWINT FIT SIDE A SESSION REFRESH FAILED")
                    Return False
                End If

                JoinLog("ORCHESTRATOR | GWINT FIT SIDE A SESSION REFRESH | OK")

            End If

            ' POD ŚRUBĘ FIT mirrors GWINT FIT on side B. Only the BRAK variant reaches this point
            ' because of the check at the top.
            If connectionKind = RoboJoinConnectionKind.PodSrubeFit Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinPodSrubeFitPreResolution")
                Dim podSrubeFitPrepared As Boolean = ExecuteJoinPodSrubeFitPreResolution(ctx)

                JoinLog("ORCHESTRATOR | POD SRUBE FIT PRE-RESOLUTION | " &
                        If(podSrubeFitPrepared, "SELECTED_ROW_FOUND", "NO_VALID_ROW"))

                If Not podSrubeFitPrepared Then
                    JoinLog("ORCHESTRATOR | POD SRUBE FIT PRE-RESOLUTION FAILED")
                    Return False
                End If

                ' POD ŚRUBĘ FIT:
                ' PRE-RESOLUTION znajduje najlepszą dopuszczalną linię tabeli,
                ' ale nie zmienia geometrii dziury.
                '
                ' Tutaj, po odpaleniu:
                '   - modelu SIDE B,
                '   - parentów catalog hole,
                '   - wyboru aktywnego .ipt,
                ' stosujemy wybraną linię bezpośrednio do geometrii dziury SIDE B.

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ApplyJoinPodSrubeFitSelectedRowToSideBGeometry")

                If Not ApplyJoinPodSrubeFitSelectedRowToSideBGeometry(ctx) Then
                    JoinLog("ORCHESTRATOR | POD SRUBE FIT APPLY SELECTED ROW TO SIDE B FAILED")
                    Return False
                End If

                JoinLog("ORCHESTRATOR | POD SRUBE FIT APPLY SELECTED ROW TO SIDE B | OK")

                ' POD ŚRUBĘ FIT:
                ' Po realnej zmianie geometrii SIDE B ponownie skanujemy aktywny .ipt.
                ' Dzięki temu najdłuższa zwykła dziura gwintowana, dostępna dodatkowo
                ' dla insertera, może wejść do SideBTargets i dostać śrubę zgodnie z NAP.
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE RefreshJoinPodSrubeFitSideBSessionAfterApply")

                If Not RefreshJoinPodSrubeFitSideBSessionAfterApply(ctx) Then
                    JoinLog("ORCHESTRATOR | POD SRUBE FIT SIDE B SESSION REFRESH FAILED")
                    Return False
                End If

                JoinLog("ORCHESTRATOR | POD SRUBE FIT SIDE B SESSION REFRESH | OK")

            End If

            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinModeSelectActiveSession")
            ' Session selection comes after every geometry apply and refresh above.
            ' sideBSessionHoles filled here is used again only by the final highlight on success.
            If Not ExecuteJoinModeSelectActiveSession(ctx, sideBSessionHoles) Then
                JoinLog("ORCHESTRATOR | SESSION SELECTION FAILED")
                Return False
            End If

            ' PRZELOT and PRZELOT FIT each pair a pre-resolution with a direct insert, both after
            ' session selection. Only PRZELOT FIT shows a message box when pairing fails; the
            ' other failures here are only logged.
            If connectionKind = RoboJoinConnectionKind.Przelot Then

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinPrzelotPreResolution")
                If Not ExecuteJoinPrzelotPreResolution(ctx) Then
                    JoinLog("ORCHESTRATOR | PRZELOT PRE-RESOLUTION FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | PRZELOT PRE-RESOLUTION | OK")

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinPrzelotDirectInsert")
                If Not ExecuteJoinPrzelotDirectInsert(ctx) Then
                    JoinLog("ORCHESTRATOR | PRZELOT DIRECT INSERT FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | PRZELOT DIRECT INSERT | OK")

            End If

            If connectionKind = RoboJoinConnectionKind.PrzelotFit Then

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinPrzelotFitPreResolution")
                If Not ExecuteJoinPrzelotFitPreResolution(ctx) Then
                    JoinLog("ORCHESTRATOR | PRZELOT FIT PRE-RESOLUTION FAILED")
                    MsgBox("PRZELOT FIT: nie udało się sparować otworów pasowanych strony A i strony B.", MsgBoxStyle.Exclamation, "PRZELOT FIT")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | PRZELOT FIT PRE-RESOLUTION | OK")

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinPrzelotFitDirectInsert")
                If Not ExecuteJoinPrzelotFitDirectInsert(ctx) Then
                    JoinLog("ORCHESTRATOR | PRZELOT FIT DIRECT INSERT FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | PRZELOT FIT DIRECT INSERT | OK")

            End If

            ' The WKRĘT direct insert uses what the pre-side-A resolution at the start of the Try
            ' prepared.
            If connectionKind = RoboJoinConnectionKind.Wkret Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinWkretDirectInsert")
                If Not ExecuteJoinWkretDirectInsert(ctx) Then
                    JoinLog("ORCHESTRATOR | WKRĘT DIRECT INSERT FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | WKRĘT DIRECT INSERT | OK")
            End If

            If connectionKind = RoboJoinConnectionKind.GwintFit Then

                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinGwintFitDirectInsert")
                If Not ExecuteJoinGwintFitDirectInsert(ctx) Then
                    JoinLog("ORCHESTRATOR | GWINT FIT DIRECT INSERT FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | GWINT FIT DIRECT INSERT | OK")

            End If


            If connectionKind = RoboJoinConnectionKind.PodSrubeFit Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinPodSrubeFitDirectInsert")
                If Not ExecuteJoinPodSrubeFitDirectInsert(ctx) Then
                    JoinLog("ORCHESTRATOR | POD SRUBE FIT DIRECT INSERT FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | POD SRUBE FIT DIRECT INSERT | OK")
            End If

            ' The last three steps share one gate: ShouldRunJoinCatalogResolution and
            ' ShouldRunJoinInsertExecutionFromCatalog both return ShouldRunJoinFastenerPlanning.
            ' For a given kind, either all three run or none do.
            If ShouldRunJoinFastenerPlanning(ctx) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinModeFastenerPlanning")
                If Not ExecuteJoinModeFastenerPlanning(ctx, sideBTargets, fastenerRequests) Then
                    JoinLog("ORCHESTRATOR | FASTENER PLANNING FAILED")
                    Return False
                End If
            Else
                JoinLog("ORCHESTRATOR | FASTENER PLANNING SKIPPED BY CONNECTION RECIPE")
            End If

            ' This line is written even when planning was skipped, and then shows the count 0 if
            ' fastenerRequests is still Nothing.
            JoinLog("ORCHESTRATOR | FASTENER PLANNING OK | count=" & If(fastenerRequests Is Nothing, 0, fastenerRequests.Count).ToString())

            If ShouldRunJoinCatalogResolution(ctx) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinModeCatalogResolution")
                If Not ExecuteJoinModeCatalogResolution(ctx, fastenerRequests, resolvedFasteners) Then
                    JoinLog("ORCHESTRATOR | CATALOG RESOLUTION FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | CATALOG RESOLUTION OK | count=" & If(resolvedFasteners Is Nothing, 0, resolvedFasteners.Count).ToString())
            Else
                JoinLog("ORCHESTRATOR | CATALOG RESOLUTION SKIPPED BY CONNECTION RECIPE")
            End If

            If ShouldRunJoinInsertExecutionFromCatalog(ctx) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator BEFORE ExecuteJoinModeInsertExecutionFromCatalogResolution")
                If Not ExecuteJoinModeInsertExecutionFromCatalogResolution(ctx, resolvedFasteners) Then
                    JoinLog("ORCHESTRATOR | INSERT EXECUTION FROM CATALOG FAILED")
                    Return False
                End If
                JoinLog("ORCHESTRATOR | INSERT EXECUTION FROM CATALOG OK")
            Else
                JoinLog("ORCHESTRATOR | INSERT EXECUTION FROM CATALOG SKIPPED BY CONNECTION RECIPE")
            End If

            success = True

        Finally
            ' Cleanup runs on success, on every early Return inside the Try, and when an exception
            ' leaves the Try. Early Returns leave from here, so the RETURN FALSE log lines below
            ' are not written for them.
            CleanupAfterSourceDrivenMode(ctx)
        End Try

        ' The final highlight and the info message come after cleanup and only when every step has
        ' passed.
        If success Then
            HighlightFinalEffectiveJoinMountRefsIfEnabled(sideBSessionHoles, "FINAL_AFTER_FULL_JOIN_PIPELINE")
            ShowJoinInfo("JOIN MODE: ukończono pipeline otwory + fastenery + inserty.", "JOIN MODE")
            JoinLog("ORCHESTRATOR | RETURN TRUE")
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator EXIT | OK")
            Return True
        Else
            JoinLog("ORCHESTRATOR | RETURN FALSE")
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[TRACE] ExecuteJoinModeOrchestrator EXIT | FALSE")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads RunsFastenerPipeline from the recipe of the kind resolved from ctx. A Nothing ctx or
    ''' Req gives False, so the fastener stages are skipped.
    ''' </summary>
    Private Function ShouldRunJoinFastenerPlanning(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        Dim connectionKind = ResolveJoinConnectionKindFromContext(ctx)
        Return GetConnectionRecipe(connectionKind).RunsFastenerPipeline
    End Function

    Private Function ShouldRunJoinCatalogResolution(ctx As RoboHoleExecutionContext) As Boolean
        Return ShouldRunJoinFastenerPlanning(ctx)
    End Function

    Private Function ShouldRunJoinInsertExecutionFromCatalog(ctx As RoboHoleExecutionContext) As Boolean
        Return ShouldRunJoinFastenerPlanning(ctx)
    End Function

    ''' <summary>
    ''' Side B runs for every connection kind except WKRĘT. The kind is resolved again from ctx on
    ''' each call, not passed in, and a Nothing ctx or Req gives False.
    ''' </summary>
    Private Function ShouldRunJoinSideB(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then Return False
        Dim connectionKind = ResolveJoinConnectionKindFromContext(ctx)
        Return connectionKind <> RoboJoinConnectionKind.Wkret
    End Function
End Class
