' A WPF dialog shows an assembly tree with checkboxes and, on accept, returns each ticked node
' that has an occurrence name as an OccTarget in SelectedTargets, with DialogResult True. The
' constructor resolves a base directory from the root's file path, ticks the root, builds a
' child-to-parent dictionary and subscribes to every node's SelectionChanged.
' Node_SelectionChanged uses that dictionary to tick ancestors, clear descendants, and mirror the
' change onto leaf siblings that resolve to the same absolute file. A counter and a boolean keep
' these cascades from re-triggering the mirroring. Tree and keyboard handlers show a preview
' looked up by full path, then by file name, then as a placeholder.
Option Strict On
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.IO

Public Class AssemblyRenameSelectionDialog
    Implements System.ComponentModel.INotifyPropertyChanged

    ' Proprietà dei dati
    Private _rootNodes As ObservableCollection(Of AssemblyTreeNode)
    ''' <summary>
    ''' While True, sibling mirroring is in progress, and Node_SelectionChanged returns at once so
    ''' mirrored changes do not cascade again.
    ''' </summary>
    Private _bulkSelection As Boolean = False

    ' Contatore per sopprimere il sibling-mirror durante la propagazione della selezione
    Private _suppressSiblingMirror As Integer = 0
    ' Mappa Parent per il mirror dei figli
    Private ReadOnly parentMap As New Dictionary(Of AssemblyTreeNode, AssemblyTreeNode)()
    ''' <summary>
    ''' Base directory for NormalizeToAbsolute when a node path is relative.
    ''' </summary>
    Private ReadOnly rootDir As String
    Public ReadOnly Property SelectedTargets As New List(Of OccTarget)
    ''' <summary>
    ''' Keys may be full paths or bare file names, as GetThumbnailFromDict tries both.
    ''' </summary>
    Private ReadOnly _thumbs As Dictionary(Of String, Byte())


    Public Property RootNodes As ObservableCollection(Of AssemblyTreeNode)
        Get
            Return _rootNodes
        End Get
        Set(value As ObservableCollection(Of AssemblyTreeNode))
            _rootNodes = value
            RaisePropertyChanged("RootNodes")
        End Set
    End Property

    ' Costruttore
    Public Sub New(treeRoot As AssemblyTreeNode, thumbnailsDict As Dictionary(Of String, Byte()))
        InitializeComponent()
        ' Bindings such as RootNodes resolve against the dialog itself.
        Me.DataContext = Me

        _thumbs = thumbnailsDict

        ' capire la cartella del master assembly e salvarla in rootDir
        Dim masterPath As String = treeRoot?.FilePath

        ' Example: a relative "sub\Main.iam" is made absolute against the current directory and
        ' its folder is kept, and an empty path falls back to the current directory itself.
        If Not String.IsNullOrEmpty(masterPath) Then
            If Path.IsPathRooted(masterPath) Then
                rootDir = Path.GetDirectoryName(masterPath)
            Else
                rootDir = Path.GetDirectoryName(Path.GetFullPath(masterPath))
            End If
        Else
            rootDir = Directory.GetCurrentDirectory()
        End If

        ' Set before handlers are attached, so this tick starts no cascade.
        treeRoot.IsSelected = True
        Me.RootNodes = New ObservableCollection(Of AssemblyTreeNode) From {treeRoot}

        ' Costruisci mappa parent per mirror dei figli
        BuildParentMap(treeRoot, Nothing)

        ' Aggancia la logica mantenendo le flag di soppressione
        AttachSelectionHandlers(Me.RootNodes)
    End Sub

    ' Gestione dei click sui pulsanti

    ' Accetta la selezione delle parti
    Private Sub BtnAccept_Click(sender As Object, e As RoutedEventArgs)
        ' Cleared first so that accepting again does not add duplicates.
        SelectedTargets.Clear()
        For Each n In RootNodes
            CollectSelectedTargets(n, SelectedTargets)
        Next
        Me.DialogResult = True
        Me.Close()
    End Sub

    ' Annulla la selezione delle parti
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    ' Raccoglie i target selezionati
    Private Sub CollectSelectedTargets(node As AssemblyTreeNode, acc As List(Of OccTarget))
        If node Is Nothing Then Return
        ' A ticked node with an empty OccName adds nothing, but its subtree is still walked.
        If node.IsSelected AndAlso Not String.IsNullOrEmpty(node.OccName) Then
            acc.Add(New OccTarget() With {
                .OccName = node.OccName,
                .ParentPath = node.ParentFilePath,
                .Level = node.Level,
                .FilePath = node.FilePath
            })
        End If
        For Each ch In node.Children
            CollectSelectedTargets(ch, acc)
        Next
    End Sub


    ' Raccoglie i percorsi selezionati
    Private Sub CollectSelectedPaths(node As AssemblyTreeNode, acc As HashSet(Of String))
        If node Is Nothing Then Return
        ' The HashSet collapses nodes that resolve to the same absolute path into one entry.
        If node.IsSelected AndAlso Not String.IsNullOrEmpty(node.FilePath) Then
            acc.Add(NormalizeToAbsolute(node.FilePath))
        End If
        For Each ch In node.Children
            CollectSelectedPaths(ch, acc)
        Next
    End Sub

    ' Normalizza il percorso in percorso assoluto
    Private Function NormalizeToAbsolute(p As String) As String
        ' Any exception from the Path calls returns the input unchanged, so comparisons then use
        ' the raw string.
        Try
            If String.IsNullOrWhiteSpace(p) Then Return p
            If Path.IsPathRooted(p) Then
                Return Path.GetFullPath(p)
            End If
            ' Example: with rootDir "D:\Proj", "Parts\A.ipt" becomes "D:\Proj\Parts\A.ipt" and
            ' "..\B.ipt" becomes "D:\B.ipt".
            Dim combined As String = Path.Combine(rootDir, p)
            Return Path.GetFullPath(combined)
        Catch
            Return p
        End Try
    End Function

    ' Costruisce la mappa dei genitori
    Private Sub BuildParentMap(node As AssemblyTreeNode, parent As AssemblyTreeNode)
        If node Is Nothing Then Return
        ' The root maps to Nothing, and a node met twice keeps the last parent seen.
        If Not parentMap.ContainsKey(node) Then
            parentMap.Add(node, parent)
        Else
            parentMap(node) = parent
        End If
        For Each ch In node.Children
            BuildParentMap(ch, node)
        Next
    End Sub

    ' Aggancia gli handler di selezione
    Private Sub AttachSelectionHandlers(nodes As ObservableCollection(Of AssemblyTreeNode))
        ' Aggancia SelectionChanged a tutti i nodi
        For Each node In nodes
            AddHandler node.SelectionChanged, AddressOf Node_SelectionChanged
            ' Children are copied into a new collection only to fit the parameter type; each call
            ' subscribes again, so running this twice would double the handlers.
            AttachSelectionHandlers(New ObservableCollection(Of AssemblyTreeNode)(node.Children))
        Next
    End Sub

    ' Gestisce il cambio di selezione
    Private Sub Node_SelectionChanged(changedNode As AssemblyTreeNode)
        If changedNode Is Nothing OrElse _bulkSelection Then Return

        ' Risali gli antenati dal nodo cliccato fino alla radice e seleziona ciascuno
        If changedNode.IsSelected Then
            Dim pp As AssemblyTreeNode = Nothing
            ' The root's parent is Nothing, so ticking the root climbs nothing.
            If parentMap.TryGetValue(changedNode, pp) Then
                ' Mentre edit: evita mirror sibling verso antenati; raggruppa callback
                _suppressSiblingMirror += 1
                Try
                    While pp IsNot Nothing
                        ' Each ancestor ticked here raises its own SelectionChanged, which
                        ' re-enters this method and stops before mirroring because the counter is
                        ' above zero.
                        If Not pp.IsSelected Then pp.IsSelected = True
                        ' pp is both key and out argument, so each pass moves one level up, and
                        ' the root's Nothing parent ends the loop.
                        If Not parentMap.TryGetValue(pp, pp) Then Exit While
                    End While
                Finally
                    _suppressSiblingMirror -= 1
                End Try
            End If
        Else
            ' Deseleziona in cascata tutti i figli (senza toccare gli antenati)
            _suppressSiblingMirror += 1
            Try
                ' Unticking clears the whole subtree but leaves ancestors ticked.
                UnselectAllChildren(changedNode)
            Finally
                _suppressSiblingMirror -= 1
            End Try
        End If

        ' Only the change the user made reaches sibling mirroring; changes raised by the cascades
        ' above stop here.
        If _suppressSiblingMirror > 0 Then Return


        Dim parent As AssemblyTreeNode = Nothing
        ' The root has no parent and therefore no siblings to mirror.
        If Not parentMap.TryGetValue(changedNode, parent) OrElse parent Is Nothing Then Exit Sub

        Dim pfull As String = NormalizeToAbsolute(changedNode.FilePath)
        If String.IsNullOrWhiteSpace(pfull) Then Return

        Try
            _bulkSelection = True
            For Each sibling In parent.Children
                If ReferenceEquals(sibling, changedNode) Then Continue For
                ' Only leaves are mirrored, for example two occurrences of the same part file
                ' under one parent: ticking one ticks the other.
                If Not IsLeaf(sibling) Then Continue For
                ' Paths are compared case-insensitively after both are made absolute.
                If String.Equals(NormalizeToAbsolute(sibling.FilePath), pfull, StringComparison.OrdinalIgnoreCase) Then
                    sibling.IsSelected = changedNode.IsSelected
                End If
            Next
        Finally
            _bulkSelection = False
        End Try

    End Sub

    ' Verifica se il nodo è una foglia
    Private Shared Function IsLeaf(n As AssemblyTreeNode) As Boolean
        Return n IsNot Nothing AndAlso (n.Children Is Nothing OrElse n.Children.Count = 0)
    End Function

    ' Deseleziona tutti i figli
    Private Sub UnselectAllChildren(node As AssemblyTreeNode)
        ' Each child unticked here raises SelectionChanged, which clears that child's own subtree
        ' too and then skips mirroring because the counter is raised.
        For Each child In node.Children
            If child.IsSelected Then child.IsSelected = False
            UnselectAllChildren(child)
        Next
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub TreeViewFiles_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim tv = CType(sender, TreeView)
        Dim node = TryCast(tv.SelectedItem, AssemblyTreeNode)

        If node Is Nothing Then
            imgPreview.Source = Nothing          ' svuota
            Exit Sub
        End If

        ' The preview follows the highlighted tree item, which is separate from its checkbox
        ' state.
        imgPreview.Source = GetThumbnailFromDict(node.FilePath)
    End Sub

    Private Function GetThumbnailFromDict(path As String) As BitmapImage
        If _thumbs Is Nothing Then Return Nothing

        Dim img As Byte() = Nothing
        ' 1) prova con il path completo
        If _thumbs.TryGetValue(path, img) AndAlso img IsNot Nothing AndAlso img.Length > 0 Then
            Return BytesToBitmapImage(img)
        End If

        ' 2) fallback: prova solo il nome file
        Dim fileName As String = System.IO.Path.GetFileName(path)
        If _thumbs.TryGetValue(fileName, img) AndAlso img IsNot Nothing AndAlso img.Length > 0 Then
            Return BytesToBitmapImage(img)
        End If

        ' 3) ultimo fallback: placeholder
        Dim placeholder() As Byte = New ThumbnailGenerator(Nothing).GetPlaceholderImageBytes()
        Return BytesToBitmapImage(placeholder)
    End Function

    Private Shared Function BytesToBitmapImage(bytes As Byte()) As BitmapImage
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Dim bi As New BitmapImage()
        Using ms As New MemoryStream(bytes)
            bi.BeginInit()
            ' OnLoad decodes all bytes during EndInit, so the stream can be disposed at the end of
            ' Using without losing the image.
            bi.CacheOption = BitmapCacheOption.OnLoad
            bi.StreamSource = ms
            bi.EndInit()
        End Using
        ' Freezing makes the bitmap immutable and usable from any thread.
        bi.Freeze()
        Return bi
    End Function

    ' ---- spacebar behaviour -------------------
    Private Sub TreeViewFiles_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Dim tv = TryCast(sender, System.Windows.Controls.TreeView)
        If tv Is Nothing Then Exit Sub          ' ← niente casting “fragile”
        Dim node = TryCast(tv.SelectedItem, AssemblyTreeNode)
        If node Is Nothing Then Exit Sub

        Select Case e.Key
            Case System.Windows.Input.Key.Space
                ' Space toggles the highlighted node's checkbox, and marking it handled keeps the
                ' TreeView from also acting on the key.
                node.IsSelected = Not node.IsSelected
                e.Handled = True
        End Select
    End Sub

    Private Sub TreeViewFiles_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Arrow navigation changes the highlighted item, so the preview is refreshed to match.
        If e.Key = System.Windows.Input.Key.Up OrElse e.Key = System.Windows.Input.Key.Down Then
            Dim tv As TreeView = TryCast(sender, System.Windows.Controls.TreeView)
            Dim node As AssemblyTreeNode = TryCast(tv?.SelectedItem, AssemblyTreeNode)
            If node IsNot Nothing Then
                imgPreview.Source = GetThumbnailFromDict(node.FilePath)
            End If
        End If
    End Sub

    Private Sub CheckBox_Click(sender As Object, e As RoutedEventArgs)
        ' Focus goes back to the tree so Space and the arrows keep acting on it after a checkbox
        ' click.
        TreeViewFiles.Focus()
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        If Me.TreeViewFiles Is Nothing Then Return

        ' The container for the first item is looked up only after rendering, and it stays Nothing
        ' if it has not been generated, in which case nothing is highlighted.
        Dim selItem As System.Windows.Controls.TreeViewItem =
            TryCast(Me.TreeViewFiles.ItemContainerGenerator.
         ContainerFromItem(Me.TreeViewFiles.Items(0)), TreeViewItem)

        If selItem IsNot Nothing Then
            selItem.IsSelected = True
            selItem.Focus()
        End If
    End Sub

End Class
