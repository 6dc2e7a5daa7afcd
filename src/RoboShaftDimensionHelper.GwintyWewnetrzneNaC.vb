' Adds symmetric diameter dimensions for internal threads in a section view named C and labels
' each one with its thread designation. The public function collects thread curve candidates from
' the view, keeps the internal ones, finds the horizontal centerline nearest the view's vertical
' middle, and groups the candidates by thread feature name or text. For each group it skips a
' nominal size already written in a general dimension or hole thread note on the sheet, picks the
' curve lying one nominal radius from the axis, and dimensions it against the centerline. A
' dimension whose measured value matches neither the nominal diameter nor its half is deleted, and
' the rest get formatted text built from the thread text. The classes at the end hold shaft lines,
' segments and chord data as plain fields with a few derived properties.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Inventor

Partial Module RoboShaftDimensionHelper

    ''' <summary>
    ''' Returns how many dimensions were created. It returns 0 when any argument is Nothing, the
    ''' view name is not C (case ignored), the view is not a section view, no candidates or no
    ''' internal threads are found, or no horizontal centerline is found.
    ''' </summary>
    Public Function WymiarujGwintyWewnetrzneSymetrycznieNaC(
        inventorApp As Inventor.Application,
        sheet As Inventor.Sheet,
        view As Inventor.DrawingView,
        Optional enableLog As Boolean = True) As Integer

        If inventorApp Is Nothing OrElse sheet Is Nothing OrElse view Is Nothing Then Return 0
        If Not String.Equals(view.Name, "C", StringComparison.OrdinalIgnoreCase) Then Return 0
        If view.ViewType <> Inventor.DrawingViewTypeEnum.kSectionDrawingViewType Then Return 0

        ' Logging needs both the caller's flag and the global switch, and every Log call below is
        ' also guarded by the global switch.
        enableLog = enableLog AndAlso RoboLog.ENABLE_ROBOSHAFT_DIM_LOG

        Dim thread As List(Of RoboThreadDimensionHelper.ThreadCurveCandidate) =
            RoboThreadDimensionHelper.PobierzGwintyZWidoku(sheet, view)

        If thread Is Nothing OrElse thread.Count = 0 Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "THREAD SYMM C SKIP | no thread candidates")
            Return 0
        End If

        Dim internalThreads As List(Of RoboThreadDimensionHelper.ThreadCurveCandidate) =
            thread.Where(Function(candidate) CzyGwintWewnetrzny(candidate)).ToList()

        If internalThreads.Count = 0 Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "THREAD SYMM C SKIP | no internal threads")
            Return 0
        End If

        Dim axisLine As Inventor.Centerline =
            ZnajdzPoziomaOsWidokuC(sheet, view)

        If axisLine Is Nothing Then
            If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then Log(enableLog, "THREAD SYMM C SKIP | horizontal centerline not found")
            Return 0
        End If

        Dim tg As TransientGeometry = inventorApp.TransientGeometry
        ' The centerline passed a near-horizontal test (Y difference at most 0.02), so averaging
        ' its end Y values gives the axis height used for every group.
        Dim axisY As Double = (axisLine.StartPoint.Y + axisLine.EndPoint.Y) / 2.0R
        Dim createdCount As Integer = 0

        ' Grouping ignores case, and each group yields at most one dimension. Candidates with no
        ' feature name and no text all share the empty key and form a single group.
        Dim threadGroups =
            internalThreads.GroupBy(Function(candidate) KluczGwintu(candidate), StringComparer.OrdinalIgnoreCase)

        For Each threadGroup In threadGroups

            Dim candidateInGroup As RoboThreadDimensionHelper.ThreadCurveCandidate =
                threadGroup.FirstOrDefault()

            If candidateInGroup Is Nothing Then Continue For

            ' The first candidate supplies the nominal diameter and the label text for the whole
            ' group.
            Dim nominalDiameterMm As Double = candidateInGroup.NominalDiameterMm

            If nominalDiameterMm <= 0 Then Continue For

            ' The search covers every general dimension and hole thread note on the sheet, so a
            ' matching label in any view causes this thread to be skipped.
            Dim threadAlreadyDescribed As Boolean = CzyNominalGwintuJuzOpisany(sheet, nominalDiameterMm)

            If threadAlreadyDescribed Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "THREAD SYMM C SKIP | already described | text=" & candidateInGroup.Text)
                End If
                Continue For
            End If

            Dim scale As Double = Math.Abs(view.Scale)
            ' A zero or near-zero view scale falls back to 1 so the expected radius never
            ' collapses to 0.
            If scale <= 0.000001 Then scale = 1.0R

            ' Millimetres are divided by 10 to get centimetres, Inventor's internal length unit.
            ' For M12 at scale 0.5: 1.2 cm, expected radius 1.2 × 0.5 / 2 = 0.3, tolerance
            ' max(0.05, 0.045) = 0.05.
            Dim nominalDiameterOnSheet As Double = nominalDiameterMm / 10.0R
            Dim expectedRadiusOnSheet As Double = nominalDiameterOnSheet * scale / 2.0R
            Dim tolerance As Double = Math.Max(0.05R, expectedRadiusOnSheet * 0.15R)

            ' Only curves whose half height is within tolerance of the expected radius qualify.
            ' The closest one wins, and on a tie the curve with the higher MidY wins, so the upper
            ' side is preferred.
            Dim sideCandidate As RoboThreadDimensionHelper.ThreadCurveCandidate =
                threadGroup _
                    .Where(Function(candidate) Math.Abs(Math.Abs(candidate.HalfHeight) - expectedRadiusOnSheet) <= tolerance) _
                    .OrderBy(Function(candidate) Math.Abs(Math.Abs(candidate.HalfHeight) - expectedRadiusOnSheet)) _
                    .ThenByDescending(Function(candidate) candidate.MidY) _
                    .FirstOrDefault()

            If sideCandidate Is Nothing Then
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "THREAD SYMM C SKIP | no side curve | text=" & candidateInGroup.Text &
                        " | expectedRadiusSheet=" & F(expectedRadiusOnSheet))
                End If
                Continue For
            End If

            Dim sideMidPoint As Inventor.Point2d = Nothing
            ' Reading MidPoint can throw for some curves. The candidate's stored MidX and MidY are
            ' then used instead.
            Try
                sideMidPoint = sideCandidate.Curve.MidPoint
            Catch
            End Try

            If sideMidPoint Is Nothing Then
                sideMidPoint = tg.CreatePoint2d(sideCandidate.MidX, sideCandidate.MidY)
            End If

            ' The axis point shares the side point's X, so both intents lie on one vertical line
            ' across the axis.
            Dim axisPoint As Inventor.Point2d =
                tg.CreatePoint2d(sideMidPoint.X, axisY)

            Dim sideIntent As Inventor.GeometryIntent = Nothing
            Dim axisIntent As Inventor.GeometryIntent = Nothing

            Try
                ' If either intent fails, this group is skipped without creating a dimension.
                sideIntent = sheet.CreateGeometryIntent(sideCandidate.Curve, sideMidPoint)
                axisIntent = sheet.CreateGeometryIntent(axisLine, axisPoint)
            Catch ex As Exception
                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "THREAD SYMM C SKIP | intent creation failed | " & ex.Message)
                End If
                Continue For
            End Try

            ' The text X is clamped to lie at least 0.5 inside the view's left and right edges.
            ' For Left 10 and Width 8, X is kept within 10.5 to 17.5.
            Dim textX As Double =
                Math.Max(view.Left + 0.5R, Math.Min(sideMidPoint.X, view.Left + view.Width - 0.5R))

            Dim textY As Double
            ' The text goes 0.8 outside the view, above the top edge for a curve on or above the
            ' axis and below the bottom edge otherwise.
            If sideMidPoint.Y >= axisY Then
                textY = view.Top + 0.8R
            Else
                textY = view.Top - view.Height - 0.8R
            End If

            Dim textPoint As Inventor.Point2d = tg.CreatePoint2d(textX, textY)

            Dim newDimension As Inventor.LinearGeneralDimension = Nothing

            Try
                ' The symmetric type measures from the thread curve across the centerline, so the
                ' shown value is the diameter rather than the distance to the axis.
                newDimension = sheet.DrawingDimensions.GeneralDimensions.AddLinear(
                    textPoint,
                    sideIntent,
                    axisIntent,
                    Inventor.DimensionTypeEnum.kSymmetricDimensionType,
                    True,
                    System.Reflection.Missing.Value,
                    System.Reflection.Missing.Value)

                ' NaN marks a ModelValue that could not be read, and such a dimension is kept
                ' without checking its value.
                Dim actualModelValue As Double = Double.NaN

                Try
                    actualModelValue = CType(CallByName(newDimension, "ModelValue", CallType.Get), Double)
                Catch
                End Try

                ' The value is accepted if it equals the diameter, or if double the value equals
                ' it. For M12: tolerance max(0.02, 0.036) = 0.036, so 1.2 ± 0.036 or 0.6 ± 0.018
                ' pass.
                Dim valueTolerance As Double = Math.Max(0.02R, nominalDiameterOnSheet * 0.03R)

                Dim distanceOk As Boolean =
                    Double.IsNaN(actualModelValue) OrElse
                    Math.Abs(actualModelValue - nominalDiameterOnSheet) <= valueTolerance OrElse
                    Math.Abs(actualModelValue * 2.0R - nominalDiameterOnSheet) <= valueTolerance

                If Not distanceOk Then
                    If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                        Log(enableLog, "THREAD SYMM C DELETE | wrong value | expected=" & F(nominalDiameterOnSheet) &
                            " | actual=" & F(actualModelValue))
                    End If

                    ' A mismatched dimension is removed and is not counted.
                    newDimension.Delete()
                    Continue For
                End If

                ' The label replaces the leading M and number with the live dimension value and
                ' keeps the rest of the first candidate's text.
                newDimension.Text.FormattedText = BudujFormattedTextGwintuSymetrycznego(candidateInGroup.Text)

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "THREAD SYMM C OK | text=" & candidateInGroup.Text &
                        " | nominalMm=" & F(nominalDiameterMm) &
                        " | actualModel=" & F(actualModelValue))
                End If

                createdCount += 1

            Catch ex As Exception
                ' Any failure after AddLinear removes the half-made dimension so no unlabelled
                ' dimension remains. If AddLinear itself threw, newDimension is still Nothing and
                ' nothing is deleted.
                Try
                    If newDimension IsNot Nothing Then newDimension.Delete()
                Catch
                End Try

                If RoboLog.ENABLE_ROBOSHAFT_DIM_LOG Then
                    Log(enableLog, "THREAD SYMM C FAIL | text=" & candidateInGroup.Text & " | " & ex.Message)
                End If
            End Try

        Next

        Return createdCount

    End Function

    ''' <summary>
    ''' First tries the typed Internal property, then the same property through late binding. It
    ''' returns False for a missing feature or when both attempts throw.
    ''' </summary>
    Private Function CzyGwintWewnetrzny(candidate As RoboThreadDimensionHelper.ThreadCurveCandidate) As Boolean

        If candidate Is Nothing OrElse candidate.ThreadFeature Is Nothing Then Return False

        Try
            Return candidate.ThreadFeature.ThreadInfo.Internal
        Catch
        End Try

        Try
            Return CBool(CallByName(candidate.ThreadFeature.ThreadInfo, "Internal", CallType.Get))
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The key is the thread feature name when it can be read and is not blank, otherwise the
    ''' candidate text, and otherwise the empty string.
    ''' </summary>
    Private Function KluczGwintu(candidate As RoboThreadDimensionHelper.ThreadCurveCandidate) As String

        If candidate Is Nothing Then Return ""

        Try
            If candidate.ThreadFeature IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(candidate.ThreadFeature.Name) Then
                Return candidate.ThreadFeature.Name
            End If
        Catch
        End Try

        Return If(candidate.Text, "")

    End Function

    ''' <summary>
    ''' Keeps visible centerlines that are horizontal and lie within 0.2 of the view's horizontal
    ''' span and vertical span. It returns the one nearest the view's vertical middle, or Nothing
    ''' when none qualify.
    ''' </summary>
    Private Function ZnajdzPoziomaOsWidokuC(sheet As Inventor.Sheet, view As Inventor.DrawingView) As Inventor.Centerline

        If sheet Is Nothing OrElse view Is Nothing Then Return Nothing

        Dim candidates As New List(Of Inventor.Centerline)

        For Each centerLine As Inventor.Centerline In sheet.Centerlines
            Try
                If centerLine Is Nothing OrElse Not centerLine.Visible OrElse
                   centerLine.StartPoint Is Nothing OrElse centerLine.EndPoint Is Nothing Then
                    Continue For
                End If

                Dim deltaX As Double = Math.Abs(centerLine.EndPoint.X - centerLine.StartPoint.X)
                Dim deltaY As Double = Math.Abs(centerLine.EndPoint.Y - centerLine.StartPoint.Y)

                ' Horizontal means a Y change of at most 0.02 and an X change of more than 0.02,
                ' which rules out vertical lines and near-zero-length lines.
                If deltaY > 0.02R OrElse deltaX <= 0.02R Then Continue For

                Dim minX As Double = Math.Min(centerLine.StartPoint.X, centerLine.EndPoint.X)
                Dim maxX As Double = Math.Max(centerLine.StartPoint.X, centerLine.EndPoint.X)
                Dim midY As Double = (centerLine.StartPoint.Y + centerLine.EndPoint.Y) / 2.0R
                Dim viewBottom As Double = view.Top - view.Height

                If maxX < view.Left - 0.2R OrElse minX > view.Left + view.Width + 0.2R Then Continue For
                If midY < viewBottom - 0.2R OrElse midY > view.Top + 0.2R Then Continue For

                candidates.Add(centerLine)
            Catch
            End Try
        Next

        ' Ties in distance to the view middle are broken by the longest line.
        Return candidates _
            .OrderBy(Function(centerLine) Math.Abs((centerLine.StartPoint.Y + centerLine.EndPoint.Y) / 2.0R - (view.Top - view.Height / 2.0R))) _
            .ThenByDescending(Function(centerLine) Math.Abs(centerLine.EndPoint.X - centerLine.StartPoint.X)) _
            .FirstOrDefault()

    End Function

    Private Function CzyNominalGwintuJuzOpisany(sheet As Inventor.Sheet, nominalDiameterMm As Double) As Boolean

        If sheet Is Nothing OrElse nominalDiameterMm <= 0 Then Return False

        ' The nominal value is written with at most three decimals in invariant form, so 12.0
        ' gives 12 and 8.1234 gives 8.123.
        Dim nominalText As String = nominalDiameterMm.ToString("0.###", CultureInfo.InvariantCulture)
        ' Both a dot and a comma are accepted as the decimal sign. For 12.5 the pattern becomes
        ' M\s*12[\.,]5(?![\.,]?\d). The lookahead stops M1 from matching the text M12 or M1.5.
        Dim nominalPattern As String = Regex.Escape(nominalText).Replace("\.", "[\.,]")
        Dim pattern As String = "(?i)M\s*" & nominalPattern & "(?![\.,]?\d)"

        Try
            ' An exception while enumerating stops this collection quietly, and the search moves
            ' on to hole thread notes.
            For Each dimensionObject As Object In sheet.DrawingDimensions.GeneralDimensions
                Dim dimensionText As String = PobierzTekstAdnotacji(dimensionObject)
                If Regex.IsMatch(dimensionText, pattern) Then Return True
            Next
        Catch
        End Try

        Try
            For Each noteObject As Object In sheet.DrawingNotes.HoleThreadNotes
                Dim noteText As String = PobierzTekstAdnotacji(noteObject)
                If Regex.IsMatch(noteText, pattern) Then Return True
            Next
        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the plain text and the formatted text of the annotation's Text object joined by a
    ''' space, so a match in either one counts. Each part becomes empty if it cannot be read, and
    ''' the whole result is empty if Text is missing.
    ''' </summary>
    Private Function PobierzTekstAdnotacji(annotationObject As Object) As String

        If annotationObject Is Nothing Then Return ""

        Try
            Dim textObject As Object = CallByName(annotationObject, "Text", CallType.Get)
            If textObject Is Nothing Then Return ""

            Dim plainText As String = ""
            Try
                plainText = CStr(CallByName(textObject, "Text", CallType.Get))
            Catch
            End Try

            Dim formattedText As String = ""
            Try
                formattedText = CStr(CallByName(textObject, "FormattedText", CallType.Get))
            Catch
            End Try

            Return plainText & " " & formattedText
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' For the text M12x1.5-6H, the suffix is x1.5-6H and the result is
    ''' M&lt;DimensionValue/&gt;x1.5-6H. Text that does not start with M and a number gives just
    ''' M&lt;DimensionValue/&gt;.
    ''' </summary>
    Private Function BudujFormattedTextGwintuSymetrycznego(threadText As String) As String

        Dim suffix As String = ""

        If Not String.IsNullOrWhiteSpace(threadText) Then
            Dim threadMatch As Match = Regex.Match(threadText, "^\s*M\s*\d+(?:[\.,]\d+)?(.*)$", RegexOptions.IgnoreCase)
            If threadMatch.Success Then suffix = threadMatch.Groups(1).Value
        End If

        Return "M<DimensionValue/>" & EscapeXmlDlaGwintuSymetrycznego(suffix)

    End Function

    Private Function EscapeXmlDlaGwintuSymetrycznego(value As String) As String

        If value Is Nothing Then Return ""

        ' The ampersand is replaced first so the entities added by the later replacements are not
        ' escaped a second time.
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")

    End Function

    Friend Class ShaftDiameterReference
        Public Curve As Inventor.DrawingCurve
        Public Center As Inventor.Point2d
        Public DiameterOnSheet As Double
        Public DiameterMm As Double
        Public ThreadCandidate As RoboThreadDimensionHelper.ThreadCurveCandidate
        Public IsFullCircle As Boolean
        Public IsReliableArc As Boolean
        Public SourceText As String

        Public ReadOnly Property HasThread As Boolean
            Get
                ' A thread counts only when a candidate exists and its text is not blank.
                Return ThreadCandidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ThreadCandidate.Text)
            End Get
        End Property
    End Class

    Private Class ShaftLine
        Public Curve As Inventor.DrawingCurve
        Public Segment As Inventor.DrawingCurveSegment
        Public X1 As Double
        Public Y1 As Double
        Public X2 As Double
        Public Y2 As Double
        Public MinX As Double
        Public MaxX As Double
        Public MinY As Double
        Public MaxY As Double
        Public Length As Double
        Public IsThreadLine As Boolean

        Public ReadOnly Property MidX As Double
            Get
                Return (X1 + X2) / 2.0R
            End Get
        End Property

        Public ReadOnly Property MidY As Double
            Get
                Return (Y1 + Y2) / 2.0R
            End Get
        End Property

        ''' <summary>
        ''' True when the line's Y range reaches into [yMin, yMax], allowing a gap of tol. Example:
        ''' a line over 2..3 and the range 3.04..5 with tol 0.05 overlap.
        ''' </summary>
        Public Function OverlapsRangeY(yMin As Double, yMax As Double, tol As Double) As Boolean
            ' The requested range is normalised with Min and Max, so passing yMax before yMin
            ' gives the same result.
            Return Math.Min(MaxY, Math.Max(yMin, yMax)) + tol >= Math.Max(MinY, Math.Min(yMin, yMax))
        End Function
    End Class

    Private Class ShaftSegment
        Public TopLine As ShaftLine
        Public BottomLine As ShaftLine
        Public X1 As Double
        Public X2 As Double
        Public YTop As Double
        Public YBottom As Double
        Public ThreadLine As ShaftLine
        Public ThreadCandidate As RoboThreadDimensionHelper.ThreadCurveCandidate
        ''' <summary>
        ''' Kind starts as Unknown until code that uses the segment assigns it.
        ''' </summary>
        Public Kind As ShaftSegmentDimensionKind = ShaftSegmentDimensionKind.Unknown
        Public DiameterReference As ShaftDiameterReference
        Public ChordDistanceReference As ShaftChordDistanceReference

        Public ReadOnly Property HasThread As Boolean
            Get
                Return ThreadCandidate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ThreadCandidate.Text)
            End Get
        End Property

        ''' <summary>
        ''' Both derived sizes use absolute differences, so the order of X1 and X2, or of YTop and
        ''' YBottom, does not change them.
        ''' </summary>
        Public ReadOnly Property LengthOnSheet As Double
            Get
                Return Math.Abs(X2 - X1)
            End Get
        End Property

        Public ReadOnly Property DiameterOnSheet As Double
            Get
                Return Math.Abs(YTop - YBottom)
            End Get
        End Property
    End Class

    Private Class ShaftChordDistanceReference
        Public CurveA As Inventor.DrawingCurve
        Public CurveB As Inventor.DrawingCurve
        Public SpacingOnSheet As Double
        Public SpacingMm As Double
        Public DiameterReference As ShaftDiameterReference
        Public PairCount As Integer
        Public SymbolPrefix As String
        Public IsFlatShape As Boolean
    End Class

    Private Class ShaftChordPairCandidate
        Public CurveA As Inventor.DrawingCurve
        Public CurveB As Inventor.DrawingCurve
        Public SpacingOnSheet As Double
        Public SpacingMm As Double
        Public AngleDeg As Double
        Public PairLength As Double
    End Class


    Private Class OrdinateXStation
        Public X As Double
        Public VerticalLine As ShaftLine
    End Class

End Module
