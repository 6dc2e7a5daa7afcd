' Refreshes the quantities on the part drawings of the active assembly. Start rejects anything but
' an assembly. When My.Settings.EnableQuantityBOM is set, it first rebuilds the assembly and
' writes a BOM. It then analyses the assembly tree and lists parts with no drawing file, offering
' to generate them with ThisRule_MassDraw or to carry on. Finally it opens each part's cached
' drawing and runs ThisRule_ROBOTITLEBLOCK on it. One spinner shows progress and the result, and
' SilentOperation stays on for the whole run.
Imports System.IO
Imports Inventor

Public Class ThisRule_ROBOQUANTITY

    Private ReadOnly _invApp As Inventor.Application
    ''' <summary>
    ''' Every exit path ends with StopForInventor, which shows the final colour and text.
    ''' </summary>
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow() ' spinner

    Public Sub New(app As Inventor.Application)
        _invApp = app
    End Sub

    Public Sub Start()
        Try
            ' === 0. Twarda walidacja kontekstu: działa tylko dla złożeń ===
            If Not _invApp.ActiveDocument.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                ' The spinner is started only to show this error and is stopped at once in red.
                spinnerManager.StartForInventor(_invApp, "Błędny kontekst…")
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "REGUŁA DZIAŁA TYLKO DLA ZŁOŻEŃ.")
                Exit Sub
            End If

            ' UI: start (prosty tryb)
            spinnerManager.StartForInventor(_invApp, "Przetwarzanie…")

            ' === 1. Twarde wymuszenie kontekstu złożenia ===
            Dim oAsmDoc As AssemblyDocument = CType(_invApp.ActiveDocument, AssemblyDocument)

            ' Wyłączenie okienek kreatora PiM (jedyna rozsądna zmiana globalna)
            _invApp.SilentOperation = True

            ' Warunek: Generowanie BOM
            Dim bomOK As Boolean = True

            If My.Settings.EnableQuantityBOM Then

                ' Neutralizacja PiM i przebudowa złożenia przed generowaniem BOM
                spinnerManager.UpdateStatus("Przebudowa złożenia przed BOM…")
                ' Progress has six steps with the BOM and five without, so later steps shift by
                ' one. For example, analysis is 3 of 6 with the BOM and 2 of 5 without.
                spinnerManager.UpdateProgressIndeterminate(1, 6)

                ' A failed rebuild stops the run before the BOM and shows the message from
                ' RebuildAssemblyBeforeBom.
                Dim rebuildOk As (ok As Boolean, msg As String) = RebuildAssemblyBeforeBom(oAsmDoc)
                If Not rebuildOk.ok Then
                    spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), rebuildOk.msg)
                    Exit Sub
                End If

                ' === 2. Generowanie BOM ===
                spinnerManager.UpdateStatus("Generowanie BOM…")
                spinnerManager.UpdateProgressIndeterminate(2, 6)

                bomOK = GenerujBom(oAsmDoc)
                If Not bomOK Then
                    spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie udało się wygenerować BOM.")
                    Exit Sub
                End If

            Else
                ' UI: krótka informacja, gdy pomijamy BOM
                spinnerManager.UpdateStatus("Pomijam generowanie BOM…")
                spinnerManager.UpdateProgressIndeterminate(1, 5)

            End If

            ' === 3. Analiza BOM
            spinnerManager.UpdateStatus("Analiza struktury złożenia…")
            spinnerManager.UpdateProgressIndeterminate(If(My.Settings.EnableQuantityBOM, 3, 2), If(My.Settings.EnableQuantityBOM, 6, 5))

            Dim analyzer As BudowanieDrzewaIJegoAnaliza = AnalizujZlozenie(oAsmDoc)

            ' 5. Sprawdzenie czy wszystkie indywidualne rysunki części istnieją
            spinnerManager.UpdateStatus("Sprawdzanie rysunków…")
            spinnerManager.UpdateProgressIndeterminate(If(My.Settings.EnableQuantityBOM, 4, 3), If(My.Settings.EnableQuantityBOM, 6, 5))

            ' Only file existence is checked. A part "Wspornik.ipt" expects Wspornik.idw in the
            ' drawings folder.
            Dim brakujace As List(Of String) = BrakujaceRysunki(analyzer)

            If brakujace.Count > 0 Then
                Dim msg As String = "Brakuje rysunków dla następujących części:" & vbCrLf &
                    String.Join(vbCrLf, brakujace) & vbCrLf & vbCrLf &
                    "Czy chcesz je automatycznie wygenerować?"

                ' The spinner stays paused while the message boxes are open. Each branch resumes
                ' it before stopping or continuing.
                spinnerManager.PauseSpinner()

                Dim result As System.Windows.MessageBoxResult =
                    System.Windows.MessageBox.Show(msg, "Brakujące rysunki",
                    System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)

                If result = System.Windows.MessageBoxResult.Yes Then
                    ' Automatycznie wygeneruj brakujące rysunki
                    Dim massDrawProc As New ThisRule_MassDraw(_invApp, Nothing)
                    ' If ExecuteSilent returns False, the whole run stops.
                    Dim ok = massDrawProc.ExecuteSilent()

                    If Not ok Then
                        ' Nieudane generowanie rysunków. Przerwano.
                        spinnerManager.ResumeSpinner(Nothing)
                        spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Przerwano podczas generowania rysunków.")
                        Exit Sub
                    End If

                    spinnerManager.ResumeSpinner("Zapisywanie zmian ...")
                Else
                    Dim msg2 As String = "Kontynuować mimo brakujących rysunków?" & vbCrLf &
                        "(Program nie jest w stanie sprawdzić czy mamy komplet rysunków 2D)"
                    Dim result2 As System.Windows.MessageBoxResult =
                        System.Windows.MessageBox.Show(msg2, "Kontynuować?",
                        System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)

                    ' Answering No twice stops the run. Answering Yes here continues with the
                    ' drawings that exist.
                    If result2 = System.Windows.MessageBoxResult.No Then
                        ' Wyłącz spinner
                        spinnerManager.ResumeSpinner(Nothing)
                        spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Przerwano na życzenie użytkownika.")
                        Exit Sub
                    Else
                        ' Kontynuuj dalej
                        spinnerManager.ResumeSpinner("Kontynuuję mimo braków…")
                    End If

                End If
            End If

            ' The spinner's UpdateStatus is passed as the status callback, so the name of each
            ' drawing being updated is shown.
            Dim nieudane As List(Of String) = AktualizujRysunki(analyzer, AddressOf spinnerManager.UpdateStatus)

            ' === KONIEC ===
            If nieudane.Count > 0 Then
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie udało się uaktualnić rysunków:" & vbCrLf & String.Join(vbCrLf, nieudane))
                Exit Sub
            End If
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0), "Ilość sztuk została uaktualniona.")

        Catch ex As Exception
            ' An exception from any step lands here. The spinner is started again so the error can
            ' be shown even if it was already stopped.
            spinnerManager.StartForInventor(_invApp, "Błąd krytyczny…")
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd: " & ex.Message)

        Finally
            '  Przywrócenie trybu interaktywnego
            _invApp.SilentOperation = False

        End Try

    End Sub

    ' Step 2 of Start: BOM.xls of the assembly, written to the workspace root.
    Private Function GenerujBom(oAsmDoc As AssemblyDocument) As Boolean
        Dim bomProcedure As New ThisRule_BOM(_invApp, Nothing)
        ' The BOM file goes straight into the active project's workspace folder.
        Dim outDir As String = _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Dim outName As String = "BOM.xls"

        Return bomProcedure.CreateBOM(oAsmDoc, outDir, outName, False)
    End Function

    ' Step 3 of Start: the assembly tree with its parts and the drawings found for them.
    Private Function AnalizujZlozenie(oAsmDoc As AssemblyDocument) As BudowanieDrzewaIJegoAnaliza
        ' Drawing paths are compared ignoring case, as Windows file names are.
        Dim processedDrawings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim analyzer As New BudowanieDrzewaIJegoAnaliza(oAsmDoc, _invApp)
        ' After Build, the analyzer's NormalPartsDocuments and DrawingCache feed both the
        ' missing-drawing check and the update loop.
        analyzer.Build(Nothing, True, processedDrawings, 0, 100, Nothing)
        Return analyzer
    End Function

    ' Step 4 of Start: the drawings missing from the drawings folder.
    Private Function BrakujaceRysunki(analyzer As BudowanieDrzewaIJegoAnaliza) As List(Of String)
        ' The drawings folder is RoboFolders.DrawingsName inside the active project's workspace.
        Dim drawingsDir As String = System.IO.Path.Combine(_invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath, RoboFolders.DrawingsName)
        Dim brakujace As New List(Of String)

        For Each partPath In analyzer.NormalPartsDocuments
            Dim drawingName As String = System.IO.Path.GetFileNameWithoutExtension(partPath) & ".idw"
            Dim expectedPath As String = System.IO.Path.Combine(drawingsDir, drawingName)
            If Not System.IO.File.Exists(expectedPath) Then
                brakujace.Add(drawingName)
            End If
        Next
        Return brakujace
    End Function

    Private Function AktualizujRysunki(analyzer As BudowanieDrzewaIJegoAnaliza, status As Action(Of String)) As List(Of String)
        ' Drawings to update come from DrawingCache, keyed by part file name without
        ' extension. Parts with no entry are skipped. Returns the drawings that failed.
        Dim nieudane As New List(Of String)
        For Each partPath As String In analyzer.NormalPartsDocuments

            Dim partName As String = System.IO.Path.GetFileNameWithoutExtension(partPath)
            Dim drawingPath As String = Nothing

            ' A part with no cache entry or an empty path is skipped and is not reported as a
            ' failure.
            If analyzer.DrawingCache.ContainsKey(partName) Then
                drawingPath = analyzer.DrawingCache(partName)
            End If

            If Not String.IsNullOrEmpty(drawingPath) Then
                Try
                    ' The drawing is opened visible, so it becomes the active view that Fit
                    ' acts on. A failure on one drawing is noted and the loop continues.
                    Dim drawingDoc As DrawingDocument = DirectCast(_invApp.Documents.Open(drawingPath, True), DrawingDocument)

                    status("Aktualizuję rysunek: " & System.IO.Path.GetFileName(drawingPath) & "…")

                    _invApp.ActiveView.Fit(True)

                    Dim rule As New ThisRule_ROBOTITLEBLOCK(_invApp, True)
                    rule.Start()

                Catch ex As Exception
                    nieudane.Add(System.IO.Path.GetFileName(drawingPath) & ": " & ex.Message)
                End Try
            End If
        Next
        Return nieudane
    End Function

    ''' <summary>
    ''' Cancels any running command, then rebuilds and updates the assembly, handling UI events
    ''' before and after. It returns a flag and a message for the spinner.
    ''' </summary>
    Private Function RebuildAssemblyBeforeBom(oAsm As AssemblyDocument) As (ok As Boolean, msg As String)
        If oAsm Is Nothing Then Return (False, "Brak aktywnego złożenia do przebudowy.")

        Try
            ' Zamknij zaciętą komendę (neutralizacja PiM)
            Try : _invApp.CommandManager.ControlDefinitions("AppContextual_CancelCmd").Execute() : Catch : End Try
            Try : _invApp.UserInterfaceManager.DoEvents() : Catch : End Try

            ' Przebuduj i zaktualizuj złożenie
            Dim rebuildOK As Boolean = True
            Dim updateOK As Boolean = True

            Try
                ' Rebuild2 and Update2 report success as a Boolean. If either throws, the plain
                ' Rebuild or Update is tried and the flag stays True, so only a False return or a
                ' second exception counts as failure.
                rebuildOK = oAsm.Rebuild2(True)
            Catch
                Try : oAsm.Rebuild() : Catch ex As Exception : Return (False, "Nie udało się przebudować złożenia: " & ex.Message) : End Try
            End Try

            Try
                updateOK = oAsm.Update2(True)
            Catch
                Try : oAsm.Update() : Catch ex As Exception : Return (False, "Nie udało się zaktualizować złożenia: " & ex.Message) : End Try
            End Try

            ' Przepompuj UI
            Try : _invApp.UserInterfaceManager.DoEvents() : Catch : End Try

            ' A False from either call fails this step even when no exception occurred.
            If Not rebuildOK OrElse Not updateOK Then
                Return (False, "Przebudowa złożenia zakończona z błędami.")
            End If

            Return (True, "Złożenie przebudowane.")
        Catch exMain As Exception
            Return (False, "Błąd podczas przebudowy złożenia: " & exMain.Message)
        End Try
    End Function

End Class
