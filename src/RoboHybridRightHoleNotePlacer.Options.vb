' Holds the tunable settings for a note placer as one object of read/write properties whose
' defaults are all set when the object is built. Callers construct an Options instance, may
' overwrite any property afterwards, and then hand the instance around. The defaults cover logging
' and debug drawing, offsets and distances, search counts and step factors, fit tolerances, and
' fallback weights. The class keeps no other state and has no other behaviour.
Imports System
Imports Inventor
Imports Microsoft.Win32
Imports System.Diagnostics
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Inventor.NameValueMap
Imports Inventor.NameValueSet
Imports System.Resources

Partial Friend Class RoboHybridRightHoleNotePlacer
    Partial Friend Class Options

        ''' <summary>
        ''' Gives every property declared in this file a starting value, so a fresh instance never
        ''' falls back to the Visual Basic defaults of zero or False for them.
        ''' </summary>
        Public Sub New()
            ' Text logging starts on at the Trace level of LogLevelEnum, so a new instance logs at
            ' that level until a caller lowers it.
            EnableTextLog = True
            LogLevel = LogLevelEnum.Trace
            ' Visual debugging starts on, and three of the four box kinds are drawn; only virtual
            ' accepted boxes are left out.
            EnableVisualDebug = True
            DrawVirtualRejectedBoxes = True
            DrawVirtualAcceptedBoxes = False
            DrawRealRejectedBoxes = True
            DrawRealAcceptedBoxes = True
            ' Leader collision checks start off, so they run only if a caller sets this to True.
            CheckLeaderCollisions = False
            ' The R suffix types each literal as Double to match the Double properties, and 0.0R
            ' is a Double zero as well.
            ViewClearanceCm = 0.03R
            SideOffsetCm = 0.175R
            LeaderAngleDeg = 45.0R
            LeaderThicknessCm = 0.03R
            ' Count settings are Integer literals, unlike the Double distances and factors around
            ' them.
            SideRowsEachDirection = 4
            SideHorizontalAttemptsPerRow = 4
            SideHorizontalStepFactor = 0.5R
            SideRowStepFactor = 1.0R
            SideRowGapCm = 0.1R
            SideRowStepMinCm = 0.0R
            SideMaxColumns = 8
            SideColumnStepMinCm = 0.75R
            TopBottomRowsEachSide = 3
            TopBottomRowGapCm = 0.1R
            TopBottomHorizontalAttemptsPerRow = 6
            TopBottomHorizontalStepFactor = 0.5R
            TopBottomRowStepFactor = 1.0R
            TopBottomMinRowStepCm = 0.0R
            TopBottomOffsetCm = 0.175R
            TopBottomSameXToleranceCm = 0.5R
            DefaultTextWidthCm = 1.2R
            DefaultTextHeightCm = 0.45R
            VirtualBoxPaddingCm = 0.03R
            LocalBoxPaddingCm = 0.03R
            MaxVirtualSlotsPerHole = 80
            ' By default one real creation attempt is made per slot, and the jitter step is zero.
            RealCreateAttemptsPerSlot = 1
            RetryOnlyWrongSideRealRejects = True
            RealCreateJitterStepCm = 0.0R
            MaxFitIterationsPerSlot = 10
            FitToleranceCm = 0.08R
            FitSideToleranceCm = 0.08R
            FitCenterYToleranceCm = 0.08R
            UseHideValueWorkaround = True
            AddPointOffsetFromTargetMaxX = 0.05R
            ' Forced placement starts on, together with the fallback weights set below it.
            ForcePlaceIfNoCleanSlot = True
            FallbackWrongSidePenalty = 1000.0R
            FallbackTextCollisionWeight = 100.0R
            FallbackLeaderCollisionWeight = 50.0R
            FallbackSlotOrderWeight = 0.01R
            AuxOffsetCm = 0.8R
            AuxRowsEachDirection = 4
            AuxHorizontalAttemptsPerRow = 4
            AuxHorizontalStepFactor = 0.5R
            AuxRowStepFactor = 1.0R
            AuxRowGapCm = 0.1R
            AuxRowStepMinCm = 0.0R
            AuxUseContentExtents = True
            AuxContentPaddingCm = 0.15R
            AuxUseLeaderAngleForBaseU = True
            AuxLeaderUShiftSign = 1
            AuxLeaderAngleMaxUShiftCm = 8.0R
            AuxUseSheetPolicy = True
            AuxSheetPolicyDominanceRatio = 1.0R
            AuxSheetOutwardAttemptsPerRow = 4
            AuxSheetOutwardStepFactor = 0.5R
            AuxSheetRowStepFactor = 1.0R
            AuxSheetRowGapCm = 0.1R
            AuxSheetRowStepMinCm = 0.0R
            AuxUseMainAxisPolicyClassification = True
            AuxMainAxisTopBottomLimitDeg = 30.0R
            AuxPolicyOverride = 0
            RejectBackwardsLeader = True
            ' This default is negative, so any code that reads it gets a value below zero unless a
            ' caller changes it.
            BackwardsLeaderDotTolerance = -0.15R
            AuxTopBottomSplitSameUStacks = True
            AuxTopBottomSameUToleranceCm = 0.5R
        End Sub

        ''' <summary>
        ''' Each property is auto-implemented with a public setter, so a value set after
        ''' construction replaces the constructor default for the rest of the instance's life.
        ''' </summary>
        Public Property EnableTextLog As Boolean
        Public Property LogLevel As LogLevelEnum
        Public Property EnableVisualDebug As Boolean
        Public Property DrawVirtualRejectedBoxes As Boolean
        Public Property DrawVirtualAcceptedBoxes As Boolean
        Public Property DrawRealRejectedBoxes As Boolean
        Public Property DrawRealAcceptedBoxes As Boolean
        Public Property CheckLeaderCollisions As Boolean
        Public Property ViewClearanceCm As Double
        Public Property SideOffsetCm As Double
        Public Property LeaderAngleDeg As Double
        Public Property LeaderThicknessCm As Double
        Public Property SideRowsEachDirection As Integer
        Public Property SideHorizontalAttemptsPerRow As Integer
        Public Property SideHorizontalStepFactor As Double
        Public Property SideRowStepFactor As Double
        Public Property SideRowGapCm As Double
        Public Property SideRowStepMinCm As Double
        Public Property SideMaxColumns As Integer
        Public Property SideColumnStepMinCm As Double
        Public Property TopBottomRowsEachSide As Integer
        Public Property TopBottomRowGapCm As Double
        Public Property TopBottomHorizontalAttemptsPerRow As Integer
        Public Property TopBottomHorizontalStepFactor As Double
        Public Property TopBottomRowStepFactor As Double
        Public Property TopBottomMinRowStepCm As Double
        Public Property TopBottomOffsetCm As Double
        Public Property TopBottomSameXToleranceCm As Double
        Public Property DefaultTextWidthCm As Double
        Public Property DefaultTextHeightCm As Double
        Public Property VirtualBoxPaddingCm As Double
        Public Property LocalBoxPaddingCm As Double
        Public Property MaxVirtualSlotsPerHole As Integer
        Public Property RealCreateAttemptsPerSlot As Integer
        Public Property RetryOnlyWrongSideRealRejects As Boolean
        Public Property RealCreateJitterStepCm As Double
        Public Property MaxFitIterationsPerSlot As Integer
        Public Property FitToleranceCm As Double
        Public Property FitSideToleranceCm As Double
        Public Property FitCenterYToleranceCm As Double
        Public Property UseHideValueWorkaround As Boolean
        Public Property AddPointOffsetFromTargetMaxX As Double
        Public Property ForcePlaceIfNoCleanSlot As Boolean
        ''' <summary>
        ''' The last property declared here, with its default of 1000.0 set in the constructor
        ''' above.
        ''' </summary>
        Public Property FallbackWrongSidePenalty As Double
    End Class
End Class
