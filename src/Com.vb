''' <summary>Dostęp do własności COM przez refleksję - używa się go, gdy
''' statyczne rzutowanie na interfejs Inventora sypie InvalidCastException.</summary>
Friend NotInheritable Class Com
    Private Sub New()
    End Sub

    ''' <summary>Własność COM przez binder; błąd/brak - Nothing, nie rzut.</summary>
    Public Shared Function LateGet(comObj As Object, prop As String) As Object
        ' Any failure, including a missing property, returns Nothing. Callers cannot tell that
        ' apart from a property whose value is Nothing.
        If comObj Is Nothing Then Return Nothing
        Try
            Return comObj.GetType().InvokeMember(prop,
                Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or
                Reflection.BindingFlags.GetProperty, Nothing, comObj, Nothing)
        Catch
            Return Nothing
        End Try
    End Function
End Class
