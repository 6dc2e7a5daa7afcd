' Resolves conflicts by repointing each old path in e.Mapping to its new path, then rebuilding,
' saving and re-checking the assembly. Standard mode passes the whole mapping to ResolveConflicts;
' any other mode calls ReplaceAllOccurrencesOfPath for each pair. Conflicts count as remaining if
' the structure check finds any, if any conflict group is left, or if any old path still has
' occurrences, and that result sets the buttons and the message.
Imports System.Threading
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
Imports System.Windows.Input
Imports Path = System.IO.Path
Imports File = System.IO.File
Imports System.Windows.Media.Effects

Partial Public Class ROBOCLEANER

    ''' <summary>
    ''' No Try surrounds this handler, so an exception from any step reaches the caller instead of
    ''' being written into e.
    ''' </summary>
    Private Sub ConflictResolveRequestedHandler(sender As Object, e As ConflictResolveRequestedEventArgs)

        Dim startSpinnerIndex As Integer = _currentSpinnerStage
        conflictDictionary.Clear()

        ' Keys are compared case-insensitively, so if two mapping keys differ only in case, the
        ' later value wins. conflictDictionary receives the same pairs because ResolveConflicts
        ' reads the mapping from it.
        Dim replacements As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
        For Each kvp In e.Mapping
            replacements(kvp.Key) = kvp.Value
            conflictDictionary(kvp.Key) = kvp.Value
        Next

        Dim replaceCount As Integer = 0

        If e.Mode = ConflictResolveAttemptMode.Standard Then

            Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages, "Rozwiązywanie konfliktów - próba 1...")

            replaceCount = ResolveConflicts(_inventor, builder.AssemblyDocument, conflictDictionary, True)

        Else

            Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages, "Rozwiązywanie konfliktów - próba 2...")

            ' Counts from each pair are summed into replaceCount, which appears in every message
            ' below.
            For Each kvp In replacements
                Dim oldP As String = kvp.Key
                Dim newP As String = kvp.Value

                replaceCount += ReplaceAllOccurrencesOfPath(oldP, newP)
            Next

        End If

        Spinner_UpdateProgress(100)

        ' ============================================================
        ' KLUCZ: po rozwiązaniu konfliktów trzeba przebudować strukturę,
        ' zapisać dokumenty i dopiero wtedy ponownie sprawdzić konflikty
        ' ============================================================
        Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages, "Aktualizacja struktury po rozwiązaniu konfliktów...")

        ' The rebuild must come before the save and the re-check, or the re-check would still see
        ' the old structure.
        RebuildAssemblyStructure(
        Nothing,
        Sub(p) Spinner_UpdateProgress(p),
        Sub(s) Spinner_UpdateStatus(s),
        0, 100)

        Spinner_UpdateProgress(100)

        Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages, "Zapis dokumentów po rozwiązaniu konfliktów...")
        SaveOpenDocumentsUnderCleanerWorkspace("po rozwiazaniu konfliktow")
        _needsStructureRebuildBeforeCopy = False
        Spinner_UpdateProgress(100)

        Spinner_NextStage(startSpinnerIndex, _totalSpinnerStages, "Ponowne sprawdzanie konfliktów...")

        ListView_KONFLIKTY.Items.Clear()

        Thread.Sleep(100)

        ' Emptied again so that afterwards it holds only the conflicts found by the re-check, not
        ' the requested mapping.
        conflictDictionary.Clear()

        Dim hasStillConflictsStructure As Boolean =
        CheckConflictsInList(
        builder.UniqueDocuments,
        builder.TreeRoot.FilePath,
        conflictDictionary
    )

        ' aktualizuj widok
        _conflictGroups = BuildConflictGroups(builder.UniqueDocuments,
                                          builder.TreeRoot.FilePath)

        Dim stillExistingOldPaths As New List(Of String)

        For Each oldPath As String In replacements.Keys

            Dim cnt As Integer = 0
            Try
                ' If counting throws, the value 999999 forces that path to be reported as still
                ' present.
                cnt = CountOccurrencesOfPath(oldPath)
            Catch
                cnt = 999999
            End Try

            If cnt > 0 Then
                stillExistingOldPaths.Add(Path.GetFileName(oldPath) & " - nadal występuje: " & cnt.ToString() & "x")
            End If

        Next

        Dim groupsLeft As Boolean = (_conflictGroups IsNot Nothing AndAlso _conflictGroups.Count > 0)
        Dim hasStillConflicts As Boolean = (hasStillConflictsStructure OrElse groupsLeft OrElse stillExistingOldPaths.Count > 0)

        ' Always True once this point is reached; whether the work is complete is signalled
        ' through ConflictsRemain and the message.
        e.OperationSucceeded = True
        e.ConflictsRemain = hasStillConflicts
        e.UpdatedGroups = _conflictGroups

        If hasStillConflicts Then

            DisplayConflicts(conflictDictionary)

            Btn_KONFLIKTYTAB_ROZWIĄŻ.Visibility = Visibility.Visible
            Btn_Kopiuj.Visibility = Visibility.Collapsed
            Btn_Kopiuj.IsEnabled = False

            ' The message names the leftover old files when there are any; otherwise it only
            ' states that conflicts remain.
            If stillExistingOldPaths.Count > 0 Then
                e.Message =
            "Nie wszystkie wskazane komponenty zostały faktycznie przepięte." & vbCrLf &
            "Liczba wykrytych podmian w tej próbie: " & replaceCount.ToString() & vbCrLf & vbCrLf &
            "Pozostały stare wystąpienia:" & vbCrLf &
            String.Join(vbCrLf, stillExistingOldPaths)
            Else
                e.Message =
            "Po wykonaniu operacji nadal istnieją konflikty." & vbCrLf &
            "Liczba wykrytych podmian w tej próbie: " & replaceCount.ToString()
            End If

            Spinner_UpdateStatus("Niektóre konflikty nadal istnieją.")

        Else

            ' Copying is enabled only in this branch, when no conflict of any kind is left.
            Btn_KONFLIKTYTAB_ROZWIĄŻ.Visibility = Visibility.Collapsed
            Btn_Kopiuj.Visibility = Visibility.Visible
            Btn_Kopiuj.IsEnabled = True

            e.Message = "Konflikty rozwiązane." & vbCrLf &
                    "Liczba wykrytych podmian w tej próbie: " & replaceCount.ToString()

            Spinner_UpdateStatus("Konflikty rozwiązane.")

        End If

        Spinner_UpdateProgress(100)

    End Sub

End Class
