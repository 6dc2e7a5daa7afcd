' Plans and performs the copying of selected items from one zip-based library into another. Each
' library keeps its item metadata as a JSON list in the data.json entry. BuildTransferPlan reads
' both item lists and expands the selected model paths through drawing paths and children. It then
' compares SHA-256 hashes of archive entries to sort each item into copy, skip-as-identical or
' conflict. ExecuteTransfer must be given that plan and refuses it if any conflict was recorded.
' Otherwise it copies the planned entries into the target through LibraryRepository.UpdateLibrary
' and appends cloned items to the target metadata.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports Newtonsoft.Json

''' <summary>
''' Carries the result of BuildTransferPlan into ExecuteTransfer; any entry in Conflicts makes
''' ExecuteTransfer refuse the whole plan.
''' </summary>
Public Class LibraryTransferPlan
    Public Property SourceLibraryPath As String
    Public Property TargetLibraryPath As String
    Public Property SelectedRoots As New List(Of String)
    Public Property ItemsToCopy As New List(Of LibraryItem)
    ''' <summary>
    ''' Archive entry names (model, drawing and preview files) that are absent from the target
    ''' archive, collected without case-sensitive duplicates and sorted.
    ''' </summary>
    Public Property EntryNamesToCopy As New List(Of String)
    ''' <summary>
    ''' Model paths already in the target with byte-identical content; they are neither copied nor
    ''' reported as conflicts.
    ''' </summary>
    Public Property SkippedIdentical As New List(Of String)
    Public Property Conflicts As New List(Of String)

    Public ReadOnly Property HasConflicts As Boolean
        Get
            ' Checks for Nothing because Conflicts has a public setter and may be replaced.
            Return Conflicts IsNot Nothing AndAlso Conflicts.Count > 0
        End Get
    End Property
End Class

Public Class LibraryTransferResult
    Public Property Success As Boolean
    Public Property Message As String
    Public Property CopiedItems As Integer
    Public Property CopiedEntries As Integer
End Class

