' Declares the data holders nested in RoboHybridRightHoleNotePlacer: tuning values in Options,
' per-view bounds and axis data in ViewContext, per-hole data in HoleItem, text half-extents in
' AuxProjectedTextInfo and a named rule set in AuxPlacementRules. The only logic here is the two
' size properties derived from half-extents, and no type validates or links its values.
Imports Inventor

Partial Class RoboHybridRightHoleNotePlacer

    Partial Friend Class Options
        ''' <summary>
        ''' None of these Options properties has an initializer, so each starts at 0, 0.0 or False
        ''' until assigned.
        ''' </summary>
        Public Property FallbackTextCollisionWeight As Double
        Public Property FallbackLeaderCollisionWeight As Double
        Public Property FallbackSlotOrderWeight As Double
        Public Property AuxOffsetCm As Double
        Public Property AuxRowsEachDirection As Integer
        Public Property AuxHorizontalAttemptsPerRow As Integer
        Public Property AuxHorizontalStepFactor As Double
        Public Property AuxRowStepFactor As Double
        Public Property AuxRowGapCm As Double
        Public Property AuxRowStepMinCm As Double
        Public Property AuxUseContentExtents As Boolean
        Public Property AuxContentPaddingCm As Double
        Public Property AuxUseLeaderAngleForBaseU As Boolean
        Public Property AuxLeaderUShiftSign As Integer
        Public Property AuxLeaderAngleMaxUShiftCm As Double
        Public Property AuxUseSheetPolicy As Boolean
        Public Property AuxSheetPolicyDominanceRatio As Double
        Public Property AuxSheetOutwardAttemptsPerRow As Integer
        Public Property AuxSheetOutwardStepFactor As Double
        Public Property AuxSheetRowStepFactor As Double
        Public Property AuxSheetRowGapCm As Double
        Public Property AuxSheetRowStepMinCm As Double
        Public Property AuxUseMainAxisPolicyClassification As Boolean
        Public Property AuxMainAxisTopBottomLimitDeg As Double
        Public Property AuxPolicyOverride As Integer
        Public Property RejectBackwardsLeader As Boolean
        Public Property BackwardsLeaderDotTolerance As Double
        Public Property AuxTopBottomSplitSameUStacks As Boolean
        Public Property AuxTopBottomSameUToleranceCm As Double
    End Class


    ''' <summary>
    ''' Width and Height are stored separately from LeftX, RightX, TopY and BottomY, and nothing
    ''' here derives one from the other, so whoever fills the bounds must keep them consistent.
    ''' </summary>
    Private Class ViewContext
        Public Property View As DrawingView
        Public Property Name As String
        Public Property Kind As SideViewKind
        Public Property LeftX As Double
        Public Property RightX As Double
        Public Property TopY As Double
        Public Property BottomY As Double
        Public Property Width As Double
        Public Property Height As Double
        ''' <summary>
        ''' AuxUX/AuxUY and AuxVX/AuxVY are two x/y pairs, and AuxOutX/AuxOutY is a third; they are
        ''' plain stored components that this class never normalizes.
        ''' </summary>
        Public Property AuxUX As Double
        Public Property AuxUY As Double
        Public Property AuxVX As Double
        Public Property AuxVY As Double
        ''' <summary>
        ''' AuxNoteSide starts at 1, while the matching side fields in HoleItem and
        ''' AuxPlacementRules start at 0, so a new ViewContext already holds a nonzero side.
        ''' </summary>
        Public Property AuxNoteSide As Integer = 1
        Public Property AuxMinU As Double
        Public Property AuxMaxU As Double
        Public Property AuxMinV As Double
        Public Property AuxMaxV As Double
        Public Property AuxContentMinX As Double
        Public Property AuxContentMaxX As Double
        Public Property AuxContentMinY As Double
        Public Property AuxContentMaxY As Double
        Public Property AuxOutX As Double
        Public Property AuxOutY As Double
        ''' <summary>
        ''' AuxPolicy stays Unknown until something assigns it.
        ''' </summary>
        Public Property AuxPolicy As AuxSheetPolicy = AuxSheetPolicy.Unknown
    End Class

    Private Class HoleItem

        Public Property Edge As DrawingCurve
        Public Property Center As Point2d
        Public Property GroupKey As String
        Public Property HoleIdsText As String

        ''' <summary>
        ''' These explicit initializers equal the language defaults, so a new HoleItem has every
        ''' priority and side value at 0 and every flag False.
        ''' </summary>
        Public Property RepresentativePriority As Integer = 0
        Public Property PreferredVerticalSide As Integer = 0
        Public Property TopBottomHasVerticalStack As Boolean = False
        Public Property AuxPreferredNoteSide As Integer = 0
        Public Property AuxHasUvStack As Boolean = False
    End Class



    Private Class AuxProjectedTextInfo

        Public Property HalfU As Double
        Public Property HalfV As Double

        ''' <summary>
        ''' SizeU is computed on each read rather than stored, so it always follows HalfU; a HalfU
        ''' of 0.75 gives a SizeU of 1.5.
        ''' </summary>
        Public ReadOnly Property SizeU As Double
            Get
                Return (HalfU * 2.0R)
            End Get
        End Property

        Public ReadOnly Property SizeV As Double
            Get
                Return (HalfV * 2.0R)
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Most property names here match the Aux settings in Options without the Aux prefix, but this
    ''' class holds its own copies, so changing Options does not update an existing instance.
    ''' </summary>
    Private Class AuxPlacementRules
        Public Property Name As String
        Public Property NoteSide As Integer = 0
        Public Property OffsetCm As Double
        Public Property RowsEachDirection As Integer
        Public Property AttemptsPerRow As Integer
        Public Property RowStepFactor As Double
        Public Property RowGapCm As Double
        Public Property RowStepMinCm As Double
        Public Property OutwardStepFactor As Double

        Public Property UseLeaderAngleForBaseU As Boolean
        Public Property LeaderUShiftSign As Integer
        Public Property LeaderAngleMaxUShiftCm As Double
    End Class


End Class
