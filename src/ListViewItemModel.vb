Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Each setter raises PropertyChanged only when the value really changes. Changing IsSelected also
''' rewrites StockNumber and notifies the owning window.
''' </summary>
Public Class ListViewItemModel
    Implements INotifyPropertyChanged

    Private _fileName As String
    Private _isSelected As Boolean
    ' Dodatkowe pola: pełna ścieżka do pliku oraz numer itemu
    Private _fullFilePath As String
    Private _itemNumber As Integer

    ' Referencja do okna nadrzędnego - pozwala wywołać OnIsSelectedChanged()
    Private ReadOnly _window As TeldenexWindow

    ''' <summary>
    ''' These are plain auto-properties, so setting them raises no PropertyChanged, not even for the
    ''' derived AdditionalFileName.
    ''' </summary>
    Public Property IsOpened As Boolean
    Public Property AdditionalFilePath As String

    ' Konstruktor – przyjmujemy także referencję do okna
    Public Sub New(filePath As String, stockNumber As String, partNumber As String, window As TeldenexWindow)
        ' FileName is only the name part of the path. The constructor assigns fields directly, so
        ' it raises no PropertyChanged.
        _fileName = Path.GetFileName(filePath)
        _stockNumber = stockNumber
        _partNumber = partNumber
        _fullFilePath = filePath
        _isSelected = False
        _window = window
    End Sub

    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            ' VB string inequality treats Nothing and an empty string as equal, so switching
            ' between them raises no notification.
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

    Private _stockNumber As String
    Public Property StockNumber As String
        Get
            Return _stockNumber
        End Get
        Set(value As String)
            If _stockNumber <> value Then
                _stockNumber = value
                OnPropertyChanged("StockNumber")
            End If
        End Set
    End Property

    Private _partNumber As String
    Public Property PartNumber As String
        Get
            Return _partNumber
        End Get
        Set(value As String)
            If _partNumber <> value Then
                _partNumber = value
                OnPropertyChanged("PartNumber")
            End If
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(ByVal value As Boolean)
            ' For Booleans, Xor is true only when the two values differ, so it works as an
            ' inequality test.
            If _isSelected Xor value Then
                _isSelected = value
                OnPropertyChanged("IsSelected")

                ' The marker goes through the StockNumber setter, which raises its own
                ' notification. Selecting writes "Z" and deselecting writes three spaces.
                If _isSelected Then
                    StockNumber = "Z"
                Else
                    StockNumber = "   "
                End If
                ' Called last, so the window sees both the new selection and the new StockNumber.
                _window.OnIsSelectedChanged()
            End If
        End Set
    End Property

    Public Property ItemNumber As Integer
        Get
            Return _itemNumber
        End Get
        Set(ByVal value As Integer)
            If _itemNumber <> value Then
                _itemNumber = value
                OnPropertyChanged("ItemNumber")
            End If
        End Set
    End Property

    Public ReadOnly Property FileExtensionPriority As Integer
        Get
            ' The extension is lowercased, so "Part.IPT" gives 2. A name with no extension, or any
            ' other extension, gives 99.
            Dim ext = Path.GetExtension(FileName).ToLowerInvariant()
            Select Case ext
                Case ".iam" : Return 1
                Case ".ipt" : Return 2
                Case ".idw", ".dwg" : Return 3
                Case Else : Return 99
            End Select
        End Get
    End Property

    Public ReadOnly Property AdditionalFileName As String
        Get
            ' Returns an empty string until AdditionalFilePath is set.
            Return If(String.IsNullOrEmpty(AdditionalFilePath), String.Empty, Path.GetFileName(AdditionalFilePath))
        End Get
    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' The event is raised synchronously on the thread that called the setter.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
