' Works out fastener lengths for a joint along an axis in an Inventor assembly.
' IntersectAxisWithFace finds where the axis line crosses a planar face, and
' ComputeDirectionAndGap uses it twice to get the seat and anchor points, the insertion direction
' and their distance in centimetres and millimetres. ComputeFastenerLength takes a request with a
' millimetre gap, adds an anchor length chosen by hole kind, subtracts the safety margin and snaps
' the result to a catalog length through SelectStandardLength. The only shared state is the
' Inventor application, used to create transient geometry. Invalid input raises exceptions, while
' a missing catalog match is reported through the result flags.
Imports Inventor
Imports System.Linq
Imports System.Windows.Forms

Public Class FastenerLengthEngine

    ''' <summary>
    ''' Used only to reach TransientGeometry for building vectors and points.
    ''' </summary>
    Private ReadOnly _inv As Inventor.Application

    Public Sub New(ByVal inv As Inventor.Application)
        If inv Is Nothing Then
            Throw New ArgumentNullException(NameOf(inv))
        End If

        _inv = inv
    End Sub

    ''' <summary>
    ''' Intersects the infinite line O + t·d with the face's underlying plane, ignoring the face's
    ''' edges: t = n·(R−O)/(n·d). Example: origin (0,0,0), direction (0,0,1), root (0,0,5), normal
    ''' (0,0,1) gives t = 5 and point (0,0,5). t may be negative, so the point can lie behind the
    ''' origin.
    ''' </summary>
    Public Function IntersectAxisWithFace(ByVal axis As RoboJoinAxisLine, ByVal faceProxy As Inventor.FaceProxy) As Inventor.Point
        If axis Is Nothing Then
            Throw New ArgumentNullException(NameOf(axis))
        End If

        If faceProxy Is Nothing Then
            Throw New ArgumentNullException(NameOf(faceProxy))
        End If

        If axis.Origin Is Nothing Then
            Throw New Exception("axis.Origin = Nothing.")
        End If

        If axis.Direction Is Nothing Then
            Throw New Exception("axis.Direction = Nothing.")
        End If

        ' Only planes have the root point and normal that the formula needs.
        If faceProxy.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then
            Throw New NotSupportedException("IntersectAxisWithFace obecnie obsługuje tylko FaceProxy typu PlaneSurface.")
        End If

        Dim plane As Inventor.Plane = TryCast(faceProxy.Geometry, Inventor.Plane)

        If plane Is Nothing Then
            Throw New Exception("Nie udało się pobrać geometrii Plane z faceProxy.")
        End If

        Dim tg As Inventor.TransientGeometry = _inv.TransientGeometry

        Dim planeRoot As Inventor.Point = plane.RootPoint
        Dim planeNormal As Inventor.UnitVector = plane.Normal

        If planeRoot Is Nothing Then
            Throw New Exception("plane.RootPoint = Nothing.")
        End If

        If planeNormal Is Nothing Then
            Throw New Exception("plane.Normal = Nothing.")
        End If

        Dim axisDir As Inventor.Vector = tg.CreateVector(
        axis.Direction.X,
        axis.Direction.Y,
        axis.Direction.Z
    )

        Dim planeNormalVector As Inventor.Vector = tg.CreateVector(
        planeNormal.X,
        planeNormal.Y,
        planeNormal.Z
    )

        ' n·d is zero when the axis runs parallel to the plane, leaving no single crossing point.
        Dim denominator As Double = planeNormalVector.DotProduct(axisDir)

        ' The 1e-7 tolerance also rejects nearly parallel axes, where t would become very large.
        If Math.Abs(denominator) < 0.0000001 Then
            Throw New Exception("Oś jest równoległa do wskazanej płaszczyzny.")
        End If

        Dim axisOriginToPlaneRoot As Inventor.Vector = axis.Origin.VectorTo(planeRoot)

        Dim t As Double = planeNormalVector.DotProduct(axisOriginToPlaneRoot) / denominator

        Dim intersection As Inventor.Point = tg.CreatePoint(
        axis.Origin.X + axisDir.X * t,
        axis.Origin.Y + axisDir.Y * t,
        axis.Origin.Z + axisDir.Z * t
    )

        Return intersection
    End Function

    ''' <summary>
    ''' Both points lie on the same axis, so their distance is the gap along it, and the
    ''' seat-to-anchor vector gives the insertion direction.
    ''' </summary>
    Public Function ComputeDirectionAndGap(
    ByVal axis As RoboJoinAxisLine,
    ByVal seatFace As Inventor.FaceProxy,
    ByVal anchorEntryFace As Inventor.FaceProxy
) As RoboJoinDirectionAndGapResult

        If axis Is Nothing Then
            Throw New ArgumentNullException(NameOf(axis))
        End If

        If seatFace Is Nothing Then
            Throw New ArgumentNullException(NameOf(seatFace))
        End If

        If anchorEntryFace Is Nothing Then
            Throw New ArgumentNullException(NameOf(anchorEntryFace))
        End If

        Dim result As New RoboJoinDirectionAndGapResult()

        Dim seatPoint As Inventor.Point =
        IntersectAxisWithFace(axis, seatFace)

        Dim anchorPoint As Inventor.Point =
        IntersectAxisWithFace(axis, anchorEntryFace)

        If seatPoint Is Nothing OrElse anchorPoint Is Nothing Then
            Throw New Exception("Nie udało się wyznaczyć punktów przecięcia osi z płaszczyznami.")
        End If

        Dim gapVector As Inventor.Vector = seatPoint.VectorTo(anchorPoint)

        Dim gapLengthCm As Double = gapVector.Length

        ' Length is never negative, so this rejects only coincident points, where both faces cut
        ' the axis at the same place and no direction can be formed.
        If gapLengthCm <= 0 Then
            Throw New Exception("Wyznaczony dystans seat-anchor jest równy 0.")
        End If

        result.SeatPoint = seatPoint
        result.AnchorPoint = anchorPoint

        'Inventor działa w cm, więc UnitVector zostanie poprawnie obliczony
        result.InsertDirection = gapVector.AsUnitVector()

        result.GapLengthCm = gapLengthCm
        ' Inventor's internal length unit is the centimetre, so multiplying by 10 gives
        ' millimetres, e.g. 2.5 cm becomes 25 mm.
        result.GapLengthMm = gapLengthCm * 10.0

        Return result
    End Function

    ''' <summary>
    ''' Lcalc = gap + anchor length − max(0, safety margin). Example: gap 20, thread depth 12 and
    ''' margin 2 give 30, which the chosen policy then matches against the catalog.
    ''' </summary>
    Public Function ComputeFastenerLength(ByVal request As FastenerLengthRequest) As FastenerLengthResult
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        If request.GapLengthMm <= 0 Then
            Throw New Exception("GapLengthMm musi być > 0.")
        End If

        Dim result As New FastenerLengthResult()
        result.GapLengthMm = request.GapLengthMm

        Select Case request.HoleKind

            Case RoboJoinHoleKind.Thread
                ' For threads, ThreadDepthMm takes priority and EngagementMm is used only when the
                ' depth is not positive.
                If request.ThreadDepthMm > 0 Then
                    result.AnchorLengthMm = request.ThreadDepthMm
                ElseIf request.EngagementMm > 0 Then
                    result.AnchorLengthMm = request.EngagementMm
                Else
                    Throw New Exception("Dla gwintu brak ThreadDepthMm lub EngagementMm.")
                End If

            Case RoboJoinHoleKind.Dowel
                If request.DowelEmbedmentMm <= 0 Then
                    Throw New Exception("Dla kołka DowelEmbedmentMm musi być > 0.")
                End If

                result.AnchorLengthMm = request.DowelEmbedmentMm

            Case RoboJoinHoleKind.Clearance
                If request.EngagementMm <= 0 Then
                    Throw New Exception("Dla clearance trzeba podać EngagementMm.")
                End If

                result.AnchorLengthMm = request.EngagementMm

            Case Else
                ' Unknown, the default hole kind, ends here as well.
                Throw New Exception("Nieznany RoboJoinHoleKind.")

        End Select

        ' A negative margin is clamped to zero, so it can never lengthen the fastener.
        result.CalculatedLengthMm =
        result.GapLengthMm +
        result.AnchorLengthMm -
        Math.Max(0.0, request.SafetyMarginMm)

        If result.CalculatedLengthMm <= 0 Then
            Throw New Exception("CalculatedLengthMm wyszło <= 0.")
        End If
        Dim catalogLength As Double =
        SelectStandardLength(
            request.AvailableCatalogLengthsMm,
            result.CalculatedLengthMm,
            request.SelectionPolicy
        )
        ' SelectStandardLength returns 0 for every no-match case, so a positive value is the only
        ' sign of a match.
        If catalogLength > 0 Then
            result.SelectedCatalogLengthMm = catalogLength
            result.HasCatalogMatch = True
            ' Invariant culture keeps a dot as the decimal separator in the message on any locale.
            result.DebugMessage =
            "OK | Lgap=" & result.GapLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm" &
            " | Lanchor=" & result.AnchorLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm" &
            " | Lcalc=" & result.CalculatedLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm" &
            " | Lfinal=" & result.SelectedCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm"
        Else
            result.SelectedCatalogLengthMm = 0
            result.HasCatalogMatch = False
            result.DebugMessage =
            "Brak długości katalogowej dla Lcalc=" &
            result.CalculatedLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Drops non-positive entries into a new list, sorts it ascending and picks by policy. Example:
    ''' {40, 25, 30, -5} with reference 32 gives 30 for LargestLessOrEqual and 40 for
    ''' SmallestGreaterOrEqual, and reference 50 with SmallestGreaterOrEqual gives 0.
    ''' </summary>
    Public Function SelectStandardLength(
    ByVal availableLengthsMm As List(Of Double),
    ByVal referenceLengthMm As Double,
    ByVal policy As RoboJoinLengthSelectionPolicy
) As Double

        If availableLengthsMm Is Nothing OrElse availableLengthsMm.Count = 0 Then
            Return 0
        End If

        If referenceLengthMm <= 0 Then
            Return 0
        End If

        Dim cleaned As New List(Of Double)

        For Each lengthMm As Double In availableLengthsMm
            If lengthMm > 0 Then
                cleaned.Add(lengthMm)
            End If
        Next

        If cleaned.Count = 0 Then
            Return 0
        End If

        ' Both policies rely on ascending order to stop at the first entry past the reference.
        cleaned.Sort()

        Select Case policy

            Case RoboJoinLengthSelectionPolicy.LargestLessOrEqual

                Dim best As Double = 0

                For Each lengthMm As Double In cleaned
                    If lengthMm <= referenceLengthMm Then
                        best = lengthMm
                    Else
                        ' The list is sorted, so once an entry exceeds the reference, none after
                        ' it can qualify.
                        Exit For
                    End If
                Next

                Return best

            Case RoboJoinLengthSelectionPolicy.SmallestGreaterOrEqual

                For Each lengthMm As Double In cleaned
                    If lengthMm >= referenceLengthMm Then
                        Return lengthMm
                    End If
                Next

                Return 0

            Case Else
                Return 0

        End Select
    End Function

