Public NotInheritable Class RoboHoleFastenerMeta
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only Gwint and PodSrube have Polish captions. Any other member falls back to its enum name,
    ''' so a newly added family still shows readable text.
    ''' </summary>
    Public Shared Function Caption(ByVal f As RoboHoleFastenerFamily) As String
        Select Case f
            Case RoboHoleFastenerFamily.Gwint : Return "GWINT"
            Case RoboHoleFastenerFamily.PodSrube : Return "POD ŚRUBĘ"
        End Select
        Return f.ToString()
    End Function
End Class

Public NotInheritable Class RoboHoleDowelModeMeta
    Private Sub New()
    End Sub

    Public Shared Function Caption(ByVal m As RoboHoleDowelMode) As String
        Select Case m
            Case RoboHoleDowelMode.LongSides : Return "DŁUŻSZE BOKI (2)"
            Case RoboHoleDowelMode.ShortSides : Return "KRÓTSZE BOKI (2)"
            Case RoboHoleDowelMode.AllSides : Return "WSZYSTKIE BOKI (4)"
            Case Else : Return m.ToString()
        End Select
    End Function
End Class
