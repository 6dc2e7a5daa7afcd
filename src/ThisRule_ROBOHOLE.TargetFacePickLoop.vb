' Runs the interactive pick loop of this partial class. It starts a target-face pick on the shared
' picker and handles the picker's picked and cancelled events. When a face is picked, the work is
' deferred through a one-millisecond Windows Forms timer into RunExecuteOperationForFace. When the
' toolbar closes, all of this is torn down. Control runs from BeginPickTargetFace to the picker,
' back through OnPickerTargetFacePicked, then through ScheduleRunExecuteOperation and
' DeferTimer_Tick. The handlers share the continueLoop, _isRunningOperation and _isShuttingDown
' flags, plus the projection-insert and join-projection fields, and these flags guard every entry
' point against re-entry and stale events.
Option Strict Off

Imports Inventor
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Media
Imports Forms = System.Windows.Forms

Imports PointF = System.Drawing.PointF

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor



#Region "CLOSE TOOLBAR"
    ''' <summary>
    ''' Tears down the session in a fixed order: stop the loop, unsubscribe the toolbar and picker
    ''' handlers, close the toolbar, release the ribbon button, then raise OnMiniToolbarClosed.
    ''' _isShuttingDown turns a nested call into a no-op and makes ReactivateFromRibbon return early
    ''' while this runs. The Finally resets the flag so a later session can close again. Each step
    ''' has its own Try, so one failed removal does not skip the rest.
    ''' </summary>
    Private Sub OnToolbarRequestClose(sender As Object, e As System.EventArgs)
        If _isShuttingDown Then Exit Sub
        _isShuttingDown = True

        Try
            ' StopLoop runs before the handlers are detached, so continueLoop is already False and
            ' the pick stopped if a picker event still arrives during teardown.
            StopLoop()

            Try : RemoveHandler miniToolBar.ToolbarChanged, AddressOf OnToolbarChanged : Catch : End Try
            Try : RemoveHandler miniToolBar.RequestClose, AddressOf OnToolbarRequestClose : Catch : End Try

            Try : RemoveHandler _picker.TargetFacePicked, AddressOf OnPickerTargetFacePicked : Catch : End Try
            Try : RemoveHandler _picker.PickCancelled, AddressOf OnPickerTargetFaceCancelled : Catch : End Try
            Try : RemoveHandler _picker.MeasureHotkeyPressed, AddressOf OnPickerMeasureHotkeyPressed : Catch : End Try
            Try : RemoveHandler _picker.StatusChanged, AddressOf OnPickerStatusChanged : Catch : End Try
            Try : RemoveHandler _picker.SourceFacePicked, AddressOf OnPickerSourceFacePicked : Catch : End Try
            Try : RemoveHandler _picker.SourceFacePickingFinished, AddressOf OnPickerSourceFacePickingFinished : Catch : End Try
            Try : RemoveHandler _picker.EdgePicked, AddressOf OnPickerEdgePicked : Catch : End Try
            Try : RemoveHandler _picker.EdgePickCancelled, AddressOf OnPickerEdgePickCancelled : Catch : End Try
            Try : RemoveHandler _picker.VertexPicked, AddressOf OnPickerVertexPicked : Catch : End Try
            Try : RemoveHandler _picker.VertexPickCancelled, AddressOf OnPickerVertexPickCancelled : Catch : End Try
            Try : RemoveHandler _picker.SketchPointPicked, AddressOf OnPickerSketchPointPicked : Catch : End Try
            Try : RemoveHandler _picker.SketchCirclePicked, AddressOf OnPickerSketchCirclePicked : Catch : End Try
            Try : RemoveHandler _picker.SketchEntityPickCancelled, AddressOf OnPickerSketchEntityPickCancelled : Catch : End Try
            Try : RemoveHandler _picker.SketchPointBatchPicked, AddressOf OnPickerSketchPointBatchPicked : Catch : End Try
            Try : RemoveHandler _picker.SketchPointBatchFinished, AddressOf OnPickerSketchPointBatchFinished : Catch : End Try
            Try : RemoveHandler _picker.ProjectionInsertFirstFacePicked, AddressOf OnPickerProjectionInsertFirstFacePicked : Catch : End Try
            Try : RemoveHandler _picker.ProjectionInsertFirstPickFinished, AddressOf OnPickerProjectionInsertFirstPickFinished : Catch : End Try

            Try : miniToolBar.CloseToolbar() : Catch : End Try

            Try
                If myButton IsNot Nothing Then
                    ' Detaches the button from this instance and clears its pressed state so the
                    ' ribbon no longer shows the tool as active.
                    myButton.ThisRuleInstance_ROBOHOLE = Nothing
                    myButton.IsButtonPressed = False
                    If myButton.RoboHoleButton IsNot Nothing Then myButton.RoboHoleButton.Pressed = False
                End If
            Catch : End Try


            ' Raised inside the Try, so an exception thrown by a subscriber still reaches the
            ' Finally that clears _isShuttingDown.
            RaiseEvent OnMiniToolbarClosed(Me, EventArgs.Empty)

        Finally
            _isShuttingDown = False
        End Try
    End Sub

#End Region


#Region "PICK TARGET FACE"
    ''' <summary>
    ''' Starts at most one target-face pick. Manual-insert toolbar mode uses its own picker path and
    ''' returns first. Otherwise the call does nothing when the loop is stopped, the toolbar is
    ''' gone, an operation is running or the picker is already active, so repeated calls never stack
    ''' picks.
    ''' </summary>
    Private Sub BeginPickTargetFace()
        If IsManualInsertToolbarModeActive() Then
            EnsureManualInsertPickerStarted()
            Exit Sub
        End If

        StopManualInsertIfToolbarLeftInsert()

        If Not continueLoop Then Exit Sub
        If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then Exit Sub
        If _isRunningOperation Then Exit Sub
        If _picker IsNot Nothing AndAlso _picker.IsActive Then Exit Sub

        Try
            EnsureTopAssemblyContext()

            ' In projection-insert Przelot/PrzelotFit mode, the first pick is the face-or-cylinder
            ' pick. The ordinary target pick runs only once cylinders have been confirmed, and
            ' then uses the second prompt asking for the face on the other side.
            If IsProjectionInsertPrzelotLikeFirstPickMode() AndAlso Not _projectionInsertWaitingForTargetAfterCylinders Then
                BeginProjectionInsertPrzelotLikeFirstPick()
                Exit Sub
            End If

            Dim statusText As String = "Wskaż płaszczyznę docelową"
            If _projectionInsertWaitingForTargetAfterCylinders Then
                statusText = "PRZELOT / PRZELOT FIT: wskaż płaszczyznę po drugiej stronie wybranych cylindrów"
            End If

            _picker.BeginPickTargetFace(statusText)

            ' Input is unlocked only after the pick has started, so toolbar changes are accepted
            ' while the user chooses a face.
            miniToolBar.IsInputLocked = False
        Catch ex As Exception
            ' On failure the error is shown and any half-started pick is stopped, so the picker is
            ' not left active with no loop driving it.
            MsgBox("BeginPickTargetFace ERROR: " & ex.ToString, MsgBoxStyle.Critical)
            StopPickTargetFace()
        End Try
    End Sub

    Private Sub StopPickTargetFace()
        Try
            If _picker IsNot Nothing Then _picker.StopCurrentPick()
        Catch
        End Try
    End Sub
#End Region

#Region "STOP LOOP"
    ''' <summary>
    ''' Clears continueLoop first, because the pick and timer handlers check it and must ignore
    ''' events that arrive during cleanup. Every cleanup step is isolated so one failure does not
    ''' block the rest. Unlike ClearDeferredTargetFaceExecutionRuntime, this disposes the timer and
    ''' sets it to Nothing. ScheduleRunExecuteOperation creates a new one on demand.
    ''' </summary>
    Public Sub StopLoop()

        continueLoop = False

        Try : ClearJoinSessionHoles() : Catch : End Try
        Try : EndJoinExecutionContext() : Catch : End Try
        Try : StopPickTargetFace() : Catch : End Try
        Try : ClearAcceptedEdgeHighlight() : Catch : End Try
        Try : ClearJoinMountRefHighlights() : Catch : End Try
        Try : ClearProjectionInsertPrzelotFirstPickRuntime(True) : Catch : End Try

        Try
            If miniToolBar IsNot Nothing Then
                miniToolBar.IsInputLocked = False
            End If
        Catch
        End Try

        If _deferTimer IsNot Nothing Then
            Try
                _deferTimer.Stop()
                RemoveHandler _deferTimer.Tick, AddressOf DeferTimer_Tick
                _deferTimer.Dispose()
            Catch
            End Try
            _deferTimer = Nothing
        End If

        _pendingFace = Nothing
        ' Reset here so a restarted loop is not refused by the _isRunningOperation guards in
        ' BeginPickTargetFace and DeferTimer_Tick.
        _isRunningOperation = False

        Try
            ' Executes Inventor's AppCancelCmd to end any command still active in the application
            ' after the picker has been stopped.
            ThisApplication.CommandManager.ControlDefinitions("AppCancelCmd").Execute2(True)
        Catch
        End Try
    End Sub
#End Region


#Region "PICKER EVENTS FORWARDER"
    Private Sub OnPickerStatusChanged(message As String)
        Try
            ThisApplication.StatusBarText = message
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles a cancel in priority order. First an active join-projection pick, then the
    ''' projection-insert pick that follows the cylinders, then the ordinary loop. A join-projection
    ''' cancel records a finished pick with no result for the code that reads those two fields.
    ''' </summary>
    Private Sub OnPickerTargetFaceCancelled()

        If _joinProjectionPickActive Then
            _joinProjectionPickResult = Nothing
            _joinProjectionPickFinished = True

            Try
                ThisApplication.StatusBarText = "Drugie wskazanie JOIN MODE zostało anulowane."
            Catch
            End Try

            Exit Sub
        End If

        If _projectionInsertWaitingForTargetAfterCylinders Then
            If _projectionInsertTargetAfterCylinderCancelGuardActive Then
                ' Starts at 9999 so that, if the elapsed time cannot be computed, the cancel
                ' counts as slow and is handled as a real cancel.
                Dim quickCancelAfterEnterMs As Double = 9999.0
                Try
                    quickCancelAfterEnterMs = (Date.Now - _projectionInsertTargetAfterCylinderStartedAt).TotalMilliseconds
                Catch
                End Try

                ' A cancel within 800 ms of the target-after-cylinder pick starting is taken as
                ' part of the cylinder confirmation, not a user cancel. For example, a cancel 300
                ' ms in disarms the one-shot guard and reschedules the pick. A cancel at 1200 ms,
                ' or a second quick cancel, falls through and clears the projection-insert
                ' runtime.
                If quickCancelAfterEnterMs < 800.0 Then
                    _projectionInsertTargetAfterCylinderCancelGuardActive = False
                    Try
                        ThisApplication.StatusBarText = "PRZELOT/FIT: zatwierdzono cylindry. Wskaż płaszczyznę po drugiej stronie."
                    Catch
                    End Try
                    ScheduleProjectionInsertTargetAfterCylinderPick()
                    Exit Sub
                End If
            End If

            ClearProjectionInsertPrzelotFirstPickRuntime(True)
            Try
                ThisApplication.StatusBarText = "PRZELOT/FIT: anulowano wybór płaszczyzny po cylindrach."
            Catch
            End Try
            Exit Sub
        End If

        ' In the ordinary loop a cancel only updates the status text. No new pick is started here.
        If Not continueLoop Then Exit Sub

        Try
            ThisApplication.StatusBarText = "Wybór anulowany. Zmień ustawienia lub kliknij ponownie twarz."
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A join-projection result is stored before the _isRunningOperation check. This lets a pick
    ''' requested while an operation runs still complete, whereas ordinary picks during an operation
    ''' are dropped.
    ''' </summary>
    Private Sub OnPickerTargetFacePicked(faceProxy As FaceProxy)

        If Not continueLoop Then Exit Sub
        If faceProxy Is Nothing Then Exit Sub


        If _joinProjectionPickActive Then
            _joinProjectionPickResult = faceProxy
            _joinProjectionPickFinished = True
            Exit Sub
        End If

        If _isRunningOperation Then Exit Sub

        ' A face picked outside the top assembly context is discarded. The context is restored and
        ' picking restarts, so the operation never runs against a face from the wrong context.
        If Not IsInTopAssemblyContext() Then
            Try : StopPickTargetFace() : Catch : End Try
            Try : EnsureTopAssemblyContext() : Catch : End Try

            Try : miniToolBar.IsInputLocked = False : Catch : End Try
            Try : ThisApplication.StatusBarText = "Wrócono do TOP złożenia. Wskaż płaszczyznę jeszcze raz." : Catch : End Try

            BeginPickTargetFace()
            Exit Sub
        End If

        If _projectionInsertWaitingForTargetAfterCylinders Then
            ' A real pick disarms the quick-cancel guard, so a later cancel is treated as a user
            ' cancel.
            _projectionInsertTargetAfterCylinderCancelGuardActive = False
        End If

        ' Input is locked before scheduling, so toolbar settings cannot change between the pick
        ' and the deferred run.
        miniToolBar.IsInputLocked = True

        ' Deferring through the timer lets this picker event handler return before the operation
        ' runs.
        ScheduleRunExecuteOperation(faceProxy)
    End Sub

    ''' <summary>
    ''' Stops the pick and starts Inventor's measure command. If that fails, the active command is
    ''' cancelled and the measure command retried once. The Finally restarts picking only when the
    ''' loop is live, no operation runs and input is unlocked.
    ''' </summary>
    Private Sub OnPickerMeasureHotkeyPressed()
        If Not continueLoop Then Exit Sub
        If miniToolBar IsNot Nothing AndAlso miniToolBar.IsInputLocked Then Exit Sub
        If _isRunningOperation Then Exit Sub

        Try
            Try
                StopPickTargetFace()
                ThisApplication.CommandManager.ControlDefinitions("AppMeasureCmd").Execute2(True)
            Catch
                Try
                    ThisApplication.CommandManager.ControlDefinitions("AppCancelCmd").Execute2(True)
                    ThisApplication.CommandManager.ControlDefinitions("AppMeasureCmd").Execute2(True)
                Catch
                End Try
            End Try
        Finally
            If continueLoop AndAlso Not _isRunningOperation AndAlso miniToolBar IsNot Nothing AndAlso Not miniToolBar.IsInputLocked Then
                BeginPickTargetFace()
            End If
        End Try
    End Sub
