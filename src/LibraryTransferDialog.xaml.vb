Imports System.Windows
Imports Microsoft.Win32

''' <summary>
''' Copies chosen entries (with their drawings, previews and components) from the open library to
''' another .mycc through LibraryTransferService. A plan with conflicts is shown and not copied.
''' </summary>
Public Class LibraryTransferDialog
    Inherits Window

    ''' <summary>
    ''' Path of the library the rows were read from; it is passed unchanged as the source of every
    ''' transfer plan.
    ''' </summary>
    Private ReadOnly _sourceLibraryPath As String
    Private ReadOnly _rows As List(Of LibraryTransferItemRow)

    ''' <summary>
    ''' Set to True only after a transfer reports success, and never reset, so a later failed or
    ''' conflicting copy leaves it True.
    ''' </summary>
    Public ReadOnly Property DidCopy As Boolean

    Public Sub New(sourceLibraryPath As String)
        InitializeComponent()
        _sourceLibraryPath = sourceLibraryPath
        ' Items that are null or have no model path are dropped because a selection is passed on
        ' as a list of model paths; every row starts unselected.
        _rows = LibraryTransferService.ReadItemsFromLibrary(sourceLibraryPath).
            Where(Function(i) i IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(i.ModelPath)).
            Select(Function(i) New LibraryTransferItemRow(i) With {.IsSelected = False}).ToList()
        dgItems.ItemsSource = _rows

        AddHandler btnBrowseTarget.Click, AddressOf BrowseTarget_Click
        AddHandler btnCopy.Click, AddressOf Copy_Click
    End Sub

    Private Sub BrowseTarget_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog With {
            .Filter = "Biblioteka ROBO LIBRARY (*.mycc)|*.mycc",
            .Title = "Wybierz bibliotekę docelową"
        }
        ' ShowDialog returns a nullable Boolean, so cancelling leaves the target text unchanged.
        If dlg.ShowDialog(Me) = True Then txtTarget.Text = dlg.FileName
    End Sub

    Private Sub Copy_Click(sender As Object, e As RoutedEventArgs)
        ' Commits a checkbox edit still open in the grid, so the last click is reflected in
        ' IsSelected before the selection is read.
        dgItems.CommitEdit()
        Dim selected = _rows.Where(Function(r) r.IsSelected).Select(Function(r) r.ModelPath).ToList()
        ' Only existence of the target file is checked here; any further checks on the target are
        ' left to BuildTransferPlan.
        If String.IsNullOrWhiteSpace(txtTarget.Text) OrElse Not IO.File.Exists(txtTarget.Text) Then
            MessageBox.Show("Wybierz istniejącą bibliotekę docelową.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        If selected.Count = 0 Then
            MessageBox.Show("Zaznacz elementy do skopiowania.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Try
            ' The plan is built from the model paths of the selected rows, in grid order.
            Dim plan = LibraryTransferService.BuildTransferPlan(_sourceLibraryPath, txtTarget.Text, selected)
            If plan.HasConflicts Then
                ' Only the first 20 conflicts are listed, and nothing is copied when any conflict
                ' exists.
                MessageBox.Show("Nie można skopiować:" & vbCrLf & vbCrLf & String.Join(vbCrLf, plan.Conflicts.Take(20)),
                                "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            Dim result = LibraryTransferService.ExecuteTransfer(plan)
            If result.Success Then _DidCopy = True
            ' The service's message is shown whether or not the transfer succeeded; only the icon
            ' changes.
            MessageBox.Show(result.Message, "ROBO LIBRARY", MessageBoxButton.OK,
                            If(result.Success, MessageBoxImage.Information, MessageBoxImage.Warning))
        Catch ex As Exception
            ' Exceptions from planning or copying land here, and DidCopy keeps its previous value.
            MessageBox.Show("Błąd kopiowania: " & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
