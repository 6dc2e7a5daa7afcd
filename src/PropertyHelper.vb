' Reads and writes properties in an Inventor PropertySet by name, silently swallowing every error.
' Each accessor first confirms the name exists with a case-insensitive scan, then reaches the
' property through Item by that name, and reads fall back to a caller-supplied default.
Imports Inventor

Public Module PropertyHelper

    ' Sprawdza, czy w PropertySet istnieje property o danej nazwie
    Public Function PropertyExists(props As PropertySet, propName As String) As Boolean
        Try
            ' Walks every property; any error while enumerating ends the scan with False.
            For Each prop As Inventor.Property In props
                If String.Equals(prop.Name, propName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch
        End Try
        Return False
    End Function

    ' Ustawia wartość property, jeśli istnieje – w przeciwnym wypadku tworzy nową
    Public Sub UstawPropertyBezpiecznie(propSet As Inventor.PropertySet, nazwa As String, wartosc As Object)
        Try
            ' An existing name is updated rather than added again; a failed update or add is
            ' ignored.
            If PropertyExists(propSet, nazwa) Then
                propSet.Item(nazwa).Value = wartosc
            Else
                ' Missing.Value leaves the optional property id argument unset.
                propSet.Add(wartosc, nazwa, Reflection.Missing.Value)
            End If
        Catch
        End Try
    End Sub

    ' Pobiera wartość property jako string, z wartością domyślną
    Public Function PobierzPropertyBezpiecznie(props As PropertySet, nazwa As String, Optional domyslnaWartosc As String = "") As String
        Try
            If PropertyExists(props, nazwa) Then
                Dim value = props.Item(nazwa).Value
                ' A property holding Nothing falls through to the default.
                If value IsNot Nothing Then Return value.ToString()
            End If
        Catch
        End Try
        Return domyslnaWartosc
    End Function

    ' Pobiera wartość property jako Boolean, z wartością domyślną
    Public Function PobierzBooleanPropertyBezpiecznie(props As PropertySet, nazwa As String, Optional domyslnaWartosc As Boolean = False) As Boolean
        Try
            If PropertyExists(props, nazwa) Then
                Dim value = props.Item(nazwa).Value
                If value IsNot Nothing Then
                    ' Only the text "true" in any case gives True: "TRUE" returns True, while
                    ' "yes" or "1" return False, not the default.
                    Return String.Equals(value.ToString(), "true", StringComparison.OrdinalIgnoreCase)
                End If
            End If
        Catch
        End Try
        Return domyslnaWartosc
    End Function

End Module
