Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "JOIN_SIZE_RULES"

    ''' <summary>
    ''' The counterbore depth for the selected catalogue row: its shoulder less the gap, so the
    ''' shoulder ends on the counterbore's floor (the required depth without a row), never less than
    ''' the minimum; the current depth when neither is known.
    ''' </summary>
    Private Function ResolveJoinSelectedCounterboreDepthMm(resolution As RoboJoinFittedPreResolutionResult) As Double
        If resolution Is Nothing Then Return 0.0
        Dim depth = If(resolution.SelectedMatch IsNot Nothing, Math.Round(resolution.SelectedMatch.LengthMm - resolution.GapMm, 3, MidpointRounding.AwayFromZero), resolution.RequiredCounterboreDepthMm)
        depth = Math.Max(depth, resolution.MinimumCounterboreDepthMm)
        If depth <= 0.0 Then depth = resolution.CurrentCounterboreDepthMm
        Return depth
    End Function

    ''' <summary>
    ''' The screw size of the through connection's resolved pairs (e.g. "M8x1.25"), else the one the
    ''' toolbar sets; "" without either.
    ''' </summary>
    Private Function ResolveJoinPrzelotRepresentativeScrewSizeText() As String
        Dim pairsText As String = ResolveJoinPrzelotRepresentativeThreadText()
        If Not String.IsNullOrWhiteSpace(pairsText) Then Return pairsText
        If miniToolBar Is Nothing Then Return ""
        Return If(miniToolBar.WzEffectiveScrewSizeText, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' The shortest usable thread length of the session's threaded holes of this diameter (all
    ''' of them for 0): the thread depth, else the hole depth; 0 when none.
    ''' </summary>
    Private Function ResolveJoinRepresentativeWkretUsableLengthMmFromSession(session As List(Of SessionHole), threadDiameterMm As Double) As Double
        If session Is Nothing Then Return 0.0
        Dim best = Double.MaxValue
        For Each h In session
            If h Is Nothing OrElse h.HoleKind <> RoboJoinHoleKind.Thread Then Continue For
            If threadDiameterMm > 0.0 Then
                Dim holeDiameterMm As Double = 0.0
                If Not TryParseJoinDiameterMm(h.ThreadDesignation, holeDiameterMm) OrElse Math.Abs(holeDiameterMm - threadDiameterMm) > 0.01 Then Continue For
            End If
            Dim usable = If(h.ThreadDepthMm > 0.0, h.ThreadDepthMm, h.AvailableHoleDepthMm)
            If usable > 0.0 AndAlso usable < best Then best = usable
        Next
        Return If(best = Double.MaxValue, 0.0, best)
    End Function

#End Region

#Region "PROJECTION_INSERT_PRZELOT_GUARD"

    ''' <summary>
    ''' PRZELOT / PRZELOT FIT picked plane first: the head goes on the picked plane, so the
    ''' cylinders picked next are the nut side and must not belong to a head recess.
    ''' </summary>
    Private Function IsProjectionInsertPlaneFirstPrzelotSourceCounterboreGuardActive() As Boolean
        Return IsProjectionInsertPrzelotLikeFirstPickMode() AndAlso Not HasProjectionInsertCylinderFirstPending()
    End Function

    ''' <summary>
    ''' The cylinder belongs to a hole with a head recess: a cone next to it (countersink) or a
    ''' floor leading to a wider coaxial cylinder (counterbore). seatName says which.
    ''' </summary>
    Private Function IsProjectionInsertPrzelotSourceCylinderWithHeadSeat(sourceFace As FaceProxy, targetFace As FaceProxy, ByRef seatName As String) As Boolean
        seatName = ""
        If sourceFace Is Nothing Then Return False
        Dim bore = TryCast(sourceFace.Geometry, Cylinder)
        If bore Is Nothing Then Return False
        Try
            For Each e As Edge In sourceFace.Edges
                For Each neighbour As Face In e.Faces
                    If AreSameNativeFaceSafe(neighbour, sourceFace) Then Continue For
                    If neighbour.SurfaceType = SurfaceTypeEnum.kConeSurface Then
                        seatName = "STOŻEK"
                        Return True
                    End If
                    If neighbour.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For
                    For Each floorEdge As Edge In neighbour.Edges
                        Dim ring = TryCast(floorEdge.Geometry, Circle)
                        If ring Is Nothing OrElse ring.Radius <= bore.Radius + 0.0001 Then Continue For
                        If bore.BasePoint.VectorTo(ring.Center).CrossProduct(bore.AxisVector.AsVector()).Length > 0.001 Then Continue For
                        For Each wall As Face In floorEdge.Faces
                            If wall.SurfaceType = SurfaceTypeEnum.kCylinderSurface AndAlso Not AreSameNativeFaceSafe(wall, neighbour) Then
                                seatName = "IMBUS"
                                Return True
                            End If
                        Next
                    Next
                Next
            Next
        Catch ex As Exception
            JoinLog("IsProjectionInsertPrzelotSourceCylinderWithHeadSeat | " & ex.Message)
        End Try
        Return False
    End Function

#End Region

End Class
