Imports System.ComponentModel

' Tree node representing each component in the assembly
Public Class AssemblyTreeNode
    Implements INotifyPropertyChanged

    Public Property FilePath As String
    Public Property BOMType As String
    Public Property DocumentType As Inventor.DocumentTypeEnum
    Public Property IsDerivedPart As Boolean
    Public Property DerivedPartPaths As New List(Of String)()
    Public Property HasDerivedParts As Boolean
    Public Property Children As New List(Of AssemblyTreeNode)()

    Public Property NewFileName As String
    Public Property HasDrawing As Boolean
    Public Property DrawingPath As String

    Public Property Level As Integer ' Depth in the assembly hierarchy
    Public Property ParentFilePath As String ' Path of the parent component
    Public Property StockNumber As String ' Stock number
    Public Property PartNumber As String ' Part number

    Public Property FileNameFull As String ' Full path the node was built from
    Public Property FileLocation As String ' Folder with a trailing backslash
    Public Property FinalName As String ' File name with extension

    ' Observable copy of Children for binding
    Public ReadOnly Property ObservableChildren As System.Collections.ObjectModel.ObservableCollection(Of AssemblyTreeNode)
        Get
            ' Builds a new snapshot on every read: items added to it never reach Children, and
            ' later changes to Children are not observed.
            Return New System.Collections.ObjectModel.ObservableCollection(Of AssemblyTreeNode)(Children)
        End Get
    End Property

    ' Full file name with extension derived from the path
    Public ReadOnly Property FileName As String
        Get
            ' Returns Nothing while FilePath is Nothing.
            Return System.IO.Path.GetFileName(FilePath)
        End Get
    End Property

    ' TreeView selection tracking
    Public Event SelectionChanged(node As AssemblyTreeNode)
    Private _isSelected As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Property IsSelected As Boolean
        Get
            Return Me._isSelected
        End Get
        Set(ByVal value As Boolean)
            ' Setting the same value raises neither event.
            If Me._isSelected = value Then Return
            Me._isSelected = value
            Me.OnPropertyChanged("IsSelected")
            ' Raised after PropertyChanged, and only on a real change.
            RaiseEvent SelectionChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' FilePath, BOMType, NewFileName and OccName are not set here; only the listed strings start
    ''' empty.
    ''' </summary>
    Public Sub New()
        HasDrawing = False
        DrawingPath = String.Empty
        ParentFilePath = String.Empty
        StockNumber = String.Empty
        PartNumber = String.Empty
    End Sub

#Region "New Properties for TreeView Selection Tracking"

    Public Property OccName As String = String.Empty
    Public Property PathFromRoot As List(Of String) = New List(Of String)()

    ' Path from the root joined with "/"
    Public ReadOnly Property LocalPathKey As String
        Get
            ' PathFromRoot is settable, so Nothing is handled like an empty list.
            If Me.PathFromRoot Is Nothing OrElse Me.PathFromRoot.Count = 0 Then Return String.Empty
            ' Example: {"Top", "Sub:1", "Bolt:2"} gives "Top/Sub:1/Bolt:2".
            Return String.Join("/", Me.PathFromRoot)
        End Get
    End Property

#End Region
End Class
