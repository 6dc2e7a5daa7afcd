Imports System.Collections.ObjectModel
Imports System.Windows

''' <summary>
''' Edits My.Settings.FastenerBindingList, the fastener families ROBO HOLE inserts from Content
''' Center (one row per binding).
''' </summary>
Public Class OknoFastenerBindingEditor
    Inherits Window

    ''' <summary>
    ''' Kept only to pass to SaveBindingList when the list is saved.
    ''' </summary>
    Private ReadOnly _invApp As Inventor.Application
    ''' <summary>
    ''' An ObservableCollection, so rows added or removed by the buttons appear in the grid at once.
    ''' </summary>
    Private ReadOnly _rows As ObservableCollection(Of FastenerBindingRow)

    Public Sub New(app As Inventor.Application)
        InitializeComponent()
        _invApp = app

        ' Each option keeps the code stored in the binding and the display name shown in the
        ' column.
        colKind.ItemsSource = {"Screw", "Insert", "Dowel", "Pin", "Nut", "Washer"}.
            Select(Function(c) New FastenerKindUiOption With {.Code = c, .DisplayName = FastenerBindingHelpers.GetKindDisplayName(c)}).ToList()
        ' The empty code comes first, giving the column an option for a binding with no screw
        ' profile.
        colScrewProfile.ItemsSource = {"", "SocketHead", "Countersunk", "HexHead", "Shoulder", "SetScrew"}.
            Select(Function(c) New FastenerKindUiOption With {.Code = c, .DisplayName = FastenerBindingHelpers.GetScrewProfileDisplayName(c)}).ToList()

        ' Parsed once when the window opens; nothing is written back until OK succeeds, so closing
        ' the window any other way discards every edit.
        _rows = New ObservableCollection(Of FastenerBindingRow)(FastenerBindingHelpers.ParseBindingList(My.Settings.FastenerBindingList))
        dgBindings.ItemsSource = _rows

        AddHandler btnAdd.Click, Sub()
                                     ' New rows start as Screw and are selected so they can be
                                     ' edited at once.
                                     Dim row As New FastenerBindingRow With {.Kind = "Screw"}
                                     _rows.Add(row)
                                     dgBindings.SelectedItem = row
                                 End Sub
        AddHandler btnRemove.Click, Sub()
                                        Dim row = TryCast(dgBindings.SelectedItem, FastenerBindingRow)
                                        ' With no selected row, or a selection that is not a
                                        ' binding row, nothing is removed.
                                        If row IsNot Nothing Then _rows.Remove(row)
                                    End Sub
        AddHandler btnOk.Click, AddressOf Ok_Click
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        ' Edits still open in the grid are committed before the list is written.
        dgBindings.CommitEdit()
        ' The first call ends the cell edit and the second ends the row edit, so the typed values
        ' reach the bound row objects.
        dgBindings.CommitEdit()

        ' ROBO HOLE finds a binding by its name, so each row needs one.
        If _rows.Any(Function(r) String.IsNullOrWhiteSpace(r.DisplayName)) Then
            ' The check runs after the commits, so a name just typed counts; a name made only of
            ' spaces is treated as missing, and the window stays open.
            MessageBox.Show("Każde powiązanie musi mieć nazwę.", "ROBO HOLE", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Reached only when every row has a name; all rows are saved together.
        FastenerBindingHelpers.SaveBindingList(_invApp, _rows)
        ' Tells the code that opened the window that the list was saved.
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
