' Collects data about circular hole edges and hole features for an assembly. Several edge helpers
' walk the edges of a face proxy and turn each into a proxy in the face's ContainingOccurrence.
' They keep only circles and arcs, then pick edges by centre distance to an axis origin or by
' radius. The cone helpers chain these steps to find a countersink insert edge and then a planar
' seat face next to it. The other half reads a HoleFeature into a RoboJoinHoleFeatureSnapshot in
' millimetres and degrees. Each reader tries the typed Inventor property first and then a by-name
' reflection lookup. Most helpers catch exceptions and return an empty list, Nothing, 0 or ""
' instead of throwing.
Option Explicit On
Option Infer On

Imports Inventor


Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>면에서 축 원점 근처에 중심이 있는 원형 edge를 수집합니다.</summary>
    Private Function GetCircularEdgesOnFaceNearAxis(
        faceProxy As FaceProxy,
        axisOrigin As Point,
        Optional centerTolCm As Double = 0.02) As List(Of EdgeProxy)

        ' Every exit returns this list, so callers get an empty list rather than Nothing when
        ' inputs are missing or nothing matches.
        Dim result As New List(Of EdgeProxy)()

        If faceProxy Is Nothing Then Return result
        If axisOrigin Is Nothing Then Return result

        ' The occurrence is needed to turn each native edge of the face into an edge proxy in the
        ' same assembly context as the face; a face without one yields no edges.
        Dim occ As ComponentOccurrence = Nothing
        Try
            occ = faceProxy.ContainingOccurrence
        Catch
            occ = Nothing
        End Try

        If occ Is Nothing Then Return result

        ' The Try covers the whole loop, so an exception during enumeration stops it but keeps the
        ' edges already collected.
        Try
            For Each ed As Edge In faceProxy.Edges

                If ed Is Nothing Then Continue For
                ' IsRoundCurveType is a cheap pre-filter on the native edge before a proxy is
                ' built; TryGetCircularEdgeCenterAndRadius still rejects anything other than a
                ' circle or an arc.
                If Not IsRoundCurveType(ed.GeometryType) Then Continue For

                Dim edgeProxy As EdgeProxy = ToEdgeProxySafe(ed, occ)
                If edgeProxy Is Nothing Then Continue For

                Dim center As Point = Nothing
                Dim radius As Double = 0.0

                If Not TryGetCircularEdgeCenterAndRadius(edgeProxy, center, radius) Then Continue For
                If center Is Nothing Then Continue For

                ' The centre comes from the proxy, so it is compared in the same space as
                ' axisOrigin.
                Dim dv As Vector = axisOrigin.VectorTo(center)
                If dv Is Nothing Then Continue For

                ' The tolerance is in Inventor's internal centimetres; with the default 0.02 cm
                ' (0.2 mm), a centre 0.015 cm away is kept and one 0.03 cm away is skipped, and
                ' exactly 0.02 is kept because the test is strict.
                If dv.Length > centerTolCm Then Continue For

                result.Add(edgeProxy)
            Next
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' 면에서 hole axis와 중심이 거의 같은 원형 edge 중 가장 큰 것을 선택합니다.
    ''' </summary>
    Private Function FindLargestCircularEdgeOnFaceNearAxis(
        faceProxy As FaceProxy,
        axisOrigin As Point,
        Optional centerTolCm As Double = 0.02) As EdgeProxy

        If faceProxy Is Nothing Then Return Nothing
        If axisOrigin Is Nothing Then Return Nothing

        Dim occ As ComponentOccurrence = Nothing
        Try
            occ = faceProxy.ContainingOccurrence
        Catch
            occ = Nothing
        End Try

        If occ Is Nothing Then Return Nothing

        Dim bestEdge As EdgeProxy = Nothing
        ' Starting at -1 lets the first accepted edge always win, since accepted edges have a
        ' positive radius.
        Dim bestRadius As Double = -1.0

        Try
            For Each ed As Edge In faceProxy.Edges

                If ed Is Nothing Then Continue For
                If Not IsRoundCurveType(ed.GeometryType) Then Continue For

                Dim edgeProxy As EdgeProxy = ToEdgeProxySafe(ed, occ)
                If edgeProxy Is Nothing Then Continue For

                Dim center As Point = Nothing
                Dim radius As Double = 0.0

                If Not TryGetCircularEdgeCenterAndRadius(edgeProxy, center, radius) Then Continue For
                If center Is Nothing Then Continue For

                Dim dv As Vector = axisOrigin.VectorTo(center)
                If dv Is Nothing Then Continue For

                If dv.Length > centerTolCm Then Continue For

                ' The comparison is strict, so on equal radii the edge met first in face.Edges
                ' order is kept.
                If radius > bestRadius Then
                    bestRadius = radius
                    bestEdge = edgeProxy
                End If
            Next
        Catch
        End Try

        Return bestEdge
    End Function

    ''' <summary>원형 edge에서 center/radius를 추출합니다.</summary>
    Private Function TryGetCircularEdgeCenterAndRadius(
        edgeProxy As EdgeProxy,
        ByRef center As Point,
        ByRef radius As Double) As Boolean

        ' Outputs are reset first, so a False result always leaves center Nothing and radius 0.
        center = Nothing
        radius = 0.0

        If edgeProxy Is Nothing Then Return False

        Try
            Select Case edgeProxy.GeometryType

                Case CurveTypeEnum.kCircleCurve
                    Dim circleObj As Circle = TryCast(edgeProxy.Geometry, Circle)
                    If circleObj Is Nothing Then Return False
                    center = circleObj.Center
                    radius = circleObj.Radius
                    ' A zero or negative radius counts as failure even when the geometry cast
                    ' succeeded.
                    Return (center IsNot Nothing) AndAlso radius > 0.0

                Case CurveTypeEnum.kCircularArcCurve
                    Dim arcObj As Arc3d = TryCast(edgeProxy.Geometry, Arc3d)
                    If arcObj Is Nothing Then Return False
                    center = arcObj.Center
                    radius = arcObj.Radius
                    Return (center IsNot Nothing) AndAlso radius > 0.0

                Case Else
                    Return False

            End Select
        Catch
            Return False
        End Try
    End Function

    ''' <summary>원형 edge 반지름을 안전하게 반환합니다.</summary>
    Private Function GetCircularEdgeRadiusSafe(
        edgeProxy As EdgeProxy) As Double

        ' Zero is the "no radius" value for null, non-circular or failing edges;
        ' FindSmallestCircularEdgeFromList filters it out, but FindLargestCircularEdgeFromList can
        ' still pick it.
        If edgeProxy Is Nothing Then Return 0.0

        Try
            Select Case edgeProxy.GeometryType

                Case CurveTypeEnum.kCircleCurve
                    Dim circleObj As Circle = TryCast(edgeProxy.Geometry, Circle)
                    If circleObj Is Nothing Then Return 0.0
                    Return circleObj.Radius

                Case CurveTypeEnum.kCircularArcCurve
                    Dim arcObj As Arc3d = TryCast(edgeProxy.Geometry, Arc3d)
                    If arcObj Is Nothing Then Return 0.0
                    Return arcObj.Radius

                Case Else
                    Return 0.0

            End Select
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>cone 면의 insert edge 후보를 찾습니다.</summary>
    Private Function FindPreferredCountersinkInsertEdgeFromCone(
        coneFace As FaceProxy,
        targetFace As FaceProxy) As EdgeProxy

        If coneFace Is Nothing Then Return Nothing
        ' Only cone faces are searched, which is why the result is a countersink insert edge.
        If coneFace.SurfaceType <> SurfaceTypeEnum.kConeSurface Then Return Nothing

        Dim occ As ComponentOccurrence = Nothing
        Try
            occ = coneFace.ContainingOccurrence
        Catch
            occ = Nothing
        End Try

        If occ Is Nothing Then Return Nothing

        ' The first pass looks for the smallest-radius round edge that touches a cylindrical face
        ' other than the cone and does not touch targetFace.
        Dim bestPlanarEdge As EdgeProxy = Nothing
        Dim bestPlanarRadius As Double = Double.MaxValue

        ' This loop has no Try, so an exception from enumerating coneFace.Edges reaches the
        ' caller.
        For Each ed As Edge In coneFace.Edges
            If ed Is Nothing Then Continue For
            If Not IsRoundCurveType(ed.GeometryType) Then Continue For

            Dim edgeProxy As EdgeProxy = ToEdgeProxySafe(ed, occ)
            If edgeProxy Is Nothing Then Continue For

            Dim adjacentFaces As List(Of FaceProxy) = GetFaceProxiesFromEdge(edgeProxy)
            If adjacentFaces Is Nothing OrElse adjacentFaces.Count = 0 Then Continue For

            Dim hasTargetFace As Boolean = False
            Dim hasPlanarCapFace As Boolean = False

            For Each f In adjacentFaces
                If f Is Nothing Then Continue For

                ' Touching targetFace rules the edge out entirely (checked after the loop), even
                ' if a cylindrical neighbour is also found.
                If targetFace IsNot Nothing AndAlso AreSameNativeFace(f, targetFace) Then
                    hasTargetFace = True
                    Continue For
                End If

                ' The cone itself is always among the edge's faces, so it is skipped before the
                ' surface test.
                If AreSameNativeFace(f, coneFace) Then
                    Continue For
                End If

                If f.SurfaceType = SurfaceTypeEnum.kCylinderSurface Then
                    hasPlanarCapFace = True
                End If
            Next

            If hasTargetFace Then Continue For
            If Not hasPlanarCapFace Then Continue For

            Dim edgeRadius As Double = GetCircularEdgeRadiusSafe(edgeProxy)
            ' Example: edges of radius 0.4 cm and 0.25 cm that both qualify give the 0.25 cm edge.
            If edgeRadius > 0.0 AndAlso edgeRadius < bestPlanarRadius Then
                bestPlanarRadius = edgeRadius
                bestPlanarEdge = edgeProxy
            End If
        Next

        If bestPlanarEdge IsNot Nothing Then Return bestPlanarEdge

        ' Fallback when no edge has a cylindrical neighbour: any round cone edge not on
        ' targetFace, still choosing the smallest positive radius.
        Dim candidateEdges As New List(Of EdgeProxy)()

        For Each ed As Edge In coneFace.Edges
            If ed Is Nothing Then Continue For
            If Not IsRoundCurveType(ed.GeometryType) Then Continue For

            Dim edgeProxy As EdgeProxy = ToEdgeProxySafe(ed, occ)
            If edgeProxy Is Nothing Then Continue For

            ' With targetFace Nothing, every round edge of the cone is a candidate.
            If targetFace IsNot Nothing AndAlso EdgeBelongsToFace(edgeProxy, targetFace) Then Continue For

            candidateEdges.Add(edgeProxy)
        Next

        Return FindSmallestCircularEdgeFromList(candidateEdges)
    End Function

    ''' <summary>insert edge에 연결된 seat face를 찾습니다.</summary>
    Private Function FindPlanarSeatFaceFromInsertEdge(
        insertRefEdge As EdgeProxy,
        targetFace As FaceProxy) As FaceProxy

        If insertRefEdge Is Nothing Then Return Nothing

        ' The faces come from GetFaceProxiesFromEdge, so they share the insert edge's occurrence
        ' and can be compared with targetFace.
        Dim adjacentFaces As List(Of FaceProxy) = GetFaceProxiesFromEdge(insertRefEdge)
        If adjacentFaces Is Nothing OrElse adjacentFaces.Count = 0 Then Return Nothing

        For Each f In adjacentFaces
            If f Is Nothing Then Continue For

            If f.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For

            If targetFace IsNot Nothing AndAlso AreSameNativeFace(f, targetFace) Then Continue For
            ' When targetFace is given, the seat must be a different face that
            ' AreFacesParallelWithMsg accepts with 0.5 and False; without targetFace, the first
            ' planar neighbour is returned.
            If targetFace IsNot Nothing AndAlso Not AreFacesParallelWithMsg(f, targetFace, 0.5, False) Then Continue For

            ' The first match in the edge's face order wins; later planar neighbours are not
            ' considered.
            Return f
        Next

        Return Nothing
    End Function

    ''' <summary>edge에 연결된 face proxy 목록을 수집합니다.</summary>
    Private Function GetFaceProxiesFromEdge(
        edgeProxy As EdgeProxy) As List(Of FaceProxy)

        Dim result As New List(Of FaceProxy)()

        If edgeProxy Is Nothing Then Return result

        Dim occ As ComponentOccurrence = Nothing
        Try
            occ = edgeProxy.ContainingOccurrence
        Catch
            occ = Nothing
        End Try

        If occ Is Nothing Then Return result

        ' The faces are read from the native edge and then re-proxied in the edge's own
        ' occurrence, so the returned proxies live in the same context as edgeProxy.
        Dim edgeObj As Edge = Nothing
        Try
            edgeObj = edgeProxy.NativeObject
        Catch
            edgeObj = Nothing
        End Try

        If edgeObj Is Nothing Then Return result

        Try
            For Each f As Face In edgeObj.Faces
                If f Is Nothing Then Continue For

                Dim proxy As FaceProxy = Nothing
                Try
                    ' A face that cannot be proxied is skipped instead of aborting the rest of the
                    ' list.
                    occ.CreateGeometryProxy(f, proxy)
                Catch
                    proxy = Nothing
                End Try

                If proxy IsNot Nothing Then
                    ' Faces go through AddFaceProxyUnique rather than being added to the list
                    ' directly.
                    AddFaceProxyUnique(result, proxy)
                End If
            Next
        Catch
        End Try

        Return result
    End Function

    ''' <summary>edge 목록에서 가장 큰 원형 edge를 선택합니다.</summary>
    Private Function FindLargestCircularEdgeFromList(
        edges As List(Of EdgeProxy)) As EdgeProxy

        If edges Is Nothing OrElse edges.Count = 0 Then Return Nothing

        Dim bestEdge As EdgeProxy = Nothing
        ' Starting at -1 means a lone edge whose radius reads as 0 is still returned; e.g.
        ' [non-circle, arc 0.3] first picks the non-circle at 0, then replaces it with the arc.
        Dim bestRadius As Double = -1.0

        For Each edgeProxy In edges
            If edgeProxy Is Nothing Then Continue For

            Dim radius As Double = GetCircularEdgeRadiusSafe(edgeProxy)
            If radius > bestRadius Then
                bestRadius = radius
                bestEdge = edgeProxy
            End If
        Next

        Return bestEdge
    End Function

    ''' <summary>edge 목록에서 가장 작은 양수 반지름 원형 edge를 선택합니다.</summary>
    Private Function FindSmallestCircularEdgeFromList(
        edges As List(Of EdgeProxy)) As EdgeProxy

        If edges Is Nothing OrElse edges.Count = 0 Then Return Nothing

        Dim bestEdge As EdgeProxy = Nothing
        ' Only positive radii can replace MaxValue, so a list with no readable circular edge
        ' returns Nothing.
        Dim bestRadius As Double = Double.MaxValue

        For Each edgeProxy In edges
            If edgeProxy Is Nothing Then Continue For

            Dim radius As Double = GetCircularEdgeRadiusSafe(edgeProxy)
            If radius > 0.0 AndAlso radius < bestRadius Then
                bestRadius = radius
                bestEdge = edgeProxy
            End If
        Next

        Return bestEdge
    End Function

    ''' <summary>native edge를 3D proxy로 안전하게 변환합니다.</summary>
    Private Function ToEdgeProxySafe(
        edgeObj As Edge,
        occ As ComponentOccurrence) As EdgeProxy

        If edgeObj Is Nothing Then Return Nothing
        If occ Is Nothing Then Return Nothing

        ' An edge that is already a proxy is returned as is, without checking it against occ.
        Dim proxy As EdgeProxy = TryCast(edgeObj, EdgeProxy)
        If proxy IsNot Nothing Then Return proxy

        Try
            ' CreateGeometryProxy fills proxy through its ByRef argument; a failure yields
            ' Nothing.
            occ.CreateGeometryProxy(edgeObj, proxy)
            Return proxy
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>ROBO JOINHOLE용 hole feature 스냅샷을 생성합니다.</summary>
    Private Function TryBuildJoinHoleFeatureSnapshot(
        holeFeature As HoleFeature,
        ByRef snapshot As RoboJoinHoleFeatureSnapshot) As Boolean

        ' snapshot stays Nothing on every False return.
        snapshot = Nothing
        If holeFeature Is Nothing Then Return False

        Dim result As New RoboJoinHoleFeatureSnapshot()
        result.DiameterMm = GetHoleFeatureDiameterMmSafe(holeFeature)
        result.ThreadDesignation = GetHoleFeatureThreadDesignationSafe(holeFeature)
        ' Thread presence is inferred only from a non-blank designation string.
        result.HasThread = Not String.IsNullOrWhiteSpace(result.ThreadDesignation)

        ReadHoleFeatureCounterboreSafe(
            holeFeature,
            result.HasCounterbore,
            result.CounterboreDiameterMm,
            result.CounterboreDepthMm
        )

        ReadHoleFeatureCountersinkSafe(
            holeFeature,
            result.HasCountersink,
            result.CountersinkDiameterMm,
            result.CountersinkAngleDeg
        )

        ' Only the main diameter decides success; missing counterbore or countersink values just
        ' leave those flags False.
        If result.DiameterMm <= 0.0 Then Return False

        snapshot = result
        Return True
    End Function

    ''' <summary>Inventor Parameter를 mm 값으로 안전하게 변환합니다.</summary>
    Private Function ParameterToMmSafe(p As Parameter) As Double
        If p Is Nothing Then Return 0.0

        Try
            ' Inventor stores lengths in centimetres, so a Value of 0.55 becomes 5.5 mm; a failed
            ' read gives 0.
            Return CDbl(p.Value * 10.0)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>Inventor Parameter를 도(degree) 값으로 안전하게 변환합니다.</summary>
    Private Function ParameterToDegSafe(p As Parameter) As Double
        If p Is Nothing Then Return 0.0

        Try
            ' Angle parameters are in radians, so 1.5708 becomes about 90 degrees.
            Return CDbl(p.Value * 180.0 / Math.PI)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>HoleFeature의 주경(mm)을 안전하게 읽습니다.</summary>
    Private Function GetHoleFeatureDiameterMmSafe(holeFeature As HoleFeature) As Double
        Return ReadHoleFeatureParameterMmSafe(
            holeFeature,
            "HoleDiameter"
        )
    End Function

    ''' <summary>HoleFeature Parameter 기반 치수(mm)를 안전하게 읽습니다.</summary>
    Private Function ReadHoleFeatureParameterMmSafe(
    holeFeature As HoleFeature,
    propertyName As String) As Double

        If holeFeature Is Nothing Then Return 0.0
        If String.IsNullOrWhiteSpace(propertyName) Then Return 0.0

        '==================================================================================================================
        ' Inventor COM Parameter 직접 읽기
        '------------------------------------------------------------------------------------------------------------------
        Try
            ' Only these four names have typed access; any other name, or a typed read that
            ' throws, falls through to the by-name lookup below.
            Select Case propertyName
                Case "HoleDiameter"
                    Return ParameterToMmSafe(holeFeature.HoleDiameter)

                Case "CBoreDiameter"
                    Return ParameterToMmSafe(holeFeature.CBoreDiameter)

                Case "CBoreDepth"
                    Return ParameterToMmSafe(holeFeature.CBoreDepth)

                Case "CSinkDiameter"
                    Return ParameterToMmSafe(holeFeature.CSinkDiameter)

            End Select
        Catch
        End Try

        '==================================================================================================================
        ' Property reflection 호환 경로
        '------------------------------------------------------------------------------------------------------------------
        Dim paramObj As Object = Nothing
        ' Fallback: look up the property by name, then read it as a Parameter or through its Value
        ' property.
        If Not TryGetComProperty(holeFeature, propertyName, paramObj) Then Return 0.0
        If paramObj Is Nothing Then Return 0.0

        Try
            Dim paramDirect As Parameter = TryCast(paramObj, Parameter)
            If paramDirect IsNot Nothing Then
                Return CDbl(paramDirect.Value * 10.0)
            End If
        Catch
        End Try

        Try
            Dim valueObj As Object = Nothing
            If TryGetComProperty(paramObj, "Value", valueObj) AndAlso valueObj IsNot Nothing Then
                ' Used when the object is not a Parameter; the Value is converted with invariant
                ' culture and scaled from cm to mm the same way.
                Return Convert.ToDouble(valueObj, System.Globalization.CultureInfo.InvariantCulture) * 10.0
            End If
        Catch
        End Try

        Return 0.0
    End Function

    ''' <summary>HoleFeature의 나사 호칭을 안전하게 읽습니다.</summary>
    Private Function GetHoleFeatureThreadDesignationSafe(holeFeature As HoleFeature) As String
        If holeFeature Is Nothing Then Return ""

        Dim tapInfoObj As Object = Nothing
        ' TapInfo is read by name as a plain Object, so its thread text is also looked up by name.
        If Not TryGetComProperty(holeFeature, "TapInfo", tapInfoObj) Then Return ""
        If tapInfoObj Is Nothing Then Return ""

        Dim candidates As String() = {
            "ThreadDesignation",
            "ThreadSize",
            "Designation",
            "DisplayName"
        }

        ' Names are tried in this order and the first non-blank trimmed value wins; e.g. a blank
        ' ThreadDesignation falls through to ThreadSize.
        For Each propertyName In candidates
            Dim valueObj As Object = Nothing
            If Not TryGetComProperty(tapInfoObj, propertyName, valueObj) Then Continue For
            If valueObj Is Nothing Then Continue For

            Dim text As String = valueObj.ToString().Trim()
            If Not String.IsNullOrWhiteSpace(text) Then Return text
        Next

        Return ""
    End Function

    ''' <summary>HoleFeature의 카운터보어 정보를 안전하게 읽습니다.</summary>
    Private Sub ReadHoleFeatureCounterboreSafe(
        holeFeature As HoleFeature,
        ByRef hasCounterbore As Boolean,
        ByRef counterboreDiameterMm As Double,
        ByRef counterboreDepthMm As Double)

        hasCounterbore = False
        counterboreDiameterMm = 0.0
        counterboreDepthMm = 0.0
        If holeFeature Is Nothing Then Return

        counterboreDiameterMm = ReadHoleFeatureParameterMmSafe(holeFeature, "CBoreDiameter")
        counterboreDepthMm = ReadHoleFeatureParameterMmSafe(holeFeature, "CBoreDepth")

        ' A counterbore counts only when both diameter and depth read as positive; a failed read
        ' on either gives 0 and so False.
        hasCounterbore = (counterboreDiameterMm > 0.0) AndAlso (counterboreDepthMm > 0.0)
    End Sub

    ''' <summary>HoleFeature의 카운터싱크 정보를 안전하게 읽습니다.</summary>
    Private Sub ReadHoleFeatureCountersinkSafe(
        holeFeature As HoleFeature,
        ByRef hasCountersink As Boolean,
        ByRef countersinkDiameterMm As Double,
        ByRef countersinkAngleDeg As Double)

        hasCountersink = False
        countersinkDiameterMm = 0.0
        countersinkAngleDeg = 0.0
        If holeFeature Is Nothing Then Return

        countersinkDiameterMm = ReadHoleFeatureParameterMmSafe(holeFeature, "CSinkDiameter")
        countersinkAngleDeg = ReadHoleFeatureAngleDegSafe(holeFeature, "CSinkAngle")

        ' Same rule for the countersink: both diameter and angle must be positive.
        hasCountersink = (countersinkDiameterMm > 0.0) AndAlso (countersinkAngleDeg > 0.0)
    End Sub

    ''' <summary>HoleFeature Parameter 기반 각도(도)를 안전하게 읽습니다.</summary>
    Private Function ReadHoleFeatureAngleDegSafe(
    holeFeature As HoleFeature,
    propertyName As String) As Double

        If holeFeature Is Nothing Then Return 0.0
        If String.IsNullOrWhiteSpace(propertyName) Then Return 0.0

        '==================================================================================================================
        ' Inventor COM Parameter 직접 읽기
        '------------------------------------------------------------------------------------------------------------------
        Try
            ' Only CSinkAngle has a typed path; other names go straight to reflection.
            Select Case propertyName
                Case "CSinkAngle"
                    Return ParameterToDegSafe(holeFeature.CSinkAngle)
            End Select
        Catch
        End Try

        '==================================================================================================================
        ' Property reflection 호환 경로
        '------------------------------------------------------------------------------------------------------------------
        Dim paramObj As Object = Nothing
        If Not TryGetComProperty(holeFeature, propertyName, paramObj) Then Return 0.0

        If paramObj Is Nothing Then Return 0.0
        Try
            Dim paramDirect As Parameter = TryCast(paramObj, Parameter)
            If paramDirect IsNot Nothing Then
                ' Same radian-to-degree conversion as ParameterToDegSafe, applied to the reflected
                ' Parameter.
                Return CDbl(paramDirect.Value * 180.0 / Math.PI)
            End If
        Catch
        End Try

        Try
            Dim valueObj As Object = Nothing
            If TryGetComProperty(paramObj, "Value", valueObj) AndAlso valueObj IsNot Nothing Then
                Dim radValue As Double = Convert.ToDouble(valueObj, System.Globalization.CultureInfo.InvariantCulture)
                Return radValue * 180.0 / Math.PI
            End If
        Catch
        End Try

        Return 0.0
    End Function

    ''' <summary>COM 객체의 프로퍼티를 문자열 이름으로 안전하게 읽습니다.</summary>
    Private Function TryGetComProperty(
        instance As Object,
        propertyName As String,
        ByRef value As Object) As Boolean

        value = Nothing
        If instance Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(propertyName) Then Return False

        Try
            ' Looks up the property by exact name on the object's runtime type.
            Dim objType As Type = instance.GetType()
            Dim propInfo As Reflection.PropertyInfo = objType.GetProperty(propertyName)
            ' An unknown name returns False, which lets callers try the next candidate.
            If propInfo Is Nothing Then Return False
            value = propInfo.GetValue(instance, Nothing)
            ' True means the property was read, even if its value is Nothing; callers check the
            ' value themselves.
            Return True
        Catch
            Return False
        End Try
    End Function


End Class
