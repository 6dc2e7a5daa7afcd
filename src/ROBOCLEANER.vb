' Locates, counts and replaces component occurrences of a given file inside Inventor assemblies,
' tracks which drawing belongs to a model after a conflict replacement, and copies a project's
' file sets into a new folder layout. Candidate parent assemblies come from the shared
' componentToAssembliesMap plus every .iam in the builder's UniqueDocuments. Each candidate is
' reused if it is already open, or opened invisibly and closed again only when it was opened here.
' Path matching goes through SamePathForConflictReplace. Copying fills the shared documentNewPaths
' map from original to copied path, and it needs builder and _sourceProjectIpjPath set first.
Imports System.IO
Imports Inventor
Imports File = System.IO.File
Imports Path = System.IO.Path

Partial Public Class ROBOCLEANER
    Inherits System.Windows.Window
    Implements TeldenexWindow

    ''' <summary>
    ''' Inventor application that every document open, lookup and active-project query in this code
    ''' goes through.
    ''' </summary>
    Private ReadOnly _inventor As Inventor.Application

    Private Spinner As SpinnerManager

    ''' <summary>
    ''' Supplies UniqueDocuments, DrawingDocuments, TreeRoot and the categorized part sets.
    ''' CopyFilesToSelectedFolder uses it without a null check, so it must be assigned before
    ''' copying starts.
    ''' </summary>
    Private builder As BudowanieDrzewaIJegoAnaliza
    Private userPrefix As String

    ''' <summary>
    ''' Model path to drawing path, compared case-insensitively; a later registration for the same
    ''' model overwrites the earlier drawing.
    ''' </summary>
    Private ReadOnly _conflictReplaceDrawings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Dim hwndOknoGlowne As IntPtr

    ''' <summary>
    ''' Must name an existing .ipj before CopyFilesToSelectedFolder runs, otherwise that method
    ''' throws FileNotFoundException.
    ''' </summary>
    Private _sourceProjectIpjPath As String

    ''' <summary>
    ''' Component file path to the set of assembly paths that use it; looked up by exact
    ''' case-insensitive key first, then by a SamePathForConflictReplace scan over all keys.
    ''' </summary>
    Public Shared componentToAssembliesMap As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Original file path to copied path; the copy routines never overwrite an existing key, so the
    ''' first copy of a file wins.
    ''' </summary>
    Public Shared documentNewPaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Cleared at the start of every copy run.
    ''' </summary>
    Private Shared additionalReferenceTargetPaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' When False, drawings are neither counted for progress nor copied.
    ''' </summary>
    Public Shared IncludeDrawings As Boolean


    ''' <summary>
    ''' Returns the first direct occurrence of targetPath found in the candidate assemblies, which
    ''' are searched in case-insensitive path order. On a match the method returns before the close
    ''' step, so an assembly opened here stays open along with the returned occurrence. Assemblies
    ''' that do not match are closed without saving if this method opened them.
    ''' </summary>
    Private Function FindFirstOccurrenceByFullPath(targetPath As String) As ComponentOccurrence
        If String.IsNullOrWhiteSpace(targetPath) Then Return Nothing

        Dim candidateAssemblyPaths = GetCandidateAssemblyPathsForComponent(targetPath)

        For Each asmPath In candidateAssemblyPaths
            If String.IsNullOrWhiteSpace(asmPath) Then
                Continue For
            End If

            ' Komponent do podmiany sam w sobie nie może pełnić roli rodzica.
            If asmPath.Equals(targetPath, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            If Not File.Exists(asmPath) Then
                Continue For
            End If

            Dim openedNow As Boolean = False
            Dim asmDoc As AssemblyDocument = Nothing

            Try
                ' Reusing an already open document keeps openedNow False, which is what stops the
                ' close step from closing a document the session already had open.
                asmDoc = TryCast(GetOpenDocumentByFullPath(asmPath), AssemblyDocument)

                If asmDoc Is Nothing Then
                    asmDoc = TryCast(_inventor.Documents.Open(asmPath, False), AssemblyDocument)
                    openedNow = True
                End If

                If asmDoc Is Nothing Then Continue For

                Dim occ = FindDirectOccurrenceByPath(asmDoc, targetPath)
                If occ IsNot Nothing Then
                    Return occ
                End If

            Catch
                If openedNow AndAlso asmDoc IsNot Nothing Then
                    Try
                        asmDoc.Close(False)
                    Catch
                    End Try
                End If
            End Try

            If openedNow AndAlso asmDoc IsNot Nothing Then
                Try
                    asmDoc.Close(False)
                Catch
                End Try
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Sums the direct occurrences of targetPath over all candidate assemblies. For example, if the
    ''' target is placed twice in one assembly and once in another, the result is 3. Because the
    ''' candidate list is deduplicated, each assembly is counted once. Unlike the finder and the
    ''' replacer, this method does not skip a candidate whose path equals the target.
    ''' </summary>
    Private Function CountOccurrencesOfPath(targetPath As String) As Integer
        If String.IsNullOrWhiteSpace(targetPath) Then Return 0

        Dim count As Integer = 0
        Dim candidateAssemblyPaths = GetCandidateAssemblyPathsForComponent(targetPath)

        For Each asmPath In candidateAssemblyPaths
            If String.IsNullOrWhiteSpace(asmPath) Then
                Continue For
            End If

            If Not File.Exists(asmPath) Then
                Continue For
            End If

            Dim openedNow As Boolean = False
            Dim asmDoc As AssemblyDocument = Nothing

            Try
                asmDoc = TryCast(GetOpenDocumentByFullPath(asmPath), AssemblyDocument)

                If asmDoc Is Nothing Then
                    asmDoc = TryCast(_inventor.Documents.Open(asmPath, False), AssemblyDocument)
                    openedNow = True
                End If

                ' Continue For inside the Try still runs the Finally block, so an opened document
                ' is closed even when it is not an assembly match.
                If asmDoc Is Nothing Then Continue For

                ' Only top-level occurrences are counted; parts nested in subassemblies are found
                ' only when the subassembly is itself among the candidates.
                count += CountDirectOccurrencesByPath(asmDoc, targetPath)

            Finally
                If openedNow AndAlso asmDoc IsNot Nothing Then
                    Try
                        asmDoc.Close(False)
                    Catch
                    End Try
                End If
            End Try
        Next

        Return count
    End Function


    ''' <summary>
    ''' Walks only the assembly's own Occurrences collection. If enumeration throws partway, the
    ''' count gathered so far is returned rather than an error.
    ''' </summary>
    Private Shared Function CountDirectOccurrencesByPath(asmDoc As AssemblyDocument, targetPath As String) As Integer
        If asmDoc Is Nothing Then Return 0

        Dim count As Integer = 0

        Try
            For Each occ As ComponentOccurrence In asmDoc.ComponentDefinition.Occurrences
                Dim p = GetOccurrenceDocumentPath(occ)
                If SamePathForConflictReplace(p, targetPath) Then
                    count += 1
                End If
            Next
        Catch
        End Try

        Return count
    End Function

    ''' <summary>
    ''' Yields an empty string for null, suppressed or unreadable occurrences, so a suppressed
    ''' occurrence never matches a target path and is never counted, found or replaced.
    ''' </summary>
    Private Shared Function GetOccurrenceDocumentPath(occ As ComponentOccurrence) As String
        If occ Is Nothing Then Return ""

        Try
            If occ.Suppressed Then Return ""
        Catch
            Return ""
        End Try

        Try
            Dim refDoc As Document = DirectCast(occ.Definition.Document, Document)
            If refDoc Is Nothing Then Return ""

            Return If(refDoc.FullFileName, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Climbs from the occurrence to its ComponentOccurrences collection, then through a late-bound
    ''' Parent to the AssemblyComponentDefinition, and on to its document. Any missing link or
    ''' exception gives Nothing.
    ''' </summary>
    Private Shared Function GetOwnerAssemblyFromOccurrence(occ As ComponentOccurrence) As AssemblyDocument
        If occ Is Nothing Then Return Nothing

        Try
            Dim parentOccurrences As ComponentOccurrences =
            TryCast(occ.Parent, ComponentOccurrences)
            If parentOccurrences Is Nothing Then Return Nothing

            Dim parentAssemblyDef As AssemblyComponentDefinition =
            TryCast(CObj(parentOccurrences).Parent, AssemblyComponentDefinition)
            If parentAssemblyDef Is Nothing Then Return Nothing

            Return TryCast(parentAssemblyDef.Document, AssemblyDocument)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the list of assemblies that might contain componentPath. The fallback scan stops at
    ''' the first equivalent key, so only one key's assemblies are added. Every .iam from the
    ''' builder is appended whether or not it uses the component, and callers filter by actually
    ''' searching occurrences. Example: ["B.iam", "a.iam", "A.IAM"] is deduplicated to ["B.iam",
    ''' "a.iam"] and then sorted to ["a.iam", "B.iam"].
    ''' </summary>
    Private Function GetCandidateAssemblyPathsForComponent(componentPath As String) As List(Of String)
        Dim result As New List(Of String)

        If Not String.IsNullOrWhiteSpace(componentPath) AndAlso componentToAssembliesMap IsNot Nothing Then
            If componentToAssembliesMap.ContainsKey(componentPath) Then
                result.AddRange(componentToAssembliesMap(componentPath))
            Else
                For Each kvp In componentToAssembliesMap
                    If SamePathForConflictReplace(kvp.Key, componentPath) Then
                        result.AddRange(kvp.Value)
                        Exit For
                    End If
                Next
            End If
        End If

        ' Runs whether or not the map had an entry, so even an unmapped component gets every known
        ' assembly as a candidate.
        If builder IsNot Nothing AndAlso builder.UniqueDocuments IsNot Nothing Then
            For Each asmPath In builder.UniqueDocuments
                If String.IsNullOrWhiteSpace(asmPath) Then Continue For
                If Not asmPath.EndsWith(".iam", StringComparison.OrdinalIgnoreCase) Then Continue For
                result.Add(asmPath)
            Next
        End If

        Return result _
            .Where(Function(x) Not String.IsNullOrWhiteSpace(x)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function


    ''' <summary>
    ''' Returns the first match in the collection's enumeration order; later duplicates are ignored.
    ''' </summary>
    Private Shared Function FindDirectOccurrenceByPath(asmDoc As AssemblyDocument, targetPath As String) As ComponentOccurrence
        If asmDoc Is Nothing OrElse String.IsNullOrWhiteSpace(targetPath) Then Return Nothing

        Try
            For Each occ As ComponentOccurrence In asmDoc.ComponentDefinition.Occurrences
                Dim p = GetOccurrenceDocumentPath(occ)
                If SamePathForConflictReplace(p, targetPath) Then
                    Return occ
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Repoints every direct occurrence of oldPath to newPath across the candidate assemblies and
    ''' returns the total number replaced. The work is skipped unless newPath exists on disk. Only
    ''' assemblies with at least one replacement are updated and saved. For example, candidates with
    ''' 2 and 0 matches give one saved assembly and a result of 2.
    ''' </summary>
    Private Function ReplaceAllOccurrencesOfPath(oldPath As String, newPath As String) As Integer
        If String.IsNullOrWhiteSpace(oldPath) Then Return 0
        If String.IsNullOrWhiteSpace(newPath) Then Return 0
        If Not File.Exists(newPath) Then Return 0

        Dim candidateAssemblyPaths = GetCandidateAssemblyPathsForComponent(oldPath)
        Dim replacedCount As Integer = 0

        For Each asmPath In candidateAssemblyPaths
            If String.IsNullOrWhiteSpace(asmPath) Then
                Continue For
            End If

            ' Komponent do obsłużenia sam nie powinien być potraktowany jako rodzic.
            If SamePathForConflictReplace(asmPath, oldPath) Then
                Continue For
            End If

            If Not File.Exists(asmPath) Then
                Continue For
            End If

            Dim openedNow As Boolean = False
            Dim asmDoc As AssemblyDocument = Nothing

            Try
                asmDoc = TryCast(GetOpenDocumentByFullPath(asmPath), AssemblyDocument)

                If asmDoc Is Nothing Then
                    asmDoc = TryCast(_inventor.Documents.Open(asmPath, False), AssemblyDocument)
                    openedNow = True
                End If

                If asmDoc Is Nothing Then Continue For

                Dim count = ReplaceDirectOccurrencesByPath(asmDoc, oldPath, newPath)

                If count > 0 Then
                    Try
                        ' Update failures are swallowed so the save below still runs.
                        asmDoc.Update2(True)
                    Catch
                    End Try
                    ' Save is not guarded, so a save failure leaves the loop. The Finally block
                    ' still closes an assembly that was opened here, and the exception reaches the
                    ' caller.
                    asmDoc.Save()
                    replacedCount += count
                End If

            Finally
                If openedNow AndAlso asmDoc IsNot Nothing Then
                    Try
                        ' Close with True skips saving; the changes, if any, were already written
                        ' by Save above.
                        asmDoc.Close(True)
                    Catch
                    End Try
                End If
            End Try
        Next

        Return replacedCount
    End Function

    ''' <summary>
    ''' Matches are collected first and replaced afterwards, so the Occurrences collection is not
    ''' modified while it is being enumerated. Replace with False swaps only that single occurrence.
    ''' A replacement that throws is skipped and not counted.
    ''' </summary>
    Private Shared Function ReplaceDirectOccurrencesByPath(asmDoc As AssemblyDocument, oldPath As String, newPath As String) As Integer
        If asmDoc Is Nothing Then Return 0
        If String.IsNullOrWhiteSpace(oldPath) Then Return 0
        If String.IsNullOrWhiteSpace(newPath) Then Return 0

        Dim occurrencesToReplace As New List(Of ComponentOccurrence)

        Try
            For Each occ As ComponentOccurrence In asmDoc.ComponentDefinition.Occurrences
                Dim p = GetOccurrenceDocumentPath(occ)
                If SamePathForConflictReplace(p, oldPath) Then
                    occurrencesToReplace.Add(occ)
                End If
            Next
        Catch
        End Try

        Dim replaced As Integer = 0
        For Each occ In occurrencesToReplace
            Try
                occ.Replace(newPath, False)
                replaced += 1
            Catch
            End Try
        Next

        Return replaced
    End Function


    ''' <summary>
    ''' Wraps the variant replacement request in spinner and busy-state handling and runs the real
    ''' handler inside RunWithCleanerWhiteBackgroundAndFrozenInventor. Any exception is written back
    ''' to e as a failed operation with its message. The Finally block always stops the spinner and
    ''' clears the busy state. A null e is thrown and caught, but with nothing to report into.
    ''' </summary>
    Private Sub OknoResolveConflicts_ReplaceSelectedVariantRequested(sender As Object, e As ConflictReplaceSelectedVariantRequestedEventArgs)
        Spinner.Start(hwndOknoGlowne, Me, Nothing, "Zamiana zaznaczonych wariantów...")
        Spinner_ClearStage()
        Spinner_UpdateProgress(0)
        SetBusyState(True)

        ' Stage counters are handed to the shared spinner fields inside the wrapped call, so the
        ' handler can advance stages out of five.
        Dim spinnerStepsTotal As Integer = 5
        Dim spinnerStepsDone As Integer = 0

        Try
            If e Is Nothing Then Throw New Exception("Brak danych operacji.")

            RunWithCleanerWhiteBackgroundAndFrozenInventor(Sub()
                                                               _totalSpinnerStages = spinnerStepsTotal
                                                               _currentSpinnerStage = spinnerStepsDone
                                                               ConflictReplaceSelectedVariantRequestedHandler(sender, e)
                                                           End Sub)
        Catch ex As Exception
            If e IsNot Nothing Then
                e.OperationSucceeded = False
                e.Message = ex.Message
            End If
        Finally
            StopSpinnerSafely()
            SetBusyState(False)
        End Try
    End Sub
    ''' <summary>
    ''' Records a drawing for a model only when both paths are given and the drawing exists. If a
    ''' builder is present, the drawing is also added to its drawing and unique document collections
    ''' immediately.
    ''' </summary>
    Private Sub RegisterConflictReplaceDrawing(modelPath As String, drawingPath As String)
        If String.IsNullOrWhiteSpace(modelPath) Then Return
        If String.IsNullOrWhiteSpace(drawingPath) Then Return
        If Not File.Exists(drawingPath) Then Return

        _conflictReplaceDrawings(modelPath) = drawingPath

        If builder IsNot Nothing Then
            builder.DrawingDocuments.Add(drawingPath)
            builder.UniqueDocuments.Add(drawingPath)
        End If
    End Sub

    ''' <summary>
    ''' Replays every stored registration onto the current builder by adding the drawing to its
    ''' collections and marking the matching tree nodes. A snapshot of the dictionary is iterated.
    ''' Drawings that no longer exist are skipped but remain registered.
    ''' </summary>
    Private Sub ApplyConflictReplaceDrawingRegistrations()
        If builder Is Nothing OrElse builder.TreeRoot Is Nothing Then Return

        For Each kvp In _conflictReplaceDrawings.ToList()
            Dim modelPath = kvp.Key
            Dim drawingPath = kvp.Value

            If String.IsNullOrWhiteSpace(modelPath) Then Continue For
            If String.IsNullOrWhiteSpace(drawingPath) Then Continue For
            If Not File.Exists(drawingPath) Then Continue For

            builder.DrawingDocuments.Add(drawingPath)
            builder.UniqueDocuments.Add(drawingPath)

            MarkDrawingOnTree(builder.TreeRoot, modelPath, drawingPath)
        Next
    End Sub

    ''' <summary>
    ''' Depth-first walk over the whole tree. Every node whose file matches is marked, not just the
    ''' first, so a model placed in several places gets the drawing on each node.
    ''' </summary>
    Private Sub MarkDrawingOnTree(node As AssemblyTreeNode, modelPath As String, drawingPath As String)
        If node Is Nothing Then Return

        If SamePathForConflictReplace(node.FilePath, modelPath) Then
            node.HasDrawing = True
            node.DrawingPath = drawingPath
        End If

        If node.Children IsNot Nothing Then
            For Each child In node.Children
                MarkDrawingOnTree(child, modelPath, drawingPath)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Finds a drawing by name and then verifies it. The search root is the active project's
    ''' workspace, or the root assembly's folder when that is empty. Every file named after the
    ''' model with an .idw extension is collected from all subfolders. The first candidate that
    ''' really references the model is returned. For example, for Bracket.ipt each Bracket.idw found
    ''' is opened in turn until one lists Bracket.ipt among its references. An enumeration failure
    ''' returns an empty string.
    ''' </summary>
    Private Function FindVerifiedDrawingForModelAfterConflictReplace(modelPath As String) As String
        If String.IsNullOrWhiteSpace(modelPath) Then Return ""

        Dim workspacePath As String = ""

        Try
            workspacePath = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Catch
            workspacePath = ""
        End Try

        If String.IsNullOrWhiteSpace(workspacePath) Then
            If builder IsNot Nothing AndAlso builder.TreeRoot IsNot Nothing Then
                workspacePath = Path.GetDirectoryName(builder.TreeRoot.FilePath)
            End If
        End If

        If String.IsNullOrWhiteSpace(workspacePath) Then Return ""
        If Not Directory.Exists(workspacePath) Then Return ""

        Dim idwName As String = Path.GetFileNameWithoutExtension(modelPath) & ".idw"

        Dim candidateIdw As New List(Of String)
        Try
            candidateIdw = Directory.
            EnumerateFiles(workspacePath, idwName, SearchOption.AllDirectories).
            ToList()
        Catch
            Return ""
        End Try

        For Each idwPath In candidateIdw
            If ConflictDrawingReferencesModel(idwPath, modelPath) Then
                Return idwPath
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' True only when the drawing file's referenced file descriptors include the model. The
    ''' descriptors are indexed from 1. A file that does not open as a drawing, or any error, gives
    ''' False. A drawing opened here is closed without saving in Finally, including after the early
    ''' True return.
    ''' </summary>
    Private Function ConflictDrawingReferencesModel(drawingPath As String, modelPath As String) As Boolean
        If String.IsNullOrWhiteSpace(drawingPath) Then Return False
        If String.IsNullOrWhiteSpace(modelPath) Then Return False
        If Not File.Exists(drawingPath) Then Return False

        Dim idwDoc As DrawingDocument = Nothing
        Dim openedNow As Boolean = False

        Try
            idwDoc = TryCast(GetOpenDocumentByFullPath(drawingPath), DrawingDocument)

            If idwDoc Is Nothing Then
                idwDoc = TryCast(_inventor.Documents.Open(drawingPath, False), DrawingDocument)
                openedNow = True
            End If

            If idwDoc Is Nothing Then Return False

            Dim refs = idwDoc.File.ReferencedFileDescriptors

            For i As Integer = 1 To refs.Count
                Dim referencedPath As String = ""

                Try
                    referencedPath = refs.Item(i).FullFileName
                Catch
                    referencedPath = ""
                End Try

                If SamePathForConflictReplace(referencedPath, modelPath) Then
                    Return True
                End If
            Next

        Catch
            Return False
        Finally
            If openedNow AndAlso idwDoc IsNot Nothing Then
                Try
                    idwDoc.Close(False)
                Catch
                End Try
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Looks only under the drawings subfolder of rootDirectory, recursively, and matches by file
    ''' name alone without checking references. When several files match, the first entry returned
    ''' by GetFiles is used.
    ''' </summary>
    Private Shared Function FindDrawingFile(partFilePath As String, rootDirectory As String) As String
        If String.IsNullOrWhiteSpace(partFilePath) OrElse String.IsNullOrWhiteSpace(rootDirectory) Then
            Return String.Empty
        End If

        Dim drawingsDirectory = Path.Combine(rootDirectory, RoboFolders.DrawingsName)

        If Not Directory.Exists(drawingsDirectory) Then
            Return String.Empty
        End If

        Dim drawingFileName = Path.GetFileNameWithoutExtension(partFilePath) & ".idw"
        Dim foundFiles = Directory.GetFiles(drawingsDirectory, drawingFileName, SearchOption.AllDirectories)
        If foundFiles.Length > 0 Then
            Return foundFiles(0)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies one run's files into folderPath: the project file, the input data tree,
    ''' reference-only and additional reference files into the Reference folder, normal parts into
    ''' the root or Temp folder, and purchased parts into the Purchased folder. When IncludeDrawings
    ''' is set, drawings go into a drawings folder. File counts are taken first so each copied file
    ''' can advance a percentage. The userPrefix parameter shadows the field of the same name.
    ''' </summary>
    Public Sub CopyFilesToSelectedFolder(folderPath As String, activeDoc As AssemblyDocument, userPrefix As String,
                                         copyToTemp As Boolean,
                                         Optional reportProgress As Action(Of Integer) = Nothing,
                                         Optional reportStatus As Action(Of String) = Nothing)
        reportProgress?.Invoke(0)
        reportStatus?.Invoke("Kopiowanie: przygotowanie folderów docelowych...")

        Dim targetPurchased = Path.Combine(folderPath, RoboFolders.PurchasedName)
        Dim targetReference = Path.Combine(folderPath, RoboFolders.ReferenceName)
        Directory.CreateDirectory(targetPurchased)
        Directory.CreateDirectory(targetReference)

        Dim targetTemp As String = String.Empty

        If copyToTemp Then
            targetTemp = Path.Combine(folderPath, RoboFolders.TempName)
            Directory.CreateDirectory(targetTemp)
        End If

        ' The active assembly's folder is treated as the source project root for input data and
        ' for the drawing lookup.
        Dim sourceProjectFolder As String = Path.GetDirectoryName(activeDoc.FullFileName)

        ' The target folders are created before this check, so they exist even when it throws.
        If String.IsNullOrWhiteSpace(_sourceProjectIpjPath) OrElse Not File.Exists(_sourceProjectIpjPath) Then
            Throw New FileNotFoundException("Brak zapamiętanego .ipj projektu źródłowego. Nie można bezpiecznie utworzyć projektu wynikowego.", _sourceProjectIpjPath)
        End If

        Dim inputCatalog = Path.Combine(sourceProjectFolder, RoboFolders.InputDataName, RoboFolders.Input3DName)
        Dim inputDataFolder = Path.Combine(sourceProjectFolder, RoboFolders.InputDataName)

        ' Starts at 1 for the project file report; the increment below adds the folders-prepared
        ' report.
        Dim totalFiles As Integer = 1
        Dim copiedFilesCount As Integer
        Dim lastReportedPercent As Integer

        additionalReferenceTargetPaths.Clear()

        Dim additionalReferenceFiles As HashSet(Of String) =
        ScanAdditionalReferenceFilesOnce(builder.UniqueDocuments, Sub(message) reportStatus?.Invoke(message))

        totalFiles += 1

        If Directory.Exists(inputDataFolder) Then
            ' Every file under the input data folder is counted because the whole tree is copied
            ' below with one report per copied file.
            totalFiles += Directory.GetFiles(inputDataFolder, "*.*", SearchOption.AllDirectories).Length
        End If

        ' Files inside the input 3D catalog are left out of the count, matching the copy below
        ' that excludes them.
        totalFiles += CountExistingFilesExcept(builder.ReferenceOnlyDocuments, inputCatalog)
        totalFiles += CountExistingFilesExcept(additionalReferenceFiles, inputCatalog)

        totalFiles += CountExistingFiles(builder.NormalPartsDocuments)
        totalFiles += CountExistingFiles(builder.PurchasedPartsDocuments)
        totalFiles += CountExistingFiles(builder.SkippedPurchasedSubcomponents)

        Dim drawingsTotalBeforeSkip As Integer = 0

        ' Drawings that belong to reference-only parts are left out of the count here and removed
        ' from DrawingDocuments before copying.
        If IncludeDrawings Then
            Dim linkedReferenceDrawings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each refPart In builder.ReferenceOnlyDocuments
                Dim linked = FindDrawingFile(refPart, sourceProjectFolder)
                If Not String.IsNullOrEmpty(linked) Then linkedReferenceDrawings.Add(linked)
            Next

            For Each dwg In builder.DrawingDocuments
                If File.Exists(dwg) AndAlso Not linkedReferenceDrawings.Contains(dwg) Then
                    drawingsTotalBeforeSkip += 1
                End If
            Next
            totalFiles += drawingsTotalBeforeSkip
        End If

        If totalFiles <= 0 Then totalFiles = 1
        copiedFilesCount = 0
        lastReportedPercent = -1

        ' Each callback counts one file and reports a rounded percentage, but only when it
        ' changes. Example: with 40 files, 10 copies give 25, and 11 copies give CInt(27.5), which
        ' is 28. The cap holds the value at 100 if more callbacks arrive than were counted.
        Dim report As Action(Of String) =
        Sub(entry)
            copiedFilesCount += 1

            If reportProgress IsNot Nothing AndAlso totalFiles > 0 Then
                Dim percent = CInt((copiedFilesCount * 100.0) / totalFiles)
                If percent > 100 Then percent = 100
                If percent <> lastReportedPercent Then
                    reportProgress.Invoke(percent)
                    lastReportedPercent = percent
                End If
            End If
        End Sub

        report("Kopiowanie: przygotowano foldery docelowe.")

        ' The new project file is named after the userPrefix parameter and written to the top of
        ' folderPath.
        Dim targetIpjPath = Path.Combine(folderPath, userPrefix & ".ipj")
        CopyProjectIpjWithLocalWorkspace(_sourceProjectIpjPath, targetIpjPath)
        report("Kopiowanie konfiguracji projektu: " & Path.GetFileName(targetIpjPath))

        If Directory.Exists(inputDataFolder) Then
            Dim targetInputData = Path.Combine(folderPath, RoboFolders.InputDataName)
            CopyDirectory(inputDataFolder,
                      targetInputData,
                      Sub(copiedFile) report(copiedFile))
        End If

        ' Reference-only files under the input 3D catalog are skipped here because that catalog
        ' lies inside the input data folder already copied above.
        CopyFilesToFolderExcludeWithMap(builder.ReferenceOnlyDocuments, targetReference, inputCatalog,
                                    Sub(copiedFile) report(copiedFile))

        CopyAdditionalReferenceFilesToTargetWithMap(additionalReferenceFiles, targetReference, inputCatalog,
                                                Sub(copiedFile) report(copiedFile))

        ' Normal parts go to Temp when copyToTemp is set, otherwise straight into folderPath.
        CopyFilesToFolderWithMap(builder.NormalPartsDocuments,
                             If(copyToTemp, targetTemp, folderPath),
                             Sub(copiedFile) report(copiedFile))

        CopyFilesToFolderWithMap(builder.PurchasedPartsDocuments,
                             targetPurchased,
                             Sub(copiedFile) report(copiedFile))

        CopyFilesToFolderWithMap(builder.SkippedPurchasedSubcomponents,
                             targetPurchased,
                             Sub(copiedFile) report(copiedFile))

        ' The removal changes builder.DrawingDocuments itself, so those drawings stay out of the
        ' builder after this run.
        If IncludeDrawings Then
            For Each refPart In builder.ReferenceOnlyDocuments
                Dim linkedDwg = FindDrawingFile(refPart, sourceProjectFolder)
                If Not String.IsNullOrEmpty(linkedDwg) Then
                    builder.DrawingDocuments.Remove(linkedDwg)
                End If
            Next

            ' The drawings folder sits under Temp or folderPath, the same place the normal parts
            ' went.
            Dim targetDrawings = Path.Combine(If(copyToTemp, targetTemp, folderPath), RoboFolders.DrawingsName)
            Directory.CreateDirectory(targetDrawings)
            CopyFilesToFolderWithMap(builder.DrawingDocuments,
                                 targetDrawings,
                                 Sub(copiedFile) report(copiedFile))
        End If

        ' Forces a final 100 even if the counted total and the actual copies differ.
        reportProgress?.Invoke(100)
        reportStatus?.Invoke("Kopiowanie plików zakończone.")
    End Sub
    ''' <summary>
    ''' Copies each existing file flat into destinationFolder. Missing sources and copies that
    ''' return no path are skipped without a report. The reported name comes from the returned path.
    ''' Only the first mapping for a source path is kept in documentNewPaths.
    ''' </summary>
    Private Shared Sub CopyFilesToFolderWithMap(fileSet As IEnumerable(Of String), destinationFolder As String,
                                            Optional reportCopiedFile As Action(Of String) = Nothing)
        If fileSet Is Nothing Then Return

        For Each originalFilePath In fileSet
            If Not File.Exists(originalFilePath) Then
                Continue For
            End If

            Dim copiedPath = CopyFileToFlatFolderWithConflictGuard(originalFilePath, destinationFolder)
            If String.IsNullOrWhiteSpace(copiedPath) Then
                Continue For
            End If
            reportCopiedFile?.Invoke(Path.GetFileName(copiedPath))

            If Not documentNewPaths.ContainsKey(originalFilePath) Then
                documentNewPaths.Add(originalFilePath, copiedPath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same as CopyFilesToFolderWithMap, except that files inside excludePath are skipped; an empty
    ''' excludePath turns the exclusion off.
    ''' </summary>
    Private Shared Sub CopyFilesToFolderExcludeWithMap(fileSet As IEnumerable(Of String), destinationFolder As String, excludePath As String,
                                                   Optional reportCopiedFile As Action(Of String) = Nothing)
        If fileSet Is Nothing Then Return

        For Each originalFilePath In fileSet
            If Not File.Exists(originalFilePath) Then
                Continue For
            End If

            If Not String.IsNullOrWhiteSpace(excludePath) AndAlso IsPathInsideFolderForCleaner(originalFilePath, excludePath) Then
                Continue For
            End If

            Dim copiedPath = CopyFileToFlatFolderWithConflictGuard(originalFilePath, destinationFolder)
            If String.IsNullOrWhiteSpace(copiedPath) Then
                Continue For
            End If


            reportCopiedFile?.Invoke(Path.GetFileName(copiedPath))

            If Not documentNewPaths.ContainsKey(originalFilePath) Then
                documentNewPaths.Add(originalFilePath, copiedPath)
            End If
        Next
    End Sub

End Class