#End Region


#Region "DEFERRED TARGET FACE EXECUTION"

    ''' <summary>
    ''' Resumes picking when the ribbon button is used on an existing instance. BeginPickTargetFace
    ''' still checks continueLoop, so this only restarts a loop that StopLoop has not ended.
    ''' </summary>
    Public Sub ReactivateFromRibbon()

        If _isShuttingDown Then Exit Sub
        If _isRunningOperation Then Exit Sub
        If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then Exit Sub

        Try : miniToolBar.IsInputLocked = False : Catch : End Try

        If _picker Is Nothing OrElse Not _picker.IsActive Then
            BeginPickTargetFace()
        End If


    End Sub
    ''' <summary>
    ''' Only the latest face is kept, so a second pick before the tick replaces the first. Stop then
    ''' Start restarts the 1 ms interval, and the tick runs on the UI message loop after the current
    ''' handler unwinds.
    ''' </summary>
    Private Sub ScheduleRunExecuteOperation(face As FaceProxy)
        _pendingFace = face

        If _deferTimer Is Nothing Then
            _deferTimer = New Forms.Timer()
            _deferTimer.Interval = 1
            AddHandler _deferTimer.Tick, AddressOf DeferTimer_Tick
        End If

        _deferTimer.Stop()
        _deferTimer.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped first so each schedule fires once. The guards are checked again because
    ''' the loop, toolbar or context may have changed since the face was scheduled.
    ''' </summary>
    Private Sub DeferTimer_Tick(sender As Object, e As EventArgs)
        _deferTimer.Stop()

        If _isRunningOperation Then Exit Sub
        If _pendingFace Is Nothing Then Exit Sub
        If Not continueLoop Then Exit Sub
        If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then Exit Sub

        If Not IsInTopAssemblyContext() Then
            _pendingFace = Nothing
            Try
                EnsureTopAssemblyContext()
            Catch
            End Try

            Try
                miniToolBar.IsInputLocked = False
            Catch
            End Try

            BeginPickTargetFace()
            Exit Sub
        End If

        ' The pending face is cleared before running, so each scheduled face executes at most
        ' once.
        Dim face As FaceProxy = _pendingFace
        _pendingFace = Nothing

        RunExecuteOperationForFace(face)
    End Sub

    ''' <summary>
    ''' Cancels a scheduled run but keeps the timer and its handler for reuse. StopLoop disposes
    ''' them instead.
    ''' </summary>
    Private Sub ClearDeferredTargetFaceExecutionRuntime()
        Try
            If _deferTimer IsNot Nothing Then _deferTimer.Stop()
        Catch
        End Try

        _pendingFace = Nothing
    End Sub

    ''' <summary>
    ''' Setting finished with a Nothing result tells any reader of these fields that the pick ended
    ''' without a face, the same state a cancel produces.
    ''' </summary>
    Private Sub CancelJoinProjectionPickRuntime()
        _joinProjectionPickResult = Nothing
        _joinProjectionPickFinished = True
        _joinProjectionPickActive = False
    End Sub

    ''' <summary>
    ''' Resets all join-mode transient state: the deferred run, the join-projection pick, the
    ''' session holes and context, the per-kind resolution states, debug visuals and highlights, and
    ''' finally sourceFaceList. The active pick keeps running unless clearPicker is True.
    ''' </summary>
    Private Sub ClearJoinModeTransientRuntimeState(Optional clearPicker As Boolean = False)

        Try : ClearDeferredTargetFaceExecutionRuntime() : Catch : End Try
        Try : CancelJoinProjectionPickRuntime() : Catch : End Try

        If clearPicker Then
            Try
                If _picker IsNot Nothing AndAlso _picker.IsActive Then _picker.StopCurrentPick()
            Catch
            End Try
        End If

        Try : ClearJoinSessionHoles() : Catch : End Try
        Try : EndJoinExecutionContext() : Catch : End Try
        Try : ClearJoinGwintFitRuntimeResolutionState() : Catch : End Try
        Try : ClearJoinThreadInsertRuntimeResolutionState() : Catch : End Try
        Try : ClearJoinPodSrubeFitRuntimeResolutionState() : Catch : End Try
        Try : ClearJoinPrzelotRuntimeResolutionState() : Catch : End Try
        Try : ClearJoinPrzelotFitRuntimeResolutionState() : Catch : End Try
        Try : ClearJoinCaptureDebugVisuals() : Catch : End Try
        Try : ClearJoinMountRefHighlights() : Catch : End Try
        Try : ClearAcceptedEdgeHighlight() : Catch : End Try
        Try : ClearPickedSketchPointHighlights() : Catch : End Try

        sourceFaceList = Nothing

    End Sub

    ''' <summary>
    ''' Returns True only in Otwor mode with projection-insert fasteners and a connection kind of
    ''' Przelot or PrzelotFit. Any exception while reading the toolbar yields False, so the ordinary
    ''' target pick is used.
    ''' </summary>
    Private Function IsProjectionInsertPrzelotLikeFirstPickMode() As Boolean
        Try
            If miniToolBar Is Nothing Then Return False
            If miniToolBar.ActiveMode <> RoboHoleMode.Otwor Then Return False
            If Not miniToolBar.UseProjectionInsertFasteners Then Return False

            Dim kind As RoboJoinConnectionKind = miniToolBar.SelectedConnectionKind
            Return (kind = RoboJoinConnectionKind.Przelot OrElse kind = RoboJoinConnectionKind.PrzelotFit)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the first-pick state to an empty source list with nothing pending and not waiting. It
    ''' then creates two red highlight sets on the active document, one for faces and one for edges,
    ''' before starting the first-face pick.
    ''' </summary>
    Private Sub BeginProjectionInsertPrzelotLikeFirstPick()

        _projectionInsertCylinderFirstSources = New List(Of FaceProxy)()
        _projectionInsertCylinderFirstPending = Nothing
        _projectionInsertWaitingForTargetAfterCylinders = False

        Try
            ' The previous highlight sets are cleared before they are replaced, so their faces and
            ' edges do not stay lit.
            If _projectionInsertCylinderFirstHighlight IsNot Nothing Then
                _projectionInsertCylinderFirstHighlight.Clear()
            End If

            If _projectionInsertCylinderFirstEdgeHighlight IsNot Nothing Then
                _projectionInsertCylinderFirstEdgeHighlight.Clear()
            End If

            _projectionInsertCylinderFirstHighlight = CType(ThisApplication.ActiveDocument, Document).CreateHighlightSet()
            _projectionInsertCylinderFirstHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 0, 0, 1.0)

            _projectionInsertCylinderFirstEdgeHighlight = CType(ThisApplication.ActiveDocument, Document).CreateHighlightSet()
            _projectionInsertCylinderFirstEdgeHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 0, 0, 1.0)
        Catch
            _projectionInsertCylinderFirstHighlight = Nothing
        End Try

        Try
            If miniToolBar IsNot Nothing AndAlso miniToolBar.ProjectionInsertForkModeRequested Then
                ThisApplication.StatusBarText = "PRZELOT FIT WIDEŁKI: wskaż cylindry źródłowe, ESC, potem płaszczyzny widełki / elementów."
            Else
                ThisApplication.StatusBarText = "PRZELOT/FIT: wskaż płaszczyznę dla łba albo wybierz cylindry strony łba, ESC, potem płaszczyznę."
            End If
        Catch
        End Try

        ' Fork mode changes only the prompt texts. The same picker method starts the pick in both
        ' cases.
        If miniToolBar IsNot Nothing AndAlso miniToolBar.ProjectionInsertForkModeRequested Then
            _picker.BeginPickProjectionInsertFirstFace("PRZELOT FIT WIDEŁKI: wskaż cylindry źródłowe")
        Else
            _picker.BeginPickProjectionInsertFirstFace("PRZELOT/FIT: płaszczyzna = łeb tutaj, cylinder = łeb po stronie istniejących otworów")
        End If

        miniToolBar.IsInputLocked = False
    End Sub

    ''' <summary>
    ''' Clears the first-pick state and highlights, and stops the target-after-cylinder timer
    ''' without disposing it. With clearPending False, _projectionInsertCylinderFirstPending
    ''' survives. The start time goes back to Date.MinValue and the guard is disarmed, so no later
    ''' cancel counts as quick.
    ''' </summary>
    Private Sub ClearProjectionInsertPrzelotFirstPickRuntime(Optional clearPending As Boolean = True)
        _projectionInsertCylinderFirstSources = Nothing
        _projectionInsertWaitingForTargetAfterCylinders = False

        If clearPending Then
            _projectionInsertCylinderFirstPending = Nothing
        End If

        Try
            If _projectionInsertCylinderFirstHighlight IsNot Nothing Then
                _projectionInsertCylinderFirstHighlight.Clear()
            End If
        Catch
        End Try
        _projectionInsertCylinderFirstHighlight = Nothing

        Try
            If _projectionInsertCylinderFirstEdgeHighlight IsNot Nothing Then
                _projectionInsertCylinderFirstEdgeHighlight.Clear()
            End If
        Catch
        End Try
        _projectionInsertCylinderFirstEdgeHighlight = Nothing

        Try
            If _projectionInsertTargetAfterCylinderTimer IsNot Nothing Then
                _projectionInsertTargetAfterCylinderTimer.Stop()
            End If
        Catch
        End Try
        _projectionInsertTargetAfterCylinderCancelGuardActive = False
        _projectionInsertTargetAfterCylinderStartedAt = Date.MinValue
    End Sub

#End Region

End Class
