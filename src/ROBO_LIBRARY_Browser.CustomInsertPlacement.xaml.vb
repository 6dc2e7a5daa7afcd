' Extracts a library assembly from the library zip archive into the active project and places it
' in the open Inventor assembly in two phases. HandleCustomInsert_IAM writes the selected model
' under a timestamped unique name, extracts its sibling files and drawings, and points the stamped
' drawing at the stamped model. It then records the pending state and starts Inventor's place
' command without waiting. HandleAfterPlace_IAM later finds the occurrences that command added
' and, per occurrence, ProcessSingleInsertedAssembly shows a selection dialog, copies the root and
' lets CopyRecursiveWithActivation copy the chosen components level by level. The pending fields,
' placementStamp, placeActive and tempArtifacts carry state between the two phases, and the
' stamped files are deleted at the end unless an occurrence still uses them.
Imports Inventor
Imports System.IO
Imports System.IO.Compression
Imports System.Windows
Imports File = System.IO.File
Imports Path = System.IO.Path

Partial Public Class ROBO_LIBRARY_Browser
    Inherits System.Windows.Window

    ' === PLACE LIVE TRACKING ===

    ' =========================================================
    ' == PROCEDURY INSERTOWANIA
    ' =========================================================

    Private Sub HandleCustomInsert_IAM(item As LibraryItem)
        ' Only an open assembly can receive the component; any other active document ends the
        ' insert before a file is written.
        Dim asmDoc As AssemblyDocument = TryCast(invApp.ActiveDocument, AssemblyDocument)
        If asmDoc Is Nothing Then
            MessageBox.Show("Otwórz dokument złożenia (ASM), aby wstawiać komponent.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        ' Item paths are relative paths inside the library archive, and the same relative folder
        ' is reused under the active project's workspace, so an entry Lib\Gripper\Gripper.iam
        ' lands in <workspace>\Lib\Gripper.
        Dim projectPath As String = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Dim libZipDir As String = Path.GetDirectoryName(item.ModelPath)
        Dim libBase As String = Path.GetFileNameWithoutExtension(item.ModelPath)
        Dim libExt As String = Path.GetExtension(item.ModelPath)

        ' Drawings go to a separate tree under the workspace, mirroring their folder inside the
        ' archive.
        Dim roboDrawingsRoot As String = Path.Combine(projectPath, RoboFolders.DrawingsName)

        ' The stamp runs down to seven fractional second digits, so with stamp S the root becomes
        ' Gripper_S.iam; it is kept in placementStamp so the copier used after placement gets the
        ' same value.
        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss_fffffff")
        placementStamp = stamp

        Dim rootTargetName As String = $"{libBase}_{stamp}{libExt}"
        Dim rootTargetIamPath As String = Path.Combine(projectPath, If(String.IsNullOrEmpty(libZipDir), "", libZipDir), rootTargetName)

        ' On a name clash a counter starting at 1 is appended, giving Gripper_S_1.iam, then
        ' Gripper_S_2.iam, until a free name is found; the extraction below uses overwrite False
        ' and would throw on an existing file.
        Dim sufixStamp As Integer = 1
        While File.Exists(rootTargetIamPath)
            rootTargetName = $"{libBase}_{stamp}_{sufixStamp}{libExt}"
            rootTargetIamPath = Path.Combine(projectPath, If(String.IsNullOrEmpty(libZipDir), "", libZipDir), rootTargetName)
            sufixStamp += 1
        End While

        ' Rejects a model path that, once normalized, leaves the workspace, for example through
        ' ".." segments, before anything is written.
        If Not IsInsideFolder(projectPath, rootTargetIamPath) Then
            MessageBox.Show("Nieprawidłowa ścieżka elementu biblioteki.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        Dim hasIdw As Boolean = Not String.IsNullOrWhiteSpace(item.DrawingPath)
        Dim libIdwZipDir As String = If(hasIdw, Path.GetDirectoryName(item.DrawingPath), Nothing)
        Dim rootTargetIdwPath As String = Nothing

        ' The drawing takes the final root name including any counter, so Gripper_S_1.iam gets
        ' Gripper_S_1.idw, and a clash there adds its own counter, Gripper_S_1_1.idw.
        If hasIdw Then
            Dim idwBase = Path.GetFileNameWithoutExtension(rootTargetName)
            Dim outIdwDir = Path.Combine(roboDrawingsRoot, If(String.IsNullOrEmpty(libIdwZipDir), "", libIdwZipDir))
            If Not IsInsideFolder(roboDrawingsRoot, Path.Combine(outIdwDir, idwBase & ".idw")) Then
                MessageBox.Show("Nieprawidłowa ścieżka rysunku biblioteki.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            ' The folder is created here because the drawing branch of the extraction loop writes
            ' into it without creating it.
            Directory.CreateDirectory(outIdwDir)

            rootTargetIdwPath = Path.Combine(outIdwDir, idwBase & ".idw")
            Dim suf = 1
            While File.Exists(rootTargetIdwPath)
                rootTargetIdwPath = Path.Combine(outIdwDir, $"{idwBase}_{suf}.idw")
                suf += 1
            End While
        End If

        ' manager.LIBRARY_PATH is the archive on disk; it is opened read-only and Using closes it
        ' even when an extraction throws.
        Dim fsLib = manager.LIBRARY_PATH

        Using archive = ZipFile.Open(fsLib, ZipArchiveMode.Read)
            For Each entry In archive.Entries
                Dim entryFullName = entry.FullName
                Dim entryDir = If(String.IsNullOrEmpty(libZipDir), "", libZipDir)
                ' Only entries whose full name starts with the model's archive folder are used;
                ' when the model sits at the archive root the folder is empty and every entry
                ' matches.
                If Not entryFullName.StartsWith(entryDir, StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim ext As String = Path.GetExtension(entryFullName).ToLowerInvariant()
                Dim outPath As String
                Dim outIdwPath As String = Nothing

                ' Three cases follow: the selected model and its drawing go to the stamped names,
                ' other drawings go to the drawings tree, and all other entries keep their
                ' archive-relative path under the workspace.
                If String.Equals(entryFullName, item.ModelPath, StringComparison.OrdinalIgnoreCase) Then
                    outPath = rootTargetIamPath
                    Directory.CreateDirectory(Path.GetDirectoryName(outPath))
                    ' The target name was made unique above, so an existing file is not expected
                    ' despite overwrite False.
                    entry.ExtractToFile(outPath, False)
                ElseIf hasIdw AndAlso String.Equals(entryFullName, item.DrawingPath, StringComparison.OrdinalIgnoreCase) Then
                    outIdwPath = rootTargetIdwPath
                    entry.ExtractToFile(outIdwPath, False)

                ElseIf ext = ".idw" Then

                    ' Shared drawings keep their archive-relative path and are extracted only when
                    ' missing, so a drawing already in the project is left as it is.
                    Dim outProjectIdw As String = Path.Combine(roboDrawingsRoot, entryFullName)
                    If Not IsInsideFolder(roboDrawingsRoot, outProjectIdw) Then Continue For
                    Directory.CreateDirectory(Path.GetDirectoryName(outProjectIdw))

                    If Not File.Exists(outProjectIdw) Then
                        entry.ExtractToFile(outProjectIdw, False)
                    End If
                Else
                    ' An entry whose path would leave the workspace is skipped on its own instead
                    ' of ending the whole insert, unlike the root model check above.
                    Dim outCopyPath As String = Path.Combine(projectPath, entryFullName)
                    If Not IsInsideFolder(projectPath, outCopyPath) Then Continue For
                    Directory.CreateDirectory(Path.GetDirectoryName(outCopyPath))

                    ' Kopiuj tylko, jeżeli plik NIE istnieje
                    If Not File.Exists(outCopyPath) Then
                        entry.ExtractToFile(outCopyPath, False)
                    End If
                End If
            Next
        End Using

        ' ZARZĄDZANIE ARTEFAKTAMI: Dodajemy pliki root do listy tymczasowej
        tempArtifacts.Add(rootTargetIamPath)
        ' Both stamped root files are queued for deletion; HandleAfterPlace_IAM later takes the
        ' model off the queue when an occurrence still uses it.
        If Not String.IsNullOrEmpty(rootTargetIdwPath) Then tempArtifacts.Add(rootTargetIdwPath)
        ' ----------------------------------------------------------------------------------

        ' === ZMIANY WAŻNE: Konsystencja referencji w IDW ===
        If hasIdw AndAlso Not String.IsNullOrEmpty(rootTargetIdwPath) AndAlso File.Exists(rootTargetIdwPath) Then

            ' Stare ścieżki w IDW: najczęściej "<libZip>\<ModelName>" (bez zmiany nazwy przez użytkownika),
            ' bo użytkownik zmienia nazwę dopiero we własnym dialogu po wstawieniu.
            Dim oldAbs As String = Path.Combine(projectPath, If(String.IsNullOrEmpty(libZipDir), "", libZipDir), libBase & libExt)    ' absolutna ścieżka z ZIPa

            ' stara bezwzgl. → nowa bezwzgl.; ewentualna sama nazwa (dobezpieczenie)
            Dim replaceMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {oldAbs, rootTargetIamPath},
                {libBase & libExt, rootTargetIamPath}
            }

            ' The drawing is opened invisibly, its model reference is switched from the original
            ' name to the stamped file and it is saved, so the stamped drawing follows the stamped
            ' model.
            Dim idwDoc As DrawingDocument = Nothing
            Try
                idwDoc = TryCast(invApp.Documents.Open(rootTargetIdwPath, False), DrawingDocument)
                If idwDoc IsNot Nothing Then
                    ReplaceReferences(idwDoc.File.ReferencedFileDescriptors, replaceMap)
                    RoboSaveProxy.SaveOnly(idwDoc)
                End If
            Finally
                ' Close(True) closes without a save prompt, and a failing close is ignored so it
                ' cannot abort the insert.
                Try
                    If idwDoc IsNot Nothing Then idwDoc.Close(True)
                Catch
                End Try
            End Try
        End If

        ' HandleAfterPlace_IAM reads these: the stamped path is how it recognizes occurrences
        ' coming from this insert.
        pendingRootIamPath = rootTargetIamPath
        pendingMode = "iam"

        Dim asmDef = asmDoc.ComponentDefinition
        ' Names of occurrences already using the stamped file before placing; since the file name
        ' is new this is usually empty, but it lets the after-place step count only occurrences
        ' the place command added.
        pendingIamExistingRootNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each oc As ComponentOccurrence In asmDef.Occurrences
            Try
                ' An occurrence whose definition cannot be read throws and is skipped.
                If String.Equals(oc.Definition.Document.FullFileName, rootTargetIamPath, StringComparison.OrdinalIgnoreCase) Then
                    pendingIamExistingRootNames.Add(oc.Name)
                End If
            Catch
            End Try
        Next

        ' Marks a placement in progress; HandleAfterPlace_IAM clears it first thing.
        placeActive = True

        ' MINIMALIZACJA OKNA: Oddający focus systemowi
        Me.Hide()

        ' With the window hidden and Inventor brought forward, the user works with the place
        ' command directly in the assembly.
        BringInventorToFront_NoMinimize()

        ' The private file-name event hands the stamped path to the place component command run
        ' next, so the command starts with that file instead of asking for one.
        invApp.CommandManager.PostPrivateEvent(
            Inventor.PrivateEventTypeEnum.kFileNameEvent, rootTargetIamPath)

        ' Execute2(False) starts the command without waiting, so this method returns while the
        ' user is still placing; the follow-up work happens in HandleAfterPlace_IAM.
        invApp.CommandManager.ControlDefinitions.Item("AssemblyPlaceComponentCmd").Execute2(False)
    End Sub

    ''' <summary>
    ''' Both paths are made absolute and compared case-insensitively as a prefix. The separator
    ''' added to the base keeps sibling folders out: with base C:\Proj the prefix is C:\Proj\, so
    ''' C:\Project2\a.iam fails. An empty base means the current directory.
    ''' </summary>
    Private Shared Function IsInsideFolder(baseDir As String, candidate As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseDir), ".", baseDir))
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso
           Not baseFull.EndsWith(Path.AltDirectorySeparatorChar.ToString()) Then
            baseFull &= Path.DirectorySeparatorChar
        End If
        Dim candidateFull As String = Path.GetFullPath(candidate)
        Return candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Looks up each file reference of a document by full path, then by file name alone, and points
    ''' it at the mapped path when that file exists. Null or empty input returns with nothing
    ''' changed.
    ''' </summary>
    Private Shared Sub ReplaceReferences(fdEnum As Inventor.FileDescriptorsEnumerator, map As Dictionary(Of String, String))
        If fdEnum Is Nothing OrElse map Is Nothing OrElse map.Count = 0 Then Return

        ' Copied into a case-insensitive dictionary so lookups ignore case whatever comparer the
        ' caller's map uses.
        Dim ciMap As New Dictionary(Of String, String)(map, StringComparer.OrdinalIgnoreCase)

        ' Używamy klasycznej pętli z 'fdEnum.Count' i 'fdEnum(idx)'
        Dim fdEnumCount = fdEnum.Count

        ' Inventor collections are 1-based, so the index runs from 1 to Count inclusive.
        For idx As Integer = 1 To fdEnumCount

            Dim fd As Inventor.FileDescriptor = fdEnum(idx) ' Dostęp do elementu indeksowanego
            Dim current As String = fd.FullFileName
            Dim newPath As String = Nothing

            ' Fallback example: a reference stored as D:\Other\Gripper.iam misses the full-path
            ' key but matches the key Gripper.iam.
            If Not ciMap.TryGetValue(current, newPath) Then
                ciMap.TryGetValue(Path.GetFileName(current), newPath)
            End If

            ' A mapping whose target is missing on disk is skipped, and a failing ReplaceReference
            ' is ignored, so one bad reference does not stop the rest.
            If Not String.IsNullOrEmpty(newPath) AndAlso File.Exists(newPath) Then
                Try
                    ' Istotne: to jest realna podmiana referencji w tym dokumencie
                    fd.ReplaceReference(newPath)
                Catch
                End Try
            End If
        Next
    End Sub

    Private Sub HandleAfterPlace_IAM()
        ' Cleared before anything else so it is reset on every path, including early returns.
        placeActive = False

        Try
            Dim asmDoc = TryCast(invApp.ActiveDocument, AssemblyDocument)
            ' Without an active assembly or a pending path nothing is processed, but the Finally
            ' block still deletes the queued temporary files.
            If asmDoc Is Nothing OrElse String.IsNullOrEmpty(pendingRootIamPath) Then
                Return
            End If

            Dim copier = New ThisRule_SaveCopyWithDrawing(invApp)
            copier.PlacementStamp = placementStamp

            Dim asmDef = asmDoc.ComponentDefinition

            ' 1) Wykryj NOWO wstawione WYSTĄPIENIA z naszego rootTargetIamPath
            Dim newRootOccs As New List(Of ComponentOccurrence)
            ' An occurrence of the stamped file counts as new only if its name is absent from the
            ' names recorded before placement, so with Gripper_S:1 already present only
            ' Gripper_S:2 is processed.
            Dim existBefore As New HashSet(Of String)(pendingIamExistingRootNames, StringComparer.OrdinalIgnoreCase)

            For Each oc As ComponentOccurrence In asmDef.Occurrences
                Try
                    If String.Equals(oc.Definition.Document.FullFileName, pendingRootIamPath, StringComparison.OrdinalIgnoreCase) Then
                        If Not existBefore.Contains(oc.Name) Then
                            newRootOccs.Add(oc)
                        End If
                    End If
                Catch
                End Try
            Next

            ' When the place command added no occurrence of the stamped file, the user is told and
            ' the Finally block cleans up.
            If newRootOccs.Count = 0 Then
                MsgBox("Nie znaleziono nowo wstawionych złożeń po Place.")
                Return
            End If

            ' 2) Dla każdego WYSTĄPIENIA:
            '    - Wczytaj jego Tree (BudowanieDrzewaIJegoAnaliza)
            '    - Pokaż dialog wyboru
            '    - Wykonaj pełne do dołu kopiowanie/zamianę tylko dla komponentów z tego wystąpienia
            For Each newRootOcc In newRootOccs
                ' Each occurrence is handled on its own; an exception is reported with the
                ' occurrence name and the loop moves on.
                Try
                    ProcessSingleInsertedAssembly(newRootOcc, asmDoc, copier)
                Catch ex As Exception
                    MsgBox($"Błąd przy przetwarzaniu {newRootOcc.Name}: {ex.Message}")
                End Try
            Next

            Try
                ' Re-enabling the window and stopping the spinner here ends the busy state that
                ' ProcessSingleInsertedAssembly starts for copying and does not end itself.
                asmDoc.Activate()
                invApp.ActiveView.Update()
                invApp.StatusBarText = "Kopiowanie hierarchiczne zakończone."

                Me.IsEnabled = True
                LBL_Status.Visibility = Visibility.Hidden
                spinnerMgr.Stop()
            Catch ex As Exception
                MsgBox("Nie udało się odświeżyć głównego złożenia: " & ex.Message)
            End Try
        Catch ex As Exception
            MsgBox("Błąd podczas przetwarzania wstawionego złożenia: " & ex.Message)
        Finally

            ' Finally runs on every path, including the early returns. Files that cannot be
            ' deleted stay in tempArtifacts for a later call. A stamped model still used by
            ' an occurrence in the active assembly is kept.
            If IsReferencedInActiveAssembly(pendingRootIamPath) Then tempArtifacts.Remove(pendingRootIamPath)
            DeleteTempArtifacts()

        End Try
    End Sub

    ' -----------------------------------------------------
    ' Przetwarza JEDNO wstawione złożenie (w którego kontekście dociera BudowaniaDrzewaIJegoAnaliza)
    ' -----------------------------------------------------
    Private Sub ProcessSingleInsertedAssembly(newRootOcc As ComponentOccurrence, ByVal topAsm As AssemblyDocument, copier As ThisRule_SaveCopyWithDrawing)
        ' Bezpiecznik: root definiujemy jako dokument nowego ASM nowego wystąpienia
        Dim newRootAsmDoc = TryCast(newRootOcc.Definition.Document, AssemblyDocument)
        ' Builds the component tree of the inserted assembly, lets the user choose targets, copies
        ' the root and then walks the copied hierarchy. An occurrence whose definition is not an
        ' assembly is ignored.
        If newRootAsmDoc Is Nothing Then Return

        ' Drzewo dla nowego ASM
        builder = New BudowanieDrzewaIJegoAnaliza(newRootAsmDoc, invApp)
        ' The builder field is replaced on each call, so it holds the tree of the latest processed
        ' occurrence.
        builder.Build(Nothing, False, Nothing, 0, 100, Nothing)
        Dim treeRoot = builder.TreeRoot

        ' Uruchamianie SpinnerMgr dla ładowania miniatur
        spinnerMgr.Start(hwndOknoGlowne, Me, Nothing, Nothing)
        ' The window is disabled with the spinner running while existing thumbnails for the tree's
        ' unique documents are loaded, and restored before the dialog is shown.
        Me.LBL_Status.Visibility = Visibility.Visible
        Me.IsEnabled = False

        Dim thumbGen = New ThumbnailGenerator(invApp)
        thumbGen.LoadExistingThumbnailsToDictionary(invApp, builder.UniqueDocuments)

        ' Inicjalizacja okna dialogowego
        Dim dlg = New AssemblyRenameSelectionDialog(treeRoot, thumbGen.ThumbnailsDict)

        ' Zatrzymanie SpinnerMgr i włączenie UI
        Me.IsEnabled = True
        Me.LBL_Status.Visibility = Visibility.Hidden
        spinnerMgr.Stop()

        ' Ustawienie właściciela okna dialogowego (główne okno ROBO LIBRARY)
        Try
            ' The owner is set only when the main window is loaded; a failure is ignored and the
            ' dialog opens without an owner.
            If Me IsNot Nothing AndAlso Me.IsLoaded Then
                dlg.Owner = Me
            End If
        Catch
        End Try

        dlg.Title = "Wybierz elementy do podmiany w: " & newRootOcc.Name

        ' POKAZANIE OKNA DIALOGOWEGO I OCZEKIWANIE NA WYNIK
        Dim executeCopy As Boolean? = dlg.ShowDialog()

        ' A dialog closed without confirming ends processing for this occurrence; it keeps the
        ' stamped file, which cleanup then keeps because it is still referenced.
        If Not executeCopy Then
            Return
        End If

        Dim allTargets = dlg.SelectedTargets
        ' No chosen targets also ends processing without copying anything.
        If allTargets Is Nothing OrElse allTargets.Count = 0 Then Return

        ' Włączamy spinner na czas kopiowania
        spinnerMgr.Start(hwndOknoGlowne, Me, Nothing, Nothing)
        ' This busy state is not ended in this method; HandleAfterPlace_IAM stops the spinner
        ' after all occurrences.
        Me.LBL_Status.Visibility = Visibility.Visible
        Me.IsEnabled = False

        ' 1) Kopiujemy roota
        Dim newRootNewPath = copier.Start_Automatic(newRootOcc, Nothing)
        ' Start_Automatic returns the path of the copy, or an empty value on failure, in which
        ' case no component is copied.
        If String.IsNullOrEmpty(newRootNewPath) Then
            MsgBox("Nie udało się skopiować roota.")
            Return
        End If

        ' 2) Mapa: stary root -> nowy root (pomijamy root w kopiowaniu komponentów)
        Dim pathMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Keyed by the stamped path so later lookups of the old root resolve to its copy.
        pathMap(pendingRootIamPath) = newRootNewPath

        ' Aktualizuj cele, aby używały nowej ścieżki rodzica dla głównego złożenia
        For Each t As OccTarget In allTargets
            ' Top-level targets were recorded under the stamped root; rewriting their parent lets
            ' CopyRecursiveWithActivation match them against the copied root, so parent
            ' Gripper_S.iam becomes the new root path.
            If String.Equals(t.ParentPath, pendingRootIamPath, StringComparison.OrdinalIgnoreCase) Then
                t.ParentPath = newRootNewPath
            End If
        Next

        ' 3) Otwórz NOWY root ASM i skopiuj całą hierarchię z aktywacją dokumentów
        Dim newRootAsmDoc_check As AssemblyDocument = Nothing
        Try
            If System.IO.File.Exists(newRootNewPath) Then

                ' === NOWA LOGIKA POBIERANIA DOKUMENTU ===
                Dim docWasAlreadyOpen As Boolean = False
                ' A document Inventor already has open for the copy is reused; otherwise it is
                ' opened invisibly and closed again afterwards.
                For Each doc As Document In invApp.Documents
                    ' Używamy FullFileName
                    If String.Equals(doc.FullFileName, newRootNewPath, StringComparison.OrdinalIgnoreCase) Then
                        newRootAsmDoc_check = TryCast(doc, AssemblyDocument)
                        docWasAlreadyOpen = True
                        Exit For
                    End If
                Next

                If newRootAsmDoc_check Is Nothing Then
                    ' Jeśli dokument nie był otwarty, otwieramy go, ale NIE aktywujemy
                    newRootAsmDoc_check = TryCast(invApp.Documents.Open(newRootNewPath, False), AssemblyDocument)
                End If
                ' === KONIEC NOWEJ LOGIKI ===

                If newRootAsmDoc_check IsNot Nothing Then
                    ' Słownik do śledzenia SKOPIOWANYCH plików, aby uniknąć ponownego kopiowania
                    Dim copyCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    ' copyCache is shared by the whole recursion for this occurrence, so a file
                    ' repeated under the same parent is copied once.
                    CopyRecursiveWithActivation(newRootAsmDoc_check, allTargets, copier, pathMap, copyCache)

                    ' Zamknij dokument, jeżeli nie był otwarty przez nas na początku
                    If Not docWasAlreadyOpen Then
                        Try
                            ' Only a document opened by this method is closed, without saving; a
                            ' close failure is ignored.
                            newRootAsmDoc_check.Close(True)
                        Catch
                        End Try
                    End If

                Else
                    MsgBox("Nie udało się otworzyć nowego złożenia: " & newRootNewPath)
                End If
            Else
                MsgBox("Plik nowego złożenia nie istnieje: " & newRootNewPath)
            End If
        Catch ex As Exception
            ' Errors are reported with the path and not rethrown, so HandleAfterPlace_IAM goes on
            ' with the next occurrence.
            MsgBox($"Błąd przy przetwarzaniu głównego złożenia {newRootNewPath}: {ex.Message}")
        End Try

    End Sub

    ' -----------------------------------------------------
    ' Rekurencyjna funkcja kopiowania z aktywacją dokumentów
    ' (copyCache: słownik do wysyłania skopiowanych ścieżek)
    ' -----------------------------------------------------
    Private Sub CopyRecursiveWithActivation(currentAsm As AssemblyDocument, ByVal allTargets As List(Of OccTarget),
                                        copier As ThisRule_SaveCopyWithDrawing,
                                        ByVal pathMap As Dictionary(Of String, String),
                                        ByVal copyCache As Dictionary(Of String, String))

        ' Replaces each chosen occurrence of one assembly by its copy, then recurses into copied
        ' subassemblies. pathMap links original paths to copies, copyCache links parent|original
        ' to a copy, and both persist through the recursion; ParentPath values in allTargets are
        ' rewritten as parents are copied so the next level finds its targets.
        Dim asmDef = currentAsm.ComponentDefinition

        ' Zbierz targety, które siedzą w kontekście bieżącego złożenia
        Dim targetsHere As New List(Of OccTarget)
        Dim currentAsmPath = currentAsm.FullFileName

        ' The assembly's own path goes through pathMap in case it is an original path that already
        ' has a copy.
        If pathMap.ContainsKey(currentAsmPath) Then currentAsmPath = pathMap(currentAsmPath)

        For Each t In allTargets
            Dim parentPath = t.ParentPath
            ' A target matches when its parent, translated the same way, equals this assembly's
            ' path: a parent Sub.iam mapped to Sub_new.iam matches while processing Sub_new.iam.
            If pathMap.ContainsKey(parentPath) Then parentPath = pathMap(parentPath)

            If String.Equals(parentPath, currentAsmPath, StringComparison.OrdinalIgnoreCase) Then
                targetsHere.Add(t)
            End If
        Next

        ' Sortowanie po głębokości (rodzice przed dziećmi), zapewniając spójność
        targetsHere.Sort(Function(a, b) a.Level.CompareTo(b.Level))

        For Each t2 In targetsHere
            Try

                ' The occurrence must match both the target's name and its original file; one
                ' already switched to another file, or no longer present, is skipped.
                Dim targetOcc = asmDef.Occurrences.
                    Cast(Of ComponentOccurrence).
                    FirstOrDefault(Function(o) String.Equals(o.Name, t2.OccName, StringComparison.OrdinalIgnoreCase) AndAlso
                                   String.Equals(o.Definition.Document.FullFileName, t2.FilePath,
                                                 StringComparison.OrdinalIgnoreCase))
                If targetOcc Is Nothing Then Continue For

                Dim originalPath = t2.FilePath
                Dim resolvedParent = t2.ParentPath
                If pathMap.ContainsKey(resolvedParent) Then resolvedParent = pathMap(resolvedParent)

                ' Unikalny klucz dla cache komponentów
                Dim originalKey = resolvedParent & "|" & originalPath
                ' The cache key joins the resolved parent and the original file, for example
                ' C:\W\Sub_new.iam|C:\W\Bolt.iam, so a file is copied once per parent and its
                ' other occurrences there just switch to that copy.
                Dim newPath As String = Nothing

                ' --- 1. Sprawdź cache i kopiuj/zamieniaj
                If copyCache.TryGetValue(originalKey, newPath) Then
                    ' A) Komponent już był skopiowany: Natychmiastowa zamiana referencji
                    Try
                        ' Replace with False changes only this occurrence, not every occurrence of
                        ' the file; on failure the target is reported and skipped.
                        targetOcc.Replace(newPath, False)
                    Catch ex As Exception
                        MsgBox($"Błąd Replace na {targetOcc.Name} -> {newPath}: {ex.Message}")
                        Continue For
                    End Try
                Else
                    ' B) Pierwsze kopiowanie: Kopiuj (SaveCopyAs rodzica to zamieni)
                    newPath = copier.Start_Automatic(targetOcc, Nothing)
                    ' An empty result means the copy failed; nothing is cached, so a later
                    ' occurrence of the same file tries again.
                    If String.IsNullOrEmpty(newPath) Then Continue For

                    ' C) Zapisz nowy path do cache
                    copyCache(originalKey) = newPath
                End If

                Dim newOcc = asmDef.Occurrences.
                    Cast(Of ComponentOccurrence).
                    FirstOrDefault(Function(o) String.Equals(o.Name, t2.OccName, StringComparison.OrdinalIgnoreCase) AndAlso
                                   String.Equals(o.Definition.Document.FullFileName, newPath,
                                                 StringComparison.OrdinalIgnoreCase))

                ' Update mapy: stara ścieżka → nowa ścieżka
                ' Używamy cache, aby uniknąć aktualizacji, jeśli komponent występuje wielokrotnie i jest już zamieniony
                If Not pathMap.ContainsKey(originalPath) Then
                    ' The first copy of a file is kept in pathMap; copies of the same file under
                    ' other parents do not overwrite it.
                    pathMap(originalPath) = newPath
                End If

                ' Update celów, które wskazują na starą ścieżkę, aby były kompatybilne z rekurencyjnym wywołaniem
                For Each t3 In allTargets
                    ' Targets recorded under the original subassembly now point at its copy, so
                    ' the recursive call on the copy finds them by parent path.
                    If String.Equals(t3.ParentPath, originalPath, StringComparison.OrdinalIgnoreCase) Then
                        t3.ParentPath = newPath
                    End If
                Next

                ' 3. Jeżeli to ASM – otwórz nowy plik i przetwórz głęboko
                If newPath.EndsWith(".iam", StringComparison.OrdinalIgnoreCase) Then
                    ' Only copied assemblies are descended into; copied parts end here.
                    Try
                        If System.IO.File.Exists(newPath) Then

                            ' === NOWA LOGIKA POBIERANIA DOKUMENTU KOPII DZIECKA ===
                            Dim newDoc As AssemblyDocument = Nothing
                            Dim docWasAlreadyOpen As Boolean = False
                            For Each doc As Document In invApp.Documents
                                If String.Equals(doc.FullFileName, newPath, StringComparison.OrdinalIgnoreCase) Then
                                    newDoc = TryCast(doc, AssemblyDocument)
                                    docWasAlreadyOpen = True
                                    Exit For
                                End If
                            Next
                            If newDoc Is Nothing Then
                                newDoc = TryCast(invApp.Documents.Open(newPath, False), AssemblyDocument)
                            End If
                            ' === KONIEC NOWEJ LOGIKI ===

                            If newDoc IsNot Nothing Then
                                ' The same allTargets, pathMap and copyCache are passed down, so
                                ' mappings made at this level apply below it.
                                CopyRecursiveWithActivation(newDoc, allTargets, copier, pathMap, copyCache)

                                If Not docWasAlreadyOpen Then
                                    Try
                                        ' Only a document opened here is closed, without saving.
                                        newDoc.Close(True)
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure inside a subassembly is reported and the remaining targets of
                        ' this level continue.
                        MsgBox($"Błąd przy przetwarzaniu złożenia {newPath}: {ex.Message}")
                    End Try
                End If

            Catch ex As Exception
                ' An error on one target is reported by occurrence name and does not stop the
                ' loop.
                MsgBox($"Błąd podczas kopiowania {t2.OccName}: {ex.Message}")
            End Try
        Next
    End Sub

    Private Sub ClearPendingCustomInsert()
        ' Resets the pending insert fields; the flag goes back to False rather than Nothing.
        pendingMode = Nothing
        pendingIptPath = Nothing
        pendingRootIamPath = Nothing
        pendingIptExistingNames = Nothing
        pendingSkipFirstCopy = False
        pendingIamExistingRootNames = Nothing
    End Sub

    Private Sub HandleAfterPlace_IPT()
        Dim asmDoc = TryCast(invApp.ActiveDocument, AssemblyDocument)
        ' Without an active assembly or a pending part path there is nothing to detect and the
        ' method returns.
        If asmDoc Is Nothing OrElse String.IsNullOrEmpty(pendingIptPath) Then Return

        Dim asmDef = asmDoc.ComponentDefinition
        Dim newOccs As New List(Of ComponentOccurrence)

        ' Wykrywaj wyłącznie NOWO WSTAWIONE occurrence z naszym iptTargetPath,
        ' z pominięciem tych już istniejących przed Place' (jeżeli using AddComponent nie tworzy nowych to to będzie main)
        For Each oc As ComponentOccurrence In asmDef.Occurrences
            Try
                If String.Equals(oc.Definition.Document.FullFileName, pendingIptPath, StringComparison.OrdinalIgnoreCase) Then
                    ' When no names were recorded, every occurrence of the part counts as new.
                    If pendingIptExistingNames Is Nothing OrElse Not pendingIptExistingNames.Contains(oc.Name) Then
                        newOccs.Add(oc)
                    End If
                End If
            Catch
            End Try
        Next
        ' The new occurrences are then sorted by the number after the last colon, then by name:
        ' Bolt:10, Bolt:2 and Bolt come out as Bolt:2, Bolt:10, Bolt, because a name without a
        ' numeric suffix gets Integer.MaxValue.
        If newOccs.Count = 0 Then Return

        ' Uporządkuj od najniżej do najwyżej
        newOccs = newOccs.OrderBy(Function(o) GetOccurrenceIndex(o.Name)) _
                         .ThenBy(Function(o) o.Name, StringComparer.OrdinalIgnoreCase _
                                ).ToList()

        ' jeśli robiliśmy AddComponent, pierwszy newOccs to główny – pomijamy go
        If pendingSkipFirstCopy AndAlso newOccs.Count > 0 Then
            ' With pendingSkipFirstCopy set, the lowest-numbered new occurrence is left as it is
            ' and only the others are copied.
            newOccs = newOccs.Skip(1).ToList()
        End If

        If newOccs.Count = 0 Then Return

        ' One copier handles every remaining occurrence; unlike the assembly path, no placement
        ' stamp is set on it.
        Dim copier2 = New ThisRule_SaveCopyWithDrawing(invApp)

        For Each oc In newOccs
            Try
                ' Each occurrence is made the only selection before copying; a failure for one
                ' occurrence is ignored without a message and the loop continues.
                SelectOnlyOccurrence(oc)
                copier2.Start_Automatic(oc, Nothing)
            Catch
            End Try
        Next
    End Sub

    ' Pomocnicza funkcja do indeksowania occurence's po nazwie (numer po ":")
    Private Function GetOccurrenceIndex(name As String) As Integer
        ' Bolt:12 gives 12, while Bolt: (colon last) and Bolt:a give Integer.MaxValue, so such
        ' names sort after numbered ones.
        Dim pos = name.LastIndexOf(":"c) 'c" - chodzi o dzięki temu c to Char. Bez tego c to byłoby String. Rozwiązanie do stosowania w LinQ
        If pos >= 0 AndAlso pos < name.Length - 1 Then
            Dim suffix = name.Substring(pos + 1)
            Dim idx As Integer
            If Integer.TryParse(suffix, idx) Then Return idx
        End If
        Return Integer.MaxValue
    End Function

    ' Pomocnicza funkcja do zaznaczenia tylko jednego komponentu w ASM (Potrzebne do FRC)
    Private Sub SelectOnlyOccurrence(occ As ComponentOccurrence)
        ' Works on the active document's selection, so the assembly holding occ must be the active
        ' document.
        Dim sel As SelectSet = CType(invApp.ActiveDocument, Document).SelectSet
        sel.Clear()
        sel.Select(occ)
    End Sub

    ' Pomocnicza rekurencyjna: zaznacza wszystkie BOMStructure="N" w drzewie po otwarciu dialogu
    Private Sub PreselectBomN(node As AssemblyTreeNode)
        If node Is Nothing Then Return
        ' Marks nodes whose BOMType is N, ignoring case, at every depth; existing selections are
        ' never cleared.
        If String.Equals(node.BOMType, "N", StringComparison.OrdinalIgnoreCase) Then
            node.IsSelected = True
        End If
        For Each ch In node.Children
            PreselectBomN(ch)
        Next
    End Sub

    ''' <summary>
    ''' Depth-first walk; the HashSet keeps each path once when a file appears at several places in
    ''' the tree.
    ''' </summary>
    Private Sub CollectSelectedPaths(node As AssemblyTreeNode, acc As HashSet(Of String))
        If node Is Nothing Then Return
        If node.IsSelected AndAlso Not String.IsNullOrEmpty(node.FilePath) Then
            acc.Add(node.FilePath)
        End If
        For Each ch In node.Children
            CollectSelectedPaths(ch, acc)
        Next
    End Sub

    ''' <summary>
    ''' Checks only top-level occurrences of the active assembly; an empty path or no active
    ''' assembly gives False.
    ''' </summary>
    Private Function IsReferencedInActiveAssembly(filePath As String) As Boolean
        If String.IsNullOrEmpty(filePath) Then Return False
        Try
            Dim asmDoc = TryCast(invApp.ActiveDocument, AssemblyDocument)
            If asmDoc Is Nothing Then Return False
            For Each oc As ComponentOccurrence In asmDoc.ComponentDefinition.Occurrences
                If String.Equals(oc.Definition.Document.FullFileName, filePath, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch
            ' Any error counts as referenced, so the caller keeps the file rather than deleting
            ' one that may be in use.
            Return True
        End Try
        Return False
    End Function

    '---------------------------
    '  FUNKCJA DO USUWANIA
    '---------------------------

    Private Sub DeleteTempArtifacts(Optional clearOnly As Boolean = False)

        ' With clearOnly the queued paths are forgotten without deleting any file.
        If clearOnly Then
            tempArtifacts.Clear()

            Return
        End If

        If tempArtifacts Is Nothing OrElse tempArtifacts.Count = 0 Then Return

        Dim failed As New List(Of String)()

        ' I. Usuń WSZYSTKIE pliki (nie tylko IDW, aby usunąć IAM/IPT, które nie chcą się usunąć)
        For Each p In tempArtifacts

            ' Blank entries are skipped and, not being re-added, drop out of the list.
            If String.IsNullOrWhiteSpace(p) Then Continue For

            ' Próba natychmiastowego usunięcia (z ponawianiami)
            If Not TryDeleteFileWithRetries(p, 3, 120) Then
                ' Failures go to a separate list because tempArtifacts cannot be changed while the
                ' loop enumerates it.
                failed.Add(p)
            End If
        Next

        ' II. Wyczyść listę i przywróć tylko niepowodzenia
        tempArtifacts.Clear()
        ' Afterwards the list holds only files that could not be deleted, so the next call retries
        ' them.
        For Each f In failed
            tempArtifacts.Add(f)
        Next

    End Sub

End Class
