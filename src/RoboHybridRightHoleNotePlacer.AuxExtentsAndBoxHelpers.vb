' Measures a drawing view's content and provides the geometry helpers used to place hole thread
' notes. TryBuildAuxContentExtents walks the view's drawing curves and samples each one. It reads
' named points and adds circle extremes, then passes every sample to AddAuxExtentPoint.
' AddAuxExtentPoint widens eight shared ByRef min/max values, both in a (u, v) frame given by two
' direction vectors and in plain sheet X/Y. Box helpers create, grow, intersect, measure and
' project Box2d values. Other helpers build ordered offset and row search lists, pick
' representative holes among coincident centres, and sort holes per view kind before placement.
Imports System.Runtime.InteropServices

Partial Friend Class RoboHybridRightHoleNotePlacer

    ''' <summary>
    ''' Returns True only when at least one sample point was gathered, and the ByRef extents are
    ''' meaningful only then. The u and v values are dot products of each sample with (ux, uy) and
    ''' (vx, vy), so the caller chooses the frame. X/Y extents are gathered in the same pass.
    ''' </summary>
    Private Function TryBuildAuxContentExtents(
        ByVal view As Inventor.DrawingView,
        ByVal ux As Double,
        ByVal uy As Double,
        ByVal vx As Double,
        ByVal vy As Double,
        ByRef minU As Double,
        ByRef maxU As Double,
        ByRef minV As Double,
        ByRef maxV As Double,
        ByRef minX As Double,
        ByRef maxX As Double,
        ByRef minY As Double,
        ByRef maxY As Double) As Boolean

        Try
            If view Is Nothing OrElse _tg Is Nothing Then Return False

            ' Seeding minimums with MaxValue and maximums with MinValue lets the first sample set
            ' both ends. If no sample arrives they keep these values, and the pointCount check
            ' below returns False instead of exposing them.
            minU = Double.MaxValue
            maxU = Double.MinValue
            minV = Double.MaxValue
            maxV = Double.MinValue
            minX = Double.MaxValue
            maxX = Double.MinValue
            minY = Double.MaxValue
            maxY = Double.MinValue

            Dim pointCount As Integer = 0
            Dim curveCount As Integer = 0

            ' Missing.Value fills the optional argument of DrawingCurves, so the view's curves are
            ' requested with that argument left out.
            For Each oCurve As Inventor.DrawingCurve In view.DrawingCurves(System.Reflection.Missing.Value)
                Try
                    ' curveCount advances for Nothing entries too, so the index written to the
                    ' trace log stays equal to the curve's position in the collection.
                    If oCurve Is Nothing Then
                        curveCount += 1
                        Continue For
                    End If

                    ' Each named point is read on its own. A curve whose type lacks a property, or
                    ' returns something other than a Point2d, just adds no sample for that name
                    ' and the other reads still run.
                    AddAuxExtentPointFromProperty(oCurve, "StartPoint", ux, uy, vx, vy,
                                                  minU, maxU, minV, maxV,
                                                  minX, maxX, minY, maxY, pointCount)

                    AddAuxExtentPointFromProperty(oCurve, "EndPoint", ux, uy, vx, vy,
                                                  minU, maxU, minV, maxV,
                                                  minX, maxX, minY, maxY, pointCount)

                    AddAuxExtentPointFromProperty(oCurve, "MidPoint", ux, uy, vx, vy,
                                                  minU, maxU, minV, maxV,
                                                  minX, maxX, minY, maxY, pointCount)

                    AddAuxExtentPointFromProperty(oCurve, "CenterPoint", ux, uy, vx, vy,
                                                  minU, maxU, minV, maxV,
                                                  minX, maxX, minY, maxY, pointCount)

                    ' Endpoints and midpoints can miss the bulge of a round curve, so
                    ' centre-plus-radius extremes are added as well.
                    TryAddAuxCircleSamples(oCurve, ux, uy, vx, vy,
                                           minU, maxU, minV, maxV,
                                           minX, maxX, minY, maxY, pointCount)

                Catch ex As Exception
                    ' A failure on one curve is only logged, and the loop moves on so one bad
                    ' curve does not discard the extents of the rest.
                    If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                        LogTrace("AUX_EXTENTS_CURVE_EXCEPTION",
                            "view=" & view.Name & " | curveIndex=" & curveCount.ToString() & " | ex=" & ex.Message)
                    End If
                End Try

                curveCount += 1
            Next

            ' Every curve was skipped or yielded no Point2d, so the sentinel seeds are still in
            ' place and the caller must not use them.
            If pointCount <= 0 Then
                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogSummary("AUX_EXTENTS_CONTENT_FAIL",
                        "view=" & view.Name & " | reason=no_points")
                End If
                Return False
            End If

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("AUX_EXTENTS_CONTENT_OK",
                    "view=" & view.Name &
                    " | points=" & pointCount.ToString() &
                    " | minU=" & F(minU) & " | maxU=" & F(maxU) &
                    " | minV=" & F(minV) & " | maxV=" & F(maxV) &
                    " | minX=" & F(minX) & " | maxX=" & F(maxX) &
                    " | minY=" & F(minY) & " | maxY=" & F(maxY))
            End If

            Return True

        Catch ex As Exception
            ' Reached when enumerating the view itself fails. The ByRef values may already be
            ' partly updated, so callers should rely on the False result alone.
            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogSummary("AUX_EXTENTS_CONTENT_EXCEPTION",
                    "view=" & If(view Is Nothing, "-", view.Name) &
                    " | ex=" & ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a property by name through late binding, so one routine serves StartPoint, EndPoint,
    ''' MidPoint and CenterPoint on any curve type. The outer Catch swallows every failure, so the
    ''' extent loop never sees an exception from here.
    ''' </summary>
    Private Sub AddAuxExtentPointFromProperty(
        ByVal obj As Object,
        ByVal propName As String,
        ByVal ux As Double,
        ByVal uy As Double,
        ByVal vx As Double,
        ByVal vy As Double,
        ByRef minU As Double,
        ByRef maxU As Double,
        ByRef minV As Double,
        ByRef maxV As Double,
        ByRef minX As Double,
        ByRef maxX As Double,
        ByRef minY As Double,
        ByRef maxY As Double,
        ByRef pointCount As Integer)

        Try
            If obj Is Nothing Then Exit Sub

            Dim oValue As Object = Nothing
            Try
                ' CallByName throws when the object has no such property; the value is reset to
                ' Nothing so the TryCast below drops it.
                oValue = CallByName(obj, propName, CallType.Get)
            Catch
                oValue = Nothing
            End Try

            ' TryCast yields Nothing for any non-Point2d result, including a successful read of
            ' the wrong type, so only real 2D points widen the extents.
            Dim p2d As Inventor.Point2d = TryCast(oValue, Inventor.Point2d)
            If p2d Is Nothing Then Exit Sub

            AddAuxExtentPoint(p2d, ux, uy, vx, vy,
                              minU, maxU,
                              minV, maxV,
                              minX, maxX,
                              minY, maxY,
                              pointCount)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Widens both frames with one point. Example: with u = (0.6, 0.8), v = (-0.8, 0.6) and p = (3,
    ''' 4), uVal = 1.8 + 3.2 = 5 and vVal = -2.4 + 2.4 = 0. The X/Y extents take 3 and 4 directly.
    ''' </summary>
    Private Sub AddAuxExtentPoint(
        ByVal p As Inventor.Point2d,
        ByVal ux As Double,
        ByVal uy As Double,
        ByVal vx As Double,
        ByVal vy As Double,
        ByRef minU As Double,
        ByRef maxU As Double,
        ByRef minV As Double,
        ByRef maxV As Double,
        ByRef minX As Double,
        ByRef maxX As Double,
        ByRef minY As Double,
        ByRef maxY As Double,
        ByRef pointCount As Integer)

        Try
            If p Is Nothing Then Exit Sub

            Dim uVal As Double = ProjectOnAxis(p, ux, uy)
            Dim vVal As Double = ProjectOnAxis(p, vx, vy)

            minU = Math.Min(minU, uVal)
            maxU = Math.Max(maxU, uVal)
            minV = Math.Min(minV, vVal)
            maxV = Math.Max(maxV, vVal)

            minX = Math.Min(minX, p.X)
            maxX = Math.Max(maxX, p.X)
            minY = Math.Min(minY, p.Y)
            maxY = Math.Max(maxY, p.Y)

            ' The counter advances only after all eight bounds are updated, and it counts samples,
            ' not curves; one round curve can add up to eight samples here plus its named points.
            pointCount += 1
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds centre ± r·u, centre ± r·v, centre ± r·X and centre ± r·Y for any curve with a centre
    ''' point and a positive Radius on its geometry. Curves without either add nothing.
    ''' </summary>
    Private Sub TryAddAuxCircleSamples(
        ByVal curve As Inventor.DrawingCurve,
        ByVal ux As Double,
        ByVal uy As Double,
        ByVal vx As Double,
        ByVal vy As Double,
        ByRef minU As Double,
        ByRef maxU As Double,
        ByRef minV As Double,
        ByRef maxV As Double,
        ByRef minX As Double,
        ByRef maxX As Double,
        ByRef minY As Double,
        ByRef maxY As Double,
        ByRef pointCount As Integer)

        Try
            ' _tg is needed to create the sample points, so without it the curve contributes no
            ' circle samples.
            If curve Is Nothing OrElse _tg Is Nothing Then Exit Sub

            Dim oCenter As Inventor.Point2d = Nothing
            Try
                ' CenterPoint is read in its own Try because curves without a centre may throw;
                ' either outcome ends here with no samples.
                oCenter = curve.CenterPoint
            Catch
                oCenter = Nothing
            End Try

            If oCenter Is Nothing Then Exit Sub

            Dim radius As Double = 0.0
            Try
                ' Geometry is reached through an Object cast and Radius is read by name, so any
                ' geometry type exposing a Radius property qualifies without a type check.
                Dim oGeom As Object = CType(curve, Object).Geometry
                If oGeom IsNot Nothing Then
                    Try
                        radius = CDbl(CallByName(oGeom, "Radius", CallType.Get))
                    Catch
                        radius = 0.0
                    End Try
                End If
            Catch
                radius = 0.0
            End Try

            ' Failed reads leave radius at 0.0, and this threshold also drops near-zero radii, so
            ' only curves with a usable radius produce samples.
            If radius <= 0.0000001 Then Exit Sub

            ' When (ux, uy) has unit length, centre + r·u projects to centre·u + r, which is the
            ' circle's largest u value; the minus point gives the smallest. The same holds for v.
            Dim p1 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X + ux * radius, oCenter.Y + uy * radius)
            Dim p2 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X - ux * radius, oCenter.Y - uy * radius)
            Dim p3 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X + vx * radius, oCenter.Y + vy * radius)
            Dim p4 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X - vx * radius, oCenter.Y - vy * radius)

            AddAuxExtentPoint(p1, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)
            AddAuxExtentPoint(p2, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)
            AddAuxExtentPoint(p3, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)
            AddAuxExtentPoint(p4, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)

            ' The axis-aligned samples give the circle's true X and Y extremes, which the u/v
            ' samples miss when the frame is rotated. Example: centre (0, 0) and r = 2 widen X and
            ' Y to -2..2.
            Dim p5 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X + radius, oCenter.Y)
            Dim p6 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X - radius, oCenter.Y)
            Dim p7 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X, oCenter.Y + radius)
            Dim p8 As Inventor.Point2d = _tg.CreatePoint2d(oCenter.X, oCenter.Y - radius)

            AddAuxExtentPoint(p5, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)
            AddAuxExtentPoint(p6, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)
            AddAuxExtentPoint(p7, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)
            AddAuxExtentPoint(p8, ux, uy, vx, vy, minU, maxU, minV, maxV, minX, maxX, minY, maxY, pointCount)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Gives the half extent of an axis-aligned textW × textH box along each frame axis, using
    ''' absolute axis components so the sign of the direction does not matter. Example: u = (0.6,
    ''' 0.8), W = 4, H = 1 → HalfU = 0.5·(2.4 + 0.8) = 1.6. A Nothing context returns a default
    ''' info.
    ''' </summary>
    Private Function BuildAuxProjectedTextInfo(ByVal ctx As ViewContext, ByVal textW As Double, ByVal textH As Double) As AuxProjectedTextInfo
        Dim info As New AuxProjectedTextInfo()
        If ctx Is Nothing Then Return info

        ' Non-positive sizes, for example from an unmeasured note, fall back to the configured
        ' default text size instead of yielding a zero half extent.
        If textW <= 0.0 Then textW = _opt.DefaultTextWidthCm
        If textH <= 0.0 Then textH = _opt.DefaultTextHeightCm

        info.HalfU = 0.5 * (Math.Abs(ctx.AuxUX) * textW + Math.Abs(ctx.AuxUY) * textH)
        info.HalfV = 0.5 * (Math.Abs(ctx.AuxVX) * textW + Math.Abs(ctx.AuxVY) * textH)
        Return info
    End Function

    ''' <summary>
    ''' Plain dot product. A Nothing point returns 0.0, the same value as a point at the origin.
    ''' </summary>
    Private Function ProjectOnAxis(ByVal p As Inventor.Point2d, ByVal ax As Double, ByVal ay As Double) As Double
        If p Is Nothing Then Return 0.0
        Return p.X * ax + p.Y * ay
    End Function

    ''' <summary>
    ''' Maps (u, v) frame coordinates back to sheet X/Y as u·axisU + v·axisV. Example: axisU = (0.6,
    ''' 0.8), axisV = (-0.8, 0.6) and (u, v) = (5, 0) → (3, 4), matching the projection example
    ''' above.
    ''' </summary>
    Private Function CreateAuxPoint(ByVal ctx As ViewContext, ByVal u As Double, ByVal v As Double) As Inventor.Point2d
        If ctx Is Nothing OrElse _tg Is Nothing Then Return Nothing
        Return _tg.CreatePoint2d(ctx.AuxUX * u + ctx.AuxVX * v,
                                 ctx.AuxUY * u + ctx.AuxVY * v)
    End Function

    ''' <summary>
    ''' All four corners are projected because, for a rotated axis, the smallest value can come from
    ''' any corner. Nothing returns MaxValue so it cannot lower a running minimum.
    ''' </summary>
    Private Function BoxMinProjection(ByVal box As Inventor.Box2d, ByVal ax As Double, ByVal ay As Double) As Double
        If box Is Nothing OrElse _tg Is Nothing Then Return Double.MaxValue

        Dim p1 As Inventor.Point2d = _tg.CreatePoint2d(box.MinPoint.X, box.MinPoint.Y)
        Dim p2 As Inventor.Point2d = _tg.CreatePoint2d(box.MaxPoint.X, box.MinPoint.Y)
        Dim p3 As Inventor.Point2d = _tg.CreatePoint2d(box.MaxPoint.X, box.MaxPoint.Y)
        Dim p4 As Inventor.Point2d = _tg.CreatePoint2d(box.MinPoint.X, box.MaxPoint.Y)

        Return Math.Min(Math.Min(ProjectOnAxis(p1, ax, ay), ProjectOnAxis(p2, ax, ay)),
                        Math.Min(ProjectOnAxis(p3, ax, ay), ProjectOnAxis(p4, ax, ay)))
    End Function

    ''' <summary>
    ''' Mirror of BoxMinProjection. Nothing returns MinValue so it cannot raise a running maximum.
    ''' </summary>
    Private Function BoxMaxProjection(ByVal box As Inventor.Box2d, ByVal ax As Double, ByVal ay As Double) As Double
        If box Is Nothing OrElse _tg Is Nothing Then Return Double.MinValue

        Dim p1 As Inventor.Point2d = _tg.CreatePoint2d(box.MinPoint.X, box.MinPoint.Y)
        Dim p2 As Inventor.Point2d = _tg.CreatePoint2d(box.MaxPoint.X, box.MinPoint.Y)
        Dim p3 As Inventor.Point2d = _tg.CreatePoint2d(box.MaxPoint.X, box.MaxPoint.Y)
        Dim p4 As Inventor.Point2d = _tg.CreatePoint2d(box.MinPoint.X, box.MaxPoint.Y)

        Return Math.Max(Math.Max(ProjectOnAxis(p1, ax, ay), ProjectOnAxis(p2, ax, ay)),
                        Math.Max(ProjectOnAxis(p3, ax, ay), ProjectOnAxis(p4, ax, ay)))
    End Function

    ''' <summary>
    ''' Wraps CenterPoint so curves without a centre, or a failed read, give Nothing instead of an
    ''' exception.
    ''' </summary>
    Private Function GetCenter(ByVal edge As Inventor.DrawingCurve) As Inventor.Point2d
        Try
            If edge Is Nothing Then Return Nothing
            Return edge.CenterPoint
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the note text's RangeBox, or Nothing when the note, its text or the read is
    ''' unavailable.
    ''' </summary>
    Private Function GetTextBox(ByVal note As Inventor.HoleThreadNote) As Inventor.Box2d
        Try
            If note Is Nothing OrElse note.Text Is Nothing Then Return Nothing
            Return note.Text.RangeBox
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same guard as GetTextBox, but returns the text origin.
    ''' </summary>
    Private Function GetTextOrigin(ByVal note As Inventor.HoleThreadNote) As Inventor.Point2d
        Try
            If note Is Nothing OrElse note.Text Is Nothing Then Return Nothing
            Return note.Text.Origin
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries the Text property first, then FormattedText, each late-bound. A Nothing value, a
    ''' failed read or a failed CStr moves on to the next option, and "" is returned when none gives
    ''' a string.
    ''' </summary>
    Private Function GetNoteTextSafe(ByVal note As Inventor.HoleThreadNote) As String
        Try
            If note Is Nothing OrElse note.Text Is Nothing Then Return ""

            Try
                Dim v1 As Object = CallByName(note.Text, "Text", CallType.Get)
                If v1 IsNot Nothing Then Return CStr(v1)
            Catch
            End Try

            Try
                Dim v2 As Object = CallByName(note.Text, "FormattedText", CallType.Get)
                If v2 IsNot Nothing Then Return CStr(v2)
            Catch
            End Try
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Normalises the corners so argument order does not matter. Example: (5, 1, 2, 3) → min (2,
    ''' 1), max (5, 3). Unlike most helpers here it does not check _tg.
    ''' </summary>
    Private Function CreateBox(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Inventor.Box2d
        Dim box As Inventor.Box2d = _tg.CreateBox2d()
        box.MinPoint = _tg.CreatePoint2d(Math.Min(x1, x2), Math.Min(y1, y2))
        box.MaxPoint = _tg.CreatePoint2d(Math.Max(x1, x2), Math.Max(y1, y2))
        Return box
    End Function

    ''' <summary>
    ''' Builds a new Box2d from the same corners, so changing the result leaves the source box
    ''' untouched.
    ''' </summary>
    Private Function CloneBox(ByVal box As Inventor.Box2d) As Inventor.Box2d
        If box Is Nothing Then Return Nothing
        Return CreateBox(box.MinPoint.X, box.MinPoint.Y, box.MaxPoint.X, box.MaxPoint.Y)
    End Function

    ''' <summary>
    ''' Grows each side by value. Example: (0, 0)-(4, 2) with 0.5 → (-0.5, -0.5)-(4.5, 2.5). A
    ''' negative value shrinks the box, and CreateBox re-normalises the corners if they cross.
    ''' </summary>
    Private Function ExpandBox(ByVal box As Inventor.Box2d, ByVal value As Double) As Inventor.Box2d
        If box Is Nothing Then Return Nothing
        Return CreateBox(
            box.MinPoint.X - value,
            box.MinPoint.Y - value,
            box.MaxPoint.X + value,
            box.MaxPoint.Y + value)
    End Function

    ''' <summary>
    ''' Two boxes are disjoint only when they are separated on X or on Y. Because the comparisons
    ''' are strict, boxes that merely touch count as intersecting. A Nothing box never intersects.
    ''' </summary>
    Private Function BoxesIntersect(ByVal a As Inventor.Box2d, ByVal b As Inventor.Box2d) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False

        If a.MaxPoint.X < b.MinPoint.X Then Return False
        If a.MinPoint.X > b.MaxPoint.X Then Return False
        If a.MaxPoint.Y < b.MinPoint.Y Then Return False
        If a.MinPoint.Y > b.MaxPoint.Y Then Return False

        Return True
    End Function

    Private Function BoxWidth(ByVal box As Inventor.Box2d) As Double
        If box Is Nothing Then Return 0.0
        ' Abs keeps the width non-negative even for a box whose corners were set out of order.
        Return Math.Abs(box.MaxPoint.X - box.MinPoint.X)
    End Function

    Private Function BoxHeight(ByVal box As Inventor.Box2d) As Double
        If box Is Nothing Then Return 0.0
        Return Math.Abs(box.MaxPoint.Y - box.MinPoint.Y)
    End Function

    Private Function BoxCenterX(ByVal box As Inventor.Box2d) As Double
        If box Is Nothing Then Return 0.0
        ' Midpoint of the corners; a Nothing box returns 0.0, the same as a box centred on the
        ' origin.
        Return (box.MinPoint.X + box.MaxPoint.X) / 2.0
    End Function

    Private Function BoxCenterY(ByVal box As Inventor.Box2d) As Double
        If box Is Nothing Then Return 0.0
        Return (box.MinPoint.Y + box.MaxPoint.Y) / 2.0
    End Function

    ''' <summary>
    ''' Rise for a run dx along a line at angleDeg from the X axis. Example: dx = 2 at 45° → 2; at
    ''' 0° → 0.
    ''' </summary>
    Private Function DxToDy(ByVal dx As Double, ByVal angleDeg As Double) As Double
        Dim angleRad As Double = angleDeg * Math.PI / 180.0
        Return dx * Math.Tan(angleRad)
    End Function

    ''' <summary>
    ''' Gives 0 first, then alternating -i, +i, which is 2·levels + 1 entries. Example: levels = 2 →
    ''' 0, -1, 1, -2, 2. Levels below 1 are treated as 1, so the result is 0, -1, 1.
    ''' </summary>
    Private Function BuildSignedOffsets(ByVal levels As Integer) As List(Of Integer)
        Dim result As New List(Of Integer)()
        result.Add(0)

        Dim lv As Integer = Math.Max(1, levels)
        For i As Integer = 1 To lv
            result.Add(-i)
            result.Add(i)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds row indices that never include 0. With a vertical stack, all rows on the preferred
    ''' side come first and then the other side: rows = 2, side = -1 → -1, -2, 1, 2. Without a stack
    ''' the sides alternate: side = 1 → 1, -1, 2, -2. A zero preferred side counts as positive.
    ''' </summary>
    Private Function BuildTopBottomRowOrder(ByVal preferredVerticalSide As Integer,
                                        ByVal topBottomHasVerticalStack As Boolean) As List(Of Integer)
        Dim result As New List(Of Integer)()
        Dim rowsEachSide As Integer = Math.Max(1, _opt.TopBottomRowsEachSide)

        If topBottomHasVerticalStack Then
            Dim firstSide As Integer = If(preferredVerticalSide < 0, -1, 1)
            Dim secondSide As Integer = -firstSide

            For i As Integer = 1 To rowsEachSide
                result.Add(firstSide * i)
            Next

            For i As Integer = 1 To rowsEachSide
                result.Add(secondSide * i)
            Next

            Return result
        End If

        Dim preferPositive As Boolean = (preferredVerticalSide >= 0)

        For i As Integer = 1 To rowsEachSide
            If preferPositive Then
                result.Add(i)
                result.Add(-i)
            Else
                result.Add(-i)
                result.Add(i)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds exactly maxAttempts offsets: 0, then -step, +step, -2·step and so on, with step =
    ''' textW × factor and both floored at 0.001. Example: attempts = 4, textW = 3, factor = 0.5 →
    ''' 0, -1.5, 1.5, -3.
    ''' </summary>
    Private Function BuildTopBottomHorizontalOffsets(ByVal textW As Double) As List(Of Double)
        Dim result As New List(Of Double)()
        Dim maxAttempts As Integer = Math.Max(1, _opt.TopBottomHorizontalAttemptsPerRow)
        Dim baseStep As Double = Math.Max(0.001, textW * Math.Max(0.001, _opt.TopBottomHorizontalStepFactor))

        result.Add(0.0)

        Dim k As Integer = 1
        While result.Count < maxAttempts
            result.Add(-baseStep * k)
            ' Exiting between the pair keeps the list at exactly maxAttempts when the count is
            ' even.
            If result.Count >= maxAttempts Then Exit While
            result.Add(baseStep * k)
            k += 1
        End While

        Return result
    End Function

    ''' <summary>
    ''' For each position, looks for a later hole whose centre lies within 0.001 of this one and has
    ''' a strictly higher RepresentativePriority, and swaps the highest such hole into this
    ''' position. Equal priorities keep the earlier hole. The displaced hole moves to the winner's
    ''' old index and is checked again there on a later pass.
    ''' </summary>
    Private Sub PreferBestRepresentativeForDuplicateCenters(ByVal holes As List(Of HoleItem))
        If holes Is Nothing OrElse holes.Count <= 1 Then Exit Sub

        For i As Integer = 0 To holes.Count - 2
            Dim baseHole As HoleItem = holes(i)
            If baseHole Is Nothing OrElse baseHole.Center Is Nothing Then Continue For

            Dim bestIndex As Integer = i

            For j As Integer = i + 1 To holes.Count - 1
                Dim other As HoleItem = holes(j)
                If other Is Nothing OrElse other.Center Is Nothing Then Continue For

                ' The distance is measured against baseHole, the hole originally at i, and
                ' holes(bestIndex) holds the current best, so each candidate must beat the best
                ' found so far.
                If Distance2d(baseHole.Center, other.Center) <= 0.001 Then
                    If other.RepresentativePriority > holes(bestIndex).RepresentativePriority Then
                        bestIndex = j
                    End If
                End If
            Next

            If bestIndex <> i Then
                If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                    LogTrace("CURVE_REPRESENTATIVE_SWAP",
                        "center=" & PointText(baseHole.Center) &
                        " | oldPriority=" & baseHole.RepresentativePriority.ToString() &
                        " | newPriority=" & holes(bestIndex).RepresentativePriority.ToString())
                End If
                Dim tmp As HoleItem = holes(i)
                holes(i) = holes(bestIndex)
                holes(bestIndex) = tmp
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reorders holes in place for the placement pass. Top and bottom views go by ascending X, then
    ''' ascending Y. Aux views go by descending projection on the V axis, then ascending projection
    ''' on the U axis. All other views go by descending Y, then ascending X. Nothing holes and holes
    ''' with no centre sort last.
    ''' </summary>
    Private Sub SortHolesForView(ByVal ctx As ViewContext, ByVal holes As List(Of HoleItem))
        If ctx Is Nothing OrElse holes Is Nothing Then Exit Sub

        If ctx.Kind = SideViewKind.TopView OrElse ctx.Kind = SideViewKind.BottomView Then
            holes.Sort(Function(a As HoleItem, b As HoleItem) As Integer
                           If a Is Nothing AndAlso b Is Nothing Then Return 0
                           If a Is Nothing Then Return 1
                           If b Is Nothing Then Return -1
                           If a.Center Is Nothing AndAlso b.Center Is Nothing Then Return 0
                           If a.Center Is Nothing Then Return 1
                           If b.Center Is Nothing Then Return -1

                           Dim cx As Integer = a.Center.X.CompareTo(b.Center.X)
                           If cx <> 0 Then Return cx

                           Dim cy As Integer = a.Center.Y.CompareTo(b.Center.Y)
                           If cy <> 0 Then Return cy

                           ' List.Sort is not stable, so the case-insensitive GroupKey tie-break
                           ' keeps holes with equal centres in a repeatable order.
                           Return String.Compare(a.GroupKey, b.GroupKey, StringComparison.OrdinalIgnoreCase)
                       End Function)

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogDetail("HOLES_SORTED",
                    "view=" & ctx.Name &
                    " | kind=" & ctx.Kind.ToString() &
                    " | mode=left_to_right" &
                    " | order=" & BuildHoleOrderText(holes))
            End If
            Return
        End If

        If ctx.Kind = SideViewKind.AuxView Then
            holes.Sort(Function(a As HoleItem, b As HoleItem) As Integer
                           If a Is Nothing AndAlso b Is Nothing Then Return 0
                           If a Is Nothing Then Return 1
                           If b Is Nothing Then Return -1

                           If a.Center Is Nothing AndAlso b.Center Is Nothing Then Return 0
                           If a.Center Is Nothing Then Return 1
                           If b.Center Is Nothing Then Return -1

                           ' The primary key is the projection on the V axis, and comparing uB
                           ' with uA puts larger values first; the secondary key uses the U axis
                           ' in ascending order.
                           Dim uA As Double = ProjectOnAxis(a.Center, ctx.AuxVX, ctx.AuxVY)
                           Dim uB As Double = ProjectOnAxis(b.Center, ctx.AuxVX, ctx.AuxVY)
                           Dim cU As Integer = uB.CompareTo(uA)
                           If cU <> 0 Then Return cU

                           Dim vA As Double = ProjectOnAxis(a.Center, ctx.AuxUX, ctx.AuxUY)
                           Dim vB As Double = ProjectOnAxis(b.Center, ctx.AuxUX, ctx.AuxUY)
                           Dim cV As Integer = vA.CompareTo(vB)
                           If cV <> 0 Then Return cV

                           Return String.Compare(a.GroupKey, b.GroupKey, StringComparison.OrdinalIgnoreCase)
                       End Function)

            If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
                LogDetail("HOLES_SORTED",
                    "view=" & ctx.Name &
                    " | kind=" & ctx.Kind.ToString() &
                    " | mode=aux_v_then_u" &
                    " | side=" & ctx.AuxNoteSide.ToString() &
                    " | order=" & BuildHoleOrderText(holes))
            End If
            Return
        End If

        holes.Sort(Function(a As HoleItem, b As HoleItem) As Integer
                       If a Is Nothing AndAlso b Is Nothing Then Return 0
                       If a Is Nothing Then Return 1
                       If b Is Nothing Then Return -1
                       If a.Center Is Nothing AndAlso b.Center Is Nothing Then Return 0
                       If a.Center Is Nothing Then Return 1
                       If b.Center Is Nothing Then Return -1

                       ' b is compared with a so higher Y comes first, which gives the
                       ' top-to-bottom order named in the log.
                       Dim cy As Integer = b.Center.Y.CompareTo(a.Center.Y)
                       If cy <> 0 Then Return cy

                       Dim cx As Integer = a.Center.X.CompareTo(b.Center.X)
                       If cx <> 0 Then Return cx

                       Return String.Compare(a.GroupKey, b.GroupKey, StringComparison.OrdinalIgnoreCase)
                   End Function)

        If RoboLog.ENABLE_ANNOTATION_COLLISION_LOG Then
            LogDetail("HOLES_SORTED",
                "view=" & ctx.Name &
                " | kind=" & ctx.Kind.ToString() &
                " | mode=top_to_bottom" &
                " | order=" & BuildHoleOrderText(holes))
        End If
    End Sub

    ''' <summary>
    ''' Builds a log string of entries like "index:GroupKey@point:pref=side" joined by ";". An empty
    ''' or Nothing list gives "-", and holes without a centre show as "index:NULL".
    ''' </summary>
    Private Function BuildHoleOrderText(ByVal holes As List(Of HoleItem)) As String
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return "-"
        End If

        Dim parts As New List(Of String)()

        For i As Integer = 0 To holes.Count - 1
            Dim h As HoleItem = holes(i)
            If h Is Nothing OrElse h.Center Is Nothing Then
                parts.Add(i.ToString() & ":NULL")
            Else
                parts.Add(
                    i.ToString() & ":" &
                    h.GroupKey & "@" &
                    PointText(h.Center) &
                    ":pref=" & h.PreferredVerticalSide.ToString()
                )
            End If
        Next

        Return String.Join(";", parts)
    End Function

End Class
