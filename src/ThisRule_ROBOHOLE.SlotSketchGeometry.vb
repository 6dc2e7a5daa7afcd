Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "SLOT_SKETCH_GEOMETRY"

    ' Slot lengths and widths are in cm (sketch units); the slot runs along the direction edge
    ' picked for the operation, projected into the sketch.

    Private Function SlotDirectionInSketch(sketch As PlanarSketch, directionEdgeData As DirectionEdgeSnapshot) As UnitVector2d
        Dim tg = ThisApplication.TransientGeometry
        If directionEdgeData IsNot Nothing Then
            Try
                Dim a As Point2d = sketch.ModelToSketchSpace(tg.CreatePoint(directionEdgeData.StartX, directionEdgeData.StartY, directionEdgeData.StartZ))
                Dim b As Point2d = sketch.ModelToSketchSpace(tg.CreatePoint(directionEdgeData.EndX, directionEdgeData.EndY, directionEdgeData.EndZ))
                Dim dx = b.X - a.X, dy = b.Y - a.Y
                Dim length = Math.Sqrt(dx * dx + dy * dy)
                If length > 0.000001 Then Return tg.CreateUnitVector2d(dx / length, dy / length)
            Catch ex As Exception
                JoinLog("SlotDirectionInSketch | " & ex.Message)
            End Try
        End If
        Return tg.CreateUnitVector2d(1, 0)
    End Function

    ''' <summary>
    ''' A slot of the given width around two arc centres: two lines and two half arcs. Returns the
    ''' centres and the slot's profile; (Nothing, Nothing) when the centres coincide or Inventor
    ''' refuses.
    ''' </summary>
    Private Function AddSlotsToSketchUsingArcCenters(sketch As PlanarSketch, pt1 As SketchPoint, pt2 As SketchPoint, widthCm As Double) As (ObjectCollection, Profile)
        If sketch Is Nothing OrElse pt1 Is Nothing OrElse pt2 Is Nothing OrElse widthCm <= 0.0 Then Return (Nothing, Nothing)
        Try
            Dim tg = ThisApplication.TransientGeometry
            Dim a As Point2d = pt1.Geometry, b As Point2d = pt2.Geometry
            Dim length = a.DistanceTo(b)
            If length <= 0.000001 Then Return (Nothing, Nothing)
            Dim r = widthCm / 2.0
            Dim ux = (b.X - a.X) / length, uy = (b.Y - a.Y) / length
            Dim nx = -uy * r, ny = ux * r
            Dim aLeft = tg.CreatePoint2d(a.X + nx, a.Y + ny), aRight = tg.CreatePoint2d(a.X - nx, a.Y - ny)
            Dim bLeft = tg.CreatePoint2d(b.X + nx, b.Y + ny), bRight = tg.CreatePoint2d(b.X - nx, b.Y - ny)
            Dim curves As ObjectCollection = ThisApplication.TransientObjects.CreateObjectCollection()
            Dim arcB As SketchArc = sketch.SketchArcs.AddByCenterStartEndPoint(pt2, bRight, bLeft, True)
            Dim arcA As SketchArc = sketch.SketchArcs.AddByCenterStartEndPoint(pt1, aLeft, aRight, True)
            curves.Add(sketch.SketchLines.AddByTwoPoints(arcA.StartSketchPoint, arcB.EndSketchPoint))
            curves.Add(sketch.SketchLines.AddByTwoPoints(arcB.StartSketchPoint, arcA.EndSketchPoint))
            curves.Add(arcA)
            curves.Add(arcB)
            Dim centers As ObjectCollection = ThisApplication.TransientObjects.CreateObjectCollection()
            centers.Add(pt1)
            centers.Add(pt2)
            Return (centers, sketch.Profiles.AddForSolid(False, curves))
        Catch ex As Exception
            JoinLog("AddSlotsToSketchUsingArcCenters | " & ex.Message)
            Return (Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' A slot centred on the point, its arc centres slotLength apart along the direction edge.
    ''' </summary>
    Private Function AddSlotsToSketchFromSnapshot(sketch As PlanarSketch, center As SketchPoint, widthCm As Double,
                                                  directionEdgeData As DirectionEdgeSnapshot, slotLengthCm As Double) As (ObjectCollection, Profile)
        If sketch Is Nothing OrElse center Is Nothing OrElse slotLengthCm <= 0.0 Then Return (Nothing, Nothing)
        Dim tg = ThisApplication.TransientGeometry
        Dim u = SlotDirectionInSketch(sketch, directionEdgeData)
        Dim c As Point2d = center.Geometry
        Dim half = slotLengthCm / 2.0
        Dim pt1 As SketchPoint = sketch.SketchPoints.Add(tg.CreatePoint2d(c.X - u.X * half, c.Y - u.Y * half), False)
        Dim pt2 As SketchPoint = sketch.SketchPoints.Add(tg.CreatePoint2d(c.X + u.X * half, c.Y + u.Y * half), False)
        Return AddSlotsToSketchUsingArcCenters(sketch, pt1, pt2, widthCm)
    End Function

    ''' <summary>
    ''' A keyhole: the screw's point at the picked centre, the head's point slotLength further
    ''' along the direction edge (directionSign chooses the side), and the cover slot of the
    ''' screw's width between them.
    ''' </summary>
    Private Function AddKeyholeToSketchFromSnapshot(sketch As PlanarSketch, center As SketchPoint, screwDiameterCm As Double, headDiameterCm As Double,
                                                    directionEdgeData As DirectionEdgeSnapshot, slotLengthCm As Double,
                                                    directionSign As Integer) As Tuple(Of SketchPoint, SketchPoint, Profile)
        If sketch Is Nothing OrElse center Is Nothing Then Return Tuple.Create(Of SketchPoint, SketchPoint, Profile)(Nothing, Nothing, Nothing)
        Dim travel = If(slotLengthCm > 0.0, slotLengthCm, headDiameterCm)
        Dim sign = If(directionSign < 0, -1.0, 1.0)
        Dim u = SlotDirectionInSketch(sketch, directionEdgeData)
        Dim c As Point2d = center.Geometry
        Dim headPoint As SketchPoint = sketch.SketchPoints.Add(ThisApplication.TransientGeometry.CreatePoint2d(c.X + sign * u.X * travel, c.Y + sign * u.Y * travel), False)
        Dim cover = AddSlotsToSketchUsingArcCenters(sketch, center, headPoint, screwDiameterCm)
        Return Tuple.Create(center, headPoint, cover.Item2)
    End Function

#End Region

End Class
