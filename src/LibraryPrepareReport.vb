' Plain data holders for a library preparation pass: a per-document report that collects counts,
' duplicate ids and a list of issues, plus two tickable row types for output parameters and
' parameter renames. The two row types raise PropertyChanged only when their flag actually
' changes, so views bound to them can follow the tick state.
Imports System.ComponentModel

Public Class LibraryPrepareReport
    Public Property IsAssembly As Boolean
    Public Property DocumentName As String
    Public Property FullFileName As String
    Public Property OccurrenceCount As Integer
    Public Property RoboIdCount As Integer
    Public Property DuplicateRoboIds As New List(Of String)()
    Public Property Issues As New List(Of LibraryPrepareIssue)()

    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Computed on every read rather than stored: true when any issue's Severity equals
            ' "ERROR" in any letter case, such as "error"; a null Severity never matches, and an
            ' empty list gives False.
            Return Issues.Any(Function(i) String.Equals(i.Severity, "ERROR", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
End Class
    Public Class RoboOutputParameterChoice
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Starts True, so every new row counts as included until it is cleared.
        ''' </summary>
        Private _isIncluded As Boolean = True

        Public Property Name As String
        Public Property Expression As String
        Public Property Role As String
        Public Property Note As String

        Public Property IsIncluded As Boolean
            Get
                Return _isIncluded
            End Get
            Set(value As Boolean)
                ' Setting the same value again raises no event.
                If _isIncluded <> value Then
                    _isIncluded = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsIncluded)))
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged
    End Class

    Public Class LibraryPrepareRenameParameterChoice
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Starts True, so every rename row is selected until it is cleared.
        ''' </summary>
        Private _isSelected As Boolean = True

        Public Property OldName As String
        Public Property NewName As String
        Public Property Expression As String
        Public Property Source As String
        Public Property UsedInfo As String

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                ' Setting the same value again raises no event.
                If _isSelected <> value Then
                    _isSelected = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelected)))
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged
    End Class

Public Class LibraryPrepareIssue
    Public Property Severity As String
    Public Property OccurrencePath As String
    Public Property Message As String
End Class
