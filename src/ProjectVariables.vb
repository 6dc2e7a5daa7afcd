''' <summary>
''' Option sets for the hole and fastener tools: hole mode and pattern, head type, fastener family,
''' execution mode, dowel sides, join hole and connection kinds, sides, and manual insert settings.
''' Enums starting at 1 leave 0 unnamed, so an unset variable matches no member; those with Unknown
''' or None at 0 default to that member.
''' </summary>
Public Enum RoboHoleMode
    Otwor = 1
    Fasolka = 2
    Wzorce = 3
    JoinMode = 4
    Insert = 5
End Enum

Public Enum RoboHolePattern
    Wzor1 = 1
    Wzor2 = 2
    Wzor3 = 3
    FromSketch = 4
End Enum

Public Enum RoboHoleHeadType
    BRAK = 0
    IMBUS = 1
    STOZEK = 2
End Enum

Public Enum RoboHoleFastenerFamily
    Gwint = 1
    PodSrube = 2
End Enum

Public Enum RoboHoleFastHoleExecutionMode
    Unknown = 0
    Thread = 1
    Clearance = 2
End Enum

Public Enum RoboHoleDowelMode
    LongSides = 1
    ShortSides = 2
    AllSides = 3
End Enum

Public Enum RoboJoinHoleKind
    Unknown = 0
    Clearance = 1
    Thread = 2
    Dowel = 3
End Enum

Public Enum RoboJoinHoleGeometryFlavor
    Unknown = 0
    DefaultGeometry = 1
    FittedPlainHole = 2
    ThreadWithFittedCounterbore = 3
End Enum

Public Enum RoboJoinConnectionKind
    Unknown = 0
    Gwint = 1
    PodSrube = 2
    GwintFit = 3
    ''' <summary>
    ''' Fit kinds pair with base kinds (1 with 3, 2 with 4, 6 with 7) rather than sitting in one
    ''' range.
    ''' </summary>
    PodSrubeFit = 4
    Wkret = 5
    Przelot = 6
    PrzelotFit = 7
End Enum

Public Enum RoboJoinLogicalSide
    Unknown = 0
    SideA = 1
    SideB = 2
End Enum

Public Enum RoboJoinHeadSide
    StartSide = 0
    TargetSide = 1
End Enum

Public Enum RoboManualInsertMode
    AutoScrews = 1
    Washers = 2
    Nuts = 3
    ThreadInserts = 4
    FittedScrews = 5
    Manual = 6
End Enum

Public Enum RoboManualInsertLengthMode
    None = 0
    SessionWide = 1
    PerMount = 2
End Enum

Public Enum RoboManualFastenerRole
    Unknown = 0
    StandardScrew = 1
    CountersunkScrew = 2
    Dowel = 3
    Washer = 4
    Nut = 5
    ThreadInsert = 6
End Enum
