' Wraps Inventor document saves. Before each save or save-as, it adds a transient attribute set
' named by ApiFlagName to the document, unless that set already exists.
Imports Inventor

Public Class RoboApiSaveHelper
    Public Const ApiFlagName As String = "ROBOAPI"

    Public Shared Sub Save(ByVal doc As Document)
        AddTransientApiFlag(doc)
        doc.Save()
    End Sub

    Public Shared Sub SaveAs(ByVal doc As Document, ByVal fullFileName As String, ByVal saveAsCopy As Boolean)
        AddTransientApiFlag(doc)
        doc.SaveAs(fullFileName, saveAsCopy)
    End Sub

    Private Shared Sub AddTransientApiFlag(ByVal doc As Document)
        ' The name check stops a repeated save from adding the same transient set a second time.
        If Not doc.AttributeSets.NameIsUsed(ApiFlagName) Then
            doc.AttributeSets.AddTransient(ApiFlagName, False)
        End If
    End Sub
End Class
