' Finds thread features in Inventor drawing views and labels them with hole/thread notes or with
' diameter dimensions that show the thread designation. PobierzGwintyZWidoku walks the thread
' features of the part behind a view and turns each of their drawing curves into a
' ThreadCurveCandidate. Each candidate holds the curve's sheet box, centre, radius and a
' designation taken from the feature or, failing that, from a temporary note.
' ThreadMatchesDiameterRef pairs candidates with shaft diameter references. DodajOpisGwintuKolowy
' and DodajOpisGwintuKolowyNaZewnetrznejSrednicy label round views, working from the outer circle
' and a concentric thread circle or a matching candidate. Failing Inventor calls are caught in
' most places and become Nothing, 0, an empty string or False.
Option Explicit On

Imports Inventor

Module RoboThreadDimensionHelper

    ''' <summary>
    ''' One drawing curve produced by a thread feature, measured in sheet units, together with the
    ''' designation text that labels it; ZbudujThreadCandidate fills every field except
    ''' DiameterDistance.
    ''' </summary>
    Friend Class ThreadCurveCandidate
        Public Curve As DrawingCurve
        Public ThreadFeature As ThreadFeature
        Public Text As String

        ''' <summary>
        ''' Taken from the curve's Evaluator2D range box, or from its start and end points when the
        ''' box cannot be read; MidX and MidY are the centre of that box.
        ''' </summary>
        Public MinX As Double
        Public MaxX As Double
        Public MinY As Double
        Public MaxY As Double
        Public MidX As Double
        Public MidY As Double

        ''' <summary>
        ''' Center stays Nothing when CenterPoint fails; Radius comes from
        ''' PobierzPromienKrzywejKolowej for every curve, circular or not.
        ''' </summary>
        Public Center As Point2d
        Public Radius As Double
        ''' <summary>
        ''' Parsed from Text by PobierzNominalnaSredniceGwintuMm; it is 0 when the text has no M
        ''' followed by a number.
        ''' </summary>
        Public NominalDiameterMm As Double

        ''' <summary>
        ''' Set by ThreadMatchesDiameterRef: how far the thread's diameters lie from the matched
        ''' diameter reference, in sheet units.
        ''' </summary>
        Public DiameterDistance As Double

        ''' <summary>
        ''' Half the height of the curve's box; for a thread outline seen from the side, its distance
        ''' from the axis.
        ''' </summary>
        Public ReadOnly Property HalfHeight As Double
            Get
                Return (MaxY - MinY) / 2.0
            End Get
        End Property

        ''' <summary>
        ''' Diameter of the drawn thread curve on the sheet: twice the radius of a circular curve,
        ''' otherwise the height of its box.
        ''' </summary>
        Public ReadOnly Property MinorDiameter As Double
            Get
                Return If(Radius > 0, 2.0 * Radius, MaxY - MinY)
            End Get
        End Property

        ''' <summary>
        ''' The drawn diameter scaled by the ISO basic profile, D / (D - 1.0825 P), when the text
        ''' gives size and pitch. Example: "M12x1.25" drawn at 1.0647 gives 1.2. Without a pitch it
        ''' is the drawn diameter.
        ''' </summary>
        Public ReadOnly Property MajorDiameter As Double
            Get
                Dim pitch As Double = PobierzSkokGwintuMm(Text)
                Dim minorMm As Double = NominalDiameterMm - 1.0825 * pitch
                ' Falls back to the drawn diameter when there is no size or pitch, or when the
                ' pitch is so coarse that the basic minor diameter is not positive, e.g. "M1x1"
                ' gives 1 - 1.0825 < 0.
                If NominalDiameterMm <= 0 OrElse pitch <= 0 OrElse minorMm <= 0 Then Return MinorDiameter
                Return MinorDiameter * NominalDiameterMm / minorMm
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Pitch from a designation with an explicit pitch: "M12x1.25" gives 1.25, "M8" gives 0.
    ''' </summary>
    Friend Function PobierzSkokGwintuMm(text As String) As Double
        If String.IsNullOrWhiteSpace(text) Then Return 0
        ' Needs M, a size, a separator x, X or ×, then the pitch in group 1; spaces and a decimal
        ' comma are accepted, and IgnoreCase lets "m8x1" match too.
        Dim m = System.Text.RegularExpressions.Regex.Match(text, "M\s*\d+(?:[.,]\d+)?\s*[xX\u00D7]\s*(\d+(?:[.,]\d+)?)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return 0
        Dim v As Double
        ' The comma is turned into a dot and the invariant culture is used, so "1,25" and "1.25"
        ' both give 1.25 on any system locale.
        If Double.TryParse(m.Groups(1).Value.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then Return v
        Return 0
    End Function

    ''' <summary>
    ''' A thread belongs to a diameter reference of the round view when it is concentric with it
    ''' (where both centres are known) and one of its diameters lies within max(12·tol, 15 %) of
    ''' the reference diameter. The distance found is kept in DiameterDistance.
    ''' </summary>
    Friend Function ThreadMatchesDiameterRef(t As ThreadCurveCandidate, ref As RoboShaftDimensionHelper.ShaftDiameterReference, tol As Double) As Boolean
        If t Is Nothing OrElse ref Is Nothing OrElse ref.DiameterOnSheet <= 0 Then Return False

        ' The concentricity test runs only when both centres are known; its limit is max(5·tol, 5
        ' % of the reference), e.g. tol 0.01 and diameter 2.0 give 0.1.
        If t.Center IsNot Nothing AndAlso ref.Center IsNot Nothing AndAlso
           RoboDimensionGeometryHelper.Dystans2d(t.Center, ref.Center) > Math.Max(tol * 5.0, ref.DiameterOnSheet * 0.05) Then
            Return False
        End If

        ' Both the drawn and the profile-scaled diameter are tried, because the view may show
        ' either edge. Example: reference 1.2, drawn 1.0647 and major 1.2 give distance 0, under
        ' the limit max(0.12, 0.18) = 0.18 for tol 0.01.
        t.DiameterDistance = Math.Min(Math.Abs(t.MajorDiameter - ref.DiameterOnSheet), Math.Abs(t.MinorDiameter - ref.DiameterOnSheet))
        Return t.DiameterDistance <= Math.Max(tol * 12.0, ref.DiameterOnSheet * 0.15)
    End Function

    ''' <summary>
    ''' A curve counts as a thread when the view marks it as a thread edge, or when any face next to
    ''' its model edge was made by a thread feature; an exception in either test counts as no.
    ''' </summary>
    Friend Function CzyKrzywaGwintu(curve As DrawingCurve) As Boolean
        If curve Is Nothing Then Return False

        Try
            If curve.EdgeType = DrawingEdgeTypeEnum.kThreadEdge Then
                Return True
            End If
        Catch
        End Try

        Try
            ' Curves without a model Edge behind them cannot be traced to a feature and are
            ' rejected here.
            Dim edge As Edge = TryCast(curve.ModelGeometry, Edge)
            If edge Is Nothing Then Return False

            For Each face As Face In edge.Faces
                Try
                    Dim feature As PartFeature = face.CreatedByFeature
                    If feature IsNot Nothing AndAlso feature.Type = ObjectTypeEnum.kThreadFeatureObject Then
                        Return True
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Attaches a hole/thread note placed at textPoint to the thread curve, picked at threadPoint
    ''' when one is given. Returns True once the note exists, even if switching it to part units
    ''' fails.
    ''' </summary>
    Friend Function DodajLiniowyOpisGwintu(sheet As Sheet, threadCurve As DrawingCurve, threadPoint As Point2d, textPoint As Point2d) As Boolean
        If sheet Is Nothing OrElse threadCurve Is Nothing OrElse textPoint Is Nothing Then Return False

        Try
            Dim gi As GeometryIntent = Nothing

            If threadPoint IsNot Nothing Then
                gi = sheet.CreateGeometryIntent(threadCurve, threadPoint)
            Else
                gi = sheet.CreateGeometryIntent(threadCurve)
            End If

            If gi Is Nothing Then Return False

            Dim note As HoleThreadNote = sheet.DrawingNotes.HoleThreadNotes.Add(textPoint, gi, True)

            Try
                note.UsePartUnits = True
            Catch
            End Try

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries the outer circle first, at the point nearest the text, and keeps that note only when
    ''' CzyOpisWygladaNaGwint accepts its content. Otherwise it attaches the note to a concentric
    ''' thread circle from ZnajdzKrzywaGwintuKolowaDlaKonturu, picked in the same direction. The
    ''' second note is kept without checking its content.
    ''' </summary>
    Friend Function DodajOpisGwintuKolowy(sheet As Sheet, outerCurve As DrawingCurve, textPoint As Point2d) As Boolean
        If sheet Is Nothing OrElse outerCurve Is Nothing OrElse textPoint Is Nothing Then
            Return False
        End If

        Try
            Dim pointOnOuterCurve As Point2d = WyznaczPunktNaKrzywejKolowejNajblizejTekstu(outerCurve, textPoint)

            If pointOnOuterCurve IsNot Nothing Then
                Dim outerGeometryIntent As GeometryIntent = Nothing

                Try
                    outerGeometryIntent = sheet.CreateGeometryIntent(outerCurve, pointOnOuterCurve)
                Catch
                    outerGeometryIntent = Nothing
                End Try

                If outerGeometryIntent IsNot Nothing Then
                    Dim outerNote As HoleThreadNote = Nothing

                    Try
                        outerNote = sheet.DrawingNotes.HoleThreadNotes.Add(textPoint, outerGeometryIntent, False)
                    Catch
                        outerNote = Nothing
                    End Try

                    If outerNote IsNot Nothing Then
                        Try
                            outerNote.UsePartUnits = True
                        Catch
                        End Try

                        If CzyOpisWygladaNaGwint(outerNote) Then
                            Return True
                        End If

                        Try
                            ' The rejected note is removed so that only one note is left at
                            ' textPoint.
                            outerNote.Delete()
                        Catch
                        End Try
                    End If
                End If
            End If

            Dim threadCurve As DrawingCurve = ZnajdzKrzywaGwintuKolowaDlaKonturu(outerCurve)
            If threadCurve Is Nothing Then
                Return False
            End If

            ' pointOnOuterCurve is Nothing when the first attempt could not place a point; the
            ' direction then comes from the text point.
            Dim pointOnThreadCurve As Point2d =
            WyznaczPunktNaKrzywejKolowejWTymSamymKierunku(
            threadCurve,
            outerCurve,
            pointOnOuterCurve,
            textPoint)

            Dim threadGeometryIntent As GeometryIntent = Nothing

            If pointOnThreadCurve IsNot Nothing Then
                threadGeometryIntent = sheet.CreateGeometryIntent(threadCurve, pointOnThreadCurve)
            Else
                ' Without a point the intent refers to the curve as a whole, and Inventor picks
                ' the attachment point.
                threadGeometryIntent = sheet.CreateGeometryIntent(threadCurve)
            End If

            If threadGeometryIntent Is Nothing Then
                Return False
            End If

            Dim threadNote As HoleThreadNote =
            sheet.DrawingNotes.HoleThreadNotes.Add(
            textPoint,
            threadGeometryIntent,
            False)

            Try
                threadNote.UsePartUnits = True
            Catch
            End Try

            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the note template for the thread-designation tokens first, then the rendered text.
    ''' Either test throwing just moves on, and False means neither matched.
    ''' </summary>
    Private Function CzyOpisWygladaNaGwint(note As HoleThreadNote) As Boolean
        If note Is Nothing Then Return False

        Try
            ' Nothing becomes an empty string, so IndexOf does not throw on a note without a
            ' template.
            Dim formatted As String = If(note.FormattedHoleThreadNote, "")

            If formatted.IndexOf("kThreadDesignationHoleProperty", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If

            If formatted.IndexOf("<THRD>", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If

            If formatted.IndexOf("<THRP>", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Catch
        End Try

        Try
            Dim text As String = If(note.Text.Text, "")

            ' This is a loose check: any text that contains M followed by a number, the letter G,
            ' or UNC or UNF, counts as a thread.
            If System.Text.RegularExpressions.Regex.IsMatch(text, "\bM\s*\d", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                Return True
            End If

            If text.IndexOf("UNC", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If

            If text.IndexOf("UNF", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If

            If text.IndexOf("G", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Projects the text point onto the circle along the ray from the centre. Example: centre
    ''' (0,0), radius 2 and text at (3,4) give d = 5, direction (0.6, 0.8) and point (1.2, 1.6).
    ''' </summary>
    Private Function WyznaczPunktNaKrzywejKolowejNajblizejTekstu(curve As DrawingCurve, textPoint As Point2d) As Point2d
        If curve Is Nothing OrElse textPoint Is Nothing Then Return Nothing

        Try
            Dim center As Point2d = curve.CenterPoint
            If center Is Nothing Then Return Nothing

            Dim radius As Double = PobierzPromienKrzywejKolowej(curve)
            If radius <= 0.0001 Then Return Nothing

            Dim dx As Double = textPoint.X - center.X
            Dim dy As Double = textPoint.Y - center.Y
            Dim d As Double = Math.Sqrt(dx * dx + dy * dy)

            ' A text point on the centre gives no direction, so the diagonal up and to the left is
            ' used instead.
            If d <= 0.0001 Then
                dx = -1
                dy = 1
                d = Math.Sqrt(2)
            End If

            dx /= d
            dy /= d

            ' TransientGeometry is reached through the parents of the curve, up to the
            ' Application.
            Dim tg As TransientGeometry = curve.Parent.Parent.Parent.Application.TransientGeometry
            Return tg.CreatePoint2d(center.X + dx * radius, center.Y + dy * radius)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the direction from the outer centre to pointOnOuter, or to textPoint when that is
    ''' Nothing, and applies it at the thread circle's own centre and radius. The two attachment
    ''' points therefore line up even when the radii differ.
    ''' </summary>
    Private Function WyznaczPunktNaKrzywejKolowejWTymSamymKierunku(
    threadCurve As DrawingCurve,
    outerCurve As DrawingCurve,
    pointOnOuter As Point2d,
    textPoint As Point2d) As Point2d

        If threadCurve Is Nothing Then Return Nothing

        Try
            Dim threadCenter As Point2d = threadCurve.CenterPoint
            If threadCenter Is Nothing Then Return Nothing

            Dim threadRadius As Double = PobierzPromienKrzywejKolowej(threadCurve)
            If threadRadius <= 0.0001 Then Return Nothing

            Dim outerCenter As Point2d = Nothing

            Try
                outerCenter = outerCurve.CenterPoint
            Catch
                ' If the outer curve has no readable centre, the thread centre serves as the
                ' origin of the direction.
                outerCenter = threadCenter
            End Try

            Dim refPoint As Point2d = If(pointOnOuter, textPoint)
            If refPoint Is Nothing Then Return Nothing

            Dim dx As Double = refPoint.X - outerCenter.X
            Dim dy As Double = refPoint.Y - outerCenter.Y
            Dim d As Double = Math.Sqrt(dx * dx + dy * dy)

            ' A reference point lying on the outer centre has no direction; the caller then
            ' attaches to the whole curve.
            If d <= 0.0001 Then Return Nothing

            dx /= d
            dy /= d

            Dim tg As TransientGeometry = threadCurve.Parent.Parent.Parent.Application.TransientGeometry
            Return tg.CreatePoint2d(threadCenter.X + dx * threadRadius, threadCenter.Y + dy * threadRadius)

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the outer curve itself when it is already a thread curve. Otherwise it searches the
    ''' view for thread circles or arcs whose centre is within 0.05 sheet units of the outer centre.
    ''' </summary>
    Private Function ZnajdzKrzywaGwintuKolowaDlaKonturu(outerCurve As DrawingCurve) As DrawingCurve
        If outerCurve Is Nothing Then Return Nothing

        If CzyKrzywaGwintu(outerCurve) Then
            Return outerCurve
        End If

        Dim view As DrawingView = Nothing

        Try
            view = outerCurve.Parent
        Catch
        End Try

        If view Is Nothing Then Return Nothing

        Dim outerCenter As Point2d = PobierzSrodekKrzywejKolowej(outerCurve)
        If outerCenter Is Nothing Then Return Nothing

        Dim candidates As New List(Of DrawingCurve)

        For Each c As DrawingCurve In view.DrawingCurves()

            Try
                If Not CzyKrzywaGwintu(c) Then Continue For

                Select Case c.CurveType
                    Case CurveTypeEnum.kCircleCurve,
                     CurveTypeEnum.kCircularArcCurve

                    Case Else
                        Continue For
                End Select

                Dim cCenter As Point2d = PobierzSrodekKrzywejKolowej(c)
                If cCenter Is Nothing Then Continue For

                Dim d As Double = Dystans2d(cCenter, outerCenter)

                ' ten sam środek lub prawie ten sam
                If d <= 0.05 Then
                    candidates.Add(c)
                End If

            Catch
            End Try
        Next

        ' Candidates are ordered by how close their radius is to the outer radius, with the larger
        ' radius winning ties. If the outer radius reads as 0, the smallest circle comes first.
        Dim outerRadius As Double = PobierzPromienKrzywejKolowej(outerCurve)

        Return candidates _
        .OrderBy(Function(c) Math.Abs(PobierzPromienKrzywejKolowej(c) - outerRadius)) _
        .ThenByDescending(Function(c) PobierzPromienKrzywejKolowej(c)) _
        .FirstOrDefault()
    End Function

    Private Function PobierzSrodekKrzywejKolowej(curve As DrawingCurve) As Point2d
        If curve Is Nothing Then Return Nothing

        Try
            Return curve.CenterPoint
        Catch
            Return Nothing
        End Try
    End Function

    Private Function PobierzPromienKrzywejKolowej(curve As DrawingCurve) As Double
        If curve Is Nothing Then Return 0

        ' 1. Najlepsza ścieżka:
        ' środek krzywej + punkt środkowy krzywej.
        ' Dla okręgu/łuku kołowego odległość środka od punktu bokowego
        ' jest promieniem niezależnie od orientacji widoku.
        Try
            If curve.CenterPoint IsNot Nothing AndAlso curve.MidPoint IsNot Nothing Then
                Return curve.CenterPoint.DistanceTo(curve.MidPoint)
            End If
        Catch
        End Try

        ' 2. Fallback gdy MidPoint nie jest dostępny.
        ' Bierzemy największy wymiar bounding box / 2.
        Try
            Dim box = curve.Evaluator2D.RangeBox

            Dim w = box.MaxPoint.X - box.MinPoint.X
            Dim h = box.MaxPoint.Y - box.MinPoint.Y

            Return Math.Max(w, h) / 2.0
        Catch
        End Try

        ' Both attempts failed; callers treat any radius up to 0.0001 as no usable circle.
        Return 0
    End Function

    ''' <summary>
    ''' Only part views yield candidates; for any other referenced document the list is empty. A
    ''' feature or curve that throws is skipped, not the whole view.
    ''' </summary>
    Friend Function PobierzGwintyZWidoku(sheet As Sheet, view As DrawingView) As List(Of ThreadCurveCandidate)
        Dim result As New List(Of ThreadCurveCandidate)

        If sheet Is Nothing OrElse view Is Nothing Then Return result

        Try
            Dim partDoc As PartDocument = TryCast(view.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
            If partDoc Is Nothing Then Return result

            For Each threadFeature As ThreadFeature In partDoc.ComponentDefinition.Features.ThreadFeatures

                Dim threadCurves As DrawingCurvesEnumerator = Nothing

                Try
                    threadCurves = view.DrawingCurves(threadFeature)
                Catch
                    threadCurves = Nothing
                End Try

                ' DrawingCurves(feature) lists only the curves this thread feature produces in the
                ' view, so features hidden in it add nothing.
                If threadCurves Is Nothing OrElse threadCurves.Count = 0 Then Continue For

                For Each threadCurve As DrawingCurve In threadCurves
                    Try
                        Dim candidate As ThreadCurveCandidate = ZbudujThreadCandidate(sheet, threadCurve, threadFeature)
                        If candidate IsNot Nothing Then
                            result.Add(candidate)
                        End If
                    Catch
                    End Try
                Next

            Next

        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when neither the box nor the designation can be found, so every candidate in
    ''' the list has non-empty Text.
    ''' </summary>
    Private Function ZbudujThreadCandidate(sheet As Sheet, curve As DrawingCurve, threadFeature As ThreadFeature) As ThreadCurveCandidate
        If sheet Is Nothing OrElse curve Is Nothing Then Return Nothing

        Dim minX As Double = 0
        Dim maxX As Double = 0
        Dim minY As Double = 0
        Dim maxY As Double = 0

        Try
            Dim box = curve.Evaluator2D.RangeBox
            minX = box.MinPoint.X
            maxX = box.MaxPoint.X
            minY = box.MinPoint.Y
            maxY = box.MaxPoint.Y
        Catch
            ' Without a range box the chord between the endpoints stands in for the box.
            Try
                minX = Math.Min(curve.StartPoint.X, curve.EndPoint.X)
                maxX = Math.Max(curve.StartPoint.X, curve.EndPoint.X)
                minY = Math.Min(curve.StartPoint.Y, curve.EndPoint.Y)
                maxY = Math.Max(curve.StartPoint.Y, curve.EndPoint.Y)
            Catch
                Return Nothing
            End Try
        End Try

        Dim text As String = PobierzOznaczenieGwintuZFeature(threadFeature)
        If String.IsNullOrWhiteSpace(text) Then
            ' The fallback creates a note on the sheet and deletes it again, so the sheet briefly
            ' changes.
            text = PobierzTekstGwintuZNatywnejNotatki(sheet, curve)
            text = OczyscOpisGwintu(text)
        End If

        If String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim center As Point2d = Nothing
        Dim radius As Double = 0

        Try
            center = curve.CenterPoint
            radius = PobierzPromienKrzywejKolowej(curve)
        Catch
        End Try

        Return New ThreadCurveCandidate() With {
        .Curve = curve,
        .ThreadFeature = threadFeature,
        .Text = text,
        .MinX = minX,
        .MaxX = maxX,
        .MinY = minY,
        .MaxY = maxY,
        .MidX = (minX + maxX) / 2.0,
        .MidY = (minY + maxY) / 2.0,
        .Center = center,
        .Radius = radius,
        .NominalDiameterMm = PobierzNominalnaSredniceGwintuMm(text)
    }
    End Function

    ''' <summary>
    ''' Reads the first M followed by a number, e.g. "M12x1.25" gives 12 and "M 8,5" gives 8.5; text
    ''' without such an M gives 0.
    ''' </summary>
    Friend Function PobierzNominalnaSredniceGwintuMm(text As String) As Double
        If String.IsNullOrWhiteSpace(text) Then Return 0

        Dim m = System.Text.RegularExpressions.Regex.Match(
        text,
        "M\s*(\d+([,.]\d+)?)",
        System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        If Not m.Success Then Return 0

        Dim s As String = m.Groups(1).Value.Replace(",", ".")
        Dim v As Double = 0

        If Double.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v) Then
            Return v
        End If

        Return 0
    End Function

    ''' <summary>
    ''' ThreadDesignation is read by late binding on ThreadInfo, so any thread-info object exposing
    ''' that property works. Every failure yields "".
    ''' </summary>
    Private Function PobierzOznaczenieGwintuZFeature(threadFeature As ThreadFeature) As String
        If threadFeature Is Nothing Then Return ""

        Try
            Dim info As Object = threadFeature.ThreadInfo
            If info Is Nothing Then Return ""

            Dim text As String = ""

            Try
                text = CStr(CallByName(info, "ThreadDesignation", CallType.Get))
            Catch
                text = ""
            End Try

            text = OczyscOpisGwintu(text)

            Return text
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Trace for "M10x1 - 6H": the spaced dash is joined, giving "M10x1-6H". The class suffix is
    ''' then stripped, giving "M10x1". The match is upper-cased to "M10X1" and the X lowered again,
    ''' giving "M10x1".
    ''' </summary>
    Private Function OczyscOpisGwintu(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        text = text.Trim()

        ' technologia rozbita od średnicy
        text = text.Replace(" - ", "-").Trim()

        ' usuń samą technologię, bez średnicy
        text = System.Text.RegularExpressions.Regex.Replace(
        text,
        "\s*-\s*\d+[A-Za-z]+$",
        "",
        System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim()

        Dim m As System.Text.RegularExpressions.Match =
        System.Text.RegularExpressions.Regex.Match(
        text,
        "M\d+([xX]\d+([,.]\d+)?)?",
        System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        If m.Success Then
            Return m.Value.ToUpperInvariant().Replace("X", "x")
        End If

        ' jeżeli technologia została sama, nie zwracaj jej jako opisu gwintu
        If System.Text.RegularExpressions.Regex.IsMatch(text, "^-?\d+[A-Za-z]+$") Then
            Return ""
        End If

        ' Text without an M-size, e.g. "G1/4", is returned trimmed as it is.
        Return text
    End Function

    ''' <summary>
    ''' Lets Inventor format a hole/thread note for the curve, reads its text and deletes it. The
    ''' note is deleted on the normal path and in the Catch, so it does not stay on the sheet.
    ''' </summary>
    Friend Function PobierzTekstGwintuZNatywnejNotatki(sheet As Sheet, threadCurve As DrawingCurve) As String
        If sheet Is Nothing OrElse threadCurve Is Nothing Then Return ""

        Dim tempNote As HoleThreadNote = Nothing

        Try
            Dim p As Point2d = PobierzBezpiecznyPunktKrzywej(threadCurve)
            If p Is Nothing Then Return ""

            ' The point is copied before it is shifted by 10 sheet units in X and Y, so the
            ' curve's own point object is not moved.
            p = p.Copy()
            p.X += 10
            p.Y += 10

            tempNote = sheet.DrawingNotes.HoleThreadNotes.Add(
            p,
            threadCurve,
            False)

            Try
                tempNote.UsePartUnits = True
            Catch
            End Try

            Dim text As String = ""
            Try
                text = tempNote.Text.Text
            Catch
                text = ""
            End Try

            Try
                tempNote.Delete()
            Catch
            End Try

            Return If(text, "").Trim()

        Catch
            Try
                If tempNote IsNot Nothing Then tempNote.Delete()
            Catch
            End Try

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Tries the curve midpoint, then its centre, then the midpoint of its endpoints, then the
    ''' centre of its range box; it gives Nothing only when all four fail.
    ''' </summary>
    Private Function PobierzBezpiecznyPunktKrzywej(curve As DrawingCurve) As Point2d
        If curve Is Nothing Then Return Nothing

        Try
            If curve.MidPoint IsNot Nothing Then
                Return curve.MidPoint
            End If
        Catch
        End Try

        Try
            If curve.CenterPoint IsNot Nothing Then
                Return curve.CenterPoint
            End If
        Catch
        End Try

        Try
            If curve.StartPoint IsNot Nothing AndAlso curve.EndPoint IsNot Nothing Then
                Dim tg As TransientGeometry = curve.Parent.Parent.Parent.Application.TransientGeometry
                Return tg.CreatePoint2d((curve.StartPoint.X + curve.EndPoint.X) / 2.0, (curve.StartPoint.Y + curve.EndPoint.Y) / 2.0)
            End If
        Catch
        End Try

        Try
            Dim box = curve.Evaluator2D.RangeBox
            Dim tg As TransientGeometry = curve.Parent.Parent.Parent.Application.TransientGeometry

            Return tg.CreatePoint2d((box.MinPoint.X + box.MaxPoint.X) / 2.0, (box.MinPoint.Y + box.MaxPoint.Y) / 2.0)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a diameter dimension to the outer circle and shows the designation of the thread whose
    ''' nominal size fits the circle, instead of the measured value.
    ''' </summary>
    Friend Function DodajOpisGwintuKolowyNaZewnetrznejSrednicy(sheet As Sheet, outerCurve As DrawingCurve, textPoint As Point2d) As Boolean
        If sheet Is Nothing OrElse outerCurve Is Nothing OrElse textPoint Is Nothing Then Return False

        Try
            Dim view As DrawingView = outerCurve.Parent
            If view Is Nothing Then Return False

            Dim outerCenter As Point2d = PobierzSrodekKrzywejKolowej(outerCurve)
            If outerCenter Is Nothing Then Return False

            Dim outerRadius As Double = PobierzPromienKrzywejKolowej(outerCurve)
            If outerRadius <= 0.0001 Then Return False

            Dim threadCandidates As List(Of ThreadCurveCandidate) = PobierzGwintyZWidoku(sheet, view)

            Dim viewScale As Double = 1.0
            Try
                If view.Scale > 0 Then viewScale = view.Scale
            Catch
                viewScale = 1.0
            End Try

            ' Sheet diameter divided by the view scale gives the model size in centimetres,
            ' Inventor's internal unit, and ×10 turns it into mm. Example: radius 1.2 at scale 2
            ' gives 2.4 / 2 × 10 = 12 mm.
            Dim expectedThreadDiameterMm As Double = outerRadius * 2.0 / viewScale * 10.0

            Dim bestCandidate As ThreadCurveCandidate =
            threadCandidates _
            .Where(Function(t)
                       ' A thread qualifies when it is concentric within 0.05 and its nominal size
                       ' is within max(0.15 mm, 4 %) of the expected size. For M12 the limit is
                       ' 0.48 mm, so 12.3 mm still matches.
                       Return t.Center IsNot Nothing AndAlso
                       t.NominalDiameterMm > 0 AndAlso
                       Dystans2d(t.Center, outerCenter) <= 0.05 AndAlso
                       Math.Abs(t.NominalDiameterMm - expectedThreadDiameterMm) <= Math.Max(0.15, t.NominalDiameterMm * 0.04)
                   End Function) _
            .OrderBy(Function(t) Math.Abs(t.NominalDiameterMm - expectedThreadDiameterMm)) _
            .FirstOrDefault()

            If bestCandidate Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(bestCandidate.Text) Then Return False

            Dim outerGeometryIntent As GeometryIntent =
            sheet.CreateGeometryIntent(outerCurve)

            Dim diameterDim As DiameterGeneralDimension =
            sheet.DrawingDimensions.GeneralDimensions.AddDiameter(
            textPoint,
            outerGeometryIntent,
            False,
            True,
            False)

            Try
                ' The measured value is hidden so that only the designation written into
                ' FormattedText is shown.
                diameterDim.HideValue = True
            Catch
            End Try

            Try
                ' FormattedText is read as markup, so characters such as & or < in the designation
                ' are escaped first.
                diameterDim.Text.FormattedText = EscapeXml(bestCandidate.Text)
            Catch
            End Try

            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' &amp; is replaced first, so the entities added by the later replacements are not escaped a
    ''' second time; e.g. "a&lt;b" gives "a&amp;lt;b".
    ''' </summary>
    Private Function EscapeXml(text As String) As String
        If text Is Nothing Then Return ""

        Return text _
        .Replace("&", "&amp;") _
        .Replace("<", "&lt;") _
        .Replace(">", "&gt;") _
        .Replace("""", "&quot;") _
        .Replace("'", "&apos;")
    End Function

End Module
