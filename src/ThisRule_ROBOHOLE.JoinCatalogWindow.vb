Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_CATALOG_WINDOW"

    ''' <summary>
    ''' Of the catalogue rows inside the length window, the one nearest the preferred length; on a
    ''' tie the first (shorter, lower row). Without a preferred length the shortest row.
    ''' </summary>
    Private Function SelectBestJoinCatalogMatchFromWindow(candidates As List(Of RoboJoinCatalogMatch), preferredLengthMm As Double) As RoboJoinCatalogMatch
        If candidates Is Nothing OrElse candidates.Count = 0 Then Return Nothing
        If preferredLengthMm <= 0.0 Then Return candidates(0)
        Dim best As RoboJoinCatalogMatch = Nothing
        Dim bestDelta = Double.MaxValue
        For Each candidate In candidates
            If candidate Is Nothing Then Continue For
            Dim delta = Math.Abs(candidate.LengthMm - preferredLengthMm)
            If delta < bestDelta Then
                bestDelta = delta
                best = candidate
            End If
        Next
        Return best
    End Function

#End Region

End Class
