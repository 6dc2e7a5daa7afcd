' A WPF dialog over the library archive at manager.LIBRARY_PATH. It lists the archive's items in a
' filtered grid, and each button edits the archive and then the in-memory Items collection. The
' actions are replacing a file, deleting, toggling visibility, editing tags, migrating,
' transferring, validating and publishing. Items is the one list the grid, the type combo box and
' the checkbox selection all read, so every archive change must be followed by a matching change
' to Items and a grid or filter refresh. Single-item actions use the grid's selected row, while
' batch actions use the items whose IsSelected flag is set.
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO.Compression
Partial Public Class ModifyDialog
    Inherits Window

    ''' <summary>
    ''' Shared by every handler: it supplies LIBRARY_PATH, the zip archive that every operation
    ''' reads or rewrites, plus the replace and usage-count helpers.
    ''' </summary>
    Private manager As LibraryManager
    ''' <summary>
    ''' Running Inventor instance, used to open extracted models for thumbnails, to run the
    ''' migration and to show migration progress in its status bar.
    ''' </summary>
    Private invApp As Inventor.Application

    ' Kolekcja do DataGrid
    Public Property Items As ObservableCollection(Of LibraryItem)

    ''' <summary>
    ''' Batch selection comes from each item's IsSelected flag, not from the grid's row selection,
    ''' so delete and visibility toggling ignore which row is highlighted.
    ''' </summary>
    Public ReadOnly Property SelectedItems As List(Of LibraryItem)
        Get
            Return Items.Where(Function(i) i.IsSelected).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Konstruktor: wczytuje aktualną Library
    ''' </summary>
    Public Sub New(libManager As LibraryManager, app As Inventor.Application)
        InitializeComponent()
        invApp = app
        manager = libManager

        Items = New ObservableCollection(Of LibraryItem)()
        ' The validation warning runs before the grid is filled, and its own Try keeps a failing
        ' validator from stopping the dialog from opening.
        WarnIfLibraryHasValidationErrors()

        ' Without an archive file the grid starts empty, but it is bound and filtered all the same,
        ' so items that ReloadItemsFromLibrary loads later show in it.
        If IO.File.Exists(manager.LIBRARY_PATH) Then
            ' Items are copied one by one into the existing ObservableCollection rather than
            ' replacing it, because the grid and the filter view are bound to this instance.
            Dim existingItems = LibraryRepository.ReadItems(manager.LIBRARY_PATH)

            For Each it In existingItems
                Items.Add(it)
            Next
        End If

        ' The grid is bound to Items itself, and CollectionViewSource.GetDefaultView returns the
        ' same default view that RefreshFilter later refreshes.
        dgFiles.ItemsSource = Items

        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(Items)
        ' The filter predicate reads the filter controls at the moment it runs, so control changes
        ' only take effect once RefreshFilter calls view.Refresh.
        view.Filter = AddressOf FilterPredicate

        ' The handler is attached after the initial fill, so the first load does not rebuild the
        ' type list once per item. Later adds and removes rebuild it and keep the chosen type when
        ' it still exists.
        AddHandler Items.CollectionChanged, Sub(sender, e)
                                                RefreshTypeFilterOptions(True)
                                            End Sub

        ' The first build resets the type combo box to its first entry, the all-types entry.
        RefreshTypeFilterOptions(False)
        ClearSelectedPreview()
        UpdateEditTagsButton(Nothing)
    End Sub

    ''' <summary>
    ''' Shows at most one warning box, and only when the validator reports errors. Any exception
    ''' from validation or display is swallowed so it cannot block the dialog.
    ''' </summary>
    Private Sub WarnIfLibraryHasValidationErrors()
        Try
            Dim validationResult As LibraryValidationResult = LibraryValidator.Validate(manager.LIBRARY_PATH)
            If validationResult Is Nothing OrElse Not validationResult.HasErrors Then
                Return
            End If

            ' Only ERROR-severity issues are listed, matched case-insensitively, and the list
            ' stops at the first 10 so the message box stays readable.
            Dim errors = validationResult.Issues.Where(Function(x) String.Equals(x.Severity, "ERROR", StringComparison.OrdinalIgnoreCase)).Take(10)
            Dim preview = errors.Select(Function(x)
                                            ' The model path is appended in brackets only when the
                                            ' issue has one, giving lines such as "CODE [path]:
                                            ' message" or "CODE: message".
                                            Dim pathPart As String = If(String.IsNullOrWhiteSpace(x.ModelPath), "", " [" & x.ModelPath & "]")
                                            Return x.Code & pathPart & ": " & x.Message
                                        End Function).ToList()

            MessageBox.Show(
                "Biblioteka zawiera błędy spójności. Część operacji może zostać zablokowana do czasu naprawy." & vbCrLf & vbCrLf &
                String.Join(vbCrLf, preview),
                "ROBO LIBRARY - walidacja",
                MessageBoxButton.OK,
                MessageBoxImage.Warning)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Obsługa przycisku "Podmień..."
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        ' Replacement works on the highlighted grid row, not on the checkbox selection.
        If dgFiles.SelectedItem Is Nothing Then
            MessageBox.Show("Najpierw wybierz element do podmiany.")
            Return
        End If

        Dim itm = DirectCast(dgFiles.SelectedItem, LibraryItem)
        If itm.IsUrl Then
            MessageBox.Show("Linków internetowych nie podmienia się jako plików." & vbCrLf & "Nazwę linku możesz edytować bezpośrednio w kolumnie Plik.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Assemblies are refused here, and the file dialog below also offers no IAM filter except
        ' the catch-all "*.*" entry.
        If itm.Type.Equals("iam", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Nie można podmieniać plików złożeniowych (IAM) w tym trybie.", "Podmiana zablokowana", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim dlg As New OpenFileDialog() With {
            .Filter = "Pliki Inventor (*.ipt;*.idw;*.ipn)|*.ipt;*.idw;*.ipn|Części (*.ipt)|*.ipt|Rysunki (*.idw)|*.idw|Prezentacje (*.ipn)|*.ipn|Wszystkie obsługiwane pliki (bez IAM)|*.ipt;*.idw;*.ipn|Wszystkie pliki (*.*)|*.*",
            .Title = "Wybierz nowy plik Inventora (ta sama nazwa, nowszy)"
        }

        ' ShowDialog returns a nullable Boolean, so "<> True" treats both a cancel and a Nothing
        ' result as a cancel.
        If dlg.ShowDialog() <> True Then
            Return
        End If

        Dim newFile = dlg.FileName
        Dim oldName = IO.Path.GetFileName(itm.ModelPath)
        Dim newName = IO.Path.GetFileName(newFile)

        ' Only the file name is compared, case-insensitively, so a file with the same name from
        ' any folder is accepted, and a file with a different name is rejected before anything is
        ' written.
        If Not newName.Equals(oldName, StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show($"Nowy plik musi mieć identyczną nazwę jak oryginał: {oldName}", "Błąd podmiany", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim newTimestamp = IO.File.GetLastWriteTime(newFile)
        Dim currentDate = itm.DateAdded

        ' The new file's last write time must be strictly later than the stored DateAdded. A file
        ' with an equal stamp is rejected, and so is one written a minute before.
        If newTimestamp <= currentDate Then
            MessageBox.Show($"Wybrany plik nie jest nowszy od obecnego ({currentDate:g})." & vbCrLf &
                            "Wybierz nowszą wersję tego pliku.",
                            "Nieaktualny plik",
                            MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Try
            ' The archive is changed first, and the in-memory item is only updated once
            ' ModifyInLibrary returns without throwing, so a failure leaves the row as it was.
            manager.ModifyInLibrary(itm.ModelPath, newFile)

            itm.NewFilePath = newFile
            itm.DateAdded = newTimestamp
            ' Type is rebuilt from the new file's extension, lower-cased without its dot, so
            ' "BOLT.IPT" gives "ipt".
            itm.Type = IO.Path.GetExtension(newName).Trim("."c).ToLowerInvariant()

            ' The rows are re-read so the new date and type show, and the preview is reloaded from
            ' the item's PreviewPath.
            dgFiles.Items.Refresh()
            ShowSelectedPreview(itm)

            MessageBox.Show($"Plik '{newName}' został zaktualizowany w bibliotece." & vbCrLf &
                            $"Data modyfikacji: {newTimestamp:g}",
                            "ROBO LIBRARY",
                            MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show($"Błąd podczas aktualizacji: {ex.Message}", "Błąd podmiany", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Obsługa przycisku "Usuń zaznaczone"
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        ' Deletion works on the checkbox selection, not on the highlighted row.
        Dim toDelete = SelectedItems
        If toDelete.Count = 0 Then
            MessageBox.Show("Zaznacz pliki do usunięcia.", "Brak wyboru")
            Return
        End If

        ' Assemblies and items without a ModelPath are dropped silently. The message below only
        ' appears when nothing deletable is left.
        toDelete = toDelete.Where(Function(i) CanDeleteFromModifyDialog(i)).ToList()
        If toDelete.Count = 0 Then
            MessageBox.Show(
                "Nie ma plików możliwych do usunięcia. Złożenia IAM są blokowane, pozostałe elementy można usuwać z poziomu administratora.",
                "Brak plików do usunięcia",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        If MessageBox.Show("Czy na pewno chcesz usunąć zaznaczone pliki?", "Potwierdzenie", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then
            Return
        End If

        Try
            ' This set is filled inside the archive callback and read afterwards, so the in-memory
            ' list only loses the items actually removed from the archive.
            Dim removedModelPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            LibraryRepository.UpdateLibrary(manager.LIBRARY_PATH,
                Sub(ctx)
                    Dim allItems = ctx.Items
                    ' Counts how many times each path appears across all Children lists in the
                    ' archive, compared case-insensitively. A path listed by two assemblies counts
                    ' 2.
                    Dim usageCount As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

                    For Each parent As LibraryItem In allItems
                        If parent Is Nothing OrElse parent.Children Is Nothing Then
                            Continue For
                        End If

                        For Each child In parent.Children
                            If String.IsNullOrWhiteSpace(child) Then
                                Continue For
                            End If
                            If Not usageCount.ContainsKey(child) Then
                                usageCount(child) = 0
                            End If
                            usageCount(child) += 1
                        Next
                    Next

                    ' A selected item that appears in any Children list blocks the whole batch.
                    ' The throw happens before any DeleteEntry call and is reported by the outer
                    ' Catch.
                    Dim usedAsComponent = toDelete.Where(Function(i) usageCount.ContainsKey(i.ModelPath)).ToList()
                    If usedAsComponent.Count > 0 Then
                        Dim names As String = String.Join(vbCrLf, usedAsComponent.Select(Function(i) "- " & IO.Path.GetFileNameWithoutExtension(i.ModelPath)))
                        Throw New InvalidOperationException("Nie można usunąć poniższych plików, ponieważ są używane jako komponenty w innych złożeniach:" & vbCrLf & names)
                    End If

                    ' The per-path counts returned by GetLocalUsageCount are summed across all
                    ' selected items.
                    Dim removedCount As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

                    For Each selected In toDelete
                        Dim localUsage = manager.GetLocalUsageCount(selected.ModelPath, allItems)
                        For Each kvp In localUsage
                            If Not removedCount.ContainsKey(kvp.Key) Then
                                removedCount(kvp.Key) = 0
                            End If
                            removedCount(kvp.Key) += kvp.Value
                        Next
                    Next

                    Dim selectedSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each selected In toDelete
                        selectedSet.Add(selected.ModelPath)
                    Next

                    ' A path whose summed count reaches its total count in usageCount is deleted
                    ' along with the selection. With a total of 2, a sum of 2 deletes it and a sum
                    ' of 1 keeps it. A path absent from usageCount has a total of 0, so it is
                    ' always included if an item has that path.
                    For Each path In removedCount.Keys
                        Dim totalUsage = If(usageCount.ContainsKey(path), usageCount(path), 0)
                        If removedCount(path) >= totalUsage Then
                            ' Cascaded paths are only added when an item with that ModelPath
                            ' exists, matched case-insensitively.
                            Dim item = allItems.FirstOrDefault(Function(i) String.Equals(i.ModelPath, path, StringComparison.OrdinalIgnoreCase))
                            If item IsNot Nothing Then
                                selectedSet.Add(item.ModelPath)
                            End If
                        End If
                    Next

                    ' The set is copied so the loop does not depend on the set while the context's
                    ' item list is being changed.
                    For Each modelPath In selectedSet.ToList()
                        Dim itm = ctx.FindItem(modelPath)
                        If itm Is Nothing Then Continue For

                        ' The model, drawing and preview entries are deleted together with the
                        ' item record, so no orphaned files remain for the removed items.
                        ctx.DeleteEntry(itm.ModelPath)
                        ctx.DeleteEntry(itm.DrawingPath)
                        ctx.DeleteEntry(itm.PreviewPath)
                        ctx.Items.Remove(itm)
                        removedModelPaths.Add(itm.ModelPath)
                    Next
                End Sub)

            ' Items is copied before the loop because removing from an ObservableCollection while
            ' enumerating it would throw. Each removal also fires the type-list handler.
            For Each i In Items.ToList()
                If removedModelPaths.Contains(i.ModelPath) Then
                    Items.Remove(i)
                End If
            Next

            dgFiles.Items.Refresh()
            ' Refreshing type options keeps the chosen type if any item of that type remains, and
            ' otherwise falls back to the first entry.
            RefreshTypeFilterOptions(True)
            RefreshFilter()
            ClearSelectedPreview()
            MessageBox.Show("Usunięto wybrane pliki z biblioteki.", "ROBO LIBRARY")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Błąd usuwania", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Deletion is allowed only for non-null items that have a ModelPath and are not of type "iam",
    ''' compared case-insensitively.
    ''' </summary>
    Private Shared Function CanDeleteFromModifyDialog(item As LibraryItem) As Boolean
        If item Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(item.ModelPath) Then Return False
        If String.Equals(item.Type, "iam", StringComparison.OrdinalIgnoreCase) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Holds one item's pending visibility change, gathered before the archive is opened for
    ''' writing so that any dialogs run outside the update callback.
    ''' </summary>
    Private Class VisibilityChangeData
        Public Property IsVisible As Boolean
        Public Property Description As String
        Public Property Tags As List(Of String)
        Public Property PreviewPath As String
        Public Property PreviewBytes As Byte()
    End Class

    Private Sub btnToggleVisibility_Click(sender As Object, e As RoutedEventArgs) Handles btnToggleVisibility.Click
        Dim toggles = SelectedItems
        If toggles.Count = 0 Then
            MessageBox.Show("Zaznacz pliki, dla których chcesz zmienić widoczność.", "Brak wyboru")
            Return
        End If

        ' Keyed case-insensitively by ModelPath, so one item is changed at most once per click.
        Dim changes As New Dictionary(Of String, VisibilityChangeData)(StringComparer.OrdinalIgnoreCase)
        Dim thumbGen As New ThumbnailGenerator(invApp)

        Try
            For Each selected In toggles
                If selected Is Nothing OrElse String.IsNullOrWhiteSpace(selected.ModelPath) Then
                    Continue For
                End If

                ' Visible items become hidden and hidden items become visible. Only the
                ' hidden-to-visible direction needs a new thumbnail and user input.
                Dim willBeHidden = selected.IsVisible
                Dim willBeVisible = Not willBeHidden

                If willBeVisible Then
                    ' A GUID prefix keeps the temporary copy from colliding with another
                    ' extraction of a file with the same name.
                    Dim tempInvPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & "_" & IO.Path.GetFileName(selected.ModelPath))

                    Dim newPreviewBytes As Byte() = Nothing
                    Try
                        ' The archive is opened read-only only to extract the model. If there is
                        ' no entry, no temporary file exists and the placeholder is used below.
                        Using za As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
                            Dim entry = za.GetEntry(selected.ModelPath)
                            If entry IsNot Nothing Then
                                entry.ExtractToFile(tempInvPath, True)
                            End If
                        End Using

                        ' Inventor documents get a rendered thumbnail, and other files get the
                        ' Windows file-type icon at 180 by 180 pixels.
                        If IO.File.Exists(tempInvPath) AndAlso manager.IsInventorDocument(tempInvPath) Then
                            Dim newPreviewDoc As Inventor.Document = Nothing
                            Try
                                newPreviewDoc = invApp.Documents.Open(tempInvPath, False)
                                If newPreviewDoc IsNot Nothing AndAlso newPreviewDoc.Open Then
                                    newPreviewBytes = thumbGen.ReadThumbnailWhenAvailableV2(newPreviewDoc, 180, 1000)
                                End If
                            Finally
                                ' The document is always closed without saving, even if reading
                                ' the thumbnail throws, so Inventor is not left holding the
                                ' temporary file.
                                If newPreviewDoc IsNot Nothing Then
                                    Try
                                        newPreviewDoc.Close(False)
                                    Catch
                                    End Try
                                End If
                            End Try
                        ElseIf IO.File.Exists(tempInvPath) Then
                            newPreviewBytes = thumbGen.GetWindowsFileTypeIconBytes(tempInvPath, 180, 180)
                        End If
                    Catch
                        ' Any failure while extracting or rendering only costs the preview. The
                        ' temporary file is still deleted in the Finally below.
                        newPreviewBytes = Nothing
                    Finally
                        Try
                            If IO.File.Exists(tempInvPath) Then IO.File.Delete(tempInvPath)
                        Catch
                        End Try
                    End Try

                    ' An empty or missing result is replaced by a placeholder, so every item made
                    ' visible carries preview bytes.
                    If newPreviewBytes Is Nothing OrElse newPreviewBytes.Length = 0 Then
                        newPreviewBytes = thumbGen.GetPlaceholderImageBytes()
                    End If

                    ' The preview is handed to the input dialog keyed by the model's bare file
                    ' name.
                    Dim previews As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase) From {
                        {IO.Path.GetFileName(selected.ModelPath), newPreviewBytes}
                    }

                    Dim inputDialog As New InputDialog(selected.ModelPath, invApp, previews)
                    inputDialog.Owner = Me

                    ' If the input dialog is cancelled, nothing is recorded for this item and it
                    ' stays hidden.
                    If inputDialog.ShowDialog() = True Then
                        Dim modelFileNameNoExt = IO.Path.GetFileNameWithoutExtension(selected.ModelPath)
                        ' The preview entry name comes from the model name without its extension,
                        ' so "parts/bolt.ipt" maps to "previews/bolt.png".
                        Dim expectedPreviewPath = "previews/" & modelFileNameNoExt & ".png"

                        changes(selected.ModelPath) = New VisibilityChangeData With {
                            .IsVisible = True,
                            .Description = inputDialog.ResponseText,
                            .Tags = If(inputDialog.ResponseTags, New List(Of String)()),
                            .PreviewPath = expectedPreviewPath,
                            .PreviewBytes = newPreviewBytes
                        }
                    End If
                Else
                    ' Hiding keeps the current description, tags and preview path, so no dialog is
                    ' shown and no preview is written.
                    changes(selected.ModelPath) = New VisibilityChangeData With {
                        .IsVisible = False,
                        .Description = selected.Description,
                        .Tags = If(selected.Tags, New List(Of String)()),
                        .PreviewPath = selected.PreviewPath,
                        .PreviewBytes = Nothing
                    }
                End If
            Next

            ' When every input dialog was cancelled, the method returns without writing and
            ' without a message.
            If changes.Count = 0 Then
                Return
            End If

            ' All collected changes are applied in one archive update. Items that are no longer in
            ' the archive are skipped.
            LibraryRepository.UpdateLibrary(manager.LIBRARY_PATH,
                Sub(ctx)
                    For Each kvp In changes
                        Dim modelPath = kvp.Key
                        Dim change = kvp.Value

                        Dim itm = ctx.FindItem(modelPath)
                        If itm Is Nothing Then Continue For

                        itm.IsVisible = change.IsVisible
                        itm.Description = If(change.Description, String.Empty)
                        itm.Tags = If(change.Tags, New List(Of String)())

                        ' Only an item being made visible gets a new PreviewPath and preview
                        ' bytes. A hidden item keeps its existing preview entry.
                        If change.IsVisible Then
                            itm.PreviewPath = change.PreviewPath

                            If change.PreviewBytes IsNot Nothing AndAlso change.PreviewBytes.Length > 0 Then
                                ctx.AddOrReplaceBytes(change.PreviewBytes, change.PreviewPath)
                            End If
                        End If
                    Next
                End Sub)

            ' The in-memory items are updated only after the archive write succeeds, so a failed
            ' write leaves the grid showing the old state.
            For Each selected In toggles
                Dim changeRecord As VisibilityChangeData = Nothing
                If changes.TryGetValue(selected.ModelPath, changeRecord) Then
                    selected.IsVisible = changeRecord.IsVisible
                    selected.Description = changeRecord.Description
                    selected.Tags = changeRecord.Tags
                    If changeRecord.IsVisible Then
                        selected.PreviewPath = changeRecord.PreviewPath
                    End If
                End If
            Next

            dgFiles.Items.Refresh()
            Dim currentItem = TryCast(dgFiles.SelectedItem, LibraryItem)
            ' The preview is reloaded for the highlighted row, because it may be one of the items
            ' whose preview just changed.
            ShowSelectedPreview(currentItem)
            MessageBox.Show("Zmieniono widoczność zaznaczonych plików.", "ROBO LIBRARY")

        Catch ex As Exception
            MessageBox.Show("Błąd przy zmianie widoczności: " & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs LibraryMigrationService on the UI thread, with a spinner and the buttons that change
    ''' the library disabled. It reports the result in one message box after cleanup.
    ''' </summary>
    Private Sub btnMigrateLibrary_Click(sender As Object, e As RoutedEventArgs) Handles btnMigrateLibrary.Click
        Dim result = MessageBox.Show(
            "Ta operacja utworzy backup biblioteki, rozpakuję MYCC, otworzę wszystkie pliki Inventora w aktualnie uruchomionej wersji, zapiszę je i spakuję bibliotekę ponownie." & vbCrLf & vbCrLf &
            "W czasie operacji nie używaj Inventora." & vbCrLf & vbCrLf &
            "Kontynuować?",
            "Migracja biblioteki MYCC",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning)

        If result <> MessageBoxResult.Yes Then Return

        Dim spinMgr As New SpinnerManager()

        Dim migration As LibraryMigrationResult = Nothing
        Dim finalMessage As String = Nothing
        Dim finalTitle As String = "ROBO LIBRARY"
        Dim finalIcon As MessageBoxImage = MessageBoxImage.Information

        ' These buttons are disabled so the library cannot be changed or the dialog closed during
        ' migration. The Finally block re-enables them on every path.
        btnMigrateLibrary.IsEnabled = False
        btnBrowse.IsEnabled = False
        btnToggleVisibility.IsEnabled = False
        btnDelete.IsEnabled = False
        btnOk.IsEnabled = False
        btnCancel.IsEnabled = False
        Me.Cursor = Input.Cursors.Wait

        Try
            ' If no window handle can be obtained, the spinner is started with IntPtr.Zero.
            Dim ownerHandle As IntPtr = IntPtr.Zero
            Try
                ownerHandle = New System.Windows.Interop.WindowInteropHelper(Me).Handle
            Catch
            End Try

            spinMgr.Start(ownerHandle, Me, Nothing, "ROBO LIBRARY - przygotowanie migracji...")

            spinMgr.UpdateProgressIndeterminate(0, 0)
            Dim lastProgressUiUpdate As DateTime = DateTime.MinValue
            ' Progress callback: it mirrors each message to the Inventor status bar and to the
            ' spinner, using indeterminate mode when the report has no percentage.
            Dim progressAction As Action(Of LibraryMigrationProgress) =
                Sub(p)
                    If p Is Nothing Then Return

                    Try
                        invApp.StatusBarText = p.Message
                    Catch
                    End Try

                    If p.IsIndeterminate Then
                        spinMgr.UpdateStatus(p.Message)
                        spinMgr.UpdateProgressIndeterminate(0, 0)
                    Else
                        spinMgr.Update(p.Message, p.Percent)
                    End If

                    ' Every 150 ms at most, an empty delegate is invoked at Background priority.
                    ' This lets the dispatcher finish higher-priority work such as rendering while
                    ' the migration blocks the UI thread. lastProgressUiUpdate starts at MinValue,
                    ' so the first report always does this.
                    If (DateTime.Now - lastProgressUiUpdate).TotalMilliseconds > 150 Then
                        lastProgressUiUpdate = DateTime.Now
                        Try
                            Dispatcher.Invoke(Sub()
                                              End Sub, System.Windows.Threading.DispatcherPriority.Background)
                        Catch
                        End Try
                    End If
                End Sub

            migration = LibraryMigrationService.MigrateLibraryToCurrentInventor(manager.LIBRARY_PATH, invApp, progressAction)

            ' A Nothing result is treated like a failure, and the message falls back to a fixed
            ' text.
            If migration IsNot Nothing AndAlso migration.Success Then
                finalTitle = "ROBO LIBRARY - migracja zakończona"
                finalIcon = MessageBoxImage.Information
                finalMessage = migration.Message
                spinMgr.Update("Migracja zakończona. Przygotowanie podsumowania...", 100)
            Else
                finalTitle = "ROBO LIBRARY - migracja przerwana"
                finalIcon = MessageBoxImage.Warning
                finalMessage = If(migration IsNot Nothing, migration.Message, "Migracja została przerwana bez wyniku.")
                spinMgr.UpdateStatus("Migracja przerwana. Przygotowanie podsumowania...")
            End If

        Catch ex As Exception
            finalTitle = "ROBO LIBRARY - błąd migracji"
            finalIcon = MessageBoxImage.Error
            finalMessage = "Błąd migracji biblioteki: " & ex.Message
            Try
                spinMgr.UpdateStatus("Błąd migracji. Przygotowanie podsumowania...")
            Catch
            End Try
        Finally
            ' Cleanup runs on success, failure and exceptions alike. The status bar is cleared and
            ' the spinner stopped, each in its own Try so one failure cannot skip the other steps.
            Try
                invApp.StatusBarText = ""
            Catch
            End Try

            Try
                spinMgr.Stop()
            Catch
            End Try

            Me.Cursor = Nothing
            btnMigrateLibrary.IsEnabled = True
            btnBrowse.IsEnabled = True
            btnToggleVisibility.IsEnabled = True
            btnDelete.IsEnabled = True
            btnOk.IsEnabled = True
            btnCancel.IsEnabled = True
        End Try

        ' The summary is shown only after the spinner is stopped and the buttons are restored, so
        ' the message box is not hidden behind the spinner.
        If Not String.IsNullOrWhiteSpace(finalMessage) Then
            MessageBox.Show(finalMessage, finalTitle, MessageBoxButton.OK, finalIcon)
        End If

    End Sub

    Private Sub btnTransferLibrary_Click(sender As Object, e As RoutedEventArgs) Handles btnTransferLibrary.Click
        Dim dlg As New LibraryTransferDialog(manager.LIBRARY_PATH)
        dlg.Owner = Me
        dlg.ShowDialog()

        ' The grid is reloaded from the archive only when the transfer dialog reports that it
        ' copied something.
        If dlg.DidCopy Then
            ReloadItemsFromLibrary()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds Items from the archive in place. Clearing first means a missing archive leaves an
    ''' empty grid rather than stale rows.
    ''' </summary>
    Private Sub ReloadItemsFromLibrary()
        Items.Clear()

        If Not IO.File.Exists(manager.LIBRARY_PATH) Then
            Return
        End If

        Dim existingItems = LibraryRepository.ReadItems(manager.LIBRARY_PATH)
        For Each it In existingItems
            Items.Add(it)
        Next

        dgFiles.Items.Refresh()
        ' preserveSelection False resets the type filter to the all-types entry, because the
        ' previous type may no longer exist after a reload.
        RefreshTypeFilterOptions(False)
        RefreshFilter()
        ClearSelectedPreview()
    End Sub

    ''' <summary>
    ''' The preview and the edit-tags button follow the highlighted row, not the checkboxes.
    ''' </summary>
    Private Sub dgFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selected = TryCast(dgFiles.SelectedItem, LibraryItem)
        ShowSelectedPreview(selected)
        UpdateEditTagsButton(selected)
    End Sub

    Private Sub UpdateEditTagsButton(selected As LibraryItem)
        If btnEditTags Is Nothing Then Return
        ' Tag editing is allowed only for visible items. The click handler checks the same rule
        ' again.
        btnEditTags.IsEnabled = selected IsNot Nothing AndAlso selected.IsVisible
    End Sub

    Private Sub btnEditTags_Click(sender As Object, e As RoutedEventArgs) Handles btnEditTags.Click
        Dim selected = TryCast(dgFiles.SelectedItem, LibraryItem)
        If selected Is Nothing Then
            MessageBox.Show("Najpierw wybierz plik z listy.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' This re-check covers clicks that reach the handler while the button state is out of date
        ' with the row.
        If Not selected.IsVisible Then
            MessageBox.Show("Kategorie można edytować tylko dla plików jawnych.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim dlg As New LibraryTagsDialog(selected.FileName, selected.Description, selected.Tags, manager.LIBRARY_PATH)
        dlg.Owner = Me

        If dlg.ShowDialog() <> True Then
            Return
        End If

        ' Tags are written back through TagsString as one comma-and-space joined string, for
        ' example "bolts, M8".
        selected.Description = dlg.DescriptionText
        selected.TagsString = String.Join(", ", dlg.Tags)

        Try
            ' Saving writes every item's metadata, not only this one, so pending grid edits to
            ' other rows are saved here too.
            SaveEditableMetadataToLibrary()
            dgFiles.Items.Refresh()
            RefreshFilter()
        Catch ex As Exception
            MessageBox.Show("Nie udało się zapisać kategorii:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Copies description, tags and trimmed display name from every in-memory item into the
    ''' archive, matched by ModelPath. Items missing from the archive are skipped, and exceptions
    ''' propagate to the caller.
    ''' </summary>
    Private Sub SaveEditableMetadataToLibrary()
        If Items Is Nothing OrElse manager Is Nothing Then Return
        ' If the path is empty or the archive is missing, the method returns silently, so callers
        ' report success without writing anything.
        If String.IsNullOrWhiteSpace(manager.LIBRARY_PATH) OrElse Not IO.File.Exists(manager.LIBRARY_PATH) Then Return

        LibraryRepository.UpdateLibrary(manager.LIBRARY_PATH,
            Sub(ctx)
                For Each itm In Items
                    If itm Is Nothing OrElse String.IsNullOrWhiteSpace(itm.ModelPath) Then
                        Continue For
                    End If

                    Dim libItem = ctx.FindItem(itm.ModelPath)
                    If libItem Is Nothing Then Continue For

                    ' Nothing values are stored as an empty string or an empty list, so the
                    ' archive never receives Nothing for these fields.
                    libItem.Description = If(itm.Description, String.Empty)
                    libItem.Tags = If(itm.Tags, New List(Of String)())
                    libItem.DisplayName = If(itm.DisplayName, String.Empty).Trim()
                Next
            End Sub)
    End Sub

    ''' <summary>
    ''' Shows the preview hint in three forms: one when there is no preview path or the image cannot
    ''' be loaded, one when loading throws, and the one set by ClearSelectedPreview when no row is
    ''' selected.
    ''' </summary>
    Private Sub ShowSelectedPreview(item As LibraryItem)
        imgSelectedPreview.Source = Nothing

        If item Is Nothing Then
            ClearSelectedPreview()
            Return
        End If

        If String.IsNullOrWhiteSpace(item.PreviewPath) Then
            txtSelectedPreviewHint.Text = "Brak miniatury"
            txtSelectedPreviewHint.Visibility = Visibility.Visible
            Return
        End If

        Try
            ' LoadPreviewBitmap returns Nothing on failure instead of throwing, so the Catch below
            ' only handles exceptions raised while showing the image.
            Dim src = LoadPreviewBitmap(item.PreviewPath)
            If src Is Nothing Then
                imgSelectedPreview.Source = Nothing
                txtSelectedPreviewHint.Text = "Brak miniatury"
                txtSelectedPreviewHint.Visibility = Visibility.Visible
                Return
            End If

            imgSelectedPreview.Source = src
            txtSelectedPreviewHint.Visibility = Visibility.Collapsed
        Catch
            imgSelectedPreview.Source = Nothing
            txtSelectedPreviewHint.Text = "Błąd podglądu"
            txtSelectedPreviewHint.Visibility = Visibility.Visible
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a preview path first as a file on disk and then as an entry in the archive. Any
    ''' error gives Nothing.
    ''' </summary>
    Private Function LoadPreviewBitmap(previewPath As String) As ImageSource
        If String.IsNullOrWhiteSpace(previewPath) Then
            Return Nothing
        End If

        Try
            ' A preview path that exists on disk wins over an archive entry with the same name.
            If IO.File.Exists(previewPath) Then
                Return LoadBitmapFromBytes(IO.File.ReadAllBytes(previewPath))
            End If

            If Not IO.File.Exists(manager.LIBRARY_PATH) Then
                Return Nothing
            End If

            Using za As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
                ' Zip entry names use forward slashes, so "previews\bolt.png" is looked up as
                ' "previews/bolt.png".
                Dim zipEntry As String = previewPath.Replace("\"c, "/"c)
                Dim e = za.GetEntry(zipEntry)
                If e Is Nothing Then Return Nothing

                Using s As Stream = e.Open()
                    Using ms As New MemoryStream()
                        s.CopyTo(ms)
                        Return LoadBitmapFromBytes(ms.ToArray())
                    End Using
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decodes image bytes into a frozen bitmap. Empty or Nothing input gives Nothing, and bytes
    ''' that cannot be decoded make it throw.
    ''' </summary>
    Private Function LoadBitmapFromBytes(bytes As Byte()) As ImageSource
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing

        Using ms As New IO.MemoryStream(bytes)
            ' BitmapCacheOption.OnLoad decodes the whole image right away, which is needed because
            ' the MemoryStream is disposed when the Using block ends.
            Dim frame = BitmapFrame.Create(
                ms,
                BitmapCreateOptions.PreservePixelFormat,
                BitmapCacheOption.OnLoad)

            ' Freezing makes the bitmap read-only, so WPF can use it without tracking changes and
            ' from other threads.
            frame.Freeze()
            Return frame
        End Using
    End Function

    ''' <summary>
    ''' The Nothing checks let this run even when the named controls have not been created.
    ''' </summary>
    Private Sub ClearSelectedPreview()
        If imgSelectedPreview IsNot Nothing Then
            imgSelectedPreview.Source = Nothing
        End If

        If txtSelectedPreviewHint IsNot Nothing Then
            txtSelectedPreviewHint.Text = "Brak podglądu"
            txtSelectedPreviewHint.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Obsługa przycisku "OK"
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Try
            ' Metadata is saved before the dialog closes. If saving throws, the dialog stays open
            ' and shows the error.
            SaveEditableMetadataToLibrary()
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            MessageBox.Show("Nie udało się zapisać zmian:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Obsługa przycisku "Anuluj"
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Cancel closes without calling SaveEditableMetadataToLibrary. Grid edits not saved by an
        ' earlier tag edit are not written, while deletions and visibility changes were already
        ' written when they ran.
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Re-evaluates FilterPredicate for every item in the default view of Items.
    ''' </summary>
    Private Sub RefreshFilter()
        Dim view = CollectionViewSource.GetDefaultView(Items)
        If view Is Nothing Then Return
        view.Refresh()
    End Sub

    ''' <summary>
    ''' Returns True only when the item passes every active filter. Filters whose control is empty
    ''' or unset let all items through.
    ''' </summary>
    Private Function FilterPredicate(obj As Object) As Boolean
        Dim it = TryCast(obj, LibraryItem)
        If it Is Nothing Then Return False

        ' The text is searched case-insensitively as a substring of the file name, the name
        ' without extension, the display name, the description and each tag. A match in any one of
        ' them is enough.
        Dim nameFilter = txtFilterName.Text
        If Not String.IsNullOrWhiteSpace(nameFilter) Then
            Dim inFileName = (it.FileName IsNot Nothing AndAlso it.FileName.IndexOf(nameFilter, StringComparison.OrdinalIgnoreCase) >= 0) _
                             OrElse (it.FileNameNoExt IsNot Nothing AndAlso it.FileNameNoExt.IndexOf(nameFilter, StringComparison.OrdinalIgnoreCase) >= 0) _
                             OrElse (it.DisplayName IsNot Nothing AndAlso it.DisplayName.IndexOf(nameFilter, StringComparison.OrdinalIgnoreCase) >= 0)
            Dim inDescription = (it.Description IsNot Nothing AndAlso it.Description.IndexOf(nameFilter, StringComparison.OrdinalIgnoreCase) >= 0)
            Dim inTags = (it.Tags IsNot Nothing AndAlso it.Tags.Any(Function(t) Not String.IsNullOrEmpty(t) AndAlso t.IndexOf(nameFilter, StringComparison.OrdinalIgnoreCase) >= 0))
            If Not inFileName AndAlso Not inDescription AndAlso Not inTags Then
                Return False
            End If
        End If

        If cboFilterType.SelectedItem IsNot Nothing Then
            Dim typeFilter = TryCast(cboFilterType.SelectedItem, String)
            ' The all-types entry and an empty selection both turn the type filter off. Otherwise
            ' the item's Type must equal the chosen type, ignoring case.
            If Not String.IsNullOrEmpty(typeFilter) AndAlso Not typeFilter.Equals("(wszystko)", StringComparison.OrdinalIgnoreCase) Then
                If Not it.Type.Equals(typeFilter, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            End If
        End If

        ' A checkbox with a Nothing state passes no filter, and the two visibility checkboxes are
        ' kept mutually exclusive by VisibilityFilter_Checked.
        Dim showHidden As Boolean? = If(chkOnlyHidden Is Nothing, False, chkOnlyHidden.IsChecked)
        If showHidden AndAlso it.IsVisible Then Return False
        Dim showVisible As Boolean? = If(chkOnlyVisible Is Nothing, False, chkOnlyVisible.IsChecked)
        If showVisible AndAlso Not it.IsVisible Then Return False

        Dim fromDate = dpFrom.SelectedDate
        If fromDate.HasValue Then
            ' The from-date is a date at midnight, so items added at any time on that day pass.
            If it.DateAdded.CompareTo(fromDate.Value) < 0 Then
                Return False
            End If
        End If

        Dim toDate = dpTo.SelectedDate
        If toDate.HasValue Then
            ' The to-date is widened to the last tick of its day, so choosing a day D keeps items
            ' added up to D 23:59:59.9999999.
            Dim inclusiveTo = toDate.Value.AddDays(1).AddTicks(-1)
            If it.DateAdded.CompareTo(inclusiveTo) > 0 Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Sub FilterControl_Changed(sender As Object, e As RoutedEventArgs)
        RefreshFilter()
    End Sub

    ''' <summary>
    ''' Rebuilds the type combo box from the types present in Items. With preserveSelection it keeps
    ''' the current type when it still exists, and otherwise selects the all-types entry at index 0.
    ''' </summary>
    Private Sub RefreshTypeFilterOptions(Optional preserveSelection As Boolean = True)
        If Items Is Nothing Then Return

        Dim selectedType As String = Nothing
        If preserveSelection AndAlso cboFilterType.SelectedItem IsNot Nothing Then
            selectedType = TryCast(cboFilterType.SelectedItem, String)
        End If

        ' Types are trimmed, empty ones dropped and duplicates merged ignoring case, keeping the
        ' first spelling seen. Then they are sorted, so "ipt", "IPT" and " idw" become "idw" and
        ' "ipt".
        Dim distinctTypes = Items.Select(Function(i) If(If(i.Type, "").Trim(), "")) _
                                 .Where(Function(t) t <> "") _
                                 .Distinct(StringComparer.OrdinalIgnoreCase) _
                                 .OrderBy(Function(t) t) _
                                 .ToList()

        ' The all-types entry is always first, which is why resetting to index 0 means no type
        ' filter.
        distinctTypes.Insert(0, "(wszystko)")
        cboFilterType.ItemsSource = distinctTypes

        If preserveSelection Then
            If Not String.IsNullOrEmpty(selectedType) AndAlso distinctTypes.Any(Function(t) t.Equals(selectedType, StringComparison.OrdinalIgnoreCase)) Then
                ' The matching entry from the new list is selected rather than the old string, so
                ' the combo box finds it by equality.
                cboFilterType.SelectedItem = distinctTypes.First(Function(t) t.Equals(selectedType, StringComparison.OrdinalIgnoreCase))
            Else
                cboFilterType.SelectedIndex = 0
            End If
        Else
            cboFilterType.SelectedIndex = 0
        End If
    End Sub

    Private Sub FilterNameClear_Click(sender As Object, e As RoutedEventArgs)
        txtFilterName.Text = String.Empty
        txtFilterName.Focus()
    End Sub

    Private Sub ResetFilters_Click(sender As Object, e As RoutedEventArgs)
        txtFilterName.Text = String.Empty
        If cboFilterType.Items.Count > 0 Then
            ' FirstOrDefault on an index range yields 0 when the all-types entry is not found, so
            ' the first entry is selected in that case.
            Dim allIndex = Enumerable.Range(0, cboFilterType.Items.Count).
                FirstOrDefault(Function(i) String.Equals(CStr(cboFilterType.Items(i)), "(wszystko)", StringComparison.OrdinalIgnoreCase))
            If allIndex >= 0 Then
                cboFilterType.SelectedIndex = allIndex
            Else
                cboFilterType.SelectedIndex = 0
            End If
        End If
        chkOnlyHidden.IsChecked = False
        chkOnlyVisible.IsChecked = False
        dpFrom.SelectedDate = Nothing
        dpTo.SelectedDate = Nothing
        ' Setting the controls may already trigger filter handlers, and this call makes sure the
        ' filter is refreshed once all of them have been reset.
        FilterControl_Changed(sender, e)
    End Sub

    Private Sub ClearDateFrom_Click(sender As Object, e As RoutedEventArgs)
        dpFrom.SelectedDate = Nothing
        FilterControl_Changed(sender, e)
    End Sub

    Private Sub ClearDateTo_Click(sender As Object, e As RoutedEventArgs)
        dpTo.SelectedDate = Nothing
        FilterControl_Changed(sender, e)
    End Sub

    ''' <summary>
    ''' After the user confirms, this publishes the current library through LibrarySyncPublisher and
    ''' shows the published archive path, manifest path and SHA256 hash. Any failure is shown
    ''' instead.
    ''' </summary>
    Private Sub btnGenerateManifest_Click(sender As Object, e As RoutedEventArgs) Handles btnGenerateManifest.Click
        Try
            Dim answer = MessageBox.Show(
                "Opublikować aktualną lokalną bibliotekę do ścieżki synchronizacji?" & vbCrLf & vbCrLf &
                "Zostanie podmieniony plik MYCC w lokalizacji sync oraz wygenerowany manifest zgodny z opublikowanym plikiem.",
                "ROBO LIBRARY - publikacja",
                MessageBoxButton.YesNo,
                MessageBoxImage.Question)

            If answer <> MessageBoxResult.Yes Then Return

            Dim publishResult = LibrarySyncPublisher.Publish(manager.LIBRARY_PATH)

            MessageBox.Show(
                "Biblioteka została opublikowana." & vbCrLf & vbCrLf &
                "MYCC:" & vbCrLf & publishResult.PublishedLibraryPath & vbCrLf & vbCrLf &
                "Manifest:" & vbCrLf & publishResult.PublishedManifestPath & vbCrLf & vbCrLf &
                "SHA256:" & vbCrLf & publishResult.Sha256,
                "ROBO LIBRARY - publikacja",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się opublikować biblioteki:" & vbCrLf & ex.Message,
                "ROBO LIBRARY - publikacja",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub dgFiles_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        Dim itm = TryCast(e.Row.Item, LibraryItem)
        If itm Is Nothing Then Return

        Dim header = If(e.Column.Header, String.Empty).ToString()
    End Sub

    ''' <summary>
    ''' Checking one visibility filter clears the other, so at most one of the two is active before
    ''' the filter is refreshed.
    ''' </summary>
    Private Sub VisibilityFilter_Checked(sender As Object, e As RoutedEventArgs)
        If chkOnlyHidden Is Nothing OrElse chkOnlyVisible Is Nothing Then Return
        If ReferenceEquals(sender, chkOnlyHidden) AndAlso chkOnlyHidden.IsChecked = True Then
            chkOnlyVisible.IsChecked = False
        ElseIf ReferenceEquals(sender, chkOnlyVisible) AndAlso chkOnlyVisible.IsChecked = True Then
            chkOnlyHidden.IsChecked = False
        End If
        RefreshFilter()
    End Sub

    ''' <summary>
    ''' Runs the validator and lists up to 40 issues. Repair is offered only when no issue has ERROR
    ''' severity, and the grid is reloaded after a repair.
    ''' </summary>
    Private Sub btnValidateLibrary_Click(sender As Object, e As RoutedEventArgs) Handles btnValidateLibrary.Click
        Try
            Dim result As LibraryValidationResult = LibraryValidator.Validate(manager.LIBRARY_PATH)
            If result Is Nothing OrElse result.Issues Is Nothing OrElse result.Issues.Count = 0 Then
                MessageBox.Show("Biblioteka wygląda poprawnie. Nie znaleziono problemów.", "ROBO LIBRARY - walidacja", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            ' Severities are matched case-insensitively. Issues with any other severity are listed
            ' and counted in the total, but appear in neither count.
            Dim errors = result.Issues.Where(Function(x) String.Equals(x.Severity, "ERROR", StringComparison.OrdinalIgnoreCase)).ToList()
            Dim warnings = result.Issues.Where(Function(x) String.Equals(x.Severity, "WARNING", StringComparison.OrdinalIgnoreCase)).ToList()

            Dim summary As New List(Of String)
            summary.Add("Wynik walidacji biblioteki:")
            summary.Add("")
            summary.Add("Błędy: " & errors.Count.ToString())
            summary.Add("Ostrzeżenia: " & warnings.Count.ToString())
            summary.Add("")

            For Each issue In result.Issues.Take(40)
                Dim pathPart As String = If(String.IsNullOrWhiteSpace(issue.ModelPath), "", " [" & issue.ModelPath & "]")
                summary.Add(issue.Severity & " / " & issue.Code & pathPart & vbCrLf & issue.Message)
            Next

            ' With 55 issues, 40 are listed and the summary adds that 15 more exist.
            If result.Issues.Count > 40 Then
                summary.Add("")
                summary.Add("... oraz " & (result.Issues.Count - 40).ToString() & " kolejnych problemów.")
            End If

            ' Any error ends validation here, and no repair is offered for errors.
            If errors.Count > 0 Then
                MessageBox.Show(String.Join(vbCrLf & vbCrLf, summary), "ROBO LIBRARY - walidacja", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            Dim repairChoice As MessageBoxResult = MessageBox.Show(
                String.Join(vbCrLf & vbCrLf, summary) & vbCrLf & vbCrLf &
                "Wykryto tylko ostrzeżenia. Czy wykonać bezpieczną naprawę metadanych?",
                "ROBO LIBRARY - walidacja",
                MessageBoxButton.YesNo,
                MessageBoxImage.Warning)

            If repairChoice <> MessageBoxResult.Yes Then Return

            ' RepairSafe returns the number of metadata changes, and the reload then shows the
            ' repaired data and resets the type filter.
            Dim changes As Integer = LibraryValidator.RepairSafe(manager.LIBRARY_PATH)
            ReloadItemsFromLibrary()

            MessageBox.Show(
                "Bezpieczna naprawa zakończona." & vbCrLf &
                "Liczba zmian w metadanych: " & changes.ToString(),
                "ROBO LIBRARY - walidacja",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się sprawdzić biblioteki:" & vbCrLf & ex.Message,
                "ROBO LIBRARY - walidacja",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        End Try
    End Sub
End Class
