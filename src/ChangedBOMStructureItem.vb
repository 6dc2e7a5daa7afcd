' Holds one file's path, its file name, an old and a new BOM structure string, and a selection
' flag, for display in a bound list. Each property setter raises PropertyChanged only when the
' value actually differs. Changing IsSelected also calls OnChangeSelected on the ROBOCLEANER
' window passed in, after the event fires. The constructors write fields directly, so building an
' item raises no events.
Imports System.ComponentModel

Public Class ChangedBOMStructureItem
    Implements INotifyPropertyChanged

    Private _fileName As String
    Private _isSelected As Boolean
    Private _fullFilePath As String
    Private _newBOMStructure As String
    Private _oldBOMStructure As String
    ''' <summary>
    ''' Set once by the constructor and used only by IsSelected to report selection changes to the
    ''' window.
    ''' </summary>
    ReadOnly _window As ROBOCLEANER

    ''' <summary>
    ''' Auto-property: unlike the others it raises no PropertyChanged, so bound views won't see
    ''' later changes to it.
    ''' </summary>
    Public Property ItemNumber As Integer

    Public Sub New(filePath As String, newBOMStructure As String, window As ROBOCLEANER)
        ' The name is taken from the path, e.g. "dir\part.txt" gives "part.txt"; setting
        ' FullFilePath later does not update it.
        _fileName = System.IO.Path.GetFileName(filePath)
        _fullFilePath = filePath
        _isSelected = False
        _newBOMStructure = newBOMStructure
        _window = window
    End Sub

    Public Sub New(filePath As String, oldBOMStructure As String, newBOMStructure As String, window As ROBOCLEANER)
        ' Chains to the first constructor, so OldBOMStructure stays Nothing when that overload is
        ' used.
        Me.New(filePath, newBOMStructure, window)
        _oldBOMStructure = oldBOMStructure
    End Sub

    Public Property NewBOMStructure As String
        Get
            Return _newBOMStructure
        End Get
        Set(value As String)
            ' VB string <> treats Nothing and "" as equal, so changing one to the other raises no
            ' event.
            If _newBOMStructure <> value Then
                _newBOMStructure = value
                OnPropertyChanged("NewBOMStructure")
            End If
        End Set
    End Property

    Public Property OldBOMStructure As String
        Get
            Return _oldBOMStructure
        End Get
        Set(value As String)
            If _oldBOMStructure <> value Then
                _oldBOMStructure = value
                OnPropertyChanged("OldBOMStructure")
            End If
        End Set
    End Property


    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Set(value As String)
            If _fileName <> value Then
                _fileName = value
                OnPropertyChanged("FileName")
            End If
        End Set
    End Property

    Public Property FullFilePath As String
        Get
            Return _fullFilePath
        End Get
        Set(value As String)
            If _fullFilePath <> value Then
                _fullFilePath = value
                OnPropertyChanged("FullFilePath")
            End If
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If _isSelected <> value Then
                _isSelected = value
                OnPropertyChanged("IsSelected")
                ' Runs after PropertyChanged, so the window already sees the new value.
                _window.OnChangeSelected()
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' If no handler is attached, RaiseEvent does nothing.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
