' Runs a modal dialog that shows a category's path read-only and asks for a new name for it. The
' caller passes the path segments and current name to the constructor, calls ShowDialog, and reads
' NewName only when the result is True. Enter or OK goes through Accept, which validates the name
' and keeps the dialog open on failure. Escape or Cancel closes it with False.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class LibraryCategoryRenameDialog
    Inherits Window

    Public ReadOnly Property NewName As String
        Get
            ' A null text becomes an empty string. Trimming here means Accept and the caller check
            ' and receive the same value.
            Return If(txtNewName.Text, String.Empty).Trim()
        End Get
    End Property

    Public Sub New(currentPath As IEnumerable(Of String), currentName As String)
        InitializeComponent()

        Dim pathText As String = ""
        If currentPath IsNot Nothing Then
            ' Blank segments are dropped before joining, so {"A", "", "B"} shows as "A / B".
            pathText = String.Join(" / ", currentPath.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        End If
        ' Falls back to the current name when the path is null or every segment is blank.
        If String.IsNullOrWhiteSpace(pathText) Then pathText = currentName

        txtPath.Text = pathText
        txtNewName.Text = If(currentName, String.Empty).Trim()

        AddHandler btnOk.Click, AddressOf Ok_Click
        AddHandler btnCancel.Click, AddressOf Cancel_Click
        AddHandler txtNewName.KeyDown, AddressOf TxtNewName_KeyDown
        AddHandler Me.Loaded, AddressOf Dialog_Loaded
    End Sub

    Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs)
        txtNewName.Focus()
        ' Selecting the whole prefilled name lets the first keystroke replace it.
        txtNewName.SelectAll()
    End Sub

    Private Sub TxtNewName_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            Accept()
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Me.DialogResult = False
            Me.Close()
        End If
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        Accept()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub Accept()
        ' Clears any message left from an earlier failed attempt before validating again.
        txtValidation.Visibility = Visibility.Collapsed
        txtValidation.Text = ""

        Dim enteredName As String = NewName
        If String.IsNullOrWhiteSpace(enteredName) Then
            ShowValidation("Podaj nazwę kategorii.")
            Return
        End If

        ' Names containing a comma, semicolon or pipe are refused, so "A|B" keeps the dialog open
        ' with the message.
        If enteredName.Contains(",") OrElse enteredName.Contains(";") OrElse enteredName.Contains("|") Then
            ShowValidation("Nazwa kategorii nie może zawierać znaków: , ; |")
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
