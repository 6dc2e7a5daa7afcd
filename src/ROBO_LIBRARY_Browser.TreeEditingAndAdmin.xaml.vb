' Handles editing library entries straight from the tree, the password-based admin session that
' gates every change, category renaming, URL entries and opening the model-preparation window.
' Text typed in the tree's editors is first committed to the bound LibraryItem. It then passes
' EnsureAdminAccess, and UpdateLibraryItemInJson applies it to the stored library through
' LibraryRepository.UpdateLibrary before reloading and rebuilding the tree. The admin session is a
' single deadline in adminUnlockedUntil: GrantAdminSession sets it, IsAdminSessionActive reads it,
' and UpdateAdminUi turns it plus write access and password state into button states and the admin
' button label.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Newtonsoft.Json

Partial Public Class ROBO_LIBRARY_Browser
    Inherits Window

    ''' <summary>
    ''' Walks up the visual tree starting with start itself and returns the first element of type T.
    ''' It returns Nothing when start is Nothing or the root is reached without a match.
    ''' </summary>
    Private Function FindAncestor(Of T As DependencyObject)(ByVal start As DependencyObject) As T
        Dim current As DependencyObject = start

        While current IsNot Nothing
            If TypeOf current Is T Then
                Return DirectCast(current, T)
            End If

            current = VisualTreeHelper.GetParent(current)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' A double-click on a tree entry inserts it through the same path as the Insert button, after
    ''' making that entry the current selection.
    ''' </summary>
    Private Sub treeLibrary_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim originalSource = TryCast(e.OriginalSource, DependencyObject)

        ' Podwójne kliknięcie w polu edycji nie wstawia elementu
        If FindAncestor(Of TextBox)(originalSource) IsNot Nothing Then
            Return
        End If

        Dim tvi = FindAncestor(Of TreeViewItem)(originalSource)
        If tvi Is Nothing Then Return

        Dim item = TryCast(tvi.DataContext, LibraryItem)
        If item Is Nothing Then Return

        ' Ustaw wybrany element i wywołaj standardowa procedure wstawiania
        currentSelectedItem = item
        ' Both arguments are Nothing, so the insert runs from currentSelectedItem set on the line
        ' above.
        btnInsert_Click(Nothing, Nothing)

        ' Marking the preview event handled stops the double click from routing on to the tree.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Spłaszczenie drzewa LibraryNode do listy.
    ''' </summary>
    Private Function FlattenTree(nodes As IEnumerable(Of LibraryNode)) As IEnumerable(Of LibraryNode)
        Dim result As New List(Of LibraryNode)

        For Each n In nodes
            result.Add(n)

            If n.Items IsNot Nothing AndAlso n.Items.Count > 0 Then
                result.AddRange(FlattenTree(n.Items))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Enter in an inline editor commits the text to its binding at once and moves focus back to
    ''' the tree, so editing ends without a mouse click.
    ''' </summary>
    Private Sub Tree_InlineEditor_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Handled is set first so Enter is not processed any further, whether or not the
            ' sender is a TextBox.
            e.Handled = True

            Dim tb As TextBox = TryCast(sender, TextBox)
            If tb IsNot Nothing Then
                Dim bindingExp = BindingOperations.GetBindingExpression(tb, TextBox.TextProperty)
                If bindingExp IsNot Nothing Then
                    bindingExp.UpdateSource()
                End If

                ' Oddaj fokus z powrotem do TreeView.
                treeLibrary.Focus()
            End If
        End If
    End Sub

    ' Opis: aktualizuje model LibraryItem i JSON
    Private Sub Tree_DescBox_LostFocus(sender As Object, e As RoutedEventArgs)
        ' The binding is committed before the admin check, so the displayed item keeps the typed
        ' description even when access is refused; only the stored library change is gated.
        Dim tb As TextBox = TryCast(sender, TextBox)
        Dim item = TryCast(tb?.DataContext, LibraryItem)
        If item Is Nothing Then Exit Sub

        ' Wymuszenie zapisania TextBox.Text do LibraryItem.Description (TwoWay binding)
        Dim bindingExp = If(tb IsNot Nothing,
                        BindingOperations.GetBindingExpression(tb, TextBox.TextProperty),
                        Nothing)
        If bindingExp IsNot Nothing Then
            bindingExp.UpdateSource()
        End If

        If Not EnsureAdminAccess() Then Exit Sub

        ' Tags are passed as Nothing, so the stored tag list is left as it is.
        UpdateLibraryItemInJson(item, tb.Text, Nothing)
    End Sub

    ' Tagi: aktualizuje LibraryItem.Tags i JSON
    Private Sub Tree_TagsBox_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim tb As TextBox = TryCast(sender, TextBox)
        Dim item = TryCast(tb?.DataContext, LibraryItem)
        If item Is Nothing Then Exit Sub

        ' Normalizacja wielkich liter
        If tb IsNot Nothing AndAlso Not String.IsNullOrEmpty(tb.Text) Then
            ' Uppercasing happens before the binding commit, so the bound Tags value receives the
            ' uppercase text as well.
            tb.Text = tb.Text.ToUpperInvariant()
        End If

        ' wymuś commit z TextBox.Text do item.Tags
        BindingOperations.GetBindingExpression(tb, TextBox.TextProperty)?.UpdateSource()

        If Not EnsureAdminAccess() Then Exit Sub

        ' Only tags are passed; the description argument is Nothing.
        UpdateLibraryItemInJson(item, Nothing, tb.Text)
    End Sub

    ''' <summary>
    ''' Jedna procedura do aktualizacji opisu i/lub tagów w JSON oraz w LibraryItem.
    ''' Wywoływana z edytorów TreeView lub przycisku "Modyfikuj wpis".
    ''' </summary>
    Private Sub UpdateLibraryItemInJson(item As LibraryItem,
                                Optional newDescription As String = Nothing,
                                Optional newTagsCsv As String = Nothing)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.ModelPath) Then Exit Sub

        Try
            LibraryRepository.UpdateLibrary(manager.LIBRARY_PATH,
                                            Sub(ctx)
                                                ' No stored entry with this ModelPath means nothing
                                                ' changes, neither in storage nor on the displayed
                                                ' item.
                                                Dim target As LibraryItem = ctx.FindItem(item.ModelPath)
                                                If target Is Nothing Then Return

                                                ' Nothing keeps the stored description, and a stored
                                                ' null one becomes an empty string.
                                                target.Description = If(newDescription, If(target.Description, String.Empty))
                                                item.Description = target.Description
                                                ' The modification time and the user from
                                                ' ctx.EnsureCurrentUser are set on the displayed
                                                ' item.
                                                item.ModifiedAt = DateTime.Now
                                                item.ModifiedBy = ctx.EnsureCurrentUser()

                                                ' The tag list is rebuilt only when tags are given
                                                ' (Nothing, from the description editor, keeps them):
                                                ' a non-blank CSV, or a blank one over an existing
                                                ' list. A blank CSV with no list leaves TAGS as Nothing.
                                                If newTagsCsv IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(newTagsCsv) OrElse target.TAGS IsNot Nothing) Then
                                                    If target.TAGS Is Nothing Then target.TAGS = New List(Of String)()
                                                    target.TAGS.Clear()

                                                    Dim csv = If(newTagsCsv, String.Empty)
                                                    ' Example: " pcb, Pcb ,,cad" gives PCB and CAD.
                                                    ' Parts are trimmed, empty ones skipped, uppercased,
                                                    ' and then kept only on first appearance.
                                                    For Each raw In csv.Split(","c)
                                                        Dim t = raw.Trim()
                                                        If t.Length = 0 Then Continue For

                                                        Dim tCanon = t.ToUpperInvariant()
                                                        If Not target.TAGS.Contains(tCanon) Then target.TAGS.Add(tCanon)
                                                    Next

                                                    ' A new list is made so the displayed item does not
                                                    ' share its tag list with the repository context.
                                                    item.Tags = New List(Of String)(target.TAGS)
                                                End If
                                            End Sub)

            ' After writing, the library is reloaded and the tree rebuilt on the UI thread.
            ' Clearing ItemsSource first makes the tree drop its old items even if the rebuilt
            ' collection compares equal.
            Me.Dispatcher.Invoke(Sub()
                                     LoadLibrary(False)
                                     treeLibrary.ItemsSource = Nothing
                                     treeLibrary.ItemsSource = BuildTree(Items)
                                 End Sub)

        Catch ex As Exception
            ' Any failure while updating storage or reloading lands here. Text already committed
            ' to the displayed item stays as typed.
            MessageBox.Show("Błąd zapisu JSON: " & ex.Message, "ROBO LIBRARY",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Function IsAdminSessionActive() As Boolean
        ' The session lasts up to and including the deadline; DateTime.MinValue, set when the
        ' password is removed, makes it inactive.
        Return DateTime.Now <= adminUnlockedUntil
    End Function

    Private Sub GrantAdminSession()
        ' The length comes from the library's settings: with 15 minutes granted at 10:00, the
        ' session holds until 10:15.
        Dim minutes As Integer = LibrarySecurity.GetAdminSessionMinutes(manager.LIBRARY_PATH)
        adminUnlockedUntil = DateTime.Now.AddMinutes(minutes)
        ' Button states are refreshed right away so editing unlocks as soon as the session starts.
        UpdateAdminUi()
    End Sub

    ''' <summary>
    ''' Tests real access instead of file attributes. An existing library file is opened read-write
    ''' with FileShare.None and closed again, which fails while any other handle holds it. Without
    ''' the file, a uniquely named probe file is written and deleted in the folder. Any exception
    ''' means no access.
    ''' </summary>
    Private Function HasLibraryWriteAccess(Optional showMessage As Boolean = False) As Boolean
        Try
            Dim libPath As String = manager.LIBRARY_PATH
            Dim folder As String = Path.GetDirectoryName(libPath)

            ' A missing folder returns False without a message, even when showMessage is True.
            If Not Directory.Exists(folder) Then
                Return False
            End If

            If File.Exists(libPath) Then
                Using test As New FileStream(libPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
            Else
                ' The GUID in "N" format (32 hex digits, no hyphens) keeps simultaneous probes
                ' from different users from colliding.
                Dim probe As String = Path.Combine(folder, ".robolibrary_write_test_" & Guid.NewGuid().ToString("N") & ".tmp")
                File.WriteAllText(probe, "")
                File.Delete(probe)
            End If

            Return True
        Catch ex As Exception
            If showMessage Then
                MessageBox.Show("Brak praw zapisu do biblioteki." & vbCrLf & ex.Message,
                            "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks run in order: write access with a message, then open access when no password is set,
    ''' then an active session, and only then a password prompt.
    ''' </summary>
    Private Function EnsureAdminAccess() As Boolean
        If Not HasLibraryWriteAccess(True) Then Return False
        If Not LibrarySecurity.IsPasswordConfigured(manager.LIBRARY_PATH) Then Return True
        If IsAdminSessionActive() Then Return True

        Dim pwd As String = LibraryPasswordDialog.PromptPassword(Me, "Hasło administratora biblioteki")
        ' Nothing from the dialog means it was cancelled, so access is denied without an error
        ' message.
        If pwd Is Nothing Then Return False
        If LibrarySecurity.VerifyAdminPassword(manager.LIBRARY_PATH, pwd) Then
            ' A correct password starts a session, so later edits within its length skip the
            ' prompt.
            GrantAdminSession()
            Return True
        End If

        MessageBox.Show("Nieprawidłowe hasło.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
        Return False
    End Function

    Private Sub UpdateAdminUi()
        Dim canWrite As Boolean = HasLibraryWriteAccess(False)
        Dim passwordProtected As Boolean = LibrarySecurity.IsPasswordConfigured(manager.LIBRARY_PATH)
        Dim adminActive As Boolean = IsAdminSessionActive()
        ' Editing needs write access and either no password or an active session. The admin button
        ' below needs only write access.
        Dim canEdit As Boolean = canWrite AndAlso (Not passwordProtected OrElse adminActive)

        btnAdd.IsEnabled = canEdit
        If btnAddUrl IsNot Nothing Then btnAddUrl.IsEnabled = canEdit
        btnDelete.IsEnabled = canEdit
        btnReplace.IsEnabled = canEdit
        btnModify.IsEnabled = canEdit
        btnAdmin.IsEnabled = canWrite

        ' The three labels match the three branches of btnAdmin_Click: set a password, remove it
        ' while unlocked, or unlock.
        If Not passwordProtected Then
            btnAdmin.Content = "Ustaw hasło"
            btnAdmin.ToolTip = "Ustaw hasło administratora dla tej biblioteki."
        ElseIf adminActive Then
            btnAdmin.Content = "Usuń hasło"
            btnAdmin.ToolTip = "Usuń hasło administratora z tej biblioteki."
        Else
            btnAdmin.Content = "Admin"
            btnAdmin.ToolTip = "Odblokuj tryb administratora."
        End If
    End Sub

    Private Sub btnAdmin_Click(sender As Object, e As RoutedEventArgs)
        If Not HasLibraryWriteAccess(True) Then Exit Sub

        If Not LibrarySecurity.IsPasswordConfigured(manager.LIBRARY_PATH) Then
            Dim first As String = LibraryPasswordDialog.PromptNewPassword(Me, "Ustaw hasło administratora biblioteki")
            If first Is Nothing Then Exit Sub

            ' Setting the first password also opens a session, so the user who set it can edit
            ' without a second prompt.
            LibrarySecurity.SetAdminPassword(manager.LIBRARY_PATH, first)
            GrantAdminSession()
            MessageBox.Show("Hasło administratora zostało ustawione dla tej biblioteki.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        If IsAdminSessionActive() Then
            Dim removeAnswer As MessageBoxResult = MessageBox.Show("Usunąć hasło administratora z tej biblioteki?" & vbCrLf & vbCrLf &
          "Po usunięciu hasła każdy użytkownik z prawem zapisu do pliku .mycc będzie mógł dodawać, usuwać i modyfikować zawartość biblioteki.",
          "ROBO LIBRARY", MessageBoxButton.YesNo, MessageBoxImage.Warning)

            If removeAnswer <> MessageBoxResult.Yes Then Exit Sub

            LibrarySecurity.RemoveAdminPassword(manager.LIBRARY_PATH)
            ' Moving the deadline to DateTime.MinValue ends any running session along with the
            ' password.
            adminUnlockedUntil = DateTime.MinValue
            UpdateAdminUi()
            MessageBox.Show("Hasło administratora zostało usunięte. Biblioteka nie jest już zabezpieczona hasłem.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Dim pwd As String = LibraryPasswordDialog.PromptPassword(Me, "Hasło administratora biblioteki")
        If pwd Is Nothing Then Exit Sub

        ' A wrong password shows a warning and leaves the session and buttons unchanged.
        If LibrarySecurity.VerifyAdminPassword(manager.LIBRARY_PATH, pwd) Then
            GrantAdminSession()
            MessageBox.Show("Tryb administratora aktywny.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            MessageBox.Show("Nieprawidłowe hasło.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Looks up a thumbnail first by full path, then by file name alone: a missing key
    ''' "C:\lib\a.ipt" falls back to "a.ipt". Entries holding Nothing or an empty array count as
    ''' missing, so the fallback still runs.
    ''' </summary>
    Private Function GetThumbnailBytesFromDictionary(thumbnails As Dictionary(Of String, Byte()), filePath As String) As Byte()
        If thumbnails Is Nothing Then Return Nothing

        Dim result As Byte() = Nothing

        If Not String.IsNullOrWhiteSpace(filePath) Then
            If thumbnails.TryGetValue(filePath, result) AndAlso result IsNot Nothing AndAlso result.Length > 0 Then
                Return result
            End If
        End If

        Dim fileName = Path.GetFileName(filePath)
        If Not String.IsNullOrWhiteSpace(fileName) AndAlso thumbnails.TryGetValue(fileName, result) AndAlso result IsNot Nothing AndAlso result.Length > 0 Then
            Return result
        End If

        Return Nothing
    End Function

    Private Sub RenameCategoryNode(node As LibraryNode)
        If node Is Nothing Then Exit Sub
        If Not EnsureAdminAccess() Then Exit Sub

        If node.TagPath Is Nothing OrElse node.TagPath.Count = 0 Then
            MessageBox.Show("Nie można ustalić ścieżki kategorii.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim currentName As String = If(node.Name, String.Empty).Trim()
        Dim level As Integer = node.Level
        ' Only levels 0 to 2 can be renamed; any other level stops before the dialog opens.
        If level < 0 OrElse level > 2 Then
            MessageBox.Show("Nieprawidłowy poziom kategorii.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim dlg As New LibraryCategoryRenameDialog(node.TagPath, currentName) With {.Owner = Me}
        If Not dlg.ShowDialog() Then Exit Sub

        Dim newName As String = If(dlg.NewName, String.Empty).Trim().ToUpperInvariant()
        ' The new name is trimmed and uppercased, and the comparison ignores case, so renaming
        ' "Pcb" to "PCB" changes nothing and stops here.
        If String.Equals(currentName, newName, StringComparison.OrdinalIgnoreCase) Then Exit Sub

        Dim updated As Integer = 0
        Try
            LibraryRepository.UpdateLibrary(manager.LIBRARY_PATH,
                                            Sub(ctx)
                                                ' Every entry of the library is searched.
                                                RenameCategoryInEntryList(ctx.Items, node.TagPath, newName, level, updated)
                                            End Sub)

            LoadLibrary(True)
            MessageBox.Show("Zmieniono nazwę kategorii." & vbCrLf & "Zaktualizowane wpisy: " & updated.ToString(), "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Nie udało się zmienić nazwy kategorii:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RenameCategoryMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim mi As System.Windows.Controls.MenuItem = TryCast(sender, System.Windows.Controls.MenuItem)
        If mi Is Nothing Then Exit Sub
        ' The context menu inherits the tree node as its DataContext, which identifies the
        ' category to rename.
        Dim categoryNode As LibraryNode = TryCast(mi.DataContext, LibraryNode)
        If categoryNode Is Nothing Then Exit Sub

        RenameCategoryNode(categoryNode)
    End Sub

    Private Sub btnAddUrl_Click(sender As Object, e As RoutedEventArgs)
        If Not EnsureAdminAccess() Then Exit Sub

        Dim dlg As New LibraryUrlDialog(Items) With {.Owner = Me}
        If Not dlg.ShowDialog() Then Exit Sub

        Dim title As String = dlg.UrlTitle
        ' A blank title falls back to the URL itself.
        If String.IsNullOrWhiteSpace(title) Then title = dlg.Url

        Dim added As Boolean = manager.AddUrlToLibrary(
                                                dlg.Url,
                                                title,
                                                dlg.DescriptionText,
                                                dlg.Tags,
                                                Nothing)

        ' The library is reloaded only when the manager reports the entry was added.
        If added Then LoadLibrary(True)
    End Sub

    Private Function GetWindowHandleSafe() As IntPtr
        Try
            ' The handle is zero until the window's native window exists; any failure also gives
            ' zero, so callers get a value instead of an exception.
            Return New WindowInteropHelper(Me).Handle
        Catch
            Return IntPtr.Zero
        End Try
    End Function

    ' Oddaje kontrolę do systemu Windows
    Private Sub PumpUi()
        Try
            ' A synchronous Invoke of an empty delegate at Background priority returns only after
            ' queued work of higher priority, such as input and rendering, has run. This lets the
            ' window repaint during long work on the UI thread. Any exception is ignored.
            Me.Dispatcher.Invoke(
            Sub()
            End Sub, DispatcherPriority.Background)
        Catch
        End Try
    End Sub

    Private Function ShouldShowLibraryItem(item As LibraryItem) As Boolean
        If item Is Nothing Then Return False
        ' Hidden entries are never shown; generator entries must also pass the license check.
        If Not item.IsVisible Then Return False

        If item.IsGenerator Then
            Return ShouldShowGeneratorItem(item)
        End If

        Return True
    End Function

    Private Function ShouldShowGeneratorItem(item As LibraryItem) As Boolean
        If item Is Nothing Then Return False
        If item.Generator Is Nothing Then Return False

        Dim featureKey As String = If(item.Generator.FeatureKey, String.Empty).Trim()

        ' A generator with a blank feature key is always hidden.
        If String.IsNullOrWhiteSpace(featureKey) Then
            Return False
        End If

        Return LicenseCacheManager.IsFeatureActive(featureKey)
    End Function

    Private Sub btnPrepareModel_Click(sender As Object, e As RoutedEventArgs) Handles btnPrepareModel.Click
        Try
            ' Only one preparation window is kept: if it is still visible it is restored and
            ' brought to the front instead of opening another.
            If prepareDialog IsNot Nothing Then
                Try
                    ' Any exception while checking the existing window is ignored, and a new
                    ' window is created instead.
                    If prepareDialog.IsVisible Then
                        prepareDialog.WindowState = WindowState.Normal
                        prepareDialog.Activate()
                        Exit Sub
                    End If
                Catch
                End Try
            End If

            prepareDialog = New LibraryPrepareDialog(invApp)
            ' The dialog has no owner and its own taskbar button, so it stands alone while this
            ' window is hidden. PrepareDialogClosed runs when it closes.
            prepareDialog.Owner = Nothing
            prepareDialog.ShowInTaskbar = True
            prepareDialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
            AddHandler prepareDialog.Closed, AddressOf PrepareDialogClosed
            Me.Hide()
            prepareDialog.Show()
        Catch ex As Exception
            MessageBox.Show("Nie udało się otworzyć przygotowania modelu:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
