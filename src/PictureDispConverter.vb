Imports stdole

''' <summary>
''' Turns the icons and bitmaps of My.Resources into the IPictureDisp that Inventor's
''' ButtonDefinition takes (AxHostConverter goes the other way).
''' </summary>
<System.ComponentModel.DesignerCategory("")>
Public Class PictureDispConverter : Inherits AxHost

    Private Sub New()
        MyBase.New("00000000-0000-0000-0000-000000000000")
    End Sub

    Public Shared Function ToIPictureDisp(image As Object) As IPictureDisp
        If image Is Nothing Then Return Nothing

        ' An Icon goes through a Bitmap, because GetIPictureDispFromPicture takes an Image.
        Dim icon = TryCast(image, Icon)
        If icon IsNot Nothing Then image = icon.ToBitmap()

        Return CType(GetIPictureDispFromPicture(CType(image, Image)), IPictureDisp)
    End Function

End Class
