' Inserts entries from the library archive into the active Inventor assembly and adds files from
' disk to that archive. An insert builds a plan that maps archive entries to paths in the active
' project's workspace. ResolveInsertConflicts then finds files with the same names, lets the user
' keep or overwrite them, and may point the plan and the place path at existing files. The files
' are extracted and the path is handed to Inventor's place-component command, which runs
' asynchronously, so the newly extracted files are remembered in fields that
' HandleAfterStandardPlace reads once placement ends. Adding walks an assembly's component tree
' with builder, asks for the descriptions of the ticked components and writes models, drawings and
' previews into the archive in one UpdateLibrary call. The tree and rename helpers work on the up
' to three category tags of each entry.
Imports System.IO
Imports System.IO.Compression
Imports System.Windows
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports Inventor
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class ROBO_LIBRARY_Browser
    Inherits System.Windows.Window


    Private placementStamp As String
    Private pendingIamTargets As List(Of OccTarget)
    Private interactionEvents As InteractionEvents
    Private mouseEvents As MouseEvents



    ''' <summary>
    ''' Set again on every assembly added by AddLibraryEntry; its TreeRoot and UniqueDocuments feed
    ''' the component dialog and the thumbnail dictionary.
    ''' </summary>
    Private builder As BudowanieDrzewaIJegoAnaliza

    ' P/Invoke do ustawiania pozycji okna
    <DllImport("user32.dll", EntryPoint:="SetWindowPos", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetWindowPos(
    hWnd As IntPtr, hWndInsertAfter As IntPtr,
    X As Integer, Y As Integer, cx As Integer, cy As Integer,
    uFlags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Win32 insert-after handles for SetWindowPos: -1 puts a window into the topmost band and -2
    ''' takes it out of that band.
    ''' </summary>
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Shared ReadOnly HWND_NOTOPMOST As IntPtr = New IntPtr(-2)

    ''' <summary>
    ''' Win32 SWP flags, combined with Or, so that a call changes only z-order and visibility and
    ''' leaves position, size and activation alone.
    ''' </summary>
    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_NOSIZE As UInteger = &H1
    Private Const SWP_NOACTIVATE As UInteger = &H10
    Private Const SWP_SHOWWINDOW As UInteger = &H40

    Private hwndOknoGlowne As IntPtr

    Private prepareDialog As LibraryPrepareDialog


    ''' <summary>
    ''' Needs an active assembly, otherwise it only shows a message. With enforceNoOverwrite the
    ''' user settles name clashes first, and cancelling there returns before anything is extracted.
    ''' </summary>
    Private Sub InsertSinglePart(selected As LibraryItem, Optional enforceNoOverwrite As Boolean = True)
        Dim asmDoc As AssemblyDocument = TryCast(invApp.ActiveDocument, AssemblyDocument)
        If asmDoc Is Nothing Then
            MessageBox.Show("Musisz mieć otwarty dokument złożenia.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            Dim workspace As String = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
            Dim plan As New List(Of InsertExtractTarget)()
            AddInsertPlanForItem(plan, selected, workspace)
            ' Nothing when the item has no model path or the path would leave the workspace.
            Dim placePath As String = BuildInsertTargetPath(workspace, selected)
            If enforceNoOverwrite Then
                If Not ResolveInsertConflicts(plan, workspace, placePath) Then Return
            End If
            ' Collects the files this call actually writes, so that they can be removed if the
            ' insert fails or is cancelled.
            Dim extractedFiles As New List(Of String)()
            Try
                Dim placeCmd As ControlDefinition
                Using zip As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
                    ExtractInsertPlan(zip, plan, enforceNoOverwrite, extractedFiles)
                End Using
                ' Tracking is set up only in enforceNoOverwrite mode, so HandleAfterStandardPlace
                ' can later remove the files when no occurrence was placed.
                If enforceNoOverwrite Then PrepareStandardPlaceTracking("ipt", placePath, extractedFiles)
                Hide()
                BringInventorToFront_NoMinimize()
                ' The path is posted as a file-name event right before the place command runs, so
                ' that the command picks this file up instead of asking for one.
                invApp.CommandManager.PostPrivateEvent(PrivateEventTypeEnum.kFileNameEvent, placePath)
                placeCmd = invApp.CommandManager.ControlDefinitions("AssemblyPlaceComponentCmd")
                ' Execute2(False) runs the command asynchronously: the method returns while the
                ' user is still placing, which is why cleanup is deferred to
                ' HandleAfterStandardPlace.
                placeCmd.Execute2(False)
            Catch ex As Exception
                ' On failure the files extracted so far are deleted and tracking is reset, then
                ' the exception is rethrown to the caller.
                If enforceNoOverwrite Then
                    DeleteStandardExtractedFiles(extractedFiles)
                    ClearStandardPlaceTracking()
                End If
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow as InsertSinglePart, but the plan also holds every child listed in the selected
    ''' entry, so a whole assembly's files are extracted together.
    ''' </summary>
    Private Sub InsertAssembly(selected As LibraryItem, Optional enforceNoOverwrite As Boolean = True)
        Dim asmDoc As AssemblyDocument = TryCast(invApp.ActiveDocument, AssemblyDocument)
        If asmDoc Is Nothing Then
            MessageBox.Show("Musisz mieć otwarty dokument złożenia.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            Dim workspace As String = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
            ' Children are looked up case-insensitively by ModelPath across all entries, hidden
            ' ones included. A child that is not found yields Nothing, which AddLibraryItemOnce
            ' drops.
            Dim allItems As List(Of LibraryItem) = LibraryRepository.ReadItems(manager.LIBRARY_PATH)
            Dim itemsToInsert As New List(Of LibraryItem)()
            AddLibraryItemOnce(itemsToInsert, selected)
            If selected.Children IsNot Nothing Then
                For Each childPath As String In selected.Children
                    Dim child As LibraryItem = allItems.FirstOrDefault(Function(x) String.Equals(x.ModelPath, childPath, StringComparison.OrdinalIgnoreCase))
                    AddLibraryItemOnce(itemsToInsert, child)
                Next
            End If
            Dim plan As New List(Of InsertExtractTarget)()
            For Each planItem As LibraryItem In itemsToInsert
                AddInsertPlanForItem(plan, planItem, workspace)
            Next
            Dim placePath As String = BuildInsertTargetPath(workspace, selected)
            If enforceNoOverwrite Then
                If Not ResolveInsertConflicts(plan, workspace, placePath) Then Return
            End If
            Dim extractedFiles As New List(Of String)()
            Try
                Dim placeCmd As ControlDefinition
                Using zip As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
                    ExtractInsertPlan(zip, plan, enforceNoOverwrite, extractedFiles)
                End Using
                ' Tracked as "iam" against the assembly's path. The child files extracted with it
                ' are tracked too, so they are removed along with it.
                If enforceNoOverwrite Then PrepareStandardPlaceTracking("iam", placePath, extractedFiles)
                Hide()
                BringInventorToFront_NoMinimize()
                invApp.CommandManager.PostPrivateEvent(PrivateEventTypeEnum.kFileNameEvent, placePath)
                placeCmd = invApp.CommandManager.ControlDefinitions("AssemblyPlaceComponentCmd")
                placeCmd.Execute2(False)
            Catch ex As Exception
                If enforceNoOverwrite Then
                    DeleteStandardExtractedFiles(extractedFiles)
                    ClearStandardPlaceTracking()
                End If
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called after the place command ends. If the tracked path gained no new occurrence, the files
    ''' extracted for that insert are deleted.
    ''' </summary>
    Private Sub HandleAfterStandardPlace()
        Try
            If Not HasNewOccurrenceForDocumentPath(standardPendingPlacePath) Then DeleteStandardExtractedFiles(standardPendingExtractedFiles)
        Finally
            ' Runs in Finally, so tracking is reset even when the occurrence check or the deletion
            ' throws.
            ClearStandardPlaceTracking()
        End Try
    End Sub

    ''' <summary>
    ''' The collections are replaced with empty ones rather than Nothing, so later lookups and loops
    ''' need no null checks. The dictionary keeps the case-insensitive path comparison used
    ''' elsewhere.
    ''' </summary>
    Private Sub ClearStandardPlaceTracking()
        standardPendingMode = Nothing
        standardPendingPlacePath = Nothing
        standardPendingExistingOccNames = Nothing
        standardPendingExtractedFiles = New List(Of String)()
        standardInsertConflictDecisions = New Dictionary(Of String, InsertConflictDecision)(StringComparer.OrdinalIgnoreCase)
    End Sub

    Private Function BuildInsertTargetPath(workspace As String, item As LibraryItem) As String
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.ModelPath) Then Return Nothing
        Dim ext As String = System.IO.Path.GetExtension(item.ModelPath)
        ' Drawings go under the workspace's drawings folder and everything else directly under the
        ' workspace. For example, with workspace C:\WS, Bolt.ipt becomes C:\WS\Bolt.ipt and
        ' Bolt.idw becomes C:\WS\<DrawingsName>\Bolt.idw.
        If String.Equals(item.Type, "idw", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ext, ".idw", StringComparison.OrdinalIgnoreCase) Then
            Return CombineWithinBase(System.IO.Path.Combine(workspace, RoboFolders.DrawingsName), item.ModelPath)
        End If
        Return CombineWithinBase(workspace, item.ModelPath)
    End Function

    ''' <summary>
    ''' Returns Nothing when the relative path resolves outside basePath. For example, base C:\WS
    ''' with ..\x.ipt resolves to C:\x.ipt and is rejected; a rooted relative path elsewhere is
    ''' rejected the same way.
    ''' </summary>
    Private Shared Function CombineWithinBase(basePath As String, relativePath As String) As String
        Dim combined As String = System.IO.Path.Combine(basePath, relativePath)
        ' A trailing separator is appended so that a sibling such as C:\WS2\a does not pass the
        ' prefix test for C:\WS. An empty base is resolved as the current directory.
        Dim fullBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(basePath), ".", basePath)).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim fullTarget As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(combined), ".", combined))
        If Not fullTarget.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        ' The combined path is returned as built, not the normalized full path used for the check.
        Return combined
    End Function

    Private Sub AddInsertPlanTarget(plan As List(Of InsertExtractTarget), entryName As String, targetPath As String)
        If plan Is Nothing Then Return
        If String.IsNullOrWhiteSpace(entryName) OrElse String.IsNullOrWhiteSpace(targetPath) Then Return
        ' Deduplicates by target path, case-insensitively, and the first entry wins. A Nothing
        ' target from CombineWithinBase is dropped silently, so that file is simply not extracted.
        If plan.Any(Function(t) String.Equals(t.TargetPath, targetPath, StringComparison.OrdinalIgnoreCase)) Then Return
        plan.Add(New InsertExtractTarget() With {.EntryName = entryName, .TargetPath = targetPath})
    End Sub

    Private Sub AddInsertPlanForItem(plan As List(Of InsertExtractTarget), item As LibraryItem, workspace As String)
        If item Is Nothing Then Return
        AddInsertPlanTarget(plan, item.ModelPath, BuildInsertTargetPath(workspace, item))
        ' The drawing always goes under the drawings folder, whatever its type. The archive entry
        ' name doubles as the relative path on disk.
        If Not String.IsNullOrWhiteSpace(item.DrawingPath) Then AddInsertPlanTarget(plan, item.DrawingPath, CombineWithinBase(System.IO.Path.Combine(workspace, RoboFolders.DrawingsName), item.DrawingPath))
    End Sub

    ''' <summary>
    ''' Keeps the first entry per ModelPath, case-insensitively, and ignores Nothing, which is what
    ''' an unmatched child yields.
    ''' </summary>
    Private Sub AddLibraryItemOnce(items As List(Of LibraryItem), item As LibraryItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.ModelPath) Then Return
        If Not items.Any(Function(x) String.Equals(x.ModelPath, item.ModelPath, StringComparison.OrdinalIgnoreCase)) Then items.Add(item)
    End Sub

    ''' <summary>
    ''' Returns False when the dialog is cancelled or a row cannot be decided. Otherwise it fills
    ''' standardInsertConflictDecisions and rewrites plan targets and placePath to the existing
    ''' files the user chose to keep.
    ''' </summary>
    Private Function ResolveInsertConflicts(plan As List(Of InsertExtractTarget), workspace As String, ByRef placePath As String) As Boolean
        ' Reset before the early exits, so decisions from an earlier insert never carry over.
        standardInsertConflictDecisions = New Dictionary(Of String, InsertConflictDecision)(StringComparer.OrdinalIgnoreCase)
        If plan Is Nothing OrElse plan.Count = 0 Then Return True

        Dim rows As New List(Of InsertConflictResolutionRow)()
        ' Clashes are judged by file name anywhere in the workspace, not only by the exact target
        ' path, so only bare names are collected.
        Dim plannedNames As New HashSet(Of String)(plan.Where(Function(p) p IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p.TargetPath)).Select(Function(p) System.IO.Path.GetFileName(p.TargetPath)), StringComparer.OrdinalIgnoreCase)
        ' Built once for the planned names, then queried for each row to mark files the active
        ' assembly already uses.
        Dim usageIndex As ActiveAssemblyUsageIndex = GetActiveAssemblyUsageIndex(plannedNames)

        ' First pass: the exact target already exists. Every row defaults to keeping the existing
        ' file.
        For Each target As InsertExtractTarget In plan
            If target Is Nothing OrElse String.IsNullOrWhiteSpace(target.TargetPath) Then Continue For
            If System.IO.File.Exists(target.TargetPath) Then
                rows.Add(New InsertConflictResolutionRow() With {
                    .FileName = System.IO.Path.GetFileName(target.TargetPath),
                    .Source = "miejsce docelowe",
                    .ExistingPath = target.TargetPath,
                    .TargetPath = target.TargetPath,
                    .IsUsedInActiveAssembly = IsUsedByActiveAssembly(target.TargetPath, usageIndex),
                    .CanOverwrite = True,
                    .CanUseExisting = True,
                    .SelectedAction = "Użyj istniejącego"})
            End If
        Next

        Try
            If Not String.IsNullOrWhiteSpace(workspace) AndAlso System.IO.Directory.Exists(workspace) Then
                ' Second pass: any file in the workspace tree with a planned name, even in another
                ' folder. Paths already recorded by the first pass are skipped. An error while
                ' walking the folders ends the scan, and the rows found up to then are kept.
                For Each filePath As String In System.IO.Directory.EnumerateFiles(workspace, "*.*", System.IO.SearchOption.AllDirectories)
                    Dim fileName As String = System.IO.Path.GetFileName(filePath)
                    If Not plannedNames.Contains(fileName) Then Continue For
                    ' When two planned targets share a file name, every file found with that name
                    ' is matched to the first one.
                    Dim match As InsertExtractTarget = plan.FirstOrDefault(Function(p) p IsNot Nothing AndAlso String.Equals(System.IO.Path.GetFileName(p.TargetPath), fileName, StringComparison.OrdinalIgnoreCase))
                    If match Is Nothing Then Continue For
                    If rows.Any(Function(r) String.Equals(r.ExistingPath, filePath, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    Dim isTargetPath As Boolean = String.Equals(filePath, match.TargetPath, StringComparison.OrdinalIgnoreCase)
                    rows.Add(New InsertConflictResolutionRow() With {
                        .FileName = fileName,
                        .Source = If(isTargetPath, "miejsce docelowe", "plik w workspace"),
                        .ExistingPath = filePath,
                        .TargetPath = match.TargetPath,
                        .IsUsedInActiveAssembly = IsUsedByActiveAssembly(filePath, usageIndex),
                        .CanOverwrite = True,
                        .CanUseExisting = True,
                        .SelectedAction = "Użyj istniejącego"})
                Next
            End If
        Catch ex As Exception
        End Try

        If rows.Count = 0 Then Return True
        ' Only when rows remain after collapsing does the user see the dialog.
        rows = CollapseInsertConflictRows(rows)
        If rows.Count = 0 Then Return True

        Dim dialog As New InsertConflictResolutionDialog(rows)
        dialog.Owner = Me
        If Not dialog.ShowDialog() Then Return False

        For Each row As InsertConflictResolutionRow In dialog.Items
            If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.TargetPath) Then Continue For
            ' Each row starts out as "use existing" with the row's chosen existing path.
            Dim decision As New InsertConflictDecision() With {
                .TargetPath = row.TargetPath,
                .ExistingPath = row.UseExistingPath,
                .UseExisting = True,
                .Overwrite = False,
                .DeleteExistingPaths = New List(Of String)()}
            ' Overwrite applies only when the row's action string equals this exact option text
            ' and overwriting is allowed. Every existing copy is then listed once for deletion.
            If row.SelectedAction = "Nadpisz z biblioteki" AndAlso row.CanOverwrite Then
                decision.UseExisting = False
                decision.Overwrite = True
                If row.ExistingPaths IsNot Nothing Then
                    For Each existingPath As String In row.ExistingPaths
                        If String.IsNullOrWhiteSpace(existingPath) Then Continue For
                        If Not decision.DeleteExistingPaths.Any(Function(x) String.Equals(x, existingPath, StringComparison.OrdinalIgnoreCase)) Then decision.DeleteExistingPaths.Add(existingPath)
                    Next
                End If
            ElseIf row.CanUseExisting AndAlso Not String.IsNullOrWhiteSpace(row.UseExistingPath) Then
                decision.UseExisting = True
                decision.Overwrite = False
                decision.ExistingPath = row.UseExistingPath
            Else
                ' A row that can neither be overwritten nor mapped to one existing path aborts the
                ' whole insert.
                MessageBox.Show("Nie można jednoznacznie użyć istniejącego pliku dla: " & row.FileName, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
            ' Keyed by the planned target path, so a later row for the same target replaces an
            ' earlier one.
            standardInsertConflictDecisions(row.TargetPath) = decision
        Next

        Dim placeDecision As InsertConflictDecision = Nothing
        ' When the placed file is kept rather than overwritten, Inventor places the existing copy.
        ' For example, C:\WS\Bolt.ipt becomes C:\WS\Parts\Bolt.ipt when that copy was chosen.
        If standardInsertConflictDecisions.TryGetValue(placePath, placeDecision) Then
            If placeDecision.UseExisting AndAlso System.IO.File.Exists(placeDecision.ExistingPath) Then
                placePath = placeDecision.ExistingPath
                ' The decision is also stored under the redirected path, so a lookup by either
                ' path finds it.
                If Not standardInsertConflictDecisions.ContainsKey(placePath) Then standardInsertConflictDecisions(placePath) = placeDecision
            End If
        End If

        ' The same redirection is applied to each plan target, but only when the chosen existing
        ' file is still on disk.
        For Each target As InsertExtractTarget In plan
            If target Is Nothing OrElse String.IsNullOrWhiteSpace(target.TargetPath) Then Continue For
            Dim originalTargetPath As String = target.TargetPath
            Dim targetDecision As InsertConflictDecision = Nothing
            If standardInsertConflictDecisions.TryGetValue(originalTargetPath, targetDecision) Then
                If targetDecision.UseExisting AndAlso System.IO.File.Exists(targetDecision.ExistingPath) Then
                    target.TargetPath = targetDecision.ExistingPath
                    If Not standardInsertConflictDecisions.ContainsKey(target.TargetPath) Then standardInsertConflictDecisions(target.TargetPath) = targetDecision
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Category tree of the items: up to three levels from Tags (GroupKey from Key1..Key3), items
    ''' sorted by name at the deepest tagged level. Items without tags go under "— bez kategorii —",
    ''' whose empty TagPath keeps it from being renamed.
    ''' </summary>
    Private Function BuildTree(items As IEnumerable(Of LibraryItem)) As List(Of LibraryNode)
        Dim roots As New List(Of LibraryNode)()
        If items Is Nothing Then Return roots

        For Each item In items.Where(Function(i) i IsNot Nothing).OrderBy(Function(i) i.FileNameNoExt, StringComparer.OrdinalIgnoreCase)
            ' Tags are trimmed, Nothing becomes empty, and reading stops at the first empty tag,
            ' keeping at most three. For example, {"BOLTS", " M8 ", "", "X"} gives {"BOLTS",
            ' "M8"}.
            Dim tags = If(item.Tags, New List(Of String)()).Select(Function(t) If(t, "").Trim()).TakeWhile(Function(t) t.Length > 0).Take(3).ToList()
            Dim level = roots
            Dim parent As LibraryNode = Nothing
            If tags.Count = 0 Then
                ' All untagged items share the single "0|" node. Its name is the GroupTag of the
                ' first such item in the name order above, because a node's name is set only when
                ' the node is created.
                parent = FindOrAddNode(roots, item.GroupTag, "0|", 0, New List(Of String)())
            Else
                For i = 0 To tags.Count - 1
                    ' Keys are upper-cased, so tags differing only in case share a node. The node
                    ' is named after the first item seen.
                    Dim key = "1|" & tags(i).ToUpperInvariant()
                    ' The tag path up to this level is kept on the node for
                    ' RenameCategoryInEntryList.
                    parent = FindOrAddNode(level, tags(i), key, i, tags.Take(i + 1).ToList())
                    level = parent.Items
                Next
            End If
            ' An item is listed only at its deepest node. Elements keep the name order because
            ' items are visited sorted.
            parent.Elements.Add(item)
        Next

        SortNodes(roots)
        Return roots
    End Function

    Private Shared Function FindOrAddNode(nodes As List(Of LibraryNode), name As String, groupKey As String, level As Integer, tagPath As List(Of String)) As LibraryNode
        ' The group key is already upper-cased by BuildTree, so an ordinal comparison is enough.
        Dim node = nodes.FirstOrDefault(Function(n) String.Equals(n.GroupKey, groupKey, StringComparison.Ordinal))
        If node Is Nothing Then
            node = New LibraryNode With {.Name = name, .GroupKey = groupKey, .Level = level, .TagPath = tagPath}
            nodes.Add(node)
        End If
        Return node
    End Function

    Private Shared Sub SortNodes(nodes As List(Of LibraryNode))
        ' "0|" (no category) sorts ahead of every "1|" key.
        nodes.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(a.GroupKey, b.GroupKey))
        For Each n In nodes
            SortNodes(n.Items)
        Next
    End Sub

    ''' <summary>
    ''' Renames one category: every entry whose tags start with the category's path gets the new
    ''' name at that level (stored upper-case, like all tags).
    ''' </summary>
    Private Shared Sub RenameCategoryInEntryList(entries As List(Of LibraryItem), tagPath As List(Of String), newName As String, level As Integer, ByRef updated As Integer)
        ' level is zero-based, and the path must reach it.
        If entries Is Nothing OrElse tagPath Is Nothing OrElse tagPath.Count <= level Then Exit Sub

        For Each entry In entries
            If entry Is Nothing OrElse entry.Tags Is Nothing OrElse entry.Tags.Count <= level Then Continue For
            Dim matches As Boolean = True
            ' Every tag up to and including level must match, after trimming and ignoring case, so
            ' a category with the same name under another parent is left alone. For example, with
            ' path {"BOLTS", "M8"}, level 1 and new name "M10", {"bolts", "M8", "X"} becomes
            ' {"bolts", "M10", "X"}, while {"NUTS", "M8"} is unchanged.
            For i = 0 To level
                If Not String.Equals(If(entry.Tags(i), "").Trim(), tagPath(i), StringComparison.OrdinalIgnoreCase) Then matches = False : Exit For
            Next
            If Not matches Then Continue For

            entry.Tags(level) = newName
            ' ByRef, so a caller can add up the count over several lists.
            updated += 1
        Next
    End Sub

    ''' <summary>
    ''' Adds a file to the library. An assembly is added with every component it uses (the file
    ''' names, flat, as InsertAssembly extracts them): the components ticked in the tree become
    ''' visible entries with their own description and categories, the others hidden ones. Each
    ''' entry takes its drawing along when the model has one.
    ''' </summary>
    Private Sub AddLibraryEntry(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) OrElse Not System.IO.File.Exists(filePath) Then Exit Sub

        ' Duplicates are judged by bare file name, because entries are stored flat under their
        ' file names.
        Dim existing = GetExistingLibraryModelPaths()
        If existing.Contains(System.IO.Path.GetFileName(filePath)) Then
            MessageBox.Show("Ten plik jest już w bibliotece: " & System.IO.Path.GetFileName(filePath), "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim pending As New List(Of PendingLibraryAdd)()
        Dim thumbGen As New ThumbnailGenerator(invApp)
        ' An assembly opened only to read its structure is closed again at the end.
        Dim openedHere As Document = Nothing

        Try
            If String.Equals(System.IO.Path.GetExtension(filePath), ".iam", StringComparison.OrdinalIgnoreCase) Then
                Dim wasOpen As Boolean = False
                ' Checked before Open, so that an assembly the user already had open is not closed
                ' at the end.
                For Each doc As Document In invApp.Documents
                    If String.Equals(doc.FullFileName, filePath, StringComparison.OrdinalIgnoreCase) Then wasOpen = True
                Next
                Dim asmDoc = TryCast(invApp.Documents.Open(filePath, False), AssemblyDocument)
                If asmDoc Is Nothing Then Exit Sub
                If Not wasOpen Then openedHere = asmDoc

                builder = New BudowanieDrzewaIJegoAnaliza(asmDoc, invApp)
                builder.Build(Nothing, False, Nothing, 0, 100, Nothing)
                thumbGen.LoadExistingThumbnailsToDictionary(invApp, builder.UniqueDocuments)
                Dim treeRoot As AssemblyTreeNode = builder.TreeRoot

                Dim dlg As New AssemblyAddToLibraryAsTree(treeRoot, thumbGen.ThumbnailsDict) With {.Owner = Me}
                ' Not True also covers a Nothing result, and nothing has been written at that
                ' point.
                If dlg.ShowDialog() <> True Then Exit Sub

                ' Every component still becomes an entry; only the ticked ones are made visible.
                Dim selectedPaths As New HashSet(Of String)(GetAllSelected(treeRoot).Select(Function(n) n.FilePath), StringComparer.OrdinalIgnoreCase)
                For Each node In GetAllNodes(treeRoot)
                    Dim fileName = System.IO.Path.GetFileName(node.FilePath)
                    ' A component used in several places, or already in the library, is added once.
                    If existing.Contains(fileName) OrElse pending.Any(Function(p) String.Equals(System.IO.Path.GetFileName(p.Node.FilePath), fileName, StringComparison.OrdinalIgnoreCase)) Then Continue For

                    Dim add As New PendingLibraryAdd With {
                        .Node = node,
                        .Children = GetAllDescendantPaths(node).Distinct(StringComparer.OrdinalIgnoreCase).ToList(),
                        .IsVisible = selectedPaths.Contains(node.FilePath),
                        .PreviewBytes = GetThumbnailBytesFromDictionary(thumbGen.ThumbnailsDict, node.FilePath)
                    }
                    ' Cancelling the description of any visible component abandons the whole add,
                    ' because nothing is written until after the loop.
                    If add.IsVisible AndAlso Not AskEntryDescription(add, thumbGen.ThumbnailsDict) Then Exit Sub
                    pending.Add(add)
                Next
            Else
                ' Its drawing, as the assembly's tree finds them: "<name>.idw" in the workspace (the part's
                ' folder when there is none or the part lies outside it), not in OldVersions, the one in
                ' the drawings folder first.
                Dim sep = System.IO.Path.DirectorySeparatorChar
                Dim root As String = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
                ' Falls back to the part's own folder when there is no workspace or the part lies
                ' outside it.
                If String.IsNullOrWhiteSpace(root) OrElse Not System.IO.Path.GetFullPath(filePath).StartsWith(System.IO.Path.GetFullPath(root).TrimEnd(sep) & sep, StringComparison.OrdinalIgnoreCase) Then
                    root = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(filePath))
                End If
                Dim drawingsFolder = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, RoboFolders.DrawingsName)).TrimEnd(sep) & sep
                ' In the OrderBy, False sorts before True, so a drawing inside the drawings folder
                ' comes first.
                Dim drawing = System.IO.Directory.GetFiles(root, System.IO.Path.GetFileNameWithoutExtension(filePath) & ".idw", System.IO.SearchOption.AllDirectories).
                    Where(Function(d) d.IndexOf(sep & "OldVersions" & sep, StringComparison.OrdinalIgnoreCase) < 0).
                    OrderBy(Function(d) Not System.IO.Path.GetFullPath(d).StartsWith(drawingsFolder, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
                Dim add As New PendingLibraryAdd With {
                    .Node = New AssemblyTreeNode With {.FilePath = filePath, .HasDrawing = drawing IsNot Nothing, .DrawingPath = drawing},
                    .Children = New List(Of String)(),
                    .IsVisible = True,
                    .PreviewBytes = ReadPreviewBytes(thumbGen, filePath)
                }
                ' A single-entry preview dictionary keyed by file name, so the description dialog
                ' can show this file's image.
                Dim previews As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase) From {{System.IO.Path.GetFileName(filePath), add.PreviewBytes}}
                If Not AskEntryDescription(add, previews) Then Exit Sub
                pending.Add(add)
            End If

            ' Empty when every component was already in the library.
            If pending.Count = 0 Then Exit Sub

            ' All entries go into the archive in one update: model and drawing at the root under
            ' their file names, the preview under previews/<name>.png. For example, Frame.IAM gets
            ' the type "iam".
            LibraryRepository.UpdateLibrary(manager.LIBRARY_PATH,
                Sub(ctx)
                    For Each add In pending
                        Dim node = add.Node
                        Dim modelEntry = System.IO.Path.GetFileName(node.FilePath)
                        ctx.AddOrReplaceFile(node.FilePath, modelEntry)

                        Dim item As New LibraryItem With {
                            .ModelPath = modelEntry,
                            .Type = System.IO.Path.GetExtension(modelEntry).TrimStart("."c).ToLowerInvariant(),
                            .DisplayName = add.DisplayName,
                            .Description = If(add.Description, String.Empty),
                            .Tags = If(add.Tags, New List(Of String)()),
                            .Children = add.Children,
                            .IsVisible = add.IsVisible,
                            .DateAdded = System.IO.File.GetLastWriteTime(node.FilePath)
                        }
                        If node.HasDrawing AndAlso System.IO.File.Exists(node.DrawingPath) Then
                            item.DrawingPath = System.IO.Path.GetFileName(node.DrawingPath)
                            ctx.AddOrReplaceFile(node.DrawingPath, item.DrawingPath)
                        End If
                        If add.PreviewBytes IsNot Nothing AndAlso add.PreviewBytes.Length > 0 Then
                            item.PreviewPath = "previews/" & System.IO.Path.GetFileNameWithoutExtension(modelEntry) & ".png"
                            ctx.AddOrReplaceBytes(add.PreviewBytes, item.PreviewPath)
                        End If
                        ctx.Items.Add(item)
                    Next
                End Sub)

            ' Reloads the library so that the new entries appear.
            LoadLibrary(True)
            MessageBox.Show("Dodano do biblioteki: " & pending.Count.ToString() & " plik(ów).", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Nie udało się dodać pliku do biblioteki:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Try
                ' Closed without saving, and only when this method opened it. A failure to close
                ' is ignored, so it does not hide the outcome already reported.
                If openedHere IsNot Nothing Then openedHere.Close(True)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the name, description and categories of a visible entry. False when cancelled.
    ''' </summary>
    Private Function AskEntryDescription(add As PendingLibraryAdd, previews As Dictionary(Of String, Byte())) As Boolean
        Dim dlg As New InputDialog(add.Node.FilePath, invApp, previews) With {.Owner = Me}
        If dlg.ShowDialog() <> True Then Return False
        add.Description = dlg.ResponseText
        ' Nothing tags from the dialog become an empty list, so Tags is never Nothing.
        add.Tags = If(dlg.ResponseTags, New List(Of String)())
        add.DisplayName = dlg.ResponseDisplayName
        Return True
    End Function

    ''' <summary>
    ''' The thumbnail of an Inventor file (opened invisibly), the Windows icon of any other file, or
    ''' the placeholder.
    ''' </summary>
    Private Function ReadPreviewBytes(thumbGen As ThumbnailGenerator, filePath As String) As Byte()
        Dim bytes As Byte() = Nothing
        Try
            If manager.IsInventorDocument(filePath) Then
                Dim doc As Document = Nothing
                Try
                    ' Opened invisibly just to read the thumbnail, then closed without saving in
                    ' Finally, even when reading fails.
                    doc = invApp.Documents.Open(filePath, False)
                    bytes = thumbGen.ReadThumbnailWhenAvailableV2(doc, 180, 1000)
                Finally
                    If doc IsNot Nothing Then doc.Close(True)
                End Try
            Else
                bytes = thumbGen.GetWindowsFileTypeIconBytes(filePath, 180, 180)
            End If
        Catch
        End Try
        ' Any failure, or an empty read, falls back to the placeholder image.
        If bytes Is Nothing OrElse bytes.Length = 0 Then bytes = thumbGen.GetPlaceholderImageBytes()
        Return bytes
    End Function

End Class
