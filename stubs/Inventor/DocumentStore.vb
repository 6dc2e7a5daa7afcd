' Stand-in for Autodesk Inventor's API: the stand-in's own file format. A document is kept as one
' JSON object (its type, subtype, internal name, iProperties, attributes, iLogic rules, parameters,
' work features, model states, a part's material, bodies, sketches and features, an assembly's view
' representations, occurrences or a drawing's styles, centreline settings and sheets with their
' referenced files and what was made on them (views, origin indicators, dimensions, centre marks, hole
' tables, parts lists), the workspace it was saved in); the translators write plain PDF, DXF and STEP text files.
Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace Inventor

    ''' <summary>
    ''' Reads and writes documents as one JSON text object each, instead of Inventor's own binary
    ''' file formats, so a file saved by Inventor itself cannot be loaded here. Write walks a
    ''' document's property sets, attributes, rules, component definition and drawing sheets into
    ''' the object. Load rebuilds them in much the same order; on a drawing it places a sheet's
    ''' views before that sheet's annotations, because annotations name their views by index in the
    ''' sheet's list. References are saved as full paths together with the saving workspace,
    ''' re-rooted under the active project's workspace on load, and opened through the application's
    ''' documents. TypeOfFile reads the saved type and falls back to the extension, ExchangeFormat
    ''' maps .stp/.step, .pdf and .dxf to a translator key, and Translate writes those formats as
    ''' short plain-text files.
    ''' </summary>
    Friend Module DocumentStore

        Friend Function TypeOfFile(fileName As String) As DocumentTypeEnum
            Try
                Dim o = JObject.Parse(File.ReadAllText(fileName))
                Select Case CStr(o("DocumentType"))
                    Case "Assembly" : Return DocumentTypeEnum.kAssemblyDocumentObject
                    Case "Drawing" : Return DocumentTypeEnum.kDrawingDocumentObject
                    Case "Part" : Return DocumentTypeEnum.kPartDocumentObject
                End Select
            Catch ex As Newtonsoft.Json.JsonException
            End Try
            Select Case Path.GetExtension(fileName).ToLowerInvariant()
                Case ".iam" : Return DocumentTypeEnum.kAssemblyDocumentObject
                Case ".idw", ".dwg" : Return DocumentTypeEnum.kDrawingDocumentObject
                Case ".ipt" : Return DocumentTypeEnum.kPartDocumentObject
            End Select
            Throw New InvalidDataException("Not a document file: " & fileName)
        End Function

        ' The format an exchange file's extension asks for, or Nothing for the stand-in's own file.
        Friend Function ExchangeFormat(fileName As String) As String
            Select Case Path.GetExtension(fileName).ToLowerInvariant()
                Case ".stp", ".step" : Return "stp"
                Case ".pdf" : Return "pdf"
                Case ".dxf" : Return "dxf"
                Case Else : Return Nothing
            End Select
        End Function

        Private Function TypeName(doc As Document) As String
            If TypeOf doc Is AssemblyDocument Then Return "Assembly"
            If TypeOf doc Is DrawingDocument Then Return "Drawing"
            Return "Part"
        End Function

        Private Function Token(v As Object) As JToken
            If v Is Nothing Then Return JValue.CreateNull()
            If TypeOf v Is [Enum] Then Return New JValue(Convert.ToInt64(v))
            Return JToken.FromObject(v)
        End Function

        Private Function Value(t As JToken) As Object
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
            Select Case t.Type
                Case JTokenType.Integer
                    Dim l = t.Value(Of Long)()
                    If l >= Integer.MinValue AndAlso l <= Integer.MaxValue Then Return CInt(l)
                    Return l
                Case JTokenType.Float : Return t.Value(Of Double)()
                Case JTokenType.Boolean : Return t.Value(Of Boolean)()
                Case JTokenType.Date : Return t.Value(Of DateTime)()
                Case Else : Return t.ToString()
            End Select
        End Function

        Friend Sub Write(doc As Document, fileName As String)
            Dim o As New JObject From {{"DocumentType", TypeName(doc)}, {"SubType", doc.SubType}, {"InternalName", doc.InternalName},
                {"Workspace", If(doc.App?.DesignProjectManager.ActiveDesignProject.WorkspacePath, "")}}

            Dim sets As New JObject
            For Each ps As PropertySet In doc.PropertySets
                Dim props As New JObject
                For Each p As [Property] In ps
                    props(p.Name) = Token(p.Value)
                Next
                sets(ps.Name) = props
            Next
            o("PropertySets") = sets

            o("AttributeSets") = WriteAttributes(doc.AttributeSets)
            o("Rules") = New JArray(doc.Rules.Select(Function(r) New JObject From {{"Name", r.Name}, {"Text", r.Text}}))

            Dim def = TryCast(CallByName(doc, "ComponentDefinition", CallType.Get), ComponentDefinition)
            If def IsNot Nothing Then WriteDefinition(def, o)
            If TypeOf doc Is PartDocument OrElse TypeOf doc Is AssemblyDocument Then o("AdaptivelyUsedInAssembly") = CBool(CObj(doc).ModelingSettings.AdaptivelyUsedInAssembly)
            Dim drawing = TryCast(doc, DrawingDocument)
            If drawing IsNot Nothing Then WriteSheets(drawing, o)

            File.WriteAllText(fileName, o.ToString())
        End Sub

        Private Function WriteAttributes(sets As AttributeSets) As JObject
            Dim attrs As New JObject
            For Each a As AttributeSet In sets
                If a.Transient Then Continue For
                Dim values As New JObject
                For Each kv In a.Values
                    values(kv.Key) = Token(kv.Value)
                Next
                attrs(a.Name) = values
            Next
            Return attrs
        End Function

        Private Sub LoadAttributes(sets As AttributeSets, attrs As JObject)
            If attrs Is Nothing Then Return
            For Each ap In attrs.Properties()
                Dim a = If(sets.NameIsUsed(ap.Name), sets(ap.Name), sets.Add(ap.Name))
                For Each vp In DirectCast(ap.Value, JObject).Properties()
                    a.Values(vp.Name) = Value(vp.Value)
                Next
            Next
        End Sub

        Private Sub WriteDefinition(def As ComponentDefinition, o As JObject)
            o("BOMStructure") = CInt(def.BOMStructure)
            o("ModelStates") = New JArray(def.ModelStates.Cast(Of ModelState)().Select(Function(m) m.Name))
            o("ActiveModelState") = def.ModelStates.ActiveModelState.Name
            Dim part = TryCast(def, PartComponentDefinition)
            If part IsNot Nothing Then o("Material") = New JObject From {{"Name", Token(part.Material.Name)}, {"DisplayName", Token(part.Material.DisplayName)}}
            If part IsNot Nothing Then o("MaterialAssets") = New JArray(DirectCast(DirectCast(part.Document, PartDocument).MaterialAssets, StubCollection).Cast(Of MaterialAsset)().Select(Function(m) Token(m.Name)))
            If part IsNot Nothing Then WriteBodies(part, o)
            Dim flat = TryCast(def, SheetMetalComponentDefinition)?.FlatPattern
            If flat IsNot Nothing Then o("FlatPattern") = New JObject From {{"Up", If(flat.Up Is Nothing, Nothing, New JArray(flat.Up))}, {"WorkPoints", WorkPointsToken(flat.WorkPoints)}}
            ' A sheet metal part's flanges: what they were made with, their block and sheet among their body's pieces, and how they lie.
            Dim sheetMetal = TryCast(def, SheetMetalComponentDefinition)
            If sheetMetal IsNot Nothing Then
                Dim bodies = DirectCast(sheetMetal.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().ToList()
                o("Flanges") = New JArray(sheetMetal.Flanges.Select(Function(f)
                                                                         Dim b = bodies.First(Function(x) x.Pieces.Contains(f.Lay.Block)), l = f.Lay
                                                                         Return New JObject From {{"Name", Token(f.Name)}, {"Angle", ParameterToken(DirectCast(f.GetValue("FlangeAngle"), Parameter))},
                                                                             {"Distance", ParameterToken(DirectCast(f.GetValue("Distance"), Parameter))}, {"Body", bodies.IndexOf(b)},
                                                                             {"Block", b.Pieces.IndexOf(l.Block)}, {"Sheet", b.Pieces.IndexOf(l.Sheet)}, {"Fold", New JArray(l.S, l.SS, l.F, l.SF, l.S0, l.FB, l.T)}}
                                                                     End Function))
            End If
            ' A part's features in the order they were made.
            If part IsNot Nothing Then o("FeatureOrder") = New JArray(DirectCast(part.GetValue("Features"), PartFeatures).Cast(Of PartFeature)().Select(Function(f) Token(f.Name)))
            o("Parameters") = New JArray(def.Parameters.Cast(Of Parameter)().Select(Function(p) New JObject From {
                {"Name", p.Name}, {"Units", p.Units}, {"User", p.IsUserParameter}, {"Expression", p.Expression}, {"Value", Token(p.Value)}}))
            o("WorkPlanes") = New JArray(def.WorkPlanes.Cast(Of WorkPlane)().Select(Function(w) New JObject From {{"Name", w.Name}, {"Visible", w.Visible}}))
            o("WorkAxes") = New JArray(def.WorkAxes.Cast(Of WorkAxis)().Select(Function(w) New JObject From {{"Name", w.Name}, {"Visible", w.Visible}}))
            o("WorkPoints") = WorkPointsToken(def.WorkPoints)
            Dim asm = TryCast(def, AssemblyComponentDefinition)
            If asm Is Nothing Then Return
            o("Representations") = New JArray(asm.RepresentationsManager.DesignViewRepresentations.Cast(Of DesignViewRepresentation)().Select(Function(r) r.Name))
            o("ActiveRepresentation") = asm.RepresentationsManager.ActiveDesignViewRepresentation.Name
            o("Occurrences") = New JArray(asm.Occurrences.Cast(Of ComponentOccurrence)().Select(Function(c)
                                                                                                   Dim m(15) As Double
                                                                                                   c.Transformation.GetMatrixData(m)
                                                                                                   Return New JObject From {
                                                                                                       {"Name", c.Name}, {"File", If(c.ReferencedDocument?.FullFileName, c.FileName)},
                                                                                                       {"Matrix", New JArray(m)}, {"Visible", c.Visible}, {"Suppressed", c.Suppressed}, {"Grounded", c.Grounded},
                                                                                                       {"AttributeSets", WriteAttributes(c.AttributeSets)}}
                                                                                               End Function))
            o("Constraints") = New JArray(asm.Constraints.Cast(Of AssemblyConstraint)().Select(Function(c) New JObject From {{"Name", c.Name}, {"Suppressed", c.Suppressed}}))
            Dim pane = DirectCast(DirectCast(asm.Document, AssemblyDocument).BrowserPanes, BrowserPanes).ActivePane
            o("BrowserFolders") = New JArray(pane.TopNode.BrowserFolders.Cast(Of BrowserFolder)().Select(Function(f) New JObject From {{"Name", f.Name},
                {"Occurrences", New JArray(f.BrowserNodes.Cast(Of BrowserNode)().Select(Function(n) DirectCast(n.NativeObject, ComponentOccurrence)).
                    Where(Function(c) asm.Occurrences.Cast(Of Object)().Contains(c)).Select(Function(c) c.Name))}}))
        End Sub

        ' Work points: each one's name, visibility, point and attribute sets.
        Private Function WorkPointsToken(points As WorkPoints) As JArray
            Return New JArray(points.Cast(Of WorkPoint)().Select(Function(w) New JObject From {{"Name", w.Name}, {"Visible", w.Visible},
                {"Point", If(w.Point Is Nothing, JValue.CreateNull(), New JArray(w.Point.X, w.Point.Y, w.Point.Z))},
                {"AttributeSets", If(w.AttributeSets Is Nothing, JValue.CreateNull(), WriteAttributes(DirectCast(w.AttributeSets, AttributeSets)))}}))
        End Function

        Private Sub LoadWorkPoints(points As WorkPoints, arr As JToken)
            LoadFeatures(points, arr, Function(n) New WorkPoint() With {.Name = n, .AttributeSets = New AttributeSets()})
            For Each w In If(arr, New JArray())
                Dim p = DirectCast(points(CStr(w("Name"))), WorkPoint)
                If w("Point") IsNot Nothing AndAlso w("Point").Type = JTokenType.Array Then p.Point = New Point(CDbl(w("Point")(0)), CDbl(w("Point")(1)), CDbl(w("Point")(2)))
                LoadAttributes(TryCast(p.AttributeSets, AttributeSets), TryCast(w("AttributeSets"), JObject))
            Next
        End Sub

        ' A part's bodies are kept as the pieces they are made of, each face of a piece with the
        ' feature that made it; the features keep what they were made with.
        Private Sub WriteBodies(part As PartComponentDefinition, o As JObject)
            Dim features = DirectCast(part.GetValue("Features"), PartFeatures)
            Dim bases = features.NonParametricBaseFeatures.Cast(Of Object)().ToList()
            Dim holes = features.HoleFeatures.Cast(Of HoleFeature)().ToList()
            Dim cuts = features.ExtrudeFeatures.Cast(Of Object)().ToList()
            Dim madeBy = Function(f As Face) As JToken
                             If bases.Contains(f.CreatedByFeature) Then Return "Base:" & bases.IndexOf(f.CreatedByFeature)
                             If TypeOf f.CreatedByFeature Is HoleFeature AndAlso holes.Contains(f.CreatedByFeature) Then Return "Hole:" & holes.IndexOf(f.CreatedByFeature)
                             If cuts.Contains(f.CreatedByFeature) Then Return "Extrude:" & cuts.IndexOf(f.CreatedByFeature)
                             Return JValue.CreateNull()
                         End Function
            Dim bodies = DirectCast(part.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().ToList()
            o("Bodies") = New JArray(bodies.Select(Function(b) New JObject From {{"Name", Token(b.Name)}, {"Visible", Token(b.Visible)}, {"Rebuilt", b.Rebuilt}, {"Pieces", New JArray(b.Pieces.Select(Function(x) New JObject From {
                {"Block", x.IsBlock}, {"Subtract", x.Subtract}, {"Min", Token(x.Min)}, {"Max", Token(x.Max)}, {"Base", Token(x.Base)}, {"Axis", Token(x.Axis)},
                {"Radius", x.Radius}, {"Height", x.Height}, {"EndRadius", x.EndRadius}, {"Faces", New JArray(x.Faces.Select(madeBy))}}))}}))
            o("BaseFeatures") = New JArray(bases.Cast(Of NonParametricBaseFeature)().Select(Function(f) New JObject From {{"Name", Token(f.Name)},
                {"Associative", CBool(f.IsAssociative)}, {"Bodies", New JArray(DirectCast(f.SurfaceBodies(), IEnumerable).Cast(Of Object)().Select(Function(b) bodies.IndexOf(b)))},
                {"AttributeSets", WriteAttributes(DirectCast(f.AttributeSets, AttributeSets))}}))
            Dim sketches = DirectCast(part.GetValue("Sketches"), PlanarSketches).Cast(Of PlanarSketch)().ToList()
            o("Sketches") = New JArray(sketches.Select(AddressOf SketchToken))
            o("HoleFeatures") = New JArray(holes.Select(Function(h)
                                                            Dim tap = TryCast(h.TapInfo, HoleTapInfo), clearance = TryCast(h.GetValue("ClearanceInfo"), HoleClearanceInfo)
                                                            Dim pts = If(TryCast(h.GetValue("PlacementDefinition"), IEnumerable), New Object() {}).OfType(Of SketchPoint)().ToList()
                                                            Dim sketch = pts.Select(Function(p) TryCast(p.Parent, PlanarSketch)).FirstOrDefault(Function(k) k IsNot Nothing)
                                                            Return New JObject From {{"Name", Token(h.Name)}, {"HoleType", CInt(h.HoleType)}, {"Direction", CInt(h.GetValue("Direction"))},
                                                                {"Suppressed", CBool(h.Suppressed)}, {"Diameter", ParameterToken(h.HoleDiameter)},
                                                                {"CBoreDiameter", ParameterToken(h.CBoreDiameter)}, {"CBoreDepth", ParameterToken(h.CBoreDepth)},
                                                                {"CSinkDiameter", ParameterToken(h.CSinkDiameter)}, {"CSinkAngle", ParameterToken(h.CSinkAngle)},
                                                                {"Depth", ParameterToken(TryCast(h.Extent, DistanceExtent)?.Distance)},
                                                                {"Tap", If(tap Is Nothing, JValue.CreateNull(), StubValues(tap, TapNames, ParameterToken(tap.ThreadDepth)))},
                                                                {"Clearance", If(clearance Is Nothing, JValue.CreateNull(), StubValues(clearance, ClearanceNames, Nothing))},
                                                                {"Sketch", If(Not sketches.Contains(sketch), JValue.CreateNull(), New JObject From {{"Index", sketches.IndexOf(sketch)},
                                                                    {"Points", New JArray(pts.Select(Function(p) PointsOf(sketch).IndexOf(p)).Where(Function(i) i >= 0))}})},
                                                                {"AttributeSets", WriteAttributes(h.AttributeSets)}}
                                                        End Function))
            o("DeleteFaceFeatures") = New JArray(features.DeleteFaceFeatures.Cast(Of DeleteFaceFeature)().Select(Function(f) Token(f.Name)))
            o("ExtrudeFeatures") = New JArray(cuts.Cast(Of ExtrudeFeature)().Select(Function(f) New JObject From {{"Name", Token(f.Name)},
                {"Direction", CInt(f.GetValue("Direction"))}, {"Operation", CInt(f.GetValue("Operation"))},
                {"Depth", ParameterToken(TryCast(f.GetValue("Extent"), DistanceExtent)?.Distance)}, {"AttributeSets", WriteAttributes(DirectCast(f.AttributeSets, AttributeSets))},
                {"Sketch", sketches.IndexOf(TryCast(f.Definition.Profile, Profile)?.Parent)}}))
        End Sub

        Private Function PointsOf(sketch As PlanarSketch) As List(Of Object)
            Return DirectCast(sketch.SketchPoints, IEnumerable).Cast(Of Object)().ToList()
        End Function

        ' A sketch: its name, plane, visibility and points; its lines, circles and arcs on those points.
        Private Function SketchToken(sketch As PlanarSketch) As JObject
            Dim pts = PointsOf(sketch), at = Function(p As Object) pts.IndexOf(p)
            Return New JObject From {{"Name", Token(sketch.Name)}, {"Frame", Token(sketch.Frame)}, {"Visible", Token(sketch.Visible)},
                {"Points", New JArray(pts.Cast(Of SketchPoint)().Select(Function(p) New JArray(p.Geometry.X, p.Geometry.Y)))},
                {"Lines", New JArray(DirectCast(sketch.SketchLines, IEnumerable).Cast(Of SketchLine)().Select(Function(l) New JArray(at(l.StartSketchPoint), at(l.EndSketchPoint), CBool(l.Construction))))},
                {"Circles", New JArray(DirectCast(sketch.GetValue("SketchCircles"), IEnumerable).Cast(Of SketchCircle)().Select(Function(c) New JArray(at(c.GetValue("CenterSketchPoint")), CDbl(c.GetValue("Radius")), CBool(c.Construction))))},
                {"Arcs", New JArray(DirectCast(sketch.SketchArcs, IEnumerable).Cast(Of SketchArc)().Select(Function(a) New JArray(at(a.CenterSketchPoint), at(a.StartSketchPoint), at(a.EndSketchPoint), CBool(a.Construction))))},
                {"Text", TextToken(sketch)}}
        End Function

        ' A sketch's text boxes: origin, formatted text and height.
        Private Function TextToken(sketch As Sketch) As JArray
            Return New JArray(sketch.TextBoxes.Cast(Of TextBox)().Select(Function(t) New JArray(DirectCast(t.Origin, Point2d).X, DirectCast(t.Origin, Point2d).Y, t.FormattedText, t.FittedTextHeight)))
        End Function

        Private Sub LoadText(sketch As Sketch, token As JToken)
            For Each t In If(token, New JArray())
                sketch.TextBoxes.AddFitted(New Point2d(CDbl(t(0)), CDbl(t(1))), CStr(t(2)), New TextStyle() With {.FontSize = CDbl(t(3))})
            Next
        End Sub

        ' The sketches made again on planes of the same frames, in their order.
        Private Function LoadSketches(part As PartComponentDefinition, o As JObject) As List(Of PlanarSketch)
            Dim all = DirectCast(part.GetValue("Sketches"), PlanarSketches), made As New List(Of PlanarSketch)
            For Each st In If(o("Sketches"), New JArray())
                Dim k = DirectCast(all.AddItem(New PlanarSketch(all, New WorkPlane(st("Frame").Select(AddressOf Doubles).ToArray())) With {.Name = Value(st("Name")), .Visible = CBool(st("Visible"))}), PlanarSketch)
                Dim pts = st("Points").Select(Function(q) k.SketchPoints.Add(New Point2d(CDbl(q(0)), CDbl(q(1))))).ToList()
                For Each l In st("Lines")
                    k.SketchLines.AddByTwoPoints(pts(CInt(l(0))), pts(CInt(l(1)))).Construction = CBool(l(2))
                Next
                For Each c In st("Circles")
                    k.GetValue("SketchCircles").AddByCenterRadius(pts(CInt(c(0))), CDbl(c(1))).Construction = CBool(c(2))
                Next
                For Each a In st("Arcs")
                    k.SketchArcs.AddByCenterStartEndPoint(pts(CInt(a(0))), pts(CInt(a(1))), pts(CInt(a(2)))).Construction = CBool(a(3))
                Next
                LoadText(k, st("Text"))
                made.Add(k)
            Next
            Return made
        End Function

        Private ReadOnly TapNames As String() = {"RightHanded", "ThreadType", "ThreadDesignation", "ThreadClass", "NominalSize", "FullThreadDepth", "MajorDiameterMax", "MinorDiameterMin"}
        Private ReadOnly ClearanceNames As String() = {"Standard", "FastenerType", "FastenerSize", "Diameter", "CBoreDiameter", "CBoreDepth"}

        ' The values set under the names; a tap info's thread depth with them.
        Private Function StubValues(x As StubObject, names As String(), threadDepth As JToken) As JObject
            Dim values As New JObject
            For Each n In names
                values(n) = Token(x.GetValue(n))
            Next
            If threadDepth IsNot Nothing Then values("ThreadDepth") = threadDepth
            Return values
        End Function

        Private Function ParameterToken(p As Parameter) As JToken
            If p Is Nothing Then Return JValue.CreateNull()
            Return New JObject From {{"Units", p.Units}, {"Value", Token(p.Value)}, {"Expression", p.Expression}, {"Tolerance", StubValues(p.Tolerance, ToleranceNames, Nothing)}}
        End Function

        ' A hole table's numbering, grouping and merge settings.
        Friend ReadOnly HoleTableSettingNames As String() = {"SequentialNumbering", "GroupHoleTypes", "ArrangeByPosition", "PreserveTagging", "ReformatOnCustomHoleMatch", "RowMergeType"}
        Friend ReadOnly ToleranceNames As String() = {"ToleranceType", "Upper", "Lower", "HoleTolerance", "ShaftTolerance"}
        Friend ReadOnly ThreadNoteNames As String() = {"FormattedHoleThreadNote", "UseDefaultFormat", "UsePartUnits", "HideValue", "ArrowheadsInside", "LeaderFromCenter", "SingleDimensionLine"}

        Private Function ParameterOf(t As JToken) As Parameter
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
            Dim p As New Parameter() With {.Units = CStr(t("Units"))}
            p.Restore(Value(t("Value")), CStr(t("Expression")))
            For Each n In ToleranceNames
                If t("Tolerance")?(n) IsNot Nothing Then p.Tolerance.SetValue(n, Value(t("Tolerance")(n)))
            Next
            Return p
        End Function

        Private Function Doubles(t As JToken) As Double()
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
            Return t.Select(Function(x) CDbl(x)).ToArray()
        End Function

        ' The bodies made again from their pieces as they were made (SurfaceBody.Remake); each feature
        ' takes back the faces it made.
        Private Sub LoadBodies(part As PartComponentDefinition, o As JObject)
            If o("Bodies") Is Nothing Then Return
            Dim made As New Dictionary(Of String, List(Of Face))
            Dim bodies As New List(Of SurfaceBody)
            For Each bt In o("Bodies")
                Dim body As New SurfaceBody() With {.Name = Value(bt("Name")), .Visible = CBool(If(Value(bt("Visible")), True))}
                Dim pts = bt("Pieces").ToList()
                body.Remake(pts.Select(Function(pt) New BodyPiece() With {.IsBlock = CBool(pt("Block")), .Subtract = CBool(pt("Subtract")), .Min = Doubles(pt("Min")), .Max = Doubles(pt("Max")),
                        .Base = Doubles(pt("Base")), .Axis = Doubles(pt("Axis")), .Radius = CDbl(pt("Radius")), .Height = CDbl(pt("Height")), .EndRadius = CDbl(If(pt("EndRadius"), 0))}).ToList(), If(bt("Rebuilt") Is Nothing, 0, CInt(bt("Rebuilt"))))
                For k = 0 To pts.Count - 1
                    Dim piece = body.Pieces(k), owners = pts(k)("Faces").ToList()
                    For i = 0 To Math.Min(owners.Count, piece.Faces.Count) - 1
                        If owners(i).Type = JTokenType.Null Then Continue For
                        Dim key = CStr(owners(i))
                        If Not made.ContainsKey(key) Then made(key) = New List(Of Face)
                        made(key).Add(piece.Faces(i))
                    Next
                Next
                bodies.Add(body)
                DirectCast(part.SurfaceBodies(), StubCollection).AddItem(body)
            Next
            Dim faces = Function(key As String) If(made.ContainsKey(key), made(key), New List(Of Face))
            Dim sketches = LoadSketches(part, o)
            Dim features = DirectCast(part.GetValue("Features"), PartFeatures)
            For Each ft In If(o("BaseFeatures"), New JArray())
                Dim f = features.NonParametricBaseFeatures.Add(ft("Bodies").Select(Function(i) bodies(CInt(i))), faces("Base:" & features.NonParametricBaseFeatures.Count), CBool(ft("Associative")))
                f.Name = Value(ft("Name"))
                LoadAttributes(DirectCast(f.AttributeSets, AttributeSets), TryCast(ft("AttributeSets"), JObject))
            Next
            For Each ht In If(o("HoleFeatures"), New JArray())
                Dim h As New HoleFeature(features.HoleFeatures, part)
                h.Name = Value(ht("Name"))
                h.HoleType = CType(CInt(ht("HoleType")), HoleTypeEnum)
                h.SetValue("Direction", CType(CInt(ht("Direction")), PartFeatureExtentDirectionEnum))
                h.Suppressed = CBool(ht("Suppressed"))
                h.HoleDiameter = ParameterOf(ht("Diameter"))
                h.CBoreDiameter = ParameterOf(ht("CBoreDiameter")) : h.CBoreDepth = ParameterOf(ht("CBoreDepth"))
                h.CSinkDiameter = ParameterOf(ht("CSinkDiameter")) : h.CSinkAngle = ParameterOf(ht("CSinkAngle"))
                If ht("Depth").Type = JTokenType.Null Then
                    h.ExtentType = PartFeatureExtentEnum.kThroughAllExtent
                    h.Extent = New ThroughAllExtent()
                Else
                    h.ExtentType = PartFeatureExtentEnum.kDistanceExtent
                    h.Extent = New DistanceExtent() With {.Distance = ParameterOf(ht("Depth"))}
                End If
                If ht("Tap").Type <> JTokenType.Null Then
                    Dim tap As New HoleTapInfo()
                    For Each n In TapNames
                        tap.SetValue(n, Value(ht("Tap")(n)))
                    Next
                    tap.ThreadDepth = ParameterOf(ht("Tap")("ThreadDepth"))
                    h.TapInfo = tap
                End If
                h.Tapped = h.TapInfo IsNot Nothing
                If ht("Clearance").Type <> JTokenType.Null Then
                    Dim info As New HoleClearanceInfo()
                    For Each n In ClearanceNames
                        info.SetValue(n, Value(ht("Clearance")(n)))
                    Next
                    h.SetValue("ClearanceInfo", info)
                End If
                LoadAttributes(DirectCast(h.AttributeSets, AttributeSets), TryCast(ht("AttributeSets"), JObject))
                ' The hole's points, on its sketch made again.
                Dim st = ht("Sketch")
                If st IsNot Nothing AndAlso st.Type <> JTokenType.Null Then
                    Dim pts = PointsOf(sketches(CInt(st("Index"))))
                    h.SetValue("PlacementDefinition", New ObjectCollection(st("Points").Select(Function(i) pts(CInt(i))).ToList()))
                End If
                For Each face In faces("Hole:" & features.HoleFeatures.Count)
                    face.CreatedByFeature = h
                    DirectCast(h.GetValue("Faces"), Faces).AddItem(face)
                Next
                features.HoleFeatures.AddItem(h)
            Next
            For Each n In If(o("DeleteFaceFeatures"), New JArray())
                Dim d As New DeleteFaceFeature() With {.Name = Value(n), .HealthStatus = HealthStatusEnum.kHealthy, .AttributeSets = New AttributeSets()}
                d.SetValue("Faces", New Faces())
                features.DeleteFaceFeatures.AddItem(d)
            Next
            For Each et In If(o("ExtrudeFeatures"), New JArray())
                Dim f = features.ExtrudeFeatures.Add(Value(et("Name")), CType(CInt(et("Direction")), PartFeatureExtentDirectionEnum),
                                                     CType(CInt(et("Operation")), PartFeatureOperationEnum), ParameterOf(et("Depth")))
                f.Own(faces("Extrude:" & (features.ExtrudeFeatures.Count - 1)))
                If CInt(If(et("Sketch"), -1)) >= 0 Then f.Definition.Profile = New Profile() With {.Parent = sketches(CInt(et("Sketch")))}
                LoadAttributes(DirectCast(f.AttributeSets, AttributeSets), TryCast(et("AttributeSets"), JObject))
            Next
        End Sub

        Private Sub WriteSheets(drawing As DrawingDocument, o As JObject)
            ' The styles in their order: kind, name and state; the object defaults with the layers they name.
            o("Styles") = New JArray(drawing.StylesManager.Styles.Cast(Of Style)().Select(Function(y) New JObject From {
                {"Kind", y.GetType().Name}, {"Name", y.Name}, {"UpToDate", y.UpToDate},
                {"VisibleEdgeLayer", Token(TryCast(y, ObjectDefaultsStyle)?.VisibleEdgeLayer?.Name)}, {"DimensionLayer", Token(TryCast(y, ObjectDefaultsStyle)?.DimensionLayer?.Name)}}))
            o("TitleBlockDefinitions") = New JArray(drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().Select(Function(d) d.Name))
            o("SketchedSymbolDefinitions") = New JArray(drawing.SketchedSymbolDefinitions.Cast(Of SketchedSymbolDefinition)().Select(Function(d) d.Name))
            o("TitleBlockLines") = New JObject(drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().Select(Function(d) New JProperty(d.Name, New JArray(DirectCast(d.Sketch.SketchLines(), IEnumerable).Cast(Of SketchLine)().Select(Function(l) New JArray(l.StartSketchPoint.Geometry.X, l.StartSketchPoint.Geometry.Y, l.EndSketchPoint.Geometry.X, l.EndSketchPoint.Geometry.Y))))))
            o("SketchedSymbolLines") = New JObject(drawing.SketchedSymbolDefinitions.Cast(Of SketchedSymbolDefinition)().Where(Function(d) TypeOf d.Sketch Is DrawingSketch).Select(Function(d) New JProperty(d.Name, SketchLinesToken(d.Sketch))))
            o("SketchedSymbolText") = New JObject(drawing.SketchedSymbolDefinitions.Cast(Of SketchedSymbolDefinition)().Where(Function(d) TypeOf d.Sketch Is DrawingSketch).Select(Function(d) New JProperty(d.Name, TextToken(d.Sketch))))
            o("TitleBlockText") = New JObject(drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().Select(Function(d) New JProperty(d.Name, TextToken(d.Sketch))))
            Dim sheets As New JArray
            For Each s As Sheet In drawing.Sheets
                Dim views = s.DrawingViews.Cast(Of DrawingView)().ToList(), marks = DirectCast(s.Centermarks(), IEnumerable).Cast(Of Object)().ToList()
                sheets.Add(New JObject From {
                    {"Name", s.Name}, {"Size", CInt(s.Size)}, {"Orientation", CInt(s.Orientation)}, {"Width", s.Width}, {"Height", s.Height},
                    {"TitleBlock", If(s.TitleBlock?.Definition?.Name, "")},
                    {"SketchedSymbols", New JArray(s.SketchedSymbols.Cast(Of SketchedSymbol)().Select(Function(y) New JObject From {
                        {"Definition", If(y.Definition?.Name, "")}, {"X", y.Position.X}, {"Y", y.Position.Y}, {"Rotation", Token(y.Rotation)}, {"Scale", y.Scale}}))},
                    {"Views", New JArray(views.Select(Function(v) New JObject From {
                        {"Name", v.Name}, {"File", If(v.ReferencedDocument?.FullFileName, "")}, {"X", v.Position.X}, {"Y", v.Position.Y},
                        {"Scale", v.Scale}, {"ViewType", CInt(v.ViewType)}, {"Suppressed", v.Suppressed},
                        {"ModelWidth", v.ModelWidth}, {"ModelHeight", v.ModelHeight}, {"Parent", views.IndexOf(v.ParentView)},
                        {"Section", TypeOf v Is SectionDrawingView}, {"Flat", v.Flat}, {"Label", DirectCast(v.Label, DrawingViewLabel).FormattedText}, {"ShowLabel", Token(v.ShowLabel)}, {"LabelAt", PointToken(DirectCast(v.Label, DrawingViewLabel).Position)},
                        {"LabelJustification", New JArray(CInt(DirectCast(v.Label, DrawingViewLabel).HorizontalJustification), CInt(DirectCast(v.Label, DrawingViewLabel).VerticalJustification))}, {"Centerlines", CenterlineToken(v.GetValue("AutomatedCenterlineSettings"))}, {"Axes", New JArray(v.U.Concat(v.V).Concat(v.W).Concat({v._cu, v._cv}))},
                        {"SectionLines", If(v.SectionLines Is Nothing, JValue.CreateNull(), New JArray(v.SectionLines.Select(Function(l) New JArray(l(0).Concat(l(1))))))},
                        {"Origin", If(CBool(v.HasOriginIndicator), New JObject From {{"Intent", IntentToken(v.OriginIndicator.Intent, views)},
                            {"X", Token(v.OriginIndicator.RelativeX)}, {"Y", Token(v.OriginIndicator.RelativeY)}}, JValue.CreateNull())}}))},
                    {"Dimensions", New JArray(DirectCast(s.DrawingDimensions(), DrawingDimensions).Cast(Of StubObject)().Select(Function(d) DimensionToken(d, views)))},
                    {"Centermarks", New JArray(marks.Select(Function(m) MarkToken(DirectCast(m, Centermark), views)))},
                    {"HoleTables", New JArray(s.HoleTables.Cast(Of HoleTable)().Select(Function(h) New JObject From {
                        {"View", views.IndexOf(TryCast(h.ParentView, DrawingView))}, {"Position", PointToken(h.Position)}, {"Title", Token(h.Title)}, {"Selected", h.HasValue("Selection")}, {"Settings", StubValues(h, HoleTableSettingNames, Nothing)},
                        {"Columns", New JArray(h.Columns().Select(Function(c) New JObject From {{"Property", Token(c.PropertyType)}, {"Title", c.Title}}))},
                        {"Rows", New JArray(h.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) New JObject From {
                            {"Cells", New JArray(r.Cast(Of HoleTableCell)().Select(Function(c) CStr(c.FormattedText)))}, {"Height", Token(r.Height)}, {"Hole", CurveToken(r.ReferencedHole, views)}, {"Mark", marks.IndexOf(r.ReferencedHole)},
                            {"Tag", New JObject From {{"Text", Token(r.HoleTag.Text)}, {"Position", PointToken(r.HoleTag.Position)}, {"ShowLeader", Token(r.HoleTag.ShowLeader)}}}}))}}))},
                    {"PartsLists", New JArray(s.PartsLists.Cast(Of PartsList)().Select(Function(l) New JObject From {
                        {"View", views.IndexOf(TryCast(l.GetValue("ParentView"), DrawingView))}, {"Position", PointToken(l.Position)}, {"Level", Token(l.GetValue("Level"))},
                        {"Columns", New JArray(DirectCast(l.PartsListColumns(), StubCollection).Cast(Of PartsListColumn)().Select(Function(c) New JObject From {{"Title", c.Title}, {"Width", Token(c.Width)}}))},
                        {"Rows", New JArray(DirectCast(l.PartsListRows(), StubCollection).Cast(Of PartsListRow)().Select(Function(r) New JObject From {
                            {"File", RowFile(r)}, {"Visible", Token(r.Visible)}, {"Ballooned", Token(r.Ballooned)},
                            {"Cells", New JArray(r.Cast(Of PartsListCell)().Select(Function(c) c.Value))}}))}}))},
                    {"ThreadNotes", New JArray(DirectCast(s.DrawingNotes, DrawingNotes).HoleThreadNotes.Cast(Of HoleThreadNote)().Select(Function(n) New JObject From {
                        {"Intent", IntentToken(n.Intent, views)}, {"Origin", PointToken(n.Text.Origin)}, {"Text", Token(n.Text.FormattedText)}, {"Format", StubValues(n, ThreadNoteNames, Nothing)}}))},
                    {"BendNotes", New JArray(DirectCast(DirectCast(s.DrawingNotes, DrawingNotes).BendNotes(), BendNotes).Cast(Of BendNote)().Select(Function(n) CurveToken(n.GetValue("Curve"), views)))},
                    {"Balloons", New JArray(DirectCast(s.Balloons, Balloons).Cast(Of Balloon)().Select(Function(b) New JObject From {
                        {"Position", PointToken(b.Position)}, {"Attach", IntentToken(b.GetValue("Attach"), views)},
                        {"Value", CStr(DirectCast(b.BalloonValueSets, StubCollection).Cast(Of BalloonValueSet)().First().Value)}}))}})
            Next
            o("Sheets") = sheets
            o("Centerlines") = CenterlineToken(drawing.DrawingSettings.AutomatedCenterlineSettings)
        End Sub

        ' A centre mark: the view and the work point (the part's or its flat pattern's) it marks, or its intent.
        Private Function MarkToken(m As Centermark, views As List(Of DrawingView)) As JObject
            Dim w = TryCast(m, WorkFeatureCentermark)
            If w Is Nothing Then Return New JObject From {{"Intent", IntentToken(m.AttachedEntity, views)}}
            Dim flat = TryCast(TryCast(w.View.ReferencedDocument, PartDocument)?.ComponentDefinition, SheetMetalComponentDefinition)?.FlatPattern
            Return New JObject From {{"View", views.IndexOf(w.View)}, {"WorkPoint", CStr(w.AttachedEntity.Name)},
                {"Flat", flat IsNot Nothing AndAlso flat.WorkPoints.Cast(Of Object)().Contains(w.AttachedEntity)}}
        End Function

        ' Automated centreline settings: their values by name.
        Private Function CenterlineToken(x As Object) As JToken
            Dim settings = TryCast(x, AutomatedCenterlineSettings)
            If settings Is Nothing Then Return JValue.CreateNull()
            Return StubValues(settings, AutomatedCenterlineSettings.Names, Nothing)
        End Function

        Private Function CenterlineOf(t As JToken) As AutomatedCenterlineSettings
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
            Dim settings As New AutomatedCenterlineSettings()
            For Each n In AutomatedCenterlineSettings.Names
                settings.SetValue(n, Value(t(n)))
            Next
            Return settings
        End Function

        Private Function PointToken(p As Object) As JToken
            Dim q = TryCast(p, Point2d)
            Return If(q Is Nothing, JValue.CreateNull(), New JArray(q.X, q.Y))
        End Function

        Private Function PointOf(t As JToken) As Point2d
            Return If(t Is Nothing OrElse t.Type = JTokenType.Null, Nothing, New Point2d(CDbl(t(0)), CDbl(t(1))))
        End Function

        Private Function RowFile(r As PartsListRow) As String
            Return If(TryCast(r.ReferencedFiles(), IEnumerable)?.OfType(Of FileDescriptor)().FirstOrDefault()?.FullFileName, "")
        End Function

        ' A drawing curve as the view on the sheet that shows it and the model edge it shows (or, on a section, the cut edge).
        Private Function CurveToken(c As Object, views As List(Of DrawingView)) As JToken
            Dim curve = TryCast(c, DrawingCurve), view = TryCast(curve?.Parent, DrawingView)
            If view Is Nothing OrElse Not views.Contains(view) Then Return JValue.CreateNull()
            Return New JObject From {{"View", views.IndexOf(view)}, {"Edge", view.ModelEdges().FindIndex(Function(kv) kv.Key Is curve.ModelGeometry)},
                {"Cut", If(view.Cut()?.IndexOf(TryCast(curve.ModelGeometry, Edge)), -1)},
                {"Face", view.SilhouetteFaces().FindIndex(Function(kv) kv.Key Is curve.ModelGeometry)},
                {"Side", view.Curves(curve.ModelGeometry).Cast(Of DrawingCurve)().ToList().IndexOf(curve)}}
        End Function

        Private Function CurveOf(t As JToken, views As List(Of DrawingView)) As DrawingCurve
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
            Dim view = views(CInt(t("View"))), edges = view.ModelEdges(), i = CInt(t("Edge")), cut = CInt(If(t("Cut"), -1))
            If cut >= 0 AndAlso cut < If(view.Cut()?.Count, 0) Then Return view.Curves(view.Cut()(cut)).Cast(Of DrawingCurve)().FirstOrDefault()
            Dim face = CInt(If(t("Face"), -1)), faces = If(face >= 0, view.SilhouetteFaces(), Nothing)
            If face >= 0 AndAlso face < faces.Count Then Return view.Curves(faces(face).Key).Cast(Of DrawingCurve)().ElementAtOrDefault(CInt(t("Side")))
            If i < 0 OrElse i >= edges.Count Then Return Nothing
            Return view.Curves(edges(i).Key).Cast(Of DrawingCurve)().FirstOrDefault()
        End Function

        ' An intent: its curve and the point it names on it (a point intent or a sheet point), or its sheet point alone.
        Private Function IntentToken(i As Object, views As List(Of DrawingView)) As JToken
            Dim gi = TryCast(i, GeometryIntent)
            If gi Is Nothing Then Return JValue.CreateNull()
            Dim where = gi.Intent
            Return New JObject From {{"Curve", CurveToken(gi.Geometry, views)}, {"Point", PointToken(gi.PointOnSheet)},
                {"Intent", If(TypeOf where Is Point2d, PointToken(where), If(TypeOf where Is [Enum] OrElse TypeOf where Is Integer, Token(where), JValue.CreateNull()))}}
        End Function

        Private Function IntentOf(t As JToken, s As Sheet, views As List(Of DrawingView)) As Object
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
            Dim w = t("Intent"), curve = CurveOf(t("Curve"), views)
            Dim where As Object = If(w.Type = JTokenType.Array, PointOf(w), If(w.Type = JTokenType.Null, Nothing, CObj(CType(CInt(w), PointIntentEnum))))
            If curve IsNot Nothing Then Return s.CreateGeometryIntent(curve, where)
            Return New GeometryIntent() With {.Intent = where, .PointOnSheet = PointOf(t("Point"))}
        End Function

        ' A dimension: its kind, text position (an ordinate set's placement point) and type, and what it stands on; a general one with the value it measured.
        Private Function DimensionToken(d As StubObject, views As List(Of DrawingView)) As JObject
            Dim o As New JObject From {{"Kind", d.GetType().Name}, {"Position", PointToken(DrawingDimensions.TextAt(d))}, {"DimensionType", Token(d.GetValue("DimensionType"))}}
            If TypeOf d Is OrdinateDimensionSet Then
                o("Members") = New JArray(If(TryCast(d.GetValue("Members"), IEnumerable), New Object() {}).Cast(Of Object)().Select(Function(i) IntentToken(i, views)))
            Else
                o("One") = IntentToken(d.GetValue("IntentOne"), views) : o("Two") = IntentToken(d.GetValue("IntentTwo"), views) : o("ModelValue") = Token(d.GetValue("ModelValue"))
                o("Text") = Token(TryCast(d.GetValue("Text"), TextBox)?.FormattedText)
                Dim tolerance = TryCast(d.GetValue("Tolerance"), Tolerance)
                o("Tolerance") = If(tolerance Is Nothing, JValue.CreateNull(), StubValues(tolerance, ToleranceNames, Nothing))
            End If
            Return o
        End Function

        ' Fills the document from the file; referenced files are opened invisibly.
        Friend Sub Load(doc As Document, fileName As String)
            Dim o As JObject
            Try
                o = JObject.Parse(File.ReadAllText(fileName))
            Catch ex As Newtonsoft.Json.JsonException
                ' A document saved by Inventor is not JSON text, so it stops here, where Inventor
                ' itself would open it.
                Throw New InvalidDataException("Not a stand-in document file: " & fileName, ex)
            End Try
            If Not String.IsNullOrEmpty(CStr(o("SubType"))) Then doc.SubType = CStr(o("SubType"))
            If Not String.IsNullOrEmpty(CStr(o("InternalName"))) Then doc.InternalName = CStr(o("InternalName"))

            Dim sets = TryCast(o("PropertySets"), JObject)
            If sets IsNot Nothing Then
                For Each sp In sets.Properties()
                    Dim ps = doc.PropertySets.AddSet(sp.Name)
                    For Each pp In DirectCast(sp.Value, JObject).Properties()
                        ps.GetOrAdd(pp.Name).SetQuietly(Value(pp.Value))
                    Next
                Next
            End If
            LoadAttributes(doc.AttributeSets, TryCast(o("AttributeSets"), JObject))

            If o("Rules") IsNot Nothing Then
                For Each t In o("Rules")
                    doc.Rules.Add(New iLogicRule(doc) With {.Name = CStr(t("Name")), .Text = CStr(t("Text"))})
                Next
            End If

            Dim def = TryCast(CallByName(doc, "ComponentDefinition", CallType.Get), ComponentDefinition)
            If def IsNot Nothing Then LoadDefinition(doc, def, o)
            If (TypeOf doc Is PartDocument OrElse TypeOf doc Is AssemblyDocument) AndAlso o("AdaptivelyUsedInAssembly") IsNot Nothing Then CObj(doc).ModelingSettings.AdaptivelyUsedInAssembly = CBool(o("AdaptivelyUsedInAssembly"))
            Dim drawing = TryCast(doc, DrawingDocument)
            If drawing IsNot Nothing Then LoadSheets(drawing, o)
        End Sub

        ' A file under the workspace the document was saved with is looked up under the active
        ' project's workspace first, by the same relative path.
        Private Function ResolveReference(doc As Document, fileName As String, savedWorkspace As String) As String
            Dim active = doc.App?.DesignProjectManager.ActiveDesignProject.WorkspacePath
            If String.IsNullOrEmpty(fileName) OrElse String.IsNullOrEmpty(savedWorkspace) OrElse String.IsNullOrEmpty(active) Then Return fileName
            Dim saved = savedWorkspace.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If Not fileName.StartsWith(saved, StringComparison.OrdinalIgnoreCase) Then Return fileName
            ' Only this swap of the workspace root is tried; Inventor instead resolves a reference
            ' through the active project's search paths, including its workspace and library
            ' paths.
            Dim moved = Path.Combine(active, fileName.Substring(saved.Length))
            Return If(File.Exists(moved), moved, fileName)
        End Function

        Private Function OpenReference(doc As Document, fileName As String) As Document
            If String.IsNullOrEmpty(fileName) OrElse doc.App Is Nothing Then Return Nothing
            Return doc.App.Documents.Reference(fileName)
        End Function

        Private Sub LoadFeatures(target As StubCollection, arr As JToken, make As Func(Of String, Object))
            If arr Is Nothing Then Return
            For Each t In arr
                Dim name = CStr(t("Name"))
                Dim existing = target.Cast(Of Object)().FirstOrDefault(Function(w) CStr(CallByName(w, "Name", CallType.Get)) = name)
                If existing Is Nothing Then existing = target.AddItem(make(name))
                CallByName(existing, "Visible", CallType.Set, CBool(t("Visible")))
            Next
        End Sub

        Private Sub LoadDefinition(doc As Document, def As ComponentDefinition, o As JObject)
            If o("BOMStructure") IsNot Nothing Then def._bomStructure = CType(CInt(o("BOMStructure")), BOMStructureEnum)
            If o("ModelStates") IsNot Nothing Then
                For Each n In o("ModelStates").Select(Function(x) CStr(x)).Where(Function(x) Not def.ModelStates.Cast(Of ModelState)().Any(Function(m) m.Name = x))
                    def.ModelStates.Add(n)
                Next
                def.ModelStates(CStr(o("ActiveModelState"))).Activate()
            End If
            Dim part = TryCast(def, PartComponentDefinition)
            If part IsNot Nothing AndAlso o("Material") IsNot Nothing Then
                part.Material = New MaterialAsset() With {.Name = Value(o("Material")("Name")), .DisplayName = Value(o("Material")("DisplayName"))}
                doc.SetValue("MaterialAssets", New StubCollection({part.Material}.Concat(If(o("MaterialAssets"), New JArray()).Where(Function(n) Not Equals(Value(n), part.Material.Name)).
                    Select(Function(n) New MaterialAsset() With {.Name = Value(n), .DisplayName = Value(n)}))))
            End If
            If part IsNot Nothing Then LoadBodies(part, o)
            If o("Flanges") IsNot Nothing AndAlso TypeOf def Is SheetMetalComponentDefinition Then
                Dim sheetMetal = DirectCast(def, SheetMetalComponentDefinition), bodies = DirectCast(sheetMetal.SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().ToList()
                For Each ft In o("Flanges")
                    Dim b = bodies(CInt(ft("Body"))), f = Doubles(ft("Fold"))
                    Dim lay As New FlangeFold() With {.Block = b.Pieces(CInt(ft("Block"))), .Sheet = b.Pieces(CInt(ft("Sheet"))), .S = CInt(f(0)), .SS = CInt(f(1)), .F = CInt(f(2)), .SF = CInt(f(3)), .S0 = f(4), .FB = f(5), .T = f(6)}
                    DirectCast(sheetMetal.GetValue("Features"), SheetMetalFeatures).FlangeFeatures.Keep(CStr(ft("Name")), ParameterOf(ft("Angle")), ParameterOf(ft("Distance")), lay)
                Next
            End If
            If part IsNot Nothing AndAlso o("FeatureOrder") IsNot Nothing Then
                Dim made = DirectCast(part.GetValue("Features"), PartFeatures).Cast(Of PartFeature)().ToList()
                For Each n In o("FeatureOrder")
                    made.FirstOrDefault(Function(f) Equals(f.Name, Value(n)))?.Remade()
                Next
            End If
            If o("FlatPattern") IsNot Nothing AndAlso TypeOf def Is SheetMetalComponentDefinition Then
                Dim sheet = DirectCast(def, SheetMetalComponentDefinition)
                sheet._flatPattern = New FlatPattern(sheet)
                If o("FlatPattern")("Up").HasValues Then sheet._flatPattern.Up = o("FlatPattern")("Up").Select(Function(x) CDbl(x)).ToArray()
                LoadWorkPoints(sheet._flatPattern.WorkPoints, o("FlatPattern")("WorkPoints"))
            End If
            If o("Parameters") IsNot Nothing Then
                For Each t In o("Parameters")
                    Dim name = CStr(t("Name"))
                    Dim p = If(def.Parameters.Cast(Of Parameter)().FirstOrDefault(Function(x) x.Name = name),
                               def.Parameters.AddParameter(name, CStr(t("Units")), CBool(t("User"))))
                    p.Restore(Value(t("Value")), CStr(t("Expression")))
                Next
            End If
            LoadFeatures(def.WorkPlanes, o("WorkPlanes"), Function(n) New WorkPlane() With {.Name = n})
            LoadFeatures(def.WorkAxes, o("WorkAxes"), Function(n) New WorkAxis() With {.Name = n})
            LoadWorkPoints(def.WorkPoints, o("WorkPoints"))

            Dim asm = TryCast(def, AssemblyComponentDefinition)
            If asm Is Nothing Then Return
            If o("Representations") IsNot Nothing Then
                Dim reps = asm.RepresentationsManager
                For Each n In o("Representations").Select(Function(x) CStr(x)).Where(Function(x) Not reps.DesignViewRepresentations.Cast(Of DesignViewRepresentation)().Any(Function(r) r.Name = x))
                    reps.DesignViewRepresentations.Add(n)
                Next
                reps.DesignViewRepresentations(CStr(o("ActiveRepresentation"))).Activate()
            End If
            If o("Occurrences") IsNot Nothing Then
                For Each t In o("Occurrences")
                    Dim m As New Matrix()
                    m.PutMatrixData(t("Matrix").Select(Function(x) CDbl(x)).ToArray())
                    Dim file = ResolveReference(doc, CStr(t("File")), CStr(o("Workspace")))
                    Dim occ As New ComponentOccurrence(asm.Occurrences) With {.Name = CStr(t("Name")), .FileName = file, .Transformation = m,
                        .ReferencedDocument = OpenReference(doc, file), .Visible = CBool(t("Visible")), .Suppressed = CBool(t("Suppressed")),
                        .Grounded = CBool(t("Grounded"))}
                    LoadAttributes(occ.AttributeSets, TryCast(t("AttributeSets"), JObject))
                    asm.Occurrences.AddItem(occ)
                Next
            End If
            If o("Constraints") IsNot Nothing Then
                For Each t In o("Constraints")
                    asm.Constraints.Add(New AssemblyConstraint() With {.Name = CStr(t("Name")), .Suppressed = CBool(t("Suppressed"))})
                Next
            End If
            If o("BrowserFolders") IsNot Nothing Then
                Dim pane = DirectCast(DirectCast(doc, AssemblyDocument).BrowserPanes, BrowserPanes).ActivePane, dirty = doc.Dirty
                For Each t In o("BrowserFolders")
                    pane.AddBrowserFolder(CStr(t("Name")), t("Occurrences").Select(Function(x) pane.GetBrowserNodeFromObject(asm.Occurrences.ItemByName(CStr(x)))).ToList())
                Next
                doc.Dirty = dirty
            End If
        End Sub

        Private Function SketchLinesToken(sketch As DrawingSketch) As JArray
            Return New JArray(DirectCast(sketch.SketchLines(), IEnumerable).Cast(Of SketchLine)().Select(Function(l) New JArray(l.StartSketchPoint.Geometry.X, l.StartSketchPoint.Geometry.Y, l.EndSketchPoint.Geometry.X, l.EndSketchPoint.Geometry.Y)))
        End Function

        Private Sub LoadStyles(drawing As DrawingDocument, o As JObject)
            If o("Styles") Is Nothing Then Return
            Dim m As New StylesManager(False)
            Dim layer = Function(n As JToken) m.Layers.Cast(Of Layer)().FirstOrDefault(Function(l) l.Name = CStr(n))
            For Each t In o("Styles")
                Dim y As Style
                Select Case CStr(t("Kind"))
                    Case "Layer" : y = New Layer()
                    Case "CentermarkStyle" : y = New CentermarkStyle()
                    Case "HoleTableStyle" : y = New HoleTableStyle()
                    Case "BalloonStyle" : y = New BalloonStyle()
                    Case "ObjectDefaultsStyle"
                        y = New ObjectDefaultsStyle() With {.VisibleEdgeLayer = layer(t("VisibleEdgeLayer")), .DimensionLayer = layer(t("DimensionLayer")),
                            .BalloonStyle = If(m.Styles.OfType(Of BalloonStyle)().FirstOrDefault(), New BalloonStyle())}
                    Case "DrawingStandardStyle"
                        y = New DrawingStandardStyle() With {.ActiveObjectDefaults = If(m.Styles.OfType(Of ObjectDefaultsStyle)().FirstOrDefault(), New ObjectDefaultsStyle())}
                    Case Else : y = New Style()
                End Select
                y.Name = CStr(t("Name")) : y.UpToDate = CBool(t("UpToDate"))
                m.Add(y)
            Next
            drawing.StylesManager = m
        End Sub

        Private Sub LoadSheets(drawing As DrawingDocument, o As JObject)
            LoadStyles(drawing, o)
            drawing.DrawingSettings.AutomatedCenterlineSettings = If(CenterlineOf(o("Centerlines")), drawing.DrawingSettings.AutomatedCenterlineSettings)
            If o("TitleBlockDefinitions") IsNot Nothing Then
                For Each n In o("TitleBlockDefinitions")
                    Dim tbd = New TitleBlockDefinition() With {.Name = CStr(n), .Owner = drawing}
                    If o("TitleBlockLines")?(CStr(n)) IsNot Nothing Then
                        For Each l In o("TitleBlockLines")(CStr(n))
                            tbd.Sketch.SketchLines().AddByTwoPoints(New Point2d(CDbl(l(0)), CDbl(l(1))), New Point2d(CDbl(l(2)), CDbl(l(3))))
                        Next
                    End If
                    LoadText(tbd.Sketch, o("TitleBlockText")?(CStr(n)))
                    drawing.TitleBlockDefinitions.AddItem(tbd)
                Next
            End If
            If o("SketchedSymbolDefinitions") IsNot Nothing Then
                For Each n In o("SketchedSymbolDefinitions")
                    Dim d As New SketchedSymbolDefinition() With {.Name = CStr(n), .Owner = drawing}
                    If o("SketchedSymbolLines")?(CStr(n)) IsNot Nothing Then
                        d.Sketch = New DrawingSketch()
                        For Each l In o("SketchedSymbolLines")(CStr(n))
                            d.Sketch.SketchLines().AddByTwoPoints(New Point2d(CDbl(l(0)), CDbl(l(1))), New Point2d(CDbl(l(2)), CDbl(l(3))))
                        Next
                        LoadText(d.Sketch, o("SketchedSymbolText")?(CStr(n)))
                    End If
                    drawing.SketchedSymbolDefinitions.AddItem(d)
                Next
            End If
            If o("Sheets") Is Nothing Then Return
            ' The file's sheets take the place of the new drawing's first one.
            For Each x In drawing.Sheets.Cast(Of Sheet)().ToList()
                drawing.Sheets.RemoveItem(x)
            Next
            For Each t In o("Sheets")
                Dim s As New Sheet(drawing) With {.Name = CStr(t("Name"))}
                s.Orientation = CType(CInt(t("Orientation")), PageOrientationTypeEnum)
                s.Size = CType(CInt(t("Size")), DrawingSheetSizeEnum)
                s.Width = CDbl(t("Width")) : s.Height = CDbl(t("Height"))
                drawing.Sheets.AddItem(s)
                Dim tb = CStr(t("TitleBlock"))
                If Not String.IsNullOrEmpty(tb) Then
                    s.TitleBlock = New TitleBlock() With {.Sheet = s, .Definition = drawing.TitleBlockDefinitions.Cast(Of TitleBlockDefinition)().FirstOrDefault(Function(d) d.Name = tb)}
                End If
                If t("SketchedSymbols") IsNot Nothing Then
                    For Each y In t("SketchedSymbols")
                        Dim defName = CStr(y("Definition"))
                        s.SketchedSymbols.AddItem(New SketchedSymbol() With {.Sheet = s, .Position = New Point2d(CDbl(y("X")), CDbl(y("Y"))),
                            .Rotation = Value(y("Rotation")), .Scale = CDbl(y("Scale")),
                            .Definition = drawing.SketchedSymbolDefinitions.Cast(Of SketchedSymbolDefinition)().FirstOrDefault(Function(d) d.Name = defName)})
                    Next
                End If
                Dim placed As New List(Of DrawingView)
                For Each vt In t("Views")
                    Dim v As DrawingView = If(CBool(vt("Section")), New SectionDrawingView(), New DrawingView())
                    v.Name = CStr(vt("Name"))
                    v.ReferencedDocument = OpenReference(drawing, ResolveReference(drawing, CStr(vt("File")), CStr(o("Workspace"))))
                    v.Position = New Point2d(CDbl(vt("X")), CDbl(vt("Y")))
                    v.Scale = CDbl(vt("Scale"))
                    v.ViewType = CType(CInt(vt("ViewType")), DrawingViewTypeEnum)
                    v.Suppressed = CBool(vt("Suppressed"))
                    v.ModelWidth = CDbl(vt("ModelWidth")) : v.ModelHeight = CDbl(vt("ModelHeight"))
                    v.Flat = vt("Flat") IsNot Nothing AndAlso CBool(vt("Flat"))
                    If vt("Label") IsNot Nothing Then DirectCast(v.Label, DrawingViewLabel).FormattedText = CStr(vt("Label")) : v.ShowLabel = Value(vt("ShowLabel"))
                    If vt("LabelAt") IsNot Nothing Then
                        Dim label = DirectCast(v.Label, DrawingViewLabel)
                        label.Position = PointOf(vt("LabelAt"))
                        label.HorizontalJustification = CType(CInt(vt("LabelJustification")(0)), HorizontalTextAlignmentEnum) : label.VerticalJustification = CType(CInt(vt("LabelJustification")(1)), VerticalTextAlignmentEnum)
                    End If
                    Dim parent = CInt(vt("Parent"))
                    If parent >= 0 AndAlso parent < placed.Count Then v.ParentView = placed(parent)
                    If vt("Axes") IsNot Nothing Then
                        Dim a = Doubles(vt("Axes"))
                        v.U = a.Take(3).ToArray() : v.V = a.Skip(3).Take(3).ToArray() : v.W = a.Skip(6).Take(3).ToArray() : v._cu = a(9) : v._cv = a(10)
                    End If
                    ' A section's cutting lines (model points), which its cut is made from.
                    If vt("SectionLines") IsNot Nothing AndAlso vt("SectionLines").Type <> JTokenType.Null Then v.SectionLines = vt("SectionLines").Select(Function(l) Doubles(l)).Select(Function(a) {a.Take(3).ToArray(), a.Skip(3).ToArray()}).ToList()
                    Dim centerlines = CenterlineOf(vt("Centerlines"))
                    If centerlines IsNot Nothing Then v.SetAutomatedCenterlineSettings(centerlines)
                    placed.Add(v)
                    v.Sheet = s
                    s.DrawingViews.AddItem(v)
                Next
                LoadAnnotations(drawing, s, t, placed, CStr(o("Workspace")))
            Next
        End Sub

        ' What was made on the sheet, on the views just placed: origin indicators, dimensions, hole tables, parts lists, notes.
        Private Sub LoadAnnotations(drawing As DrawingDocument, s As Sheet, t As JToken, placed As List(Of DrawingView), workspace As String)
            For i = 0 To placed.Count - 1
                Dim ot = t("Views")(i)("Origin")
                If ot Is Nothing OrElse ot.Type = JTokenType.Null Then Continue For
                placed(i).CreateOriginIndicator(IntentOf(ot("Intent"), s, placed))
                placed(i).OriginIndicator.RelativeX = CDbl(ot("X")) : placed(i).OriginIndicator.RelativeY = CDbl(ot("Y"))
            Next
            Dim viewOf = Function(x As JToken) If(CInt(x) >= 0, placed(CInt(x)), Nothing)
            Dim dims = DirectCast(s.DrawingDimensions(), DrawingDimensions)
            For Each dt In If(t("Dimensions"), New JArray())
                Dim type As Object = If(dt("DimensionType").Type = JTokenType.Null, Nothing, CType(CInt(dt("DimensionType")), DimensionTypeEnum))
                If CStr(dt("Kind")) = "OrdinateDimensionSet" Then
                    dims.OrdinateDimensionSets.Add(New ObjectCollection(dt("Members").Select(Function(m) IntentOf(m, s, placed)).ToList()), PointOf(dt("Position")), CType(type, DimensionTypeEnum))
                    Continue For
                End If
                Dim d As DrawingDimension
                Select Case CStr(dt("Kind"))
                    Case "LinearGeneralDimension" : d = New LinearGeneralDimension()
                    Case "DiameterGeneralDimension" : d = New DiameterGeneralDimension()
                    Case "AngularGeneralDimension" : d = New AngularGeneralDimension()
                    Case Else : d = New DrawingDimension()
                End Select
                dims.GeneralDimensions.Keep(d, PointOf(dt("Position")), IntentOf(dt("One"), s, placed), IntentOf(dt("Two"), s, placed), type).SetValue("ModelValue", Value(dt("ModelValue")))
                ' Its text and tolerance as they were set.
                If dt("Text") IsNot Nothing AndAlso dt("Text").Type <> JTokenType.Null Then d.Text.FormattedText = CStr(dt("Text"))
                Dim tt = dt("Tolerance")
                If tt Is Nothing OrElse tt.Type = JTokenType.Null Then Continue For
                For Each n In ToleranceNames
                    d.Tolerance.SetValue(n, Value(tt(n)))
                Next
                If tt("ToleranceType").Type <> JTokenType.Null Then d.Tolerance.SetValue("ToleranceType", CType(CInt(tt("ToleranceType")), ToleranceTypeEnum))
            Next
            ' Centre marks, on the views' work points or on their intents. One whose work point is gone
            ' from its part is dropped, with its hole table rows (its place kept as Nothing).
            Dim marks As New List(Of Centermark), centermarks = DirectCast(s.Centermarks(), Centermarks)
            For Each mt In If(t("Centermarks"), New JArray())
                If mt("WorkPoint") Is Nothing Then marks.Add(centermarks.Add(DirectCast(IntentOf(mt("Intent"), s, placed), GeometryIntent))) : Continue For
                Dim v = placed(CInt(mt("View"))), def = DirectCast(v.ReferencedDocument, PartDocument).ComponentDefinition
                Dim points = If(CBool(mt("Flat")), DirectCast(def, SheetMetalComponentDefinition).FlatPattern.WorkPoints, def.WorkPoints)
                Dim point = points.Cast(Of WorkPoint)().FirstOrDefault(Function(w) w.Name = CStr(mt("WorkPoint")))
                marks.Add(If(point Is Nothing, Nothing, centermarks.AddByWorkFeature(point, v)))
            Next
            For Each ht In If(t("HoleTables"), New JArray())
                Dim table = s.HoleTables.Make(viewOf(ht("View")), PointOf(ht("Position")), Nothing, Nothing)
                table.Title = Value(ht("Title"))
                For Each n In HoleTableSettingNames
                    Dim x = Value(ht("Settings")?(n))
                    If x IsNot Nothing Then table.SetValue(n, If(n = "RowMergeType", CType(CInt(x), RowMergeTypeEnum), x))
                Next
                If ht("Columns") IsNot Nothing Then
                    Dim made = table.Columns(), saved = ht("Columns").ToList()
                    table.SetValue("HoleTableColumns", New StubCollection(saved.Select(Function(c) made.First(Function(m) CInt(m.PropertyType) = CInt(c("Property")))).ToList()))
                    For i = 0 To saved.Count - 1
                        table.Columns()(i).Title = CStr(saved(i)("Title"))
                    Next
                End If
                For Each rt In ht("Rows")
                    Dim gt = rt("Tag")
                    Dim tag As New SheetHoleTag() With {.Text = Value(gt("Text")), .Position = PointOf(gt("Position")), .ShowLeader = Value(gt("ShowLeader"))}
                    Dim mark = CInt(If(rt("Mark"), -1))
                    If mark >= 0 AndAlso marks(mark) Is Nothing Then Continue For
                    Dim row As New HoleTableRow() With {.Parent = table, .ReferencedHole = If(mark >= 0, marks(mark), CurveOf(rt("Hole"), placed)), .HoleTag = tag, .Height = Value(rt("Height"))}
                    For Each c In rt("Cells")
                        row.AddItem(New HoleTableCell() With {.FormattedText = CStr(c)})
                    Next
                    table.HoleTableRows.AddItem(row)
                Next
                ' A table of selected holes stays one: it lists no other holes of its view.
                If CBool(If(Value(ht("Selected")), False)) Then table.SetValue("Selection", New ObjectCollection(table.HoleTableRows.Cast(Of HoleTableRow)().Select(Function(r) r.ReferencedHole).Where(Function(x) x IsNot Nothing).ToList()))
            Next
            ' A parts list is made again from its view's BOM, its rows kept in the saved order with the saved cells.
            For Each pt In If(t("PartsLists"), New JArray())
                Dim l = DirectCast(s.PartsLists.Add(viewOf(pt("View")), PointOf(pt("Position")), Value(pt("Level"))), PartsList)
                Dim columns = DirectCast(l.PartsListColumns(), StubCollection).Cast(Of PartsListColumn)().ToList()
                For i = 0 To Math.Min(columns.Count, pt("Columns").Count()) - 1
                    columns(i).Title = CStr(pt("Columns")(i)("Title")) : columns(i).Width = Value(pt("Columns")(i)("Width"))
                Next
                Dim made = DirectCast(l.PartsListRows(), StubCollection).Cast(Of PartsListRow)().ToList(), rows As New StubCollection()
                For Each rt In pt("Rows")
                    Dim file = ResolveReference(drawing, CStr(rt("File")), workspace)
                    Dim row = made.FirstOrDefault(Function(r) String.Equals(RowFile(r), file, StringComparison.OrdinalIgnoreCase))
                    If row Is Nothing Then Continue For
                    made.Remove(row)
                    row.Visible = Value(rt("Visible")) : row.Ballooned = Value(rt("Ballooned"))
                    Dim cells = rt("Cells").ToList()
                    For i = 0 To Math.Min(cells.Count, row.Count) - 1
                        DirectCast(row(i + 1), PartsListCell).Value = CStr(cells(i))
                    Next
                    rows.AddItem(row)
                Next
                l.SetValue("PartsListRows", rows)
            Next
            For Each nt In If(t("ThreadNotes"), New JArray())
                Dim n = DirectCast(s.DrawingNotes, DrawingNotes).HoleThreadNotes.Add(PointOf(nt("Origin")), IntentOf(nt("Intent"), s, placed))
                n.Text.FormattedText = CStr(nt("Text"))
                For Each name In ThreadNoteNames
                    n.SetValue(name, Value(nt("Format")(name)))
                Next
            Next
            For Each nt In If(t("BendNotes"), New JArray())
                DirectCast(s.DrawingNotes, DrawingNotes).BendNotes().Add(CurveOf(nt, placed))
            Next
            For Each bt In If(t("Balloons"), New JArray())
                DirectCast(s.Balloons, Balloons).Keep(PointOf(bt("Position")), IntentOf(bt("Attach"), s, placed), CStr(bt("Value")))
            Next
        End Sub

        Private Function Num(x As Double) As String
            Return x.ToString("0.######", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' PDF lists the drawing's sheets and views; DXF its layers and the shown views' curves (lines, circles, arcs) and dimensions; STEP names the model. Each is plain text.
        Friend Sub Translate(doc As Document, format As String, fileName As String, options As NameValueMap)
            Dim lines As New List(Of String)
            Dim drawing = TryCast(doc, DrawingDocument)
            Select Case format
                Case "pdf"
                    ' Every line written is a PDF comment, so the file has no pages; Inventor's
                    ' PDF translator draws the sheets themselves.
                    lines.Add("%PDF-1.4")
                    lines.Add("% " & doc.FullFileName)
                    If drawing IsNot Nothing Then
                        For Each s As Sheet In drawing.Sheets
                            lines.Add("% sheet " & s.Name & " " & s.Width & " x " & s.Height)
                            For Each v As DrawingView In s.DrawingViews
                                If Not v.Suppressed Then lines.Add("%   view " & v.Name)
                            Next
                        Next
                    End If
                    lines.Add("%%EOF")
                Case "dxf"
                    ' Layer 0, then the drawing's layers (their names, as its styles hold them).
                    Dim layers As New List(Of String) From {"0"}
                    If drawing IsNot Nothing Then layers.AddRange(drawing.StylesManager.Layers.Cast(Of Layer)().Select(Function(x) x.Name))
                    ' Only a header, a layer table and plain entities are written; Inventor's DXF
                    ' translator also writes each sheet's border and title block, which this stub
                    ' leaves out.
                    lines.AddRange({"0", "SECTION", "2", "HEADER", "0", "ENDSEC", "0", "SECTION", "2", "TABLES", "0", "TABLE", "2", "LAYER", "70", CStr(layers.Count)})
                    For Each l In layers
                        lines.AddRange({"0", "LAYER", "2", l, "70", "0"})
                    Next
                    lines.AddRange({"0", "ENDTAB", "0", "ENDSEC", "0", "SECTION", "2", "ENTITIES"})
                    ' The export ini's ALL SHEETS=Yes writes every sheet's views, else the active sheet's; its SCALING=1:1 writes each sheet
                    ' at model size, scaled as a whole by its first written base view's scale undone (its views keep their places), else in sheet mm.
                    Dim ini = If(CStr(options?.Value("Export_Acad_IniFile")), "")
                    Dim says = Function(entry As String) ini <> "" AndAlso File.Exists(ini) AndAlso
                        File.ReadAllLines(ini).Any(Function(l) l.Replace(" ", "").Equals(entry, StringComparison.OrdinalIgnoreCase))
                    Dim allSheets = says("ALLSHEETS=Yes"), modelSize = says("SCALING=1:1")
                    ' Each shown view's curves on the visible-edge layer, each dimension's text on the dimension layer, in mm (an angle in degrees).
                    Dim sheetScale = 1.0
                    Dim Mm = Function(x As Double) Num(x * 10 / sheetScale)
                    If drawing IsNot Nothing Then
                        Dim defaults = drawing.StylesManager.ActiveStandardStyle.ActiveObjectDefaults
                        Dim onLayer = Function(l As Layer) If(l?.Name, "0")
                        For Each s As Sheet In If(allSheets, drawing.Sheets.Cast(Of Sheet)(), {drawing.ActiveSheet})
                            Dim base = s.DrawingViews.Cast(Of DrawingView)().FirstOrDefault(Function(v) v.ParentView Is Nothing AndAlso Not v.Suppressed)
                            sheetScale = If(modelSize AndAlso base IsNot Nothing, base.Scale, 1.0)
                            For Each v As DrawingView In s.DrawingViews
                                If v.Suppressed Then Continue For
                                lines.AddRange({"999", v.Name})
                                For Each c As DrawingCurve In v.Curves()
                                    If CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d Then
                                        lines.AddRange({"0", "CIRCLE", "8", onLayer(defaults.VisibleEdgeLayer), "10", Mm(c.CenterPoint.X), "20", Mm(c.CenterPoint.Y), "40", Mm(CDbl(c.GetValue("Radius")))})
                                    ElseIf CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircularArcCurve2d Then
                                        ' An arc: counter-clockwise from its start to its end, the angles in degrees.
                                        Dim angle = Function(p As Point2d) Num(Math.Atan2(p.Y - c.CenterPoint.Y, p.X - c.CenterPoint.X) * 180 / Math.PI)
                                        lines.AddRange({"0", "ARC", "8", onLayer(defaults.VisibleEdgeLayer), "10", Mm(c.CenterPoint.X), "20", Mm(c.CenterPoint.Y), "40", Mm(CDbl(c.GetValue("Radius"))),
                                                        "50", angle(c.StartPoint), "51", angle(c.EndPoint)})
                                    Else
                                        lines.AddRange({"0", "LINE", "8", onLayer(defaults.VisibleEdgeLayer), "10", Mm(c.StartPoint.X), "20", Mm(c.StartPoint.Y), "11", Mm(c.EndPoint.X), "21", Mm(c.EndPoint.Y)})
                                    End If
                                Next
                            Next
                            For Each d As StubObject In DirectCast(s.DrawingDimensions(), DrawingDimensions)
                                Dim at = TryCast(DrawingDimensions.TextAt(d), Point2d)
                                Dim view = TryCast(TryCast(TryCast(If(d.GetValue("IntentOne"), TryCast(d.GetValue("Members"), IEnumerable)?.Cast(Of Object)().FirstOrDefault()), GeometryIntent)?.Geometry, DrawingCurve)?.Parent, DrawingView)
                                If at Is Nothing OrElse (view IsNot Nothing AndAlso view.Suppressed) Then Continue For
                                lines.AddRange({"0", "TEXT", "8", onLayer(defaults.DimensionLayer), "10", Mm(at.X), "20", Mm(at.Y), "1", Num(DrawingDimension.Shown(d))})
                            Next
                        Next
                    End If
                    lines.AddRange({"0", "ENDSEC", "0", "EOF"})
                Case "stp"
                    ' Unlike Inventor's STEP translator, which writes the model's geometry, the
                    ' data section here holds one PRODUCT entity named by the part number and no
                    ' shape.
                    lines.Add("ISO-10303-21;")
                    lines.Add("HEADER;")
                    lines.Add("FILE_DESCRIPTION(('" & TypeName(doc) & "'),'2;1');")
                    lines.Add("FILE_NAME('" & fileName & "',")
                    lines.Add("'" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss") & "',(''),(''),'','','');")
                    lines.Add("FILE_SCHEMA(('AUTOMOTIVE_DESIGN'));")
                    lines.Add("ENDSEC;")
                    lines.Add("DATA;")
                    lines.Add("#1=PRODUCT('" & CStr(doc.PropertySets("Design Tracking Properties")("Part Number").Value) & "','','',());")
                    lines.Add("ENDSEC;")
                    lines.Add("END-ISO-10303-21;")
                Case Else
                    Throw New ArgumentException("Unknown format " & format)
            End Select
            File.WriteAllLines(fileName, lines)
        End Sub
    End Module
End Namespace
