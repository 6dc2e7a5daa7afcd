''' <summary>
''' Chooses how a fast hole is executed from a connection kind: Clearance for PodSrube, PodSrubeFit,
''' Przelot and PrzelotFit, and Thread for every other kind. The two family overloads first turn the
''' family into a kind through RoboJoinConnectionResolver, then apply the same mapping.
''' </summary>
Public NotInheritable Class RoboHoleFastHoleExecutionModeResolver

    Private Sub New()
    End Sub

    Public Shared Function FromConnectionKind(kind As RoboJoinConnectionKind) As RoboHoleFastHoleExecutionMode
        Select Case kind
            Case RoboJoinConnectionKind.PodSrube,
                 RoboJoinConnectionKind.PodSrubeFit,
                 RoboJoinConnectionKind.Przelot,
                 RoboJoinConnectionKind.PrzelotFit
                Return RoboHoleFastHoleExecutionMode.Clearance

            Case Else
                Return RoboHoleFastHoleExecutionMode.Thread
        End Select
    End Function

    Public Shared Function FromFastenerFamily(family As RoboHoleFastenerFamily) As RoboHoleFastHoleExecutionMode
        ' Only the PodSrube family reaches Clearance here, because every other family resolves to
        ' Gwint and so to Thread.
        Return FromConnectionKind(RoboJoinConnectionResolver.FromFastenerFamily(family))
    End Function

    Public Shared Function FromLegacyFastenerFamily(fastenerFamily As String) As RoboHoleFastHoleExecutionMode
        Return FromConnectionKind(RoboJoinConnectionResolver.FromLegacyFastenerFamily(fastenerFamily))
    End Function

End Class
