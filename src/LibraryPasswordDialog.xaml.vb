Imports System.Windows

''' <summary>
''' Asks for the library's admin password. Both prompts return Nothing when cancelled.
''' </summary>
Public Class LibraryPasswordDialog
    Inherits Window

    ''' <summary>
    ''' Set once in the constructor. It decides whether OK also compares the repeat box.
    ''' </summary>
    Private ReadOnly _newPassword As Boolean

    Private Sub New(title As String, newPassword As Boolean)
        InitializeComponent()
        _newPassword = newPassword
        Me.Title = title

        ' Only a new password is typed twice.
        If Not newPassword Then
            txtRepeatPrompt.Visibility = Visibility.Collapsed
            pwdRepeat.Visibility = Visibility.Collapsed
        Else
            txtPrompt.Text = "Nowe hasło:"
        End If

        AddHandler btnOk.Click, AddressOf Ok_Click
        ' The caret starts in the first password box as soon as the window appears.
        AddHandler Me.Loaded, Sub() pwdFirst.Focus()
    End Sub

    Public Shared Function PromptPassword(owner As Window, title As String) As String
        Return Prompt(owner, title, False)
    End Function

    Public Shared Function PromptNewPassword(owner As Window, title As String) As String
        Return Prompt(owner, title, True)
    End Function

    ''' <summary>
    ''' The password is returned as typed, not trimmed, so leading and trailing spaces are part of
    ''' it.
    ''' </summary>
    Private Shared Function Prompt(owner As Window, title As String, newPassword As Boolean) As String
        Dim dlg As New LibraryPasswordDialog(title, newPassword)
        If owner IsNot Nothing Then dlg.Owner = owner Else dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen
        If dlg.ShowDialog() <> True Then Return Nothing
        Return dlg.pwdFirst.Password
    End Function

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        ' Hidden at the start of each click, so an old message disappears once the input is
        ' corrected.
        txtValidation.Visibility = Visibility.Collapsed

        ' Whitespace-only passwords are refused, although an accepted password keeps any spaces it
        ' has.
        If String.IsNullOrWhiteSpace(pwdFirst.Password) Then
            ShowValidation("Hasło nie może być puste.")
            Return
        End If

        ' The repeat box is compared only for a new password. When entering an existing password
        ' it is collapsed and ignored.
        If _newPassword AndAlso pwdFirst.Password <> pwdRepeat.Password Then
            ShowValidation("Hasła nie są identyczne.")
            Return
        End If

        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub ShowValidation(message As String)
        txtValidation.Text = message
        txtValidation.Visibility = Visibility.Visible
    End Sub
End Class
