' Shows a progress spinner window over an Inventor main window and feeds it status, progress,
' pause and finish requests from other threads. Public update methods change one shared UiState
' under a lock and bump its Version, while RunSpinner creates the window on its own dispatcher
' thread and polls a copy of that state every 100 ms to redraw, show, hide, centre or close it.
' ViewActivated keeps the target view handle current so the spinner stays centred on the active
' view, falling back to the owner window. Once a finish is requested, later updates are ignored.
Imports System.Windows.Threading
Imports System.Windows.Interop

Partial Public Class SpinnerManagerWithoutWPFWindow

    ''' <summary>
    ''' Guards every read and write of current and of the UiState it holds, since updates and
    ''' Inventor events arrive on other threads than the spinner's dispatcher.
    ''' </summary>
    Private ReadOnly gate As New Object
    ''' <summary>
    ''' Snapshot of what the spinner should display. ProgressMode is 0 (no bar change), 1
    ''' (percentage) or 2 (indeterminate), and Finish is 0 while running, 1 for a timed close with
    ''' an accent colour, or 2 for an immediate close.
    ''' </summary>
    Private Class UiState
        Public ViewHandle As IntPtr
        Public Status As String
        Public ProgressMode As Integer
        Public Progress As Integer
        Public Stage As Integer
        Public StageCount As Integer
        Public Paused As Boolean
        Public Finish As Integer
        Public Accent As System.Windows.Media.Color
        ''' <summary>
        ''' Incremented on every accepted change so the tick redraws only when something differs
        ''' from what it last applied.
        ''' </summary>
        Public Version As Long

        Public Function Copy() As UiState
            ' A shallow copy is enough because all fields are value types or immutable strings,
            ' letting the tick work on the copy outside the lock.
            Return CType(MemberwiseClone(), UiState)
        End Function
    End Class

    Private Class RunState
        Public OwnerHandle As IntPtr
        Public Ui As UiState = New UiState()
    End Class

    ''' <summary>
    ''' The active run, or Nothing when no spinner is running. RunSpinner keeps its own reference,
    ''' so setting this to Nothing does not stop the tick from reading that run's state.
    ''' </summary>
    Private current As RunState
    Private inventorEvents As Inventor.ApplicationEvents


    Private Sub ViewActivated(view As Inventor.View, timing As Inventor.EventTimingEnum, context As Inventor.NameValueMap, ByRef handling As Inventor.HandlingCodeEnum)
        ' Marked handled before the timing check, so the before-phase notification is also
        ' reported as handled.
        handling = Inventor.HandlingCodeEnum.kEventHandled
        If timing <> Inventor.EventTimingEnum.kAfter OrElse view Is Nothing Then Return

        Try
            ' Updates only ViewHandle without bumping Version, which works because the tick
            ' re-centres on ViewHandle every time rather than only on version changes.
            Dim c As IntPtr = New IntPtr(view.HWND)
            SyncLock gate
                If current IsNot Nothing Then current.Ui.ViewHandle = c
            End SyncLock
        Catch ex As Exception
            Debug.WriteLine("Spinner ViewActivated: " & ex.Message)
        End Try
    End Sub

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function IsWindow(hwnd As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function IsIconic(hwnd As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetClientRect(hwnd As IntPtr, ByRef r As RECT) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function ClientToScreen(hwnd As IntPtr, ByRef p As POINT) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hwnd As IntPtr, ByRef r As RECT) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hwnd As IntPtr, after As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Funnel for all normal updates: it drops the change when no run exists or a finish has been
    ''' requested, which keeps the final message and colour from being overwritten.
    ''' </summary>
    Private Sub ChangeState(change As Action(Of UiState))
        SyncLock gate
            If current Is Nothing OrElse current.Ui.Finish <> 0 Then Return
            change(current.Ui)
            current.Ui.Version += 1
        End SyncLock
    End Sub

    Public Sub UpdateStatus(newStatus As String)
        ChangeState(Sub(s) s.Status = newStatus)
    End Sub

    Public Sub UpdateProgress(value As Integer, Optional stageIndex As Integer = 0, Optional stageCount As Integer = 0)
        ChangeState(Sub(s)
                        s.ProgressMode = 1
                        ' Clamps to 0..100, so 150 becomes 100 and -5 becomes 0.
                        s.Progress = Math.Max(0, Math.Min(100, value))
                        s.Stage = stageIndex
                        s.StageCount = stageCount
                    End Sub)
    End Sub

    ''' <summary>
    ''' Keeps the previous Progress value and only switches the bar mode and stage numbers.
    ''' </summary>
    Public Sub UpdateProgressIndeterminate(Optional stageIndex As Integer = 0, Optional stageCount As Integer = 0)
        ChangeState(Sub(s)
                        s.ProgressMode = 2
                        s.Stage = stageIndex
                        s.StageCount = stageCount
                    End Sub)
    End Sub

    Public Sub Update(statusText As String, value As Integer, Optional stageIndex As Integer = 0, Optional stageCount As Integer = 0)
        ChangeState(Sub(s)
                        s.Status = statusText
                        s.ProgressMode = 1
                        s.Progress = Math.Max(0, Math.Min(100, value))
                        s.Stage = stageIndex
                        s.StageCount = stageCount
                    End Sub)
    End Sub

    Public Sub PauseSpinner()
        ChangeState(Sub(s) s.Paused = True)
    End Sub

    ''' <summary>
    ''' Passing Nothing resumes with the current status text unchanged.
    ''' </summary>
    Public Sub ResumeSpinner(Optional newStatus As String = Nothing)
        ChangeState(Sub(s)
                        s.Paused = False
                        If newStatus IsNot Nothing Then s.Status = newStatus
                    End Sub)
    End Sub

    ''' <summary>
    ''' Events are detached first so a late view activation cannot touch a run that is closing.
    ''' Setting Finish to 1 makes the tick apply the accent and close about 800 ms later, and blocks
    ''' further ChangeState calls.
    ''' </summary>
    Public Sub StopForInventor(color As System.Windows.Media.Color, message As String)
        DetachEvents()
        ChangeState(Sub(s)
                        s.Accent = color
                        s.Status = message
                        s.Paused = False
                        s.Finish = 1
                    End Sub)
    End Sub


    Public Sub StopImmediately()
        Try
            DetachEvents()
        Finally
            ' Bypasses ChangeState so it works even after StopForInventor. Finish 2 makes the
            ' run's next tick close the window, and clearing current stops new updates at once.
            SyncLock gate
                If current IsNot Nothing Then
                    current.Ui.Finish = 2
                    current = Nothing
                End If
            End SyncLock
        End Try
    End Sub

    Private Sub RunSpinner(run As RunState)
        ' Takes the calling thread's dispatcher, so this thread becomes the spinner's UI thread
        ' and is blocked in Dispatcher.Run until the window closes.
        Dim spinnerDispatcher As Dispatcher = Dispatcher.CurrentDispatcher
        System.Threading.SynchronizationContext.SetSynchronizationContext(New DispatcherSynchronizationContext(spinnerDispatcher))

        Dim spinnerWin As SpinnerWindow = Nothing
        Dim tickTimer As DispatcherTimer = Nothing
        Dim shutdownRequested As Boolean = False

        Try
            spinnerWin = New SpinnerWindow() With {
            .ShowActivated = False,
                .ShowInTaskbar = False,
                .Focusable = False
        }

            Dim interop As New WindowInteropHelper(spinnerWin)
            interop.Owner = run.OwnerHandle
            ' Creating the handle now lets CenterSpinner measure and move the window before it is
            ' first shown.
            Dim spinnerHandle As IntPtr = interop.EnsureHandle()

            ' Closing the window from any path ends the dispatcher loop, which lets Dispatcher.Run
            ' return and the Finally block clean up.
            AddHandler spinnerWin.Closed, Sub()
                                              shutdownRequested = True
                                              spinnerDispatcher.BeginInvokeShutdown(DispatcherPriority.Background)
                                          End Sub

            ' Starts at -1 so the first tick always applies the state, whose Version starts at 0.
            Dim lastVersion As Long = -1
            Dim finishWatch As Stopwatch = Nothing
            Dim positionTick As Action = Sub()
                                             Dim state As UiState
                                             SyncLock gate
                                                 state = run.Ui.Copy()
                                             End SyncLock

                                             ' Closes when an immediate stop was requested or the
                                             ' owner window no longer exists.
                                             If state.Finish = 2 OrElse Not IsWindow(run.OwnerHandle) Then
                                                 spinnerWin.Close()
                                                 Return
                                             End If

                                             If state.Version <> lastVersion Then
                                                 spinnerWin.SetStatusText(state.Status)
                                                 Select Case state.ProgressMode
                                                     Case 1
                                                         spinnerWin.SetProgress(state.Progress, state.Stage, state.StageCount)
                                                     Case 2
                                                         spinnerWin.SetProgressIndeterminate(state.Stage, state.StageCount)
                                                 End Select
                                                 ' The accent is applied only together with a redraw,
                                                 ' which always happens once after StopForInventor
                                                 ' because that change bumped Version.
                                                 If state.Finish = 1 Then spinnerWin.SetAccentColor(state.Accent)
                                                 lastVersion = state.Version
                                             End If

                                             If state.Finish = 1 Then
                                                 ' The stopwatch starts on the first tick that sees
                                                 ' Finish 1, so the closing message stays up at least
                                                 ' 800 ms, rounded up to the 100 ms tick.
                                                 If finishWatch Is Nothing Then finishWatch = Stopwatch.StartNew()
                                                 If finishWatch.ElapsedMilliseconds >= 800 Then
                                                     spinnerWin.Close()
                                                     Return
                                                 End If
                                             End If

                                             ' Hidden while paused or while the owner is
                                             ' minimised, and shown again without recreating the
                                             ' window.
                                             If state.Paused OrElse IsIconic(run.OwnerHandle) Then
                                                 If spinnerWin.IsVisible Then spinnerWin.Hide()
                                             Else
                                                 CenterSpinner(spinnerHandle, state.ViewHandle, run.OwnerHandle)
                                                 If Not spinnerWin.IsVisible Then
                                                     spinnerWin.Show()
                                                     ' Centred again after Show, in case showing changed
                                                     ' the window's size or position.
                                                     CenterSpinner(spinnerHandle, state.ViewHandle, run.OwnerHandle)
                                                 End If
                                             End If
                                         End Sub

            ' Runs one tick before the timer so the window starts positioned. If that tick closed
            ' it, the Closed handler has already set shutdownRequested and the run ends here.
            positionTick()
            If shutdownRequested Then Return
            spinnerWin.ShowSpinner()

            tickTimer = New DispatcherTimer(DispatcherPriority.Background, spinnerDispatcher) With {.Interval = TimeSpan.FromMilliseconds(100)}
            ' Any failure in a tick closes the window, which shuts down the dispatcher instead of
            ' repeating the error every 100 ms.
            AddHandler tickTimer.Tick, Sub(sender, e)
                                           Try
                                               positionTick()
                                           Catch ex As Exception
                                               Debug.WriteLine("Spinner tick: " & ex.Message)
                                               spinnerWin.Close()
                                           End Try
                                       End Sub
            tickTimer.Start()

            Dispatcher.Run()
        Catch ex As Exception
            Debug.WriteLine("Spinner: " & ex.ToString())
        Finally
            If tickTimer IsNot Nothing Then tickTimer.Stop()
            If spinnerWin IsNot Nothing Then
                Try
                    spinnerWin.StopSpinner()
                    ' Skips Close when the window already closed itself, because the Closed
                    ' handler set shutdownRequested.
                    If Not shutdownRequested Then spinnerWin.Close()
                Catch ex As Exception
                    Debug.WriteLine("Spinner close: " & ex.Message)
                End Try
            End If

            SyncLock gate
                ' Clears current only if it still refers to this run, so a newer run started
                ' meanwhile is left in place.
                If Object.ReferenceEquals(current, run) Then current = Nothing
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Gets the client size and its top-left corner in screen coordinates. It fails for a zero
    ''' handle, a destroyed window or an empty client area so the caller can fall back.
    ''' </summary>
    Private Shared Function TryClientArea(hwnd As IntPtr, ByRef area As RECT, ByRef origin As POINT) As Boolean
        If hwnd = IntPtr.Zero OrElse Not IsWindow(hwnd) Then Return False
        If Not GetClientRect(hwnd, area) Then Return False
        If area.Right <= area.Left OrElse area.Bottom <= area.Top Then Return False
        origin = New POINT()
        Return ClientToScreen(hwnd, origin)
    End Function
    Private Shared Sub CenterSpinner(spinnerHwnd As IntPtr, viewHwnd As IntPtr, ownerHwnd As IntPtr)
        Dim r As RECT, p As POINT
        ' Prefers the active view and falls back to the owner window. If neither gives a usable
        ' area, the spinner is left where it is.
        If Not TryClientArea(viewHwnd, r, p) Then
            If Not TryClientArea(ownerHwnd, r, p) Then Return
        End If

        Dim sp As RECT
        If Not GetWindowRect(spinnerHwnd, sp) Then Return

        ' For a client area of 800x600 at screen (100,50) and a 200x100 spinner, x = 100 +
        ' (800-200)\2 = 400 and y = 50 + (600-100)\2 = 300. Integer division rounds odd
        ' differences down.
        Dim x As Integer = p.X + (r.Right - r.Left - (sp.Right - sp.Left)) \ 2
        Dim y As Integer = p.Y + (r.Bottom - r.Top - (sp.Bottom - sp.Top)) \ 2

        ' Skips the move when within one pixel, so ticks do not reposition a window that is
        ' already centred.
        If Math.Abs(sp.Left - x) <= 1 AndAlso Math.Abs(sp.Top - y) <= 1 Then Return

        SetWindowPos(spinnerHwnd, IntPtr.Zero, x, y, 0, 0, &H15 Or &H200)
    End Sub

    ''' <summary>
    ''' Sequential layout matches the Win32 POINT and RECT structures that the user32 calls fill in
    ''' by reference.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure POINT
        Public X As Integer
        Public Y As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
End Class
