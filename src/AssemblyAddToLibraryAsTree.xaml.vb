' A dialog that shows a tree of AssemblyTreeNode items, lets the user tick nodes, and previews a
' thumbnail for the highlighted node. The constructor marks the root as ticked, exposes it through
' RootNodes for binding, and subscribes every node to Node_SelectionChanged. A tick change on any
' node goes through SyncSelection, which walks the whole tree from TreeRootGlobal so that every
' node with the same file path takes the same state. Highlight changes and arrow-key navigation
' load preview bytes from the thumbnail dictionary.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class AssemblyAddToLibraryAsTree
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Starting point for SyncSelection, so every walk covers the whole tree and not just the
    ''' changed node's branch.
    ''' </summary>
    Private Property TreeRootGlobal As AssemblyTreeNode
    Private _rootNodes As ObservableCollection(Of AssemblyTreeNode)
    Public Property RootNodes As ObservableCollection(Of AssemblyTreeNode)
        Get
            Return _rootNodes
        End Get
        Set(value As ObservableCollection(Of AssemblyTreeNode))
            _rootNodes = value
            RaisePropertyChanged("RootNodes")
        End Set
    End Property

    ''' <summary>
    ''' Thumbnail bytes keyed by full path or bare file name; it may be Nothing, and then
    ''' GetThumbnailFromDict returns no image.
    ''' </summary>
    Private _thumbs As Dictionary(Of String, Byte())

    Public Sub New(treeRoot As AssemblyTreeNode, thumbnailsDict As Dictionary(Of String, Byte()))
        InitializeComponent()
        DataContext = Me
        _thumbs = thumbnailsDict
        treeRoot.IsSelected = True
        TreeRootGlobal = treeRoot
        RootNodes = New ObservableCollection(Of AssemblyTreeNode) From {treeRoot}
        ' Handlers go only on nodes that exist at this point, recursing through Children.
        AttachSelectionHandlers(RootNodes)
    End Sub
    Private Sub BtnAccept_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim selectedNodes = GetSelectedNodes(RootNodes)
        Dim selectedPaths = selectedNodes.Select(Function(n) n.FilePath).ToList()
        DialogResult = True
        Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub
    ''' <summary>
    ''' Depth-first, parent before its children, and unticked parents are still descended into. For
    ''' example, a ticked root, an unticked child and a ticked grandchild yield [root, grandchild].
    ''' </summary>
    Private Function GetSelectedNodes(nodes As ObservableCollection(Of AssemblyTreeNode)) As List(Of AssemblyTreeNode)
        Dim selected As New List(Of AssemblyTreeNode)
        For Each node In nodes
            If node.IsSelected Then
                selected.Add(node)
            End If
            selected.AddRange(GetSelectedNodes(New ObservableCollection(Of AssemblyTreeNode)(node.Children)))
        Next
        Return selected
    End Function
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Private Sub AttachSelectionHandlers(nodes As ObservableCollection(Of AssemblyTreeNode))
        For Each node In nodes
            AddHandler node.SelectionChanged, AddressOf Node_SelectionChanged
            AttachSelectionHandlers(New ObservableCollection(Of AssemblyTreeNode)(node.Children))
        Next
    End Sub

    Private Sub Node_SelectionChanged(changedNode As AssemblyTreeNode)
        SyncSelection(TreeRootGlobal, changedNode.FilePath, changedNode.IsSelected)
    End Sub

    ''' <summary>
    ''' Paths compare case-insensitively, so "C:\Lib\A.dat" and "c:\lib\a.dat" are treated as one
    ''' file. The inequality check leaves nodes that already match untouched, so the walk sets only
    ''' nodes whose state differs.
    ''' </summary>
    Private Sub SyncSelection(node As AssemblyTreeNode, filePath As String, isChecked As Boolean)
        If node Is Nothing Then Exit Sub
        If node.FilePath.Equals(filePath, StringComparison.OrdinalIgnoreCase) Then
            If node.IsSelected <> isChecked Then
                node.IsSelected = isChecked
            End If
        End If
        For Each child In node.Children
            SyncSelection(child, filePath, isChecked)
        Next
    End Sub

    Private Sub TreeViewFiles_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim selectedNode = TryCast(DirectCast(sender, TreeView).SelectedItem, AssemblyTreeNode)
        If selectedNode Is Nothing Then
            imgPreview.Source = Nothing
            Exit Sub
        End If
        imgPreview.Source = GetThumbnailFromDict(selectedNode.FilePath)
    End Sub
    Private Sub TreeViewFiles_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim tv = TryCast(sender, TreeView)
        If tv Is Nothing Then Exit Sub
        Dim selectedNode = TryCast(tv.SelectedItem, AssemblyTreeNode)
        If selectedNode Is Nothing Then Exit Sub

        ' Space toggles the tick of the highlighted node; marking it handled keeps the TreeView
        ' from also processing the key.
        Select Case e.Key
            Case Key.Space
                selectedNode.IsSelected = Not selectedNode.IsSelected
                e.Handled = True
        End Select
    End Sub
    Private Sub TreeViewFiles_KeyUp(sender As Object, e As KeyEventArgs)
        ' Refreshes the preview after arrow navigation, in addition to the SelectedItemChanged
        ' handler.
        If e.Key = Key.Up OrElse e.Key = Key.Down Then
            Dim tv = TryCast(sender, TreeView)
            Dim selectedNode = TryCast(tv?.SelectedItem, AssemblyTreeNode)
            If selectedNode IsNot Nothing Then
                imgPreview.Source = GetThumbnailFromDict(selectedNode.FilePath)
            End If
        End If
    End Sub
    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        ' Returns keyboard focus to the tree after a checkbox click, so Space and the arrow keys
        ' keep acting on it.
        TreeViewFiles.Focus()
    End Sub
    ''' <summary>
    ''' Lookup order: full path, then file name only (for "C:\lib\a.dat" the second key is "a.dat"),
    ''' then a generated placeholder. Null or empty byte arrays count as misses.
    ''' </summary>
    Private Function GetThumbnailFromDict(path As String) As BitmapImage
        If _thumbs Is Nothing Then Return Nothing
        Dim thumbBytes As Byte() = Nothing
        ' Exact path match
        If _thumbs.TryGetValue(path, thumbBytes) AndAlso thumbBytes IsNot Nothing AndAlso thumbBytes.Length > 0 Then
            Return BytesToBitmapImage(thumbBytes)
        End If
        ' Filename fallback
        Dim nameOnly = System.IO.Path.GetFileName(path)
        If _thumbs.TryGetValue(nameOnly, thumbBytes) AndAlso thumbBytes IsNot Nothing AndAlso thumbBytes.Length > 0 Then
            Return BytesToBitmapImage(thumbBytes)
        End If
        ' Generic placeholder fallback
        Dim placeholderHelper = New ThumbnailGenerator(Nothing)
        Dim placeholderBytes = placeholderHelper.GetPlaceholderImageBytes()
        Return BytesToBitmapImage(placeholderBytes)
    End Function
    Private Shared Function BytesToBitmapImage(bytes As Byte()) As BitmapImage
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Dim bmp As New BitmapImage()
        Using ms As New MemoryStream(bytes)
            bmp.BeginInit()
            ' OnLoad decodes the image during EndInit, so the stream can be disposed when the
            ' Using block ends.
            bmp.CacheOption = BitmapCacheOption.OnLoad
            bmp.StreamSource = ms
            bmp.EndInit()
        End Using
        ' Freezing makes the bitmap immutable, so it can be shared across threads.
        bmp.Freeze()
        Return bmp
    End Function
    Private Sub Window_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        If TreeViewFiles Is Nothing OrElse TreeViewFiles.Items.Count = 0 Then Exit Sub
        ' Item containers exist only after rendering, which is why the first item is highlighted
        ' and focused here rather than in the constructor.
        Dim rootItem = TryCast(TreeViewFiles.ItemContainerGenerator.ContainerFromItem(TreeViewFiles.Items(0)), TreeViewItem)
        If rootItem IsNot Nothing Then
            rootItem.IsSelected = True
            rootItem.Focus()
        End If
    End Sub
End Class
