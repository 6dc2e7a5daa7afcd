Imports Inventor

''' <summary>
''' ROBO SAVE: aktualizacja danych i zapis aktywnego rysunku przez RoboSaver.
''' </summary>
Public NotInheritable Class RoboSaveManager
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Aktywny dokument musi być rysunkiem. Rysunek złożenia dostaje ZaktualizujDaneASSY, każdy inny
    ''' ZaktualizujDaneIZapiszRysunek. Gdy inny zapis trwa albo zapis jest zablokowany (RoboSaveGuard),
    ''' nic nie jest zapisywane, a wynik jest nieważny.
    ''' </summary>
    Public Shared Function ExecuteSave(app As Inventor.Application, cfg As SaveConfig) As RoboSaver.WynikAktualizacji
        If Not RoboSaveGuard.TryEnter() Then Return New RoboSaver.WynikAktualizacji With {.IsValid = False}
        Try
            Dim doc As DrawingDocument = CType(app.ActiveDocument, DrawingDocument)
            Dim saver As New RoboSaver(app, cfg)
            Dim modelDoc As Document = saver.PobierzModelZArkusza(doc.Sheets(1))
            If modelDoc IsNot Nothing AndAlso modelDoc.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                Return saver.ZaktualizujDaneASSY(doc)
            End If
            Return saver.ZaktualizujDaneIZapiszRysunek(doc)
        Finally
            RoboSaveGuard.ExitGuard()
        End Try
    End Function

    ''' <summary>
    ''' Sprawdza tylko, czy model aktywnego dokumentu (albo model pierwszego arkusza aktywnego rysunku)
    ''' ma pozycję w BOM.xls. Nic nie zapisuje.
    ''' </summary>
    Public Shared Function CheckBomOnly(app As Inventor.Application, cfg As SaveConfig) As RoboSaver.WynikAktualizacji
        Dim saver As New RoboSaver(app, cfg)
        Dim modelDoc As Document = app.ActiveDocument
        If modelDoc.DocumentType = DocumentTypeEnum.kDrawingDocumentObject Then
            modelDoc = saver.PobierzModelZArkusza(CType(modelDoc, DrawingDocument).Sheets(1))
        End If
        Return saver.SprawdzObecnoscWBOM(modelDoc)
    End Function

    Public Shared Sub SaveOnly(doc As Document)
        RoboApiSaveHelper.Save(doc)
    End Sub
End Class
