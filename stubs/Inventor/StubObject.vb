' Stand-in for Autodesk Inventor's API: the common base of its objects.
' Each object keeps the values a caller or a test sets, by member name; a method answers what was set for it.
Namespace Inventor
    Public Class StubObject
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetValue(name As String, ParamArray keys As Object()) As Object
            Dim v As Object = Nothing
            _values.TryGetValue(name, v)
            If keys IsNot Nothing AndAlso keys.Length > 0 AndAlso keys(0) IsNot Nothing AndAlso v IsNot Nothing AndAlso Not TypeOf v Is String Then
                Return CallByName(v, "Item", CallType.Get, keys(0))
            End If
            Return v
        End Function

        Public Sub SetValue(name As String, value As Object)
            _values(name) = value
        End Sub

        Public Function HasValue(name As String) As Boolean
            Return _values.ContainsKey(name)
        End Function

        ' A collection set under the name answers an index or a name given with the call by its item.
        Protected Overridable Function Invoke(name As String, args As Object()) As Object
            Dim v As Object = GetValue(name)
            If TypeOf v Is Func(Of Object(), Object) Then Return DirectCast(v, Func(Of Object(), Object))(args)
            If args IsNot Nothing AndAlso args.Length = 1 AndAlso TypeOf v Is StubCollection Then Return DirectCast(v, StubCollection)(args(0))
            Return v
        End Function
    End Class
End Namespace
