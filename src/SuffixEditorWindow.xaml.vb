' Edits the list of extra drawing suffixes kept in the application setting
' AdditionalDrawingSuffixes. The constructor splits the stored string into SuffixRow items bound
' to the grid and keeps a separate copy of them. OK joins the non-blank rows with semicolons and
' saves the setting, Cancel restores the copy, and Export/Import move the list to and from a
' one-column CSV file with a Sufiks header. Import also replaces the copy, so a later Cancel keeps
' the imported rows in the grid without saving them.
Imports Microsoft.win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel

Public Class SuffixEditorWindow

    ''' <summary>
    ''' Snapshot of rows restored by Cancel; it holds its own SuffixRow objects, so edits in the
    ''' grid do not reach it.
    ''' </summary>
    Private originalList As List(Of SuffixRow)

    Public Sub New()
        InitializeComponent()

        ' Wczytaj sufiksy do ObservableCollection
        Dim collection As New ObservableCollection(Of SuffixRow)

        ' Splits on any run of semicolons or commas, so "A;;B,C" yields A, B and C; blank pieces
        ' are skipped.
        For Each suffix In Regex.Split(My.Settings.AdditionalDrawingSuffixes, "[;,]+")
            Dim cleaned = suffix.Trim()
            If Not String.IsNullOrWhiteSpace(cleaned) Then
                collection.Add(New SuffixRow() With {.Suffix = cleaned})
            End If
        Next

        Me.dgSuffixes.ItemsSource = collection
        originalList = collection.Select(Function(x) New SuffixRow With {.Suffix = x.Suffix}).ToList()
    End Sub

    Private Sub DeleteRow_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim btn = CType(sender, Button)
        ' The delete button's CommandParameter must carry the row item; anything else is ignored.
        Dim row = TryCast(btn.CommandParameter, SuffixRow)
        If row IsNot Nothing Then
            DirectCast(dgSuffixes.ItemsSource, ObservableCollection(Of SuffixRow)).Remove(row)
        End If
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Commits a pending cell edit and then the row, so text still being typed reaches the
        ' bound SuffixRow before it is read.
        dgSuffixes.CommitEdit(DataGridEditingUnit.Cell, True)
        dgSuffixes.CommitEdit(DataGridEditingUnit.Row, True)

        Dim sb As New StringBuilder()
        For Each item As SuffixRow In DirectCast(dgSuffixes.ItemsSource, ObservableCollection(Of SuffixRow))
            If Not String.IsNullOrWhiteSpace(item.Suffix) Then
                sb.Append(item.Suffix.Trim() & ";")
            End If
        Next

        ' Rows are trimmed and joined, then the trailing separator is removed: rows " A ", "" and
        ' "B" are stored as "A;B".
        My.Settings.AdditionalDrawingSuffixes = sb.ToString().Trim(";"c)
        My.Settings.Save()

        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Przywróć stan początkowy
        dgSuffixes.ItemsSource = New ObservableCollection(Of SuffixRow)(originalList.Select(Function(x) New SuffixRow With {.Suffix = x.Suffix}))
        ' DialogResult is set only once the window is loaded; Close runs either way.
        If Me.IsLoaded Then
            Me.DialogResult = False
        End If
        Me.Close()
    End Sub

    Private Sub BtnExport_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New SaveFileDialog With {
        .Filter = "CSV files (*.csv)|*.csv",
        .FileName = "Suffixes.csv",
        .Title = "Zapisz sufiksy do pliku CSV"
    }

        If sfd.ShowDialog() = True Then
            Try
                ' Overwrites the chosen file; only non-blank rows are written, one per line after
                ' the header, without quoting.
                Using writer As New System.IO.StreamWriter(sfd.FileName, False, System.Text.Encoding.UTF8)
                    writer.WriteLine("Sufiks")
                    For Each item As SuffixRow In CType(dgSuffixes.ItemsSource, ObservableCollection(Of SuffixRow))
                        If Not String.IsNullOrWhiteSpace(item.Suffix) Then
                            writer.WriteLine(item.Suffix.Trim())
                        End If
                    Next
                End Using
                MessageBox.Show("Dane wyeksportowane pomyślnie.", "Eksport CSV", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Błąd zapisu: " & ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub BtnImport_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New OpenFileDialog With {
        .Filter = "CSV files (*.csv)|*.csv",
        .Title = "Wybierz plik CSV z sufiksami"
    }

        If ofd.ShowDialog() = True Then
            Try
                Dim lines = System.IO.File.ReadAllLines(ofd.FileName, System.Text.Encoding.UTF8)
                Dim newCollection As New ObservableCollection(Of SuffixRow)
                For i = 0 To lines.Length - 1
                    Dim line = lines(i)
                    ' Nie dodajemy pustej linii ani wiersza nagłówka Sufiks
                    If line.Trim().Length = 0 OrElse (i = 0 AndAlso line.Trim().Equals("Sufiks", StringComparison.OrdinalIgnoreCase)) Then Continue For
                    newCollection.Add(New SuffixRow() With {.Suffix = line.Trim()})
                Next
                dgSuffixes.ItemsSource = newCollection
                ' Wypełnij originalList danymi z importu
                originalList = newCollection.Select(Function(x) New SuffixRow With {.Suffix = x.Suffix}).ToList()
                MessageBox.Show("Dane zaimportowane pomyślnie.", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Błąd importu: " & ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

End Class

Public Class SuffixRow
    Public Property Suffix As String
End Class
