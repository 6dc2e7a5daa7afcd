Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Threading

''' <summary>
''' Spinner nad oknem WPF (ROBO INSPECTOR, biblioteka, ROBOCLEANER): SpinnerWindow na osobnym wątku
''' STA. Zmiany wysłane przed gotowością okna są zapamiętane i wykonane po jego utworzeniu.
''' </summary>
Public Class SpinnerManager

    ''' <summary>
    ''' Each Start creates one run object, and only the spinner thread sets Dispatcher and Window,
    ''' together under gate. While Dispatcher is Nothing, changes go to Pending. Stop and RunSpinner
    ''' share the same object, so RunSpinner still sees Stopped after current has been replaced.
    ''' </summary>
    Private Class SpinnerRun
        Public Dispatcher As Dispatcher
        Public Window As SpinnerWindow
        Public Pending As New List(Of Action(Of SpinnerWindow))
        Public Stopped As Boolean
    End Class

    ''' <summary>
    ''' gate guards current and the Dispatcher, Pending and Stopped fields of every run, which both
    ''' the calling threads and the spinner thread read.
    ''' </summary>
    Private ReadOnly gate As New Object
    Private current As SpinnerRun

    ''' <summary>
    ''' Dispatcher wątku spinnera; Nothing, dopóki okno spinnera nie istnieje.
    ''' </summary>
    Public ReadOnly Property SpinnerDispatcher As Dispatcher
        Get
            SyncLock gate
                If current Is Nothing Then Return Nothing
                Return current.Dispatcher
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' ownerHwnd: właściciel okna spinnera; ownerWindow: okno, nad którym spinner jest wyśrodkowany
    ''' (Nothing = środek właściciela); startFrom: czas, od którego liczy zegar.
    ''' </summary>
    Public Sub Start(ownerHwnd As IntPtr, ownerWindow As Window, Optional startFrom As TimeSpan? = Nothing, Optional statusText As String = Nothing)
        ' The previous run is stopped first, and a fresh run object follows. Changes queued for
        ' the old run therefore never reach the new window.
        [Stop]()

        ' The bounds are read on the calling thread, which owns ownerWindow. They stay empty when
        ' that window is Nothing or hidden, and then no manual centring is done.
        Dim ownerBounds As Rect = Rect.Empty
        If ownerWindow IsNot Nothing AndAlso ownerWindow.IsVisible Then
            ownerBounds = New Rect(ownerWindow.Left, ownerWindow.Top, ownerWindow.ActualWidth, ownerWindow.ActualHeight)
        End If

        Dim run As New SpinnerRun()
        ' current is set before the thread starts, so updates sent right after Start are queued in
        ' Pending and not dropped.
        SyncLock gate
            current = run
        End SyncLock

        Dim spinnerThread As New System.Threading.Thread(Sub() RunSpinner(run, ownerHwnd, ownerBounds, startFrom, statusText)) With {.IsBackground = True}
        ' A WPF window needs an STA thread, and the background flag keeps this thread from holding
        ' the process open.
        spinnerThread.SetApartmentState(System.Threading.ApartmentState.STA)
        spinnerThread.Start()
    End Sub

    Public Sub [Stop]()
        Dim run As SpinnerRun
        SyncLock gate
            run = current
            current = Nothing
            If run Is Nothing Then Return
            run.Stopped = True
        End SyncLock
        ' A Dispatcher of Nothing means the window is not registered yet. RunSpinner then sees
        ' Stopped under gate and closes the window itself. Otherwise Close is posted, because the
        ' window belongs to the spinner thread.
        If run.Dispatcher IsNot Nothing Then
            run.Dispatcher.BeginInvoke(Sub() run.Window.Close())
        End If
    End Sub

    Public Sub UpdateStatus(statusText As String)
        OnSpinner(Sub(w) w.SetStatusText(statusText))
    End Sub

    Public Sub UpdateProgressIndeterminate(Optional stageIndex As Integer = 0, Optional stageCount As Integer = 0)
        OnSpinner(Sub(w) w.SetProgressIndeterminate(stageIndex, stageCount))
    End Sub

    Public Sub Update(statusText As String, value As Integer, Optional stageIndex As Integer = 0, Optional stageCount As Integer = 0)
        OnSpinner(Sub(w)
                      w.SetStatusText(statusText)
                      w.SetProgress(value, stageIndex, stageCount)
                  End Sub)
    End Sub

    ''' <summary>
    ''' This returns silently when no run exists and queues while the window is not ready. Otherwise
    ''' it posts the change asynchronously, so the caller never waits on the spinner thread.
    ''' </summary>
    Private Sub OnSpinner(change As Action(Of SpinnerWindow))
        Dim run As SpinnerRun
        SyncLock gate
            run = current
            If run Is Nothing Then Return
            If run.Dispatcher Is Nothing Then
                run.Pending.Add(change)
                Return
            End If
        End SyncLock
        run.Dispatcher.BeginInvoke(Sub() change(run.Window))
    End Sub

    Private Sub RunSpinner(run As SpinnerRun, ownerHwnd As IntPtr, ownerBounds As Rect, startFrom As TimeSpan?, statusText As String)
        Dim spinnerDispatcher As Dispatcher = Dispatcher.CurrentDispatcher
        ' Code on this thread that captures the synchronization context will post back to this
        ' thread's dispatcher.
        System.Threading.SynchronizationContext.SetSynchronizationContext(New DispatcherSynchronizationContext(spinnerDispatcher))
        Try
            Dim spinnerWin As New SpinnerWindow()
            If ownerHwnd <> IntPtr.Zero Then
                Dim interop As New WindowInteropHelper(spinnerWin)
                interop.Owner = ownerHwnd
                spinnerWin.WindowStartupLocation = WindowStartupLocation.CenterOwner
            End If
            If Not ownerBounds.IsEmpty Then
                ' Wyśrodkowanie nad oknem wywołującym, gdy znany jest już rozmiar spinnera.
                AddHandler spinnerWin.Loaded, Sub()
                                                  ' For example, with an owner at Left 100, Width 800
                                                  ' and a spinner ActualWidth of 200, Left becomes 100
                                                  ' + (800 − 200) / 2 = 400.
                                                  spinnerWin.Left = ownerBounds.Left + (ownerBounds.Width - spinnerWin.ActualWidth) / 2
                                                  spinnerWin.Top = ownerBounds.Top + (ownerBounds.Height - spinnerWin.ActualHeight) / 2
                                              End Sub
            End If
            ' Closing shuts the dispatcher down, which ends Dispatcher.Run and lets the thread
            ' exit. Background priority lets already queued work run first.
            AddHandler spinnerWin.Closed, Sub()
                                              spinnerWin.StopSpinner()
                                              spinnerDispatcher.BeginInvokeShutdown(DispatcherPriority.Background)
                                          End Sub

            spinnerWin.SetStatusText(statusText)
            If startFrom.HasValue Then
                spinnerWin.StartFrom(startFrom.Value)
            Else
                spinnerWin.ShowSpinner()
            End If
            spinnerWin.Show()

            Dim pending As List(Of Action(Of SpinnerWindow))
            SyncLock gate
                ' A Stop that came while the window was being built could not post Close, so the
                ' window is closed here.
                If run.Stopped Then
                    spinnerWin.Close()
                    Return
                End If
                run.Window = spinnerWin
                run.Dispatcher = spinnerDispatcher
                ' The queue is copied and cleared under the lock and replayed outside it. Later
                ' changes are posted and run only once Dispatcher.Run starts, so they follow the
                ' replayed ones.
                pending = New List(Of Action(Of SpinnerWindow))(run.Pending)
                run.Pending.Clear()
            End SyncLock
            For Each change In pending
                change(spinnerWin)
            Next

            Dispatcher.Run()
        Catch ex As Exception
            Debug.WriteLine("SpinnerManager: " & ex.ToString())
        End Try
    End Sub
End Class
