''' <summary>
''' Holds a pair of BOM structure values, the old and new.
''' </summary>
Public Class BomChange
    Public Property OldBOM As String
    Public Property NewBOM As String
    Public Sub New(oldBom As String, newBom As String)
        Me.OldBOM = oldBom
        Me.NewBOM = newBom
    End Sub
End Class
