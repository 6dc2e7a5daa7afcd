' Re-points a picked drawing view at a model file chosen by the user. It then runs the shared save
' routine and lets the user keep or delete the resulting drawing. The steps run in a fixed order:
' drawing check, view pick, file dialog, reference replacement, ExecuteSave, result checks, then
' the keep-or-delete prompt. SilentOperation is on for the whole run, and Finally sets it back to
' False rather than to any earlier value.
Option Strict Off
Option Explicit On

Imports Inventor
Imports System.Text.RegularExpressions

Public Class ThisRule_ROBOCHANGEREFERENCE

    ' === Główna instancja programu Inventor ===
    Private ReadOnly _inventor As Inventor.Application

    Public Sub New(app As Inventor.Application)
        _inventor = app
    End Sub


    Public Sub Main()
        _inventor.SilentOperation = True
        Try
            ' --- blok TRY ---
            Try
                ' Sprawdzenie czy aktywny dokument to rysunek
                Dim oDrawDoc As DrawingDocument = TryCast(_inventor.ActiveDocument, DrawingDocument)
                If oDrawDoc Is Nothing Then
                    MsgBox("Aktywny dokument nie jest rysunkiem.", vbExclamation + vbOKOnly, "Błąd")
                    Exit Sub
                End If

                ' Wybór widoku do zmiany
                Dim oDrawingView As DrawingView = _inventor.CommandManager.Pick(SelectionFilterEnum.kDrawingViewFilter, "WYBIERZ WIDOK")
                If oDrawingView Is Nothing Then Exit Sub

                ' Wybór nowego pliku
                Dim oFileDlg As FileDialog = Nothing
                _inventor.CreateFileDialog(oFileDlg)
                oFileDlg.Filter = "Inventor Files (*.iam;*.ipt)|*.iam;*.ipt|All Files (*.*)|*.*"
                oFileDlg.DialogTitle = "Select a New Model to Replace"
                ' The dialog opens in the active project's workspace folder, the same path that is
                ' later passed to ExecuteSave.
                oFileDlg.InitialDirectory = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
                ' With CancelError off, cancelling returns without throwing.
                ' The empty-name check covers a dialog that returns without a file.
                oFileDlg.CancelError = False
                oFileDlg.ShowOpen()

                If oFileDlg.FileName = "" Then
                    MsgBox("Użytkownik anulował wybór pliku. Operacja przerwana.", vbInformation + vbOKOnly, "Anulowano")
                    Exit Sub
                End If

                Dim sNewPartPath As String = oFileDlg.FileName

                ' Podmiana modelu
                Dim oFileDescriptor As FileDescriptor = oDrawingView.ReferencedDocumentDescriptor.ReferencedFileDescriptor
                ' After this call the view points at the new model. Every later exit, including
                ' the Catch, leaves the view re-pointed; nothing rolls it back.
                oFileDescriptor.ReplaceReference(sNewPartPath)

                ' Wywołanie ROBO_SAVE
                Dim result As RoboSaver.WynikAktualizacji =
                RoboSaveProxy.ExecuteSave(_inventor,
                                          _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath,
                                          RoboFolders.DrawingsName,
                                          Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"),
                                          Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))

                ' The two settings lists passed above have commas turned into semicolons, so
                ' "A,B;C" becomes "A;B;C". Each failed result check ends the rule with its own
                ' message and no keep-or-delete prompt.
                If result.IsValid = False Then
                    MsgBox("Błąd podczas wywołania ROBO_SAVE.ExecuteSave – brak wyniku.", vbExclamation)
                    Exit Sub
                End If

                If result.BladZapisu = True Then
                    MsgBox("Wystąpił błąd zapisu. Operacja przerwana.", vbCritical + vbOKOnly, "Błąd")
                    Exit Sub
                End If

                If result.BrakBom = True Then
                    MsgBox("BRAK PLIKU BOM. Operacja przerwana.", vbCritical + vbOKOnly, "Błąd")
                    Exit Sub
                End If

                If result.BrakWBom = True Then
                    MsgBox("BRAK POZYCJI W BOM. Operacja przerwana.", vbCritical + vbOKOnly, "Błąd")
                    Exit Sub
                End If

                ' Sprawdzenie akcji użytkownika po zapisie
                Dim actDoc As Document = _inventor.ActiveDocument
                ' actDoc is whatever document is active after ExecuteSave, not necessarily the
                ' drawing the rule started in. OK saves it; Cancel closes and deletes it.
                Dim userChoice As MsgBoxResult = MsgBox("Czy nowy rysunek spełnia oczekiwania? Czy usuwamy? Wciśnij Anuluj jeśli chcesz skasować !!", vbQuestion + vbOKCancel, "Wybór użytkownika")

                If userChoice = vbCancel Then ' Użytkownik wybrał "Anuluj"
                    ' --- Tryb ANULUJ ---
                    Dim sFullFileName As String = actDoc.FullFileName ' Pobranie pełnej ścieżki przed zamknięciem
                    ' The path is read before closing, because the document cannot be used once it
                    ' is closed. Clearing Dirty first means Close(False) has no pending changes to
                    ' write or to prompt about.
                    actDoc.Dirty = False             ' Oznaczamy dokument jako niezmieniony
                    actDoc.Close(False)              ' Zamykamy dokument

                    ' Sprawdzenie czy istnieje przed usunięciem
                    If System.IO.File.Exists(sFullFileName) Then
                        System.IO.File.Delete(sFullFileName) ' Bezpieczne usunięcie pliku
                        MsgBox("Rysunek został usunięty.", vbInformation + vbOKOnly, "Usunięto")
                    End If
                Else
                    ' --- Tryb ZAPIS ---
                    RoboSaveProxy.SaveOnly(actDoc)
                End If

            Catch ex As Exception
                ' --- CATCH ---
                MsgBox("Wystąpił błąd: " & ex.Message & vbCrLf & "Widok mógł już zostać przepięty na nowy model.", vbCritical + vbOKOnly, "Błąd")

            End Try
        Finally
            ' --- FINALLY --- (wykonywane zawsze, nawet po CATCH)
            _inventor.SilentOperation = False
        End Try
    End Sub
End Class
