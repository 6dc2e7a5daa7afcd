' Saves the active drawing through the shared save routine, then closes the model behind it and
' finally the drawing itself. The model comes from the first view on the active sheet, so a sheet
' without views stops the rule before any save. The model is captured before the save, and closing
' happens only after every result flag has passed.
Imports Inventor
Imports System.Text.RegularExpressions

Public Class ThisRule_ROBOCLOSEMODEL
    Private ReadOnly _invApp As Application

    Public Sub New(app As Application)
        _invApp = app
    End Sub

    Public Sub Start()
        Dim oDrawDoc As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        If oDrawDoc Is Nothing Then
            MsgBox("Otwarty dokument nie jest rysunkiem.", vbCritical, "ROBO CLOSE MODEL")
            Exit Sub
        End If

        Dim oSheet As Sheet = oDrawDoc.ActiveSheet
        ' The view count is checked on the active sheet only; other sheets are not looked at.
        If oSheet.DrawingViews.Count = 0 Then
            MsgBox("Brak widoków na arkuszu.", vbExclamation)
            Exit Sub
        End If

        ' Pobranie powiązanego modelu
        Dim oModelDoc As Document = CType(oSheet.DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument, Document)

        ' Zapis rysunku
        Dim wynik = RoboSaveProxy.ExecuteSave(_invApp,
                                       _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath,
                                       RoboFolders.DrawingsName,
                                       Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"),
                                       Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))
        ' Nothing is closed unless the drawing was saved.
        If Not wynik.IsValid OrElse wynik.BrakBom OrElse wynik.BrakWBom OrElse wynik.BladZapisu Then
            Exit Sub
        End If

        ' Zamknięcie modelu powiązanego
        If Not oModelDoc Is Nothing Then
            If oModelDoc.Open = True Then
                ' Only the first view's model is closed. Close(True) skips saving it, and a model
                ' that is no longer open is left alone.
                oModelDoc.Close(True)
            End If
        End If

        ' Zamknięcie rysunku
        _invApp.CommandManager.ControlDefinitions.Item("AppFileCloseCmd").Execute()
    End Sub
End Class
