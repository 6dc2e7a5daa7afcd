' Handles the library browser's custom insert and the extraction of library files from a zip
' archive into the active Inventor workspace, including resolving clashes with files that already
' exist. Conflict rows are merged per target path into one row with a recommended existing copy
' and a default action. Extraction then looks up a per-target decision in
' standardInsertConflictDecisions, which drives whether to skip, overwrite or refuse. Before
' placement starts, a snapshot of occurrence names is stored so a new occurrence can be detected
' afterwards. Extracted files are recorded so they can be deleted later, and deletion only ever
' touches paths inside the active workspace.
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Interop
Imports System.IO.Compression
Imports Inv = Inventor
Imports Newtonsoft.Json

Partial Public Class ROBO_LIBRARY_Browser
    Inherits Window

    ' Aktualnie wskazana pozycja w drzewie biblioteki

#Region "Wstaw niestandardowo"
    ''' <summary>
    ''' Merges raw rows into one row per target path, matched case-insensitively; rows that are
    ''' Nothing or have a blank TargetPath are dropped, and a Nothing input gives an empty list.
    ''' </summary>
    Private Function CollapseInsertConflictRows(rawRows As List(Of InsertConflictResolutionRow)) As List(Of InsertConflictResolutionRow)
        Dim grouped As New List(Of InsertConflictResolutionRow)()

        If rawRows Is Nothing Then Return grouped

        For Each groupedRows In rawRows _
            .Where(Function(r) r IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(r.TargetPath)) _
            .GroupBy(Function(r) r.TargetPath, StringComparer.OrdinalIgnoreCase)

            Dim sourceRows = groupedRows.ToList()
            Dim targetPath = groupedRows.Key

            Dim existingPaths = sourceRows _
                .Select(Function(r) r.ExistingPath) _
                .Where(Function(p) Not String.IsNullOrWhiteSpace(p)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()

            ' A copy counts as already at the destination when its path starts with the target
            ' path, e.g. target C:\WS\Lib\Bolt.ipt matches an existing C:\WS\Lib\Bolt.ipt.
            Dim targetExistingPath = existingPaths.FirstOrDefault(Function(p) p.StartsWith(targetPath, StringComparison.OrdinalIgnoreCase))
            Dim activeTargetPaths = sourceRows _
                .Where(Function(r) r.IsUsedInActiveAssembly) _
                .Select(Function(r) r.ExistingPath) _
                .Where(Function(p) Not String.IsNullOrWhiteSpace(p)) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList()

            ' Recommendation priority: the copy at the destination, then the only copy used by the
            ' active assembly, then the only existing copy. With two workspace copies and neither
            ' in use, nothing is recommended and CanUseExisting ends up False.
            Dim recommendedExistingPath As String = Nothing
            If Not String.IsNullOrWhiteSpace(targetExistingPath) Then
                recommendedExistingPath = targetExistingPath
            ElseIf activeTargetPaths.Count = 1 Then
                recommendedExistingPath = activeTargetPaths(0)
            ElseIf existingPaths.Count = 1 Then
                recommendedExistingPath = existingPaths(0)
            End If

            ' The label tells the user whether the suggested copy sits at the destination itself
            ' or elsewhere in the workspace.
            Dim sourceText As String = If(Not String.IsNullOrWhiteSpace(targetExistingPath), "miejsce docelowe", "plik w workspace")
            Dim canUseExisting As Boolean = Not String.IsNullOrWhiteSpace(recommendedExistingPath)
            Dim canOverwrite As Boolean = True
            ' The default is to keep the existing file whenever a copy was recommended, and
            ' otherwise to overwrite from the library.
            Dim defaultAction As String

            If canUseExisting Then
                defaultAction = "Użyj istniejącego"
            ElseIf canOverwrite Then
                defaultAction = "Nadpisz z biblioteki"
            Else
                defaultAction = "Użyj istniejącego"
            End If

            grouped.Add(New InsertConflictResolutionRow() With {
                .FileName = Path.GetFileName(targetPath),
                .Source = sourceText,
                .ExistingPath = recommendedExistingPath,
                .ExistingPaths = existingPaths,
                .UseExistingPath = recommendedExistingPath,
                .TargetPath = targetPath,
                .IsUsedInActiveAssembly = activeTargetPaths.Count > 0,
                .CanOverwrite = canOverwrite,
                .CanUseExisting = canUseExisting,
                .SelectedAction = defaultAction
            })
        Next

        Return grouped
    End Function


    ''' <summary>
    ''' Walks every document referenced by the active document. It records the full paths whose file
    ''' name is in fileNames, plus the base name of every referenced part or assembly. Errors are
    ''' swallowed per document and overall, so a failure returns whatever was collected so far.
    ''' </summary>
    Private Function GetActiveAssemblyUsageIndex(fileNames As HashSet(Of String)) As ActiveAssemblyUsageIndex
        Dim usage As New ActiveAssemblyUsageIndex()

        Try
            Dim doc As Inv.Document = invApp.ActiveDocument
            If doc Is Nothing Then Return usage

            For Each refDoc As Inv.Document In doc.AllReferencedDocuments
                Try
                    Dim fullPath As String = refDoc.FullFileName
                    If String.IsNullOrWhiteSpace(fullPath) Then Continue For

                    Dim refName As String = Path.GetFileName(fullPath)
                    Dim refBaseName As String = Path.GetFileNameWithoutExtension(fullPath)
                    Dim refExt As String = Path.GetExtension(fullPath).ToLowerInvariant()

                    ' Whether the name matches depends on the comparer the caller built the set
                    ' with.
                    If fileNames IsNot Nothing AndAlso fileNames.Contains(refName) Then
                        usage.ReferencedPaths.Add(fullPath)
                    End If

                    If refExt = ".ipt" OrElse refExt = ".iam" Then
                        usage.ReferencedModelBaseNames.Add(refBaseName)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Return usage
    End Function

    ''' <summary>
    ''' A file is in use if its exact path is referenced. A drawing also counts when a model with
    ''' the same base name is referenced, e.g. C:\WS\Frame.idw counts if any Frame.ipt or Frame.iam
    ''' is referenced.
    ''' </summary>
    Private Function IsUsedByActiveAssembly(filePath As String, usage As ActiveAssemblyUsageIndex) As Boolean
        If usage Is Nothing OrElse String.IsNullOrWhiteSpace(filePath) Then Return False
        If usage.ReferencedPaths.Contains(filePath) Then Return True

        Dim ext = Path.GetExtension(filePath).ToLowerInvariant()
        If ext = ".idw" Then
            Dim baseName = Path.GetFileNameWithoutExtension(filePath)
            Return usage.ReferencedModelBaseNames.Contains(baseName)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Extracts the entries in plan order; an exception from one entry stops the remaining ones.
    ''' </summary>
    Private Sub ExtractInsertPlan(archive As ZipArchive, plan As List(Of InsertExtractTarget), enforceNoOverwrite As Boolean, extractedFiles As List(Of String))
        If archive Is Nothing OrElse plan Is Nothing Then Return
        For Each item In plan
            ExtractZipEntryWithoutOverwrite(archive, item.EntryName, item.TargetPath, enforceNoOverwrite, extractedFiles)
        Next
    End Sub

    ''' <summary>
    ''' Missing or blank names and entries absent from the archive are skipped silently, and the
    ''' target folder is created before any decision is applied.
    ''' </summary>
    Private Sub ExtractZipEntryWithoutOverwrite(archive As ZipArchive, entryName As String, targetPath As String, enforceNoOverwrite As Boolean, Optional extractedFiles As List(Of String) = Nothing)
        If String.IsNullOrWhiteSpace(entryName) OrElse String.IsNullOrWhiteSpace(targetPath) Then Return

        Dim entry = archive.GetEntry(entryName)
        If entry Is Nothing Then Return

        Directory.CreateDirectory(Path.GetDirectoryName(targetPath))

        Dim decision As InsertConflictDecision = Nothing
        ' With no stored decision for this exact target path, decision stays Nothing and only
        ' enforceNoOverwrite decides what happens to an existing file.
        standardInsertConflictDecisions.TryGetValue(targetPath, decision)

        ' The file exists: UseExisting keeps it; Overwrite removes other listed copies and
        ' replaces it. With no decision it either throws or, when enforcement is off, leaves the
        ' file untouched and does not record it.
        If File.Exists(targetPath) Then
            If decision IsNot Nothing AndAlso decision.UseExisting Then
                Return
            End If

            If decision IsNot Nothing AndAlso decision.Overwrite Then
                DeleteConflictFilesForOverwrite(decision, targetPath)
                Try
                    ' Clearing attributes first lets the overwrite succeed on a read-only file; a
                    ' failure here is ignored and left to ExtractToFile to report.
                    File.SetAttributes(targetPath, FileAttributes.Normal)
                Catch
                End Try
                entry.ExtractToFile(targetPath, True)

                ' Each path is recorded once, compared case-insensitively, so later cleanup does
                ' not process it twice.
                If extractedFiles IsNot Nothing Then
                    If Not extractedFiles.Any(Function(p) String.Equals(p, targetPath, StringComparison.OrdinalIgnoreCase)) Then
                        extractedFiles.Add(targetPath)
                    End If
                End If
            Else
                If enforceNoOverwrite Then
                    Throw New IOException("Plik już istnieje: " & targetPath)
                End If
            End If
        Else
            ' Even when the file is absent, UseExisting skips extraction because the user chose
            ' another existing copy instead.
            If decision IsNot Nothing AndAlso decision.UseExisting Then
                Return
            End If
            If decision IsNot Nothing AndAlso decision.Overwrite Then
                DeleteConflictFilesForOverwrite(decision, targetPath)
            End If
            ' Overwrite is False here, so a file that appeared since the existence check makes
            ' this throw instead of being replaced.
            entry.ExtractToFile(targetPath, False)
            If extractedFiles IsNot Nothing AndAlso File.Exists(targetPath) Then
                If Not extractedFiles.Any(Function(p) String.Equals(p, targetPath, StringComparison.OrdinalIgnoreCase)) Then
                    extractedFiles.Add(targetPath)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the other copies listed in the decision, skipping the target itself because
    ''' extraction replaces it. A path outside the workspace throws, but copies listed earlier may
    ''' already have been deleted by then.
    ''' </summary>
    Private Sub DeleteConflictFilesForOverwrite(decision As InsertConflictDecision, targetPath As String)
        If decision Is Nothing OrElse decision.DeleteExistingPaths Is Nothing Then Return

        For Each filePath In decision.DeleteExistingPaths
            If String.IsNullOrWhiteSpace(filePath) Then Continue For
            If String.Equals(filePath, targetPath, StringComparison.OrdinalIgnoreCase) Then Continue For
            If Not IsPathInsideActiveWorkspace(filePath) Then
                Throw New IOException("Nie można usunąć pliku spoza aktywnego workspace: " & filePath)
            End If
            If File.Exists(filePath) Then
                Try
                    File.SetAttributes(filePath, FileAttributes.Normal)
                Catch
                End Try
                File.Delete(filePath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Must run before the placement begins, because the occurrence names captured here are the
    ''' baseline HasNewOccurrenceForDocumentPath compares against. Extracted paths are copied
    ''' without blanks and without case-insensitive duplicates, keeping their order.
    ''' </summary>
    Private Sub PrepareStandardPlaceTracking(mode As String, placePath As String, extractedFiles As IEnumerable(Of String))
        standardPendingMode = mode
        standardPendingPlacePath = placePath
        standardPendingExistingOccNames = GetOccurrenceNamesForDocumentPath(placePath)
        standardPendingExtractedFiles = New List(Of String)()

        If extractedFiles IsNot Nothing Then
            For Each p In extractedFiles
                If String.IsNullOrWhiteSpace(p) Then Continue For
                If Not standardPendingExtractedFiles.Any(Function(existing) String.Equals(existing, p, StringComparison.OrdinalIgnoreCase)) Then
                    standardPendingExtractedFiles.Add(p)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only top-level occurrences of the active assembly are checked. If the active document is not
    ''' an assembly, or the path is blank, the set is empty.
    ''' </summary>
    Private Function GetOccurrenceNamesForDocumentPath(fullPath As String) As HashSet(Of String)
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim ad As Inv.AssemblyDocument = TryCast(invApp.ActiveDocument, Inv.AssemblyDocument)
            If ad Is Nothing OrElse String.IsNullOrWhiteSpace(fullPath) Then Return names

            For Each occ As Inv.ComponentOccurrence In ad.ComponentDefinition.Occurrences
                Try
                    Dim occDoc As Inv.Document = TryCast(occ.Definition.Document, Inv.Document)
                    If occDoc IsNot Nothing AndAlso String.Equals(occDoc.FullFileName, fullPath, StringComparison.OrdinalIgnoreCase) Then
                        names.Add(occ.Name)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
        Return names
    End Function

    ''' <summary>
    ''' Returns True on the first top-level occurrence of the file whose name was not in the
    ''' snapshot. With no snapshot, any occurrence of the file counts as new.
    ''' </summary>
    Private Function HasNewOccurrenceForDocumentPath(fullPath As String) As Boolean
        Try
            Dim ad As Inv.AssemblyDocument = TryCast(invApp.ActiveDocument, Inv.AssemblyDocument)
            If ad Is Nothing OrElse String.IsNullOrWhiteSpace(fullPath) Then Return False
            Dim existing = If(standardPendingExistingOccNames, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))

            For Each occ As Inv.ComponentOccurrence In ad.ComponentDefinition.Occurrences
                Try
                    Dim occDoc As Inv.Document = TryCast(occ.Definition.Document, Inv.Document)
                    If occDoc IsNot Nothing AndAlso String.Equals(occDoc.FullFileName, fullPath, StringComparison.OrdinalIgnoreCase) Then
                        If Not existing.Contains(occ.Name) Then Return True
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes in reverse order of recording, so the last extracted file goes first. Paths outside
    ''' the workspace are skipped silently, and failed deletions are ignored.
    ''' </summary>
    Private Sub DeleteStandardExtractedFiles(files As IEnumerable(Of String))
        If files Is Nothing Then Return

        Dim orderedFiles As New List(Of String)()
        For Each p In files
            If String.IsNullOrWhiteSpace(p) Then Continue For
            orderedFiles.Add(p)
        Next

        For i As Integer = orderedFiles.Count - 1 To 0 Step -1
            Dim fullPath = orderedFiles(i)
            If Not IsPathInsideActiveWorkspace(fullPath) Then Continue For
            TryDeleteStandardExtractedFile(fullPath)
        Next
    End Sub
    ''' <summary>
    ''' With the defaults there are up to 3 attempts, with a 120 ms sleep after each of the first
    ''' two exceptions, so at most 240 ms of waiting. It sleeps only after an exception, and
    ''' attempts below 1 still make one attempt with no sleep.
    ''' </summary>
    Private Function TryDeleteStandardExtractedFile(path As String, Optional attempts As Integer = 3, Optional delayMs As Integer = 120) As Boolean
        Dim maxAttempts = Math.Max(1, attempts)
        For attempt As Integer = 1 To maxAttempts
            Try
                If File.Exists(path) Then
                    Try
                        File.SetAttributes(path, FileAttributes.Normal)
                    Catch
                    End Try
                    File.Delete(path)
                End If
                If Not File.Exists(path) Then Return True
            Catch
                If attempt < attempts Then System.Threading.Thread.Sleep(delayMs)
            End Try
        Next
        Return False
    End Function

    Private Function IsPathInsideActiveWorkspace(path As String) As Boolean
        Try
            Dim wp = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
            If String.IsNullOrWhiteSpace(wp) OrElse String.IsNullOrWhiteSpace(path) Then Return False
            ' The parameter named path hides the Path class, hence the full System.IO names.
            ' Exactly one trailing separator is added so that for workspace C:\WS the path
            ' C:\WS2\a.ipt is rejected and C:\WS\a.ipt accepted; the workspace folder itself does
            ' not count as inside.
            Dim root = System.IO.Path.GetFullPath(wp).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Dim full = System.IO.Path.GetFullPath(path)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the tracked selection first and falls back to the tree's selected item; the item type
    ''' is compared case-insensitively.
    ''' </summary>
    Private Sub btnInsertCustom_Click(sender As Object, e As RoutedEventArgs)
        ' Użyj aktualnie wskazanego elementu w bibliotece
        Dim item = currentSelectedItem
        If item Is Nothing Then item = TryCast(treeLibrary.SelectedItem, LibraryItem)
        If item Is Nothing Then
            MessageBox.Show("Najpierw wybierz element (IPT lub IAM).", "LORBETOR LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Try
            Select Case (If(item.Type, String.Empty)).ToLowerInvariant()
                Case "ipt"
                    HandleCustomInsert_IPT(item)
                Case "iam"
                    HandleCustomInsert_IAM(item)
                Case Else
                    MessageBox.Show("Wstaw niestandardowo działa tylko dla plików IPT i IAM.", "LORBETOR LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            End Select
        Catch ex As Exception
            ' Pending custom-insert state is cleared on any error so a half-started insert does
            ' not linger.
            MessageBox.Show("Błąd Wstaw niestandardowo: " & ex.Message, "LORBETOR LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
            ClearPendingCustomInsert()
        End Try
    End Sub

    ''' <summary>
    ''' Requires an open assembly as the active document, because occurrences are counted in it
    ''' before the part is inserted.
    ''' </summary>
    Private Sub HandleCustomInsert_IPT(item As LibraryItem)
        Dim iamDoc As Inv.AssemblyDocument = TryCast(invApp.ActiveDocument, Inv.AssemblyDocument)
        If iamDoc Is Nothing Then
            MessageBox.Show("Otwórz dokument złożenia (ASM), aby wstawiać komponent.", "LORBETOR LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Ścieżka IPT w workspace
        Dim workspacePath = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
        ' ModelPath is combined with the workspace root; if it is already rooted, Path.Combine
        ' returns it unchanged.
        Dim iptWorkspacePath = System.IO.Path.Combine(workspacePath, item.ModelPath)

        ' Ustaw stan "Wstaw n"
        pendingMode = "ipt"
        pendingIptPath = iptWorkspacePath
        pendingRootIamPath = Nothing

        ' Zanotuj istniejące nazwy wystąpień tego IPT w bieżącym ASM
        Dim iamDef As Inv.AssemblyComponentDefinition = iamDoc.ComponentDefinition
        ' Existing occurrence names are stored so occurrences created by this insert can be told
        ' apart from earlier ones.
        pendingIptExistingNames = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each occ As Inv.ComponentOccurrence In iamDef.Occurrences
            Try
                If String.Equals(occ.Definition.Document.FullFileName, iptWorkspacePath, StringComparison.OrdinalIgnoreCase) Then
                    pendingIptExistingNames.Add(occ.Name)
                End If
            Catch
            End Try
        Next

        ' Set to True only when the assembly has no occurrence of this part yet.
        pendingSkipFirstCopy = (pendingIptExistingNames.Count = 0)
        InsertSinglePart(item, False)
    End Sub
#End Region

End Class
