' Holds one row per file conflict, and a modal dialog in which the user picks, for each row,
' whether to keep the existing file or overwrite it from the library. The dialog first corrects
' each row's SelectedAction so that it is one of that row's AvailableActions. It then binds itself
' as the DataContext. The bulk buttons rewrite every row. OK and Cancel only set DialogResult, so
' the chosen actions stay on the row objects that Items holds.
Imports System.Collections.ObjectModel
Imports System.Windows

Public Class InsertConflictResolutionRow
    Public Const ACTION_USE_EXISTING As String = "Użyj istniejącego"
    Public Const ACTION_OVERWRITE As String = "Nadpisz z biblioteki"

    Public Property FileName As String
    Public Property Source As String
    Public Property ExistingPath As String
    ''' <summary>
    ''' Starts as an empty list, but it can be set to Nothing, so both display properties guard
    ''' against that.
    ''' </summary>
    Public Property ExistingPaths As New List(Of String)()
    Public Property UseExistingPath As String
    Public Property TargetPath As String
    Public Property IsUsedInActiveAssembly As Boolean
    Public Property CanOverwrite As Boolean
    ''' <summary>
    ''' CanUseExisting defaults to True and CanOverwrite to False, so a fresh row offers only the
    ''' use-existing action.
    ''' </summary>
    Public Property CanUseExisting As Boolean = True
    Public Property SelectedAction As String

    ReadOnly Property UsedInActiveAssemblyText As String
        Get
            Return If(IsUsedInActiveAssembly, "TAK", "NIE")
        End Get
    End Property

    ''' <summary>
    ''' Joins all paths with CRLF for a multi-line cell, and falls back to the single ExistingPath
    ''' when the list is Nothing or empty.
    ''' </summary>
    ReadOnly Property ExistingPathDisplay As String
        Get
            If ExistingPaths IsNot Nothing AndAlso ExistingPaths.Count > 0 Then
                Return String.Join(vbCrLf, ExistingPaths)
            End If
            Return ExistingPath
        End Get
    End Property

    ''' <summary>
    ''' The list is never empty: when both flags are False it still offers ACTION_USE_EXISTING, so
    ''' the row's choice list always has an entry to select.
    ''' </summary>
    ReadOnly Property AvailableActions As List(Of String)
        Get
            Dim actions As New List(Of String)()
            If CanUseExisting Then actions.Add(ACTION_USE_EXISTING)
            If CanOverwrite Then actions.Add(ACTION_OVERWRITE)
            If actions.Count = 0 Then actions.Add(ACTION_USE_EXISTING)
            Return actions
        End Get
    End Property

    ''' <summary>
    ''' Shows the first path plus a count of the rest, e.g. three paths give "first  (+2)".
    ''' </summary>
    ReadOnly Property ExistingPathInlineDisplay As String
        Get
            If ExistingPaths IsNot Nothing AndAlso ExistingPaths.Count > 0 Then
                If ExistingPaths.Count = 1 Then
                    Return ExistingPaths(0)
                End If
                Return ExistingPaths(0) & "  (+" & (ExistingPaths.Count - 1).ToString() & ")"
            End If
            Return ExistingPath
        End Get
    End Property

End Class

Public Class InsertConflictResolutionDialog
    Public ReadOnly Property Items As ObservableCollection(Of InsertConflictResolutionRow)

    Public Sub New(rows As IEnumerable(Of InsertConflictResolutionRow))
        InitializeComponent()
        ' A Nothing sequence becomes an empty collection, so the loops below and the bindings
        ' never see Nothing.
        Items = New ObservableCollection(Of InsertConflictResolutionRow)(If(rows, Enumerable.Empty(Of InsertConflictResolutionRow)()))

        For Each r As InsertConflictResolutionRow In Items
            ' An empty action, or one the row does not offer, is replaced. For example, a row with
            ' CanUseExisting False, CanOverwrite True and action ACTION_USE_EXISTING becomes
            ' ACTION_OVERWRITE. A row with both flags False gets ACTION_USE_EXISTING, which
            ' matches the fallback in AvailableActions.
            If String.IsNullOrWhiteSpace(r.SelectedAction) OrElse Not r.AvailableActions.Contains(r.SelectedAction) Then
                If r.CanUseExisting Then
                    r.SelectedAction = InsertConflictResolutionRow.ACTION_USE_EXISTING
                ElseIf r.CanOverwrite Then
                    r.SelectedAction = InsertConflictResolutionRow.ACTION_OVERWRITE
                Else
                    r.SelectedAction = InsertConflictResolutionRow.ACTION_USE_EXISTING
                End If
            End If
        Next

        ' Bindings resolve Items and each row's properties against the dialog itself.
        DataContext = Me

        AddHandler btnUseExistingAll.Click, AddressOf UseExistingAll_Click
        AddHandler btnOverwriteAll.Click, AddressOf OverwriteAll_Click
        AddHandler btnOk.Click, AddressOf Ok_Click
        AddHandler btnCancel.Click, AddressOf Cancel_Click
    End Sub

    ''' <summary>
    ''' A row that allows neither action keeps its current SelectedAction here.
    ''' </summary>
    Private Sub UseExistingAll_Click(sender As Object, e As RoutedEventArgs)
        For Each r As InsertConflictResolutionRow In Items
            If r.CanUseExisting Then
                r.SelectedAction = InsertConflictResolutionRow.ACTION_USE_EXISTING
            ElseIf r.CanOverwrite Then
                r.SelectedAction = InsertConflictResolutionRow.ACTION_OVERWRITE
            End If
        Next
        ' The row class raises no property-change notifications, so the grid must be refreshed to
        ' show the new values.
        dgConflicts.Items.Refresh()
    End Sub

    ''' <summary>
    ''' Rows that cannot be overwritten fall back to ACTION_USE_EXISTING even when CanUseExisting is
    ''' False, the same fallback that AvailableActions offers.
    ''' </summary>
    Private Sub OverwriteAll_Click(sender As Object, e As RoutedEventArgs)
        For Each r As InsertConflictResolutionRow In Items
            If r.CanOverwrite Then
                r.SelectedAction = InsertConflictResolutionRow.ACTION_OVERWRITE
            Else
                r.SelectedAction = InsertConflictResolutionRow.ACTION_USE_EXISTING
            End If
        Next
        dgConflicts.Items.Refresh()
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub
End Class
