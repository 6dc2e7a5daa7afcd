' Declares a Friend enum of segment dimension kinds, where Unknown is the zero default.
Partial Module LorbetorShaftDimensionHelper

    Friend Enum ShaftSegmentDimensionKind
        Unknown = 0
        Diameter = 1
        Thread = 2
        Flat = 3
        ChordDistance = 4
        Unreliable = 5
    End Enum

End Module
