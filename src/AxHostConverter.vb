' Wraps AxHost so that its protected GetPictureFromIPicture can convert a COM IPictureDisp into an
' Image.
Imports stdole

<System.ComponentModel.DesignerCategory("")>
Public Class AxHostConverter : Inherits AxHost

    Public Sub New()
        MyBase.New("00000000-0000-0000-0000-000000000000")
    End Sub

    Public Function GetImageFromIPictureDisp(ByVal IPDisp As IPictureDisp) As Image
        GetImageFromIPictureDisp = GetPictureFromIPicture(IPDisp)
    End Function


End Class
