''' <summary>
''' Ways to create a section dimension, grouped by tens; Undefined is zero, so it is the default.
''' </summary>
Public Enum SectionDimensionCreateMode
    Undefined = 0
    LinearSingleCurve = 10
    DiameterSingleCurve = 11
    LinearPointPair = 12
    LinearTwoIntent = 13
    LinearDiameterCenterline = 20
    LinearDiameterCenterlinePoint = 21
    Angular = 30
    HoleThreadNote = 40
    MinimumLinearSingleCurveRealValue = 50
End Enum
