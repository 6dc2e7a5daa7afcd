''' <summary>
''' Holds an Inventor non-parametric base feature and surface body, with a name string for each.
''' </summary>
Public Class RoboAssocCopyCreated
    Public Property BaseFeature As Inventor.NonParametricBaseFeature
    Public Property SurfaceBody As Inventor.SurfaceBody
    'FROM SKETCH 
    Public Property BaseFeatureName As String
    Public Property SurfaceBodyName As String

End Class
