''' <summary>
''' Holds four settable values describing one target: a name, a parent path, a nesting level and a
''' file path.
''' </summary>
Public Class OccTarget
    Public Property OccName As String
    Public Property ParentPath As String
    Public Property Level As Integer
    Public Property FilePath As String
End Class
