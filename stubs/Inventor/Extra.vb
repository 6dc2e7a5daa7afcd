' Stand-in for Autodesk Inventor's API: the geometry proxies an occurrence makes of its part's edges,
' their vertices, faces and sketch points (ROBO INSERT re-proxies the pattern's edge into each copy, ROBO HOLE and the
' inspector its faces, ROBO HOLE's sketch method picks sketch points) and coplanar planes, written from the add-in's calls.
Namespace Inventor

    Partial Public Class ComponentOccurrence
        Private ReadOnly _proxies As New Dictionary(Of Object, Object)

        ' The proxy comes back through result: an edge, face or sketch point of the part gets its proxy in this
        ' occurrence, its geometry placed by the occurrence's transformation (one proxy per entity,
        ' so a face's edges and an edge's faces and vertices are proxies too; a sketch point keeps its place in its
        ' sketch); anything else leaves result as it was.
        Public Overridable Sub CreateGeometryProxy(geometry As Object, ByRef result As Object)
            If (TypeOf geometry Is Edge AndAlso Not TypeOf geometry Is EdgeProxy) OrElse (TypeOf geometry Is Face AndAlso Not TypeOf geometry Is FaceProxy) OrElse
               (TypeOf geometry Is SketchPoint AndAlso Not TypeOf geometry Is SketchPointProxy) Then
                result = ProxyOf(geometry)
            End If
        End Sub

        Private Function ProxyOf(native As Object) As Object
            Dim found As Object = Nothing
            If _proxies.TryGetValue(native, found) Then Return found
            If TypeOf native Is Edge Then
                Dim e = DirectCast(native, Edge)
                Dim proxy As New EdgeProxy() With {.ContainingOccurrence = Me, .NativeObject = e, .Geometry = Placed(e.Geometry)}
                _proxies(native) = proxy
                proxy.SetValue("GeometryType", e.GeometryType)
                proxy.TransientKey = e.TransientKey
                proxy.SetValue("Faces", New Faces(If(e.Faces, New Faces()).Cast(Of Object)().Select(Function(f) ProxyOf(f)).ToList()))
                If e.StartVertex IsNot Nothing Then proxy.StartVertex = ProxyOf(e.StartVertex)
                If e.StopVertex IsNot Nothing Then proxy.StopVertex = ProxyOf(e.StopVertex)
                Return proxy
            End If
            If TypeOf native Is Vertex Then
                Dim vp As New VertexProxy() With {.Point = Placed(DirectCast(native, Vertex).Point)}
                _proxies(native) = vp
                Return vp
            End If
            If TypeOf native Is SketchPoint Then
                Dim sp = DirectCast(native, SketchPoint)
                Dim spp As New SketchPointProxy() With {.ContainingOccurrence = Me, .NativeObject = sp, .Geometry = sp.Geometry, .Parent = sp.Parent}
                _proxies(native) = spp
                Return spp
            End If
            If TypeOf native Is SurfaceBody Then
                ' The body seen in the assembly: its pieces placed by the transformation.
                Dim body = DirectCast(native, SurfaceBody).CopyBody()
                body.MoveBy(Transformation)
                _proxies(native) = body
                Return body
            End If
            Dim face = DirectCast(native, Face)
            Dim fp As New FaceProxy() With {.ContainingOccurrence = Me, .NativeObject = face, .Geometry = Placed(face.Geometry),
                .SurfaceBody = If(TypeOf face.SurfaceBody Is SurfaceBody, ProxyOf(face.SurfaceBody), face.SurfaceBody), .CreatedByFeature = face.CreatedByFeature, .InternalName = face.InternalName,
                .TransientKey = face.TransientKey, .PointOnFace = Placed(face.PointOnFace)}
            _proxies(native) = fp
            fp.SetValue("SurfaceType", face.SurfaceType)
            Dim edges = TryCast(face.GetValue("Edges"), IEnumerable)
            If edges IsNot Nothing Then fp.SetValue("Edges", New Edges(edges.Cast(Of Object)().Select(Function(x) ProxyOf(x)).ToList()))
            Return fp
        End Function

        ' A copy of a point, plane, cylinder, circle or line moved by the transformation.
        Private Function Placed(g As Object) As Object
            Dim m = Transformation
            Dim pt = Function(p As Object) As Point
                         Dim q = New Point(Xyz(p)(0), Xyz(p)(1), Xyz(p)(2))
                         q.TransformBy(m)
                         Return q
                     End Function
            Dim dir = Function(v As Object) As UnitVector
                          Dim u = New UnitVector(Xyz(v)(0), Xyz(v)(1), Xyz(v)(2))
                          u.TransformBy(m)
                          Return u
                      End Function
            If TypeOf g Is Point Then Return pt(g)
            If TypeOf g Is Plane Then
                Dim pl = DirectCast(g, Plane)
                Return New Plane() With {.RootPoint = pt(pl.RootPoint), .Normal = dir(pl.Normal)}
            End If
            If TypeOf g Is Cylinder Then
                Dim c = DirectCast(g, Cylinder)
                Return New Cylinder() With {.BasePoint = pt(c.BasePoint), .AxisVector = dir(c.AxisVector), .Radius = c.Radius}
            End If
            If TypeOf g Is Circle Then
                Dim c = DirectCast(g, Circle)
                Return New Circle() With {.Center = pt(c.Center), .Normal = dir(c.Normal), .Radius = c.Radius}
            End If
            If TypeOf g Is LineSegment Then
                Dim l = DirectCast(g, LineSegment)
                Return New LineSegment() With {.StartPoint = pt(l.StartPoint), .EndPoint = pt(l.EndPoint), .Direction = dir(l.Direction)}
            End If
            Return g
        End Function
    End Class

    Partial Public Class SketchPointProxy
        Public Property ContainingOccurrence As ComponentOccurrence
        Public Property NativeObject As SketchPoint
    End Class

    ' A face proxy's Edges are its face's edges as they are now (a hole cut after the proxy was made adds its rim),
    ' each as a proxy in its occurrence.
    Partial Public Class FaceProxy
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            Dim native = TryCast(NativeObject, Face), occ = TryCast(ContainingOccurrence, ComponentOccurrence)
            Dim now = If(native Is Nothing, Nothing, TryCast(native.GetValue("Edges"), IEnumerable))
            If name = "Edges" AndAlso now IsNot Nothing AndAlso occ IsNot Nothing Then
                SetValue("Edges", New Edges(now.Cast(Of Object)().Select(Function(e)
                                                                             Dim proxy As Object = Nothing
                                                                             occ.CreateGeometryProxy(e, proxy)
                                                                             Return proxy
                                                                         End Function).ToList()))
            End If
            Return MyBase.Invoke(name, args)
        End Function
    End Class

    Partial Public Class Plane
        ' The same plane, whichever way its normal points: parallel normals and the other's root
        ' point on this plane, within the tolerance (cm).
        Public Function IsCoplanarTo(other As Plane, Optional tolerance As Double = 0.00001) As Boolean
            Dim n = Xyz(Normal)
            If Not IsParallel(n, Xyz(other.Normal), tolerance) Then Return False
            Return Math.Abs(Dot(Sub3(Xyz(other.RootPoint), Xyz(RootPoint)), Unit(n))) <= tolerance
        End Function
    End Class

    ' A document's browser panes; the active one is the pane the user sees.
    Partial Public Class BrowserPanes
        Inherits StubCollection
        Public Property ActivePane As BrowserPane
    End Class

End Namespace
