' A WPF dialog that edits My.Settings.TemplateBindingList, a text setting with one binding per
' line and fields split by semicolons or commas, as a grid of TemplateBindingRow objects. The
' constructor fills the three picklists from Inventor's folder options, parses the saved text into
' rows, binds them to dgTemplateBindings and keeps deep copies for Cancel. OK validates the rows,
' normalizes Col1, Col3 and Col8, rebuilds the text and saves it. Reset, Import and Cancel swap in
' a new row collection. Every handler casts ItemsSource back to ObservableCollection(Of
' TemplateBindingRow), which holds because each assignment in this class uses that type.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32

Public Class OknoTemplateBindingEditor
    ''' <summary>
    ''' Deep copies of the rows taken in the constructor and after a successful import; Cancel
    ''' rebuilds the grid from fresh clones of these, while Reset leaves them untouched.
    ''' </summary>
    Private originalData As List(Of TemplateBindingRow)

    ''' <summary>
    ''' Combo sources filled by LoadPicklists: material names without extension, template names with
    ''' ".idw", and symbol libraries without extension, which are the same forms the Normalize
    ''' functions produce on save.
    ''' </summary>
    Public ReadOnly Property MaterialLibraryOptions As New ObservableCollection(Of String)
    Public ReadOnly Property TemplateOptions As New ObservableCollection(Of String)
    Public ReadOnly Property SymbolLibraryOptions As New ObservableCollection(Of String)

    ' ✅ Inventor App (przekazywane z komendy przycisku)
    Private _invApp As Inventor.Application

    ''' <summary>
    ''' The app may be Nothing, and then all three picklists stay empty but the grid still loads
    ''' from settings.
    ''' </summary>
    Public Sub New(app As Inventor.Application)
        InitializeComponent()

        ' Must be set before LoadPicklists, which reads _invApp for every folder path.
        _invApp = app

        ' ✅ Najpierw załaduj listy (żeby combo miały ItemsSource)
        LoadPicklists()

        ' ✅ Następnie budujesz rows z raw
        Dim rows = BuildRowsFromRaw(My.Settings.TemplateBindingList)

        ' ✅ I dopiero teraz podpinasz do DataGrid (bez 2x — inaczej czasem gubi bindingi komboboxów)
        dgTemplateBindings.ItemsSource = rows

        ' Originał do Reset/Anuluj (twoja istniejąca logika)
        originalData = rows.Select(Function(x) CloneRow(x)).ToList()
    End Sub


    ' ✅ Zbuduj ObservableCollection na podstawie tablicy z ustawień (1 wiersz = 1 linia)
    Private Function BuildRowsFromRaw(raw As String) As ObservableCollection(Of TemplateBindingRow)
        ' Parses the settings format shared with BuildRowsFromRaw's callers and the import, for
        ' example "Steel;;A3.idw" gives Col1 "Steel", an empty Col2, Col3 "A3.idw", empty
        ' remaining text fields and PartsListSortAscending True.
        Dim result As New ObservableCollection(Of TemplateBindingRow)

        ' Nothing becomes "" so Split cannot fail, and the result is then an empty collection.
        If String.IsNullOrWhiteSpace(raw) Then raw = ""

        ' Splitting on vbCrLf before vbLf keeps Windows line ends from leaving a stray CR; blank
        ' lines are removed here.
        Dim lines = raw.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each line In lines
            ' Both ";" and "," separate fields, so a value containing a comma becomes two fields
            ' and shifts every later column by one.
            Dim parts = Text.RegularExpressions.Regex.Split(line, "[;,]")
            ' Lines with a single field, including whitespace-only lines, are dropped without
            ' notice.
            If parts.Length >= 2 Then
                result.Add(New TemplateBindingRow With {
                .Col1 = parts(0).Trim(),
                .Col2 = parts(1).Trim(),
                .Col3 = If(parts.Length > 2, parts(2).Trim(), ""),
                .Col4 = If(parts.Length > 3, parts(3).Trim(), ""),
                .Col5 = If(parts.Length > 4, parts(4).Trim(), ""),
                .Col6 = If(parts.Length > 5, parts(5).Trim(), ""),
                .Col7 = If(parts.Length > 6, parts(6).Trim(), ""),
                .Col8 = If(parts.Length > 7, parts(7).Trim(), ""),
                .CentermarkStyleName = If(parts.Length > 8, parts(8).Trim(), ""),
                .CentermarkLayerName = If(parts.Length > 9, parts(9).Trim(), ""),
                .HoleTableStyleName = If(parts.Length > 10, parts(10).Trim(), ""),
                .HoleTableLayerName = If(parts.Length > 11, parts(11).Trim(), ""),
                .PartsListSortColumnTitle = If(parts.Length > 12, parts(12).Trim(), ""),
                .PartsListSortAscending = ParseBoolDefaultTrue(If(parts.Length > 13, parts(13).Trim(), "")),
                .LaserDxfLayers = If(parts.Length > 14, parts(14).Trim(), "")
            })
            End If
        Next

        Return result
    End Function

    ' ✅ Domyślny raw bierzemy wprost z metadanych settings (Default)
    Private Function GetDefaultTemplateBindingList() As String
        Try
            ' Reads the design-time DefaultValue from the settings metadata rather than the
            ' current value; any lookup failure falls through to "", which makes Reset show an
            ' empty grid.
            Dim p = My.Settings.Properties("TemplateBindingList")
            If p IsNot Nothing AndAlso p.DefaultValue IsNot Nothing Then
                Return p.DefaultValue.ToString()
            End If
        Catch
        End Try

        Return ""
    End Function

    Private Sub BtnResetDefaults_Click(sender As Object, e As RoutedEventArgs)
        Dim r = MessageBox.Show(
        "Czy na pewno chcesz przywrócić domyślne ustawienia TemplateBindingList?" & vbCrLf &
        "Zmiany zostaną zapisane dopiero po kliknięciu OK.",
        "Reset do domyślnych",
        MessageBoxButton.YesNo,
        MessageBoxImage.Question
    )
        ' Any answer other than Yes leaves the grid as it is.
        If r <> MessageBoxResult.Yes Then Return

        ' ✅ 1) Pobieramy definicję domyślną z settings i budujemy z niej wiersze
        Dim defRaw = GetDefaultTemplateBindingList()
        ' The defaults are only shown here; nothing is saved until OK, and originalData still
        ' holds the earlier snapshot, so Cancel undoes the reset.
        Dim defRows = BuildRowsFromRaw(defRaw)

        ' ✅ 2) Przypinamy nową kolekcję do DataGrid + odświeżamy (bindowanie comboboxów)
        dgTemplateBindings.ItemsSource = defRows
        ' The refresh re-applies the combo bindings on the newly bound rows.
        dgTemplateBindings.Items.Refresh()
    End Sub

    ''' <summary>
    ''' Copies all 15 fields; a field added to TemplateBindingRow must also be added here, in both
    ''' parsers, in the export line and in the OK line, or it is lost on Cancel or save.
    ''' </summary>
    Private Function CloneRow(x As TemplateBindingRow) As TemplateBindingRow
        Return New TemplateBindingRow With {
        .Col1 = x.Col1,
        .Col2 = x.Col2,
        .Col3 = x.Col3,
        .Col4 = x.Col4,
        .Col5 = x.Col5,
        .Col6 = x.Col6,
        .Col7 = x.Col7,
        .Col8 = x.Col8,
        .CentermarkStyleName = x.CentermarkStyleName,
        .CentermarkLayerName = x.CentermarkLayerName,
        .HoleTableStyleName = x.HoleTableStyleName,
        .HoleTableLayerName = x.HoleTableLayerName,
        .PartsListSortColumnTitle = x.PartsListSortColumnTitle,
        .PartsListSortAscending = x.PartsListSortAscending,
        .LaserDxfLayers = x.LaserDxfLayers
    }
    End Function


    ' Parsowanie wartości domyślnej opcji sortowanie BOM: True/False. Jeśli puste -> True
    Private Function ParseBoolDefaultTrue(s As String) As Boolean
        ' Empty or missing input means ascending.
        If String.IsNullOrWhiteSpace(s) Then Return True

        Dim b As Boolean
        ' TryParse accepts "True" and "False" in any letter case.
        If Boolean.TryParse(s, b) Then Return b

        ' dodatkowe warianty
        Dim t = s.Trim().ToLowerInvariant()
        ' Only these four spellings give False, so "NO" gives False, while "1", "tak" or any other
        ' text gives True.
        If t = "0" OrElse t = "nie" OrElse t = "no" OrElse t = "false" Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Opens the cell editor as soon as a cell gets focus; it acts only when the focus event's
    ''' original source is the DataGridCell itself.
    ''' </summary>
    Private Sub DataGrid_CellGotFocus(sender As Object, e As RoutedEventArgs)
        Dim cell = TryCast(e.OriginalSource, DataGridCell)
        If cell Is Nothing Then Return
        ' Skipping cells already in edit mode stops a second BeginEdit while a TextBox inside is
        ' focused.
        If cell.IsEditing OrElse cell.IsReadOnly Then Return

        ' Wejście w tryb edycji KOMÓRKI
        dgTemplateBindings.BeginEdit(e)

        ' Ustawienie focusu na TextBox po render – w obrębie komórki
        cell.Dispatcher.BeginInvoke(
    New Action(Sub()
                   ' Runs later at Input priority so the editing template's TextBox exists in the
                   ' visual tree by the time it is searched.
                   Dim tb = Me.FindVisualChild(Of TextBox)(cell)
                   If tb IsNot Nothing Then tb.Focus()
               End Sub),
    System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Depth-first search that tests each child before its descendants and returns the first match;
    ''' returns Nothing when the parent is Nothing or nothing matches.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim result = TryCast(child, T)
            If result IsNot Nothing Then Return result

            Dim deeper = FindVisualChild(Of T)(child)
            If deeper IsNot Nothing Then Return deeper
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' The button's CommandParameter must carry the row; removing it from the bound collection
    ''' drops it from the grid, and the removal is saved only by OK.
    ''' </summary>
    Private Sub DeleteRow_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = DirectCast(sender, Button)
        Dim row As TemplateBindingRow = TryCast(btn.CommandParameter, TemplateBindingRow)

        If row IsNot Nothing Then
            DirectCast(dgTemplateBindings.ItemsSource, ObservableCollection(Of TemplateBindingRow)).Remove(row)
        End If
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)

        ' 1) Zatwierdź ewentualną niezatwierdzoną edycję (TextBox lub CheckBox)
        dgTemplateBindings.CommitEdit(DataGridEditingUnit.Cell, True)
        ' Cell then row commit pushes any pending TextBox or CheckBox value into the row objects
        ' before they are read below.
        dgTemplateBindings.CommitEdit(DataGridEditingUnit.Row, True)

        Dim sb As New System.Text.StringBuilder()
        Dim missingRows As New List(Of String)

        For Each row As TemplateBindingRow In DirectCast(dgTemplateBindings.ItemsSource, ObservableCollection(Of TemplateBindingRow))
            ' Only Col1, Col3 and Col8 go through the checks and normalization; Col2 is written
            ' trimmed but otherwise unchanged.
            If row Is Nothing Then Continue For

            Dim c1 = If(row.Col1, "").Trim()
            Dim c2 = If(row.Col2, "").Trim()     ' TitleBlock (opcjonalny)
            Dim c3 = If(row.Col3, "").Trim()
            Dim c8 = If(row.Col8, "").Trim()

            ' Jeśli totalnie pusty wiersz — pomiń
            If c1 = "" AndAlso c3 = "" AndAlso c8 = "" AndAlso
               (If(row.Col4, "").Trim() = "") AndAlso
               (If(row.Col5, "").Trim() = "") AndAlso
               (If(row.Col6, "").Trim() = "") AndAlso
               (If(row.Col7, "").Trim() = "") AndAlso
               (c2 = "") Then
                ' A row counts as empty when Col1 to Col8 are all blank, so a row holding only
                ' style, layer, sort or laser values is also dropped.
                Continue For
            End If

            ' Walidacja minimalna: Col1 + Col3 + Col8 wymagane (Col2 może być puste = AUTO)
            Dim missing As New List(Of String)
            ' All missing fields of a row are gathered so one message can list them together.
            If String.IsNullOrWhiteSpace(c1) Then missing.Add("Col1 (klucz / adsklib)")
            ' Col2 = TitleBlock (opcjonalny – pusty = AUTO z template)
            If String.IsNullOrWhiteSpace(c3) Then missing.Add("Col3 (szablon .idw)")
            If String.IsNullOrWhiteSpace(c8) Then missing.Add("Col8 (biblioteka symboli)")

            ' The invalid row is not written, but the loop goes on so every bad row is reported
            ' together.
            If missing.Count > 0 Then
                Dim display = If(c1 = "", "(brak klucza)", c1)
                missingRows.Add($"{display}  ->  brakuje: {String.Join(", ", missing)}")
                Continue For
            End If

            ' 🔧 Normalizacja wartości przed zapisem,
            ' żeby w settings były zawsze nazwy bez katalogów, bez rozszerzeń.
            Dim c1N = NormalizeMaterialLibraryKey(row.Col1)
            ' For example "C:\Lib\Steel.adsklib" gives "Steel", "A3" gives "A3.idw", and "Sym.idw"
            ' gives "Sym".
            Dim c3N = NormalizeTemplateName(row.Col3)
            Dim c8N = NormalizeSymbolLibraryName(row.Col8)

            ' Po normalizacji upewniamy się, że nic nie jest puste
            Dim missingAfter As New List(Of String)
            ' A value can pass the first check and still end up empty here, for example "C:\Lib\"
            ' whose file name part is empty.
            If String.IsNullOrWhiteSpace(c1N) Then missingAfter.Add("Col1 (po normalizacji)")
            If String.IsNullOrWhiteSpace(c3N) Then missingAfter.Add("Col3 (po normalizacji)")
            If String.IsNullOrWhiteSpace(c8N) Then missingAfter.Add("Col8 (po normalizacji)")

            ' Rows that pass are written as 15 semicolon-separated fields in the order
            ' BuildRowsFromRaw reads them; the sort flag is written as True or False through
            ' Boolean.ToString, which ParseBoolDefaultTrue reads back.
            If missingAfter.Count > 0 Then
                missingRows.Add($"{c1}  ->  brakuje: {String.Join(", ", missingAfter)}")
                Continue For
            End If

            ' Składamy wiersz do zapisania WARTOŚCIAMI ZNORMALIZOWANYMI
            sb.AppendLine(
    $"{c1N};{c2};{c3N};{row.Col4};{row.Col5};{row.Col6};{row.Col7};{c8N};" &
    $"{row.CentermarkStyleName};{row.CentermarkLayerName};" &
    $"{row.HoleTableStyleName};{row.HoleTableLayerName};" &
    $"{row.PartsListSortColumnTitle};{row.PartsListSortAscending};{row.LaserDxfLayers}"
)

        Next

        ' A single invalid row blocks the whole save, even when other rows are valid.
        If missingRows.Count > 0 Then
            Dim msg = "Nie mogę zapisać ustawień – popraw poniższe wiersze:" & vbCrLf & vbCrLf &
                  String.Join(vbCrLf, missingRows) & vbCrLf & vbCrLf &
                  "Wskazówka:" & vbCrLf &
                  "• Col1/Col3/Col8 wybierasz z comboboxów w tabeli" & vbCrLf &
                  "• TitleBlock (Col2) jest opcjonalny – pusty = AUTO z szablonu (template)"

            MessageBox.Show(msg, "Brak wymaganych danych", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return   ' zostajemy w oknie do poprawienia
        End If


        ' Trim removes the line break that AppendLine leaves after the last row.
        Dim resultString = sb.ToString().Trim()   ' <- tu Trim()

        ' Reached when every row was blank, so an empty list is never saved.
        If String.IsNullOrWhiteSpace(resultString) Then
            MessageBox.Show("Nie znaleziono żadnych poprawnych wierszy do zapisania." & vbCrLf &
                        "Uzupełnij Col1, Col3 oraz Col8 w co najmniej jednym wierszu.",
                        "Brak danych", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Settings are changed and saved only on this path; Cancel and closing the window leave
        ' them as loaded.
        My.Settings.TemplateBindingList = resultString
        My.Settings.Save()

        ' Setting DialogResult in WPF requires that the window was opened with ShowDialog.
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' The Catch keeps the input unchanged when GetFileName rejects the path; only an ".adsklib"
    ''' ending is cut, so "Lib\My.Mat.adsklib" gives "My.Mat" and other extensions stay.
    ''' </summary>
    Private Function NormalizeMaterialLibraryKey(raw As String) As String
        Dim v = If(raw, "").Trim()
        If v = "" Then Return ""

        ' Zostawiamy tylko nazwę pliku bez katalogu
        Try
            v = IO.Path.GetFileName(v)
        Catch
        End Try

        ' Ucinamy ewentualne ".adsklib" z końca
        If v.EndsWith(".adsklib", StringComparison.OrdinalIgnoreCase) Then
            v = IO.Path.GetFileNameWithoutExtension(v)   ' bez ".adsklib"
        End If

        Return v.Trim()
    End Function

    ''' <summary>
    ''' Keeps the file name and appends ".idw" when it is missing; the existing extension's letter
    ''' case is kept, so "Templates\A3.IDW" gives "A3.IDW".
    ''' </summary>
    Private Function NormalizeTemplateName(raw As String) As String
        Dim v = If(raw, "").Trim()
        If v = "" Then Return ""

        ' Zostawiamy tylko nazwę pliku bez katalogu
        Try
            v = IO.Path.GetFileName(v)
        Catch
        End Try

        ' Ewentualnie dopiszemy rozszerzenie, jeśli ktoś wpisał bez ".idw"
        If Not v.EndsWith(".idw", StringComparison.OrdinalIgnoreCase) Then
            v &= ".idw"
        End If

        Return v.Trim()
    End Function

    ''' <summary>
    ''' Keeps the file name and strips a trailing ".idw", matching the extension-free names in
    ''' SymbolLibraryOptions.
    ''' </summary>
    Private Function NormalizeSymbolLibraryName(raw As String) As String
        Dim v = If(raw, "").Trim()
        If v = "" Then Return ""

        ' Zostawiamy tylko nazwę pliku bez katalogu
        Try
            v = IO.Path.GetFileName(v)
        Catch
        End Try

        ' Dla biblioteki jako referencji do template żadnego rozszerzenia nie chcemy:
        ' jeśli ktoś nagle przekaże X.idw, to i tak normalizujemy do X
        If v.EndsWith(".idw", StringComparison.OrdinalIgnoreCase) Then
            v = IO.Path.GetFileNameWithoutExtension(v)
        End If

        Return v.Trim()
    End Function


    ''' <summary>
    ''' Settings are not touched here; the grid is rebound to fresh clones of originalData before
    ''' the window closes.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Przywracamy pierwotny zestaw wierszy (kopie)
        dgTemplateBindings.ItemsSource =
        New ObservableCollection(Of TemplateBindingRow)(originalData.Select(Function(x) CloneRow(x)).ToList())

        ' jeśli okno było już załadowane (ShowDialog) — zamknij z result=false
        ' jeśli nie (Show) — po prostu zamknij, inaczej .NET rzuci wyjątek
        If Me.IsLoaded Then
            DialogResult = False
        End If

        Close()
    End Sub


    ''' <summary>
    ''' Writes the grid as it is, without validation or normalization, with a header line whose
    ''' first field starts with "Col1" so BtnImport_Click skips it.
    ''' </summary>
    Private Sub BtnExport_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New SaveFileDialog With {
        .Filter = "CSV files (*.csv)|*.csv",
        .FileName = "TemplateBindings.csv",
        .Title = "Zapisz dane do pliku CSV"
    }

        If sfd.ShowDialog = True Then
            Try
                ' False overwrites an existing file; Encoding.UTF8 writes a byte order mark, which
                ' ReadAllLines with UTF-8 strips again on import.
                Using sw As New IO.StreamWriter(sfd.FileName, False, System.Text.Encoding.UTF8)
                    ' 15 kolumn: 1–8 klucz i data, 9–12 style/warstwy, 13–15 sortowanie i laser
                    sw.WriteLine("Col1;Col2;Col3;Col4;Col5;Col6;Col7;Col8;CMStyle;CMLayer;HTStyle;HTLayer;PLSortCol;PLSortAsc;LaserDxfLayers")
                    ' Fields are joined by ";" without quoting, so a value containing ";" or ","
                    ' splits into extra fields when read back.
                    For Each row As TemplateBindingRow In DirectCast(dgTemplateBindings.ItemsSource, ObservableCollection(Of TemplateBindingRow))
                        sw.WriteLine(
                        $"{row.Col1};{row.Col2};{row.Col3};{row.Col4};{row.Col5};{row.Col6};{row.Col7};{row.Col8};" &
                        $"{row.CentermarkStyleName};{row.CentermarkLayerName};" &
                        $"{row.HoleTableStyleName};{row.HoleTableLayerName};" &
                        $"{row.PartsListSortColumnTitle};{row.PartsListSortAscending};{row.LaserDxfLayers}"
                    )
                    Next
                End Using
                ' Any write failure lands in the Catch below, and the grid is unaffected either
                ' way.
                MessageBox.Show("Dane wyeksportowane pomyślnie.", "Eksport CSV", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Błąd zapisu: " & ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Uses the same field layout as BuildRowsFromRaw but reads a file and skips a header line.
    ''' </summary>
    Private Sub BtnImport_Click(sender As Object, e As RoutedEventArgs)
        Dim ofd As New OpenFileDialog With {
        .Filter = "CSV files (*.csv)|*.csv",
        .Title = "Wybierz plik CSV z danymi"
    }
        ' Cancelling the file dialog leaves the grid unchanged.
        If ofd.ShowDialog <> True Then Return

        Try
            Dim importedRows As New ObservableCollection(Of TemplateBindingRow)
            For Each line In IO.File.ReadAllLines(ofd.FileName, System.Text.Encoding.UTF8)

                ' Pominięcie pustych oraz nagłówka
                If line.Trim().Length = 0 Then Continue For
                ' Detects the export header, but any data row whose key starts with "Col1" is
                ' skipped the same way.
                If line.StartsWith("Col1", StringComparison.OrdinalIgnoreCase) Then Continue For

                ' Pomijamy linie, które mają mniej niż 2 pola
                Dim parts = Text.RegularExpressions.Regex.Split(line, "[;,]")
                ' Single-field lines are dropped without notice.
                If parts.Length < 2 Then Continue For
                importedRows.Add(New TemplateBindingRow With {
                .Col1 = parts(0).Trim(),
                .Col2 = parts(1).Trim(),
                .Col3 = If(parts.Length > 2, parts(2).Trim(), ""),
                .Col4 = If(parts.Length > 3, parts(3).Trim(), ""),
                .Col5 = If(parts.Length > 4, parts(4).Trim(), ""),
                .Col6 = If(parts.Length > 5, parts(5).Trim(), ""),
                .Col7 = If(parts.Length > 6, parts(6).Trim(), ""),
                .Col8 = If(parts.Length > 7, parts(7).Trim(), ""),
                .CentermarkStyleName = If(parts.Length > 8, parts(8).Trim(), ""),
                .CentermarkLayerName = If(parts.Length > 9, parts(9).Trim(), ""),
                .HoleTableStyleName = If(parts.Length > 10, parts(10).Trim(), ""),
                .HoleTableLayerName = If(parts.Length > 11, parts(11).Trim(), ""),
                .PartsListSortColumnTitle = If(parts.Length > 12, parts(12).Trim(), ""),
                .PartsListSortAscending = ParseBoolDefaultTrue(If(parts.Length > 13, parts(13).Trim(), "")),
                .LaserDxfLayers = If(parts.Length > 14, parts(14).Trim(), "")
})
            Next
            ' The grid is replaced only after the whole file parsed, so a read error leaves the
            ' current rows in place.
            dgTemplateBindings.ItemsSource = importedRows
            ' The snapshot moves to the imported rows, so Cancel afterwards returns to them rather
            ' than to the saved settings; nothing is saved until OK.
            originalData = importedRows.Select(Function(x) CloneRow(x)).ToList()
            MessageBox.Show("Dane zaimportowane pomyślnie.", "Import CSV", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ' The message shows the exception text; the earlier rows and snapshot stay as they
            ' were.
            MessageBox.Show("Błąd importu: " & ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Each source sits in its own Try so a failing folder leaves its list empty without stopping
    ''' the other two.
    ''' </summary>
    Private Sub LoadPicklists()
        MaterialLibraryOptions.Clear()
        TemplateOptions.Clear()
        SymbolLibraryOptions.Clear()

        ' Returning here also skips NormalizeList, so the lists do not even get their blank first
        ' entry.
        If _invApp Is Nothing Then Return

        ' ✅ Upewnij się że TELDENEX_LIBRARY istnieje zanim user zobaczy combo
        EnsureSymbolLibraryPresent("TELDENEX_LIBRARY")

        ' ===== MATERIAL LIBRARY (ADSKLIB) =====
        Try
            ' Materials are taken from the top level of DesignDataPath\Materials only, without
            ' subfolders.
            Dim materialsPath = IO.Path.Combine(_invApp.FileOptions.DesignDataPath, "Materials")

            If IO.Directory.Exists(materialsPath) Then
                For Each libPath In IO.Directory.EnumerateFiles(materialsPath, "*.adsklib", IO.SearchOption.TopDirectoryOnly)
                    MaterialLibraryOptions.Add(IO.Path.GetFileNameWithoutExtension(libPath))
                Next
            End If
        Catch
        End Try

        ' ===== TEMPLATES (IDW) =====
        Try
            ' Templates are searched in all subfolders, and file names that repeat across folders
            ' collapse into one entry in NormalizeList.
            Dim templatesPath = _invApp.FileOptions.TemplatesPath

            If IO.Directory.Exists(templatesPath) Then
                For Each idwPath In IO.Directory.EnumerateFiles(templatesPath, "*.idw", IO.SearchOption.AllDirectories)
                    TemplateOptions.Add(IO.Path.GetFileName(idwPath))
                Next
            End If
        Catch
        End Try

        ' ===== SYMBOL LIBRARY (IDW jako library) =====
        Try
            ' Runs after EnsureSymbolLibraryPresent, so a library copied there moments ago is
            ' already listed.
            Dim symbolsPath = _invApp.FileOptions.SymbolLibraryPath

            If IO.Directory.Exists(symbolsPath) Then
                For Each idwPath In IO.Directory.EnumerateFiles(symbolsPath, "*.idw", IO.SearchOption.AllDirectories)
                    SymbolLibraryOptions.Add(IO.Path.GetFileNameWithoutExtension(idwPath))
                Next
            End If
        Catch
        End Try

        ' ===== NORMALIZACJA LIST (bez nakładania FileName na wartość) =====
        NormalizeList(MaterialLibraryOptions)
        NormalizeList(TemplateOptions)
        NormalizeList(SymbolLibraryOptions)
    End Sub

    ''' <summary>
    ''' For example [" a", "B ", "b", ""] becomes ["", "a", "B"]: blanks go, values are trimmed,
    ''' duplicates that differ only in case keep their first spelling, and the rest is sorted
    ''' ignoring case.
    ''' </summary>
    Private Sub NormalizeList(list As ObservableCollection(Of String))
        Dim cleaned = list _
        .Where(Function(s) Not String.IsNullOrWhiteSpace(s)) _
        .Select(Function(s) s.Trim()) _
        .Distinct(StringComparer.OrdinalIgnoreCase) _
        .OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase) _
        .ToList()

        ' Clearing and re-adding on the same collection keeps bound combo boxes attached to it.
        list.Clear()

        ' pusta opcja na górze (umożliwia "brak wybranego")
        list.Add("")

        For Each item In cleaned
            list.Add(item)
        Next
    End Sub

    Private Sub EditRegionText_Click(sender As Object, e As RoutedEventArgs)
        Dim button = DirectCast(sender, Button)
        ' Tag must name a string property of TemplateBindingRow; CallByName resolves it at run
        ' time, so a wrong name throws here or at the write below.
        Dim propertyName = button.Tag.ToString()
        Dim row = TryCast(button.CommandParameter, TemplateBindingRow)

        If row Is Nothing Then Return

        Dim originalText = CStr(CallByName(row, propertyName, CallType.Get))

        ' The row's Col8 value is passed to the editor together with the app and the original
        ' text.
        Dim editor As New OknoRegionTextEditor(_invApp, propertyName, originalText, row.Col8)
        editor.Owner = Me

        If editor.ShowDialog() = True Then
            ' The row changes only when the editor returns True.
            CallByName(row, propertyName, CallType.Set, editor.EnteredText)
            dgTemplateBindings.CommitEdit(DataGridEditingUnit.Cell, True)
            dgTemplateBindings.CommitEdit(DataGridEditingUnit.Row, True)
            ' Refresh redraws every row so the new value shows whether or not the row raises
            ' change notifications.
            dgTemplateBindings.Items.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The style editor gets the row object itself and edits it directly, so this method only
    ''' commits and redraws after a True result.
    ''' </summary>
    Private Sub EditStyles_Click(sender As Object, e As RoutedEventArgs)
        Dim btn = TryCast(sender, Button)
        Dim row = TryCast(btn?.CommandParameter, TemplateBindingRow)
        If row Is Nothing Then Exit Sub

        Dim win As New OknoTemplateStyleEditor(_invApp, row)
        win.Owner = Me

        If win.ShowDialog() = True Then
            dgTemplateBindings.CommitEdit(DataGridEditingUnit.Cell, True)
            dgTemplateBindings.CommitEdit(DataGridEditingUnit.Row, True)
            dgTemplateBindings.Items.Refresh()  ' <<< wymuszenie odświeżenia DataGridView / odpowiedniego wiersza
        End If
    End Sub

    ''' <summary>
    ''' Copies an .idw embedded in the assembly into Inventor's current symbol library folder when
    ''' no file of that name is there yet; every failure ends quietly without a message.
    ''' </summary>
    Private Sub EnsureSymbolLibraryPresent(libraryFileNoExt As String)
        If _invApp Is Nothing OrElse String.IsNullOrWhiteSpace(libraryFileNoExt) Then Exit Sub

        ' 1) Pobierz aktualną ścieżkę biblioteki symboli z Inventora
        Dim symbolLibPath As String = Nothing
        Try
            symbolLibPath = _invApp.FileOptions.SymbolLibraryPath
        Catch
            symbolLibPath = Nothing
        End Try

        ' An empty or unreadable path means there is nowhere to copy to.
        If String.IsNullOrWhiteSpace(symbolLibPath) Then Exit Sub

        ' 2) Upewnij się, że katalog istnieje
        Try
            If Not IO.Directory.Exists(symbolLibPath) Then
                ' If the folder cannot be created, the copy is skipped.
                IO.Directory.CreateDirectory(symbolLibPath)
            End If
        Catch
            Exit Sub
        End Try

        ' 3) Docelowy plik w aktualnie aktywnej bibliotece
        Dim dstFile = IO.Path.Combine(symbolLibPath, libraryFileNoExt & ".idw")

        ' Jeśli już jest – nie ruszamy
        If IO.File.Exists(dstFile) Then Exit Sub

        ' 4) Odczyt zasobu z EXE (plik musi być dodany jako Resource)
        Dim asm = Reflection.Assembly.GetExecutingAssembly()
        ' The resource is matched by the end of its name, and the first match in the manifest list
        ' is used.
        Dim resName = asm.GetManifestResourceNames().
        FirstOrDefault(Function(n) n.EndsWith(libraryFileNoExt & ".idw", StringComparison.OrdinalIgnoreCase))

        ' An assembly built without this resource simply skips the copy.
        If String.IsNullOrWhiteSpace(resName) Then
            ' nie ma zasobu w exe -> nic nie zrobimy (np. build bez resources)
            Exit Sub
        End If

        ' 5) Zapis atomowy: tmp -> rename
        Dim tmp = dstFile & "." & Guid.NewGuid().ToString("N") & ".tmp"
        ' The copy goes to a uniquely named temp file first, so the target name only ever appears
        ' as a complete file.
        Try
            Using rs = asm.GetManifestResourceStream(resName)
                If rs Is Nothing Then Exit Sub
                ' FileShare.Read lets other readers open the temp file while it is being written.
                Using fs As New IO.FileStream(tmp, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                    rs.CopyTo(fs)
                End Using
            End Using

            ' Jeśli w międzyczasie ktoś/coś stworzyło plik – nie nadpisujemy
            If IO.File.Exists(dstFile) Then
                ' The file that appeared in the meantime is kept, and only the temp copy is
                ' removed.
                Try : IO.File.Delete(tmp) : Catch : End Try
            Else
                ' File.Move throws if the target appears between the check and the move; the Catch
                ' below then deletes the temp file.
                IO.File.Move(tmp, dstFile)
            End If
        Catch
            ' Jeśli coś poszło źle – nie zostawiaj tmp
            Try
                ' Removes the partial temp file after any failure in the copy or the move.
                If IO.File.Exists(tmp) Then IO.File.Delete(tmp)
            Catch
            End Try
        End Try

    End Sub

End Class
