' Stand-in for Autodesk Inventor's API: what is made on a sheet's curves, plainly: geometry intents
' (the curve's own points), dimensions that measure between them in model units, ordinate sets, hole
' tables and parts lists placed where asked. Each is kept by its sheet until deleted.
Namespace Inventor

    Partial Public Class Sheet
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name = "CreateGeometryIntent" AndAlso Not HasValue(name) Then Return Intent(args(0), If(args.Length > 1, args(1), Nothing))
            Return MyBase.Invoke(name, args)
        End Function

        ' An intent on a drawing curve: the point the intent names, or the point given.
        Private Shared Function Intent(geometry As Object, where As Object) As GeometryIntent
            Dim c = TryCast(geometry, DrawingCurve)
            Dim p As Point2d = Nothing
            If TypeOf where Is Point2d Then
                p = DirectCast(where, Point2d).Copy()
            ElseIf c IsNot Nothing AndAlso where IsNot Nothing AndAlso TypeOf where IsNot GeometryIntent Then
                Dim r = CDbl(If(c.GetValue("Radius"), 0.0)), ctr = c.CenterPoint
                Dim round = c.ProjectedCurveType IsNot Nothing AndAlso CType(c.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d
                Select Case CType(where, PointIntentEnum)
                    Case PointIntentEnum.kStartPointIntent : p = c.StartPoint
                    Case PointIntentEnum.kEndPointIntent : p = c.EndPoint
                    Case PointIntentEnum.kMidPointIntent : p = c.MidPoint
                    Case PointIntentEnum.kCenterPointIntent : p = ctr
                    Case Else
                        If Not round Then Throw New ArgumentException("The curve has no such point.")
                        Select Case CType(where, PointIntentEnum)
                            Case PointIntentEnum.kCircularLeftPointIntent : p = New Point2d(ctr.X - r, ctr.Y)
                            Case PointIntentEnum.kCircularRightPointIntent : p = New Point2d(ctr.X + r, ctr.Y)
                            Case PointIntentEnum.kCircularTopPointIntent : p = New Point2d(ctr.X, ctr.Y + r)
                            Case Else : p = New Point2d(ctr.X, ctr.Y - r)
                        End Select
                End Select
                If p Is Nothing Then Throw New ArgumentException("The curve has no such point.")
            End If
            If c IsNot Nothing AndAlso c.Evaluator2D Is Nothing Then c.Evaluator2D = New Curve2dEvaluator() With {.Curve = c}
            Return New GeometryIntent() With {.Geometry = geometry, .Intent = where, .PointOnSheet = p}
        End Function
    End Class

    ' A parameter on a drawing curve exists only for a point on it.
    Partial Public Class Curve2dEvaluator
        Friend Curve As DrawingCurve

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "GetParamAtPoint" OrElse Curve Is Nothing OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim pts = DirectCast(args(0), Double())
            Dim p As New Point2d(pts(0), pts(1)), a = Curve.StartPoint, b = Curve.EndPoint, off As Double
            If CType(Curve.ProjectedCurveType, Curve2dTypeEnum) = Curve2dTypeEnum.kCircleCurve2d Then
                off = Math.Abs(p.DistanceTo(Curve.CenterPoint) - CDbl(Curve.GetValue("Radius")))
            Else
                Dim dx = b.X - a.X, dy = b.Y - a.Y, t = Math.Max(0, Math.Min(1, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (dx * dx + dy * dy)))
                off = p.DistanceTo(New Point2d(a.X + t * dx, a.Y + t * dy))
            End If
            If off > 0.000001 Then Throw New ArgumentException("The point is not on the curve.")
            Return Nothing
        End Function
    End Class

    ' All dimensions of a sheet; the general ones are also in GeneralDimensions.
    Public Class DrawingDimensions
        Inherits StubCollection
        Public ReadOnly Property GeneralDimensions As New GeneralDimensions(Me)
        Public ReadOnly Property OrdinateDimensionSets As New OrdinateDimensionSets(Me)
    End Class

    Public Class GeneralDimensions
        Inherits StubCollection
        Friend ReadOnly Owner As DrawingDimensions

        Friend Sub New(owner As DrawingDimensions)
            Me.Owner = owner
        End Sub

        Private Function Keep(d As DrawingDimension, textOrigin As Point2d, intentOne As Object, intentTwo As Object, type As Object) As DrawingDimension
            d.SetValue("Position", textOrigin?.Copy())
            d.SetValue("IntentOne", intentOne) : d.SetValue("Intent", intentOne) : d.SetValue("IntentTwo", intentTwo)
            d.SetValue("DimensionType", type)
            d.SetValue("ModelValue", Measure(intentOne, intentTwo, type))
            d.Owners = {Me, Owner}
            AddItem(d) : Owner.AddItem(d)
            Return d
        End Function

        ' The distance the dimension shows, in model cm: between the two intents' points (along x or y
        ' for a horizontal or vertical one), or the length of the one curve.
        Private Shared Function Measure(one As Object, two As Object, type As Object) As Double
            Dim i1 = TryCast(one, GeometryIntent), i2 = TryCast(two, GeometryIntent)
            Dim c = TryCast(i1?.Geometry, DrawingCurve)
            Dim scale = If(TryCast(c?.Parent, DrawingView)?.Scale, 1.0)
            Dim a, b As Point2d
            If i2 IsNot Nothing AndAlso i1.PointOnSheet IsNot Nothing AndAlso i2.PointOnSheet IsNot Nothing Then
                a = i1.PointOnSheet : b = i2.PointOnSheet
            ElseIf c IsNot Nothing Then
                a = c.StartPoint : b = c.EndPoint
            Else
                Return 0
            End If
            If type IsNot Nothing Then
                Select Case CType(type, DimensionTypeEnum)
                    Case DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kHorizontalDim : Return Math.Abs(b.X - a.X) / scale
                    Case DimensionTypeEnum.kVerticalDimensionType, DimensionTypeEnum.kVerticalDim : Return Math.Abs(b.Y - a.Y) / scale
                End Select
            End If
            Return a.DistanceTo(b) / scale
        End Function

        Public Function AddLinear(textOrigin As Point2d, intentOne As Object, Optional intentTwo As Object = Nothing, Optional dimensionType As Object = Nothing,
                                  Optional arrowheadsInside As Object = Nothing, Optional dimensionStyle As Object = Nothing, Optional layer As Object = Nothing) As LinearGeneralDimension
            Return DirectCast(Keep(New LinearGeneralDimension(), textOrigin, intentOne, intentTwo, dimensionType), LinearGeneralDimension)
        End Function

        Public Function AddDiameter(textOrigin As Point2d, intent As Object, Optional arrowheadsInside As Object = Nothing, Optional singleDimensionLine As Object = Nothing,
                                    Optional dimensionStyle As Object = Nothing, Optional layer As Object = Nothing) As DiameterGeneralDimension
            Dim d = Keep(New DiameterGeneralDimension(), textOrigin, intent, Nothing, Nothing)
            Dim c = TryCast(TryCast(intent, GeometryIntent)?.Geometry, DrawingCurve)
            If c IsNot Nothing Then d.SetValue("ModelValue", 2 * CDbl(If(c.GetValue("Radius"), 0.0)) / If(TryCast(c.Parent, DrawingView)?.Scale, 1.0))
            Return DirectCast(d, DiameterGeneralDimension)
        End Function

        Public Function AddRadius(textOrigin As Point2d, intent As Object, Optional arrowheadsInside As Object = Nothing, Optional dimensionStyle As Object = Nothing,
                                  Optional layer As Object = Nothing) As DrawingDimension
            Return Keep(New DrawingDimension(), textOrigin, intent, Nothing, Nothing)
        End Function

        Public Function AddAngular(textOrigin As Point2d, lineOrPointOne As Object, Optional lineOrPointTwo As Object = Nothing, Optional lineOrPointThree As Object = Nothing,
                                   Optional dimensionStyle As Object = Nothing, Optional layer As Object = Nothing) As AngularGeneralDimension
            Return DirectCast(Keep(New AngularGeneralDimension(), textOrigin, lineOrPointOne, lineOrPointTwo, Nothing), AngularGeneralDimension)
        End Function
    End Class

    Public Class OrdinateDimensionSets
        Inherits StubCollection
        Friend ReadOnly Owner As DrawingDimensions

        Friend Sub New(owner As DrawingDimensions)
            Me.Owner = owner
        End Sub

        Public Function Add(intentCollection As Object, placementPoint As Point2d, type As DimensionTypeEnum, Optional dimensionStyle As Object = Nothing,
                            Optional layer As Object = Nothing) As OrdinateDimensionSet
            Dim s As New OrdinateDimensionSet()
            s.SetValue("Members", intentCollection) : s.SetValue("Position", placementPoint?.Copy()) : s.SetValue("DimensionType", type)
            AddItem(s) : Owner.AddItem(s)
            Return s
        End Function
    End Class

    Partial Public Class DrawingDimension
        Friend Owners As StubCollection() = {}

        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name = "Delete" AndAlso Not HasValue(name) Then
                For Each o In Owners
                    o.RemoveItem(Me)
                Next
                Return Nothing
            End If
            Return MyBase.Invoke(name, args)
        End Function
    End Class

    ' Hole tables of a sheet, placed where asked, each on its view (or on the selected holes' view).
    Public Class HoleTables
        Inherits StubCollection

        Public Function Add(parentView As Object, placementPoint As Point2d, Optional holeTableStyle As Object = Nothing, Optional layer As Object = Nothing) As HoleTable
            Dim t As New HoleTable()
            t.ParentView = parentView : t.Position = placementPoint.Copy() : t.SetValue("Style", holeTableStyle) : t.Layer = layer
            t.SetValue("Owner", Me)
            t.HoleTableRows = New HoleTableRows()
            t.RangeBox = New Box2d() With {.MinPoint = placementPoint.Copy(), .MaxPoint = placementPoint.Copy()}
            AddItem(t)
            Return t
        End Function

        Public Function AddSelected(selection As Object, placementPoint As Point2d, Optional holeTableStyle As Object = Nothing, Optional layer As Object = Nothing) As HoleTable
            Dim view As Object = Nothing
            For Each s In DirectCast(selection, IEnumerable)
                Dim c = TryCast(TryCast(s, GeometryIntent)?.Geometry, DrawingCurve)
                If c Is Nothing Then c = TryCast(s, DrawingCurve)
                If c IsNot Nothing Then view = c.Parent : Exit For
            Next
            Dim t = Add(view, placementPoint, holeTableStyle, layer)
            t.SetValue("Selection", selection)
            Return t
        End Function
    End Class

    Partial Public Class HoleTable
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name = "Delete" AndAlso Not HasValue(name) Then TryCast(GetValue("Owner"), StubCollection)?.RemoveItem(Me) : Return Nothing
            Return MyBase.Invoke(name, args)
        End Function
    End Class

    ' A parts list placed where asked, of the view or model given.
    Partial Public Class PartsLists
        Protected Overrides Function Invoke(name As String, args As Object()) As Object
            If name <> "Add" OrElse HasValue(name) Then Return MyBase.Invoke(name, args)
            Dim l As New PartsList()
            Dim p = DirectCast(args(1), Point2d).Copy()
            l.SetValue("ParentView", args(0)) : l.Position = p
            l.RangeBox = New Box2d() With {.MinPoint = p.Copy(), .MaxPoint = p.Copy()}
            AddItem(l)
            Return l
        End Function
    End Class
End Namespace
