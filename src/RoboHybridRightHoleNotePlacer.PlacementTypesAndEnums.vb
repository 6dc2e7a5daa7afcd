' Declares the private data holders and enums that the placer's other code shares. A
' FallbackCandidate wraps a VirtualSlot with its score parts, a PlacedBoxInfo carries its own list
' of LeaderSegmentInfo, and an AuxUStackBucket gathers HoleItem objects under one U value.
' HoleStats is a set of per-hole integer counters with an acceptance flag.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Imports Inventor

Partial Friend Class RoboHybridRightHoleNotePlacer

    Partial Private Class NoteGroupInfo
        Public Property GroupKey As String
        Public Property SampleText As String
        Public Property Width As Double
        Public Property Height As Double
        Public Property SampleBox As Box2d
        Public Property AddPointToTextNearEdgeGapX As Double
        Public Property SampleOk As Boolean
        Public Property SampleError As String
    End Class

    Private Class VirtualSlot
        Public Property Label As String
        Public Property Kind As SideViewKind
        Public Property TargetBox As Box2d
        Public Property Anchor As Point2d
        Public Property ColumnIndex As Integer
        Public Property RowIndex As Integer
        Public Property AddPoint As Point2d
        ''' <summary>
        ''' AuxSide is 0 unless a caller sets it.
        ''' </summary>
        Public Property AuxSide As Integer = 0
    End Class

    Private Class LeaderSegmentInfo
        Public Property Label As String
        Public Property Kind As String
        Public Property A As Point2d
        Public Property B As Point2d
    End Class

    Private Class PlacedBoxInfo
        Public Property Label As String
        Public Property Box As Box2d
        ''' <summary>
        ''' LeaderSegments has no initializer, so it is Nothing until a list is assigned.
        ''' </summary>
        Public Property LeaderSegments As List(Of LeaderSegmentInfo)
    End Class

    Private Class FallbackCandidate
        Public Property Slot As VirtualSlot
        ''' <summary>
        ''' Score starts at Double.MaxValue, so a candidate that is never scored compares above any
        ''' finite score. For example, when lower is better, a candidate scored 12.5 ranks ahead of
        ''' it.
        ''' </summary>
        Public Property Score As Double = Double.MaxValue
        Public Property SidePenalty As Double
        Public Property TextScore As Double
        Public Property LeaderScore As Double
        Public Property SlotPenalty As Double
        Public Property Reason As String
    End Class

    Private Class HoleStats
        Public Property VirtualSlotsBuilt As Integer
        Public Property VirtualRejectedByView As Integer
        Public Property VirtualRejectedByCollision As Integer
        Public Property VirtualRejectedByLocal As Integer
        Public Property RealSlotsTried As Integer
        Public Property RealFitIterations As Integer
        Public Property RealRejectedByFit As Integer
        Public Property RealRejectedBySide As Integer
        Public Property RealRejectedByCollision As Integer
        Public Property RealRejectedByLeader As Integer
        Public Property Accepted As Boolean
    End Class

    Private Class AuxUStackBucket
        Public Property RepresentativeU As Double
        ''' <summary>
        ''' The list is created with each bucket and the property can't be reassigned, but items can
        ''' still be added or removed.
        ''' </summary>
        Public ReadOnly Property Items As New List(Of HoleItem)
    End Class

    Private Enum AuxSheetPolicy
        ''' <summary>
        ''' Unknown = 0 is the value an unset AuxSheetPolicy holds.
        ''' </summary>
        Unknown = 0
        SheetTopLike = 1
        SheetBottomLike = 2
        SheetLeftLike = 3
        SheetRightLike = 4
    End Enum

    Friend Enum LogLevelEnum
        ''' <summary>
        ''' Values rise with verbosity, so levels can be compared numerically.
        ''' </summary>
        Summary = 0
        Detail = 1
        Trace = 2
    End Enum

    Private Enum SideViewKind
        ''' <summary>
        ''' Unknown = 0 is the default, so VirtualSlot.Kind reads Unknown until it is assigned.
        ''' </summary>
        Unknown = 0
        RightView = 1
        LeftView = 2
        TopView = 3
        BottomView = 4
        AuxView = 5
    End Enum

End Class
