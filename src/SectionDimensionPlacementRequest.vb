' Carries the inputs for placing one dimension on a section drawing view: sheet and view, layout
' and role, the geometry to attach to, expected values and formatting choices. It holds data only,
' so values left at NaN, Undefined or Auto stay that way until a caller assigns them.
Imports Inventor

Public Class SectionDimensionPlacementRequest
    Public Property Sheet As Inventor.Sheet
    Public Property View As Inventor.DrawingView
    Public Property IsHorizontalSection As Boolean
    Public Property Layout As SectionDimensionLayoutInfo
    Public Property Role As SectionDimensionRole
    Public Property CreateMode As SectionDimensionCreateMode = SectionDimensionCreateMode.Undefined
    Public Property AnchorPoint As Point2d
    ''' <summary>
    ''' NaN marks an offset that was never set; NaN equals nothing, so only Double.IsNaN detects it.
    ''' </summary>
    Public Property OffsetNear As Double = Double.NaN
    Public Property OffsetFar As Double = Double.NaN
    Public Property ShiftAmount As Double = 0.5
    Public Property Curve As Inventor.DrawingCurve
    Public Property BoundaryCurve As Inventor.DrawingCurve
    Public Property BoundaryPoint As Inventor.Point2d
    Public Property CenterLine As Inventor.Centerline
    Public Property Intent1 As Inventor.GeometryIntent
    Public Property Intent2 As Inventor.GeometryIntent
    Public Property DimType As Inventor.DimensionTypeEnum
    ''' <summary>
    ''' Starting at NaN lets an unset expectation be told apart from a real zero.
    ''' </summary>
    Public Property ExpectedValue As Double = Double.NaN
    Public Property ExpectedAngleRad As Double = Double.NaN
    Public Property MaxDepthFrom3D As Double = 0
    Public Property UsePartUnits As Boolean = True
    Public Property FormattedHoleThreadNote As String
    Public Property ApplyManualDiameterPrefix As Boolean = False
    Public Property Tolerance As Inventor.Tolerance
    Public Property Context As String
    Public Property PreferredSide As SectionPlacementSide = SectionPlacementSide.Auto
    Public Property PlacementPolicyTag As String
End Class
