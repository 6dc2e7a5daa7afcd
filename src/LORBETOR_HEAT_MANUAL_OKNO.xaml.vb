' WPF dialog that collects a manual heat-treatment description as two texts, the treatment and the
' hardness, prefilled from the constructor. The OK handler trims both boxes into the public
' properties and closes with DialogResult True only when both are non-blank, so a caller should
' read Obróbka and Twardość only after a True result. The hardness box is restricted by the typing
' and paste handlers to digits, hyphens and spaces, both checked against the AllowedChars set.
Imports System.Windows
Imports System.Windows.Input

Public Class LORBETOR_HEAT_MANUAL_OKNO

    ' Proste właściwości – zachowane dla wygodnego odczytu atrybutów ręcznego opisu
    Public Property Obróbka As String
    Public Property Twardość As String


    ''' <summary>
    ''' Blank or whitespace-only arguments leave the boxes with whatever text the XAML gives them.
    ''' </summary>
    Public Sub New(initialObrobka As String,
               initialTwardosc As String)
        InitializeComponent()

        If Not String.IsNullOrWhiteSpace(initialObrobka) Then
            tbObrobka.Text = initialObrobka
        End If

        If Not String.IsNullOrWhiteSpace(initialTwardosc) Then
            tbTwardosc.Text = initialTwardosc
        End If

    End Sub


    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)

        ' The properties are assigned before validation, so after a failed check they still hold
        ' the trimmed, partly invalid values while the dialog stays open.
        Obróbka = tbObrobka.Text.Trim()
        Twardość = tbTwardosc.Text.Trim()

        If String.IsNullOrWhiteSpace(Obróbka) Then
            MessageBox.Show("Podaj rodzaj obróbki.",
                            "LORBETOR HEAT MANUAL",
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Return
        End If

        If String.IsNullOrWhiteSpace(Twardość) Then
            MessageBox.Show("Podaj twardość materiału.",
                            "LORBETOR HEAT MANUAL",
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Return
        End If

        DialogResult = True
        Close()
    End Sub


    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Shared by the typing and paste filters, so a range such as "45-50" or "45 - 50" can be
    ''' entered, while "45 HRC" cannot.
    ''' </summary>
    Private Const AllowedChars As String = "0123456789- "

    Private Sub tbTwardosc_PreviewTextInput(
    sender As Object,
    e As TextCompositionEventArgs
)

        If String.IsNullOrEmpty(e.Text) Then Exit Sub

        ' One disallowed character rejects the whole composed fragment, not just that character.
        For Each c As Char In e.Text
            If AllowedChars.Contains(c) = False Then
                e.Handled = True
                Exit Sub
            End If
        Next

    End Sub

    Private Sub tbTwardosc_PreviewKeyDown(
        sender As Object,
        e As KeyEventArgs
    )

        Select Case e.Key
            Case Key.Left, Key.Right, Key.Up, Key.Down,
             Key.Back, Key.Delete, Key.Home, Key.[End], Key.Tab
                e.Handled = False
        End Select

    End Sub
    Private Sub tbTwardosc_Pasting(
    sender As Object,
    e As DataObjectPastingEventArgs
)

        ' A paste with no text format, such as an image, is refused outright.
        If e.DataObject.GetDataPresent(DataFormats.Text) Then

            Dim pasted As String = CStr(e.DataObject.GetData(DataFormats.Text))

            If Not IsAllAllowed(pasted) Then
                e.CancelCommand()
            End If

        Else
            e.CancelCommand()
        End If

    End Sub
    Private Function IsAllAllowed(text As String) As Boolean

        ' Empty text counts as allowed, which lets an empty paste through.
        If String.IsNullOrEmpty(text) Then Return True

        For Each c As Char In text
            If AllowedChars.Contains(c) = False Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
