' Runs a modal dialog that collects a URL, a title, a description and up to three tags for a
' library entry. The constructor fills each tag combo box with suggestions taken from the matching
' tag position of the existing items. OK closes with True only after the URL passes the checks.
' The caller then reads the trimmed values through the properties. Escape in any of the three text
' boxes, or Cancel, closes with False.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class LibraryUrlDialog
    Inherits Window

    Public ReadOnly Property Url As String
        Get
            Return If(txtUrl.Text, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property UrlTitle As String
        Get
            Return If(txtTitle.Text, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property DescriptionText As String
        Get
            Return If(txtDescription.Text, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property Tags As List(Of String)
        Get
            ' Builds a new list on every read from the three combo texts. For example, " net ",
            ' "NET" and "" yield ["NET"].
            Dim result As New List(Of String)

            AddTag(result, cboTag1.Text)
            AddTag(result, cboTag2.Text)
            AddTag(result, cboTag3.Text)

            Return result
        End Get
    End Property

    Public Sub New(existingItems As IEnumerable(Of LibraryItem))
        InitializeComponent()

        FillTagCombos(existingItems)

        AddHandler btnOk.Click, AddressOf Ok_Click
        AddHandler btnCancel.Click, AddressOf Cancel_Click
        ' Escape is wired only to the text boxes, not to the tag combo boxes.
        AddHandler txtUrl.KeyDown, AddressOf TextBox_KeyDown
        AddHandler txtTitle.KeyDown, AddressOf TextBox_KeyDown
        AddHandler txtDescription.KeyDown, AddressOf TextBox_KeyDown
        AddHandler Me.Loaded, AddressOf Dialog_Loaded
    End Sub

    Private Sub Dialog_Loaded(sender As Object, e As RoutedEventArgs)
        txtUrl.Focus()
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            e.Handled = True
            Me.DialogResult = False
            Me.Close()
        End If
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        ' The blank check comes first so an empty field gets its own message rather than the
        ' invalid-URL one.
        If String.IsNullOrWhiteSpace(Url) Then
            MessageBox.Show("Podaj adres URL.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Only absolute URIs pass, so a host name without a scheme is refused.
        If Not Uri.IsWellFormedUriString(Url, UriKind.Absolute) Then
            MessageBox.Show("Adres URL jest nieprawidłowy.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub FillTagCombos(existingItems As IEnumerable(Of LibraryItem))
        ' Case-insensitive sets keep the first spelling seen, so "net" and "NET" appear once.
        Dim tag1Values As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim tag2Values As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim tag3Values As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If existingItems IsNot Nothing Then
            For Each item As LibraryItem In existingItems
                ' Null items and items without a tag list add no suggestions.
                If item Is Nothing OrElse item.Tags Is Nothing Then Continue For

                ' Suggestions follow position: the first tag of each item feeds the first combo,
                ' the second feeds the second, and the third feeds the third.
                If item.Tags.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(item.Tags(0)) Then
                    tag1Values.Add(item.Tags(0))
                End If

                If item.Tags.Count > 1 AndAlso Not String.IsNullOrWhiteSpace(item.Tags(1)) Then
                    tag2Values.Add(item.Tags(1))
                End If

                If item.Tags.Count > 2 AndAlso Not String.IsNullOrWhiteSpace(item.Tags(2)) Then
                    tag3Values.Add(item.Tags(2))
                End If
            Next
        End If

        ' Each combo gets a sorted snapshot list of its distinct values.
        cboTag1.ItemsSource = tag1Values.OrderBy(Function(x) x).ToList()
        cboTag2.ItemsSource = tag2Values.OrderBy(Function(x) x).ToList()
        cboTag3.ItemsSource = tag3Values.OrderBy(Function(x) x).ToList()
    End Sub

    Private Sub AddTag(result As List(Of String), value As String)
        ' Stored tags are upper-cased, even though the suggestions show their original spelling.
        Dim normalized As String = If(value, String.Empty).Trim().ToUpperInvariant()

        If String.IsNullOrWhiteSpace(normalized) Then Return
        ' A tag repeated in a later combo is skipped, so the earliest position wins.
        If result.Any(Function(x) String.Equals(x, normalized, StringComparison.OrdinalIgnoreCase)) Then Return

        result.Add(normalized)
    End Sub
End Class