Public NotInheritable Class LibraryTransferService
    Private Sub New()
    End Sub

    Private Const DATA_FILE As String = "data.json"

    ''' <summary>
    ''' Returns an empty list for a blank or missing path, an archive without data.json, or JSON
    ''' that deserializes to Nothing; malformed JSON or an unreadable zip still throws.
    ''' </summary>
    Public Shared Function ReadItemsFromLibrary(libraryPath As String) As List(Of LibraryItem)
        If String.IsNullOrWhiteSpace(libraryPath) OrElse Not File.Exists(libraryPath) Then
            Return New List(Of LibraryItem)()
        End If

        Using zip = ZipFile.Open(libraryPath, ZipArchiveMode.Read)
            Dim entry As ZipArchiveEntry = zip.GetEntry(DATA_FILE)
            If entry Is Nothing Then Return New List(Of LibraryItem)()

            Using reader As New StreamReader(entry.Open())
                Dim items = JsonConvert.DeserializeObject(Of List(Of LibraryItem))(reader.ReadToEnd())
                Return If(items, New List(Of LibraryItem)())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' When source and target are the same file, the plan is returned with only that conflict and
    ''' every other list empty.
    ''' </summary>
    Public Shared Function BuildTransferPlan(sourceLibraryPath As String,
                                             targetLibraryPath As String,
                                             selectedModelPaths As IEnumerable(Of String)) As LibraryTransferPlan
        Dim plan As New LibraryTransferPlan() With {
            .SourceLibraryPath = sourceLibraryPath,
            .TargetLibraryPath = targetLibraryPath
        }

        ' Full paths are compared ignoring case, so "lib.zip" and ".\LIB.zip" in the same folder
        ' count as one file.
        If String.Equals(Path.GetFullPath(sourceLibraryPath), Path.GetFullPath(targetLibraryPath), StringComparison.OrdinalIgnoreCase) Then
            plan.Conflicts.Add("Biblioteka źródłowa i docelowa są tym samym plikiem.")
            Return plan
        End If

        Dim roots = selectedModelPaths.
            Where(Function(p) Not String.IsNullOrWhiteSpace(p)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        plan.SelectedRoots.AddRange(roots)

        Dim sourceItems = ReadItemsFromLibrary(sourceLibraryPath)
        Dim targetItems = ReadItemsFromLibrary(targetLibraryPath)

        ' GroupBy plus First keeps the first item for each case-insensitive model path, so
        ' duplicate data.json records do not make ToDictionary throw.
        Dim sourceByPath = sourceItems.GroupBy(Function(i) i.ModelPath, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First(), StringComparer.OrdinalIgnoreCase)
        Dim targetByPath = targetItems.GroupBy(Function(i) i.ModelPath, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First(), StringComparer.OrdinalIgnoreCase)

        ' The closure holds the roots plus every drawing path and child reachable from them,
        ' including children that have no source item.
        Dim closure = CollectClosure(roots, sourceByPath)

        ' The target archive is opened only if it exists; otherwise targetZip is Nothing and
        ' GetEntryHash returns Nothing for every lookup in it.
        Using sourceZip = ZipFile.Open(sourceLibraryPath, ZipArchiveMode.Read),
              targetZip = If(File.Exists(targetLibraryPath), ZipFile.Open(targetLibraryPath, ZipArchiveMode.Read), Nothing)

            For Each root In roots
                ' A selected root already listed in the target is always a conflict, while a
                ' dependency reached only through the closure is skipped when its content is
                ' identical.
                If targetByPath.ContainsKey(root) Then
                    plan.Conflicts.Add("Wybrany element już istnieje w bibliotece docelowej: " & root)
                End If
            Next

            For Each itemPath In closure
                Dim srcItem As LibraryItem = Nothing
                If Not sourceByPath.TryGetValue(itemPath, srcItem) Then
                    plan.Conflicts.Add("Brak wpisu data.json w źródle dla: " & itemPath)
                    Continue For
                End If

                Dim srcModelHash = GetEntryHash(sourceZip, srcItem.ModelPath)
                If srcModelHash Is Nothing Then
                    plan.Conflicts.Add("Brak pliku w źródłowym MYCC: " & srcItem.ModelPath)
                    Continue For
                End If

                ' If target metadata lists the path but its archive lacks the entry, dstModelHash
                ' is Nothing, HashEquals is False, and a conflict is recorded.
                If targetByPath.ContainsKey(srcItem.ModelPath) Then
                    Dim dstModelHash = GetEntryHash(targetZip, srcItem.ModelPath)
                    If HashEquals(srcModelHash, dstModelHash) Then
                        plan.SkippedIdentical.Add(srcItem.ModelPath)
                    Else
                        plan.Conflicts.Add("Konflikt nazwy: " & srcItem.ModelPath & " istnieje w docelowej bibliotece, ale ma inną zawartość.")
                    End If

                    Continue For
                End If

                ' A copy is stored so that plan items share no lists with the source objects.
                plan.ItemsToCopy.Add(CloneItem(srcItem))
            Next

            Dim entryNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Only items being copied contribute files; the drawing and preview files of skipped
            ' items are not checked. A file shared by several items is added once through the set.
            For Each item In plan.ItemsToCopy
                AddEntryForCopy(entryNames, item.ModelPath, sourceZip, targetZip, plan)
                AddEntryForCopy(entryNames, item.DrawingPath, sourceZip, targetZip, plan)
                AddEntryForCopy(entryNames, item.PreviewPath, sourceZip, targetZip, plan)
            Next

            ' Sorting gives ExecuteTransfer a fixed copy order.
            plan.EntryNamesToCopy = entryNames.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
        End Using

        Return plan
    End Function

    ''' <summary>
    ''' Failures are never thrown to the caller: a Nothing plan, a conflicting plan and any
    ''' exception during copying all come back with Success set to False and a message.
    ''' </summary>
    Public Shared Function ExecuteTransfer(plan As LibraryTransferPlan) As LibraryTransferResult
        Dim result As New LibraryTransferResult()

        If plan Is Nothing Then
            result.Success = False
            result.Message = "Brak planu kopiowania."
            Return result
        End If

        If plan.HasConflicts Then
            result.Success = False
            result.Message = "Nie można kopiować, ponieważ plan zawiera konflikty."
            Return result
        End If

        Try
            Using sourceZip = ZipFile.Open(plan.SourceLibraryPath, ZipArchiveMode.Read)
                LibraryRepository.UpdateLibrary(plan.TargetLibraryPath, Sub(ctx)
                                                                         ' The set is built from the target's metadata at
                                                                         ' execution time, so items already present there are
                                                                         ' not added twice.
                                                                         Dim metadataPaths As New HashSet(Of String)(
                                                                             ctx.Items.Where(Function(i) i IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(i.ModelPath)).Select(Function(i) i.ModelPath),
                                                                             StringComparer.OrdinalIgnoreCase)

                                                                         For Each entryName In plan.EntryNamesToCopy
                                                                             If String.IsNullOrWhiteSpace(entryName) Then Continue For
                                                                             ' Entries already in the target are left untouched
                                                                             ' instead of being written again, because CopyEntry
                                                                             ' would add a second entry with the same name.
                                                                             If ctx.EntryExists(entryName) Then Continue For

                                                                             CopyEntry(sourceZip, ctx.Archive, entryName)
                                                                             result.CopiedEntries += 1
                                                                         Next

                                                                         For Each item In plan.ItemsToCopy
                                                                             If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.ModelPath) Then Continue For
                                                                             If metadataPaths.Contains(item.ModelPath) Then Continue For

                                                                             ctx.Items.Add(CloneItem(item))
                                                                             metadataPaths.Add(item.ModelPath)
                                                                             result.CopiedItems += 1
                                                                         Next
                                                                     End Sub)
            End Using

            result.Success = True
            result.Message = "Kopiowanie zakończone." & vbCrLf &
                             "Dodano wpisów: " & result.CopiedItems & vbCrLf &
                             "Skopiowano plików w MYCC: " & result.CopiedEntries
            Return result
        Catch ex As Exception
            result.Success = False
            result.Message = "Błąd kopiowania: " & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Breadth-first walk over the source items. Example: root A has DrawingPath D, which is itself
    ''' an item, and child B, whose child is A; the result is {A, D, B}, and the second visit to A
    ''' stops at the Contains check.
    ''' </summary>
    Private Shared Function CollectClosure(selectedRoots As IEnumerable(Of String), sourceByPath As Dictionary(Of String, LibraryItem)) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim queue As New Queue(Of String)()

        For Each root In selectedRoots
            queue.Enqueue(root)
        Next

        Do While queue.Count > 0
            Dim current = queue.Dequeue()
            ' Skipping paths already in result is what ends cycles between children.
            If String.IsNullOrWhiteSpace(current) OrElse result.Contains(current) Then Continue Do

            result.Add(current)

            Dim item As LibraryItem = Nothing
            ' Paths without a source item stay in the result unexpanded, so BuildTransferPlan
            ' reports them as missing.
            If Not sourceByPath.TryGetValue(current, item) Then Continue Do

            ' A drawing path is followed only when it is also an item; otherwise it is handled as
            ' a plain file by AddEntryForCopy.
            If Not String.IsNullOrWhiteSpace(item.DrawingPath) AndAlso sourceByPath.ContainsKey(item.DrawingPath) Then
                queue.Enqueue(item.DrawingPath)
            End If

            If item.Children IsNot Nothing Then
                For Each child In item.Children
                    If Not String.IsNullOrWhiteSpace(child) Then queue.Enqueue(child)
                Next
            End If
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Classifies one file: missing in the source is a conflict, present in the target with the
    ''' same hash needs nothing, present with a different hash is a conflict, and absent from the
    ''' target is queued for copying.
    ''' </summary>
    Private Shared Sub AddEntryForCopy(entrySet As HashSet(Of String),
                                       entryName As String,
                                       sourceZip As ZipArchive,
                                       targetZip As ZipArchive,
                                       plan As LibraryTransferPlan)
        If String.IsNullOrWhiteSpace(entryName) Then Return

        Dim sourceHash = GetEntryHash(sourceZip, entryName)
        If sourceHash Is Nothing Then
            plan.Conflicts.Add("Brak pliku w źródłowym MYCC: " & entryName)
            Return
        End If

        Dim targetEntry = If(targetZip Is Nothing, Nothing, targetZip.GetEntry(entryName))
        If targetEntry IsNot Nothing Then
            Dim targetHash = GetEntryHash(targetZip, entryName)
            If Not HashEquals(sourceHash, targetHash) Then
                plan.Conflicts.Add("Konflikt pliku: " & entryName & " istnieje w docelowym MYCC, ale ma inną zawartość.")
            End If
            Return
        End If

        entrySet.Add(entryName)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the archive, the name or the entry is missing, and callers treat that
    ''' as "no file".
    ''' </summary>
    Private Shared Function GetEntryHash(archive As ZipArchive, entryName As String) As String
        If archive Is Nothing OrElse String.IsNullOrWhiteSpace(entryName) Then Return Nothing

        Dim entry = archive.GetEntry(entryName)
        If entry Is Nothing Then Return Nothing

        Using sha = SHA256.Create(), s = entry.Open()
            Dim bytes = sha.ComputeHash(s)
            ' BitConverter gives "AB-CD-…"; removing the dashes leaves 64 uppercase hex
            ' characters.
            Return BitConverter.ToString(bytes).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Two missing hashes never count as equal, so an absent entry on either side is never treated
    ''' as identical.
    ''' </summary>
    Private Shared Function HashEquals(a As String, b As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(a) AndAlso
               Not String.IsNullOrWhiteSpace(b) AndAlso
               String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Throws if the entry is missing in the source; because ExecuteTransfer catches all
    ''' exceptions, this ends up as a failed result.
    ''' </summary>
    Private Shared Sub CopyEntry(sourceZip As ZipArchive, targetZip As ZipArchive, entryName As String)
        Dim srcEntry = sourceZip.GetEntry(entryName)
        If srcEntry Is Nothing Then Throw New FileNotFoundException("Brak entry w źródle", entryName)

        ' CreateEntry always adds a new entry even if the name exists, which is why the caller
        ' checks EntryExists first.
        Dim dstEntry = targetZip.CreateEntry(entryName, CompressionLevel.Optimal)

        Using srcStream = srcEntry.Open(), dstStream = dstEntry.Open()
            srcStream.CopyTo(dstStream)
        End Using
    End Sub

    ''' <summary>
    ''' Tags and Children are copied into new lists, and Nothing becomes an empty list, so the clone
    ''' shares no list with its original.
    ''' </summary>
    Private Shared Function CloneItem(item As LibraryItem) As LibraryItem
        Return New LibraryItem() With {
            .ModelPath = item.ModelPath,
            .DisplayName = item.DisplayName,
            .PreviewPath = item.PreviewPath,
            .DrawingPath = item.DrawingPath,
            .Type = item.Type,
            .DateAdded = item.DateAdded,
            .Description = item.Description,
            .IsVisible = item.IsVisible,
            .Tags = If(item.Tags Is Nothing, New List(Of String)(), New List(Of String)(item.Tags)),
            .Children = If(item.Children Is Nothing, New List(Of String)(), New List(Of String)(item.Children))
        }
    End Function
End Class
