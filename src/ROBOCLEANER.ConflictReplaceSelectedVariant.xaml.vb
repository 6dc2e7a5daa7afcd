' Replaces each selected part or assembly variant with a new copy in the sandbox workspace,
' repoints its occurrences, and reports the outcome back through the event args. Selected paths
' are trimmed and de-duplicated. Each one is then copied with ThisRule_SaveCopyWithDrawing, its
' occurrences are replaced, the structure is rebuilt, and the old path is recounted to confirm it
' is really gone. The fields _conflictReplaceModelMap, _pathsExpectedGoneAfterReplace and
' _needsStructureRebuildBeforeCopy carry this state to the rest of the class. A final rebuild,
' drawing registration, save and conflict re-check then decide whether the resolve button or the
' copy button is shown.
Imports System.Runtime.InteropServices
Imports Inventor
Imports System.IO
Imports System.Windows.Forms
Imports System.Net.Mail
Imports System.Windows.Documents
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports System.Windows.Controls.Primitives
Imports Path = System.IO.Path
Imports File = System.IO.File
Imports System.Windows.Media.Effects


Partial Public Class ROBOCLEANER
    Inherits System.Windows.Window
    Implements TeldenexWindow

    ' ============================================================
    ' "Zamień wszystkie wybrane": po zamianie sprawdza per
    ' oryginalna ścieżka, czy STARE ścieżki naprawdę zniknęły
    ' ze struktury.
    ' ============================================================
    Private Sub ConflictReplaceSelectedVariantRequestedHandler(sender As Object, e As ConflictReplaceSelectedVariantRequestedEventArgs)

        ' Captured once so every Spinner_NextStage call below advances relative to the stage this
        ' handler started at.
        Dim startSpinnerIndex As Integer = _currentSpinnerStage

        Try
            Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages,
                          "Przygotowanie listy wariantów do zamiany...")

            Dim targetPaths As New List(Of String)

            If e.SelectedPaths IsNot Nothing Then
                For Each p In e.SelectedPaths
                    If String.IsNullOrWhiteSpace(p) Then Continue For

                    Dim normalized As String = p.Trim()
                    ' The comparison ignores case and runs after trimming, so " A.ipt" and "a.IPT"
                    ' count as one entry, and the first spelling seen is kept.
                    If Not targetPaths.Any(Function(x) x.Equals(normalized, StringComparison.InvariantCultureIgnoreCase)) Then
                        targetPaths.Add(normalized)
                    End If
                Next
            End If

            ' The single SelectedPath is used only as a fallback, when SelectedPaths is null or
            ' contributes no usable entry.
            If targetPaths.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(e.SelectedPath) Then
                targetPaths.Add(e.SelectedPath.Trim())
            End If

            If targetPaths.Count = 0 Then
                ' Exceptions thrown anywhere in this Try land in the outer Catch, which sets
                ' OperationSucceeded to False and passes the exception text back as e.Message.
                Throw New Exception("Nie wskazano żadnego wariantu do zamiany.")
            End If

            ActivateSandboxProjectForConflictCopy()

            Dim workspacePath As String = GetWorkspaceForConflictCopy()
            If String.IsNullOrWhiteSpace(workspacePath) OrElse Not Directory.Exists(workspacePath) Then
                Throw New Exception("Nie można ustalić folderu roboczego dla operacji Zamień zaznaczone.")
            End If

            Dim copier As New ThisRule_SaveCopyWithDrawing(_inventor)
            copier.TargetWorkspacePath = workspacePath

            Spinner_UpdateProgress(100)
            Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages,
                          "Tworzenie kopii i przepinanie wystąpień...")

            Dim replacedVariants As Integer = 0
            Dim replacedOccurrences As Integer = 0
            Dim failedItems As New List(Of String)
            Dim stillOldItems As New List(Of String)

            Dim totalCount As Integer = targetPaths.Count
            Dim doneCount As Integer = 0

            For Each targetPath In targetPaths
                doneCount += 1

                Try
                    Spinner_UpdateStatus(
                    $"Zamiana wariantu {doneCount}/{totalCount}: {Path.GetFileName(targetPath)}")

                    ' Progress shown before the item is processed. For example, item 3 of 4 gives
                    ' (2/4)*100 = 50, and the end of the loop body then raises it to 75.
                    Dim pct As Integer =
                    CInt(((doneCount - 1) / CDbl(totalCount)) * 100)
                    Spinner_UpdateProgress(pct)

                    If String.IsNullOrWhiteSpace(targetPath) Then
                        failedItems.Add("(pusta ścieżka)")
                        Continue For
                    End If

                    If Not File.Exists(targetPath) Then
                        failedItems.Add($"{Path.GetFileName(targetPath)} - plik nie istnieje")
                        Continue For
                    End If

                    ' The extension is lowered first, so ".IPT" and ".Iam" are accepted as well.
                    Dim ext As String = Path.GetExtension(targetPath).ToLowerInvariant()
                    If ext <> ".ipt" AndAlso ext <> ".iam" Then
                        failedItems.Add($"{Path.GetFileName(targetPath)} - nieobsługiwany typ pliku")
                        Continue For
                    End If

                    ' Only the first matching occurrence is handed to the copier; every other
                    ' occurrence of the same file is repointed later by
                    ' ReplaceAllOccurrencesOfPath.
                    Dim targetOccurrence As ComponentOccurrence =
                    FindFirstOccurrenceByFullPath(targetPath)

                    If targetOccurrence Is Nothing Then
                        failedItems.Add($"{Path.GetFileName(targetPath)} - nie znaleziono wystąpienia w złożeniu")
                        Continue For
                    End If

                    ' The owning assembly is taken before the copy so it can be saved between the
                    ' copy and the replacement step.
                    Dim occAsm As AssemblyDocument =
                    GetOwnerAssemblyFromOccurrence(targetOccurrence)

                    ' The sandbox project and target folder are set again before every copy, not
                    ' just once, so each Start_Automatic call runs with both in place.
                    ActivateSandboxProjectForConflictCopy()
                    copier.TargetWorkspacePath = workspacePath

                    ' Returns the new model path. An empty result, or a path with no file behind
                    ' it, is counted as a failed item and nothing is replaced.
                    Dim newModelPath As String =
                    copier.Start_Automatic(targetOccurrence, "KONFLIKT")

                    If String.IsNullOrWhiteSpace(newModelPath) OrElse
                   Not File.Exists(newModelPath) Then

                        failedItems.Add(
                        $"{Path.GetFileName(targetPath)} - nie udało się utworzyć kopii")
                        Continue For
                    End If

                    ' Mapowanie konieczne, bo przy replace + złożenie + rebuild
                    ' starych wystąpień już nie ma.
                    _pathsExpectedGoneAfterReplace.Add(targetPath)
                    _conflictReplaceModelMap(targetPath) = newModelPath

                    ' A drawing is registered only when a verified file exists for the new model.
                    ' The registrations are applied after the rebuild of this item and again after
                    ' the final rebuild.
                    Dim newDrawingPath As String =
                    FindVerifiedDrawingForModelAfterConflictReplace(newModelPath)

                    If Not String.IsNullOrWhiteSpace(newDrawingPath) AndAlso
                   File.Exists(newDrawingPath) Then

                        RegisterConflictReplaceDrawing(newModelPath, newDrawingPath)
                    End If

                    ' NewPath keeps only the first successful copy; every old-to-new pair is
                    ' recorded in NewPaths, and an existing key is left unchanged.
                    If String.IsNullOrWhiteSpace(e.NewPath) Then
                        e.NewPath = newModelPath
                    End If

                    If Not e.NewPaths.ContainsKey(targetPath) Then
                        e.NewPaths.Add(targetPath, newModelPath)
                    End If

                    ' Save errors are swallowed so the replacement still proceeds.
                    Try
                        If occAsm IsNot Nothing Then
                            occAsm.Save()
                        End If
                    Catch
                    End Try

                    Dim replaced As Integer =
                    ReplaceAllOccurrencesOfPath(targetPath, newModelPath)

                    ' Summed over all items for the "Podmieniono pozostałe wystąpienia" line of
                    ' the summary.
                    replacedOccurrences += replaced

                    Try
                        SaveOpenDocumentsUnderCleanerWorkspace(
                        $"po Zamien zaznaczone - {Path.GetFileName(targetPath)}")
                    Catch
                    End Try

                    Try
                        ' The structure is rebuilt after each item so that CountOccurrencesOfPath
                        ' below counts against the updated structure.
                        RebuildAssemblyStructure(
                        Nothing,
                        Sub(p) Spinner_UpdateProgress(p),
                        Sub(s) Spinner_UpdateStatus(s),
                        0, 100)
                    Catch exRebuild As Exception
                        ' The flag marks that the structure must be rebuilt before copying. The
                        ' item goes to stillOldItems rather than failedItems, and its
                        ' remaining-occurrence check is skipped.
                        _needsStructureRebuildBeforeCopy = True
                        stillOldItems.Add(
                        $"{Path.GetFileName(targetPath)} - podmieniono, ale nie udało się przebudować struktury po tej zamianie: {exRebuild.Message}")
                        Continue For
                    End Try

                    Try
                        ApplyConflictReplaceDrawingRegistrations()
                    Catch
                    End Try

                    ' Cleared only after this item's rebuild succeeded.
                    _needsStructureRebuildBeforeCopy = False

                    Dim remainCount As Integer =
                    CountOccurrencesOfPath(targetPath)

                    ' An item counts as replaced only when none of its old occurrences remain;
                    ' otherwise it is reported with its remaining count.
                    If remainCount > 0 Then
                        stillOldItems.Add(
                        $"{Path.GetFileName(targetPath)} - po zamianie nadal występuje w złożeniu: {remainCount}x")
                    Else
                        _conflictReplaceModelMap(targetPath) = newModelPath
                        replacedVariants += 1
                    End If

                    Spinner_UpdateProgress(
                    CInt((doneCount / CDbl(totalCount)) * 100))

                Catch ex As Exception
                    ' A failure in one item is recorded and the loop moves on to the next path.
                    failedItems.Add($"{Path.GetFileName(targetPath)} - {ex.Message}")
                End Try
            Next

            ' If no variant was verified as replaced, the whole operation fails. The message lists
            ' failedItems but not stillOldItems, and replacements already saved stay in place.
            If replacedVariants = 0 Then
                Throw New Exception(
                "Nie udało się zamienić żadnego zaznaczonego wariantu." &
                If(failedItems.Count > 0,
                   vbCrLf & vbCrLf & String.Join(vbCrLf, failedItems),
                   ""))
            End If

            Spinner_UpdateProgress(100)
            Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages,
                          "Aktualizacja struktury po zamianach...")

            RebuildAssemblyStructure(
            Nothing,
            Sub(p) Spinner_UpdateProgress(p),
            Sub(s) Spinner_UpdateStatus(s),
            0, 100)

            Spinner_UpdateProgress(100)
            Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages,
                          "Zapis dokumentów i rejestracja rysunków...")

            ApplyConflictReplaceDrawingRegistrations()

            SaveOpenDocumentsUnderCleanerWorkspace("po Zamien zaznaczone")
            _needsStructureRebuildBeforeCopy = False

            Spinner_UpdateProgress(100)
            Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages,
                          "Ponowne sprawdzanie konfliktów...")

            ' Emptied so CheckConflictsInList refills it with only the conflicts found after the
            ' replacements.
            conflictDictionary.Clear()

            Dim hasConflicts As Boolean =
            CheckConflictsInList(builder.UniqueDocuments, builder.TreeRoot.FilePath, conflictDictionary)

            _conflictGroups = BuildConflictGroups(builder.UniqueDocuments, builder.TreeRoot.FilePath)

            ' In the partial-result branch the resolve button is shown and copying is blocked,
            ' whatever hasConflicts says; the message lists only stillOldItems, and
            ' DisplayConflicts is not called.
            If stillOldItems.Count > 0 Then

                e.OperationSucceeded = (replacedVariants > 0 OrElse e.NewPaths.Count > 0)
                e.ConflictsRemain = True
                e.UpdatedGroups = _conflictGroups

                _needsStructureRebuildBeforeCopy = False

                e.Message =
                "Operacja wykonała część zamian, ale nie wszystkie stare wystąpienia zostały przepięte." & vbCrLf & vbCrLf &
                String.Join(vbCrLf, stillOldItems)

                Btn_KONFLIKTYTAB_ROZWIĄŻ.Visibility = Visibility.Visible
                Btn_Kopiuj.Visibility = Visibility.Collapsed
                Btn_Kopiuj.IsEnabled = False

                Spinner_UpdateProgress(100)
                ' Leaves the Try block, skipping the summary and the button logic below.
                Exit Try
            End If

            e.OperationSucceeded = True
            e.ConflictsRemain = hasConflicts
            e.UpdatedGroups = _conflictGroups
            _needsStructureRebuildBeforeCopy = False

            ' For example, 2 of 3 verified variants with 5 replaced occurrences gives "Zamieniono
            ' warianty: 2/3" and "Podmieniono pozostałe wystąpienia: 5".
            Dim summary As String =
            "Zamieniono warianty: " & replacedVariants.ToString() & "/" & totalCount.ToString() & vbCrLf &
            "Podmieniono pozostałe wystąpienia: " & replacedOccurrences.ToString()

            If failedItems.Count > 0 Then
                summary &= vbCrLf & vbCrLf &
                       "Pominięte / błędne:" & vbCrLf &
                       String.Join(vbCrLf, failedItems)
            End If

            ' Copying is enabled only when the re-check finds no conflicts; otherwise the conflict
            ' list is redrawn and the resolve button is shown instead.
            If hasConflicts Then
                DisplayConflicts(conflictDictionary)

                Btn_KONFLIKTYTAB_ROZWIĄŻ.Visibility = Visibility.Visible
                Btn_Kopiuj.Visibility = Visibility.Collapsed
                Btn_Kopiuj.IsEnabled = False

                e.Message = summary & vbCrLf & vbCrLf & "Pozostały konflikty."
                Spinner_UpdateStatus("Zamiany zakończone. Pozostały konflikty.")
            Else
                Btn_KONFLIKTYTAB_ROZWIĄŻ.Visibility = Visibility.Collapsed
                Btn_Kopiuj.Visibility = Visibility.Visible
                Btn_Kopiuj.IsEnabled = True

                e.Message = summary & vbCrLf & vbCrLf & "Konflikty rozwiązane."
                Spinner_UpdateStatus("Zamiany zakończone. Konflikty rozwiązane.")
            End If

            Spinner_UpdateProgress(100)

        Catch ex As Exception
            e.OperationSucceeded = False
            e.Message = ex.Message
        End Try

    End Sub
End Class
