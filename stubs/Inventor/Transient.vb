' Stand-in for Autodesk Inventor's API: transient objects (name-value maps, object collections,
' colours, translation settings), written from the add-in's calls.
Namespace Inventor

    Partial Public Class TransientObjects
        Public Function CreateNameValueMap() As NameValueMap
            Return New NameValueMap()
        End Function

        Public Function CreateObjectCollection(Optional fromVariant As Object = Nothing) As ObjectCollection
            Return New ObjectCollection(TryCast(fromVariant, IEnumerable))
        End Function

        Public Function CreateFaceCollection(Optional fromVariant As Object = Nothing) As FaceCollection
            Return New FaceCollection(TryCast(fromVariant, IEnumerable))
        End Function

        Public Function CreateEdgeCollection(Optional fromVariant As Object = Nothing) As EdgeCollection
            Return New EdgeCollection(TryCast(fromVariant, IEnumerable))
        End Function

        Public Function CreateColor(red As Integer, green As Integer, blue As Integer, Optional opacity As Double = 1.0) As Color
            Return New Color() With {.Red = red, .Green = green, .Blue = blue, .Opacity = opacity}
        End Function

        Public Function CreateTranslationContext() As TranslationContext
            Return New TranslationContext()
        End Function

        Public Function CreateDataMedium() As DataMedium
            Return New DataMedium()
        End Function

        Public Function CreateCamera() As Camera
            Return New Camera()
        End Function
    End Class

    ' Names in the order added; Value by name reads Nothing for a name not there and adds one on write.
    Partial Public Class NameValueMap
        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _values As New List(Of Object)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _names.Count
            End Get
        End Property

        Public Sub Add(name As String, value As Object)
            _names.Add(name) : _values.Add(value)
        End Sub

        Public Property Value(name As String) As Object
            Get
                Dim i = _names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                Return If(i < 0, Nothing, _values(i))
            End Get
            Set(v As Object)
                Dim i = _names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Add(name, v) Else _values(i) = v
            End Set
        End Property

        ' By 1-based index or by name.
        Default Public Overrides ReadOnly Property Item(index As Object) As Object
            Get
                If TypeOf index Is String Then Return Value(CStr(index))
                ' An index out of range throws ArgumentOutOfRangeException here rather than the
                ' COMException Inventor raises.
                Return _values(CInt(index) - 1)
            End Get
        End Property

        Public ReadOnly Property Name(index As Integer) As String
            Get
                Return _names(index - 1)
            End Get
        End Property

        Public Sub Remove(index As Object)
            Dim i = If(TypeOf index Is String, _names.FindIndex(Function(n) String.Equals(n, CStr(index), StringComparison.OrdinalIgnoreCase)), CInt(index) - 1)
            If i < 0 Then Return
            _names.RemoveAt(i) : _values.RemoveAt(i)
        End Sub

        Public Sub Clear()
            _names.Clear() : _values.Clear()
        End Sub
    End Class

    Partial Public Class ObjectCollection
        Friend Sub New()
        End Sub

        Friend Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub

        Public Sub Add(value As Object)
            Items.Add(value)
        End Sub

        Public Sub Remove(index As Integer)
            ' An index out of range throws ArgumentOutOfRangeException here rather than the
            ' COMException Inventor raises.
            Items.RemoveAt(index - 1)
        End Sub

        Public Sub RemoveByObject(value As Object)
            Items.Remove(value)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Partial Public Class FaceCollection
        Friend Sub New()
        End Sub

        Friend Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub

        Public Sub Add(face As Object)
            Items.Add(face)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Public Class EdgeCollection
        Inherits StubCollection

        Friend Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub

        Public Sub Add(edge As Object)
            Items.Add(edge)
        End Sub
    End Class

    Partial Public Class Color
        Public Property Red As Integer
        Public Property Green As Integer
        Public Property Blue As Integer
        Public Property Opacity As Double = 1.0
    End Class

    Partial Public Class TranslationContext
        Public Property Type As IOMechanismEnum
    End Class

    Partial Public Class DataMedium
        Public Property FileName As String = ""
    End Class
End Namespace
