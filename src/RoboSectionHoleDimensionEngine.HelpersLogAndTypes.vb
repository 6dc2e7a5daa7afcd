' Supports the section-view hole dimensioning code with guarded measurements, late-bound property
' reads, log text builders and the records that carry state between steps. Curve lengths are
' endpoint distances on the sheet, divided by the view scale to get model lengths. Failed reads
' return 0, False or Nothing rather than throwing, so callers must treat those values as "not
' found". Log output is written only while the section-view dimension log switch is on. The nested
' classes hold a per-hole analysis, a profile that sorts a hole's curves by direction, span
' endpoints to dimension, and seeds and buckets that group curves by owning hole.
Option Strict Off
Option Explicit On

Imports Inventor

Partial Public Class RoboSectionHoleDimensionEngine

    ''' <summary>
    ''' Straight distance between the curve's endpoints converted to model units, so for an arc this
    ''' is the chord. For example, a sheet distance of 2.5 in a view scaled 0.5 gives 5. A missing
    ''' point, a zero scale or any exception returns 0.
    ''' </summary>
    Private Function SafeCurveModelLength(curve As DrawingCurve, scale As Double) As Double
        Try
            If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then
                Return 0
            End If

            ' Guards the division below; a zero scale would otherwise give infinity or NaN instead
            ' of the 0 that callers test for.
            If scale = 0 Then
                Return 0
            End If

            Return curve.StartPoint.DistanceTo(curve.EndPoint) / scale
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The same endpoint distance left in sheet units, without dividing by any scale.
    ''' </summary>
    Private Function SafeCurveSheetLength(curve As DrawingCurve) As Double
        Try
            If curve Is Nothing OrElse curve.StartPoint Is Nothing OrElse curve.EndPoint Is Nothing Then
                Return 0
            End If

            Return curve.StartPoint.DistanceTo(curve.EndPoint)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Inclusive band: IsClose(4, 4.02, 0.05) is True and IsClose(4, 4.1, 0.05) is False.
    ''' </summary>
    Private Function IsClose(a As Double, b As Double, tol As Double) As Boolean
        Return Math.Abs(a - b) <= tol
    End Function

    ''' <summary>
    ''' Writes up to six decimals, drops trailing zeros and always uses a dot separator whatever the
    ''' machine culture: 3.14 stays "3.14" and 2 becomes "2".
    ''' </summary>
    Private Function Fmt(v As Double) As String
        Return v.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads a Name property by late binding, so any object that exposes one works. When that read
    ''' throws, the .NET type name is returned instead.
    ''' </summary>
    Private Function SafeName(o As Object) As String
        If o Is Nothing Then Return "<null>"

        Try
            Return CStr(CallByName(o, "Name", CallType.Get))
        Catch
            Return o.GetType().Name
        End Try
    End Function

    ''' <summary>
    ''' Null becomes an empty string, so callers can compare the result without a separate null
    ''' check.
    ''' </summary>
    Private Function UCaseInvariant(text As String) As String
        If text Is Nothing Then Return ""
        Return text.ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Only distance-extent holes have a depth here; any other extent type returns 0. The extent's
    ''' Distance is read late-bound. If it is a Parameter, its value comes through SafeParamValue;
    ''' otherwise any object with a Value property is converted with CDbl. An exception is logged
    ''' when logging is on, and then the method falls through to the final 0.
    ''' </summary>
    Private Function SafeDistanceExtentDepth(hole As HoleFeature) As Double
        Try
            If hole Is Nothing Then Return 0
            If hole.ExtentType <> PartFeatureExtentEnum.kDistanceExtent Then Return 0

            Dim extent As Object = hole.Extent
            If extent Is Nothing Then Return 0

            Dim distanceObj As Object = CallByName(extent, "Distance", CallType.Get)

            Dim distanceParam As Parameter = TryCast(distanceObj, Parameter)
            If distanceParam IsNot Nothing Then Return SafeParamValue(distanceParam)

            ' Fallback for a Distance object that is not typed as a Parameter but still exposes
            ' Value.
            If distanceObj IsNot Nothing Then
                Dim valueObj As Object = CallByName(distanceObj, "Value", CallType.Get)
                If valueObj IsNot Nothing Then Return CDbl(valueObj)
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("DISTANCE EXTENT DEPTH READ FAIL | " & ex.GetType().Name & " | " & ex.Message)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Picks the depth of the enlarged entry feature above the thread. That is the counterbore
    ''' depth, the spot face depth, or for a countersink the cone height from CalculateConeHeight,
    ''' using the countersink diameter, the thread diameter and the countersink angle. Other hole
    ''' types return 0, as does a countersink with any of those three inputs not positive.
    ''' </summary>
    Private Function GetThreadLeadInDepth(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis) As Double
        If req Is Nothing OrElse req.Hole Is Nothing OrElse analysis Is Nothing Then Return 0

        Select Case req.Hole.HoleType
            Case HoleTypeEnum.kCounterBoreHole
                Return analysis.CBoreDepth

            Case HoleTypeEnum.kSpotFaceHole
                Return analysis.SpotFaceDepth

            Case HoleTypeEnum.kCountersinkHole
                Dim threadDiameter As Double = analysis.HoleDiameter
                ' When a thread curve was found, its drawn length replaces analysis.HoleDiameter,
                ' so the cone height follows what the view shows.
                If analysis.ThreadCurveDiameter IsNot Nothing Then
                    threadDiameter = SafeCurveModelLength(analysis.ThreadCurveDiameter, req.Scale)
                End If

                If analysis.CSinkDiameter > 0 AndAlso threadDiameter > 0 AndAlso analysis.CSinkAngleRad > 0 Then
                    Return CalculateConeHeight(analysis.CSinkDiameter, threadDiameter, analysis.CSinkAngleRad)
                End If
        End Select

        Return 0
    End Function

    ''' <summary>
    ''' Appends up to two snap targets for the curve, start first, both with UsePointIntent set;
    ''' FromSingleCurve clears that flag instead. A missing point is skipped. An exception stops the
    ''' method silently and keeps whatever was already added.
    ''' </summary>
    Private Sub AddCurveEndpoints(result As List(Of SpanEndpoint), curve As DrawingCurve)
        If result Is Nothing OrElse curve Is Nothing Then Return

        Try
            If curve.StartPoint IsNot Nothing Then
                result.Add(New SpanEndpoint With {
                    .Curve = curve,
                    .Intent = PointIntentEnum.kStartPointIntent,
                    .Point = curve.StartPoint,
                    .UsePointIntent = True
                })
            End If

            If curve.EndPoint IsNot Nothing Then
                result.Add(New SpanEndpoint With {
                    .Curve = curve,
                    .Intent = PointIntentEnum.kEndPointIntent,
                    .Point = curve.EndPoint,
                    .UsePointIntent = True
                })
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A non-positive expected depth returns Nothing at once, so a 0 from GetThreadLeadInDepth
    ''' means no lead-in curve. The depth curves are searched first through FindCurveByModelLength.
    ''' After that, every profile line is checked against LENGTH_TOL and the first match in list
    ''' order wins.
    ''' </summary>
    Private Function FindThreadLeadInCurve(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis, expectedDepth As Double) As DrawingCurve
        If analysis Is Nothing OrElse expectedDepth <= 0 Then Return Nothing

        Dim leadInCurve As DrawingCurve = FindCurveByModelLength(analysis.DepthCurves, expectedDepth, req.Scale)
        If leadInCurve IsNot Nothing Then Return leadInCurve

        If analysis.Profile Is Nothing Then Return Nothing

        For Each info As CurveInfo In analysis.Profile.LineCurves
            If info Is Nothing OrElse info.Curve Is Nothing Then Continue For

            If IsClose(info.ModelLength, expectedDepth, LENGTH_TOL) Then
                Return info.Curve
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' True only for counterbore, countersink and spot face holes; a plain hole, or a property read
    ''' that throws, gives False.
    ''' </summary>
    Private Function IsCounteredHole(hole As HoleFeature) As Boolean
        If hole Is Nothing Then Return False

        Try
            Return hole.HoleType = HoleTypeEnum.kCounterBoreHole _
                OrElse hole.HoleType = HoleTypeEnum.kCountersinkHole _
                OrElse hole.HoleType = HoleTypeEnum.kSpotFaceHole
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' False when the hole is null, has another extent type, or the read throws.
    ''' </summary>
    Private Function IsDistanceExtentHole(hole As HoleFeature) As Boolean
        If hole Is Nothing Then Return False

        Try
            Return hole.ExtentType = PartFeatureExtentEnum.kDistanceExtent
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both a null owner and a failed read return Nothing, so callers can probe optional properties
    ''' without their own Try block.
    ''' </summary>
    Private Function TryGetObjectProperty(owner As Object, propertyName As String) As Object
        If owner Is Nothing Then Return Nothing

        Try
            Return CallByName(owner, propertyName, CallType.Get)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each line gets a fixed tag and goes to LOG_FILE in LOG_FOLDER, and only while the
    ''' section-view dimension log switch is on.
    ''' </summary>
    Private Sub Log(text As String)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG, LOG_FILE, "[SECTION_VIEW_DIM] " & text, LOG_FOLDER)
    End Sub

    ''' <summary>
    ''' A blank or missing title gives a bare rule line; otherwise the title follows after one
    ''' space.
    ''' </summary>
    Private Sub LogSep(Optional title As String = Nothing)
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("------------------------------------------------------------" & If(String.IsNullOrWhiteSpace(title), "", " " & title))
        End If
    End Sub

    ''' <summary>
    ''' Logs the key analysis curves, then counts per profile category, then one line per profile
    ''' curve. The code reads req, analysis, DepthCurves and DepthThread without null checks, so
    ''' they must be set before this is called.
    ''' </summary>
    Private Sub LogAnalysis(req As SectionHoleDimensionRequest, analysis As SectionHoleAnalysis)
        If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
            Log("HOLE ANALYSIS RESULT | key=" & req.GroupKeyText &
                " | hole=" & HoleText(req.Hole) &
                " | longest=" & CurveText(analysis.LongestCurve, req.Scale) &
                " | shortest=" & CurveText(analysis.ShortestCurve, req.Scale) &
                " | threadDiameter=" & CurveText(analysis.ThreadCurveDiameter, req.Scale) &
                " | depthCurves=" & analysis.DepthCurves.Count.ToString() &
                " | depthThread=" & analysis.DepthThread.Count.ToString())
        End If

        If analysis.Profile IsNot Nothing Then
            If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then
                Log("PROFILE | hole=" & SafeName(req.Hole) &
                    " | all=" & analysis.Profile.AllCurves.Count.ToString() &
                    " | horizontal=" & analysis.Profile.HorizontalLines.Count.ToString() &
                    " | vertical=" & analysis.Profile.VerticalLines.Count.ToString() &
                    " | sloped=" & analysis.Profile.SlopedLines.Count.ToString() &
                    " | other=" & analysis.Profile.OtherCurves.Count.ToString())
            End If

            ' The flag is tested inside the loop, so the loop still runs when logging is off but
            ' writes nothing.
            For Each info As CurveInfo In analysis.Profile.AllCurves
                If RoboLog.ENABLE_SECTION_VIEW_DIMENSION_LOG Then Log("PROFILE CURVE | " & info.ToLogText())
            Next
        End If
    End Sub

    ''' <summary>
    ''' The hash code lets the same curve object be matched across separate log lines.
    ''' </summary>
    Private Function CurveShortText(curve As DrawingCurve, scale As Double) As String
        If curve Is Nothing Then Return "<null curve>"
        Return "curveHash=" & curve.GetHashCode().ToString() & " | modelLen=" & Fmt(SafeCurveModelLength(curve, scale))
    End Function

    ''' <summary>
    ''' Any failure while reading points or types falls back to the hash plus the exception message.
    ''' </summary>
    Private Function CurveText(curve As DrawingCurve, scale As Double) As String
        If curve Is Nothing Then Return "<null curve>"

        Try
            Return "curveHash=" & curve.GetHashCode().ToString() &
                   " | sheetLen=" & Fmt(SafeCurveSheetLength(curve)) &
                   " | modelLen=" & Fmt(SafeCurveModelLength(curve, scale)) &
                   " | start=(" & Fmt(curve.StartPoint.X) & ", " & Fmt(curve.StartPoint.Y) &
                   ") | end=(" & Fmt(curve.EndPoint.X) & ", " & Fmt(curve.EndPoint.Y) &
                   ") | mid=(" & Fmt(curve.MidPoint.X) & ", " & Fmt(curve.MidPoint.Y) &
                   ") | edgeType=" & curve.EdgeType.ToString() &
                   " | projectedType=" & curve.ProjectedCurveType.ToString()
        Catch ex As Exception
            Return "curveHash=" & curve.GetHashCode().ToString() & " | error=" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The hole type is read outside the Try block, so it always appears. The later reads stop at
    ''' the first failure but keep the parts already appended.
    ''' </summary>
    Private Function HoleText(hole As HoleFeature) As String
        If hole Is Nothing Then Return "<null hole>"

        Dim text As String = "holeType=" & hole.HoleType.ToString()

        Try
            text = text & " | extent=" & hole.ExtentType.ToString()
            text = text & " | tapped=" & hole.Tapped.ToString()

            If hole.HoleDiameter IsNot Nothing Then text = text & " | holeDia=" & Fmt(CDbl(hole.HoleDiameter.Value))
            If hole.CBoreDiameter IsNot Nothing Then text = text & " | cboreDia=" & Fmt(CDbl(hole.CBoreDiameter.Value))
            If hole.CSinkDiameter IsNot Nothing Then text = text & " | csinkDia=" & Fmt(CDbl(hole.CSinkDiameter.Value))
            If hole.SpotFaceDiameter IsNot Nothing Then text = text & " | spotDia=" & Fmt(CDbl(hole.SpotFaceDiameter.Value))
        Catch
        End Try

        Return text
    End Function

    Private Function PointText(p As Point2d) As String
        If p Is Nothing Then Return "<null point>"
        Return "(" & Fmt(p.X) & ", " & Fmt(p.Y) & ")"
    End Function

    ''' <summary>
    ''' Per-hole working record shared across the analysis steps and read by GetThreadLeadInDepth
    ''' and LogAnalysis. The three curve lists start empty, so counting them is safe. GroupCurves,
    ''' Profile and Layout start as Nothing, and EntrySide starts as Auto until it is set.
    ''' </summary>
    Private Class SectionHoleAnalysis
        Public Hole As HoleFeature
        Public Scale As Double
        Public IsHorizontal As Boolean

        Public HoleCurves As New List(Of DrawingCurve)
        Public GroupCurves As HashSet(Of DrawingCurve)

        Public Profile As HoleProfile

        Public LongestCurve As DrawingCurve
        Public ShortestCurve As DrawingCurve

        Public ThreadCurveDiameter As DrawingCurve
        Public DepthCurves As New List(Of DrawingCurve)
        Public DepthThread As New List(Of DrawingCurve)

        Public ThreadLeadInDepth As Double
        Public ThreadVisibleDepth As Double
        Public ThreadDepthExpected As Double

        Public ThreadDepthCurve As DrawingCurve
        Public ThreadLeadInCurve As DrawingCurve
        Public AnchorCurve As DrawingCurve

        Public Layout As SectionDimensionLayoutInfo

        Public HoleDiameter As Double
        Public FeatureDiameter As Double
        Public FeatureDepth As Double

        Public CBoreDiameter As Double
        Public CBoreDepth As Double

        Public CSinkDiameter As Double
        Public CSinkAngleRad As Double

        Public SpotFaceDiameter As Double
        Public SpotFaceDepth As Double

        Public EntrySide As SectionPlacementSide = SectionPlacementSide.Auto

        Public EntrySideSource As String = ""
    End Class

    ''' <summary>
    ''' ReadOnly only fixes the list references, and callers fill the lists. A curve can appear both
    ''' in AllCurves and in one category list, such as HorizontalLines.
    ''' </summary>
    Private Class HoleProfile
        Public ReadOnly AllCurves As New List(Of CurveInfo)
        Public ReadOnly LineCurves As New List(Of CurveInfo)
        Public ReadOnly HorizontalLines As New List(Of CurveInfo)
        Public ReadOnly VerticalLines As New List(Of CurveInfo)
        Public ReadOnly SlopedLines As New List(Of CurveInfo)
        Public ReadOnly OtherCurves As New List(Of CurveInfo)
    End Class

    ''' <summary>
    ''' Snapshot of one drawing curve: its direction class, endpoints, model length and the scale
    ''' used to compute that length.
    ''' </summary>
    Private Class CurveInfo
        Public Curve As DrawingCurve
        Public Kind As CurveKind
        Public StartPoint As Point2d
        Public EndPoint As Point2d
        Public ModelLength As Double
        Public Scale As Double

        ''' <summary>
        ''' Where the line starts on the sheet along its own direction: lowest Y for a vertical line,
        ''' lowest X otherwise. Without endpoints it sorts last.
        ''' </summary>
        Public ReadOnly Property SheetMin As Double
            Get
                If StartPoint Is Nothing OrElse EndPoint Is Nothing Then Return Double.MaxValue
                ' A vertical line from y=4 down to y=1 gives 1. A horizontal or sloped line from
                ' x=7 to x=3 gives 3.
                If Kind = CurveKind.Vertical Then Return Math.Min(StartPoint.Y, EndPoint.Y)
                Return Math.Min(StartPoint.X, EndPoint.X)
            End Get
        End Property

        ''' <summary>
        ''' Non-line curves are kept as Other with no endpoints and a ModelLength of 0, so their
        ''' SheetMin is Double.MaxValue. A line with a missing endpoint, a sheet length at or below
        ''' 0.000001, a zero scale or any exception returns Nothing, so callers must skip Nothing
        ''' results.
        ''' </summary>
        Public Shared Function FromCurve(curve As DrawingCurve, scale As Double) As CurveInfo
            Try
                If curve Is Nothing Then
                    Return Nothing
                End If

                Dim isLineCurve As Boolean =
                    curve.ProjectedCurveType = DrawingCurveTypeEnum.kLineCurve _
                    OrElse curve.ProjectedCurveType = DrawingCurveTypeEnum.kLineSegmentCurve

                If Not isLineCurve Then
                    Return New CurveInfo With {
                        .Curve = curve,
                        .Kind = CurveKind.Other,
                        .Scale = scale
                    }
                End If

                Dim p1 = curve.StartPoint
                Dim p2 = curve.EndPoint

                If p1 Is Nothing OrElse p2 Is Nothing Then Return Nothing

                Dim dx = p2.X - p1.X
                Dim dy = p2.Y - p1.Y
                Dim sheetLength = Math.Sqrt(dx * dx + dy * dy)
                If sheetLength <= 0.000001 OrElse scale = 0 Then Return Nothing

                Dim lineKind As CurveKind
                ' The horizontal test runs first. A segment from (0,0) to (3,0) is Horizontal, one
                ' from (0,0) to (0,2) is Vertical, and one whose offsets both exceed AXIS_TOL is
                ' Sloped. A sheet length of 2 at scale 0.25 stores a ModelLength of 8.
                If Math.Abs(dy) <= AXIS_TOL Then
                    lineKind = CurveKind.Horizontal
                ElseIf Math.Abs(dx) <= AXIS_TOL Then
                    lineKind = CurveKind.Vertical
                Else
                    lineKind = CurveKind.Sloped
                End If

                Return New CurveInfo With {
                    .Curve = curve,
                    .Kind = lineKind,
                    .StartPoint = p1,
                    .EndPoint = p2,
                    .ModelLength = sheetLength / scale,
                    .Scale = scale
                }
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Points are rounded to three decimals and the length to six, always with a dot separator.
        ''' </summary>
        Public Function ToLogText() As String
            Return "kind=" & Kind.ToString() &
                   " | len=" & ModelLength.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) &
                   " | sp=" & If(StartPoint Is Nothing, "<null point>", "(" & StartPoint.X.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & "," &
                               StartPoint.Y.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & ")") &
                   " | ep=" & If(EndPoint Is Nothing, "<null point>", "(" & EndPoint.X.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & "," &
                               EndPoint.Y.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & ")")
        End Function
    End Class

    ''' <summary>
    ''' One end of a dimension span: the curve it lies on, the point, which end the intent names,
    ''' and whether that intent is used when attaching.
    ''' </summary>
    Private Class SpanEndpoint
        Public Curve As DrawingCurve
        Public Intent As PointIntentEnum
        Public Point As Point2d
        Public UsePointIntent As Boolean
    End Class

    ''' <summary>
    ''' A candidate span built from two endpoints, with its model length, its direction kind and a
    ''' Strategy label naming how it was found.
    ''' </summary>
    Private Class SpanResult
        Public Strategy As String
        Public First As SpanEndpoint
        Public Second As SpanEndpoint
        Public ModelLength As Double
        Public Kind As CurveKind

        ''' <summary>
        ''' Both ends sit on the same curve, with UsePointIntent False, unlike the endpoints from
        ''' AddCurveEndpoints. The info argument must not be Nothing, because its fields are read
        ''' directly.
        ''' </summary>
        Public Shared Function FromSingleCurve(
    info As CurveInfo,
    strategy As String
) As SpanResult
            Return New SpanResult With {
                .Strategy = strategy,
                .First = New SpanEndpoint With {
                    .Curve = info.Curve,
                    .Intent = PointIntentEnum.kStartPointIntent,
                    .Point = info.StartPoint,
                    .UsePointIntent = False
                },
                .Second = New SpanEndpoint With {
                    .Curve = info.Curve,
                    .Intent = PointIntentEnum.kEndPointIntent,
                    .Point = info.EndPoint,
                    .UsePointIntent = False
                },
                .ModelLength = info.ModelLength,
                .Kind = info.Kind
            }
        End Function
    End Class

    ''' <summary>
    ''' Pairs a point on a curve with a centerline and a point on that axis; Score and Priority hold
    ''' ranking values for comparing candidates.
    ''' </summary>
    Private Class DiameterCenterlineCandidate
        Public Property Curve As DrawingCurve
        Public Property PointOnCurve As Point2d

        Public Property CenterLine As Inventor.Centerline

        Public Property Score As Double
        Public Property Priority As Integer

        Public Property AxisPoint As Point2d
    End Class

    ''' <summary>
    ''' One curve tagged with its owning hole, the owner key, its classified CurveInfo, the index it
    ''' arrived at, and flags marking it as a primary diameter candidate or a side-wall fallback.
    ''' </summary>
    Private Class SectionHoleCurveSeed
        Public Property Curve As DrawingCurve
        Public Property Hole As HoleFeature
        Public Property OwnerKey As String
        Public Property Info As CurveInfo
        Public Property OriginalIndex As Integer

        Public Property IsPrimaryDiameterCandidate As Boolean
        Public Property IsSideWallFallbackCandidate As Boolean
    End Class

    Partial Private Class SectionHoleCurveBucket
        Public Property Hole As HoleFeature
        Public Property OwnerKey As String
        Public Property InstanceIndex As Integer
        Public Property OriginalIndex As Integer

        ''' <summary>
        ''' These HashSets hold each curve at most once, so adding the same curve twice leaves the
        ''' counts unchanged.
        ''' </summary>
        Public ReadOnly AllCurves As New HashSet(Of DrawingCurve)
        Public ReadOnly PrimaryCurves As New HashSet(Of DrawingCurve)
        Public ReadOnly SideWallFallbackCurves As New HashSet(Of DrawingCurve)
    End Class

End Class
