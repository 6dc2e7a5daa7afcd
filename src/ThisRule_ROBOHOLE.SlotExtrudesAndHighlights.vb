Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "PROJECTION_INSERT_TEXT"

    ''' <summary>
    ''' Hole-map types compare upper case without surrounding spaces (THREADED, THROUGH,
    ''' SPECIAL_KOLEK, ...).
    ''' </summary>
    Private Shared Function NormalizeProjectionInsertHoleType(raw As String) As String
        Return If(raw, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' A metric spec in Inventor's form ("m8" gives "M8x1.25"); any other spec only trimmed.
    ''' </summary>
    Private Shared Function NormalizeProjectionInsertSpec(raw As String) As String
        Return NormalizeMetricThreadDesignationForInventor(If(raw, "").Trim())
    End Function

    ''' <summary>
    ''' The counterbore type of the toolbar's choice: IMBUS, STOŻEK (also written STOZEK) or BRAK.
    ''' </summary>
    Private Shared Function NormalizeProjectionInsertHeadType(raw As String) As String
        Select Case If(raw, "").Trim().ToUpperInvariant()
            Case "IMBUS" : Return "IMBUS"
            Case "STOŻEK", "STOZEK" : Return "STOŻEK"
            Case Else : Return "BRAK"
        End Select
    End Function

    ''' <summary>
    ''' Dowel holes are the fitted ones of the hole map (SPECIAL_KOLEK).
    ''' </summary>
    Private Shared Function IsProjectionInsertDowelHoleType(holeType As String) As Boolean
        Return NormalizeProjectionInsertHoleType(holeType) = "SPECIAL_KOLEK"
    End Function

    ''' <summary>
    ''' Distance of a point from a plane, in cm.
    ''' </summary>
    Private Shared Function MeasureProjectionPointDistanceToPlane(p As Point, plane As Plane) As Double
        If p Is Nothing OrElse plane Is Nothing Then Return Double.MaxValue
        Return Math.Abs(plane.RootPoint.VectorTo(p).DotProduct(plane.Normal.AsVector()))
    End Function

#End Region

#Region "HIGHLIGHTS"

    Private Shared Sub ClearHighlight(ByRef highlight As HighlightSet)
        If highlight Is Nothing Then Exit Sub
        Try
            highlight.Clear()
            highlight.Delete()
        Catch
        End Try
        highlight = Nothing
    End Sub

    Private Sub ClearJoinMountRefHighlights()
        ClearHighlight(_joinMountRefInsertHighlight)
        ClearHighlight(_joinMountRefSeatHighlight)
    End Sub

    Private Sub ClearPickedSketchPointHighlights()
        ClearHighlight(_pickedScrewSketchPointsHighlight)
        ClearHighlight(_pickedDowelSketchPointsHighlight)
    End Sub

    ''' <summary>
    ''' Marks a picked sketch point: screws blue, dowels green.
    ''' </summary>
    Private Sub HighlightPickedSketchPoint(sketchPointObj As Object, kind As SketchPointBatchHighlightKind)
        If sketchPointObj Is Nothing OrElse kind = SketchPointBatchHighlightKind.None Then Exit Sub
        Try
            Dim doc As Document = ThisApplication.ActiveDocument
            If kind = SketchPointBatchHighlightKind.Dowels Then
                If _pickedDowelSketchPointsHighlight Is Nothing Then
                    _pickedDowelSketchPointsHighlight = doc.CreateHighlightSet()
                    _pickedDowelSketchPointsHighlight.Color = ThisApplication.TransientObjects.CreateColor(0, 170, 0)
                End If
                _pickedDowelSketchPointsHighlight.AddItem(sketchPointObj)
            Else
                If _pickedScrewSketchPointsHighlight Is Nothing Then
                    _pickedScrewSketchPointsHighlight = doc.CreateHighlightSet()
                    _pickedScrewSketchPointsHighlight.Color = ThisApplication.TransientObjects.CreateColor(0, 90, 255)
                End If
                _pickedScrewSketchPointsHighlight.AddItem(sketchPointObj)
            End If
        Catch ex As Exception
            JoinLog("HighlightPickedSketchPoint | " & ex.Message)
        End Try
    End Sub

#End Region

#Region "SLOT_EXTRUDES"

    ''' <summary>
    ''' One profile from the curves of several slot profiles of the same sketch, so a single cut
    ''' makes them all; Nothing when there is nothing to combine or Inventor refuses.
    ''' </summary>
    Private Function CombineProfiles(profiles As List(Of Profile), sketch As PlanarSketch) As Profile
        If profiles Is Nothing OrElse profiles.Count = 0 OrElse sketch Is Nothing Then Return Nothing
        If profiles.Count = 1 Then Return profiles(0)
        Try
            Dim curves As ObjectCollection = ThisApplication.TransientObjects.CreateObjectCollection()
            For Each profile In profiles
                If profile Is Nothing Then Continue For
                For Each path As ProfilePath In profile
                    For Each entity As ProfileEntity In path
                        curves.Add(entity.SketchEntity)
                    Next
                Next
            Next
            Return sketch.Profiles.AddForSolid(False, curves)
        Catch ex As Exception
            JoinLog("CombineProfiles | " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cuts the profile through the whole part, into the part from the sketch face.
    ''' </summary>
    Private Function CreateSlotExtrude(def As PartComponentDefinition, profile As Profile) As ExtrudeFeature
        If def Is Nothing OrElse profile Is Nothing Then Return Nothing
        Try
            Return def.Features.ExtrudeFeatures.AddByThroughAllExtent(profile, PartFeatureExtentDirectionEnum.kNegativeExtentDirection, PartFeatureOperationEnum.kCutOperation)
        Catch ex As Exception
            JoinLog("CreateSlotExtrude | " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cuts the profile to a depth (cm) into the part, e.g. a slot's counterbore.
    ''' </summary>
    Private Function CreateSlotExtrudeWithDepth(def As PartComponentDefinition, profile As Profile, depthCm As Double) As ExtrudeFeature
        If def Is Nothing OrElse profile Is Nothing OrElse depthCm <= 0.0 Then Return Nothing
        Try
            Return def.Features.ExtrudeFeatures.AddByDistanceExtent(profile, depthCm, PartFeatureExtentDirectionEnum.kNegativeExtentDirection, PartFeatureOperationEnum.kCutOperation)
        Catch ex As Exception
            JoinLog("CreateSlotExtrudeWithDepth | " & ex.Message)
            Return Nothing
        End Try
    End Function

#End Region

#Region "SKETCH_PICK_HELPERS"

    Private Shared Function NativeEntity(o As Object) As Object
        If o Is Nothing Then Return Nothing
        Try
            Dim native = CallByName(o, "NativeObject", CallType.Get)
            If native IsNot Nothing Then Return native
        Catch
        End Try
        Return o
    End Function

    ''' <summary>
    ''' The planar sketch a picked sketch point or circle (or its proxy) belongs to.
    ''' </summary>
    Private Function TryResolvePlanarSketchFromSketchObject(sketchObject As Object, ByRef sketch As PlanarSketch) As Boolean
        sketch = Nothing
        If sketchObject Is Nothing Then Return False
        Try
            sketch = TryCast(CallByName(NativeEntity(sketchObject), "Parent", CallType.Get), PlanarSketch)
        Catch
            sketch = Nothing
        End Try
        Return sketch IsNot Nothing
    End Function

    Private Function AreSamePlanarSketch(a As PlanarSketch, b As PlanarSketch) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return NativeEntity(a) Is NativeEntity(b)
    End Function

    ''' <summary>
    ''' The sketch lies on the target face: it is placed on that face, or on a plane through it
    ''' with the same normal.
    ''' </summary>
    Private Function IsSketchOnTargetFace(sketch As PlanarSketch, targetFace As FaceProxy) As Boolean
        If sketch Is Nothing OrElse targetFace Is Nothing Then Return False
        Try
            Dim placement = TryCast(NativeEntity(sketch.PlanarEntity), Face)
            Dim nativeTarget = TryCast(targetFace.NativeObject, Face)
            If placement IsNot Nothing AndAlso nativeTarget IsNot Nothing AndAlso
               placement.TransientKey = nativeTarget.TransientKey AndAlso placement.Parent Is nativeTarget.Parent Then Return True
            Dim sketchPlane = TryCast(sketch.PlanarEntityGeometry, Plane)
            Dim facePlane = TryCast(nativeTarget?.Geometry, Plane)
            If sketchPlane Is Nothing OrElse facePlane Is Nothing Then Return False
            Return Math.Abs(sketchPlane.Normal.DotProduct(facePlane.Normal)) > 0.999999 AndAlso
                   MeasureProjectionPointDistanceToPlane(sketchPlane.RootPoint, facePlane) <= 0.0001
        Catch
            Return False
        End Try
    End Function

#End Region

End Class