End Class

''' <summary>
''' Output of ComputeDirectionAndGap; IsValid holds only when every field has been filled and the
''' gap is positive.
''' </summary>
Public Class RoboJoinDirectionAndGapResult

    Public Property SeatPoint As Inventor.Point = Nothing
    Public Property AnchorPoint As Inventor.Point = Nothing

    Public Property InsertDirection As Inventor.UnitVector = Nothing

    Public Property GapLengthCm As Double = 0
    Public Property GapLengthMm As Double = 0

    Public Function IsValid() As Boolean
        Return SeatPoint IsNot Nothing AndAlso
           AnchorPoint IsNot Nothing AndAlso
           InsertDirection IsNot Nothing AndAlso
           GapLengthMm > 0
    End Function

End Class

''' <summary>
''' Input to ComputeFastenerLength; by default the hole kind is Unknown, which is rejected, and the
''' catalog list is empty, which produces no catalog match.
''' </summary>
Public Class FastenerLengthRequest

    'Typ ustalony wcześniej przez HoleIdentificationEngine
    Public Property HoleKind As RoboJoinHoleKind = RoboJoinHoleKind.Unknown

    'Wynik logiki Pracownika 2
    Public Property GapLengthMm As Double = 0

    'Wspólny chwyt narzędzia w materiale anchor
    Public Property ThreadDepthMm As Double = 0
    ''' <summary>
    ''' Which of these three lengths is read depends on HoleKind: dowels use the embedment,
    ''' clearance holes use the engagement, and threads use either one.
    ''' </summary>
    Public Property DowelEmbedmentMm As Double = 0
    Public Property EngagementMm As Double = 0

    'Opcjonalny zapas bezpieczeństwa
    Public Property SafetyMarginMm As Double = 0

    'Polityka doboru z katalogu
    Public Property SelectionPolicy As RoboJoinLengthSelectionPolicy = RoboJoinLengthSelectionPolicy.LargestLessOrEqual

    'Dostępne długości katalogowe
    Public Property AvailableCatalogLengthsMm As New List(Of Double)

End Class

''' <summary>
''' SelectedCatalogLengthMm is 0 whenever HasCatalogMatch is False.
''' </summary>
Public Class FastenerLengthResult

    Public Property GapLengthMm As Double = 0
    Public Property AnchorLengthMm As Double = 0

    Public Property CalculatedLengthMm As Double = 0
    Public Property SelectedCatalogLengthMm As Double = 0

    Public Property HasCatalogMatch As Boolean = False
    Public Property DebugMessage As String = ""

End Class

''' <summary>
''' Chooses whether catalog selection rounds the calculated length down or up.
''' </summary>
Public Enum RoboJoinLengthSelectionPolicy As Integer
    LargestLessOrEqual = 0
    SmallestGreaterOrEqual = 1
End Enum
