Imports Inventor

''' <summary>
''' Przeszkody dla opisów otworów na jednym widoku: teksty i kreski wymiarów, notatki, ramki innych
''' widoków, opisy utworzone w tym przebiegu oraz (dla rzutów pomocniczych) odcinki krzywych modelu.
''' Liczy, jak bardzo okno tekstu lub kreska odnośnika na nie nachodzi, i rysuje okna debugowe.
''' Wszystkie długości w cm arkusza.
''' </summary>
Friend Class RoboAnnotationCollisionHelper

    ''' <summary>
    ''' The log file and folder go to RoboLog. Lines are written only when enableTextLog was set and
    ''' the RoboLog annotation-collision switch is on.
    ''' </summary>
    Private Const LOG_FILE As String = "RoboAnnotationCollision_log.txt"
    Private Const LOG_FOLDER As String = "ROBODRAW"
    ''' <summary>
    ''' FinishDebug builds each debug sketch name from this prefix, the view name and a REJECTED,
    ''' CHOSEN or MODEL suffix.
    ''' </summary>
    Private Const DEBUG_PREFIX As String = "ROBO_DEBUG_HOLE_NOTE_"

    ''' <summary>
    ''' A line obstacle in sheet cm. Dimension lines, lines of created notes and model curve
    ''' segments are all stored in this form.
    ''' </summary>
    Private Class SegmentObstacle
        Public Property A As Point2d
        Public Property B As Point2d
        Public Property Kind As String
    End Class

    Private ReadOnly _app As Inventor.Application
    Private ReadOnly _sheet As Sheet
    Private ReadOnly _view As DrawingView
    Private ReadOnly _tg As TransientGeometry
    ''' <summary>
    ''' Clamped to zero in the constructor. ObliczWspolczynnikKolizjiBoxa uses it whenever the
    ''' caller passes a negative padding.
    ''' </summary>
    Private ReadOnly _paddingCm As Double
    Private ReadOnly _visualDebug As Boolean
    Private ReadOnly _textLog As Boolean
    Private ReadOnly _drawRejected As Boolean
    Private ReadOnly _logObstacles As Boolean
    Private ReadOnly _includeOtherViews As Boolean

    Private ReadOnly _boxes As New List(Of KeyValuePair(Of String, Box2d))
    Private ReadOnly _segments As New List(Of SegmentObstacle)
    ''' <summary>
    ''' Debug windows pile up across placements until FinishDebug draws them and clears both lists.
    ''' </summary>
    Private ReadOnly _debugRejected As New List(Of Box2d)
    Private ReadOnly _debugChosen As New List(Of Box2d)

    ''' <summary>Odcinki krzywych widoku jako przeszkody (rzuty pomocnicze).</summary>
    Public Property UseSegmentModelObstacles As Boolean
    ''' <summary>
    ''' This margin is added on top of the regular padding, and only for segment obstacles. It
    ''' applies only while UseSegmentModelObstacles is True.
    ''' </summary>
    Public Property ModelSegmentPaddingCm As Double = 0.01
    Public Property DebugDrawSegmentModelObstacleBoxes As Boolean

    Public Sub New(app As Inventor.Application, sheet As Sheet, view As DrawingView, paddingCm As Double,
                   enableVisualDebug As Boolean, enableTextLog As Boolean, drawRejectedBoxes As Boolean,
                   logObstacles As Boolean, includeOtherViews As Boolean)
        _app = app
        _sheet = sheet
        _view = view
        ' A negative padding becomes 0, so the default padding can never shrink the text window.
        _paddingCm = Math.Max(0.0, paddingCm)
        _visualDebug = enableVisualDebug
        _textLog = enableTextLog
        _drawRejected = drawRejectedBoxes
        _logObstacles = logObstacles
        _includeOtherViews = includeOtherViews
        ' Without an application, _tg stays Nothing. FinishDebug then returns at once, and boxes
        ' for other views cannot be built.
        If app IsNot Nothing Then _tg = app.TransientGeometry
    End Sub

    ''' <summary>
    ''' Czyści przeszkody; z readSheet zbiera je od nowa z arkusza.
    ''' </summary>
    Public Sub ResetObstacles(readSheet As Boolean)
        ' Both lists are cleared first, so calling with readSheet False starts from an empty
        ' obstacle set that only RegisterCreatedNote fills.
        _boxes.Clear()
        _segments.Clear()
        If Not readSheet OrElse _sheet Is Nothing Then Exit Sub

        Try
            ' The Try surrounds the whole loop, so an exception stops reading all remaining
            ' dimensions. A missing property only gives Nothing, which AddBox and AddLineSegment
            ' skip.
            For Each dimObj As Object In _sheet.DrawingDimensions
                AddBox(GetRangeBox(GetObjectProperty(dimObj, "Text")), "dimension_text")
                AddLineSegment(GetObjectProperty(dimObj, "DimensionLine"), "dimension_line")
            Next
        Catch
        End Try

        ' Each note collection is fetched by name. Because the Try is inside the loop, a
        ' collection that fails skips only itself.
        For Each collectionName In {"GeneralNotes", "LeaderNotes", "ChamferNotes", "HoleThreadNotes"}
            Try
                For Each note As Object In CallByName(_sheet.DrawingNotes, collectionName, CallType.Get)
                    AddBox(GetRangeBox(GetObjectProperty(note, "Text")), collectionName)
                    ' For the other note kinds, the range box of the note itself is added as well
                    ' as its text box. Hole and thread notes add only their text box.
                    If collectionName <> "HoleThreadNotes" Then AddBox(GetRangeBox(note), collectionName)
                Next
            Catch
            End Try
        Next

        If _includeOtherViews Then
            Try
                ' Top is the upper edge of a view, so its frame runs from Top - Height up to Top.
                For Each v As DrawingView In _sheet.DrawingViews
                    If v Is _view Then Continue For
                    AddBox(CreateBox(v.Left, v.Top - v.Height, v.Left + v.Width, v.Top), "view_" & v.Name)
                Next
            Catch
            End Try
        End If

        If UseSegmentModelObstacles AndAlso _view IsNot Nothing Then
            Try
                For Each curve As DrawingCurve In _view.DrawingCurves
                    For Each seg As DrawingCurveSegment In curve.Segments
                        ' Each curve segment is stored as a straight line from StartPoint to
                        ' EndPoint, so a curved segment is represented by its chord.
                        AddSegment(seg.StartPoint, seg.EndPoint, "model_segment")
                    Next
                Next
            Catch
            End Try
        End If

        Log("OBSTACLES | view=" & SafeName(_view) & " | boxes=" & _boxes.Count & " | segments=" & _segments.Count)
    End Sub

    ''' <summary>Dokłada okno tekstu utworzonego opisu, żeby kolejne opisy go omijały.</summary>
    Public Sub RegisterCreatedNote(note As HoleThreadNote, label As String)
        If note Is Nothing Then Exit Sub
        ' A created note is read the same way as the existing notes, so later notes on this view
        ' steer around it.
        AddBox(GetRangeBox(GetObjectProperty(note, "Text")), "created_note " & label)
        AddLineSegment(GetObjectProperty(note, "DimensionLine"), "created_note_line")
    End Sub

    ''' <summary>
    ''' Suma nachodzenia okna na przeszkody: dla okien część pola okna tekstu, którą zakrywają, dla
    ''' odcinków długość wewnątrz okna przez szerokość okna. 0 = okno wolne. Ujemny padding oznacza
    ''' padding podany w konstruktorze.
    ''' </summary>
    Public Function ObliczWspolczynnikKolizjiBoxa(box As Box2d, paddingCm As Double) As Double
        If box Is Nothing Then Return 0.0
        ' Example: with paddingCm = -1 and a constructor padding of 0.05, every side of the window
        ' grows by 0.05 cm.
        Dim pad As Double = If(paddingCm < 0.0, _paddingCm, paddingCm)
        Dim x0 = box.MinPoint.X - pad, y0 = box.MinPoint.Y - pad, x1 = box.MaxPoint.X + pad, y1 = box.MaxPoint.Y + pad
        ' The floor keeps the division finite when the padded window has zero area.
        Dim area As Double = Math.Max(0.000001, (x1 - x0) * (y1 - y0))
        Dim score As Double = 0.0

        For Each o In _boxes
            ' Example: window x 0..2, y 0..1 (area 2) and obstacle x 1..3, y 0.5..2. Then ox = 1,
            ' oy = 0.5, and the score grows by 0.25. Overlaps from several obstacles add up, so
            ' the score can exceed 1.
            Dim ox = Math.Min(x1, o.Value.MaxPoint.X) - Math.Max(x0, o.Value.MinPoint.X)
            Dim oy = Math.Min(y1, o.Value.MaxPoint.Y) - Math.Max(y0, o.Value.MinPoint.Y)
            If ox > 0 AndAlso oy > 0 Then score += ox * oy / area
        Next

        Dim segPad As Double = If(UseSegmentModelObstacles, ModelSegmentPaddingCm, 0.0)
        For Each s In _segments
            Dim inside = ClippedLength(s.A, s.B, x0 - segPad, y0 - segPad, x1 + segPad, y1 + segPad)
            ' Example: a horizontal segment crossing a 2 cm wide window edge to edge, with segPad
            ' 0, has 2 cm inside and adds 1.
            If inside > 0 Then score += inside / Math.Max(0.000001, x1 - x0)
        Next
        Return score
    End Function

    ''' <summary>Czy kreska odnośnika a-b (pogrubiona o thicknessCm) przecina którąś przeszkodę.</summary>
    Public Function CzyLeaderOpisuMaKolizje(a As Point2d, b As Point2d, thicknessCm As Double) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Thickness grows each obstacle box instead of the leader. Negative values count as 0.
        Dim t As Double = Math.Max(0.0, thicknessCm)
        For Each o In _boxes
            ' A leader lying completely inside a grown box also has a positive clipped length, so
            ' it counts as a hit.
            If ClippedLength(a, b, o.Value.MinPoint.X - t, o.Value.MinPoint.Y - t, o.Value.MaxPoint.X + t, o.Value.MaxPoint.Y + t) > 0 Then Return True
        Next
        For Each s In _segments
            ' Segment obstacles count only on a strict crossing, and thickness is not applied
            ' here. Touching endpoints and collinear overlap give zero cross products and do not
            ' count.
            If SegmentsCross(a, b, s.A, s.B) Then Return True
        Next
        Return False
    End Function

    Public Sub DebugOdrzuconyBox(box As Box2d)
        ' Rejected windows are kept only when both visual debug and drawing of rejected boxes are
        ' on.
        If _visualDebug AndAlso _drawRejected AndAlso box IsNot Nothing Then _debugRejected.Add(box)
    End Sub

    Public Sub DebugWybranyBox(box As Box2d)
        If _visualDebug AndAlso box IsNot Nothing Then _debugChosen.Add(box)
    End Sub

    ''' <summary>Rysuje zebrane okna debugowe w szkicach arkusza (czerwone odrzucone, zielone wybrane).</summary>
    Public Sub FinishDebug()
        If Not _visualDebug OrElse _sheet Is Nothing OrElse _tg Is Nothing Then Exit Sub
        Dim name As String = DEBUG_PREFIX & SafeName(_view) & "_"
        Try
            DrawRects(name & "REJECTED", _debugRejected, 255, 0, 0)
            DrawRects(name & "CHOSEN", _debugChosen, 0, 200, 0)
            If DebugDrawSegmentModelObstacleBoxes Then
                ' Each segment is drawn as the bounding rectangle of its two endpoints.
                DrawRects(name & "MODEL", _segments.Select(Function(s) CreateBox(s.A.X, s.A.Y, s.B.X, s.B.Y)).ToList(), 150, 50, 50)
            End If
        Catch ex As Exception
            Log("DEBUG DRAW FAIL | " & ex.Message)
        End Try
        ' The lists are cleared even after a failed draw, so the next batch starts empty.
        _debugRejected.Clear()
        _debugChosen.Clear()
    End Sub

    Private Sub DrawRects(name As String, rects As List(Of Box2d), red As Byte, green As Byte, blue As Byte)
        ' An empty list creates no sketch at all.
        If rects.Count = 0 Then Exit Sub
        Dim sketch As DrawingSketch = _sheet.Sketches.Add()
        ' If the rename fails, the sketch keeps the name Inventor gave it.
        Try : sketch.Name = name : Catch : End Try
        Dim color As Color = _app.TransientObjects.CreateColor(red, green, blue, 1.0)
        ' Lines can only be added while the sketch is being edited. Finally leaves edit mode even
        ' when adding a rectangle throws.
        sketch.Edit()
        Try
            For Each r In rects
                ' Each rectangle is added from its two corners, and every sketch line in the
                ' returned collection gets the override colour.
                For Each obj As Object In CType(sketch.SketchLines.AddAsTwoPointRectangle(_tg.CreatePoint2d(r.MinPoint.X, r.MinPoint.Y), _tg.CreatePoint2d(r.MaxPoint.X, r.MaxPoint.Y)), IEnumerable)
                    Dim ln As SketchLine = TryCast(obj, SketchLine)
                    If ln IsNot Nothing Then ln.OverrideColor = color
                Next
            Next
        Finally
            sketch.ExitEdit()
        End Try
    End Sub

    Private Sub AddBox(box As Box2d, kind As String)
        If box Is Nothing Then Exit Sub
        _boxes.Add(New KeyValuePair(Of String, Box2d)(kind, box))
        ' Coordinates use invariant formatting, so log lines read the same under any locale.
        If _logObstacles Then Log("OBSTACLE BOX | kind=" & kind & " | min=(" & F(box.MinPoint.X) & "," & F(box.MinPoint.Y) & ") | max=(" & F(box.MaxPoint.X) & "," & F(box.MaxPoint.Y) & ")")
    End Sub

    Private Sub AddLineSegment(line As Object, kind As String)
        If line Is Nothing Then Exit Sub
        Try
            ' Both endpoints are read late-bound. A failure drops only this one segment.
            AddSegment(CType(CallByName(line, "StartPoint", CallType.Get), Point2d), CType(CallByName(line, "EndPoint", CallType.Get), Point2d), kind)
        Catch
        End Try
    End Sub

    Private Sub AddSegment(a As Point2d, b As Point2d, kind As String)
        If a Is Nothing OrElse b Is Nothing Then Exit Sub
        ' Segments shorter than 0.0001 cm (by the sum of the axis distances) add nothing.
        If Math.Abs(a.X - b.X) + Math.Abs(a.Y - b.Y) < 0.0001 Then Exit Sub
        _segments.Add(New SegmentObstacle With {.A = a, .B = b, .Kind = kind})
    End Sub

    ''' <summary>Długość części odcinka a-b wewnątrz prostokąta (Liang-Barsky).</summary>
    Private Shared Function ClippedLength(a As Point2d, b As Point2d, x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Double
        ' Liang-Barsky: t0 and t1 bound the part of a-b inside the rectangle. The four entries of
        ' p and q test the left, right, bottom and top edges.
        Dim dx = b.X - a.X, dy = b.Y - a.Y
        Dim t0 As Double = 0.0, t1 As Double = 1.0
        Dim p = {-dx, dx, -dy, dy}
        Dim q = {a.X - x0, x1 - a.X, a.Y - y0, y1 - a.Y}
        For i As Integer = 0 To 3
            ' A segment parallel to an edge is either entirely outside that edge (q < 0) or places
            ' no limit on t.
            If Math.Abs(p(i)) < 0.000000001 Then
                If q(i) < 0 Then Return 0.0
            Else
                Dim r = q(i) / p(i)
                ' A negative p means the segment enters through this edge, so t0 rises. A positive
                ' p means it leaves, so t1 falls. Example: a=(-1,0.5), b=(3,0.5) in 0..2 × 0..1
                ' gives t0=0.25 and t1=0.75, so the length is 0.5·4 = 2.
                If p(i) < 0 Then t0 = Math.Max(t0, r) Else t1 = Math.Min(t1, r)
                If t0 > t1 Then Return 0.0
            End If
        Next
        Dim len = Math.Sqrt(dx * dx + dy * dy)
        ' A point-like segment inside the rectangle returns a tiny positive value, so it still
        ' counts as a hit.
        Return If(len < 0.000001, If(t0 <= t1, 0.000001, 0.0), (t1 - t0) * len)
    End Function

    Private Shared Function SegmentsCross(a As Point2d, b As Point2d, c As Point2d, d As Point2d) As Boolean
        Dim d1 = Cross(c, d, a), d2 = Cross(c, d, b), d3 = Cross(a, b, c), d4 = Cross(a, b, d)
        ' The segments cross only when the endpoints of each one lie strictly on opposite sides of
        ' the line through the other.
        Return ((d1 > 0 AndAlso d2 < 0) OrElse (d1 < 0 AndAlso d2 > 0)) AndAlso ((d3 > 0 AndAlso d4 < 0) OrElse (d3 < 0 AndAlso d4 > 0))
    End Function

    Private Shared Function Cross(a As Point2d, b As Point2d, c As Point2d) As Double
        ' Twice the signed area of triangle a-b-c. It is positive when c lies to the left of a→b.
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    Private Function CreateBox(xa As Double, ya As Double, xb As Double, yb As Double) As Box2d
        Dim box As Box2d = _tg.CreateBox2d()
        ' The corners are ordered, so MinPoint is the lower-left corner whatever order the
        ' arguments come in.
        box.MinPoint = _tg.CreatePoint2d(Math.Min(xa, xb), Math.Min(ya, yb))
        box.MaxPoint = _tg.CreatePoint2d(Math.Max(xa, xb), Math.Max(ya, yb))
        Return box
    End Function

    Private Shared Function GetRangeBox(obj As Object) As Box2d
        ' Returns Nothing when the property is missing or is not a Box2d. AddBox then skips it.
        Return TryCast(GetObjectProperty(obj, "RangeBox"), Box2d)
    End Function

    Private Shared Function GetObjectProperty(obj As Object, propertyName As String) As Object
        If obj Is Nothing Then Return Nothing
        Try
            ' Late-bound read. Any exception becomes Nothing, so callers can chain reads without
            ' their own Try.
            Return CallByName(obj, propertyName, CallType.Get)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function SafeName(view As DrawingView) As String
        Try
            ' Returns "-" when there is no view or reading its Name throws, so logging and sketch
            ' naming always get a string.
            Return If(view Is Nothing, "-", view.Name)
        Catch
            Return "-"
        End Try
    End Function

    Private Shared Function F(v As Double) As String
        ' Example: 1.23456 gives "1.235" and 2.0 gives "2", always with a dot as the decimal
        ' separator.
        Return v.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub Log(text As String)
        If _textLog Then RoboLog.LogLineToFileIf(RoboLog.ENABLE_ANNOTATION_COLLISION_LOG, LOG_FILE, "[COLLISION] " & text, LOG_FOLDER)
    End Sub

End Class
