Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "SOURCE_INPUTS"

    ''' <summary>
    ''' OTWORY / FASOLKI RZUTY: the user picks the source faces whose holes or slots are
    ''' projected onto the target face; a slot also needs a straight edge that gives its
    ''' direction. False when the user cancels or picks nothing.
    ''' </summary>
    Private Function CollectSourceInputs(req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing OrElse req.TargetFace Is Nothing Then Return False
        Dim faces = SelectSourceFacesList(req.TargetFace, req.ActiveMode, CType(ThisApplication.ActiveDocument, Document))
        If faces Is Nothing OrElse faces.Count = 0 Then Return False
        req.SourceFaces = faces
        req.SimplifiedSourceFeatures = If(_lastPickedSimplifiedFeatures, New List(Of RoboSimplifiedSourceFeature)())
        sourceFaceList = faces

        If req.ActiveMode = RoboHoleMode.Fasolka Then
            Dim edge = PickEdgeProxy(SelectionFilterEnum.kPartEdgeLinearFilter, "FASOLKA: wskaż krawędź wyznaczającą kierunek fasolek")
            If edge Is Nothing Then Return False
            ' Stored in the target part's space: the slot sketches lie there.
            Dim startPoint As Point = edge.StartVertex.Point.Copy()
            Dim endPoint As Point = edge.StopVertex.Point.Copy()
            If req.TargetOccurrence IsNot Nothing Then
                Dim toPart As Matrix = req.TargetOccurrence.Transformation.Copy()
                toPart.Invert()
                startPoint.TransformBy(toPart)
                endPoint.TransformBy(toPart)
            End If
            req.DirectionEdgeData = New DirectionEdgeSnapshot() With {
                .StartX = startPoint.X, .StartY = startPoint.Y, .StartZ = startPoint.Z,
                .EndX = endPoint.X, .EndY = endPoint.Y, .EndZ = endPoint.Z}
        End If
        Return True
    End Function

#End Region

End Class
