' Generates a parts-only bill of materials for the active Inventor assembly as an Excel file in
' the active project's workspace, then reworks that sheet through Excel COM. Main checks the
' document, calls RebuildAssemblyBeforeBom, then CreateBOMWithStatus, which wraps CreateBOM.
' CreateBOM backs up the BOM customization and view flags, turns inseparable rows into normal
' ones, imports an embedded customization XML, exports the parts-only view and hands the file to
' PoprawBomExcel, restoring the backup in a Finally block. PoprawBomExcel drops zero-quantity
' rows, lists duplicate part numbers, normalizes units and turns mm lengths into piece counts
' before writing the rows back. The spinnerManager field is shared by every stage for status text
' and the seven-step progress.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Inventor

Imports Newtonsoft.Json
Imports System.Globalization

Imports Microsoft.Office.Interop.Excel
Public Class ThisRule_BOM
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly myButton As MyButton
    ''' <summary>
    ''' Single spinner instance shared by Main and BomProgress, so every stage updates the same
    ''' status display.
    ''' </summary>
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow

    ''' <summary>
    ''' Used by GetExcelPid to map Excel's main window handle to its process ID, so the process can
    ''' be killed if COM release leaves it running.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    Public Sub New(ThisApplication As Inventor.Application, myButton As MyButton)
        _inventor = ThisApplication
        Me.myButton = myButton
    End Sub

    ''' <summary>
    ''' Order is fixed: validate the document, rebuild, then generate. A rebuild problem only
    ''' produces a warning, and the final colour is green on clean success, orange on success after
    ''' a rebuild warning, and red on failure.
    ''' </summary>
    Public Sub Main()
        Try
            ' --- START SPINNERA ---

            Dim oDoc As Inventor.Document = _inventor.ActiveDocument
            ' Each early exit calls StartForInventor before StopForInventor, the same pairing used
            ' at the end, so the red message goes through the usual start/stop sequence.
            If oDoc Is Nothing Then
                spinnerManager.StartForInventor(_inventor, "Brak aktywnego dokumentu.")
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Brak aktywnego dokumentu")

                Exit Sub
            End If
            If TypeOf oDoc IsNot Inventor.AssemblyDocument Then
                spinnerManager.StartForInventor(_inventor, "Niewłaściwy dokument...")
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Działa tylko w złożeniu (Assembly).")

                Exit Sub
            End If

            Dim oAsm As Inventor.AssemblyDocument = CType(oDoc, Inventor.AssemblyDocument)
            ' Output folder is the active design project's workspace; CreateBOM returns False if
            ' this is empty or the directory does not exist.
            Dim folderPath As String = Me._inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
            Dim fileName As String = "BOM.xls"
            ' Stays Nothing when the rebuild succeeds; a non-blank value later selects the orange
            ' finish instead of green.
            Dim rebuildWarning As String = Nothing

            spinnerManager.StartForInventor(_inventor, "Przebudowa złożenia...")
            spinnerManager.UpdateProgressIndeterminate(stageIndex:=1, stageCount:=7)

            Try
                Dim rebuildResult = RebuildAssemblyBeforeBom(oAsm)
                ' Item1 is the success flag and Item2 the message from RebuildAssemblyBeforeBom.
                If Not rebuildResult.Item1 Then
                    rebuildWarning = BuildRebuildWarningText(rebuildResult.Item2)
                    MsgBox(rebuildWarning & vbCrLf & vbCrLf & "BOM zostanie mimo tego wygenerowany dalej.", vbExclamation, "ROBOBOM - problem przy przebudowie złożenia")
                End If
            Catch ex As Exception
                ' A thrown exception is turned into the same kind of warning as a reported
                ' failure, and generation continues either way.
                rebuildWarning = BuildRebuildWarningText(ex.Message)
                MsgBox(rebuildWarning & vbCrLf & vbCrLf & "BOM zostanie mimo tego wygenerowany dalej.", vbExclamation, "ROBOBOM - wyjątek przy przebudowie złożenia")
            End Try

            ' --- TWORZENIE BOM Z OSOBNYM STATUSEM ---
            spinnerManager.UpdateStatus("Generowanie BOM...")
            spinnerManager.UpdateProgressIndeterminate(stageIndex:=2, stageCount:=7)
            ' Stage 2 of 7 here; CreateBOM reports stages 2 to 7 itself through BomProgress.
            Dim bomResult = CreateBOMWithStatus(oDoc, folderPath, fileName)
            If bomResult.Item1 Then

                If String.IsNullOrWhiteSpace(rebuildWarning) Then
                    spinnerManager.StopForInventor(
                        System.Windows.Media.Color.FromRgb(0, 180, 0),
                        bomResult.Item2
                    )
                Else
                    spinnerManager.StopForInventor(
                        System.Windows.Media.Color.FromRgb(255, 170, 0),
                        bomResult.Item2 & vbCrLf & vbCrLf &
                        "Uwaga: BOM został wygenerowany, ale przebudowa złożenia zgłosiła problem."
                    )
                End If
            Else
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), bomResult.Item2)
            End If

        Catch ex As Exception
            ' Start is called again because an exception can occur before or after the spinner was
            ' started.
            spinnerManager.StartForInventor(_inventor, "Błąd krytyczny...")
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd krytyczny: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Diagnosis is chosen by the first matching substring in a fixed order, using both English and
    ''' Polish word stems on the lower-cased text. For example "Constraint failed during update"
    ''' matches "constraint" before "update", so the constraint diagnosis wins. A blank message is
    ''' replaced by a default text before matching.
    ''' </summary>
    Private Function BuildRebuildWarningText(rawMessage As String) As String
        Dim message As String = If(String.IsNullOrWhiteSpace(rawMessage), "Brak szczegółowego komunikatu błędu.", rawMessage)
        Dim lowerMessage As String = message.ToLowerInvariant()
        Dim diagnosis As String = "Nie udało się jednoznacznie ustalić przyczyny."

        If lowerMessage.Contains("e_fail") Then
            diagnosis = "Inventor zwrócił ogólny błąd E_FAIL. Najczęściej oznacza to problem z aktualizacją dokumentu, zależnością, wiązaniem, adaptacyjnością albo referencją."
        ElseIf lowerMessage.Contains("constraint") OrElse lowerMessage.Contains("wiąz") Then
            diagnosis = "Podejrzenie: problem z wiązaniem w złożeniu."
        ElseIf lowerMessage.Contains("reference") OrElse lowerMessage.Contains("referenc") Then
            diagnosis = "Podejrzenie: problem z referencją pliku lub brakującym dokumentem."
        ElseIf lowerMessage.Contains("update") OrElse lowerMessage.Contains("aktualiz") Then
            diagnosis = "Podejrzenie: problem podczas aktualizacji/przebudowy modelu."
        ElseIf lowerMessage.Contains("suppressed") OrElse lowerMessage.Contains("wyłącz") Then
            diagnosis = "Podejrzenie: problem z wyłączonym/supressowanym komponentem albo cechą."
        ElseIf lowerMessage.Contains("adapt") Then
            diagnosis = "Podejrzenie: problem z adaptacyjnością komponentu."
        End If

        Return "Coś jest nie w porządku z przebudową złożenia." & vbCrLf & vbCrLf &
               "Rozpoznanie:" & vbCrLf &
               diagnosis & vbCrLf & vbCrLf &
               "Komunikat techniczny:" & vbCrLf &
               message
    End Function

    ''' <summary>
    ''' Returns (False, reason) when the document is missing, when either step throws in both its
    ''' primary and fallback call, or when Rebuild2/Update2 report False.
    ''' </summary>
    Private Function RebuildAssemblyBeforeBom(oAsm As AssemblyDocument) As (success As Boolean, message As String)
        If oAsm Is Nothing Then
            Return (False, "Brak aktywnego złożenia do przebudowy.")
        End If

        Try
            Try
                ' Cancels any running command first so the rebuild is not blocked; failures are
                ' ignored because the command may not be available.
                _inventor.CommandManager.ControlDefinitions("AppContextual_CancelCmd").Execute()
            Catch
            End Try

            Try
                ' Lets Inventor process pending UI messages after the cancel before rebuilding.
                _inventor.UserInterfaceManager.DoEvents()
            Catch
            End Try

            ' Both default to True so that when a fallback Rebuild() or Update() call, which
            ' returns no status, completes without throwing, the step counts as successful.
            Dim rebuilt As Boolean = True
            Dim updated As Boolean = True

            Try
                ' If Rebuild2 itself throws, the parameterless Rebuild is tried; only a failure of
                ' both ends the method.
                rebuilt = oAsm.Rebuild2(True)
            Catch outerEx As Exception
                Try
                    oAsm.Rebuild()
                Catch ex As Exception
                    Return (False, "Nie udało się przebudować złożenia: " & ex.Message)
                End Try
            End Try

            Try
                updated = oAsm.Update2(True)
            Catch outerEx As Exception
                Try
                    oAsm.Update()
                Catch ex As Exception
                    Return (False, "Nie udało się zaktualizować złożenia: " & ex.Message)
                End Try
            End Try

            Try
                _inventor.UserInterfaceManager.DoEvents()
            Catch
            End Try

            ' A False status from either step fails the whole rebuild even though nothing threw.
            If Not rebuilt OrElse Not updated Then
                Return (False, "Przebudowa złożenia zakończona z błędami. Popraw model i uruchom BOM ponownie.")
            End If

            Return (True, "Złożenie przebudowane.")
        Catch ex As Exception
            Return (False, "Błąd podczas przebudowy złożenia: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when reportProgress is False, so a direct CreateBOM call without the flag never
    ''' touches the spinner. Spinner exceptions are swallowed so the progress display cannot abort
    ''' the export.
    ''' </summary>
    Private Sub BomProgress(reportProgress As Boolean, statusText As String, stepIndex As Integer, stepCount As Integer)
        If Not reportProgress Then Exit Sub

        Try
            spinnerManager.UpdateStatus(statusText)
            spinnerManager.UpdateProgressIndeterminate(stageIndex:=stepIndex, stageCount:=stepCount)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Always calls CreateBOM with progress reporting on and converts its Boolean into a user
    ''' message; an exception becomes a message prefixed with "Błąd: ".
    ''' </summary>
    Public Function CreateBOMWithStatus(oDoc As Document, folderPath As String, fileName As String) As (Boolean, String)
        Dim resultText As String = ""
        Dim success As Boolean = False
        Try
            ' Wywołujemy istniejącą metodę CreateBOM
            success = CreateBOM(oDoc, folderPath, fileName, True)
            resultText = If(success, "BOM wygenerowany pomyślnie!", "Nie udało się wygenerować BOM.")
        Catch ex As Exception
            success = False
            resultText = "Błąd: " & ex.Message
        End Try
        Return (success, resultText)
    End Function

    ''' <summary>
    ''' Returns False for a non-assembly, a missing embedded resource, a bad folder, a locked output
    ''' file, a missing parts-only view, or any exception; True only after the export and Excel
    ''' rework both finish.
    ''' </summary>
    Public Function CreateBOM(oDoc As Document, folderPath As String, fileName As String, Optional reportProgress As Boolean = False) As Boolean
        Try
            If TypeOf oDoc IsNot AssemblyDocument Then
                Return False
            End If

            BomProgress(reportProgress, "Przygotowanie złożenia do BOM...", 2, 7)

            Dim oAsm As AssemblyDocument = CType(oDoc, AssemblyDocument)
            Dim oBom As BOM = oAsm.ComponentDefinition.BOM

            BomProgress(reportProgress, "Zapisywanie ustawień BOM...", 3, 7)

            ' GUID "N" format gives 32 hex digits without hyphens, so each run gets distinct temp
            ' files for the backup and for the template.
            Dim backupXmlPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "BOM_BACKUP_" & Guid.NewGuid().ToString("N") & ".xml")
            Dim hasBackupXml As Boolean = False
            Dim tempPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "BOM_" & Guid.NewGuid().ToString("N") & ".xml")

            Try
                oBom.ExportBOMCustomization(backupXmlPath)
                ' The backup counts only if the file really exists; this flag gates the restore in
                ' the Finally block.
                hasBackupXml = System.IO.File.Exists(backupXmlPath)
            Catch
                hasBackupXml = False
            End Try

            ' If reading a flag throws it stays False, and the Finally block writes that value
            ' back, leaving the view disabled.
            Dim oldStructuredEnabled As Boolean = False
            Dim oldPartsOnlyEnabled As Boolean = False

            Try
                oldStructuredEnabled = oBom.StructuredViewEnabled
            Catch
            End Try

            Try
                oldPartsOnlyEnabled = oBom.PartsOnlyViewEnabled
            Catch
            End Try

            ' Every Return inside this Try, including early False results, still runs the Finally
            ' block that restores the customization and view flags and deletes the temp files.
            Try
                BomProgress(reportProgress, "Porządkowanie struktury BOM...", 4, 7)
                ' Row structures are changed before the template is imported; the Finally block
                ' does not revert these row structure changes.
                PrzestawNierozlaczneNaNormalne(oBom)

                Dim resourceName As String = GetBomResourceNameForThisVersion()

                ' Resource is read from the executing assembly; a wrong name gives Nothing and the
                ' method returns False.
                Using stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                    If stream Is Nothing Then
                        Return False
                    End If

                    Using fsDest As New FileStream(tempPath, FileMode.Create, FileAccess.Write)
                        stream.CopyTo(fsDest)
                    End Using
                End Using

                BomProgress(reportProgress, "Wczytywanie szablonu BOM...", 5, 7)
                ' Template customization is active only until the Finally block re-imports the
                ' backup.
                oBom.ImportBOMCustomization(tempPath)

                ' The folder is checked after the import, so a bad folder still leaves the import
                ' to be undone in Finally.
                If String.IsNullOrEmpty(folderPath) OrElse Not System.IO.Directory.Exists(folderPath) Then
                    Return False
                End If

                Dim fullPath As String = System.IO.Path.Combine(folderPath, fileName)

                If System.IO.File.Exists(fullPath) Then
                    Try
                        ' Opening with FileShare.None fails if another process, such as Excel,
                        ' holds the file, so a locked BOM returns False instead of failing
                        ' mid-export. Otherwise the old file is deleted and the export writes a
                        ' new one.
                        Using fsTest As New FileStream(fullPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                        End Using
                        System.IO.File.Delete(fullPath)
                    Catch
                        Return False
                    End Try
                End If

                Dim targetView As BOMView = Nothing

                ' The parts-only view is enabled first so it can be found in BOMViews.
                oBom.PartsOnlyViewEnabled = True

                For Each v As BOMView In oBom.BOMViews
                    If v.ViewType = BOMViewTypeEnum.kPartsOnlyBOMViewType Then
                        targetView = v
                        Exit For
                    End If
                Next

                If Not targetView Is Nothing Then
                    BomProgress(reportProgress, "Eksport BOM do Excela...", 6, 7)
                    ' The export names the sheet "Arkusz1"; PoprawBomExcel reads the first sheet.
                    targetView.Export(fullPath, Inventor.FileFormatEnum.kMicrosoftExcelFormat, "Arkusz1")

                    BomProgress(reportProgress, "Porządkowanie pliku Excel...", 7, 7)
                    PoprawBomExcel(fullPath)

                    Return True
                Else
                    Return False
                End If

            Finally
                Try
                    ' Restore order: customization first, then both view flags, then temp files;
                    ' each step is isolated so one failure does not skip the others.
                    If hasBackupXml Then
                        oBom.ImportBOMCustomization(backupXmlPath)
                    End If
                Catch
                End Try
                Try
                    oBom.StructuredViewEnabled = oldStructuredEnabled
                Catch
                End Try

                Try
                    oBom.PartsOnlyViewEnabled = oldPartsOnlyEnabled
                Catch
                End Try

                Try
                    If System.IO.File.Exists(backupXmlPath) Then System.IO.File.Delete(backupXmlPath)
                Catch
                End Try

                Try
                    If System.IO.File.Exists(tempPath) Then System.IO.File.Delete(tempPath)
                Catch
                End Try
            End Try

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only rows in the structured view's BOMRows collection are visited; ChildRows are not walked.
    ''' The structured view is enabled for the loop and always disabled afterwards, whatever its
    ''' earlier state; CreateBOM later restores the saved flag.
    ''' </summary>
    Private Sub PrzestawNierozlaczneNaNormalne(oBom As BOM)
        If oBom.StructuredViewEnabled = False Then
            oBom.StructuredViewEnabled = True
        End If
        Dim oView As BOMView = Nothing
        For Each v As BOMView In oBom.BOMViews
            If v.ViewType = BOMViewTypeEnum.kStructuredBOMViewType Then
                oView = v
                Exit For
            End If
        Next
        If oView Is Nothing Then Exit Sub
        For Each oRow As BOMRow In oView.BOMRows
            If oRow.BOMStructure = BOMStructureEnum.kInseparableBOMStructure Then
                oRow.BOMStructure = BOMStructureEnum.kNormalBOMStructure
            End If
        Next
        oBom.StructuredViewEnabled = False
    End Sub

    ''' <summary>
    ''' Expects part number in column 2, unit in column 6 and quantity in column 7. Reads two extra
    ''' columns past the header; when a length converts, the original unit and quantity go there.
    ''' Example: header ends at column 10, so A to L is read and the originals land in columns K and
    ''' L. Every path that finishes the Try saves the workbook.
    ''' </summary>
    Private Sub PoprawBomExcel(filePath As String)
        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim xlBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim xlUsedRange As Microsoft.Office.Interop.Excel.Range = Nothing

        Dim excelPid As Integer = 0

        Try
            xlApp = New Microsoft.Office.Interop.Excel.Application
            ' Alerts are off so Save and Close never wait on a dialog.
            xlApp.DisplayAlerts = False
            xlApp.Visible = False

            ' PID is taken right after Excel starts, so the Finally block can kill the process
            ' even if opening the workbook fails.
            excelPid = GetExcelPid(xlApp)

            ' Otwieramy dokument (COM)
            xlBook = xlApp.Workbooks.Open(filePath)
            xlSheet = CType(xlBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' Pobieramy używany obszar (COM)
            xlUsedRange = xlSheet.UsedRange

            Dim totalRows = xlUsedRange.Rows.Count
            If totalRows < 1 Then
                xlBook.Save()
                Return
            End If

            ' 1) znajdź ostatnią kolumnę nagłówka (ostatnia niepusta w 1 wierszu)
            Dim headerLastCol As Integer = GetLastHeaderColumn(xlSheet)

            ' 2) placeholder zostaje pod uzyskiwane (zaczyna się w kolumnie headerLastCol+1)
            Dim holdingCol As Integer = headerLastCol + 1

            ' 3) odczyt: od kolumny A do dwóch kolumn za nagłówkiem
            '    (tylko odczyt, żeby potem móc precyzyjnie wybierać obszary)
            Dim holdingColPlus = holdingCol + 1

            ' Range always has at least three columns, since headerLastCol is at least 1, so
            ' Value2 returns a 1-based two-dimensional array.
            Dim rngAll As Microsoft.Office.Interop.Excel.Range =
                CType(xlSheet.Range(xlSheet.Cells(1, 1), xlSheet.Cells(totalRows, holdingColPlus)), Microsoft.Office.Interop.Excel.Range)

            Dim arrData As Object
            arrData = rngAll.Value2

            ' Zwalniamy COM rangę jak najwcześniej
            SafeFinalRelease(rngAll)

            If arrData Is Nothing Then
                xlBook.Save()
                Return
            End If

            ' The array starts at A1, so array row r equals sheet row r, which is used in the
            ' duplicate messages.
            Dim values(,) As Object = CType(arrData, Object(,))
            Dim rowCountArr As Integer = values.GetLength(0)   ' R
            Dim colCountArr As Integer = values.GetLength(1)   ' C

            ' Matches "mm" at the end with optional trailing spaces, ignoring case: "1200 mm"
            ' matches, "mm2" does not.
            Dim mmRegex As New System.Text.RegularExpressions.Regex("mm\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Case-insensitive set, so "ab-1" and "AB-1" count as the same part.
            Dim seenPart As New System.Collections.Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim duplicates As New System.Collections.Generic.List(Of String)()
            Dim newData As New System.Collections.Generic.List(Of Object())(rowCountArr)

            ' Nagłówek (wiersz 1)
            Dim headerRow As Object() = New Object(colCountArr - 1) {}
            ' Header row is copied unchanged, including the two extra columns.
            For c As Integer = 1 To colCountArr
                headerRow(c - 1) = values(1, c)
            Next
            newData.Add(headerRow)

            ' Kolumny placeholder: header->holdingCol-1, holding->holdingCol
            Dim headerColIdx = holdingCol - 1
            Dim holdingColIdx = holdingCol

            For r As Integer = 2 To rowCountArr

                ' --- SPRAWDZENIE WIARYGODNOŚCI WIERSZA (Qty = col 7)
                Dim qVal As Object = If(colCountArr >= 7, values(r, 7), Nothing)
                ' Rows with an empty or zero quantity are dropped from the output; for example
                ' "0,0" becomes "0.0" and parses as 0. Non-numeric text is kept.
                If IsZeroLikeValue2(qVal) Then Continue For

                Dim rowData(colCountArr - 1) As Object
                For c As Integer = 1 To colCountArr
                    rowData(c - 1) = values(r, c)
                Next

                ' --- KONTROLA DUPLIKATÓW (Part = col 2)
                If colCountArr >= 2 AndAlso rowData(1) IsNot Nothing Then
                    Dim part = rowData(1).ToString().Trim()
                    If part <> "" Then
                        ' The first occurrence is recorded silently; each later repeat is logged
                        ' with its sheet row but still kept in the output.
                        If seenPart.Contains(part) Then
                            duplicates.Add($"Wiersz {r}: {part}")
                        Else
                            seenPart.Add(part)
                        End If
                    End If
                End If

                ' --- KONWERSJA DŁUGOŚCI  (kolumny 6 i 7 => indeksy w tablicy rowData)
                If colCountArr >= 7 Then
                    Dim vHeader = If(rowData(5), "").ToString()
                    Dim vHolding = If(rowData(6), "").ToString()

                    ' Originals are kept before normalization, so the extra columns receive the
                    ' text exactly as exported.
                    Dim origHeader = vHeader
                    Dim origHolding = vHolding

                    ' --- NORMALIZACJA MIARY (indeks 5: jednostka) ---
                    Dim uStr = vHeader.Trim()
                    If uStr <> "" Then
                        Dim ul = uStr.ToLowerInvariant()

                        ' Jeśli PL: "szt" / "szt." -> "Szt."
                        If ul = "szt" OrElse ul = "szt." Then
                            rowData(5) = "Szt."
                            vHeader = "Szt."

                        Else
                            Dim uClean = uStr.Replace(",", ".")
                            Dim uVal As Double
                            If Double.TryParse(uClean, NumberStyles.Any, CultureInfo.InvariantCulture, uVal) Then

                                ' Jeśli wartość liczbowa = 1 -> to jest sztuka
                                If Math.Abs(uVal - 1.0) < 0.0000001 Then
                                    rowData(5) = "Szt."
                                    vHeader = "Szt."
                                End If
                            End If
                        End If
                    End If
                    ' Conversion runs only when both unit and quantity end in mm. Example: unit
                    ' "600 mm" and quantity "1800 mm" give 1800 / 600 = 3, so the quantity becomes
                    ' 3 and the unit "Szt.".
                    If vHeader <> "" AndAlso vHolding <> "" AndAlso
                        mmRegex.IsMatch(vHeader) AndAlso mmRegex.IsMatch(vHolding) Then

                        Dim numH = mmRegex.Replace(vHeader, "").Trim().Replace(",", ".")
                        Dim numV = mmRegex.Replace(vHolding, "").Trim().Replace(",", ".")

                        Dim hVal As Double, vValD As Double
                        If Double.TryParse(numH, NumberStyles.Any, CultureInfo.InvariantCulture, hVal) AndAlso
                       Double.TryParse(numV, NumberStyles.Any, CultureInfo.InvariantCulture, vValD) Then

                            ' A zero unit length skips the division and leaves the row's text as
                            ' it was.
                            If Math.Abs(hVal) > 0.0000001 Then

                                ' Math.Round with 0 digits uses round-half-to-even by default, so
                                ' a ratio of 2.5 gives 2 and 3.5 gives 4.
                                Dim newQty As Integer = CInt(Math.Round(vValD / hVal, 0))

                                If holdingColIdx < rowData.Length Then
                                    ' 1) najpierw zapisz oryginalne wartości
                                    rowData(headerColIdx) = origHeader
                                    rowData(holdingColIdx) = origHolding
                                End If

                                ' 2) tylko teraz ustaw składowe jako "Szt."
                                rowData(5) = "Szt." ' indeks 5 - jednostka przy kolumnie Qty
                                rowData(6) = newQty  ' Qty
                            End If
                        End If
                    End If
                End If

                newData.Add(rowData)
            Next

            Dim newRowCount As Integer = newData.Count
            Dim dataColCount As Integer = colCountArr

            If newRowCount <= 0 OrElse dataColCount <= 0 Then
                xlBook.Save()
                Return
            End If

            ' Clears all cell contents first so rows dropped from the output do not remain below
            ' the rewritten block.
            xlSheet.Cells.ClearContents()

            Dim arrNewData(newRowCount - 1, dataColCount - 1) As Object
            For r As Integer = 0 To newRowCount - 1
                Dim row As Object() = newData(r)
                For c As Integer = 0 To dataColCount - 1
                    arrNewData(r, c) = row(c)
                Next
            Next

            Dim outRng As Microsoft.Office.Interop.Excel.Range =
                CType(
                    xlSheet.Range(
                        xlSheet.Cells(1, 1),
                        xlSheet.Cells(newRowCount, dataColCount)
                    ),
                    Microsoft.Office.Interop.Excel.Range
                )

            ' A single bulk write of the whole block, far cheaper over COM than writing cell by
            ' cell.
            outRng.Value2 = arrNewData

            SafeFinalRelease(outRng)

            ' The modal message appears after the write and before Save, so Excel stays open until
            ' the user dismisses it.
            If duplicates.Count > 0 Then
                Dim txt As String =
            "‼ ZNALEZIONO ZDUPLIKOWANE NUMERY CZĘŚCI ‼" & vbCrLf & vbCrLf &
            String.Join(vbCrLf, duplicates) & vbCrLf & vbCrLf &
            "❗ KONIECZNIE UŻYJ FUNKCJI **PRZEBUDUJ MODEL** PRZED DALSZYM PRZETWARZANIEM ❗"

                PokazDuplikaty(txt)
            End If

            xlBook.Save()

        Finally
            If xlBook IsNot Nothing Then
                ' The workbook is closed without saving. Every completed path in the Try block has
                ' already saved it.
                Try : xlBook.Close(False) : Catch : End Try
            End If
            If xlApp IsNot Nothing Then
                Try : xlApp.Quit() : Catch : End Try
            End If

            SafeFinalRelease(xlUsedRange)
            SafeFinalRelease(xlSheet)
            SafeFinalRelease(xlBook)
            SafeFinalRelease(xlApp)

            ' Two collect-and-wait passes let finalizers release the remaining COM wrappers before
            ' the process check.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' Gives Excel a short grace period to exit on its own before the PID is force-killed.
            System.Threading.Thread.Sleep(200)
            ForceKillExcelIfStillRunning(excelPid)
        End Try
    End Sub

    '--- Funkcje pomocnicze ---
    ' The WPF message box sits in its own method, so the clean-up above runs where WPF is absent.
    Private Sub PokazDuplikaty(txt As String)
        System.Windows.MessageBox.Show(
                txt,
                "❌ BŁĄD BOM – Duplikaty",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Hand
            )
    End Sub

    ' Zwraca numer kolumny ostatniej niepustej komórki w pierwszym wierszu (nagłówek).
    Private Function GetLastHeaderColumn(ws As Microsoft.Office.Interop.Excel.Worksheet) As Integer
        ' Column 1 is the fallback both for a missing sheet and for a header row with no non-blank
        ' cell.
        If ws Is Nothing Then Return 1

        Dim lastCol As Integer = 1

        ' Zacznij od "end" w wierszu 1 (bez wchodzenia w pustkę po prawej)
        Try
            ' Starts from the last column of row 1 and jumps left to the last filled cell, like
            ' Ctrl+Left in Excel.
            Dim c As Integer = CInt(ws.Cells(1, ws.Columns.Count).End(XlDirection.xlToLeft).Column)
            If c > lastCol Then lastCol = c
        Catch
        End Try

        ' Dodatkowo: cofnij się prosto od bieżącego lastCol, aż trafisz niepustą komórkę
        Try
            ' Walks left from that column to the first cell that is not blank; whitespace-only
            ' cells count as empty here.
            For col As Integer = lastCol To 1 Step -1
                Dim v As Object = ws.Cells(1, col).Value2
                If v IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(v.ToString()) Then
                    Return col
                End If
            Next
        Catch
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Nothing, blank text or a number with magnitude below 1e-7 counts as zero; non-numeric text
    ''' such as "n/a" does not.
    ''' </summary>
    Private Function IsZeroLikeValue2(v As Object) As Boolean
        If v Is Nothing Then Return True
        Dim s = v.ToString().Trim()
        If s = "" Then Return True
        Dim num As Double
        If Double.TryParse(s.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, num) Then
            Return Math.Abs(num) < 0.0000001
        End If
        Return False
    End Function


    ''' <summary>
    ''' FinalReleaseComObject drops the runtime wrapper's reference count to zero; any error is
    ''' ignored, so clean-up continues.
    ''' </summary>
    Private Sub SafeFinalRelease(comObj As Object)
        If comObj Is Nothing Then Exit Sub
        Try
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(comObj)
        Catch
        End Try
    End Sub


    ' Pobiera PID procesu Excel na podstawie Hwnd aplikacji COM
    Private Function GetExcelPid(app As Microsoft.Office.Interop.Excel.Application) As Integer
        Try
            Dim pid As Integer = 0
            ' Excel's Hwnd is its main window handle; any failure returns 0, which
            ' ForceKillExcelIfStillRunning treats as unknown.
            GetWindowThreadProcessId(New IntPtr(app.Hwnd), pid)
            Return pid
        Catch
            Return 0
        End Try
    End Function

    Private Sub ForceKillExcelIfStillRunning(pid As Integer)
        If pid <= 0 Then Exit Sub
        Try
            Dim p = System.Diagnostics.Process.GetProcessById(pid)
            ' Kills only a process still running and waits up to 2000 ms; a process already gone
            ' makes GetProcessById throw, and that is ignored.
            If Not p.HasExited Then
                p.Kill()
                p.WaitForExit(2000)
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Uses the leading digits of DisplayVersion first, for example "2024.2" gives 2024. If none
    ''' parse, it adds 2000 to Major, so 25 gives 2025. If both fail, it returns 9999.
    ''' </summary>
    Private Function GetInventorMajorVersion() As Integer
        Try
            Dim s = _inventor.SoftwareVersion.DisplayVersion
            Dim i As Integer
            ' A DisplayVersion starting with a non-digit yields an empty string, which fails
            ' TryParse and falls through to Major.
            If Integer.TryParse(New String(s.TakeWhile(AddressOf Char.IsDigit).ToArray()), i) Then Return i
        Catch
        End Try
        Try
            Dim m = _inventor.SoftwareVersion.Major.ToString()
            Dim i As Integer
            If Integer.TryParse(m, i) Then Return 2000 + i
        Catch
        End Try
        Return 9999
    End Function

    ''' <summary>
    ''' Both branches return the same name, so any version gives it; the name must equal the
    ''' embedded resource's manifest name or CreateBOM returns False.
    ''' </summary>
    Private Function GetBomResourceNameForThisVersion() As String
        Dim v = GetInventorMajorVersion()
        ' Domyślnie używaj pliku bez sufiksu
        If v > 2020 Then
            Return "EVTAVO.BOM.xml"
        End If
        Return "EVTAVO.BOM.xml"
    End Function

End Class
