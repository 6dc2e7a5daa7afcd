' Shows a WPF window that does not take focus when shown, with a spinning animation, a mm:ss
' elapsed counter, optional status text and a progress bar. ShowSpinner or StartFrom start the
' storyboard and a one-second timer, and each tick recomputes elapsed time from startTime.
' StopSpinner halts both. The progress and accent setters swallow any exception, while
' SetStatusText returns early if its elements are missing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Threading

Public Class SpinnerWindow
    Private rotation As Storyboard
    Private timer As Windows.Threading.DispatcherTimer
    Private startTime As DateTime

    Public Sub New()
        InitializeComponent()
        Me.ShowActivated = False
        Me.Focusable = False

        rotation = DirectCast(Me.Resources("Rotation"), Storyboard)
        ' Registering the name lets the storyboard, begun with this window as its container,
        ' resolve a target that refers to it by name.
        Me.RegisterName("rotateTransform", rotateTransform)

        timer = New Windows.Threading.DispatcherTimer()
        timer.Interval = TimeSpan.FromSeconds(1)
        AddHandler timer.Tick, AddressOf OnTimerTick
    End Sub

    Public Sub ShowSpinner()
        startTime = DateTime.Now
        ' Passing True makes the storyboard controllable, which the Stop(Me) call in StopSpinner
        ' relies on.
        rotation.Begin(Me, True)
        LBL_Timer.Text = "00:00"
        timer.Start()
    End Sub

    Public Sub StopSpinner()
        rotation.Stop(Me)
        timer.Stop()
    End Sub
    Public Sub StartFrom(start As TimeSpan)
        ' Back-dating startTime makes ticks continue from the given offset: a start of 1:30 shows
        ' 01:30, then 01:31 a second later.
        startTime = DateTime.Now - start
        rotation.Begin(Me, True)
        LBL_Timer.Text = $"{start.Minutes:D2}:{start.Seconds:D2}"
        timer.Start()
    End Sub

    Private Sub OnTimerTick(sender As Object, e As EventArgs)
        Dim elapsed = DateTime.Now - startTime
        ' Only the minutes and seconds components are shown, so hours drop out: 1h 2m 5s displays
        ' as 02:05.
        LBL_Timer.Text = $"{elapsed.Minutes:D2}:{elapsed.Seconds:D2}"
    End Sub
    Public Sub SetStatusText(Optional message As String = Nothing)
        If StatusBorder Is Nothing OrElse LBL_Status Is Nothing Then Return
        If String.IsNullOrWhiteSpace(message) Then
            StatusBorder.Visibility = Windows.Visibility.Collapsed
        Else
            LBL_Status.Text = message
            StatusBorder.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    Public Sub SetProgress(value As Integer, Optional stageIndex As Integer = 0, Optional stageCount As Integer = 0)
        ' Clamps into 0–100, so 150 shows as 100% and -5 as 0%.
        If value < 0 Then value = 0
        If value > 100 Then value = 100
        Try
            ProgressPanel.Visibility = Windows.Visibility.Visible
            ProgressBar_Main.IsIndeterminate = False
            ProgressBar_Main.Value = value
            ' The stage prefix appears only when both counts are positive: stage 2 of 5 at 40
            ' gives "2/5 · 40%".
            If stageIndex > 0 AndAlso stageCount > 0 Then
                LBL_Progress.Text = $"{stageIndex}/{stageCount} · {value}%"
            Else
                LBL_Progress.Text = value.ToString() & "%"
            End If
        Catch
        End Try
    End Sub

    Public Sub SetProgressIndeterminate(Optional stageIndex As Integer = 0, Optional stageCount As Integer = 0)
        Try
            ProgressPanel.Visibility = Windows.Visibility.Visible
            ProgressBar_Main.IsIndeterminate = True
            If stageIndex > 0 AndAlso stageCount > 0 Then
                LBL_Progress.Text = $"{stageIndex}/{stageCount}"
            Else
                LBL_Progress.Text = "..."
            End If
        Catch
        End Try
    End Sub
    Public Sub SetAccentColor(color As Color)
        Try
            Dim brush As New SolidColorBrush(color)

            ' Only Ellipse children are recolored, and all of them share one brush.
            For Each child As UIElement In MyFancySpinner.Children
                Dim ellipse = TryCast(child, Shapes.Ellipse)
                If ellipse IsNot Nothing Then
                    ellipse.Fill = brush
                End If
            Next
            LBL_Timer.Background = brush
            StatusBorder.Background = brush
            LBL_Status.Background = brush
            ProgressTextBorder.Background = brush
            ProgressBar_Main.Foreground = brush
        Catch
        End Try
    End Sub
End Class
