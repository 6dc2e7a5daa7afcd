Imports System.Windows

''' <summary>
''' Asks for the name of a new library file. Prompt returns Nothing when cancelled.
''' </summary>
Public Class LibraryNameDialog
    Inherits Window

    ''' <summary>
    ''' Private, so the dialog is only shown through Prompt. Focus and select-all wait for Loaded,
    ''' so typing replaces the default name.
    ''' </summary>
    Private Sub New(defaultName As String)
        InitializeComponent()
        txtName.Text = If(defaultName, String.Empty)
        AddHandler btnOk.Click, AddressOf Ok_Click
        AddHandler Me.Loaded, Sub()
                                  txtName.Focus()
                                  txtName.SelectAll()
                              End Sub
    End Sub

    ''' <summary>
    ''' ShowDialog returns a Nullable(Of Boolean). Closing or cancelling gives something other than
    ''' True, and then Nothing is returned. The name is only trimmed, not otherwise changed.
    ''' </summary>
    Public Shared Function Prompt(owner As Window, defaultName As String) As String
        Dim dlg As New LibraryNameDialog(defaultName)
        If owner IsNot Nothing Then dlg.Owner = owner Else dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen
        If dlg.ShowDialog() <> True Then Return Nothing
        Return dlg.txtName.Text.Trim()
    End Function

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        ' Whitespace-only input is refused here, so the trimmed result of an accepted dialog is
        ' never empty.
        If String.IsNullOrWhiteSpace(txtName.Text) Then
            txtValidation.Text = "Podaj nazwę biblioteki."
            txtValidation.Visibility = Visibility.Visible
            Return
        End If
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
