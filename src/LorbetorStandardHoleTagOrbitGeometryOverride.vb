' Plain data holder pairing a hole object with a 2D circle, an optional preferred direction and a
' source string.
Option Strict On

Public Class LorbetorStandardHoleTagOrbitGeometryOverride
    Public Property ReferencedHole As Object
    Public Property Center As Inventor.Point2d
    Public Property Radius As Double
    Public Property HasPreferredDirection As Boolean
    Public Property PreferredDirectionX As Double
    Public Property PreferredDirectionY As Double
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public Property Source As String = ""
End Class
