Imports EVTAVO
Imports Inventor

''' <summary>
''' ROBO DRAW of a part: the dimension helpers WymiarowanieWidokow calls, on parts made with the stand-in's
''' features and drawings made through its drawing API.
''' </summary>
Public Class DrawingDimsTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-dims-")
    End Sub

    ' WymiarujZwyklaCzesc's auxiliary-view step: a wall 10 x 1 x 6 cm with two holes drilled through its
    ' front; the user adds an auxiliary view below the top view, square to its front edge. The holes are
    ' seen as circles there: a horizontal and a vertical ordinate set from the view's lowest left point
    ' through each hole's centre.
    <Fact>
    Public Sub AuxiliaryView_HolesGetOrdinateSetsFromTheViewsCorner()
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        Dim def = part.ComponentDefinition
        Dim box = _app.TransientGeometry.CreateBox()
        box.Extend(New Point(0, 0, 0)) : box.Extend(New Point(10, 1, 6))
        StandInParts.Import(part, _app.TransientBRep.CreateSolidBlock(box))
        Dim front = CType(def.SurfaceBodies(1).Faces, IEnumerable).Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso f.Geometry.Normal.Y < -0.5)
        Dim sketch As PlanarSketch = def.Sketches.Add(front)
        Dim pts As New ObjectCollection()
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(New Point(2, 0, 2))))
        pts.Add(sketch.SketchPoints.Add(sketch.ModelToSketchSpace(New Point(5, 0, 4))))
        def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, 0.66, PartFeatureExtentDirectionEnum.kPositiveExtentDirection)
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim sheet = drawing.Sheets(1)
        Dim top = sheet.DrawingViews.AddBaseView(part, New Point2d(15, 20), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        Dim edge = top.DrawingCurves().Cast(Of DrawingCurve)().Where(Function(c) c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d AndAlso c.StartPoint.Y = c.EndPoint.Y).OrderBy(Function(c) c.StartPoint.Y).First()
        sheet.DrawingViews.AddAuxiliaryView(top, edge, New Point2d(15, 10), DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle, "1:1", True, "AUX 1")

        RoboAuxHoleDimensionHelper.WymiarujIOpiszRzutyPomocnicze(_app, sheet, 1.0, _app.TransientGeometry, Nothing)

        Dim sets = CType(sheet.DrawingDimensions, DrawingDimensions).OrdinateDimensionSets.Cast(Of OrdinateDimensionSet)().ToList()
        Assert.Equal({DimensionTypeEnum.kHorizontalDimensionType, DimensionTypeEnum.kVerticalDimensionType}, sets.Select(Function(o) CType(o.GetValue("DimensionType"), DimensionTypeEnum)).ToArray())
        Dim points = Function(o As OrdinateDimensionSet) CType(o.GetValue("Members"), IEnumerable).Cast(Of GeometryIntent)().Select(Function(i) CType(i.PointOnSheet, Point2d))
        ' The view's centre (15, 10) is the wall's (5, 3) in x and z.
        Assert.Equal({10.0, 12.0, 15.0}, points(sets(0)).Select(Function(p) Math.Round(p.X, 6)).ToArray())
        Assert.Equal({7.0, 9.0, 11.0}, points(sets(1)).Select(Function(p) Math.Round(p.Y, 6)).ToArray())
    End Sub

End Class


''' <summary>
''' MASS DRAW: its mini toolbar closes when another view is activated.
''' </summary>
Public Class MassDrawChoiceTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-dims-")
    End Sub

    <Fact>
    Public Sub ClosingTheToolbarRaisesOnMiniToolbarClosedOnce()
        Dim asm = _app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        asm.Activate()
        Dim rule As New ThisRule_MassDraw(_app, Nothing)
        Dim closed As Integer = 0
        AddHandler rule.OnMiniToolbarClosed, Sub(s, e) closed += 1
        rule.Main()
        Assert.Equal(0, closed)

        ' The user switches to another document's window: the toolbar closes; switching back finds no toolbar.
        _app.Documents.Add(DocumentTypeEnum.kPartDocumentObject).Activate()
        asm.Activate()
        Assert.Equal(1, closed)
    End Sub
End Class
