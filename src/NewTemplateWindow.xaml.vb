' A WPF dialog that builds a dimension text template from a prefix, a suffix and an optional
' tolerance chosen in cbTolType. Every edit goes through UpdatePreview. It composes the template
' around the "<DimensionValue/>" placeholder, shows a sample with 25.00 in its place, and stores
' the template in FormattedResult. The TextChanged handlers re-run regex checks that enable each
' tolerance panel's preview button. BtnSave_Click checks the chosen tolerance again, writes
' normalized values to TolUpper/TolLower and closes with DialogResult True, so the caller reads
' these public fields after ShowDialog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Text.RegularExpressions
Imports System.Globalization

Partial Public Class DimTemplateBuilder
    ''' <summary>
    ''' Keeps the "&lt;DimensionValue/&gt;" placeholder rather than the 25.00 sample, so the caller
    ''' can put in the real dimension value.
    ''' </summary>
    Public FormattedResult As String = ""
    Public ToleranceType As String = ""
    ''' <summary>
    ''' TolUpper and TolLower are set only by BtnSave_Click. They stay empty if the dialog is
    ''' cancelled.
    ''' </summary>
    Public TolUpper As String = ""
    Public TolLower As String = ""

    ''' <summary>
    ''' Selects the first tolerance type, builds the first preview and runs all three validators, so
    ''' the preview buttons match the starting text before any typing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        cbTolType.SelectedIndex = 0 ' Domyślnie "Brak"
        UpdatePreview()
        ValidateDeviationInputs()
        ValidateFitInputs()
        ValidateSymInput()
    End Sub

    Private Sub UpdatePreview()
        ' Takes the type from the selected ComboBoxItem's Content, so the Case labels below must
        ' match the item texts exactly.
        ToleranceType = CType(cbTolType.SelectedItem, ComboBoxItem).Content.ToString()
        Dim preview As String = "<DimensionValue/>"
        Dim prefix As String = txtPrefix.Text
        Dim suffix As String = txtSuffix.Text
        If Not String.IsNullOrWhiteSpace(prefix) Then preview = prefix & preview
        If Not String.IsNullOrWhiteSpace(suffix) Then preview &= suffix
        Select Case ToleranceType
            Case "Odchyłki"
                ' The deviation suffix is added only when both fields are valid. For example,
                ' "+0,1" and "-0,05" make "<DimensionValue/> +0,1/-0,05".
                If IsValidDeviation(txtDevPlus.Text) AndAlso IsValidDeviation(txtDevMinus.Text) Then
                    preview &= $" {txtDevPlus.Text}/{txtDevMinus.Text}"
                End If
            Case "Pasowanie"
                ' Shows the upper fit if it is filled, otherwise the lower one. The text goes in
                ' as typed, untrimmed.
                If Not String.IsNullOrEmpty(txtFitUpper.Text) Then
                    preview &= " " & txtFitUpper.Text
                ElseIf Not String.IsNullOrEmpty(txtFitLower.Text) Then
                    preview &= " " & txtFitLower.Text
                End If
            Case "Symetria"
                If IsValidSym(txtSymValue.Text) Then
                    preview &= $" ±{txtSymValue.Text}"
                End If
        End Select
        ' A prefix "Ø" with symmetry "0,1" shows "Ø25.00 ±0,1", while FormattedResult keeps
        ' "Ø<DimensionValue/> ±0,1".
        txtPreview.Text = preview.Replace("<DimensionValue/>", "25.00")
        ' Synchronizuj FormattedResult
        FormattedResult = preview
    End Sub
    Private Sub AddPrefix_Click(sender As Object, e As RoutedEventArgs)
        UpdatePreview()
    End Sub

    Private Sub AddSuffix_Click(sender As Object, e As RoutedEventArgs)
        UpdatePreview()
    End Sub

    Private Sub AddTolerance_Click(sender As Object, e As RoutedEventArgs)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Collapses every panel first, so at most one stays visible. "Brak" matches no case and leaves
    ''' all three hidden.
    ''' </summary>
    Private Sub TolType_Changed(sender As Object, e As SelectionChangedEventArgs)
        tolDeviationPanel.Visibility = Visibility.Collapsed
        tolFitPanel.Visibility = Visibility.Collapsed
        tolSymPanel.Visibility = Visibility.Collapsed

        Select Case CType(cbTolType.SelectedItem, ComboBoxItem).Content.ToString()
            Case "Odchyłki"
                tolDeviationPanel.Visibility = Visibility.Visible
            Case "Pasowanie"
                tolFitPanel.Visibility = Visibility.Visible
            Case "Symetria"
                tolSymPanel.Visibility = Visibility.Visible
        End Select
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Validates the tolerance and fills TolUpper/TolLower. The template is rebuilt from the current
    ''' fields by UpdatePreview.
    ''' </summary>
    Private Sub BtnSave_Click(sender As Object, e As RoutedEventArgs)
        Try
            ToleranceType = CType(cbTolType.SelectedItem, ComboBoxItem).Content.ToString()
            Select Case ToleranceType
                Case "Odchyłki"
                    If Not IsValidDeviation(txtDevPlus.Text) OrElse Not IsValidDeviation(txtDevMinus.Text) Then
                        MessageBox.Show("Podaj poprawny format odchyłek: 0,xxx", "Błąd", MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return
                    End If
                    ' Commas become dots so the invariant-culture parse accepts either separator.
                    ' "0.###" then trims trailing zeros: "+0,100" becomes 0.1 and is stored as
                    ' "0.1", and "-0,05" is stored as "-0.05".
                    Dim plusValue As Double = Double.Parse(txtDevPlus.Text.Replace(",", "."), CultureInfo.InvariantCulture)
                    Dim minusValue As Double = Double.Parse(txtDevMinus.Text.Replace(",", "."), CultureInfo.InvariantCulture)
                    TolUpper = plusValue.ToString("0.###", CultureInfo.InvariantCulture)
                    TolLower = minusValue.ToString("0.###", CultureInfo.InvariantCulture)
                Case "Pasowanie"
                    Dim upperTol = txtFitUpper.Text.Trim()
                    Dim lowerTol = txtFitLower.Text.Trim()
                    ' Filling both fit fields is rejected. Leaving both empty is accepted and
                    ' clears both tolerances.
                    If Not String.IsNullOrEmpty(upperTol) AndAlso Not String.IsNullOrEmpty(lowerTol) Then
                        MessageBox.Show("Wypełnij tylko jedno pole pasowania (górne lub dolne)", "Błąd", MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return
                    End If
                    If Not String.IsNullOrEmpty(upperTol) Then
                        If Not IsValidFit(upperTol) Then
                            MessageBox.Show("Niepoprawny format pasowania. Wymagany: litery + cyfry (np. H7)", "Błąd", MessageBoxButton.OK, MessageBoxImage.Warning)
                            Return
                        End If
                        TolUpper = upperTol
                        TolLower = ""
                    ElseIf Not String.IsNullOrEmpty(lowerTol) Then
                        If Not IsValidFit(lowerTol) Then
                            MessageBox.Show("Niepoprawny format pasowania. Wymagany: litery + cyfry (np. H7)", "Błąd", MessageBoxButton.OK, MessageBoxImage.Warning)
                            Return
                        End If
                        TolUpper = ""
                        TolLower = lowerTol
                    Else
                        TolUpper = ""
                        TolLower = ""
                    End If
                Case "Symetria"
                    If Not IsValidSym(txtSymValue.Text) Then
                        MessageBox.Show("Podaj poprawny format symetrii: 0,xxx", "Błąd", MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return
                    End If
                    ' "0,125" parses to 0.125 and is stored as "0.125".
                    Dim symValue As Double = Double.Parse(txtSymValue.Text.Replace(",", "."), CultureInfo.InvariantCulture)
                    TolUpper = symValue.ToString("0.###", CultureInfo.InvariantCulture)
                    TolLower = "" ' Symetria nie używa TolLower
                Case "Brak"
                    TolUpper = ""
                    TolLower = ""
            End Select
            ' Rebuilds FormattedResult from the current fields before closing, so it matches what
            ' the caller reads.
            UpdatePreview()
            DialogResult = True
            Close()
        Catch ex As Exception
            MessageBox.Show($"Błąd: {ex.Message}", "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Function IsValidDeviation(value As String) As Boolean
        ' A sign, a zero, a dot or comma, then one to three digits. "+0,1" passes, while "0,1" (no
        ' sign) and "+1,0" fail.
        Return Regex.IsMatch(value, "^[+-]0[.,]\d{1,3}$")
    End Function

    ''' <summary>
    ''' One or two letters then one or two digits. "H7" and "js9" pass, while "H" or "ABC7" fail.
    ''' </summary>
    Private Function IsValidFit(value As String) As Boolean
        ' Sprawdza format: litery + cyfry (np. H7, js9)
        Return Regex.IsMatch(value, "^[A-Za-z]{1,2}\d{1,2}$")
    End Function

    ''' <summary>
    ''' Both deviation fields must pass, or btnDevPreview stays disabled.
    ''' </summary>
    Private Sub ValidateDeviationInputs()
        Dim isValid As Boolean = IsValidDeviation(txtDevPlus.Text) AndAlso IsValidDeviation(txtDevMinus.Text)
        btnDevPreview.IsEnabled = isValid
    End Sub

    Private Sub ValidateFitInputs()
        Dim upperTol = txtFitUpper.Text.Trim()
        Dim lowerTol = txtFitLower.Text.Trim()
        Dim isValid As Boolean = False

        ' W wariancie "Pasowanie" tylko jedno pole musi być wypełnione (górne lub dolne)
        If (Not String.IsNullOrEmpty(upperTol) AndAlso IsValidFit(upperTol) AndAlso String.IsNullOrEmpty(lowerTol)) OrElse
           (Not String.IsNullOrEmpty(lowerTol) AndAlso IsValidFit(lowerTol) AndAlso String.IsNullOrEmpty(upperTol)) Then
            isValid = True
        End If

        btnFitPreview.IsEnabled = isValid
    End Sub

    ''' <summary>
    ''' One handler serves both deviation boxes because validity depends on the pair.
    ''' </summary>
    Private Sub txtDevPlus_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDevPlus.TextChanged, txtDevMinus.TextChanged
        ValidateDeviationInputs()
    End Sub

    ''' <summary>
    ''' Shared by both fit boxes, since a change in either one can alter the one-field-only rule.
    ''' </summary>
    Private Sub txtFitUpper_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFitUpper.TextChanged, txtFitLower.TextChanged
        ValidateFitInputs()
    End Sub

    Private Function IsValidSym(value As String) As Boolean
        ' Sprawdza format: 0,xxx 
        Return Regex.IsMatch(value, "^0[.,]\d{1,3}$")
    End Function

    Private Sub ValidateSymInput()
        Dim isValid As Boolean = IsValidSym(txtSymValue.Text)
        btnSymPreview.IsEnabled = isValid
    End Sub

    ''' <summary>
    ''' Re-checks the value on every keystroke so btnSymPreview's state follows the text.
    ''' </summary>
    Private Sub txtSymValue_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSymValue.TextChanged
        ValidateSymInput()
    End Sub
End Class
