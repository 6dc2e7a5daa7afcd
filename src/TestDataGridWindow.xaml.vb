' A WPF dialog for editing a list of rows, each holding Material, Obrobka and a hardness range,
' kept in application settings as one newline-separated string. The constructor parses that string
' into an ObservableCollection bound to dgTest and keeps a separate copy in originalData. OK
' validates the rows, serializes them back and saves them. Cancel restores the copy, and
' Export/Import move the same line format to and from a CSV file. Every handler casts
' dgTest.ItemsSource back to ObservableCollection(Of MaterialPropertyRow), so anything assigned to
' it must keep that type.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32

Partial Public Class TestDataGridWindow

    ' Przechowujemy oryginalne dane, aby móc "anulować" zmiany.
    Private originalData As List(Of MaterialPropertyRow)

    ''' <summary>
    ''' Fills the grid from settings and snapshots the parsed rows so Cancel can restore them; blank
    ''' lines are dropped by RemoveEmptyEntries.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Dim collection As New ObservableCollection(Of MaterialPropertyRow)()

        ' 1) Odczyt z My.Settings (jeden string)
        '    Zakładamy, że MaterialPropertiesList jest ustawionym Stringiem
        '    w lokalnym pliku user.config
        Dim rawData As String = My.Settings.MaterialPropertiesList

        ' 2) Rozdzielamy na wiersze wg \r\n ewentualnie \n
        Dim lines = rawData.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)

        ' 3) Parsujemy każdy wiersz (Material;Obrobka;min - max)
        For Each line In lines
            ' Dzielimy po średnikach lub przecinkach
            Dim parts = Regex.Split(line, "[;,]")

            ' Both ';' and ',' count as separators, so "Steel;Hardened;40 - 45" gives three parts
            ' and is kept, while "Steel;Hardened" (two parts) or a name containing a comma (four
            ' parts) is skipped without notice.
            If parts.Length <> 3 Then
                ' Nieprawidłowy format - pomijamy
                Continue For
            End If

            ' Następnie rozbijamy trzecią część po " - "
            Dim rangeParts = parts(2).Split(New String() {" - "}, StringSplitOptions.None)

            ' The range is split only on " - " with spaces, so "40 - 45" gives Min "40" and Max
            ' "45", but "40-45" gives Min "40-45" and an empty Max.
            collection.Add(New MaterialPropertyRow With {
                .Material = parts(0).Trim(),
                .Obrobka = parts(1).Trim(),
                .HardnessMin = If(rangeParts.Length > 0, rangeParts(0).Trim(), ""),
                .HardnessMax = If(rangeParts.Length > 1, rangeParts(1).Trim(), "")
            })
        Next

        ' 4) Przypisujemy do DataGrid
        dgTest.ItemsSource = collection

        ' 5) Tworzymy kopię danych, która posłuży nam jako "backup"
        originalData = collection.Select(
            Function(x) New MaterialPropertyRow With {
                .Material = x.Material,
                .Obrobka = x.Obrobka,
                .HardnessMin = x.HardnessMin,
                .HardnessMax = x.HardnessMax
            }
        ).ToList()
    End Sub

    ''' <summary>
    ''' Gdy klikniemy (GotFocus) w komórkę, natychmiast wchodzimy w tryb edycji
    ''' i próbujemy ustawić focus na TextBox.
    ''' </summary>
    Private Sub DataGrid_CellGotFocus(sender As Object, e As RoutedEventArgs)
        ' Only a focus event whose original source is the cell itself is handled; focus arriving
        ' on an inner element yields Nothing here.
        Dim dataGridCell = TryCast(e.OriginalSource, DataGridCell)
        If dataGridCell Is Nothing OrElse dataGridCell.IsEditing OrElse dataGridCell.IsReadOnly Then
            Return
        End If

        ' Puts the current cell into edit mode; the editing TextBox is generated only after this
        ' call.
        dgTest.BeginEdit(e)

        ' Deferred to Input priority so the search runs after the editing content has been added
        ' to the cell's visual tree.
        dataGridCell.Dispatcher.BeginInvoke(
            DispatcherPriority.Input,
            Sub()
                Dim foundTextBox = Me.FindVisualChild(Of TextBox)(dataGridCell)
                If foundTextBox IsNot Nothing Then
                    foundTextBox.Focus()
                End If
            End Sub
        )
    End Sub

    ''' <summary>
    ''' Pomocnicza metoda do znajdowania - w drzewie wizualnym - kontrolki wskazanego typu.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        ' Depth-first, pre-order search: a direct child of type T wins before any deeper match,
        ' and Nothing is returned when the subtree has none.
        Dim childrenCount = VisualTreeHelper.GetChildrenCount(parent)
        For i As Integer = 0 To childrenCount - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            If TypeOf child Is T Then
                Return DirectCast(child, T)
            End If

            ' Recurses into the child's own subtree before moving on to the next sibling.
            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then
                Return result
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Usuwanie wiersza za pomocą przycisku.
    ''' </summary>
    Private Sub DeleteRow_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = DirectCast(sender, Button)
        ' The button's CommandParameter is expected to carry the row item; any other value leaves
        ' the collection untouched.
        Dim row = TryCast(btn.CommandParameter, MaterialPropertyRow)
        If row IsNot Nothing Then
            ' Usuwamy z kolekcji ItemsSource (ObservableCollection)
            DirectCast(dgTest.ItemsSource, ObservableCollection(Of MaterialPropertyRow)).Remove(row)
        End If
    End Sub

    ''' <summary>
    ''' Przycisk OK - zapisujemy dane do My.Settings i zamykamy okno z DialogResult = True.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Commits the cell and then the row so pending edits reach the bound objects before they
        ' are validated and serialized.
        dgTest.CommitEdit(DataGridEditingUnit.Cell, True)
        dgTest.CommitEdit(DataGridEditingUnit.Row, True)

        Dim separators = New Char() {";"c, ","c}
        ' Names are checked because the stored format splits on both ';' and ','; such a character
        ' would change the part count and drop the row on the next load.
        If DirectCast(dgTest.ItemsSource, ObservableCollection(Of MaterialPropertyRow)).Any(
            Function(r) If(r.Material, "").IndexOfAny(separators) >= 0 OrElse If(r.Obrobka, "").IndexOfAny(separators) >= 0) Then
            MessageBox.Show("Nazwa materiału i obróbki nie może zawierać znaków ';' ani ','.", "Błąd", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim sb As New StringBuilder()

        For Each row As MaterialPropertyRow In DirectCast(dgTest.ItemsSource, ObservableCollection(Of MaterialPropertyRow))
            ' Rows with any blank field are left out of the saved string without warning.
            If Not String.IsNullOrWhiteSpace(row.Material) AndAlso
           Not String.IsNullOrWhiteSpace(row.Obrobka) AndAlso
           Not String.IsNullOrWhiteSpace(row.HardnessMin) AndAlso
           Not String.IsNullOrWhiteSpace(row.HardnessMax) Then

                ' Produces the same line format the constructor parses, e.g. "Steel;Quenched;40 -
                ' 45".
                sb.AppendLine($"{row.Material};{row.Obrobka};{row.HardnessMin} - {row.HardnessMax}")
            End If
        Next

        ' Trim removes the trailing newline added by the last AppendLine.
        My.Settings.MaterialPropertiesList = sb.ToString().Trim()
        My.Settings.Save()

        ' Setting DialogResult is only valid for a window shown with ShowDialog.
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Przycisk Cancel - przywracamy dane z kopii originalData i zamykamy okno z DialogResult = False.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Replaces the grid contents with fresh copies of originalData so that objects edited in
        ' the grid are not reused; settings are not written.
        dgTest.ItemsSource = New ObservableCollection(Of MaterialPropertyRow)(
            originalData.Select(Function(x) New MaterialPropertyRow With {
                .Material = x.Material,
                .Obrobka = x.Obrobka,
                .HardnessMin = x.HardnessMin,
                .HardnessMax = x.HardnessMax
            })
        )

        ' DialogResult can only be set once the window is shown, hence the IsLoaded guard.
        If Me.IsLoaded Then
            Me.DialogResult = False
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Eksport danych (zawartość DataGrid) do pliku CSV.
    ''' </summary>
    Private Sub BtnExport_Click(sender As Object, e As RoutedEventArgs)
        Dim saveDialog As New SaveFileDialog With {
        .Filter = "CSV files (*.csv)|*.csv",
        .FileName = "MaterialProperties.csv",
        .Title = "Zapisz dane do pliku CSV"
    }

        If saveDialog.ShowDialog() = True Then
            Try
                ' Overwrites any existing file; the header starts with "Material", which is the
                ' prefix Import skips.
                Using writer As New StreamWriter(saveDialog.FileName, False, Encoding.UTF8)
                    ' Opcjonalne nagłówki
                    writer.WriteLine("Material;Obrobka;Twardosc")

                    ' Iteracja po ItemsSource
                    For Each row As MaterialPropertyRow In DirectCast(dgTest.ItemsSource, ObservableCollection(Of MaterialPropertyRow))
                        ' Walidacja
                        If Not String.IsNullOrWhiteSpace(row.Material) AndAlso
                       Not String.IsNullOrWhiteSpace(row.Obrobka) AndAlso
                       Not String.IsNullOrWhiteSpace(row.HardnessMin) AndAlso
                       Not String.IsNullOrWhiteSpace(row.HardnessMax) Then

                            ' Uses the settings line format, so an exported file can be read back
                            ' by Import.
                            writer.WriteLine($"{row.Material};{row.Obrobka};{row.HardnessMin} - {row.HardnessMax}")
                        End If
                    Next
                End Using
                MessageBox.Show("Dane wyeksportowane pomyślnie.", "Eksport CSV", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                ' Any failure while opening or writing the file is reported here instead of
                ' propagating.
                MessageBox.Show("Błąd zapisu: " & ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Import danych - pozwala zaczytać plik CSV i załadować go do DataGrid.
    ''' </summary>
    Private Sub BtnImport_Click(sender As Object, e As RoutedEventArgs)
        Dim openDialog As New OpenFileDialog With {
        .Filter = "CSV files (*.csv)|*.csv",
        .Title = "Wybierz plik CSV z danymi"
    }

        If openDialog.ShowDialog() = True Then
            Try
                ' Stwórz nową kolekcję
                Dim newData As New ObservableCollection(Of MaterialPropertyRow)()

                ' Wczytaj linie z pliku
                Dim lines = File.ReadAllLines(openDialog.FileName, Encoding.UTF8)

                ' Parsowanie linii
                For Each line In lines
                    ' Ignorowanie pustych linii i opcjonalnych nagłówków
                    If line.Trim().Length = 0 OrElse line.StartsWith("Material") Then
                        ' Skips whitespace-only lines and any line beginning with "Material",
                        ' which covers the header written by Export.
                        Continue For
                    End If

                    ' Parsed the same way as in the constructor: exactly three parts are required,
                    ' otherwise the line is ignored.
                    Dim parts = Regex.Split(line, "[;,]")
                    ' Zakładamy, że każdy wiersz to: Material;Obrobka;min - max
                    If parts.Length = 3 Then
                        Dim rangeParts = parts(2).Split(New String() {" - "}, StringSplitOptions.None)
                        newData.Add(New MaterialPropertyRow With {
                        .Material = parts(0).Trim(),
                        .Obrobka = parts(1).Trim(),
                        .HardnessMin = If(rangeParts.Length > 0, rangeParts(0).Trim(), ""),
                        .HardnessMax = If(rangeParts.Length > 1, rangeParts(1).Trim(), "")
                    })
                    End If
                Next

                ' The grid is replaced only after the whole file parsed, so a read error leaves
                ' the current rows in place.
                dgTest.ItemsSource = newData

                ' The imported rows become the new Cancel baseline; settings change only when OK
                ' is pressed.
                originalData = newData.Select(
                Function(x) New MaterialPropertyRow With {
                    .Material = x.Material,
                    .Obrobka = x.Obrobka,
                    .HardnessMin = x.HardnessMin,
                    .HardnessMax = x.HardnessMax
                }
            ).ToList()

                MessageBox.Show("Dane zaimportowane pomyślnie.", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                ' On failure neither the grid nor originalData has been changed.
                MessageBox.Show("Błąd importu: " & ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

End Class

''' <summary>
''' Klasa reprezentująca pojedynczy wiersz materiału: Material;Obrobka;TwardoscMin - TwardoscMax.
''' </summary>
Public Class MaterialPropertyRow
    ''' <summary>
    ''' Plain auto-properties without change notification, and hardness values are kept as unchecked
    ''' strings exactly as typed or parsed.
    ''' </summary>
    Public Property Material As String
    Public Property Obrobka As String
    Public Property HardnessMin As String
    Public Property HardnessMax As String
End Class
