Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "PICK_AND_REFERENCE_HELPERS"

    ''' <summary>
    ''' WSTAW NORMALIA: starts the placement pick unless one runs, keeping the mounts of the current
    ''' insert session.
    ''' </summary>
    Private Sub EnsureManualInsertPickerStarted()
        If _picker IsNot Nothing AndAlso _picker.IsActive Then Exit Sub
        BeginManualInsertPlacementPick(_manualInsertSession Is Nothing)
    End Sub

    ''' <summary>
    ''' The same edge taken again through its occurrence, so it refers to the model as it is now;
    ''' Nothing when that fails.
    ''' </summary>
    Private Function ReacquireLiveOccurrenceCircularEdge(edge As EdgeProxy) As EdgeProxy
        If edge Is Nothing Then Return Nothing
        Try
            Dim occ As ComponentOccurrence = edge.ContainingOccurrence
            If occ Is Nothing Then Return edge
            Dim live As Object = Nothing
            occ.CreateGeometryProxy(edge.NativeObject, live)
            Return TryCast(live, EdgeProxy)
        Catch ex As Exception
            JoinLog("ReacquireLiveOccurrenceCircularEdge | " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The planar face next to a hole's rim edge, normal to the rim's axis: where a head or nut
    ''' sits. Nothing when the edge has no such face.
    ''' </summary>
    Private Function ResolveLiveSeatFaceFromHostEdge(hostEdge As EdgeProxy, previousSeat As FaceProxy) As FaceProxy
        If hostEdge Is Nothing Then Return Nothing
        Try
            Dim rim = TryCast(hostEdge.Geometry, Circle)
            For Each f As Face In hostEdge.Faces
                Dim plane = TryCast(f.Geometry, Plane)
                If plane Is Nothing Then Continue For
                If rim IsNot Nothing AndAlso Math.Abs(plane.Normal.DotProduct(rim.Normal)) < 0.999 Then Continue For
                If previousSeat IsNot Nothing AndAlso AreSameNativeFaceSafe(f, previousSeat) Then Return DirectCast(f, FaceProxy)
                Return TryCast(f, FaceProxy)
            Next
        Catch ex As Exception
            JoinLog("ResolveLiveSeatFaceFromHostEdge | " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Of the source cylinder's circular edges, the one whose centre is farthest from the target
    ''' face's plane, with that centre.
    ''' </summary>
    Private Function TryResolveProjectionInsertFarthestCircularEdgeFromTargetFace(sourceFace As FaceProxy, targetFace As FaceProxy,
                                                                                  ByRef insertRefEdge As EdgeProxy, ByRef anchorPoint As Point) As Boolean
        insertRefEdge = Nothing
        anchorPoint = Nothing
        If sourceFace Is Nothing OrElse targetFace Is Nothing Then Return False
        Dim targetPlane = TryCast(targetFace.Geometry, Plane)
        If targetPlane Is Nothing Then Return False
        Dim bestDistance = -1.0
        For Each e As Edge In sourceFace.Edges
            Dim center = GetCircularEdgeCenterSafe(e)
            If center Is Nothing Then Continue For
            Dim d = MeasureProjectionPointDistanceToPlane(center, targetPlane)
            If d > bestDistance Then
                bestDistance = d
                insertRefEdge = TryCast(e, EdgeProxy)
                anchorPoint = center
            End If
        Next
        Return insertRefEdge IsNot Nothing
    End Function

#End Region

#Region "SIMPLIFIED_FEATURES_AND_HIGHLIGHTS"

    ''' <summary>
    ''' Slots, keyholes, planar bulks and cut round holes are projected as simplified features; a
    ''' whole round hole goes the plain circle way.
    ''' </summary>
    Private Function ShouldUseSimplifiedProjectionFeature(feature As RoboSimplifiedSourceFeature) As Boolean
        If feature Is Nothing OrElse feature.Kind = RoboSimplifiedSourceKind.Unknown Then Return False
        Return Not (feature.Kind = RoboSimplifiedSourceKind.RoundHoleCylinder AndAlso feature.IsFullCylinder)
    End Function

    Private Sub HighlightResolvedSimplifiedFeature(feature As RoboSimplifiedSourceFeature)
        If feature Is Nothing OrElse _sourcePickHighlight Is Nothing Then Exit Sub
        For Each f In feature.Faces
            Try
                If f IsNot Nothing Then _sourcePickHighlight.AddItem(f)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' With the mount-ref highlight switch on, marks every hole's insert edge and seat face as
    ''' the inserts will use them.
    ''' </summary>
    Private Sub HighlightFinalEffectiveJoinMountRefsIfEnabled(holes As List(Of SessionHole), label As String)
        If Not ENABLE_JOINMODE_MOUNTREF_HIGHLIGHT OrElse holes Is Nothing Then Exit Sub
        Try
            ClearJoinMountRefHighlights()
            Dim doc As Document = ThisApplication.ActiveDocument
            _joinMountRefInsertHighlight = doc.CreateHighlightSet()
            _joinMountRefInsertHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 140, 0)
            _joinMountRefSeatHighlight = doc.CreateHighlightSet()
            _joinMountRefSeatHighlight.Color = ThisApplication.TransientObjects.CreateColor(0, 160, 255)
            For Each h In holes
                If h Is Nothing Then Continue For
                If h.InsertRefEdge IsNot Nothing Then _joinMountRefInsertHighlight.AddItem(h.InsertRefEdge)
                If h.SeatFace IsNot Nothing Then _joinMountRefSeatHighlight.AddItem(h.SeatFace)
            Next
            JoinLog("MOUNTREF HIGHLIGHT | " & label & " | holes=" & holes.Count.ToString())
        Catch ex As Exception
            JoinLog("HighlightFinalEffectiveJoinMountRefsIfEnabled | " & ex.Message)
            If ENABLE_JOINMODE_HIGHLIGHT_FAIL_MSGBOX Then MsgBox("JOIN MODE: podświetlenie referencji nie powiodło się: " & ex.Message, MsgBoxStyle.Exclamation, "JOIN MODE")
        End Try
    End Sub

#End Region

End Class
