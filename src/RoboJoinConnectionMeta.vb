''' <summary>
''' Gives the fixed display caption for each join connection kind, one Select branch per known
''' value.
''' </summary>
Public NotInheritable Class RoboJoinConnectionMeta

    Private Sub New()
    End Sub

    Public Shared Function Caption(k As RoboJoinConnectionKind) As String
        Select Case k
            Case RoboJoinConnectionKind.Gwint
                Return "GWINT"
            Case RoboJoinConnectionKind.PodSrube
                Return "POD ŚRUBĘ"
            Case RoboJoinConnectionKind.GwintFit
                Return "GWINT FIT"
            Case RoboJoinConnectionKind.PodSrubeFit
                Return "POD ŚRUBĘ FIT"
            Case RoboJoinConnectionKind.Wkret
                Return "WKRĘT"
            Case RoboJoinConnectionKind.Przelot
                Return "PRZELOT"
            Case RoboJoinConnectionKind.PrzelotFit
                Return "PRZELOT FIT"
            ' A kind without its own branch falls back to its enum member name, so it still shows
            ' readable text instead of an empty caption.
            Case Else
                Return k.ToString()
        End Select
    End Function

End Class
