''' <summary>
''' Resolves a connection kind from a fastener family value or from free text, and falls back to
''' Gwint whenever no rule matches. Only the PodSrube family has its own kind.
''' </summary>
Public NotInheritable Class RoboJoinConnectionResolver

    Private Sub New()
    End Sub

    Public Shared Function FromFastenerFamily(family As RoboHoleFastenerFamily) As RoboJoinConnectionKind
        Select Case family
            Case RoboHoleFastenerFamily.PodSrube
                Return RoboJoinConnectionKind.PodSrube
            Case Else
                Return RoboJoinConnectionKind.Gwint
        End Select
    End Function

    Public Shared Function FromLegacyFastenerFamily(fastenerFamily As String) As RoboJoinConnectionKind
        If String.IsNullOrWhiteSpace(fastenerFamily) Then
            Return RoboJoinConnectionKind.Gwint
        End If

        ' Trimming and invariant upper-casing let input such as " przelot_fit " match
        ' "PRZELOT_FIT"; spellings with and without diacritics are listed separately, because
        ' casing keeps them apart.
        Dim s As String = fastenerFamily.Trim().ToUpperInvariant()

        Select Case s
            Case "POD ŚRUBĘ", "POD SRUBE", "PODSRUBE", "POD_SRUBE"
                Return RoboJoinConnectionKind.PodSrube

            Case "GWINT"
                Return RoboJoinConnectionKind.Gwint

            Case "WKRET", "WKRĘT"
                Return RoboJoinConnectionKind.Wkret

            Case "PRZELOT"
                Return RoboJoinConnectionKind.Przelot

            Case "PRZELOT FIT", "PRZELOTFIT", "PRZELOT_FIT"
                Return RoboJoinConnectionKind.PrzelotFit

            ' No text maps to GwintFit or PodSrubeFit, and unknown text becomes Gwint without
            ' raising an error.
            Case Else
                Return RoboJoinConnectionKind.Gwint
        End Select
    End Function

End Class
