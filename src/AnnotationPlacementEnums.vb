''' <summary>
''' Option sets for placing and checking annotations: layout engine choice, conflict retry strength,
''' section dimension roles and sides, issue kind and severity, hole coverage and geometry, and
''' obstacle kinds.
''' </summary>
Public Enum RoboContourHoleTagLayoutMode
    Legacy = 0
    NewEngine = 1
    NewEngineWithLegacyFallback = 2
    CompareOnly = 3
End Enum

''' <summary>
''' No member is zero, so a variable left at its default value names no member.
''' </summary>
Public Enum ConflictResolveAttemptMode
    Standard = 1
    Aggressive = 2
End Enum

Public Enum SectionDimensionRole
    ThreadNote = 10
    ThreadDepth = 11
    MainHoleDiameter = 20
    FeatureDiameter = 30
    FeatureDepth = 31
    BlindDepth = 40
    Angle = 50
End Enum

Public Enum SectionPlacementSide
    Auto = 0
    Top = 10
    Bottom = 20
    Left = 30
    Right = 40
End Enum

Public Enum IssueType
    MissingThread
    Misalignment
    Orphan
    Unrecognized
    Collision
    Ok
End Enum

Public Enum IssueSeverity
    ''' <summary>
    ''' The brackets let the keyword Error serve as a member name.
    ''' </summary>
    [Error]
    Warning
    Info
End Enum

Public Enum CoverageState
    Covered
    Free
    PassThrough
    Unknown
End Enum

Public Enum HoleGeometryType
    Drilled
    Counterbore
    Countersink
    Spotface
    Unknown
    Plain
End Enum

Public Enum ManufacturingClass
    _2D
    _3D
End Enum

''' <summary>
''' Values cluster: model geometry at 0, annotation items in the tens, probe candidates from 100.
''' </summary>
Public Enum RoboSectionObstacleKind
    ModelSegment = 0
    AnnotationText = 10
    AnnotationLine = 11
    AnnotationEnvelope = 12
    PlacedAnnotationText = 20
    PlacedAnnotationLine = 21
    ProbeCandidateCurrent = 100
    ProbeCandidateRejected = 101
    ProbeCandidateAccepted = 102
    ProbeCandidateFinal = 103
End Enum
