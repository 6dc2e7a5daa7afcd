' Decides whether a watermark is shown from three bound values: a text-mode flag, the current text
' and a selected index. It returns Visible only while nothing is selected and, in text mode, the
' text is also empty. Binding is one-way only, because ConvertBack throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class WatermarkVisibilityConverter
    Implements IMultiValueConverter

    Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim useText As Boolean = False
        Dim text As String = Nothing
        Dim selectedIndex As Integer = -1
        ' A null array, fewer than three values, or unset entries keep the defaults (no text mode,
        ' index -1), so the watermark shows. A non-numeric index fails TryParse, which sets it to
        ' 0 and hides the watermark.
        If values IsNot Nothing AndAlso values.Length >= 3 Then
            If TypeOf values(0) Is Boolean Then useText = CBool(values(0))
            If values(1) IsNot Nothing AndAlso Not Object.Equals(values(1), DependencyProperty.UnsetValue) Then text = values(1)?.ToString()
            If values(2) IsNot Nothing AndAlso Not Object.Equals(values(2), DependencyProperty.UnsetValue) Then Integer.TryParse(values(2).ToString(), selectedIndex)
        End If
        Dim visible As Boolean
        If useText Then
            ' Example: useText True, empty text and index -1 give Visible, while typed text or
            ' index 0 gives Collapsed.
            visible = String.IsNullOrEmpty(text) AndAlso selectedIndex = -1
        Else
            visible = selectedIndex = -1
        End If
        Return If(visible, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetTypes As Type(), parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
