' Runs the window's copy operation: copies the assembly's files into a new project folder, closes
' the source documents, then takes one of two branches. The plain-copy branch restores the
' original Inventor project and removes the sandbox. The rename branch registers and activates a
' new .ipj, swaps references, renames the files, and reopens, rebuilds and displays the renamed
' main assembly. Steps report through LogStep, the Spinner_* progress calls and a stage counter,
' and most are wrapped in WykonajBezpiecznie inside their own Try, whose Catch either stops the
' run or only logs. Fields of the partial class such as builder, documentNewPaths,
' documentNewNames, newFolderPath and userPrefix are filled by earlier steps and read by later
' ones, and the outer Finally always takes Inventor out of silent mode and shows the Close button.
Imports System.Collections.ObjectModel
Imports System.IO

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions ' <- do wyrażeń regularnych
Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Threading
Imports Inventor
Imports Newtonsoft.Json
Imports RibbonAddIn
Imports System.Windows.Interop


Partial Public Class ROBOCLEANER
    Inherits Window

    ''' <summary>
    ''' Returns nothing to its caller; success or failure shows only through message boxes, the log
    ''' file and which buttons, tabs and views of the window end up visible or enabled. Every Exit
    ''' Sub below still passes through the outer Finally.
    ''' </summary>
    Private Sub StartCopyProcess()
        Try

            ' Silent mode keeps Inventor from raising prompts while documents are closed, opened
            ' and saved below; it is switched off again on both success paths, in the outer Catch
            ' and in Finally.
            If Not _inventor.SilentOperation Then _inventor.SilentOperation = True
            ' Plain copy is chosen only when radioOption3 is checked and the project is new; every
            ' other combination takes the rename path. For example, radioOption3 checked while
            ' continuing an existing project still gives useSmartRename = True.
            Dim useSmartRename As Boolean = Not radioOption3.IsChecked.GetValueOrDefault(False) OrElse Not isNewProject

            ' currentStage and totalStages are passed together to each Spinner_NextStage call, so
            ' the count has to be taken for the same branch that actually runs.
            Dim totalStages As Integer = GetCopyProcessStageCount(useSmartRename)
            Dim currentStage As Integer = 0

            ClearLogStep()
            LogStep("Start główny StartCopyProcess", "Btn_KOPIUJ_log.txt")
            Dispatcher.Invoke(Sub()
                                  Btn_Kopiuj.Visibility = Visibility.Hidden

                              End Sub)
            ' Read now, while the source assembly is still open; the closing steps below end that
            ' document, and the name is reapplied to the renamed assembly near the end.
            Dim currentDesignViewName As String = GetActiveDesignViewName(builder.AssemblyDocument) ' Pobranie aktualnego widoku reprezentacji

            LogStep("Try: Rozwiązywanie konfliktów additional refs w sandboxie", "Btn_KOPIUJ_log.txt")

            ' 0. Jednorazowe naprawy referencji dodatkowych (zanim cokolwiek zajrzy w plik)
            Spinner_UpdateStatus("Rozwiązywanie konfliktów additional refs w sandboxie...")
            ' Runs before any copying so the copy step already sees the resolved
            ' additional-reference names; it has no local Try, so an exception that escapes goes
            ' straight to the outer handler.
            ResolveAdditionalReferenceNameConflictsInsideSandbox(Me.builder, Sub(s) Spinner_UpdateStatus(s))


            ' 1. KOPIOWANIE PLIKÓW (WSPÓLNE DLA OBU OPCJI)
            Dim failNow = False
            Try
                LogStep("Try: Kopiowanie plików", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Kopiowanie plików...")
                ' The lambda sets failNow instead of exiting, because Exit Sub inside a lambda
                ' only leaves the lambda; the flag is read after WykonajBezpiecznie returns. For a
                ' new project the name is taken from the prefix box before the folder is created,
                ' and an empty documentNewPaths map after copying means nothing was mapped, so the
                ' run stops.
                WykonajBezpiecznie(
            Sub()
                ' Budowanie nowego pliku nazwa projektu
                If isNewProject Then
                    fullName = txt_PrefixUzytkownika.Text.Trim()
                End If

                ' Tworzymy nowy folder dla użytkownika
                newFolderPath = CreateNewProjectFolder(builder)

                ' Kopiujemy pliki: normalne (przy zmianie nazw przez folder TEMP), kupne, odniesienia, dane wejściowe i rysunki
                CopyFilesToSelectedFolder(newFolderPath, activeAssemblyDoc, userPrefix, useSmartRename, Sub(p) Spinner_UpdateProgress(p), Sub(s) Spinner_UpdateStatus(s))

                ' Słownik: starePełnaŚcieżka -> nowaPełnaŚcieżka (documentNewPaths)
                failNow = documentNewPaths.Count = 0

            End Sub,
            "Błąd podczas kopiowania plików."
        )
                If failNow Then Exit Sub
            Catch ex As Exception
                ' Only reached when an exception leaves WykonajBezpiecznie; the tabs and conflict
                ' list are re-enabled so the user can inspect the conflicts and then close the
                ' window.
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex1.GetType().Name}: {ex1.Message}")
                                      MessageBox.Show($"Błąd podczas kopiowania plików: {ex1.Message}", "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
                                      Btn_Kopiuj.Visibility = Visibility.Hidden
                                      Btn_ZAMKNIJ.Visibility = Visibility.Visible
                                      ZAKŁADKI.Visibility = Visibility.Visible
                                      TabItem_KONFLIKTY.IsEnabled = True
                                      ListView_KONFLIKTY.IsEnabled = True
                                  End Sub)
                Exit Sub
            End Try
            If failNow Then Exit Sub

            ' --- zamykanie dokumentów źródłowych ---
            Spinner_NextStage(currentStage, totalStages, "Zamykanie dokumentów źródłowych...") '  aktualizacja
            ' Closing the active document and then all documents releases the source files before
            ' the project is switched or folders are cleaned. Failures in either step are only
            ' logged as warnings, and the run continues.
            Try
                LogStep("TRY: Zamykanie aktywnego dokumentu", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Zamykanie aktywnego dokumentu...")
                WykonajBezpiecznie(
                    Sub()
                        If _inventor.ActiveDocument IsNot Nothing Then
                            CType(_inventor.ActiveDocument, Inventor.Document).Close(False)
                        End If
                    End Sub,
                    "Błąd podczas zamykania aktywnego dokumentu."
                )
                Spinner_UpdateProgress(50)
            Catch ex As Exception
                Dim ex2 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Ostrzeżenie: {ex2.GetType().Name}: {ex2.Message}")
                                  End Sub)
            End Try

            Try
                LogStep("TRY: Zamykanie wszystkich dokumentów", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Zamykanie wszystkich dokumentów...")
                WykonajBezpiecznie(
                    Sub()
                        _inventor.Documents.CloseAll(False)
                    End Sub,
                    "Błąd podczas zamykania wszystkich dokumentów."
                )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex3 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Ostrzeżenie: {ex3.GetType().Name}: {ex3.Message}")
                                  End Sub)
            End Try





            ' 2. ROZDZIELENIE LOGIKI
            If Not useSmartRename Then

                ' --- OPCJA 1: KOPIUJ BEZ TWORZENIA PROJEKTU INVENTORA ---

                Try

                    Dim ipjPath As String ' <-- lokalna zmienna tylko tutaj

                    Spinner_NextStage(currentStage, totalStages, "Przygotowanie projektu bez zmiany nazw...")

                    ' Ustawienie ścieżki folderu głównego projektu:
                    sciezkaFolderuGlownego = System.IO.Path.GetDirectoryName(newFolderPath)

                    ' Budowa ścieżki do IPJ
                    ipjPath = System.IO.Path.Combine(newFolderPath, $"{System.IO.Path.GetFileName(newFolderPath)}.ipj")
                    ' Plain copy gives the copied folder no Inventor project of its own, so its
                    ' .ipj is deleted. The file name follows the folder: a newFolderPath ending in
                    ' \ABC gives \ABC\ABC.ipj. The parent of newFolderPath is stored as the main
                    ' folder path just above.
                    LogStep("TRY: Usuwanie pliku .ipj", "Btn_KOPIUJ_log.txt")
                    Spinner_UpdateStatus("Usuwanie pliku projektu (.ipj)...")
                    WykonajBezpiecznie(
                        Sub()
                            System.IO.File.Delete(ipjPath)
                        End Sub,
                        "Błąd podczas usuwania pliku projektu (.ipj)."
                    )
                    ' Kopia bez zmiany nazw nie zakłada projektu: wraca projekt aktywny przed otwarciem okna, a
                    ' piaskownica i jej projekt znikają tym samym krokiem co przy zmianie nazw.
                    LogStep("TRY: Przywrócenie projektu i usunięcie piaskownicy", "Btn_KOPIUJ_log.txt")
                    WykonajBezpiecznie(
                        Sub()
                            ' The project that was active before the window opened is found by
                            ' comparing each registered project's file with _sourceProjectIpjPath
                            ' through SamePathForConflictReplace, and it is activated before the
                            ' sandbox is removed. If no project matches, nothing is activated and
                            ' the clean-up still runs.
                            For Each p As DesignProject In _inventor.DesignProjectManager.DesignProjects
                                If SamePathForConflictReplace(p.FullFileName, _sourceProjectIpjPath) Then p.Activate(True)
                            Next
                            CleanUpProjectFolders(newFolderPath, Sub(percent) Spinner_UpdateProgress(percent), Sub(status) Spinner_UpdateStatus(status))
                        End Sub,
                        "Błąd podczas usuwania piaskownicy."
                    )
                    Spinner_UpdateProgress(100)
                Catch ex As Exception
                    ' A failure in the plain-copy preparation stops the run with only a log entry
                    ' and no message box; the outer Finally still restores silent mode and the
                    ' Close button.
                    Dim ex4 As Exception = ex
                    Dispatcher.Invoke(Sub()
                                          LogCleanerDebug($"StartCopyProcess: {ex4.GetType().Name}: {ex4.Message}")
                                      End Sub)
                    Exit Sub
                End Try

                Spinner_NextStage(currentStage, totalStages, "Finalizacja operacji...")

                LogStep("TRY: Aktualizacja GUI przy opcji 'Kopiuj bez zmian nazw'", "Btn_KOPIUJ_log.txt")


                ' The tabs and the conflict list are disabled so the finished copy cannot be
                ' reworked from this window, leaving only Close. Silent mode is dropped before
                ' Activate and the success message, so Inventor is interactive again by the time
                ' the user sees it.
                Try
                    Dispatcher.Invoke(Sub()
                                          ZAKŁADKI.IsEnabled = False
                                          TabItem_KONFLIKTY.IsEnabled = False
                                          ListView_KONFLIKTY.IsEnabled = False
                                          Btn_ZAMKNIJ.Visibility = Visibility.Visible
                                      End Sub)
                    _inventor.SilentOperation = False
                    Spinner_UpdateProgress(100)

                    ' OKIENKO SUKCESU – NA SAMYM KOŃCU
                    Dispatcher.Invoke(Sub()
                                          Activate()
                                          MessageBox.Show("Operacja zakończona pomyślnie", "Sukces", MessageBoxButton.OK, MessageBoxImage.Information)
                                      End Sub)

                Catch ex As Exception
                    Dim ex5 As Exception = ex
                    Dispatcher.Invoke(Sub()
                                          LogCleanerDebug($"StartCopyProcess: {ex5.GetType().Name}: {ex5.Message}")
                                      End Sub)

                Finally

                End Try

                ' Ends the plain-copy branch; everything below belongs to the rename path.
                Return
            End If

            ' 3. DALSZA CZĘŚĆ KODU (opcja 2 i dla nowych projektów)

            ' 3a. USUNIĘCIE ŚCIEŻEK FindIt/3DFindIt Z .ipj (PRZED DODANIEM PROJEKTU)
            Dim ipjPathFindIt As String = System.IO.Path.Combine(newFolderPath, $"{userPrefix}.ipj")
            ' On the rename path the .ipj is named after userPrefix, e.g. TEST10 gives
            ' newFolderPath\TEST10.ipj, unlike the folder-named file deleted in plain copy. The
            ' FindIt paths are stripped while the file is not yet registered with Inventor, and a
            ' failure here stops the run.
            Try
                LogStep("TRY: Usuwanie ścieżki 3DFindIt z .ipj", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Czyszczenie pliku projektu (.ipj)...")
                WykonajBezpiecznie(
        Sub()
            RemoveFindItPathFromIpjForCopier(ipjPathFindIt)
        End Sub,
        "Błąd podczas usuwania ścieżki 3DFindIt z pliku projektu (.ipj)."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex6 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex6.GetType().Name}: {ex6.Message}")
                                  End Sub)
                Exit Sub
            End Try

            ' 3b. DODANIE I AKTYWACJA PROJEKTU INVENTORA 
            Spinner_NextStage(currentStage, totalStages, "Dodawanie i aktywacja projektu Inventora...")
            Dim projectManager As DesignProjectManager = _inventor.DesignProjectManager
            Try
                LogStep("TRY: Dodawanie projektu Inventora", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Dodawanie projektu Inventora...")
                WykonajBezpiecznie(
        Sub()
            ' Registers the cleaned .ipj with Inventor; it has to be registered before the lookup
            ' by name below can find it.
            projectManager.DesignProjects.AddExisting(ipjPathFindIt)
        End Sub,
        "Błąd podczas dodawania projektu Inventora (.ipj)."
    )
                Spinner_UpdateProgress(50)
            Catch ex As Exception
                Dim ex7 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex7.GetType().Name}: {ex7.Message}")
                                  End Sub)
                Exit Sub
            End Try
            Dim designProject As DesignProject = Nothing
            Try
                LogStep("TRY: Aktywacja projektu Inventora", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Aktywacja nowego projektu...")
                WykonajBezpiecznie(
        Sub()
            ' The lookup uses userPrefix as the project name, so it relies on the registered
            ' project carrying the same name as the .ipj built from userPrefix above. A failed
            ' lookup or activation that escapes WykonajBezpiecznie stops the run.
            designProject = projectManager.DesignProjects.Item(userPrefix)
            designProject.Activate()
        End Sub,
        "Błąd podczas aktywowania projektu Inventora."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex8 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex8.GetType().Name}: {ex8.Message}")
                                  End Sub)
                Exit Sub
            End Try

            ' === TWORZYMY ŚCIEŻKĘ DO NOWEGO GŁÓWNEGO ZŁOŻENIA
            Dim newMainAssemblyPath As String = String.Empty
            Try
                LogStep("TRY: Tworzenie ścieżki do nowego złożenia", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Tworzenie ścieżki do nowego złożenia...")

                WykonajBezpiecznie(
        Sub()
            ' The tree root is repointed to the copied main assembly so later steps that read
            ' TreeRoot see the new location. FileLocation keeps a trailing backslash, so
            ' C:\P\X.iam gives C:\P\ with FinalName X.iam. An empty path leaves the root
            ' unchanged, and the run still continues.
            newMainAssemblyPath = GetNewMainAssemblyPathFromMap()

            If Not String.IsNullOrEmpty(newMainAssemblyPath) AndAlso builder.TreeRoot IsNot Nothing Then
                ' Ustawiamy lokalizację i nazwę w korzeniu drzewka
                builder.TreeRoot.FilePath = newMainAssemblyPath
                builder.TreeRoot.FileLocation = $"{System.IO.Path.GetDirectoryName(newMainAssemblyPath)}\"
                builder.TreeRoot.FinalName = System.IO.Path.GetFileName(newMainAssemblyPath)

                Dim newFullName As String = builder.TreeRoot.FilePath
                Dim oldFullName As String = builder.TreeRoot.FileNameFull

                Spinner_UpdateStatus("Aktualizacja odniesień BOM i lokalizacji...")
            End If
        End Sub,
        "Błąd podczas tworzenia ścieżki do nowego głównego złożenia."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex9 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex9.GetType().Name}: {ex9.Message}")
                                  End Sub)
                Exit Sub
            End Try

            ' 4a. === AKTUALIZACJA ODNIESIEŃ BOM I LOKALIZACJI ===

            Try
                LogStep("TRY: Aktualizacja odniesień BOM i lokalizacji", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Aktualizacja odniesień BOM i lokalizacji...")

                WykonajBezpiecznie(
        Sub()
            If Not String.IsNullOrEmpty(newMainAssemblyPath) AndAlso builder.TreeRoot IsNot Nothing Then
                Dim newFullName As String = builder.TreeRoot.FilePath
                Dim oldFullName As String = builder.TreeRoot.FileNameFull
                Dim oldRFN As String = System.IO.Path.GetFileNameWithoutExtension(oldFullName)
                Dim newRFN As String = System.IO.Path.GetFileNameWithoutExtension(newFullName)


            End If
        End Sub,
        "Błąd podczas aktualizacji odniesień BOM lub ścieżek."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex10 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex10.GetType().Name}: {ex10.Message}")
                                  End Sub)
                Exit Sub
            End Try
            ' === PODMIANA REFERENCJI - NAJWAZNIEJSZE!!!! ===
            Dim newMainAssemblyDoc As AssemblyDocument = Nothing

            Try
                LogStep("TRY: Podmiana referencji – etap 1", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Podmiana referencji w złożeniu...")

                WykonajBezpiecznie(
        Sub()
            ' Repoints assembly references to the copies, then keeps builder.AssemblyDocument as
            ' newMainAssemblyDoc so it can be closed and released once renaming is done.
            ReplaceReferencesInAssemblies()
            newMainAssemblyDoc = CType(builder.AssemblyDocument, AssemblyDocument)
        End Sub,
        "Błąd podczas podmiany referencji w złożeniach."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex11 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex11.GetType().Name}: {ex11.Message}")
                                  End Sub)
                Exit Sub
            End Try
            Spinner_NextStage(currentStage, totalStages, "Aktualizacja miniatur i drzewa po kopiowaniu...")


            Try
                LogStep("TRY: Aktualizacja miniatur po pierwszym kopiowaniu", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Aktualizacja miniatur po kopiowaniu...")
                WykonajBezpiecznie(
        Sub()
            ' Thumbnail keys for builder.UniqueDocuments are moved with documentNewPaths, the
            ' old-to-new full path map. A failure here stops the run, even though it is logged
            ' with the warning prefix.
            thumbGen.UpdateThumbnailKeys(documentNewPaths, builder.UniqueDocuments)
        End Sub,
        "Błąd podczas aktualizacji miniatur po kopiowaniu."
    )
            Catch ex As Exception
                Dim exx As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Ostrzeżenie: {exx.GetType().Name}: {exx.Message}")
                                  End Sub)
                Exit Sub
            End Try
            ' --- NOWE MIEJSCE BUDOWY DRZEWA DLA OPCJI 2 ---
            Try
                LogStep("TRY: Budowanie struktury drzewa po kopiowaniu", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Budowanie struktury drzewa po kopiowaniu...")
                WykonajBezpiecznie(
        Sub()
            ' The builder collections passed to the renamer below, such as AllDocumentsSorted,
            ' NormalParts and ChildParentMap, are read only after this rebuild from the
            ' re-referenced assembly.
            builder.BudujDrzewoZlozenia(builder.AssemblyDocument)
        End Sub,
        "Błąd podczas budowania struktury drzewa złożenia."
    )
                Spinner_UpdateProgress(100)

            Catch ex As Exception
                Dim exx As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Ostrzeżenie: {exx.GetType().Name}: {exx.Message}")
                                  End Sub)
                Exit Sub
            End Try
            ' === USUWANIE CECH PO EOP W NORMAL PARTS (po stworzeniu drzewa, przed zmianą nazw) ===
            If My.Settings.CleanFeaturesAfterEOP Then
                ' Optional, controlled by the CleanFeaturesAfterEOP setting, and run after the
                ' tree rebuild because it uses builder.NormalPartsDocuments. With no local Try, an
                ' exception that escapes WykonajBezpiecznie ends in the outer handler, which
                ' closes the documents and shows the critical error.
                LogStep("TRY: Czyszczenie cech poniżej EOP w częściach", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Usuwanie cech poniżej znacznika końca części...")
                WykonajBezpiecznie(
                Sub()
                    DeleteBelowEOPForNormalParts(_inventor, builder.NormalPartsDocuments, Sub(p) Spinner_UpdateProgress(p), Sub(s) Spinner_UpdateStatus(s))
                End Sub,
                "Błąd podczas usuwania cech poniżej znacznika końca części."
            )
                Spinner_UpdateProgress(100)
            End If
            Spinner_NextStage(currentStage, totalStages, "Analiza prefixu i przygotowanie renamera...")
            ' ========================================================================
            ' === ANALIZA PREFIXU I PRZYGOTOWANIE RENAMERA (na starym kodzie!) ===
            ' ========================================================================
            Dim detectedPrefix As String = String.Empty
            ' Taken from TreeRoot.FilePath as it stands after the rebuild; only the continuation
            ' branch below reads it.
            Dim FileNameWithoutExtension As String = System.IO.Path.GetFileNameWithoutExtension(builder.TreeRoot.FilePath)
            Dim renamerPrefix As String = ""
            Dim detectedMode As Boolean = False ' False = PL, True = ENG

            Try
                Spinner_UpdateStatus("Analiza prefixu i trybu...")
                ' New project: the prefix comes from the text box, and the mode from the radio
                ' buttons, with radioOption1 giving PL (False) and radioOption2 giving ENG (True).
                ' If neither is checked the mode stays PL. radioOption3 cannot be checked here,
                ' because with a new project it selects plain copy.
                If isNewProject Then
                    LogStep("TRY: Detekcja prefixu i trybu (nowy projekt)", "Btn_KOPIUJ_log.txt")
                    renamerPrefix = txt_PrefixUzytkownika.Text.Trim()
                    ' A blank prefix stops the run before any renaming, even though the files have
                    ' already been copied and the project activated.
                    If String.IsNullOrWhiteSpace(renamerPrefix) Then
                        Dispatcher.Invoke(
                            Sub()
                                MessageBox.Show("Prefix użytkownika nie może być pusty!", "Błąd prefixu", MessageBoxButton.OK, MessageBoxImage.Error)
                            End Sub
                        )
                        Exit Sub
                    End If

                    If radioOption1.IsChecked.GetValueOrDefault(False) Then
                        detectedMode = False ' PL
                    ElseIf radioOption2.IsChecked.GetValueOrDefault(False) Then
                        detectedMode = True ' ENG
                    End If
                Else
                    LogStep("TRY: Detekcja prefixu i trybu (kontynuacja projektu)", "Btn_KOPIUJ_log.txt")
                    ' --- KONTYNUACJA NIE-NOWEGO PROJEKTU: wyciągnij prefix i tryb z istniejącego głównego złożenia ---
                    ' Zakładamy, że w builder.TreeRoot.FilePath mamy już zapisane stare złożenie np. "TEST10-A001 SZ.iam"
                    If FileNameWithoutExtension.Contains("-") Then
                        ' Wytnij prefix (tu na przykład "TEST10")
                        Dim parts() As String = FileNameWithoutExtension.Split("-"c)
                        ' Continuation: the prefix is the text before the first hyphen, and ENG is
                        ' chosen only when the second segment is exactly A plus three digits. For
                        ' example, TEST10-A001 gives prefix TEST10 and ENG, while TEST10-A001 SZ
                        ' gives TEST10 and PL, because the second segment is A001 SZ. A name with
                        ' no hyphen leaves the prefix empty and the mode PL.
                        renamerPrefix = parts(0)
                        ' Sprawdź czy po myślniku jest A### i czy jest z .
                        If (parts.Length > 1) AndAlso System.Text.RegularExpressions.Regex.IsMatch(parts(1), "^A\d{3}$") Then ' sprawdzamy czy drugi człon to A003 (np. A001 do A999)
                            detectedMode = True
                        End If
                        ' Runs after the pattern check, so a dot anywhere in the name overrides a
                        ' matching segment: TEST.10-A001 has second segment A001, so it first
                        ' becomes ENG, and then the dot sets it back to PL.
                        If FileNameWithoutExtension.Contains(".") Then
                            detectedMode = False
                        End If
                    End If
                End If

                ' Marks the end of detection; renamer setup continues on the same stage, at 65 and
                ' then 100.
                Spinner_UpdateProgress(30)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Błąd detekcji trybu/prefixu: {ex1.GetType().Name}: {ex1.Message}")
                                      MessageBox.Show($"Błąd w detekcji trybu/prefixu: {ex1.Message}", "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
                                  End Sub)
                Exit Sub
            End Try
            ' Tworzenie SmartRenameEngine... i reszta logiki jak wcześniej:
            Dim renamer As RenameFilesSmart = Nothing
            Try
                LogStep("TRY: Inicjalizacja RenameFilesSmart", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Przygotowanie renamera...")
                WykonajBezpiecznie(
        Sub()
            ' The renamer gets the prefix and mode detected above, the builder's collections from
            ' the post-copy tree and the PartsAngle text as typed. A construction failure stops
            ' the run.
            renamer = New RenameFilesSmart(
                _inventor,
                builder.AllDocumentsSorted,
                builder.NormalParts,
                PartsAngle.Text.Trim(),
                builder.AllAssemblyDocuments,
                builder.TopAssemblyPaths,
                builder.TreeRoot,
                renamerPrefix,
                detectedMode
            )
        End Sub,
        "Błąd podczas inicjalizacji narzędzia RenameFilesSmart."
    )
                Spinner_UpdateProgress(65)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
                Exit Sub
            End Try

            Try
                LogStep("TRY: Detekcja nazw do zmiany", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Wykrywanie nazw dla kontynuacji...")
                WykonajBezpiecznie(
        Sub()
            ' Collects the names already used in parts and assemblies. Unlike the neighbouring
            ' steps, a failure here does not stop the run, so renaming goes ahead with whatever
            ' usedNames holds.
            renamer.DetectUsedNamesForContinuation(docs:=builder.AllPartDocuments, asms1:=builder.AllAssemblyDocuments, isNewProject:=isNewProject)
        End Sub,
        "Błąd podczas detekcji używanych nazw."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
            End Try


            Try
                LogStep("TRY: Zmiana nazw plików", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Zmiana nazw plików...")


                WykonajBezpiecznie(
        Sub()
            ' Renames using the shared usedNames, the sorted documents, the child-to-parent map,
            ' the copied folder and userPrefix; a failure stops the run.
            renamer.ApplySmartRenaming(usedNames, builder.AllDocumentsSorted, asmMap:=builder.ChildParentMap, oldCopyPath:=newFolderPath, newName:=userPrefix)
        End Sub,
        "Błąd podczas zmiany nazw plików."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
                Exit Sub
            End Try
            ' --------- ZAMKNIĘCIE nowego złożenia po zmianie nazw plików ---------
            Try
                LogStep("TRY: Zamykanie nowego złożenia po zmianach", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Zamykanie nowego złożenia po zmianach...")

                WykonajBezpiecznie(
        Sub()
            If newMainAssemblyDoc IsNot Nothing Then
                ' The renamed main assembly is closed here, so this document no longer holds its
                ' files open when the maps are updated and the files are copied below.
                newMainAssemblyDoc.Close(True)
            End If
        End Sub,
        "Błąd podczas zamykania dokumentu po zmianach."
    )
                Spinner_UpdateProgress(40)

                Try
                    ' Releasing the COM wrapper and then forcing a collection with pending
                    ' finalizers drops lingering references to the document. If newMainAssemblyDoc
                    ' is Nothing, FinalReleaseComObject throws ArgumentNullException, which is
                    ' caught and only logged.
                    Marshal.FinalReleaseComObject(newMainAssemblyDoc)
                Catch ex As Exception
                    Dim _ex2 As Exception = ex
                    Dispatcher.Invoke(Sub()
                                          LogCleanerDebug($"newAssemblyDocument {_ex2.GetType().Name}: {_ex2.Message}")
                                      End Sub)
                End Try

                newMainAssemblyDoc = Nothing
                Spinner_UpdateProgress(70)

                Try
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch ex As Exception
                    Dim _ex3 As Exception = ex
                    Dispatcher.Invoke(Sub()
                                          LogCleanerDebug($"Garbage Collector {_ex3.GetType().Name}: {_ex3.Message}")
                                      End Sub)
                End Try

                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Zamykanie dokumentów: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
                Exit Sub
            End Try

            Try
                LogStep("TRY: Aktualizacja map złożeń po zmianie nazw", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Aktualizacja map złożeń po zmianie nazw...")
                WykonajBezpiecznie(
        Sub()
            ' Brings originalMap and filteredAssemblyMap in line with the renamed files;
            ' filteredAssemblyMap is read again by FinalizeCopiedDocuments and the sorter below.
            UpdateMapsAfterRename(builder, originalMap, filteredAssemblyMap)
        End Sub,
        "Błąd podczas aktualizacji mapy złożeń."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
                Exit Sub
            End Try
            ' === KOPIOWANIE I PRZYGOTOWANIE PLIKÓW ===

            Try
                LogStep("TRY: Kopiowanie i przygotowanie plików", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Kopiowanie i przygotowanie plików...")
                WykonajBezpiecznie(
        Sub()
            Dim Progress = CreateSpinnerProgress()
            ' Works from documentNewNames, the rename map, rather than the copy map
            ' documentNewPaths used earlier; 0 and 100 are passed as the progress range.
            CopyFilesAndPrepare(documentNewNames, Progress, Sub(msg) Spinner_UpdateStatus(msg), 0, 100)
        End Sub,
        "Błąd podczas kopiowania i przygotowania plików."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim _ex As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"copier.CopyFiles: {_ex.GetType().Name}: {_ex.Message}")
                                  End Sub)
                Exit Sub
            End Try


            Dim newAssemblyDoc As Inventor.Document = Nothing
            Try
                LogStep("TRY: Finalizacja – podmiana referencji", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Finalizacja referencji i właściwości...")
                Dim Progress = CreateSpinnerProgress()
                ' FinalizeCopiedDocuments returns the main file's path, and an empty result shows
                ' a warning and stops the run. Otherwise the file is opened and activated, and its
                ' Part Number and Stock Number are set to its base name (TEST10-A001.iam gives
                ' TEST10-A001). Its references and additional references are then replaced, and it
                ' is saved.
                Dim mainFile As String = FinalizeCopiedDocuments(_inventor, filteredAssemblyMap, documentNewNames, Progress, Sub(msg) Spinner_UpdateStatus(msg), 0, 100, True, True)

                If Not String.IsNullOrEmpty(mainFile) Then
                    newAssemblyDoc = _inventor.Documents.Open(mainFile, True)
                    newAssemblyDoc.Activate()

                    ' Zapewnienie widoczności Model Browser w nowo otwartym złożeniu
                    EnsureModelBrowserVisible(newAssemblyDoc)

                    ' Ustaw właściwości w newAssemblyDoc
                    Try
                        Dim baseName As String = System.IO.Path.GetFileNameWithoutExtension(mainFile)
                        Dim designProps = newAssemblyDoc.PropertySets("Design Tracking Properties")
                        designProps.Item("Part Number").Value = baseName
                        ' Stock Number is written in its own Try, so a failure there leaves the
                        ' Part Number already written in place and does not reach the outer
                        ' property handler.
                        Try
                            designProps.Item("Stock Number").Value = baseName
                        Catch
                            ' Blokada na błąd dla modelu ipt
                        End Try
                    Catch ex As Exception
                        LogCleanerDebug($"Błąd ustawiania właściwości: {ex.Message}")
                    End Try

                    ' Podmiana referencji w newAssemblyDoc!
                    ReplaceReferencesInDocument(newAssemblyDoc, documentNewNames)

                    ' Additional references are replaced only when the target map has entries; a
                    ' Nothing or empty map skips the call.
                    If additionalReferenceTargetPaths IsNot Nothing AndAlso additionalReferenceTargetPaths.Count > 0 Then
                        ReplaceAdditionalReferencesInDocumentCounted(newAssemblyDoc, additionalReferenceTargetPaths, False, "")
                    End If

                    newAssemblyDoc.Save()
                Else
                    Dispatcher.Invoke(
            Sub()
                MessageBox.Show("Nie znaleziono ścieżki do głównego złożenia.", "Błąd", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Sub
        )
                    Exit Sub
                End If

                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Copier.CopyFiles: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
                Exit Sub
            End Try

            ' --- Krok: Aktualizacja miniatur (przed przebudową nowego złożenia)

            Try
                LogStep("TRY: Aktualizacja miniatur", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Aktualizacja miniatur...")
                WykonajBezpiecznie(
        Sub()
            ' This second thumbnail pass uses documentNewNames, so the keys follow the renamed
            ' files rather than the copy-stage paths used in the first pass.
            thumbGen.UpdateThumbnailKeys(documentNewNames, builder.UniqueDocuments)
        End Sub,
        "Błąd podczas aktualizacji miniatur."
    )
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
                Exit Sub
            End Try

            ' === USTAWIANIE REPREZENTACJI WIDOKU ===
            Try
                LogStep("TRY: Ustawianie widoku reprezentacji (final)", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Ustawianie widoku reprezentacji...")
                WykonajBezpiecznie(
                Sub()
                    ' Applies the view name captured before the source documents were closed.
                    SetDesignViewRepresentation(newAssemblyDoc, currentDesignViewName)
                End Sub,
                "Błąd podczas ustawiania reprezentacji widoku."
            )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"StartCopyProcess: {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)
                ' Nie przerywaj całości, jeśli to nieistotny błąd widoku
            End Try

            If My.Settings.DoSorting Then
                Try
                    LogStep("TRY: Sortowanie przez Execute z filteredMap", "Btn_KOPIUJ_log.txt")
                    Spinner_NextStage(currentStage, totalStages, "Sortowanie elementów z mapy...")
                    Dim Progress = CreateSpinnerProgress()
                    ' Optional, controlled by the DoSorting setting, and called without
                    ' WykonajBezpiecznie; a failure is only logged and the run continues. The cast
                    ' expects newAssemblyDoc to be an assembly document.
                    AlphaSorter.SortAssembliesFromMap(_inventor, filteredAssemblyMap, CType(newAssemblyDoc, AssemblyDocument), Progress, Sub(msg) Spinner_UpdateStatus(msg), 0, 100)
                Catch ex As Exception
                    Dim ex1 As Exception = ex
                    Dispatcher.Invoke(Sub()
                                          LogCleanerDebug($"Sortowanie (nowa metoda): {ex1.GetType().Name}: {ex1.Message}")
                                      End Sub)
                End Try
            End If
            ' === AKTUALIZACJA I PRZEBUDOWA NOWEGO ZŁOŻENIA ===

            Spinner_NextStage(currentStage, totalStages, "Aktualizacja i przebudowa nowego złożenia...")

            Try
                LogStep("TRY: Aktualizacja nowego złożenia", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Aktualizacja nowego złożenia...")
                WykonajBezpiecznie(
        Sub()
            ' The update and the rebuild both act on the document opened from mainFile; their
            ' failures are only logged, unlike the tree build that follows.
            UpdateNewAssembly(newAssemblyDoc)
        End Sub,
        "Błąd podczas aktualizacji nowego złożenia."
    )
            Catch ex As Exception
                Dim x As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Aktualizacja nowego złożenia: {x.GetType().Name}: {x.Message}")
                                  End Sub)
            End Try

            Try
                LogStep("TRY: Przebudowa nowego złożenia", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Przebudowa nowego złożenia...")
                Dim Progress = CreateSpinnerProgress()
                RebuildDocument(newAssemblyDoc, Progress, Sub(msg) Spinner_UpdateStatus(msg), 0, 100)
            Catch ex As Exception
                Dim x As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Przebudowa nowego złożenia: {x.GetType().Name}: {x.Message}")
                                  End Sub)
            End Try

            ' CAŁOŚĆ BUDOWANIA DRZEWA
            Try
                LogStep("TRY: Budowanie finalnego drzewa złożenia", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Budowanie finalnego drzewa złożenia...")
                WykonajBezpiecznie(
        Sub()
            ' The final tree is built from the renamed assembly. A failure here stops the run, so
            ' the tree view, BOM, clean-up and success message are all skipped.
            builder.BudujDrzewoZlozenia(newAssemblyDoc)
        End Sub,
        "Błąd podczas budowy drzewa złożenia."
    )
            Catch ex As Exception
                Dim x As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"PODMIANA REFERENCJI W OBYDW gENERASJi : {x.GetType().Name}: {x.Message}")
                                  End Sub)
                Exit Sub
            End Try

            ' Generowanie BOM na koniec
            Spinner_NextStage(currentStage, totalStages, "Generowanie BOM i zamykanie dokumentów...") ' ostatnia aktualizacja

            ' === WYŚWIETLANIE FINALNEGO DRZEWA W TREEVIEW ===
            Try
                LogStep("TRY: Wyświetlanie finalnego drzewa w TreeView", "Btn_KOPIUJ_log.txt")

                Spinner_UpdateStatus("Wyświetlanie finalnego drzewa...")

                ' The view is cleared first, so if the assignment inside WykonajBezpiecznie does
                ' not happen, the pre-copy tree is no longer shown.
                MyTreeView.ItemsSource = Nothing
                WykonajBezpiecznie(
        Sub()
            Dim rootNodes = New ObservableCollection(Of AssemblyTreeNode) From {builder.TreeRoot}
            MyTreeView.ItemsSource = rootNodes
        End Sub,
        "Błąd podczas aktualizacji TreeView."
    )
                ' Switches the window from the tabs to the result view: the tree, the image, the
                ' text panel and the legend.
                Dispatcher.Invoke(Sub()
                                      ZAKŁADKI.Visibility = Visibility.Hidden
                                      MyTreeView.Visibility = Visibility.Visible
                                      MyImageControl.Visibility = Visibility.Visible
                                      Grid_MyTextBlock.Visibility = Visibility.Visible
                                      LEGENDA.Visibility = Visibility.Visible
                                  End Sub)
            Catch ex As Exception
                Dim ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"WyświetlenieTreeView {ex1.GetType().Name}: {ex1.Message}")
                                  End Sub)

            End Try
            Try
                LogStep("TRY: Generowanie BOM", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Generowanie BOM...")
                WykonajBezpiecznie(
                Sub()
                    ' A BOM update failure is only logged, and closing and clean-up still follow.
                    UpdateBom(newAssemblyDoc)
                End Sub,
                "Błąd podczas generowania BOM."
            )
            Catch ex As Exception
                Dim x As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"updateBOM {x.GetType().Name}; {x.Message}")
                                  End Sub)
            End Try
            ' Zamyka główne złożenie
            Try
                LogStep("TRY: Zamknięcie nowego złożenia (po zakończeniu)", "Btn_KOPIUJ_log.txt")
                Spinner_UpdateStatus("Zamykanie nowego złożenia...")
                WykonajBezpiecznie(
                Sub()
                    Dim foundDocs As New HashSet(Of String)
                    ' builder.AssemblyDocument is closed and cleared so no later code reaches that
                    ' document through the builder; when it is already Nothing, the step does
                    ' nothing.
                    If builder.AssemblyDocument IsNot Nothing Then
                        foundDocs.Add(System.IO.Path.GetFileName(builder.AssemblyDocument.FilePath))
                        builder.AssemblyDocument.Close()
                        builder.AssemblyDocument = Nothing
                    End If
                End Sub,
                "Błąd podczas zamykania dokumentów."
            )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim _ex As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Zamknij nowe złożenie {_ex.GetType().Name}; {_ex.Message}")
                                  End Sub)
            End Try


            ' USUWA FOLDER TEMP & OLDVERSION

            Try
                LogStep("TRY: Kasowanie folderów TEMP i OldVersions", "Btn_KOPIUJ_log.txt")
                Spinner_NextStage(currentStage, totalStages, "Przenoszenie plików do folderu USUN...")
                ' Here the main folder is newFolderPath itself, whereas plain copy stored its
                ' parent. A clean-up failure stops the run before the success message.
                sciezkaFolderuGlownego = newFolderPath
                WykonajBezpiecznie(
        Sub()
            ' newFolderPath – ścieżka do folderu projektu wprowadzona przez użytkownika
            CleanUpProjectFolders(sciezkaFolderuGlownego,
        Sub(percent As Integer)
            Spinner_UpdateProgress(percent) ' Postęp dla spinnera (rings)
        End Sub,
        Sub(status As String)
            Spinner_UpdateStatus(status) ' Dynamiczny status operacji dla spinnera
        End Sub)
        End Sub,
        "Błąd podczas przenoszenia plików do folderu USUN."
    )
                Spinner_UpdateProgress(100)
            Catch ex As Exception
                Dim _ex1 As Exception = ex
                Dispatcher.Invoke(Sub()
                                      LogCleanerDebug($"Usuwanie tymczasowych: {_ex1.GetType().Name}: {_ex1.Message}")
                                  End Sub)
                Exit Sub
            End Try



            ' === FINALIZACJA I URUCHOMIENIE GUI ===

            ' === PRZYWRACANIE GUI PO ZAKOŃCZENIU OPERACJI ===
            LogStep("TRY: PRZYWRACANIE GUI po zakończeniu operacji", "Btn_KOPIUJ_log.txt")

            Spinner_NextStage(currentStage, totalStages, "Finalizacja operacji...")

            ' Close is shown and silent mode is turned off on the UI thread before the window is
            ' brought forward and the success message appears.
            Dispatcher.Invoke(Sub()
                                  ' WŁĄCZENIE PRZYCISKÓW GUI
                                  Btn_ZAMKNIJ.Visibility = Visibility.Visible

                                  ' WYŁĄCZENIE TRYBU SILENT OPERATION
                                  _inventor.SilentOperation = False
                              End Sub)

            Spinner_UpdateProgress(100)

            Try
                ' A failure to activate the window is ignored, so it cannot block the success
                ' message.
                Dispatcher.Invoke(Sub()
                                      Activate()
                                  End Sub)
            Catch ex As Exception
            End Try

            ' LOG SUKCESU
            LogStep("TRY: SUKCES - PRZETWARZANIE BEZ BŁĘDU", "Btn_KOPIUJ_log.txt")

            ' OKIENKO SUKCESU
            Dispatcher.Invoke(
    Sub()
        MessageBox.Show("Operacja zakończona pomyślnie", "Sukces", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub
)

        Catch ex As Exception
            ' WSPÓLNY KOD BŁĘDU DLA OBU OPCJI
            Dim x As Exception = ex
            ' Any exception not handled by a step lands here. The window goes back to the tabs and
            ' conflict list with the tree cleared and hidden, and Documents.CloseAll is attempted
            ' before the critical-error message is shown.
            Dispatcher.Invoke(Sub()
                                  Btn_Kopiuj.Visibility = Visibility.Hidden
                                  Btn_ZAMKNIJ.Visibility = Visibility.Visible
                                  ZAKŁADKI.Visibility = Visibility.Visible
                                  TabItem_KONFLIKTY.IsEnabled = True
                                  ListView_KONFLIKTY.IsEnabled = True
                                  MyTreeView.ItemsSource = Nothing
                                  MyTreeView.Visibility = Visibility.Hidden
                              End Sub)
            _inventor.SilentOperation = False
            Try
                _inventor.Documents.CloseAll(False)
            Catch ex1 As Exception
                LogCleanerDebug($"StartCopyProcess: błąd Documents.CloseAll po błędzie głównym: {ex1.Message}")
            End Try
            Try
                Dispatcher.Invoke(Sub()
                                      Activate()
                                  End Sub)
            Catch
            End Try
            ' #################################################################################
            ' OKNO KOMUNIKATU BŁĘDU KRYTYCZNEGO
            ' #################################################################################
            MessageBox.Show(
            "Wystąpił nieoczekiwany błąd podczas przetwarzania projektu." & vbCrLf &
            "Opis błędu: " & x.Message & vbCrLf & vbCrLf &
            "Aby uniknąć problemów, zamknij ten projekt klikając ZAMKNIJ i spróbuj ponownie." & vbCrLf & vbCrLf &
            "Prosimy również o zrobienie zrzutu ekranu tego komunikatu oraz przesłanie całego folderu projektu w obecnym stanie do autora dodatku w celu analizy błędu." & vbCrLf &
            "Dziękujemy za pomoc w poprawie Addina.",
            "Błąd krytyczny", MessageBoxButton.OK, MessageBoxImage.Error
        )
        Finally
            ' However the process ends, Inventor leaves silent mode and Close is offered.
            Dispatcher.Invoke(Sub()
                                  Btn_ZAMKNIJ.Visibility = Visibility.Visible
                              End Sub)
            _inventor.SilentOperation = False
        End Try
    End Sub


End Class
