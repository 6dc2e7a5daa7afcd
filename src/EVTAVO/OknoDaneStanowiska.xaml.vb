' Shows the workstation's hardware ID and A360 ID and lets the user copy them or send them by
' e-mail. Both IDs are resolved once in the constructor and cached in fields. The copy and e-mail
' buttons both build their text through BuildMailBody, so the copied text and the mailed text are
' the same. Clipboard and mail failures are swallowed without a message, and OK closes the window
' with DialogResult True.
Imports System.Windows

Namespace EVTAVO
Public Class OknoDaneStanowiska

    Private ReadOnly _invApp As Inventor.Application
    Private ReadOnly _hwId As String
    Private ReadOnly _a360Id As String

    Public Sub New(app As Inventor.Application)
        InitializeComponent()
        _invApp = app

        LocalizationManager.ApplyLanguageFromSettings()

        _hwId = RoboLoginIdResolver.GetHwId()
        ' The A360 ID may come back blank, in which case the placeholder text is shown here and in
        ' the mail body.
        _a360Id = RoboLoginIdResolver.GetA360Id(_invApp)

        txtHw.Text = _hwId
        If String.IsNullOrWhiteSpace(_a360Id) Then
            txtA360.Text = "<brak>"
        Else
            txtA360.Text = _a360Id
        End If
    End Sub

    Private Function BuildMailBody() As String
        Dim body As String =
            "Dane stanowiska (do aktywacji):" & vbCrLf & vbCrLf &
            "HW ID:" & vbCrLf & _hwId & vbCrLf & vbCrLf &
            "A360 ID (Inventor 2023+):" & vbCrLf &
            If(String.IsNullOrWhiteSpace(_a360Id), "<brak>", _a360Id) & vbCrLf

        Return body
    End Function

    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs)
        Try
            Clipboard.SetText(BuildMailBody())
        Catch
            ' celowo ciche
        End Try
    End Sub

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' EscapeDataString percent-encodes spaces, line breaks, the dash and any '&', so the
            ' mailto query keeps its subject and body parameters separate.
            Dim subject As String = System.Uri.EscapeDataString("Nexora – dane stanowiska do aktywacji")
            Dim body As String = System.Uri.EscapeDataString(BuildMailBody())

            Dim mailto As String = "mailto:aktywacja@dostawca.example?subject=" & subject & "&body=" & body

            ' UseShellExecute is required because a mailto URI is not an executable; the shell
            ' passes it to the default mail handler.
            Dim psi As New ProcessStartInfo(mailto) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch
            ' celowo ciche
        End Try
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

End Class
End Namespace
