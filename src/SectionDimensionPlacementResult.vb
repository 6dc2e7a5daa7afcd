Imports Inventor

''' <summary>
''' Outcome of one RoboSectionDimensionLayoutEngine.TryPlace call. CreatedDimension is Nothing when
''' nothing was placed (missing input, Inventor refused it, or its value did not match).
''' </summary>
Public Class SectionDimensionPlacementResult
    Public Property CreatedDimension As DrawingDimension
End Class
