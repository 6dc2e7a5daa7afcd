''' <summary>
''' Declares three public classes that have no members or behavior.
''' </summary>
Public Class Colors
End Class
Public Class Controls

End Class
Public Class Themes

End Class
