' Recognises drilled holes in Inventor solid bodies by reading face and edge geometry, including
' holes that run from a planar mouth into another, non-coaxial cylindrical bore. A wall face grows
' into a patch of faces on the same underlying surface (SurfacePatch via SameSupport). ReadRings
' walks that patch's boundary: coaxial circular edges become rings, edges shared with another hole
' wall are treated as trims, and anything else aborts with an InvalidOperationException.
' ReadHoleToForeignCylinder chains these steps with CheckMouth, ForeignCylinderNeighbours and a
' ray–cylinder intersection to build a Hole, turning any failure into a reason string. All
' comparisons share the tolerance _tol in Inventor's centimetre units.
Imports Inventor

Partial Public Class RoboNativeEngine

    ''' <summary>
    ''' Returns a full circle for circles, for arcs (widened to their whole circle) and for ellipses
    ''' that are round within _tol; any other curve, and any ellipse that is too eccentric, gives
    ''' Nothing.
    ''' </summary>
    Private Function GetCircle(edge As Edge) As Circle
        Dim geom = edge.Geometry
        Dim circle = TryCast(geom, Circle)
        If circle IsNot Nothing Then Return circle

        Dim arc = TryCast(geom, Arc3d)
        If arc IsNot Nothing Then Return _app.TransientGeometry.CreateCircle(arc.Center, arc.Normal, arc.Radius)

        Dim ellipse = TryCast(geom, EllipseFull)
        If ellipse Is Nothing Then Return Nothing

        ' The major radius comes from the axis vector's length and the minor one from the ratio; a
        ' degenerate ellipse is rejected before the comparison below.
        Dim majorRadius = ellipse.MajorAxisVector.Length
        Dim minorRadius = majorRadius * ellipse.MinorMajorRatio
        If majorRadius <= 0.0 OrElse minorRadius <= 0.0 Then Return Nothing

        Dim larger = Math.Max(majorRadius, minorRadius)
        Dim smaller = Math.Min(majorRadius, minorRadius)
        ' The difference is doubled so it compares diameters, not radii. Example: radii 0.5005 and
        ' 0.5 cm give 0.001, which passes only if _tol is at least 0.001.
        Dim radialDelta = 2.0 * (larger - smaller)
        Dim accepted = radialDelta <= _tol
        ' Inventor lengths are centimetres, so radius × 20 logs a diameter in mm, and × 10
        ' converts a length to mm.
        Log("ELLIPSE CHECK | edge=" & edge.TransientKey.ToString & " | majorDmm=" & F(larger * 20.0) &
            " | minorDmm=" & F(smaller * 20.0) & " | deltaDmm=" & F(radialDelta * 10.0) &
            " | toleranceMm=" & F(_tol * 10.0) & " | accepted=" & accepted.ToString)
        If Not accepted Then Return Nothing

        ' An accepted near-circle is replaced by a circle of the mean radius, e.g. 0.50025 for the
        ' radii above.
        Dim radius = (larger + smaller) / 2.0
        Return _app.TransientGeometry.CreateCircle(ellipse.Center, ellipse.Normal, radius)
    End Function

    ''' <summary>
    ''' Treats circles as equal when the centres and radii agree within _tol and the planes are
    ''' parallel; the absolute dot product accepts opposite normals, so the sense of traversal does
    ''' not matter.
    ''' </summary>
    Private Function SameCircle(a As Circle, b As Circle) As Boolean
        Return a.Center.DistanceTo(b.Center) <= _tol AndAlso
               Math.Abs(a.Radius - b.Radius) <= _tol AndAlso
               Math.Abs(a.Normal.DotProduct(b.Normal)) > 0.999999
    End Function

    ''' <summary>
    ''' Reports the base point and axis of cylindrical and conical faces; any other surface returns
    ''' False and leaves the ByRef outputs untouched.
    ''' </summary>
    Private Function GetWallAxis(face As Face,
                                 ByRef origin As Point,
                                 ByRef axis As UnitVector) As Boolean
        Dim cylinder = TryCast(face.Geometry, Cylinder)
        If cylinder IsNot Nothing Then
            origin = cylinder.BasePoint
            axis = cylinder.AxisVector
            Return True
        End If
        Dim cone = TryCast(face.Geometry, Cone)
        If cone IsNot Nothing Then
            origin = cone.BasePoint
            axis = cone.AxisVector
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Two axes coincide when their directions are parallel in either sense and point b lies on the
    ''' line through a.
    ''' </summary>
    Private Function SameAxis(a As Point, na As UnitVector,
                              b As Point, nb As UnitVector) As Boolean
        ' The length of (b − a) × na is the perpendicular distance from b to a's line, because na
        ' has unit length.
        Return Math.Abs(na.DotProduct(nb)) > 0.999999 AndAlso
               a.VectorTo(b).CrossProduct(na.AsVector).Length <= _tol
    End Function

    ''' <summary>
    ''' Decides whether two faces lie on one underlying plane, cylinder or cone, so that faces split
    ''' by seams or edges can be grouped. Any other surface type returns False, because GetWallAxis
    ''' fails for it.
    ''' </summary>
    Private Function SameSupport(a As Face, b As Face) As Boolean
        If a.SurfaceType <> b.SurfaceType Then Return False

        Dim planeA = TryCast(a.Geometry, Plane)
        If planeA IsNot Nothing Then
            ' This cast cannot fail, because the surface types were checked equal above.
            Dim planeB = CType(b.Geometry, Plane)
            ' Planes match when their normals are parallel and B's root point lies within _tol of
            ' plane A.
            Return Math.Abs(planeA.Normal.DotProduct(planeB.Normal)) > 0.999999 AndAlso
                   Math.Abs(planeA.RootPoint.VectorTo(planeB.RootPoint).DotProduct(planeA.Normal.AsVector)) <= _tol
        End If

        Dim originA As Point = Nothing, originB As Point = Nothing
        Dim axisA As UnitVector = Nothing, axisB As UnitVector = Nothing
        If Not GetWallAxis(a, originA, axisA) OrElse Not GetWallAxis(b, originB, axisB) OrElse
           Not SameAxis(originA, axisA, originB, axisB) Then Return False

        Dim cylinderA = TryCast(a.Geometry, Cylinder)
        If cylinderA IsNot Nothing Then
            Return Math.Abs(cylinderA.Radius - CType(b.Geometry, Cylinder).Radius) <= _tol
        End If

        Dim coneA = CType(a.Geometry, Cone)
        Dim coneB = CType(b.Geometry, Cone)
        ' The slope is the change of radius per unit length along the axis, negative for a
        ' narrowing cone. Multiplying B's slope by the axis dot product below corrects for cones
        ' whose axes point opposite ways.
        Dim slopeA = Math.Tan(coneA.HalfAngle) * If(coneA.IsExpanding, 1.0, -1.0)
        Dim slopeB = Math.Tan(coneB.HalfAngle) * If(coneB.IsExpanding, 1.0, -1.0)
        Dim signedDistance = originA.VectorTo(originB).DotProduct(axisA.AsVector)
        ' Besides matching slopes, A's radius carried to B's base point (radius + distance ×
        ' slope) must equal B's radius. Example: A has radius 1 and slope 0.5, B's base lies 2
        ' further along the axis, so B must have radius 2.
        Return Math.Abs(slopeA - slopeB * axisA.DotProduct(axisB)) <= 0.000001 AndAlso
               Math.Abs(coneA.Radius + signedDistance * slopeA - coneB.Radius) <= _tol
    End Function

    ''' <summary>
    ''' Breadth-first flood fill through edge-adjacent faces, starting at the seed and returning it
    ''' first; the result is the set of connected faces sharing the seed's surface.
    ''' </summary>
    Private Function SurfacePatch(seed As Face) As List(Of Face)
        Dim result As New List(Of Face) From {seed}
        Dim keys As New HashSet(Of Integer) From {seed.TransientKey}
        Dim position = 0
        While position < result.Count
            For Each edge As Edge In result(position).Edges
                For Each test As Face In edge.Faces
                    ' Each candidate is compared with the seed rather than with the face it was
                    ' reached from, so tolerance cannot accumulate along a chain of faces.
                    If Not keys.Contains(test.TransientKey) AndAlso SameSupport(seed, test) Then
                        keys.Add(test.TransientKey)
                        result.Add(test)
                    End If
                Next
            Next
            position += 1
        End While
        Return result
    End Function

    ''' <summary>
    ''' True only for a cylindrical or conical face whose axis differs from the given one and which
    ''' IsInnerSurface accepts. A coaxial wall, such as another part of the same hole, is never
    ''' foreign.
    ''' </summary>
    Private Function ForeignHoleWall(face As Face, origin As Point, axis As UnitVector) As Boolean
        Dim wallOrigin As Point = Nothing
        Dim wallAxis As UnitVector = Nothing
        If Not GetWallAxis(face, wallOrigin, wallAxis) OrElse
           SameAxis(origin, axis, wallOrigin, wallAxis) Then Return False
        Return IsInnerSurface(face, wallOrigin, wallAxis)
    End Function

    ''' <summary>
    ''' Reports whether any face touching the hole's profile faces, along a shared edge, is another
    ''' hole's wall. The profile faces themselves also appear in edge.Faces but are coaxial, so they
    ''' never count.
    ''' </summary>
    Private Function ProfileIntersects(h As Hole) As Boolean
        For Each sourceFace In h.ProfileFaces
            For Each edge As Edge In sourceFace.Edges
                For Each neighbour As Face In edge.Faces
                    If ForeignHoleWall(neighbour, h.A, h.Direction) Then Return True
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Endpoints are matched A to A and B to B, so the same hole recorded in the opposite direction
    ''' is not recognised as identical.
    ''' </summary>
    Private Function SamePhysicalHole(a As Hole, b As Hole) As Boolean
        Return a.Kind = b.Kind AndAlso
               a.A.DistanceTo(b.A) <= _tol AndAlso
               a.B.DistanceTo(b.B) <= _tol AndAlso
               Math.Abs(a.Diameter - b.Diameter) <= _tol
    End Function

    ''' <summary>
    ''' Adds source faces the target lacks, keyed by TransientKey and keeping the target's order,
    ''' and sets the target as interrupted if either hole was.
    ''' </summary>
    Private Sub MergeHoleFaces(target As Hole, source As Hole)
        Dim keys As New HashSet(Of Integer)(target.ProfileFaces.Select(Function(f) f.TransientKey))
        For Each sourceFace In source.ProfileFaces
            If keys.Add(sourceFace.TransientKey) Then target.ProfileFaces.Add(sourceFace)
        Next
        target.Interrupted = target.Interrupted OrElse source.Interrupted
    End Sub

    ''' <summary>
    ''' Collects the coaxial circular edges on the boundary of the wall's patch. Returns exactly two
    ''' rings, or one when allowSingleRing is set; any other count, a non-manifold edge or an
    ''' unexplained boundary edge throws.
    ''' </summary>
    Private Function ReadRings(face As Face, origin As Point, axis As UnitVector,
                               Optional allowSingleRing As Boolean = False) As List(Of HoleRing)
        Dim rings As List(Of HoleRing) = New List(Of HoleRing)()
        Dim patch As List(Of Face) = SurfacePatch(face)
        ' Edges with no neighbour outside these keys are internal seams of the patch and are
        ' skipped.
        Dim patchKeys As New HashSet(Of Integer)(patch.Select(Function(f) f.TransientKey))
        Dim edgeKeys As New HashSet(Of Integer)()

        For Each sourceFace In patch
            For Each edge As Edge In sourceFace.Edges
                ' An edge shared by two patch faces is visited only once.
                If Not edgeKeys.Add(edge.TransientKey) Then Continue For

                Dim neighbours = edge.Faces.Cast(Of Face)() _
                                  .Where(Function(f) Not patchKeys.Contains(f.TransientKey)) _
                                  .ToList()
                If neighbours.Count = 0 Then Continue For
                ' A boundary edge must border exactly one outside face, which is stored as the
                ' ring's Other face (the mouth or floor).
                If neighbours.Count <> 1 Then Throw New InvalidOperationException("NON_MANIFOLD_BOUNDARY")

                Dim other = neighbours(0)
                Dim circle = GetCircle(edge)
                Dim isHoleRing As Boolean = False
                If circle IsNot Nothing Then
                    Dim centreAxisDistance = origin.VectorTo(circle.Center).CrossProduct(axis.AsVector).Length
                    ' The value is clamped to 1 so the Acos in the log below cannot get NaN from
                    ' rounding.
                    Dim normalAlignment = Math.Min(1.0, Math.Abs(circle.Normal.DotProduct(axis)))
                    Dim alignedNormal = normalAlignment > 0.999999
                    If edge.GeometryType = CurveTypeEnum.kEllipseFullCurve Then
                        ' For an ellipse, radius × |normal × axis| (radius × sine of the tilt) is
                        ' roughly how far its rim departs from a plane perpendicular to the axis.
                        ' That departure must also be within _tol.
                        Dim axisVector = circle.Normal.AsVector.CrossProduct(axis.AsVector)
                        Dim axialDeviation = circle.Radius * axisVector.Length
                        alignedNormal = alignedNormal AndAlso axialDeviation <= _tol
                        Log("ELLIPSE ALIGNMENT | edge=" & edge.TransientKey.ToString &
                            " | angleDeg=" & F(Math.Acos(normalAlignment) * 180.0 / Math.PI) &
                            " | axialDeviationMm=" & F(axialDeviation * 10.0) &
                            " | axisDistanceMm=" & F(centreAxisDistance * 10.0) &
                            " | accepted=" & (alignedNormal AndAlso centreAxisDistance <= _tol).ToString)
                    End If
                    ' A ring needs a normal parallel to the hole axis and a centre on that axis.
                    isHoleRing = alignedNormal AndAlso centreAxisDistance <= _tol
                End If

                If isHoleRing Then
                    ' The same circle can be reached through several edges (for example a rim
                    ' split in two), so duplicates are dropped and count as one ring level.
                    If Not rings.Any(Function(r) SameCircle(r.Circle, circle)) Then
                        rings.Add(New HoleRing() With {.Edge = edge, .Circle = circle, .Other = other})
                        Log("RING ACCEPT | face=" & face.TransientKey.ToString & " | Dmm=" & F(circle.Radius * 20.0) &
                            " | center=" & PointText(circle.Center))
                    End If
                    Continue For
                End If

                ' A non-circular boundary against a foreign hole wall is where another bore cuts
                ' through this one; it is accepted without becoming a ring.
                If ForeignHoleWall(other, origin, axis) Then
                    Log("RING TRIM | face=" & face.TransientKey.ToString &
                        " | edge=" & edge.TransientKey.ToString & " | neighbour=" & other.TransientKey.ToString &
                        " | type=" & other.SurfaceType.ToString)
                    Continue For
                End If

                Log("RING REJECT | face=" & face.TransientKey.ToString & " | edge=" & edge.TransientKey.ToString &
                    " | geom=" & edge.GeometryType.ToString & " | neighbour=" & other.TransientKey.ToString &
                    " | type=" & other.SurfaceType.ToString)
                ' Any other boundary shape means the wall is trimmed in a way this reader does not
                ' model.
                Throw New InvalidOperationException("UNSUPPORTED_TRIM_BOUNDARY")
            Next
        Next

        ' Zero rings always throws, one ring throws unless allowSingleRing is set, and three or
        ' more always throw.
        If rings.Count <> 2 AndAlso (Not allowSingleRing OrElse rings.Count <> 1) Then
            Throw New InvalidOperationException("EXPECTED_TWO_RING_LEVELS; found=" & rings.Count.ToString)
        End If
        Return rings
    End Function

    ''' <summary>
    ''' Lists, without duplicates, the cylindrical faces outside the wall's patch that share a
    ''' boundary edge with it and are foreign hole walls.
    ''' </summary>
    Private Function ForeignCylinderNeighbours(face As Face,
                                               origin As Point,
                                               axis As UnitVector) As List(Of Face)
        Dim result As List(Of Face) = New List(Of Face)()
        Dim patch As List(Of Face) = SurfacePatch(face)
        Dim patchKeys As HashSet(Of Integer) = New HashSet(Of Integer)(patch.Select(Function(f As Face) f.TransientKey))
        Dim edgeKeys As HashSet(Of Integer) = New HashSet(Of Integer)()

        For Each sourceFace As Face In patch
            For Each edge As Edge In sourceFace.Edges
                If Not edgeKeys.Add(edge.TransientKey) Then Continue For
                For Each neighbour As Face In edge.Faces
                    If patchKeys.Contains(neighbour.TransientKey) OrElse
                       neighbour.SurfaceType <> SurfaceTypeEnum.kCylinderSurface OrElse
                       Not ForeignHoleWall(neighbour, origin, axis) OrElse
                       result.Any(Function(f As Face) f.TransientKey = neighbour.TransientKey) Then Continue For
                    result.Add(neighbour)
                Next
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Tries both senses of the hole axis from the mouth and keeps the one whose first forward hit
    ''' on the target cylinder is nearest and farther than _tol.
    ''' </summary>
    Private Function DirectionTowardForeignCylinder(mouth As Point,
                                                    axis As UnitVector,
                                                    target As Cylinder) As UnitVector
        Dim negativeAxis = _app.TransientGeometry.CreateVector(-axis.X, -axis.Y, -axis.Z).AsUnitVector()
        Dim bestDirection As UnitVector = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each candidate In {axis, negativeAxis}
            ' A direction that misses the target, runs parallel to it or only reaches it behind
            ' the mouth throws; that candidate is skipped.
            Try
                Dim nearest = FirstForwardCylinderIntersection(mouth, candidate, target)
                Dim d = mouth.DistanceTo(nearest)
                If d > _tol AndAlso d < bestDistance Then
                    bestDirection = candidate
                    bestDistance = d
                End If
            Catch ex As InvalidOperationException
            End Try
        Next

        If bestDirection Is Nothing Then Throw New InvalidOperationException("TO_FACE_TARGET_DIRECTION_UNKNOWN")
        Return bestDirection
    End Function

    ''' <summary>
    ''' Finds where the ray start + t × direction first meets the infinite target cylinder for t
    ''' &gt; _tol, by solving for the radial distance from the target axis.
    ''' </summary>
    Private Function FirstForwardCylinderIntersection(startPoint As Point,
                                                      direction As UnitVector,
                                                      target As Cylinder) As Point
        Dim delta = target.BasePoint.VectorTo(startPoint)
        Dim targetAxis = target.AxisVector
        Dim directionVector = direction.AsVector

        ' Subtracting the axial part of the offset and of the direction leaves their components
        ' perpendicular to the target axis, where the cylinder is a circle.
        Dim deltaAlongAxis = delta.DotProduct(targetAxis.AsVector)
        delta.SubtractVector(_app.TransientGeometry.CreateVector(
            targetAxis.X * deltaAlongAxis,
            targetAxis.Y * deltaAlongAxis,
            targetAxis.Z * deltaAlongAxis))
        Dim directionAlongAxis = directionVector.DotProduct(targetAxis.AsVector)
        directionVector.SubtractVector(_app.TransientGeometry.CreateVector(
            targetAxis.X * directionAlongAxis,
            targetAxis.Y * directionAlongAxis,
            targetAxis.Z * directionAlongAxis))

        ' The quadratic a t² + b t + c = 0 states |delta + t × direction⊥|² = radius². Example:
        ' start 3 from the axis heading straight at it, radius 1: a=1, b=−6, c=8, roots 2 and 4,
        ' so t=2.
        Dim a = directionVector.DotProduct(directionVector)
        Dim b = 2.0 * delta.DotProduct(directionVector)
        Dim c = delta.DotProduct(delta) - target.Radius * target.Radius
        ' A perpendicular component near zero means the ray is parallel to the target axis and
        ' never crosses its wall.
        If a <= _tol * _tol Then Throw New InvalidOperationException("TO_FACE_AXIS_PARALLEL_TO_TARGET")

        Dim discriminant = b * b - 4.0 * a * c
        ' A slightly negative discriminant within _tol is treated as a tangent touch and clamped
        ' to zero.
        If discriminant < -_tol Then Throw New InvalidOperationException("TO_FACE_TARGET_NOT_REACHED")
        discriminant = Math.Max(0.0, discriminant)

        Dim root = Math.Sqrt(discriminant)
        Dim firstParameter = (-b - root) / (2.0 * a)
        Dim secondParameter = (-b + root) / (2.0 * a)
        ' Only roots ahead of the start count; the smaller is the entry into the cylinder wall.
        Dim candidates = {firstParameter, secondParameter}.Where(Function(v) v > _tol).OrderBy(Function(v) v).ToList()
        If candidates.Count = 0 Then Throw New InvalidOperationException("TO_FACE_TARGET_BEHIND_ENTRY")

        ' t applies to the full direction because the axial component does not change radial
        ' distance.
        Return Shift(startPoint, direction, candidates(0))
    End Function

    ''' <summary>
    ''' Reads a blind bore that starts at one planar mouth and ends where it meets another cylinder.
    ''' On success it returns the Hole; on any failure it returns Nothing and puts the exception
    ''' message in reason, which is otherwise left unchanged.
    ''' </summary>
    Private Function ReadHoleToForeignCylinder(face As Face, ByRef reason As String) As Hole
        Try
            Dim source = TryCast(face.Geometry, Cylinder)
            If source Is Nothing OrElse Not IsInnerSurface(face, source.BasePoint, source.AxisVector) Then
                Throw New InvalidOperationException("TO_FACE_NOT_INTERNAL_CYLINDER")
            End If

            ' A hole ending on another bore has no second rim, so a single ring is allowed here
            ' and then required.
            Dim rings = ReadRings(face, source.BasePoint, source.AxisVector, allowSingleRing:=True)
            If rings.Count <> 1 Then Throw New InvalidOperationException("TO_FACE_REQUIRES_ONE_ENTRY_RING")
            Dim ring = rings(0)
            If Math.Abs(ring.Circle.Radius - source.Radius) > _tol Then Throw New InvalidOperationException("TO_FACE_RADIUS_MISMATCH")
            ' The mouth must be flat and perpendicular to the axis, with no coaxial step, before
            ' the depth is measured.
            CheckMouth(ring, face, source.AxisVector)

            Dim targets = ForeignCylinderNeighbours(face, source.BasePoint, source.AxisVector)
            If targets.Count <> 1 Then Throw New InvalidOperationException("TO_FACE_FOREIGN_CYLINDER_COUNT=" & targets.Count.ToString)
            Dim targetFace = targets(0)
            Dim targetCylinder = TryCast(targetFace.Geometry, Cylinder)
            If targetCylinder Is Nothing Then Throw New InvalidOperationException("TO_FACE_TARGET_NOT_CYLINDER")

            Dim entry = ring.Circle.Center.Copy()
            ' The wall's axis has no stored sense, so the side that reaches the target first is
            ' taken as the drilling direction.
            Dim direction = DirectionTowardForeignCylinder(entry, source.AxisVector, targetCylinder)
            Dim endPoint = FirstForwardCylinderIntersection(entry, direction, targetCylinder)
            Dim length = entry.DistanceTo(endPoint)
            If length <= _tol Then Throw New InvalidOperationException("TO_FACE_ZERO_LENGTH")
            ' The midpoint of the axis segment must lie outside the solid, i.e. in the removed
            ' material; otherwise the chosen direction runs through metal.
            Dim probe = Shift(entry, direction, length / 2.0)
            If Not IsOutside(face.SurfaceBody, probe) Then Throw New InvalidOperationException("TO_FACE_AXIS_NOT_IN_VOID")

            ' The hole is marked drilled and interrupted, and keeps the target cylinder's key and
            ' geometry for later use.
            Dim result As New Hole() With {
                .A = entry, .B = endPoint, .Direction = direction,
                .Diameter = source.Radius * 2.0, .Length = length, .Face = face,
                .Kind = NativeHoleKind.Drilled, .Interrupted = True,
                .EndsOnForeignCylinder = True,
                .ForeignCylinderKey = targetFace.TransientKey,
                .ForeignCylinderOrigin = targetCylinder.BasePoint.Copy(),
                .ForeignCylinderAxis = targetCylinder.AxisVector,
                .ForeignCylinderRadius = targetCylinder.Radius
            }
            result.ProfileFaces.AddRange(SurfacePatch(face))
            ' Duplicate faces are dropped by TransientKey, keeping the first of each.
            result.ProfileFaces = result.ProfileFaces.
                GroupBy(Function(f As Face) f.TransientKey).Select(Function(g) g.First()).ToList()
            Log("TO_FACE ACCEPT | face=" & face.TransientKey.ToString & " | targetFace=" & targetFace.TransientKey.ToString &
                " | sourceDmm=" & F(result.Diameter * 10.0) & " | targetDmm=" & F(targetCylinder.Radius * 20.0) &
                " | entry=" & PointText(entry) & " | end=" & PointText(endPoint) & " | lengthMm=" & F(length * 10.0))
            Return result
        Catch ex As Exception
            reason = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Throws unless the ring's outside face is a plane perpendicular to the axis without a coaxial
    ''' step (as HasCoaxialStep reports).
    ''' </summary>
    Private Sub CheckMouth(ring As HoleRing, wall As Face, axis As UnitVector)
        Dim mouth = TryCast(ring.Other.Geometry, Plane)
        If mouth Is Nothing OrElse Math.Abs(mouth.Normal.DotProduct(axis)) < 0.999999 Then
            Throw New InvalidOperationException("MOUTH_NOT_PLANAR")
        End If

        If HasCoaxialStep(ring.Other, wall, ring.Circle.Center, axis, ring.Circle.Radius) Then
            Throw New InvalidOperationException("MULTISTEP_NOT_SUPPORTED")
        End If
    End Sub

    ''' <summary>
    ''' Checks whether the wall is a coaxial cone ending in a point whose depth fits the ring
    ''' radius; on success it returns the apex and the full included angle in radians.
    ''' </summary>
    Private Function TryReadDrillPoint(wall As Face,
                                       ring As HoleRing,
                                       axis As UnitVector,
                                       ByRef tipPoint As Point,
                                       ByRef tipAngle As Double) As Boolean
        ' Outputs are reset first, so a False result always leaves Nothing and 0.
        tipPoint = Nothing
        tipAngle = 0.0

        Dim cone = TryCast(wall.Geometry, Cone)
        If cone Is Nothing OrElse Math.Abs(cone.AxisVector.DotProduct(axis)) < 0.999999 OrElse
           cone.HalfAngle <= 0.0 Then Return False

        Dim tipDepth = 0.0
        ' The apex is taken as the vertex on the axis (radial offset within _tol) lying farthest
        ' from the ring centre along it.
        For Each vertex As Vertex In wall.Vertices
            Dim v = ring.Circle.Center.VectorTo(vertex.Point)
            Dim depth = v.DotProduct(axis.AsVector)
            v.SubtractVector(_app.TransientGeometry.CreateVector(axis.X * depth, axis.Y * depth, axis.Z * depth))
            If v.Length <= _tol AndAlso Math.Abs(depth) > tipDepth Then
                tipDepth = Math.Abs(depth)
                tipPoint = vertex.Point.Copy()
            End If
        Next
        If tipPoint Is Nothing Then Return False

        ' A cone of half-angle θ reaches its point r / tan θ past a rim of radius r. Example:
        ' r=0.5 and θ=59° give about 0.300.
        Dim expectedDepth = ring.Circle.Radius / Math.Tan(cone.HalfAngle)
        ' The tolerance grows with depth to 0.1%, but never drops below ten times _tol.
        Dim tolerance = Math.Max(_tol * 10.0, expectedDepth * 0.001)
        If Math.Abs(tipDepth - expectedDepth) > tolerance Then
            tipPoint = Nothing
            Return False
        End If

        tipAngle = cone.HalfAngle * 2.0
        Return True
    End Function

End Class
