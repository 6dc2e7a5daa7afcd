''' <summary>
''' Wraps a LibraryItem as a selectable row, reading its display values once in the constructor and
''' keeping the item itself for later use.
''' </summary>
Public Class LibraryTransferItemRow
    Public Property IsSelected As Boolean
    Public Property ModelPath As String
    Public Property FileName As String
    Public Property Type As String
    Public Property VisibilityText As String
    Public Property Description As String
    Public Property Item As LibraryItem ' Referencja do oryginału

    Public Sub New(item As LibraryItem)
        Me.Item = item
        Me.ModelPath = item.ModelPath
        Me.FileName = item.FileNameNoExt
        Me.Type = item.Type
        ' True IsVisible yields "JAWNY" and false yields "UKRYTY"; the label is fixed here.
        Me.VisibilityText = If(item.IsVisible, "JAWNY", "UKRYTY")
        Me.Description = item.Description
    End Sub
End Class
