' Dialog for choosing opposed or aligned axes and an offset in millimetres, with a debounced live
' preview. Every radio or text change restarts a 250 ms DispatcherTimer. When the timer fires, the
' offset is parsed and, if valid, passed with the axis choice to the optional callback. The
' results are stored in fields only when OK is pressed with a parsable offset, and callers read
' them through AxesOpposed and OffsetMm. Invalid text gets a red border instead of a message box.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Threading

Namespace EVTAVO

Partial Public Class ROBO_INSERT_OKNO
    Inherits Window

    ''' <summary>
    ''' May be Nothing; it is invoked with the null-conditional operator.
    ''' </summary>
    Private ReadOnly _previewCb As Action(Of Boolean, Double)
    Private ReadOnly _timer As DispatcherTimer
    Private _axesOpposed As Boolean
    Private _offsetMm As Double

    ' Wyniki uzyskiwane po OK
    Public ReadOnly Property AxesOpposed As Boolean
        Get
            Return _axesOpposed
        End Get
    End Property

    Public ReadOnly Property OffsetMm As Double
        Get
            Return _offsetMm
        End Get
    End Property

    ' ---- Konstruktor ----
    ' Pełna wersja z callbackiem do live preview
    Public Sub New(Optional defaultAxesOpposed As Boolean = True,
                   Optional defaultOffsetMm As Double = 0.0,
                   Optional previewCallback As Action(Of Boolean, Double) = Nothing)
        InitializeComponent()

        _previewCb = previewCallback
        _axesOpposed = defaultAxesOpposed
        _offsetMm = defaultOffsetMm

        rbOpposed.IsChecked = _axesOpposed
        rbAligned.IsChecked = Not _axesOpposed
        ' Writes in the current culture, e.g. 2.5 may appear as "2,5"; TryParseOffset accepts the
        ' comma, so the value round-trips.
        tbOffset.Text = _offsetMm.ToString("0.###", CultureInfo.CurrentCulture)

        _timer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(250)}
        AddHandler _timer.Tick, AddressOf Timer_Tick
        ' Stopping the timer on close prevents a pending tick from running the preview after the
        ' window is gone.
        AddHandler Me.Closed, Sub() _timer.Stop()

        ' Po wczytaniu okna ustaw preview i focus
        AddHandler Me.Loaded,
            Sub()
                SchedulePreview()
                tbOffset.SelectAll()
                tbOffset.Focus()
            End Sub
    End Sub

    ' ---- Live change handlers ----
    Private Sub AnyChanged(sender As Object, e As RoutedEventArgs)
        SchedulePreview()
    End Sub

    Private Sub AnyChanged(sender As Object, e As Controls.TextChangedEventArgs)
        SchedulePreview()
    End Sub

    Private Sub SchedulePreview()
        ' The IsChecked and Text assignments above run before the timer exists, so any change
        ' handlers they raise must return here.
        If _timer Is Nothing Then Exit Sub
        ' Stop followed by Start restarts the interval, so typing "12.5" quickly gives one preview
        ' 250 ms after the last keystroke.
        _timer.Stop()
        _timer.Start()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        _timer.Stop()
        ApplyPreviewIfValid()
    End Sub

    Private Sub ApplyPreviewIfValid()
        Dim off As Double
        Dim opposed As Boolean = rbOpposed.IsChecked

        If Not TryParseOffset(tbOffset.Text, off) Then
            ' Nie spamujemy – podświetl pole na czerwono
            tbOffset.BorderBrush = Windows.Media.Brushes.IndianRed
            tbOffset.BorderThickness = New Thickness(2)
            Exit Sub
        Else
            ' ClearValue restores the style's own border rather than setting fixed values.
            tbOffset.ClearValue(Controls.Control.BorderBrushProperty)
            tbOffset.ClearValue(Controls.Control.BorderThicknessProperty)
        End If

        Try
            ' Exceptions from the callback are swallowed so a failed preview does not break the
            ' dialog.
            _previewCb?.Invoke(opposed, off)
        Catch
            ' celowo ciche – żeby nie przerywać kreślenia/preview przez UI
        End Try
    End Sub

    Private Function TryParseOffset(text As String, ByRef value As Double) As Boolean
        ' Empty or whitespace-only text counts as a valid offset of 0.
        Dim t = If(text, "").Trim()

        If t = "" Then
            value = 0.0
            Return True
        End If

        ' For example, "1 234,5" becomes "1234.5" and parses to 1234.5, while "1.234,5" becomes
        ' "1.234.5" and fails.
        t = t.Replace(" ", "")
        t = t.Replace(","c, "."c)

        ' NumberStyles.Float allows a sign, a decimal point and an exponent, but not thousands
        ' separators.
        Return Double.TryParse(t, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
    End Function

    ' ---- OK/Cancel ----
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        Dim off As Double
        Dim opposed As Boolean = rbOpposed.IsChecked

        If Not TryParseOffset(tbOffset.Text, off) Then
            ' jednoznaczny sygnał wizualny błędu (bez MessageBox)
            tbOffset.BorderBrush = Windows.Media.Brushes.IndianRed
            tbOffset.BorderThickness = New Thickness(2)
            Exit Sub
        End If

        ' The fields change only here, so Cancel leaves the constructor defaults in the
        ' properties.
        _axesOpposed = opposed
        _offsetMm = off
        ' Setting DialogResult on a modally shown window also closes it.
        DialogResult = True
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub
End Class

End Namespace
