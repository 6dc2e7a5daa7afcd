' Declares the nested enumerations of the partial class, each backed by Integer with explicit
' values. Every type except RoboJoinPrzelotFitSemantics gives zero to Unknown or None, which is
' what an unassigned field of that type holds.
Option Strict On

Partial Public Class ThisRule_ROBOHOLE

    Private Enum RoboJoinCatalogWindowDecision As Integer
        None = 0
        ExactOrInsideWindow = 1
        NoInsideWindow_ShorterAvailable = 2
        NoInsideWindow_LongerAvailable = 3
        NoInsideWindow_BothSidesAvailable = 4
        NoCandidateFound = 5
    End Enum

    Private Enum RoboJoinFastenerKind As Integer
        Unknown = 0
        Screw = 1
        Dowel = 2
    End Enum

    ''' <summary>
    ''' Public, unlike most of these enums, so it can appear in the signatures of public members of
    ''' the class.
    ''' </summary>
    Public Enum RoboJoinInsertConnectionType As Integer
        Unknown = 0
        ScrewSocket = 1
        ScrewCountersunk = 2
        Dowel = 3
        Nut = 4
        Washer = 5
    End Enum

    ''' <summary>
    ''' Screw and Dowel keep the same numbers as in RoboJoinFastenerKind, but Dowel is 3 in
    ''' RoboJoinInsertConnectionType and 2 here. Casting between these enums by integer value would
    ''' therefore mislabel members.
    ''' </summary>
    Private Enum RoboJoinInsertFastenerKind As Integer
        Unknown = 0
        Screw = 1
        Dowel = 2
        Nut = 3
        Washer = 4
    End Enum

    ''' <summary>
    ''' With no Unknown member, an unassigned field of this type reads as FloatingPin.
    ''' </summary>
    Private Enum RoboJoinPrzelotFitSemantics As Integer
        FloatingPin = 0
        ClampMounting = 1
    End Enum

    Private Enum RoboJoinTargetHoleIntent As Integer
        Unknown = 0
        ThreadOnTarget = 1
        ClearanceOnTarget = 2
        DowelOnTarget = 3
        FitOnTarget = 4
    End Enum

    Private Enum RoboManualInsertPickStage As Integer
        None = 0
        PlacementEdge = 1
        LengthLimitEdge = 2
    End Enum

    Public Enum RoboProjectionInsertGwintSeatMode As Integer
        Unknown = 0
        Plain = 1
        Countersunk = 2
        Mixed = 3
    End Enum

    ''' <summary>
    ''' Friend, so it is visible anywhere in the assembly, not only inside the class.
    ''' </summary>
    Friend Enum RoboSimplifiedSourceKind As Integer
        Unknown = 0
        PlaneBulk = 1
        RoundHoleCylinder = 2
        SlotLikeCylinderSeed = 3
        KeyLikeCylinderSeed = 4
    End Enum

    Private Enum RoboSlotInsertSeedRole As Integer
        Unknown = 0
        Screw = 1
        Dowel = 2
    End Enum

    Private Enum SketchPointBatchHighlightKind As Integer
        None = 0
        Screws = 1
        Dowels = 2
    End Enum

End Class
