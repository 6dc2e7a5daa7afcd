' Stand-in for Autodesk Inventor's API: a part's features (holes, cut extrusions, base features of imported
' bodies, deleted faces), written from the add-in's calls. No CAD kernel: a feature keeps what it was made
' with; a hole adds its cylindrical faces to the part's body by plain geometry (Bodies.vb), and cuts it again
' on the part's update once it was changed.
Imports System.Globalization

Namespace Inventor

    Partial Public Class PartFeatures
        Friend Sub New(def As PartComponentDefinition)
            HoleFeatures = New HoleFeatures(def)
            NonParametricBaseFeatures = New NonParametricBaseFeatures(def)
            DeleteFaceFeatures = New DeleteFaceFeatures(def)
            ExtrudeFeatures = New ExtrudeFeatures(def)
        End Sub

        Public ReadOnly Property HoleFeatures As HoleFeatures
        Public ReadOnly Property NonParametricBaseFeatures As NonParametricBaseFeatures
        Public ReadOnly Property DeleteFaceFeatures As DeleteFaceFeatures
        Public ReadOnly Property ExtrudeFeatures As ExtrudeFeatures
        ' The stand-in makes no chamfers or fillets: a part has none.
        Public ReadOnly Property ChamferFeatures As New StubCollection()
        Public ReadOnly Property FilletFeatures As New StubCollection()

        ' The part's features, as its browser lists them: in the order they were made.
        Protected Overridable Function Made() As IEnumerable(Of PartFeature)
            Return New StubCollection() {HoleFeatures, NonParametricBaseFeatures, DeleteFaceFeatures, ExtrudeFeatures}.SelectMany(Function(c) c.Cast(Of PartFeature)())
        End Function

        Private Sub Refresh()
            Items.Clear()
            Items.AddRange(Made().OrderBy(Function(f) f.MadeAt))
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Refresh() : Return MyBase.GetEnumerator()
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                Refresh() : Return MyBase.Count
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(index As Object) As Object
            Get
                Refresh() : Return MyBase.Item(index)
            End Get
        End Property

        ' A new feature, sketch or work plane leaves the part changed and waiting for its update.
        Friend Shared Sub Changed(def As ComponentDefinition)
            Dim part = TryCast(def?.Document, PartDocument)
            If part Is Nothing Then Return
            part.RequiresUpdate = True
            part.Dirty = True
        End Sub
    End Class

    ' Each feature is stamped when it is made (read from its part's file, in the order the file keeps), so its part
    ' lists its features in the order they were made.
    Partial Public Class PartFeature
        Private Shared _lastMade As Long
        Friend MadeAt As Long = Threading.Interlocked.Increment(_lastMade)

        Friend Sub Remade()
            MadeAt = Threading.Interlocked.Increment(_lastMade)
        End Sub
    End Class

    ' Holes at sketch points. A diameter is a number (cm), a tap info or a clearance info. A hole
    ' runs from its point against the sketch plane's normal (positive: into a face sketched on) or
    ' along it (negative).
    Public Class HoleFeatures
        Inherits StubCollection
        Private ReadOnly _def As PartComponentDefinition

        Friend Sub New(def As PartComponentDefinition)
            _def = def
        End Sub

        ' A hole read from its part's file has cut the body in the shape it has.
        Public Overrides Function AddItem(value As Object) As Object
            DirectCast(value, HoleFeature).KeepFirstShape()
            Return MyBase.AddItem(value)
        End Function

        Public Function AddDrilledByThroughAllExtent(placement As Object, diameter As Object, direction As PartFeatureExtentDirectionEnum) As HoleFeature
            Return Make(HoleTypeEnum.kDrilledHole, placement, diameter, Nothing, direction, Nothing, Nothing)
        End Function

        Public Function AddDrilledByDistanceExtent(placement As Object, diameter As Object, depth As Object, direction As PartFeatureExtentDirectionEnum,
                                                   Optional flatBottom As Boolean = False, Optional bottomTipAngle As Object = Nothing) As HoleFeature
            Return Make(HoleTypeEnum.kDrilledHole, placement, diameter, depth, direction, Nothing, Nothing)
        End Function

        Public Function AddDrilledByToFaceExtent(placement As Object, diameter As Object, toFace As Object, Optional extendToFace As Boolean = False) As HoleFeature
            Return Make(HoleTypeEnum.kDrilledHole, placement, diameter, Nothing, PartFeatureExtentDirectionEnum.kNegativeExtentDirection, Nothing, Nothing)
        End Function

        Public Function AddCBoreByThroughAllExtent(placement As Object, diameter As Object, direction As PartFeatureExtentDirectionEnum,
                                                   Optional cboreDiameter As Object = Nothing, Optional cboreDepth As Object = Nothing) As HoleFeature
            Return Make(HoleTypeEnum.kCounterBoreHole, placement, diameter, Nothing, direction, cboreDiameter, cboreDepth)
        End Function

        Public Function AddCBoreByDistanceExtent(placement As Object, diameter As Object, depth As Object, direction As PartFeatureExtentDirectionEnum,
                                                 Optional cboreDiameter As Object = Nothing, Optional cboreDepth As Object = Nothing,
                                                 Optional flatBottom As Boolean = False, Optional bottomTipAngle As Object = Nothing) As HoleFeature
            Return Make(HoleTypeEnum.kCounterBoreHole, placement, diameter, depth, direction, cboreDiameter, cboreDepth)
        End Function

        Public Function AddCSinkByThroughAllExtent(placement As Object, diameter As Object, direction As PartFeatureExtentDirectionEnum,
                                                   Optional csinkDiameter As Object = Nothing, Optional csinkAngle As Object = Nothing) As HoleFeature
            Return Make(HoleTypeEnum.kCounterSinkHole, placement, diameter, Nothing, direction, csinkDiameter, csinkAngle)
        End Function

        Public Function AddCSinkByDistanceExtent(placement As Object, diameter As Object, depth As Object, direction As PartFeatureExtentDirectionEnum,
                                                 Optional csinkDiameter As Object = Nothing, Optional csinkAngle As Object = Nothing,
                                                 Optional flatBottom As Boolean = False, Optional bottomTipAngle As Object = Nothing) As HoleFeature
            Return Make(HoleTypeEnum.kCounterSinkHole, placement, diameter, depth, direction, csinkDiameter, csinkAngle)
        End Function

        ' ISO metric threads: the designation's nominal size and pitch ("M8x1.25").
        Public Function CreateTapInfo(rightHanded As Boolean, threadType As String, threadDesignation As String, threadClass As String,
                                      fullThreadDepth As Boolean, Optional threadDepth As Object = Nothing) As HoleTapInfo
            Dim nominal = 0.0, pitch = 0.0
            If Not ReadMetric(threadDesignation, nominal, pitch) Then Throw New ArgumentException("Unknown thread designation " & threadDesignation)
            Dim tap As New HoleTapInfo()
            tap.SetValue("RightHanded", rightHanded)
            tap.SetValue("ThreadType", threadType)
            tap.SetValue("ThreadDesignation", threadDesignation)
            tap.SetValue("ThreadClass", threadClass)
            tap.SetValue("NominalSize", "M" & nominal.ToString("0.###", CultureInfo.InvariantCulture))
            tap.SetValue("FullThreadDepth", fullThreadDepth)
            tap.SetValue("MajorDiameterMax", nominal)
            tap.SetValue("MinorDiameterMin", nominal - pitch)
            If Not fullThreadDepth AndAlso threadDepth IsNot Nothing Then tap.ThreadDepth = LengthParameter(threadDepth)
            Return tap
        End Function

        ' A tapped hole is cut at its tap drill (cm): the usual drill of an ISO coarse thread, or
        ' the nominal size less the pitch.
        Friend Shared Function TapDrill(designation As String) As Double
            Dim nominal = 0.0, pitch = 0.0, drill = 0.0
            ReadMetric(designation, nominal, pitch)
            If Not CoarseTapDrills.TryGetValue(designation.Trim(), drill) Then drill = nominal - pitch
            Return drill / 10.0
        End Function

        Private Shared ReadOnly CoarseTapDrills As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
            {"M3x0.5", 2.5}, {"M4x0.7", 3.3}, {"M5x0.8", 4.2}, {"M6x1", 5.0}, {"M8x1.25", 6.8}, {"M10x1.5", 8.5},
            {"M12x1.75", 10.2}, {"M16x2", 14.0}, {"M20x2.5", 17.5}, {"M24x3", 21.0}}

        ' ISO 273 medium clearance, DIN 974 counterbore (cm), by the screw's size.
        Public Function CreateClearanceInfo(standard As String, fastenerType As String, size As String) As HoleClearanceInfo
            Dim row As Double() = Nothing
            If Not Clearances.TryGetValue(If(size, "").Trim(), row) Then Throw New ArgumentException("No clearance hole for " & size)
            Dim info As New HoleClearanceInfo()
            info.SetValue("Standard", standard)
            info.SetValue("FastenerType", fastenerType)
            info.SetValue("FastenerSize", size)
            info.SetValue("Diameter", row(0) / 10.0)
            info.SetValue("CBoreDiameter", row(1) / 10.0)
            info.SetValue("CBoreDepth", row(2) / 10.0)
            Return info
        End Function

        Private Shared ReadOnly Clearances As New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase) From {
            {"M3", {3.4, 6.5, 3.5}}, {"M4", {4.5, 8.0, 4.5}}, {"M5", {5.5, 10.0, 5.5}}, {"M6", {6.6, 11.0, 6.5}},
            {"M8", {9.0, 15.0, 8.5}}, {"M10", {11.0, 18.0, 10.5}}, {"M12", {13.5, 20.0, 12.5}}, {"M16", {17.5, 26.0, 16.5}},
            {"M20", {22.0, 33.0, 20.5}}, {"M24", {26.0, 40.0, 24.5}}}

        Friend Shared Function ReadMetric(designation As String, ByRef nominalMm As Double, ByRef pitchMm As Double) As Boolean
            Dim m = System.Text.RegularExpressions.Regex.Match(If(designation, "").Trim().ToUpperInvariant(), "^M(\d+(?:\.\d+)?)X(\d+(?:\.\d+)?)$")
            If Not m.Success Then Return False
            nominalMm = Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            pitchMm = Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
            Return True
        End Function

        ' A number is in cm; text is an expression ("12 mm").
        Friend Shared Function LengthParameter(value As Object, Optional owner As Document = Nothing) As Parameter
            Dim p As New Parameter(owner) With {.Units = "mm"}
            If TypeOf value Is String Then p.Expression = CStr(value) Else p.Value = CDbl(value)
            Return p
        End Function

        Private Function Make(kind As HoleTypeEnum, placement As Object, diameter As Object, depth As Object, direction As PartFeatureExtentDirectionEnum,
                              recessDiameter As Object, recessDepthOrAngle As Object) As HoleFeature
            Dim hole As New HoleFeature(Me, _def)
            Dim owner = CType(_def.Document, Document) ' a change of its sizes changes the part
            hole.Name = "Hole" & (Count + 1).ToString()
            hole.HoleType = kind
            hole.SetValue("PlacementDefinition", placement)
            hole.SetValue("Direction", direction)
            Dim holeDiameter As Double
            If TypeOf diameter Is HoleTapInfo Then
                Dim tap = DirectCast(diameter, HoleTapInfo)
                hole.TapInfo = tap
                holeDiameter = TapDrill(tap.ThreadDesignation)
            ElseIf TypeOf diameter Is HoleClearanceInfo Then
                Dim info = DirectCast(diameter, HoleClearanceInfo)
                hole.SetValue("ClearanceInfo", info)
                holeDiameter = CDbl(info.GetValue("Diameter"))
                If recessDiameter Is Nothing AndAlso kind = HoleTypeEnum.kCounterBoreHole Then
                    recessDiameter = info.GetValue("CBoreDiameter") : recessDepthOrAngle = info.GetValue("CBoreDepth")
                End If
                If recessDiameter Is Nothing AndAlso kind = HoleTypeEnum.kCounterSinkHole Then
                    recessDiameter = 2 * holeDiameter : recessDepthOrAngle = Math.PI / 2
                End If
            Else
                holeDiameter = CDbl(diameter)
            End If
            If holeDiameter <= 0 Then Throw New ArgumentException("The hole diameter must be positive.")
            hole.Tapped = hole.TapInfo IsNot Nothing
            hole.HoleDiameter = LengthParameter(holeDiameter, owner)
            Select Case kind
                Case HoleTypeEnum.kCounterBoreHole
                    hole.CBoreDiameter = LengthParameter(If(recessDiameter, 2 * holeDiameter), owner)
                    hole.CBoreDepth = LengthParameter(If(recessDepthOrAngle, holeDiameter), owner)
                Case HoleTypeEnum.kCounterSinkHole
                    hole.CSinkDiameter = LengthParameter(If(recessDiameter, 2 * holeDiameter), owner)
                    hole.CSinkAngle = New Parameter() With {.Units = "deg", .Value = CDbl(If(recessDepthOrAngle, Math.PI / 2))}
            End Select
            If depth Is Nothing Then
                hole.ExtentType = PartFeatureExtentEnum.kThroughAllExtent
                hole.Extent = New ThroughAllExtent()
            Else
                hole.SetDistanceExtent(depth)
            End If
            Items.Add(hole)
            hole.MakeFaces()
            PartFeatures.Changed(_def)
            Return hole
        End Function
    End Class

    ' Cut extrusions of a sketch profile, positive along the sketch's normal, negative against it: a given distance
    ' (a number is cm) or through the part's body. The swept region is taken out of the body as plain pieces: each
    ' closed loop of the profile a block spanning its lines' ends (a rectangle, a slot's straight part; square to the
    ' axes, as the stand-in's blocks are), each arc and circle a cylinder (a slot's ends, a round hole).
    Public Class ExtrudeFeatures
        Inherits StubCollection
        Private ReadOnly _def As PartComponentDefinition

        Friend Sub New(def As PartComponentDefinition)
            _def = def
        End Sub

        Public Function AddByThroughAllExtent(profile As Object, direction As PartFeatureExtentDirectionEnum, operation As PartFeatureOperationEnum) As ExtrudeFeature
            Return Make(profile, Nothing, direction, operation)
        End Function

        Public Function AddByDistanceExtent(profile As Object, distance As Object, direction As PartFeatureExtentDirectionEnum, operation As PartFeatureOperationEnum) As ExtrudeFeature
            Return Make(profile, distance, direction, operation)
        End Function

        Private Function Make(profile As Object, distance As Object, direction As PartFeatureExtentDirectionEnum, operation As PartFeatureOperationEnum) As ExtrudeFeature
            Dim length = If(distance Is Nothing, Nothing, HoleFeatures.LengthParameter(distance, CType(_def.Document, Document)))
            Dim feature = Add("Extrusion" & (Count + 1).ToString(), direction, operation, length)
            feature.SetValue("Profile", profile)
            Dim entities = DirectCast(profile, IEnumerable).Cast(Of ProfilePath)().SelectMany(Function(p) p.Cast(Of ProfileEntity)()).Select(Function(e) DirectCast(e.SketchEntity, StubObject)).ToList()
            Dim sketch = entities.Select(Function(e) TryCast(e.GetValue("Parent"), PlanarSketch)).FirstOrDefault(Function(k) k IsNot Nothing)
            If sketch Is Nothing Then sketch = entities.Select(Function(e) TryCast(DirectCast(e.GetValue("CenterSketchPoint"), SketchPoint)?.Parent, PlanarSketch)).FirstOrDefault(Function(k) k IsNot Nothing)
            Dim body = DirectCast(_def.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().FirstOrDefault()
            If sketch Is Nothing OrElse body Is Nothing Then Throw New InvalidOperationException("The profile cuts no body.")
            Dim axis = If(direction = PartFeatureExtentDirectionEnum.kNegativeExtentDirection, Scale(sketch.Frame(3), -1), sketch.Frame(3))
            Dim depth As Double
            If length IsNot Nothing Then
                depth = CDbl(length.Value)
            Else
                Dim box = body.PiecesBox
                For Each x In {box.MinPoint.X, box.MaxPoint.X}
                    For Each y In {box.MinPoint.Y, box.MaxPoint.Y}
                        For Each z In {box.MinPoint.Z, box.MaxPoint.Z}
                            depth = Math.Max(depth, Dot(Sub3({x, y, z}, sketch.Frame(0)), axis))
                        Next
                    Next
                Next
            End If
            If depth <= 0 Then Throw New InvalidOperationException("The extrusion misses the body.")
            Dim at = Function(p As Object) DirectCast(p, SketchPoint).Geometry
            For Each region In Loops(entities)
                Dim block As BodyPiece = Nothing
                Dim ends = region.Where(Function(e) TypeOf e Is SketchLine).SelectMany(Function(e) {at(e.GetValue("StartSketchPoint")), at(e.GetValue("EndSketchPoint"))}).ToList()
                If ends.Count >= 4 Then
                    Dim box As New Box() With {.IsEmpty = True}
                    For Each p As Point2d In ends
                        Dim q = Xyz(sketch.ToModel(p))
                        box.Extend(ToPoint(q)) : box.Extend(ToPoint(Add3(q, Scale(axis, depth))))
                    Next
                    block = New BodyPiece() With {.IsBlock = True, .Subtract = True, .Min = Xyz(box.MinPoint), .Max = Xyz(box.MaxPoint)}
                End If
                For Each round In region.Where(Function(e) e.GetValue("CenterSketchPoint") IsNot Nothing)
                    feature.Own(body.Cut(sketch.ToModel(at(round.GetValue("CenterSketchPoint"))), axis, CDbl(round.GetValue("Radius")), depth))
                Next
                ' The block after the round ends, so its sides and edges are found against them.
                If block IsNot Nothing Then body.CutBlock(block) : feature.Own(block.Faces)
            Next
            PartFeatures.Changed(_def)
            Return feature
        End Function

        ' The feature as made (or read from the part's file): its faces are taken as it owns them.
        Friend Function Add(name As String, direction As PartFeatureExtentDirectionEnum, operation As PartFeatureOperationEnum, distance As Parameter) As ExtrudeFeature
            Dim feature As New ExtrudeFeature() With {.Name = name, .HealthStatus = HealthStatusEnum.kHealthy, .Suppressed = False, .Parent = _def}
            feature.SetValue("Faces", New Faces())
            feature.SetValue("Direction", direction)
            feature.SetValue("Operation", operation)
            feature.SetValue("ExtentType", If(distance Is Nothing, PartFeatureExtentEnum.kThroughAllExtent, PartFeatureExtentEnum.kDistanceExtent))
            feature.SetValue("Extent", If(distance Is Nothing, CObj(New ThroughAllExtent()), New DistanceExtent() With {.Distance = distance}))
            Items.Add(feature)
            Return feature
        End Function

        ' The entities joined end to end (a slot's lines and arcs); a circle is a loop of its own.
        Friend Shared Function Loops(entities As List(Of StubObject)) As List(Of List(Of StubObject))
            Dim ends = Function(e As StubObject) {e.GetValue("StartSketchPoint"), e.GetValue("EndSketchPoint")}.OfType(Of SketchPoint)().Select(Function(p) DirectCast(p.Geometry, Point2d))
            Dim found As New List(Of List(Of StubObject))
            For Each e In entities
                Dim joined = found.Where(Function(l) l.Any(Function(o) ends(o).Any(Function(p) ends(e).Any(Function(q) p.DistanceTo(q) < 0.00001)))).ToList()
                Dim merged As New List(Of StubObject) From {e}
                For Each l In joined
                    merged.AddRange(l) : found.Remove(l)
                Next
                found.Add(merged)
            Next
            Return found
        End Function
    End Class

    Partial Public Class ExtrudeFeature
        Public ReadOnly Property Faces As Faces
            Get
                Return DirectCast(GetValue("Faces"), Faces)
            End Get
        End Property

        Friend Sub Own(cut As IEnumerable(Of Face))
            For Each face In If(cut, New List(Of Face))
                face.CreatedByFeature = Me
                DirectCast(GetValue("Faces"), Faces).AddItem(face)
            Next
        End Sub
    End Class

    Partial Public Class HoleClearanceInfo
    End Class

    ' A base feature puts a copy of each body of its definition into the part; its faces are the
    ' feature's. Its output as a surface makes each copy a surface body, no solid.
    Partial Public Class NonParametricBaseFeatures
        Private ReadOnly _def As PartComponentDefinition

        Public Sub New()
        End Sub

        Friend Sub New(def As PartComponentDefinition)
            _def = def
        End Sub

        Public Function CreateDefinition() As NonParametricBaseFeatureDefinition
            Return New NonParametricBaseFeatureDefinition()
        End Function

        Public Function AddByDefinition(definition As NonParametricBaseFeatureDefinition) As NonParametricBaseFeature
            Dim bodies = DirectCast(definition.BRepEntities, IEnumerable).Cast(Of SurfaceBody)().Select(Function(b) b.CopyBody()).ToList()
            For Each copy In bodies
                If CInt(If(definition.OutputType, 0)) = BaseFeatureOutputTypeEnum.kSurfaceType Then copy.IsSolid = False
                DirectCast(_def.SurfaceBodies(), StubCollection).AddItem(copy)
            Next
            Dim feature = Add(bodies, bodies.SelectMany(Function(b) b.FaceList.Cast(Of Face)()), CBool(If(definition.IsAssociative, False)))
            PartFeatures.Changed(_def)
            Return feature
        End Function

        ' The feature of bodies already in the part (copied in, or read from the part's file).
        Friend Function Add(bodies As IEnumerable(Of SurfaceBody), faces As IEnumerable(Of Face), associative As Boolean) As NonParametricBaseFeature
            Dim feature As New NonParametricBaseFeature()
            feature.Name = "Base" & (Count + 1).ToString()
            feature.Parent = _def
            feature.HealthStatus = HealthStatusEnum.kHealthy
            feature.Suppressed = False
            feature.IsAssociative = associative
            Dim own As New Faces(faces.ToList())
            For Each f As Face In own
                f.CreatedByFeature = feature
            Next
            Dim kept As New SurfaceBodies()
            For Each b In bodies
                kept.AddItem(b)
            Next
            feature.SetValue("SurfaceBodies", kept)
            feature.SetValue("Faces", own)
            feature.SetValue("Delete", New Func(Of Object(), Object)(Function(a) Remove(feature)))
            Items.Add(feature)
            Return feature
        End Function

        Private Function Remove(feature As NonParametricBaseFeature) As Object
            For Each b In DirectCast(feature.SurfaceBodies(), IEnumerable)
                DirectCast(_def.SurfaceBodies(), StubCollection).RemoveItem(b)
            Next
            Items.Remove(feature)
            Return Nothing
        End Function
    End Class

    ' Deleting faces with healing fills what they bounded: a hole's wall takes its hole away.
    Public Class DeleteFaceFeatures
        Inherits StubCollection
        Private ReadOnly _def As PartComponentDefinition

        Friend Sub New(def As PartComponentDefinition)
            _def = def
        End Sub

        Public Function Add(faces As Object, Optional heal As Boolean = False) As DeleteFaceFeature
            Dim feature As New DeleteFaceFeature()
            feature.Name = "Delete Face" & (Count + 1).ToString()
            feature.HealthStatus = HealthStatusEnum.kHealthy
            feature.AttributeSets = New AttributeSets()
            feature.SetValue("Faces", faces)
            For Each f As Face In DirectCast(faces, IEnumerable)
                Dim body = TryCast(f.SurfaceBody, SurfaceBody)
                If body IsNot Nothing Then body.Uncut(f)
            Next
            Items.Add(feature)
            PartFeatures.Changed(_def)
            Return feature
        End Function
    End Class

    ' What CreateTapInfo was given, with the thread's nominal size and its diameters (mm, as the add-in reads them).
    Partial Public Class HoleTapInfo
        Public ReadOnly Property ThreadDesignation As String
            Get
                Return CStr(GetValue("ThreadDesignation"))
            End Get
        End Property
        Public ReadOnly Property NominalSize As String
            Get
                Return CStr(GetValue("NominalSize"))
            End Get
        End Property
        Public ReadOnly Property ThreadType As String
            Get
                Return CStr(GetValue("ThreadType"))
            End Get
        End Property
        Public ReadOnly Property ThreadClass As String
            Get
                Return CStr(GetValue("ThreadClass"))
            End Get
        End Property
        Public ReadOnly Property RightHanded As Boolean
            Get
                Return CBool(GetValue("RightHanded"))
            End Get
        End Property
        Public ReadOnly Property FullThreadDepth As Boolean
            Get
                Return CBool(GetValue("FullThreadDepth"))
            End Get
        End Property
        Public ReadOnly Property MajorDiameterMax As Double
            Get
                Return CDbl(GetValue("MajorDiameterMax"))
            End Get
        End Property
        Public ReadOnly Property MinorDiameterMin As Double
            Get
                Return CDbl(GetValue("MinorDiameterMin"))
            End Get
        End Property
    End Class

    Partial Public Class HoleFeature
        Private ReadOnly _holes As HoleFeatures
        Private ReadOnly _def As PartComponentDefinition
        Private ReadOnly _faces As New Faces()

        Public Sub New()
        End Sub

        Friend Sub New(holes As HoleFeatures, def As PartComponentDefinition)
            _holes = holes
            _def = def
            Parent = def
            HealthStatus = HealthStatusEnum.kHealthy
            Suppressed = False
            AttributeSets = New AttributeSets()
            SetValue("Type", ObjectTypeEnum.kHoleFeatureObject)
            SetValue("Faces", _faces)
            SetValue("SetDistanceExtent", New Func(Of Object(), Object)(Function(a) SetDistance(a(0), If(a.Length > 1, a(1), Nothing))))
        End Sub

        Private Function SetDistance(depth As Object, Optional direction As Object = Nothing) As Object
            If direction IsNot Nothing Then SetValue("Direction", direction)
            ExtentType = PartFeatureExtentEnum.kDistanceExtent
            Me.Extent = New DistanceExtent() With {.Distance = HoleFeatures.LengthParameter(depth)}
            If _faces.Count > 0 Then Remove() : _holes.AddItem(Me) : MakeFaces()
            Return Nothing
        End Function

        ' The hole's depth (cm): its distance extent's distance (0 for an extent through the part or to a face).
        Public ReadOnly Property Depth As Double
            Get
                Return CDbl(If(TryCast(Extent, DistanceExtent)?.Distance?.Value, 0.0))
            End Get
        End Property

        ' What the hole cut the body with: its thread, diameter, counterbore and depth then.
        Private _cutWith As String

        Private Function Shape() As String
            Return String.Join(";", TryCast(TapInfo, HoleTapInfo)?.ThreadDesignation, HoleDiameter?.Value, CBoreDiameter?.Value, CBoreDepth?.Value,
                               TryCast(Extent, DistanceExtent)?.Distance?.Value)
        End Function

        Friend Sub KeepFirstShape()
            If _cutWith Is Nothing Then _cutWith = Shape()
        End Sub

        ' The part's update: a hole changed since it cut the body (its thread, diameter, counterbore or
        ' depth) cuts it again in its new shape.
        Friend Sub Recut()
            If _faces.Count = 0 OrElse Shape() = _cutWith Then Return
            Uncut()
            MakeFaces()
        End Sub

        ' A cylinder at each point, from the sketch plane into the part: the given depth, or through
        ' the part's body. A thread changed since the hole last cut the body takes its own drill.
        Friend Sub MakeFaces()
            Dim tap = TryCast(TapInfo, HoleTapInfo)
            If tap IsNot Nothing AndAlso _cutWith IsNot Nothing AndAlso tap.ThreadDesignation <> _cutWith.Split(";"c)(0) Then HoleDiameter.Value = HoleFeatures.TapDrill(tap.ThreadDesignation)
            _cutWith = Shape()
            If _def Is Nothing Then Return
            Dim body = DirectCast(_def.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().FirstOrDefault()
            Dim pts = TryCast(GetValue("PlacementDefinition"), IEnumerable)
            If body Is Nothing OrElse pts Is Nothing Then Return
            Dim radius = CDbl(HoleDiameter.Value) / 2
            Dim depth As Double = -1
            If ExtentType = PartFeatureExtentEnum.kDistanceExtent Then depth = CDbl(DirectCast(Extent, DistanceExtent).Distance.Value)
            For Each sp In pts
                Dim sketch = TryCast(CallByName(sp, "Parent", CallType.Get), PlanarSketch)
                If sketch Is Nothing Then Continue For
                Dim at = sketch.SketchToModelSpace(CallByName(sp, "Geometry", CallType.Get))
                Dim n = sketch.Frame(3)
                Dim axis = If(CInt(GetValue("Direction")) = PartFeatureExtentDirectionEnum.kNegativeExtentDirection, n, {-n(0), -n(1), -n(2)})
                ' A counterbore hole's own cylinder goes on from the counterbore's floor (depth is from the placement plane).
                Dim floor = If(HoleType = HoleTypeEnum.kCounterBoreHole, CDbl(CBoreDepth.Value), 0.0)
                Own(body.Cut(ToPoint(Add3(Xyz(at), Scale(Unit(axis), floor))), axis, radius, If(depth < 0, depth, depth - floor)))
                ' A counterbore is its own cylinder from the same point, as deep as the hole's CBoreDepth.
                If HoleType = HoleTypeEnum.kCounterBoreHole Then Own(body.Cut(DirectCast(at, Point), axis, CDbl(CBoreDiameter.Value) / 2, CDbl(CBoreDepth.Value)))
                ' A countersink is a cone from the same point, CSinkDiameter wide there, narrowing at CSinkAngle to the hole's wall.
                If HoleType = HoleTypeEnum.kCounterSinkHole Then
                    Dim sink = CDbl(CSinkDiameter.Value) / 2
                    Own(body.Cut(DirectCast(at, Point), axis, sink, (sink - radius) / Math.Tan(CDbl(CSinkAngle.Value) / 2), radius))
                End If
            Next
        End Sub

        ' Every face the hole cut is made by it.
        Private Sub Own(cut As List(Of Face))
            For Each face In If(cut, New List(Of Face))
                face.CreatedByFeature = Me
                _faces.AddItem(face)
            Next
        End Sub

        Public Sub Delete()
            Remove()
        End Sub

        Private Function Remove() As Object
            Uncut()
            _holes?.RemoveItem(Me)
            Return Nothing
        End Function

        Private Sub Uncut()
            For Each f As Face In _faces
                Dim body = TryCast(f.SurfaceBody, SurfaceBody)
                If body IsNot Nothing Then body.Uncut(f)
            Next
            _faces.Clear()
        End Sub
    End Class

    ' A sheet metal part's features: a part's, with its flanges.
    Public Class SheetMetalFeatures
        Inherits PartFeatures

        Friend Sub New(def As SheetMetalComponentDefinition)
            MyBase.New(def)
            FlangeFeatures = New FlangeFeatures(def)
        End Sub

        Public ReadOnly Property FlangeFeatures As FlangeFeatures

        Protected Overrides Function Made() As IEnumerable(Of PartFeature)
            Return MyBase.Made().Concat(FlangeFeatures.Cast(Of PartFeature)())
        End Function
    End Class

    ' Flanges on a straight edge of the sheet's block (square to the axes, as the stand-in's blocks are),
    ' bent square with no bend radius: a block of the sheet's thickness outside the edge's side face,
    ' Distance long from the sheet's face away from the one it rises from, and a bend in the part's Bends.
    Public Class FlangeFeatures
        Inherits StubCollection
        Private ReadOnly _def As SheetMetalComponentDefinition

        Friend Sub New(def As SheetMetalComponentDefinition)
            _def = def
        End Sub

        ' An angle or distance is a number in database units (rad, cm) or an expression ("90 deg", "30 mm").
        Public Function CreateFlangeDefinition(edges As Object, flangeAngle As Object, distance As Object) As FlangeDefinition
            Dim angle As New Parameter() With {.Units = "deg"}
            If TypeOf flangeAngle Is String Then angle.Expression = CStr(flangeAngle) Else angle.Value = CDbl(flangeAngle)
            Dim d As New FlangeDefinition()
            d.SetValue("Edges", edges) : d.SetValue("FlangeAngle", angle) : d.SetValue("Distance", HoleFeatures.LengthParameter(distance))
            Return d
        End Function

        Public Function Add(definition As FlangeDefinition) As FlangeFeature
            Dim angle = DirectCast(definition.GetValue("FlangeAngle"), Parameter), distance = DirectCast(definition.GetValue("Distance"), Parameter)
            If Math.Abs(CDbl(angle.Value) - Math.PI / 2) > 0.000001 Then Throw New ArgumentException("The stand-in bends flanges at 90 deg only.")
            Dim edge = DirectCast(DirectCast(definition.GetValue("Edges"), IEnumerable).Cast(Of Object)().First(), Edge)
            Dim body = DirectCast(edge.Faces(1).SurfaceBody, SurfaceBody)
            Dim faces = DirectCast(edge.Faces, IEnumerable).Cast(Of Face)().ToArray()
            Dim sheet = body.Pieces.FirstOrDefault(Function(x) x.IsBlock AndAlso Not x.Subtract AndAlso faces.All(Function(f) x.Faces.Contains(f)))
            If sheet Is Nothing OrElse faces.Length <> 2 Then Throw New ArgumentException("A flange needs a straight edge of the sheet's block.")
            Dim size = Enumerable.Range(0, 3).Select(Function(i) sheet.Max(i) - sheet.Min(i)).ToArray()
            Dim thin = Array.IndexOf(size, size.Min())
            Dim normal = Function(f As Face) Xyz(DirectCast(f.Geometry, Plane).Normal)
            Dim top = faces.First(Function(f) Math.Abs(normal(f)(thin)) > 0.5), side = faces.First(Function(f) f IsNot top)
            Dim fold As New FlangeFold() With {.Sheet = sheet, .F = thin, .SF = Math.Sign(normal(top)(thin)), .T = size(thin)}
            fold.S = Enumerable.Range(0, 3).First(Function(i) Math.Abs(normal(side)(i)) > 0.5)
            fold.SS = Math.Sign(normal(side)(fold.S))
            fold.S0 = If(fold.SS > 0, sheet.Max(fold.S), sheet.Min(fold.S))
            fold.FB = If(fold.SF > 0, sheet.Min(thin), sheet.Max(thin))
            Dim ends = DrawingView.Ends(edge).Select(Function(p) Xyz(p)).ToArray()
            Dim lo = {0.0, 0.0, 0.0}, hi = {0.0, 0.0, 0.0}
            For i = 0 To 2
                lo(i) = Math.Min(ends(0)(i), ends(1)(i)) : hi(i) = Math.Max(ends(0)(i), ends(1)(i))
            Next
            lo(fold.S) = Math.Min(fold.S0, fold.S0 + fold.SS * fold.T) : hi(fold.S) = Math.Max(fold.S0, fold.S0 + fold.SS * fold.T)
            Dim length = CDbl(distance.Value)
            lo(thin) = Math.Min(fold.FB, fold.FB + fold.SF * length) : hi(thin) = Math.Max(fold.FB, fold.FB + fold.SF * length)
            fold.Block = New BodyPiece() With {.IsBlock = True, .Min = lo, .Max = hi}
            body.AddBlock(fold.Block)
            Dim flange = Keep("Flange" & (Count + 1).ToString(), angle, distance, fold)
            PartFeatures.Changed(_def)
            Return flange
        End Function

        ' The flange as made (or read from the part's file): the faces of its block are its own.
        Friend Function Keep(name As String, angle As Parameter, distance As Parameter, fold As FlangeFold) As FlangeFeature
            Dim flange As New FlangeFeature() With {.Name = name, .HealthStatus = HealthStatusEnum.kHealthy, .Suppressed = False, .Parent = _def, .Lay = fold}
            flange.SetValue("FlangeAngle", angle) : flange.SetValue("Distance", distance)
            flange.SetValue("Faces", New Faces(fold.Block.Faces))
            For Each f In fold.Block.Faces
                f.CreatedByFeature = flange
            Next
            flange.MadeBend = New Bend() With {.Parent = flange}
            Items.Add(flange)
            Return flange
        End Function
    End Class

    Partial Public Class FlangeDefinition
        Inherits StubObject
    End Class

    Partial Public Class FlangeFeature
        Inherits PartFeature
        Friend Lay As FlangeFold
        Friend MadeBend As Bend
    End Class

    ' A bend of the part, made by its flange.
    Public Class Bend
        Inherits StubObject
        Public Property Parent As FlangeFeature
    End Class

    ' How a flange lies against its sheet: S the axis of the edge's side face (SS its sign, S0 where it is),
    ' F the axis of the face it rises from (SF its sign, FB where the sheet's other face is), T the thickness.
    ' Laid flat, what was U out from the side face and W up from the other face is W out and T - U up.
    Friend Class FlangeFold
        Public Sheet, Block As BodyPiece
        Public S, SS, F, SF As Integer
        Public S0, FB, T As Double

        Private Function Flat(p As Double()) As Double()
            Dim u = (p(S) - S0) * SS, w = (p(F) - FB) * SF, q = CType(p.Clone(), Double())
            q(S) = S0 + SS * w : q(F) = FB + SF * (T - u)
            Return q
        End Function

        ' In the flange: its block, and a cut whose box (a cylinder: its start) lies in it.
        Public Function Holds(x As BodyPiece) As Boolean
            If x Is Block Then Return True
            Dim b = Block.Bounds(), inBlock = Function(p As Double()) Enumerable.Range(0, 3).All(Function(i) p(i) >= b(0)(i) - 0.000001 AndAlso p(i) <= b(1)(i) + 0.000001)
            Return x.Subtract AndAlso If(x.IsBlock, inBlock(x.Min) AndAlso inBlock(x.Max), inBlock(x.Base))
        End Function

        ' The piece turned flat about the edge.
        Public Function LaidFlat(x As BodyPiece) As BodyPiece
            Dim c = x.Copy()
            If x.IsBlock Then
                Dim a = Flat(x.Min), b = Flat(x.Max)
                c.Min = Enumerable.Range(0, 3).Select(Function(i) Math.Min(a(i), b(i))).ToArray() : c.Max = Enumerable.Range(0, 3).Select(Function(i) Math.Max(a(i), b(i))).ToArray()
            Else
                c.Base = Flat(x.Base)
                Dim o = Flat({0.0, 0.0, 0.0}), e = Flat(x.Axis)
                c.Axis = Sub3(e, o)
            End If
            Return c
        End Function

        ' The bend line laid flat: along the edge on the sheet's face the flange rose from.
        Public Function BendLine() As Double()()
            Dim a = CType(Block.Min.Clone(), Double()), b = CType(Block.Max.Clone(), Double())
            For Each p In {a, b}
                p(S) = S0 : p(F) = FB + SF * T
            Next
            Return {a, b}
        End Function
    End Class

    Public Class DistanceExtent
        Inherits StubObject
        Public Property Distance As Parameter
    End Class

    Public Class ThroughAllExtent
        Inherits StubObject
    End Class

    Partial Public Class Faces
        Friend Sub Clear()
            Items.Clear()
        End Sub
    End Class

End Namespace
