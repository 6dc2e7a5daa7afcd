' Turns a hole feature that has just been created into session-hole records for the join workflow.
' The feature's captured cylinders are reduced to those of smallest radius, each axis is
' intersected with the host target plane, and origins that coincide are merged. Each remaining
' axis is registered through RegisterJoinSessionHoleFromCreatedFeature while
' _joinCurrentTargetFace temporarily holds the target face used for capture. Thin per-hole-type
' wrappers supply the hole kind, depths, through flag, thread or fit name and geometry flavor.
' Helpers measure signed positions along an axis where the cylinder's edges meet adjacent planar
' faces, and build debug logs.
Option Strict Off
Option Explicit On

Imports Inventor
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Keeps only the valid cylinders whose radius matches the smallest positive radius to within
    ''' 0.00001 cm. The first pass finds that minimum and the second collects the matches. For
    ''' example, radii 0.4, 0.4000001 and 0.55 keep the first two. Returns an empty list for null or
    ''' empty input, or when no cylinder is valid with a positive radius.
    ''' </summary>
    Private Function GetJoinMainCapturedCylinders(
    ByVal cylinders As List(Of RoboJoinCapturedCylinder)
) As List(Of RoboJoinCapturedCylinder)

        Dim result As New List(Of RoboJoinCapturedCylinder)()

        If cylinders Is Nothing OrElse cylinders.Count = 0 Then Return result

        ' Double.MaxValue marks that no candidate has been seen yet. It is tested again after the
        ' loop.
        Dim minRadiusCm As Double = Double.MaxValue

        For Each cyl As RoboJoinCapturedCylinder In cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For
            If cyl.RadiusCm <= 0.0# Then Continue For

            If cyl.RadiusCm < minRadiusCm Then
                minRadiusCm = cyl.RadiusCm
            End If
        Next

        ' Every cylinder was null, invalid or had a radius of zero or less, so there is no main
        ' diameter.
        If minRadiusCm = Double.MaxValue Then Return result

        For Each cyl As RoboJoinCapturedCylinder In cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For

            ' The radius filter is not repeated here because any radius this close to a positive
            ' minimum is itself positive.
            If Math.Abs(cyl.RadiusCm - minRadiusCm) <= 0.00001 Then
                result.Add(cyl)
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' For each valid captured cylinder face, walks its edges inside the face's containing
    ''' occurrence. Each edge whose other face is planar gives the signed axis parameter, in cm,
    ''' where the given axis crosses that plane. The result is unsorted and can hold repeats,
    ''' because neighbouring cylinders can share a bounding plane. Empty input or a null axis origin
    ''' or direction gives an empty list.
    ''' </summary>
    Private Function CollectJoinAxisParamsFromCylinderAdjacentPlanarFaces(
    ByVal cylinders As List(Of RoboJoinCapturedCylinder),
    ByVal axisOrigin As Point,
    ByVal axisDirection As UnitVector
) As List(Of Double)

        Dim result As New List(Of Double)()

        If cylinders Is Nothing OrElse cylinders.Count = 0 Then Return result
        If axisOrigin Is Nothing Then Return result
        If axisDirection Is Nothing Then Return result

        For Each cyl As RoboJoinCapturedCylinder In cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For
            If cyl.Face Is Nothing Then Continue For

            Dim occ As ComponentOccurrence = Nothing

            ' Reading ContainingOccurrence can throw on a face that is not in an assembly context.
            ' That cylinder is skipped instead of aborting the whole collection.
            Try
                occ = cyl.Face.ContainingOccurrence
            Catch
                occ = Nothing
            End Try

            If occ Is Nothing Then Continue For

            For Each oEdge As Edge In cyl.Face.Edges
                If oEdge Is Nothing Then Continue For

                ' The edge is converted into the occurrence's context so that its faces come back
                ' as proxies comparable with cyl.Face.
                Dim edgeProxy As EdgeProxy = ToEdgeProxySafe(oEdge, occ)

                If edgeProxy Is Nothing Then Continue For

                Dim axisParamCm As Double = 0.0#

                If TryGetJoinAxisParamFromCylinderEdgeAdjacentPlanarFace(
            cyl.Face,
            edgeProxy,
            axisOrigin,
            axisDirection,
            axisParamCm
        ) Then

                    result.Add(axisParamCm)

                    JoinCaptureLog("AvailableThreadDepth | accepted edge | edge=" & JoinEdgeText(edgeProxy) &
                 " | axisParamCm=" & axisParamCm.ToString("0.######", Globalization.CultureInfo.InvariantCulture))
                End If
            Next
        Next

        Return result

    End Function

    ''' <summary>
    ''' Finds the planar face on the far side of an edge of the cylinder, intersects the axis line
    ''' with that plane, and projects the hit point back onto the axis. Returns False, with
    ''' axisParamCm left at 0, when any input is null, no planar neighbour exists, the axis line is
    ''' invalid or the intersection fails.
    ''' </summary>
    Private Function TryGetJoinAxisParamFromCylinderEdgeAdjacentPlanarFace(
    ByVal cylinderFace As FaceProxy,
    ByVal edgeProxy As EdgeProxy,
    ByVal axisOrigin As Point,
    ByVal axisDirection As UnitVector,
    ByRef axisParamCm As Double
) As Boolean

        ' The ByRef output is reset first so that callers never see a stale value after a False
        ' return.
        axisParamCm = 0.0#

        If cylinderFace Is Nothing Then Return False
        If edgeProxy Is Nothing Then Return False
        If axisOrigin Is Nothing Then Return False
        If axisDirection Is Nothing Then Return False

        Dim adjacentPlanarFace As FaceProxy = GetAdjacentPlanarFaceFromEdgeExcludingFace(edgeProxy, cylinderFace)

        If adjacentPlanarFace Is Nothing Then Return False

        Dim axisLine As RoboJoinAxisLine = CreateJoinAxisLine(axisOrigin, axisDirection)

        If axisLine Is Nothing OrElse Not axisLine.IsValid() Then Return False

        Dim interPt As Point = IntersectJoinAxisWithFacePlaneSafe(axisLine, adjacentPlanarFace)

        If interPt Is Nothing Then Return False

        ' Projection uses the same origin and direction as the line, so the result is the signed
        ' distance of the hit point from axisOrigin.
        axisParamCm = ProjectPointToJoinAxisParamCm(axisOrigin, axisDirection, interPt)

        Return True

    End Function

    ''' <summary>
    ''' Returns the first face bordering the edge that is a plane and is not the excluded face, in
    ''' the order GetFaceProxiesFromEdge yields them. Faces are compared as native faces, so two
    ''' proxies of the same face count as equal. A null excludedFace disables the exclusion.
    ''' </summary>
    Private Function GetAdjacentPlanarFaceFromEdgeExcludingFace(
    ByVal edgeProxy As EdgeProxy,
    ByVal excludedFace As FaceProxy
) As FaceProxy

        If edgeProxy Is Nothing Then Return Nothing

        Dim faces As List(Of FaceProxy) = GetFaceProxiesFromEdge(edgeProxy)

        If faces Is Nothing OrElse faces.Count = 0 Then Return Nothing

        For Each f As FaceProxy In faces
            If f Is Nothing Then Continue For

            If excludedFace IsNot Nothing Then
                If AreSameNativeFaceSafe(f, excludedFace) Then Continue For
            End If

            ' A cylinder edge usually borders the cylinder and one other face; only a plane gives
            ' a single crossing point with the axis.
            If f.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For

            Return f

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the signed distance along the axis from axisOrigin to p, as the dot product of the
    ''' unit direction with the vector from origin to p. With origin (0,0,0), direction (0,0,1) and
    ''' p (1,2,3), the result is 3. A null input gives 0, which cannot be told apart from a point
    ''' level with the origin.
    ''' </summary>
    Private Function ProjectPointToJoinAxisParamCm(
    ByVal axisOrigin As Point,
    ByVal axisDirection As UnitVector,
    ByVal p As Point
) As Double

        If axisOrigin Is Nothing Then Return 0.0#
        If axisDirection Is Nothing Then Return 0.0#
        If p Is Nothing Then Return 0.0#

        Dim tg As TransientGeometry = ThisApplication.TransientGeometry
        Dim vAxis As Vector = tg.CreateVector(axisDirection.X, axisDirection.Y, axisDirection.Z)

        If vAxis Is Nothing Then Return 0.0#

        Dim vFromOrigin As Vector = axisOrigin.VectorTo(p)

        If vFromOrigin Is Nothing Then Return 0.0#

        Return vAxis.DotProduct(vFromOrigin)

    End Function

    ''' <summary>
    ''' Sorts the parameters in ascending order and drops any value within the tolerance of the last
    ''' value kept. The tolerance is given in mm and converted to cm, and its sign is ignored.
    ''' Because each value is compared with the last kept value rather than the previous raw one, a
    ''' chain of close values does not merge without limit.
    ''' </summary>
    Private Function BuildJoinUniqueSortedAxisParams(
    ByVal rawParams As List(Of Double),
    ByVal tolMm As Double
) As List(Of Double)

        Dim result As New List(Of Double)()

        If rawParams Is Nothing OrElse rawParams.Count = 0 Then
            Return result
        End If

        Dim sortedParams As List(Of Double) = rawParams.OrderBy(Function(x) x).ToList()

        Dim tolCm As Double = Math.Abs(tolMm) / 10.0#

        For Each v As Double In sortedParams
            If result.Count = 0 Then
                result.Add(v)
            Else
                Dim lastV As Double = result(result.Count - 1)

                ' With a tolerance of 0.1 mm (0.01 cm), the sorted values 0, 0.005 and 0.012 give
                ' [0, 0.012]. The value 0.005 is dropped, and 0.012 is measured against 0, not
                ' against 0.005.
                If Math.Abs(v - lastV) > tolCm Then
                    result.Add(v)
                End If
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Formats values with up to six decimals in invariant culture, for example "[0.5, 1.25]". Null
    ''' or empty input gives "[]".
    ''' </summary>
    Private Function BuildJoinAxisParamListText(
    ByVal values As List(Of Double)
) As String

        If values Is Nothing OrElse values.Count = 0 Then
            Return "[]"
        End If

        Dim parts As New List(Of String)

        For Each v As Double In values
            parts.Add(v.ToString("0.######", Globalization.CultureInfo.InvariantCulture))
        Next

        Return "[" & String.Join(", ", parts) & "]"

    End Function

    ''' <summary>
    ''' Builds a multi-line text report of a capture seed for logging. When the seed is null, only
    ''' the header, stage and HasSeed lines are written. Radii are shown in mm (RadiusCm × 10) and
    ''' rounded to three decimals.
    ''' </summary>
    Private Function BuildJoinFeatureCaptureSeedDebugDump(
    ByVal seed As RoboJoinFeatureCaptureSeed,
    Optional ByVal stage As String = ""
) As String

        Dim sb As New System.Text.StringBuilder

        sb.AppendLine("JOIN FEATURE CAPTURE")
        sb.AppendLine("Stage = " & stage)
        sb.AppendLine("HasSeed = " & (seed IsNot Nothing).ToString())

        If seed Is Nothing Then
            Return sb.ToString()
        End If

        sb.AppendLine("HostOccurrence = " & RoboLog.OccFullPath(seed.HostOccurrence))
        sb.AppendLine("HostTargetFace = " & JoinFaceText(seed.HostTargetFace))
        sb.AppendLine("FeatureFaces = " & If(seed.FeatureFaces Is Nothing, 0, seed.FeatureFaces.Count).ToString())
        sb.AppendLine("Cylinders = " & If(seed.Cylinders Is Nothing, 0, seed.Cylinders.Count).ToString())

        If seed.Snapshot IsNot Nothing Then
            sb.AppendLine("Snapshot.DiameterMm = " & Math.Round(seed.Snapshot.DiameterMm, 3).ToString(Globalization.CultureInfo.InvariantCulture))
            sb.AppendLine("Snapshot.Thread = " & seed.Snapshot.ThreadDesignation)
            sb.AppendLine("Snapshot.HasCounterbore = " & seed.Snapshot.HasCounterbore.ToString())
            sb.AppendLine("Snapshot.CBoreDiaMm = " & Math.Round(seed.Snapshot.CounterboreDiameterMm, 3).ToString(Globalization.CultureInfo.InvariantCulture))
            sb.AppendLine("Snapshot.CBoreDepthMm = " & Math.Round(seed.Snapshot.CounterboreDepthMm, 3).ToString(Globalization.CultureInfo.InvariantCulture))
            sb.AppendLine("Snapshot.HasCountersink = " & seed.Snapshot.HasCountersink.ToString())
            sb.AppendLine("Snapshot.CSinkDiaMm = " & Math.Round(seed.Snapshot.CountersinkDiameterMm, 3).ToString(Globalization.CultureInfo.InvariantCulture))
            sb.AppendLine("Snapshot.CSinkAngleDeg = " & Math.Round(seed.Snapshot.CountersinkAngleDeg, 3).ToString(Globalization.CultureInfo.InvariantCulture))
        End If

        If seed.Cylinders IsNot Nothing AndAlso seed.Cylinders.Count > 0 Then
            ' At most the first eight cylinders are listed to keep the log short. The numbering
            ' starts at 1.
            Dim n As Integer = Math.Min(8, seed.Cylinders.Count)
            For i As Integer = 0 To n - 1
                Dim c = seed.Cylinders(i)
                If c Is Nothing Then Continue For
                sb.AppendLine(
                "CYL[" & (i + 1).ToString() & "] | Face=" & JoinFaceText(c.Face) &
                " | Rmm=" & Math.Round(c.RadiusCm * 10.0#, 3).ToString(Globalization.CultureInfo.InvariantCulture) &
                " | Origin=" & JoinPoint3dText(c.AxisOrigin) &
                " | Dir=(" & Math.Round(c.AxisDirection.X, 6).ToString(Globalization.CultureInfo.InvariantCulture) & "," &
                Math.Round(c.AxisDirection.Y, 6).ToString(Globalization.CultureInfo.InvariantCulture) & "," &
                Math.Round(c.AxisDirection.Z, 6).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            )
            Next
        End If

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Writes a separator for the stage, then either a null-seed line or the full dump. Debug
    ''' visuals are shown only when a seed exists.
    ''' </summary>
    Private Sub DebugJoinFeatureCaptureSeed(
    ByVal seed As RoboJoinFeatureCaptureSeed,
    Optional ByVal stage As String = ""
)

        JoinCaptureLogSep(stage)

        If seed Is Nothing Then
            JoinCaptureLog("Seed = Nothing")
            Return
        End If

        JoinCaptureLog(BuildJoinFeatureCaptureSeedDebugDump(seed, stage))

        ShowJoinFeatureCaptureDebugVisuals(seed)

    End Sub

    ''' <summary>
    ''' Makes one axis seed per smallest-radius cylinder. The seed's origin is moved to where the
    ''' cylinder axis pierces the host target plane, so holes from the same feature are keyed on
    ''' that face. When the axis is parallel to the plane or the face is not planar, the cylinder's
    ''' own axis origin is used instead. Origins that fall within 0.0001 of an earlier seed are
    ''' dropped.
    ''' </summary>
    Private Function BuildJoinFeatureAxisSeedsFromCaptureSeed(
    ByVal seed As RoboJoinFeatureCaptureSeed
) As List(Of RoboJoinFeatureAxisSeed)

        Dim result As New List(Of RoboJoinFeatureAxisSeed)

        If seed Is Nothing Then Return result
        If seed.Cylinders Is Nothing OrElse seed.Cylinders.Count = 0 Then Return result
        If seed.HostTargetFace Is Nothing Then Return result

        ' This minimum search, unlike GetJoinMainCapturedCylinders, does not exclude radii of zero
        ' or less.
        Dim minRadiusCm As Double = Double.MaxValue

        For Each cyl As RoboJoinCapturedCylinder In seed.Cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For

            If cyl.RadiusCm < minRadiusCm Then
                minRadiusCm = cyl.RadiusCm
            End If
        Next

        If minRadiusCm = Double.MaxValue Then Return result

        For Each cyl As RoboJoinCapturedCylinder In seed.Cylinders
            If cyl Is Nothing Then Continue For
            If Not cyl.IsValid() Then Continue For
            If Math.Abs(cyl.RadiusCm - minRadiusCm) > 0.00001 Then Continue For

            Dim pInt As Point =
            IntersectJoinAxisWithTargetPlane(
                cyl.AxisOrigin,
                cyl.AxisDirection,
                seed.HostTargetFace
            )

            If pInt Is Nothing Then
                pInt = cyl.AxisOrigin
            End If

            AddJoinFeatureAxisSeedUnique(result, pInt, cyl.AxisDirection)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Intersects the line origin + t·direction with the plane of hostTargetFace, using t = n·(root
    ''' − origin) / (n·direction). For origin (0,0,5), direction (0,0,−1) and the plane z = 0 with
    ''' normal (0,0,1), t = −5 / −1 = 5, which gives (0,0,0). Returns Nothing when the face geometry
    ''' is not a Plane or cannot be read, or when the axis is nearly parallel to the plane.
    ''' </summary>
    Private Function IntersectJoinAxisWithTargetPlane(
    ByVal axisOrigin As Point,
    ByVal axisDirection As UnitVector,
    ByVal hostTargetFace As FaceProxy
) As Point

        If axisOrigin Is Nothing Then Return Nothing
        If axisDirection Is Nothing Then Return Nothing
        If hostTargetFace Is Nothing Then Return Nothing

        Dim pln As Plane = Nothing

        Try
            pln = TryCast(hostTargetFace.Geometry, Plane)
        Catch
            pln = Nothing
        End Try

        If pln Is Nothing OrElse pln.Normal Is Nothing OrElse pln.RootPoint Is Nothing Then
            Return Nothing
        End If

        Dim tg As TransientGeometry = ThisApplication.TransientGeometry
        Dim vDir As Vector = tg.CreateVector(axisDirection.X, axisDirection.Y, axisDirection.Z)
        Dim vNrm As Vector = tg.CreateVector(pln.Normal.X, pln.Normal.Y, pln.Normal.Z)

        Dim vFromOrigin As Vector = axisOrigin.VectorTo(pln.RootPoint)

        Dim denom As Double = vNrm.DotProduct(vDir)

        ' A dot product below 1e-7 means the axis runs practically parallel to the plane. Dividing
        ' by it would throw the point far away or give infinity.
        If Math.Abs(denom) < 0.0000001 Then
            Return Nothing
        End If

        Dim t As Double = vNrm.DotProduct(vFromOrigin) / denom

        Return tg.CreatePoint(
        axisOrigin.X + vDir.X * t,
        axisOrigin.Y + vDir.Y * t,
        axisOrigin.Z + vDir.Z * t
    )

    End Function

    ''' <summary>
    ''' Appends an axis seed unless an existing seed's origin lies within 0.0001, in the points'
    ''' units, of the new origin. Direction is not compared, so two axes through the same point
    ''' merge into the first one added. Null arguments add nothing.
    ''' </summary>
    Private Sub AddJoinFeatureAxisSeedUnique(
    ByVal dest As List(Of RoboJoinFeatureAxisSeed),
    ByVal axisOrigin As Point,
    ByVal axisDirection As UnitVector
)

        If dest Is Nothing Then Return
        If axisOrigin Is Nothing Then Return
        If axisDirection Is Nothing Then Return

        For Each x In dest
            If x Is Nothing Then Continue For
            If x.AxisOrigin Is Nothing Then Continue For

            Dim dx As Double = x.AxisOrigin.X - axisOrigin.X
            Dim dy As Double = x.AxisOrigin.Y - axisOrigin.Y
            Dim dz As Double = x.AxisOrigin.Z - axisOrigin.Z
            Dim d As Double = Math.Sqrt(dx * dx + dy * dy + dz * dz)

            If d <= 0.0001 Then
                Return
            End If
        Next

        dest.Add(New RoboJoinFeatureAxisSeed With {
        .AxisOrigin = axisOrigin,
        .AxisDirection = axisDirection
    })

    End Sub

    ''' <summary>
    ''' Runs the whole capture for one created hole feature and returns how many session holes were
    ''' registered, or 0 on any early exit. The steps are: check the join context; pick a stable
    ''' target face; build the capture seed; derive unique axis seeds; then register each axis with
    ''' the target face swapped in. The known* values, the through flag and the fallback names are
    ''' passed unchanged to every axis.
    ''' </summary>
    Private Function RegisterJoinSessionHolesFromCapturedFeature(
        ByVal createdHoleFeature As HoleFeature,
        ByVal knownHoleKind As RoboJoinHoleKind,
        ByVal knownThreadDepthMm As Double,
        ByVal knownDowelEmbedmentMm As Double,
        ByVal knownEngagementMm As Double,
        ByVal forcedIsThrough As Boolean,
        Optional ByVal fallbackThreadDesignation As String = "",
        Optional ByVal fallbackFitName As String = "",
        Optional ByVal explicitSeatFace As FaceProxy = Nothing,
        Optional ByVal debugName As String = "",
        Optional ByVal geometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry) As Integer

        ' Each guard returns 0 without logging. Only the failures after target-face resolution are
        ' written to the join file log.
        If createdHoleFeature Is Nothing Then Return 0
        If Not IsJoinCaptureModeActive() Then Return 0
        If Not HasJoinExecutionContext() Then Return 0
        If JoinCurrentTargetOccurrence Is Nothing Then Return 0

        If JoinCurrentTargetFace Is Nothing Then Return 0

        ' On host releases older than 2024, the live target face may have to be found again from
        ' the stored planar-face seed before it is used for capture. When that lookup misses, the
        ' current face is kept and only a log line records it.
        Dim isOlder As Boolean = RoboInventorVersion.IsOlderThan(ThisApplication, 2024)

        Dim stableTargetFaceForCapture As FaceProxy = JoinCurrentTargetFace

        If isOlder AndAlso JoinCurrentTargetFaceSeed IsNot Nothing Then
            Dim resolvedFace As FaceProxy = ResolveStablePlanarFaceSeedToLiveFace(
            JoinCurrentTargetFaceSeed,
            JoinCurrentTargetOccurrence,
            JoinCurrentTargetFace
        )

            If resolvedFace IsNot Nothing Then
                stableTargetFaceForCapture = resolvedFace
                JoinLog("[JOIN2020] RegisterJoinSessionHolesFromCapturedFeature stable target face resolved before capture seed | " & JoinFaceText(stableTargetFaceForCapture))
            Else
                JoinLog("[JOIN2020] RegisterJoinSessionHolesFromCapturedFeature stable target face MISS before capture seed")
            End If
        End If

        If stableTargetFaceForCapture Is Nothing Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] RegisterJoinSessionHolesFromCapturedFeature | stableTargetFaceForCapture = Nothing")
            Return 0
        End If

        Dim seed As RoboJoinFeatureCaptureSeed = Nothing

        If Not TryBuildJoinFeatureCaptureSeed(
        createdHoleFeature,
        JoinCurrentTargetOccurrence,
        stableTargetFaceForCapture,
        seed
    ) Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] RegisterJoinSessionHolesFromCapturedFeature | TryBuildJoinFeatureCaptureSeed=False")
            Return 0
        End If

        Dim axisSeeds As List(Of RoboJoinFeatureAxisSeed) = BuildJoinFeatureAxisSeedsFromCaptureSeed(seed)

        If axisSeeds Is Nothing OrElse axisSeeds.Count = 0 Then
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] RegisterJoinSessionHolesFromCapturedFeature | axisSeeds=0")
            Return 0
        End If

        ' The shared _joinCurrentTargetFace is replaced so that
        ' RegisterJoinSessionHoleFromCreatedFeature sees the face the seed was built on. The
        ' explicitSeatFace argument was evaluated by the caller before this swap, so it still
        ' holds the unresolved face.
        Dim oldTargetFace As FaceProxy = JoinCurrentTargetFace
        Dim registeredCount As Integer = 0

        Try
            _joinCurrentTargetFace = stableTargetFaceForCapture

            For Each ax In axisSeeds
                If ax Is Nothing Then Continue For
                If ax.AxisOrigin Is Nothing Then Continue For
                If ax.AxisDirection Is Nothing Then Continue For

                Dim sessionHole As SessionHole =
                RegisterJoinSessionHoleFromCreatedFeature(
                   createdHoleFeature,
                   ax.AxisOrigin,
                   ax.AxisDirection,
                   knownHoleKind,
                   knownThreadDepthMm,
                   knownDowelEmbedmentMm,
                   knownEngagementMm,
                   forcedIsThrough,
                   fallbackThreadDesignation,
                   fallbackFitName,
                   explicitSeatFace,
                   debugName,
                   geometryFlavor
                )

                ' Only non-Nothing results are counted, so the return value can be lower than the
                ' number of axis seeds.
                If sessionHole IsNot Nothing Then
                    registeredCount += 1
                End If
            Next
        Finally
            ' Restoring the target face in Finally keeps the session's face unchanged after the
            ' call, even when a registration throws.
            _joinCurrentTargetFace = oldTargetFace
        End Try

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] RegisterJoinSessionHolesFromCapturedFeature | debugName=" & debugName & " | registered=" & registeredCount.ToString())

        Return registeredCount

    End Function

    ''' <summary>
    ''' Registers a through clearance hole with no depths and the current target face as seat. The
    ''' object collection is not read here.
    ''' </summary>
    Private Sub RegisterJoinPlainThroughHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection)

        If Not IsJoinCaptureModeActive() Then Return
        If Not HasJoinExecutionContext() Then Return
        If createdHoleFeature Is Nothing Then Return

        RegisterJoinSessionHolesFromCapturedFeature(
       createdHoleFeature,
       RoboJoinHoleKind.Clearance,
       0.0#,
       0.0#,
       0.0#,
       True,
       "",
       "",
       JoinCurrentTargetFace,
       "JOIN_PLAIN_THROUGH",
       RoboJoinHoleGeometryFlavor.DefaultGeometry
   )

    End Sub

    ''' <summary>
    ''' Registers a blind clearance hole. The blind depth is passed in the embedment slot, and a
    ''' depth of zero or less registers nothing.
    ''' </summary>
    Private Sub RegisterJoinPlainBlindHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal blindDepthMm As Double)

        If Not IsJoinCaptureModeActive() Then Return
        If Not HasJoinExecutionContext() Then Return
        If createdHoleFeature Is Nothing Then Return
        If blindDepthMm <= 0.0# Then Return

        RegisterJoinSessionHolesFromCapturedFeature(
       createdHoleFeature,
       RoboJoinHoleKind.Clearance,
       0.0#,
       blindDepthMm,
       0.0#,
       False,
       "",
       "",
       JoinCurrentTargetFace,
       "JOIN_PLAIN_BLIND",
       RoboJoinHoleGeometryFlavor.DefaultGeometry
   )

    End Sub

    ''' <summary>
    ''' Registers a through dowel hole with the given fit name and the fitted-plain geometry flavor.
    ''' </summary>
    Private Sub RegisterJoinFittedThroughHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal fitName As String)

        If Not IsJoinCaptureModeActive() Then Return
        If Not HasJoinExecutionContext() Then Return
        If createdHoleFeature Is Nothing Then Return

        RegisterJoinSessionHolesFromCapturedFeature(
       createdHoleFeature,
       RoboJoinHoleKind.Dowel,
       0.0#,
       0.0#,
       0.0#,
       True,
       "",
       fitName,
       JoinCurrentTargetFace,
       "JOIN_FIT_THROUGH",
       RoboJoinHoleGeometryFlavor.FittedPlainHole
   )

    End Sub

    ''' <summary>
    ''' Registers a blind dowel hole. The blind depth is passed as the dowel embedment depth, and a
    ''' depth of zero or less registers nothing.
    ''' </summary>
    Private Sub RegisterJoinFittedBlindHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal blindDepthMm As Double,
        ByVal fitName As String)

        If Not IsJoinCaptureModeActive() Then Return
        If Not HasJoinExecutionContext() Then Return
        If createdHoleFeature Is Nothing Then Return
        If blindDepthMm <= 0.0# Then Return

        RegisterJoinSessionHolesFromCapturedFeature(
       createdHoleFeature,
       RoboJoinHoleKind.Dowel,
       0.0#,
       blindDepthMm,
       0.0#,
       False,
       "",
       fitName,
       JoinCurrentTargetFace,
       "JOIN_FIT_BLIND",
       RoboJoinHoleGeometryFlavor.FittedPlainHole
   )

    End Sub

    ''' <summary>
    ''' Registers a through clearance hole whose screw size is the fallback thread designation, with
    ''' a fit name and no explicit seat face. The capture-mode and context checks are left to
    ''' RegisterJoinSessionHolesFromCapturedFeature, but an empty or null object collection stops
    ''' the call here.
    ''' </summary>
    Private Sub RegisterJoinFittedClearanceThroughHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal screwSize As String,
        ByVal fitName As String)

        If createdHoleFeature Is Nothing Then Return
        If oCol Is Nothing OrElse oCol.Count = 0 Then Return

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] RegisterJoinFittedClearanceThroughHolesFromObjectCollection | screwSize=" & screwSize & " | fitName=" & fitName)

        RegisterJoinSessionHolesFromCapturedFeature(
        createdHoleFeature,
        RoboJoinHoleKind.Clearance,
        0.0#,
        0.0#,
        0.0#,
        True,
        screwSize,
        fitName,
        Nothing,
        "JOIN_FIT_CLEARANCE_THROUGH",
        RoboJoinHoleGeometryFlavor.FittedPlainHole
    )

    End Sub

    ''' <summary>
    ''' Returns the parsed metric nominal diameter in mm. Any value that is not positive, including
    ''' a failed parse, becomes 0.
    ''' </summary>
    Private Function ResolveJoinThreadNominalDiameterMm(
        ByVal threadDesignation As String) As Double

        Dim nomMm As Double = TryParseMetricNominalMm(threadDesignation)

        If nomMm > 0.0# Then
            Return nomMm
        End If

        Return 0.0#

    End Function

    ''' <summary>
    ''' Registers a through tapped hole. The engagement length is estimated from the created
    ''' feature, because a through thread has no thread depth of its own. A null or blank hole type
    ''' registers nothing.
    ''' </summary>
    Private Sub RegisterJoinTappedThroughHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal holeType As String)

        If Not IsJoinCaptureModeActive() Then Return
        If Not HasJoinExecutionContext() Then Return
        If createdHoleFeature Is Nothing Then Return

        ' A null holeType becomes an empty string before Trim, so a missing designation ends in
        ' the blank check instead of throwing.
        Dim ht As String = If(holeType, "").Trim()
        If String.IsNullOrWhiteSpace(ht) Then Return

        Dim throughEngagementMm As Double =
        EstimateJoinTappedThroughEngagementMm(createdHoleFeature, ht)

        JoinLog("RegisterJoinTappedThroughHolesFromObjectCollection | holeType=" & ht)

        RegisterJoinSessionHolesFromCapturedFeature(
       createdHoleFeature,
       RoboJoinHoleKind.Thread,
       0.0#,
       0.0#,
       throughEngagementMm,
       True,
       ht,
       "",
       JoinCurrentTargetFace,
       "JOIN_TAPPED_THROUGH",
       RoboJoinHoleGeometryFlavor.DefaultGeometry
   )

    End Sub

    ''' <summary>
    ''' Registers a blind tapped hole with the given thread depth and no engagement length. A depth
    ''' of zero or less, or a blank hole type, registers nothing.
    ''' </summary>
    Private Sub RegisterJoinTappedBlindHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal threadDepthMm As Double,
        ByVal holeType As String)

        If Not IsJoinCaptureModeActive() Then Return
        If Not HasJoinExecutionContext() Then Return
        If createdHoleFeature Is Nothing Then Return
        If threadDepthMm <= 0.0# Then Return

        Dim ht As String = If(holeType, "").Trim()
        If String.IsNullOrWhiteSpace(ht) Then Return

        JoinLog("RegisterJoinTappedBlindHolesFromObjectCollection | holeType=" & ht & " | threadDepthMm=" & threadDepthMm.ToString(Globalization.CultureInfo.InvariantCulture))

        RegisterJoinSessionHolesFromCapturedFeature(
       createdHoleFeature,
       RoboJoinHoleKind.Thread,
       threadDepthMm,
       0.0#,
       0.0#,
       False,
       ht,
       "",
       JoinCurrentTargetFace,
       "JOIN_TAPPED_BLIND",
       RoboJoinHoleGeometryFlavor.DefaultGeometry
   )

    End Sub

    ''' <summary>
    ''' Registers a blind tapped hole with a fitted counterbore and no explicit seat face. Only a
    ''' null feature or an empty object collection stops it here. The hole type is passed as given,
    ''' without trimming.
    ''' </summary>
    Private Sub RegisterJoinFittedTappedBlindHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal holeType As String,
        ByVal threadDepthMm As Double,
        ByVal fitName As String)

        If createdHoleFeature Is Nothing Then Return
        If oCol Is Nothing OrElse oCol.Count = 0 Then Return

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] RegisterJoinFittedTappedBlindHolesFromObjectCollection | holeType=" & holeType & " | threadDepthMm=" & threadDepthMm.ToString(Globalization.CultureInfo.InvariantCulture) & " | fitName=" & fitName)

        RegisterJoinSessionHolesFromCapturedFeature(
        createdHoleFeature,
        RoboJoinHoleKind.Thread,
        threadDepthMm,
        0.0#,
        0.0#,
        False,
        holeType,
        fitName,
        Nothing,
        "JOIN_TAPPED_FIT_BLIND",
        RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore
    )

    End Sub

    ''' <summary>
    ''' Registers a through tapped hole with a fitted counterbore. Thread depth and engagement are
    ''' both 0, and there is no explicit seat face. Only a null feature or an empty object
    ''' collection stops it here.
    ''' </summary>
    Private Sub RegisterJoinFittedTappedThroughHolesFromObjectCollection(
        ByVal createdHoleFeature As HoleFeature,
        ByVal oCol As ObjectCollection,
        ByVal holeType As String,
        ByVal fitName As String)

        If createdHoleFeature Is Nothing Then Return
        If oCol Is Nothing OrElse oCol.Count = 0 Then Return

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN_CAPTURE] RegisterJoinFittedTappedThroughHolesFromObjectCollection | holeType=" & holeType & " | fitName=" & fitName)

        RegisterJoinSessionHolesFromCapturedFeature(
        createdHoleFeature,
        RoboJoinHoleKind.Thread,
        0.0#,
        0.0#,
        0.0#,
        True,
        holeType,
        fitName,
        Nothing,
        "JOIN_TAPPED_FIT_THROUGH",
        RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore
    )

    End Sub

    ''' <summary>
    ''' Estimates the engagement length as twice the hole diameter. The diameter comes first from
    ''' the feature snapshot and otherwise from the parsed metric nominal size of the designation,
    ''' so a 6 mm snapshot diameter gives 12 mm. Returns 0 when neither source gives a positive
    ''' value.
    ''' </summary>
    Private Function EstimateJoinTappedThroughEngagementMm(
        ByVal createdHoleFeature As HoleFeature,
        ByVal fallbackThreadDesignation As String) As Double

        Dim snap As RoboJoinHoleFeatureSnapshot = Nothing

        If TryBuildJoinHoleFeatureSnapshot(createdHoleFeature, snap) Then
            If snap IsNot Nothing AndAlso snap.DiameterMm > 0.0# Then
                Return snap.DiameterMm * 2.0#
            End If
        End If

        ' Used only when the snapshot cannot be built or reports no positive diameter.
        Dim nomMm As Double = TryParseMetricNominalMm(fallbackThreadDesignation)

        If nomMm > 0.0# Then
            Return nomMm * 2.0#
        End If

        Return 0.0#

    End Function

End Class
