' Turns a Boolean binding value into WPF Visibility. True gives Visible, while False, null or any
' non-Boolean gives Collapsed. ConvertBack yields True only for Visible, so Hidden and Collapsed
' both map back to False; parameter and culture are ignored.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BoolToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean AndAlso CBool(value) Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is Visibility Then
            Return DirectCast(value, Visibility) = Visibility.Visible
        Else
            Return False
        End If
    End Function
End Class
