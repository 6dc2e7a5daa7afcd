' Backs a window that browses a component library stored as a zip archive and sends the chosen
' item to Inventor. LoadLibrary reads the item list through LibraryRepository, copies preview
' images to temporary files and rebuilds the tree, which the search box and the filter view
' rebuild again. The insert button sends each item type to its own handler. Pending-insert fields
' are set before Inventor's place-component command runs, and OnTerminateCommand acts on them when
' that command ends. Preview copies are deleted when the window closes.
Imports System.Windows.Media.Animation
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.IO
Imports System.Windows.Input
Imports System.Threading
Imports WinForms = System.Windows.Forms
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports Forms = System.Windows.Forms

Partial Public Class ROBO_LIBRARY_Browser
    Inherits Window

    ''' <summary>
    ''' State for a standard insert. When standardPendingMode is non-empty, OnTerminateCommand runs
    ''' HandleAfterStandardPlace and ignores pendingMode entirely.
    ''' </summary>
    Private standardPendingMode As String = Nothing
    Private standardPendingPlacePath As String = Nothing
    Private standardPendingExistingOccNames As HashSet(Of String) = Nothing
    Private standardPendingExtractedFiles As List(Of String) = New List(Of String)()

    ''' <summary>
    ''' Conflict decisions keyed by a string, so keys differing only by letter case share one
    ''' decision.
    ''' </summary>
    Private standardInsertConflictDecisions As Dictionary(Of String, InsertConflictDecision) =
    New Dictionary(Of String, InsertConflictDecision)(StringComparer.OrdinalIgnoreCase)

    '========================================================
    ' ŚLEDZENIE PLIKÓW TYMCZASOWYCH DO CZYSZCZENIA
    '========================================================

    Private tempArtifacts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    '========================================================
    ' STAN INSERT
    '========================================================

    Private pendingMode As String = Nothing

    ' IPT
    Private pendingIptPath As String = Nothing

    ' IAM
    Private pendingRootIamPath As String = Nothing
    ''' <summary>
    ''' Custom-insert state. OnTerminateCommand reads pendingMode ("ipt" or "iam", case-insensitive)
    ''' to choose the after-place handler, then calls ClearPendingCustomInsert.
    ''' </summary>
    Private pendingIptExistingNames As HashSet(Of String) = Nothing
    Private pendingSkipFirstCopy As Boolean = False
    Private pendingIamExistingRootNames As HashSet(Of String) = Nothing

    Private placeActive As Boolean = False

    Private invApp As Inventor.Application
    Private manager As LibraryManager
    Private libraryItems As New ObservableCollection(Of LibraryItem)

    ''' <summary>
    ''' WithEvents binds userInputEvents_OnTerminateCommand as soon as the constructor assigns this
    ''' field.
    ''' </summary>
    Private WithEvents userInputEvents As Inventor.UserInputEvents

    Private isTileView As Boolean = False
    Private currentSelectedItem As LibraryItem
    Private spinnerMgr As New SpinnerManager()

    ''' <summary>
    ''' Starts at DateTime.MinValue, a time that is always in the past.
    ''' </summary>
    Private adminUnlockedUntil As DateTime = DateTime.MinValue

    '========================================================
    ' KONSTRUKTOR

    Public Sub New(ByVal app As Inventor.Application, ByVal logDir As String)
        InitializeComponent()

        invApp = app
        ' The manager is built from the Inventor application, so invApp must be set first.
        manager = New LibraryManager(invApp)
        userInputEvents = invApp.CommandManager.UserInputEvents
        ' Bindings in the window's XAML resolve against this instance, including its Items
        ' property.
        Me.DataContext = Me
        LoadLibrary(True)

        ' After LoadLibrary fills Items, the tree is rebuilt from the full list and every
        ' generated node is collapsed.
        treeLibrary.ItemsSource = BuildTree(Items)
        CollapseAll(treeLibrary)

    End Sub

    ''' <summary>
    ''' Returns True once the file is gone, including when it never existed, and False when every
    ''' attempt fails. Exceptions are swallowed, with a pause between attempts. With the defaults it
    ''' makes up to three tries and sleeps 120 ms after each of the first two failures. An attempts
    ''' value of 0 or less is raised to one try.
    ''' </summary>
    Private Function TryDeleteFileWithRetries(ByVal path As String,
                                              Optional ByVal attempts As Integer = 3,
                                              Optional ByVal delayMs As Integer = 120) As Boolean
        Dim maxAttempts As Integer = Math.Max(1, attempts)

        For attempt As Integer = 1 To maxAttempts
            Try
                If File.Exists(path) Then
                    Try
                        ' Clears read-only and similar attributes that would block Delete; if this
                        ' fails, the delete is still attempted.
                        File.SetAttributes(path, FileAttributes.Normal)
                    Catch
                    End Try

                    File.Delete(path)
                    ' A delete that throws nothing but leaves the file in place moves straight to
                    ' the next attempt without sleeping.
                    If Not File.Exists(path) Then Return True
                Else
                    Return True
                End If
            Catch
                If attempt < attempts Then Thread.Sleep(delayMs)
            End Try
        Next

        Return False
    End Function

    ''' <summary>
    ''' Raises Inventor's main window to the top of the z-order without activating, moving, resizing
    ''' or minimizing it. Any failure is swallowed.
    ''' </summary>
    Private Sub BringInventorToFront_NoMinimize()
        Try
            Dim h As IntPtr = CType(invApp.MainFrameHWND, IntPtr)
            If h = IntPtr.Zero Then Exit Sub

            ' 0x0003 = SWP_NOMOVE | SWP_NOSIZE
            ' 0x0010 = SWP_NOACTIVATE
            ' 0x0040 = SWP_SHOWWINDOW
            Const FLAGS As UInteger = &H3UI Or &H10UI Or &H40UI

            ' Making the window topmost and then removing that state leaves it above other normal
            ' windows without pinning it there.
            SetWindowPos(h, HWND_TOPMOST, 0, 0, 0, 0, FLAGS)
            SetWindowPos(h, HWND_NOTOPMOST, 0, 0, 0, 0, FLAGS)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Exposes the backing collection directly, so changes made by LoadLibrary show in bound
    ''' controls.
    ''' </summary>
    Public ReadOnly Property Items As ObservableCollection(Of LibraryItem)
        Get
            Return libraryItems
        End Get
    End Property


    ''' <summary>
    ''' Rebuilds the tree once the window has rendered, assigning the root nodes from BuildTree as
    ''' the source.
    ''' </summary>
    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)
        Dim roots = BuildTree(Items)      ' kolekcja, w której Children mają załadowane ikony
        treeLibrary.ItemsSource = roots   ' przypisaj KORZENIE
    End Sub

    Private Sub treeLibrary_SelectedItemChanged(
    sender As Object,
    e As RoutedPropertyChangedEventArgs(Of Object)
)
        ' Selecting a node that is not a LibraryItem sets the remembered selection to Nothing.
        currentSelectedItem = TryCast(e.NewValue, LibraryItem)
    End Sub


    ''' <summary>
    ''' Clears the list and leaves it empty when the archive file is missing. Otherwise it reads
    ''' every item, keeps those ShouldShowLibraryItem accepts, and copies each preview entry out of
    ''' the archive. Items whose preview entry is missing keep their archive-relative PreviewPath.
    ''' The tree is rebuilt at the end and collapsed only when collapse is True.
    ''' </summary>
    Private Sub LoadLibrary(Optional collapse As Boolean = False)
        libraryItems.Clear()
        If Not File.Exists(manager.LIBRARY_PATH) Then Exit Sub

        Dim allItems As List(Of LibraryItem) = LibraryRepository.ReadItems(manager.LIBRARY_PATH)

        Using archive As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
            For Each item In allItems.Where(Function(i) ShouldShowLibraryItem(i))
                If Not String.IsNullOrEmpty(item.PreviewPath) Then
                    Dim entry = archive.GetEntry(item.PreviewPath)
                    If entry IsNot Nothing Then
                        ' A GUID prefix keeps file names unique, even for items with the same
                        ' preview name or across reloads. For example, "img/a.png" becomes
                        ' "<guid>_a.png" in the temp folder.
                        Dim uniqueName As String =
                        $"{System.Guid.NewGuid()}_{System.IO.Path.GetFileName(item.PreviewPath)}"
                        Dim tempPath As String =
                        System.IO.Path.Combine(System.IO.Path.GetTempPath(), uniqueName)
                        entry.ExtractToFile(tempPath, True)
                        ' From here on, PreviewPath holds the temp copy in memory only; OnClosing
                        ' deletes these copies.
                        item.PreviewPath = tempPath
                    End If
                End If
                libraryItems.Add(item)
            Next
        End Using


        ' Refreshing the default view makes controls bound to the collection re-read it.
        Dim view = CollectionViewSource.GetDefaultView(libraryItems)
        If view IsNot Nothing Then view.Refresh()

        Try
            If treeLibrary IsNot Nothing Then
                ' Clearing the source first makes the tree discard its old item containers before
                ' the new roots are bound.
                treeLibrary.ItemsSource = Nothing
                treeLibrary.ItemsSource = BuildTree(Items)
                If collapse Then
                    CollapseAll(treeLibrary)
                End If


            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The search text is trimmed and lowercased with invariant rules. An item matches when its
    ''' Name, Description or any tag contains that text. For example, " Bolt " becomes "bolt" and
    ''' matches the name "BOLT M8". Empty text shows all items.
    ''' </summary>
    Private Sub txtSearch_TextChanged(
    sender As Object,
    e As TextChangedEventArgs) Handles txtSearch.TextChanged

        Dim searchText As String = txtSearch.Text.Trim().ToLowerInvariant()
        Dim filtered As IEnumerable(Of LibraryItem)

        If String.IsNullOrWhiteSpace(searchText) Then
            filtered = Items
        Else
            filtered = Items.Where(
            Function(p)
                Return (p.Name IsNot Nothing AndAlso p.Name.ToLowerInvariant().Contains(searchText)) OrElse
                   (p.Description IsNot Nothing AndAlso p.Description.ToLowerInvariant().Contains(searchText)) OrElse
                   (p.Tags IsNot Nothing AndAlso p.Tags.Any(
                       Function(t) t IsNot Nothing AndAlso t.ToLowerInvariant().Contains(searchText)))
            End Function)
        End If

        ' Ustaw nowe źródło drzewa
        treeLibrary.ItemsSource = Nothing
        treeLibrary.ItemsSource = BuildTree(filtered)

        ' Po przebudowie – dopasuj stan
        Me.Dispatcher.BeginInvoke(Sub()
                                      If String.IsNullOrWhiteSpace(searchText) Then
                                          ' Puste wyszukiwanie: bez najdłuższej ścieżki, wszystko zwinięte
                                          CollapseAll(treeLibrary)
                                      End If

                                  End Sub)
    End Sub

    Private Sub SearchClear_Click(
    sender As Object,
    e As RoutedEventArgs
)
        ' Setting Text raises TextChanged, which rebuilds the full unfiltered tree.
        txtSearch.Text = String.Empty
        txtSearch.Focus()
    End Sub


    Private Sub LOGO_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles LOGO.MouseLeftButtonDown
        Process.Start("https://www.company.example")
    End Sub

    ' Wersja dla całego drzewa
    Private Sub ExpandAll(tv As TreeView)
        ' ContainerFromItem returns Nothing for items without a generated container, and the
        ' overload below skips those.
        For Each item In tv.Items
            Dim tvItem = TryCast(tv.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            ExpandAll(tvItem)
        Next
    End Sub

    ' Wersja dla pojedynczego items
    Private Sub ExpandAll(item As TreeViewItem)
        If item Is Nothing Then Exit Sub
        item.IsExpanded = True
        ' Forces layout so that children of the newly expanded node get containers before the
        ' recursion asks for them.
        item.UpdateLayout() ' Czasem pomaga, jeśli kontenery nie są od razu gotowe

        For Each sub_item In item.Items
            Dim sub_tvItem = TryCast(item.ItemContainerGenerator.ContainerFromItem(sub_item), TreeViewItem)
            ExpandAll(sub_tvItem)
        Next
    End Sub

    ' Zwijanie wszystkich węzłów
    Private Sub CollapseAll(tv As TreeView)
        ' Unlike ExpandAll, this does not force layout, so children of collapsed nodes that never
        ' had containers are skipped.
        For Each item In tv.Items
            Dim tvItem = TryCast(tv.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            CollapseAll(tvItem)
        Next
    End Sub

    Private Sub CollapseAll(item As TreeViewItem)
        If item Is Nothing Then Exit Sub
        item.IsExpanded = False
        For Each sub_item In item.Items
            Dim sub_tvItem = TryCast(item.ItemContainerGenerator.ContainerFromItem(sub_item), TreeViewItem)
            CollapseAll(sub_tvItem)
        Next
    End Sub

    Private Sub RebuildTreeFromCurrentFilter()
        ' FindResource throws when no resource named LibraryView exists. The filtered view is used
        ' only when that source has a filter set; otherwise the tree uses all Items.
        Dim view = TryCast(Me.FindResource("LibraryView"), CollectionViewSource)
        Dim filtered As IEnumerable(Of LibraryItem)

        If view IsNot Nothing AndAlso view.View IsNot Nothing AndAlso view.View.Filter IsNot Nothing Then
            filtered = view.View.Cast(Of Object)().OfType(Of LibraryItem)()
        Else
            filtered = Items
        End If

        treeLibrary.ItemsSource = Nothing
        treeLibrary.ItemsSource = BuildTree(filtered)

        ' Read now so the deferred callback sees the search state from the time of the rebuild.
        Dim hasSearch = Not String.IsNullOrWhiteSpace(txtSearch.Text)

        Me.Dispatcher.BeginInvoke(Sub()
                                      If Not hasSearch Then
                                          CollapseAll(treeLibrary)
                                      End If

                                  End Sub)
    End Sub


    ' Zwraca wszystkie zaznaczone węzły od danego węzła (miękka lista, nawet kilka na gałąź)
    Private Function GetAllSelected(root As AssemblyTreeNode) As List(Of AssemblyTreeNode)
        ' Pre-order walk: a selected parent comes before its selected descendants, and both are
        ' included.
        Dim selectedNodes As New List(Of AssemblyTreeNode)
        If root.IsSelected Then selectedNodes.Add(root)
        For Each child In root.Children
            selectedNodes.AddRange(GetAllSelected(child))
        Next
        Return selectedNodes
    End Function

    ''' <summary>
    ''' Collects only file names, without folders, of every descendant in pre-order. The starting
    ''' node is excluded and duplicates are kept.
    ''' </summary>
    Private Function GetAllDescendantPaths(node As AssemblyTreeNode) As List(Of String)
        Dim paths As New List(Of String)
        For Each child In node.Children
            paths.Add(System.IO.Path.GetFileName(child.FilePath))
            paths.AddRange(GetAllDescendantPaths(child))
        Next
        Return paths
    End Function

    Private Function FindNodeByFilePath(nodes As IEnumerable(Of AssemblyTreeNode),
                                    filePath As String) As AssemblyTreeNode
        ' Depth-first search comparing the full path without regard to case. It returns the first
        ' match in pre-order, or Nothing.
        For Each n In nodes
            If n.FilePath.Equals(filePath, StringComparison.OrdinalIgnoreCase) Then Return n
            Dim deeper = FindNodeByFilePath(n.Children, filePath)
            If deeper IsNot Nothing Then Return deeper
        Next
        Return Nothing
    End Function

    Private Function GetAllNodes(node As AssemblyTreeNode) As List(Of AssemblyTreeNode)
        ' The starting node is first in the list, followed by all descendants in pre-order.
        Dim list = New List(Of AssemblyTreeNode) From {node}
        For Each child In node.Children
            list.AddRange(GetAllNodes(child)) ' Rekurencja
        Next
        Return list
    End Function

    Private Sub btnModify_Click(
    sender As Object,
    e As RoutedEventArgs
) Handles btnModify.Click, btnDelete.Click, btnReplace.Click
        ' The modify, delete and replace buttons all open the same dialog after the admin check.
        ' The library is reloaded after the dialog closes whatever the outcome, without collapsing
        ' the tree.
        If Not EnsureAdminAccess() Then Exit Sub
        Dim win = New ModifyDialog(manager, invApp) With {
        .Owner = Me
    }

        win.ShowDialog()
        LoadLibrary() ' załaduj ponownie bibliotekę
    End Sub

    Private Sub btnInsert_Click(
    sender As Object,
    e As RoutedEventArgs
)

        ' Prefers the item remembered from SelectedItemChanged and falls back to the tree's
        ' current selection.
        Dim selected = If(currentSelectedItem, TryCast(treeLibrary.SelectedItem, LibraryItem))
        If selected Is Nothing Then
            MessageBox.Show(
            "Najpierw wybierz element biblioteki.",
            "LORBETOR LIBRARY",
            MessageBoxButton.OK,
            MessageBoxImage.Information
        )
            Return
        End If

        Try
            ' Type is compared in lowercase, and a missing Type becomes empty and falls to Case
            ' Else.
            Select Case If(selected.Type, String.Empty).ToLowerInvariant()
                Case "generator"
                    GeneratorHost.Run(invApp, manager.LIBRARY_PATH, selected, Me)
                Case "iam"
                    InsertAssembly(selected, True)
                Case "ipt"
                    InsertSinglePart(selected, True)
                Case "idw"
                    OpenDrawingFromLibrary(selected)
                Case "url"
                    OpenUrlFromLibrary(selected)
                Case Else
                    ' A .robogen file stored as a plain entry is refused here rather than handed
                    ' to the shell.
                    If String.Equals(Path.GetExtension(selected.ModelPath), ".robogen", StringComparison.OrdinalIgnoreCase) Then
                        MessageBox.Show(
                        "Ten plik .robogen został dodany jako zwykły plik, a nie jako generator." & vbCrLf &
                        "Usuń go z biblioteki i dodaj ponownie przez 'Dodaj do biblioteki' albo 'Dodaj generator'.",
                        "LORBETOR LIBRARY",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning)
                        Return
                    End If
                    ' Any other type is copied to a temp file and opened with the program the
                    ' system associates with its extension.
                    Dim filepath As String = ExtractFileFromLibrary(selected.ModelPath)
                    If Not String.IsNullOrEmpty(filepath) AndAlso System.IO.File.Exists(filepath) Then
                        ' otwórz plik w domyślnym programie systemowym
                        Process.Start(New ProcessStartInfo With {
                        .FileName = filepath,
                        .UseShellExecute = True
                    })
                    Else
                        MessageBox.Show("Nie udało się znaleźć pliku do otwarcia: " & selected.ModelPath,
                                    "LORBETOR LIBRARY",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Warning)
                    End If
            End Select
        Catch ex As Exception
            ' Exceptions from any branch, including the generator host, appear in one error box.
            MessageBox.Show(ex.Message, "Błąd wstawiania", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the model's target path and, when the item has a drawing, its path under the workspace
    ''' drawings folder. Paths differing only by case are added once.
    ''' </summary>
    Private Sub AddInsertTargetsForItem(ByVal targets As List(Of String),
                                    ByVal item As LibraryItem,
                                    ByVal workspace As String)
        If item Is Nothing Then Exit Sub

        AddDistinctTarget(targets, BuildInsertTargetPath(workspace, item))

        If Not String.IsNullOrWhiteSpace(item.DrawingPath) Then
            AddDistinctTarget(targets, IO.Path.Combine(workspace, RoboFolders.DrawingsName, item.DrawingPath))
        End If
        Return
    End Sub

    Private Sub AddDistinctTarget(ByVal targets As List(Of String),
                              ByVal path As String)
        ' Blank paths are ignored. The duplicate check scans the whole list, comparing without
        ' regard to case.
        If String.IsNullOrWhiteSpace(path) Then Return
        If Not targets.Any(Function(x) x.Equals(path, StringComparison.OrdinalIgnoreCase)) Then
            targets.Add(path)
        End If
    End Sub


    ''' <summary>
    ''' Copies the drawing entry into the active project's drawings folder under its
    ''' archive-relative path, overwriting any file already there. It then opens the drawing in
    ''' Inventor as a visible document.
    ''' </summary>
    Private Sub OpenDrawingFromLibrary(selected As LibraryItem)
        If selected Is Nothing OrElse String.IsNullOrEmpty(selected.ModelPath) Then Return
        Try
            Dim workspace = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
            Dim drwDir = System.IO.Path.Combine(workspace, RoboFolders.DrawingsName)
            System.IO.Directory.CreateDirectory(drwDir)

            Using archive As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
                Dim entry = archive.GetEntry(selected.ModelPath)
                If entry IsNot Nothing Then
                    ' GetFullPath resolves "..", so an entry such as "..\x.idw" lands outside
                    ' drwDir and the next check refuses it.
                    Dim dest = System.IO.Path.GetFullPath(System.IO.Path.Combine(drwDir, selected.ModelPath))
                    If Not IsPathInsideFolder(dest, drwDir) Then
                        MessageBox.Show("Nieprawidłowa ścieżka pliku rysunku w bibliotece.")
                        Return
                    End If
                    entry.ExtractToFile(dest, True)
                    ' Otwieramy rysunek
                    invApp.Documents.Open(dest, True)

                Else
                    MessageBox.Show("Nie znaleziono pliku rysunku w bibliotece.")
                End If
            End Using

        Catch ex As Exception
            MessageBox.Show("Błąd otwierania rysunku: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one trailing separator before the prefix test so that "C:\W\Drawings2\a.idw" does not
    ''' count as inside "C:\W\Drawings".
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal fullPath As String, ByVal folder As String) As Boolean
        Dim baseDir As String = System.IO.Path.GetFullPath(folder).TrimEnd(
            System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) &
            System.IO.Path.DirectorySeparatorChar
        Return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A link item is a JSON entry in the archive that is read into LibraryUrlResource. Its Url is
    ''' handed to the shell, and any error is reported in a message box.
    ''' </summary>
    Private Sub OpenUrlFromLibrary(selected As LibraryItem)
        If selected Is Nothing OrElse String.IsNullOrWhiteSpace(selected.ModelPath) Then Exit Sub

        Try
            Using archive As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
                Dim entry = archive.GetEntry(selected.ModelPath)
                If entry Is Nothing Then
                    MessageBox.Show(
                    "Nie znaleziono danych linku w bibliotece.",
                    "LORBETOR LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
                    Exit Sub
                End If

                Dim jsonText As String
                Using reader As New StreamReader(entry.Open())
                    jsonText = reader.ReadToEnd()
                End Using

                Dim resource = JsonConvert.DeserializeObject(Of LibraryUrlResource)(jsonText)
                If resource Is Nothing OrElse String.IsNullOrWhiteSpace(resource.Url) Then
                    MessageBox.Show(
                    "Link w bibliotece jest pusty lub uszkodzony.",
                    "LORBETOR LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
                    Exit Sub
                End If

                Process.Start(New ProcessStartInfo With {
                .FileName = resource.Url,
                .UseShellExecute = True
            })
            End Using
        Catch ex As Exception
            MessageBox.Show(
            "Nie udało się otworzyć linku:" & vbCrLf & ex.Message,
            "LORBETOR LIBRARY",
            MessageBoxButton.OK,
            MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Runs whenever any Inventor command ends, but acts only when the place-component command
    ''' ends. The window is shown again through its dispatcher if it is loaded but hidden. The
    ''' standard pending insert takes precedence; otherwise the custom handler matching pendingMode
    ''' runs and its state is cleared.
    ''' </summary>
    Private Sub userInputEvents_OnTerminateCommand(ByVal CommandName As String, ByVal Context As Inventor.NameValueMap) Handles userInputEvents.OnTerminateCommand
        If CommandName = "AssemblyPlaceComponentCmd" Then
            Me.Dispatcher.Invoke(Sub()
                                     If Me.IsLoaded Then
                                         If Me.IsVisible = False Then Me.Show()
                                     End If
                                 End Sub)

            If Not String.IsNullOrWhiteSpace(standardPendingMode) Then
                HandleAfterStandardPlace()
            ElseIf String.Equals(pendingMode, "ipt", StringComparison.OrdinalIgnoreCase) Then
                HandleAfterPlace_IPT()
                ClearPendingCustomInsert()
            ElseIf String.Equals(pendingMode, "iam", StringComparison.OrdinalIgnoreCase) Then
                HandleAfterPlace_IAM()
                ClearPendingCustomInsert()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the preview temp copies LoadLibrary made for the items currently listed. Files that
    ''' cannot be deleted are left in place.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        MyBase.OnClosing(e)
        For Each item In libraryItems
            If Not String.IsNullOrEmpty(item.PreviewPath) AndAlso System.IO.File.Exists(item.PreviewPath) Then
                Try
                    System.IO.File.Delete(item.PreviewPath)
                Catch
                    ' Można zignorować lub zalogować
                End Try
            End If
        Next
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub dgLibrary_CellEditEnding(
    ByVal sender As Object,
    ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs)

        ' The column is found by its header text, so only the "Opis" (description) and "Tagi"
        ' (tags) columns are saved; renaming those headers would stop the saving.
        Dim colHeader As String = (If(e.Column.Header?.ToString(), String.Empty))
        If colHeader <> "Opis" AndAlso colHeader <> "Tagi" Then Return

        ' Bierzemy wartość z kontrolki edycyjnej w komórce (TextBox)
        Dim textBox As TextBox = TryCast(e.EditingElement, TextBox)
        If textBox Is Nothing Then Return

        Dim modifiedItem As LibraryItem = TryCast(e.Row.Item, LibraryItem)
        If modifiedItem Is Nothing Then Return

        Try
            Dim propName As String = colHeader
            Dim propValue As String = If(textBox.Text, String.Empty)

            ' The update callback finds the stored item by ModelPath and changes nothing if it is
            ' missing. Tags are split on ";" with empty parts dropped and each part trimmed. For
            ' example, "bolt; M8;;steel " becomes "bolt", "M8", "steel".
            LibraryRepository.UpdateLibrary(manager.LIBRARY_PATH,
            Sub(ctx)
                Dim entry As LibraryItem = ctx.FindItem(modifiedItem.ModelPath)
                If entry Is Nothing Then Return

                Select Case propName
                    Case "Tagi"
                        Dim list As List(Of String) =
                        propValue.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).
                        Select(Function(s) s.Trim()).ToList()
                        entry.Tags = list
                    Case "Opis"
                        entry.Description = propValue
                End Select
            End Sub)
        Catch ex As Exception
            MessageBox.Show("Błąd zapisu JSON: " & ex.Message,
                        "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the path of a fresh GUID-prefixed temp copy of the entry. It returns Nothing for a
    ''' blank path or a missing entry.
    ''' </summary>
    Private Function ExtractFileFromLibrary(modelPath As String) As String
        If String.IsNullOrWhiteSpace(modelPath) Then Return Nothing

        Using archive As ZipArchive = ZipFile.Open(manager.LIBRARY_PATH, ZipArchiveMode.Read)
            Dim entry = archive.GetEntry(modelPath)
            If entry IsNot Nothing Then
                Dim tempFile As String = System.IO.Path.Combine(
                System.IO.Path.GetTempPath(),
                $"{System.Guid.NewGuid()}_{System.IO.Path.GetFileName(modelPath)}"
            )
                entry.ExtractToFile(tempFile, True)
                Return tempFile
            End If
        End Using
        Return Nothing
    End Function

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        If Not EnsureAdminAccess() Then Exit Sub

        ' The dialog starts in the active project's workspace folder; the empty filter lets any
        ' file be picked.
        Dim workspacePath = invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Dim selectDialog As New Microsoft.Win32.OpenFileDialog() With {
        .Filter = "",
        .Title = "Wybierz plik do dodania",
        .InitialDirectory = workspacePath
    }

        ' ShowDialog returns a nullable Boolean, and only True adds the picked file.
        If selectDialog.ShowDialog() Then
            AddLibraryEntry(selectDialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Each stored model path is added both whole and as a bare file name, so a lookup by either
    ''' form matches. For example, "parts/abc.ipt" adds "parts/abc.ipt" and "abc.ipt". The set stays
    ''' empty when the archive is missing or cannot be read.
    ''' </summary>
    Private Function GetExistingLibraryModelPaths() As HashSet(Of String)
        Dim existingPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Try
            If Not File.Exists(manager.LIBRARY_PATH) Then
                Return existingPaths
            End If

            Dim existingItems As List(Of LibraryItem) = LibraryRepository.ReadItems(manager.LIBRARY_PATH)

            For Each item In existingItems
                If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.ModelPath) Then Continue For

                existingPaths.Add(item.ModelPath)
                existingPaths.Add(Path.GetFileName(item.ModelPath))
            Next
        Catch
        End Try

        Return existingPaths
    End Function

End Class
