' Stand-in for Autodesk Inventor's API: the common base of its collections, 1-based as Inventor's are,
' enumerable, and looked up by name where the caller asks by name.
Namespace Inventor
    Public Class StubCollection
        Inherits StubObject
        Implements IEnumerable

        Protected ReadOnly Items As New List(Of Object)

        Public Sub New()
        End Sub

        Public Sub New(values As IEnumerable)
            If values IsNot Nothing Then
                For Each v As Object In values
                    Items.Add(v)
                Next
            End If
        End Sub

        Public Overridable ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>
        ''' A name that matches no item throws ArgumentException here, and an index out of range
        ''' throws ArgumentOutOfRangeException from the list, where Inventor's COM collections raise
        ''' a COMException for either.
        ''' </summary>
        Default Public Overridable ReadOnly Property Item(index As Object) As Object
            Get
                If TypeOf index Is String Then
                    For Each v As Object In Items
                        If MemberText(v, "Name") = CStr(index) OrElse MemberText(v, "InternalName") = CStr(index) OrElse MemberText(v, "DisplayName") = CStr(index) Then Return v
                    Next
                    Throw New ArgumentException("No item named " & CStr(index))
                End If
                Return Items(CInt(index) - 1)
            End Get
        End Property

        Public Overridable Function AddItem(value As Object) As Object
            Items.Add(value)
            Return value
        End Function

        Public Sub RemoveItem(value As Object)
            Items.Remove(value)
        End Sub

        Public Overridable Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function

        Private Shared Function MemberText(v As Object, member As String) As String
            Dim so = TryCast(v, StubObject)
            If so Is Nothing OrElse Not so.HasValue(member) Then
                Try
                    Return CStr(CallByName(v, member, CallType.Get))
                Catch
                    Return Nothing
                End Try
            End If
            Return CStr(so.GetValue(member))
        End Function
    End Class
End Namespace
