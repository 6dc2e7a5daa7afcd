' Collects a display name, a description and up to three cascading category tags for one file, and
' shows a preview image. The constructor shows a cached thumbnail or a placeholder, then reads the
' library archive once to build an in-memory index of known tags: primaries, secondaries per
' primary, and tertiaries per primary/secondary pair. The three editable combo boxes take their
' suggestion lists from that index. Changing or typing in one box refreshes only the boxes below
' it, and typed text is forced to upper case. Ok_Click validates the fields and, on success, fills
' the Response properties before closing with DialogResult True.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports System.IO.Compression

Public Class InputDialog
    ' Wyniki
    Public Property ResponseText As String
    ''' <summary>
    ''' Set only by a successful Ok_Click: normalized tags in primary, secondary, tertiary order, so
    ''' it holds one to three entries.
    ''' </summary>
    Public Property ResponseTags As List(Of String)
    Public Property ResponseDisplayName As String
    ''' <summary>
    ''' Kept only so the constructor can request placeholder bytes when no thumbnail is found.
    ''' </summary>
    Private ReadOnly invApp As Inventor.Application

    Private ReadOnly FilePath As String
    Public Property PreviewImagePath As String
    ''' <summary>
    ''' May be Nothing; lookups try the full path first, then the bare file name.
    ''' </summary>
    Private ReadOnly ThumbnailsDict As Dictionary(Of String, Byte())

    ' Struktura danych do 3 kategorii
    Private primarySet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keys and members use case-insensitive comparison, but every value stored goes through Norm,
    ''' so they are upper case anyway.
    ''' </summary>
    Private secondaryByPrimary As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Tuple equality compares strings ordinally and case-sensitively, so lookups only match
    ''' because both the stored and the queried pair are built from Norm output.
    ''' </summary>
    Private tertiaryByPair As New Dictionary(Of Tuple(Of String, String), HashSet(Of String))

    Public ReadOnly Property FileName As String
        Get
            Return System.IO.Path.GetFileName(FilePath)
        End Get
    End Property

    ''' <summary>
    ''' Registers the cascade handlers only after LoadTagIndexFromLibrary and PopulatePrimary have
    ''' run. Filling ItemsSource therefore does not trigger refreshes while the index is still
    ''' empty.
    ''' </summary>
    Public Sub New(filePath As String, app As Inventor.Application, thumbnails As Dictionary(Of String, Byte()))
        InitializeComponent()
        Me.FilePath = filePath
        invApp = app
        ThumbnailsDict = thumbnails
        ' pozwala na Binding="{Binding ...}" i ItemsSource="{Binding ...}"
        Me.DataContext = Me

        ' Domyślna nazwa = nazwa pliku bez rozszerzenia
        txtDisplayName.Text = System.IO.Path.GetFileNameWithoutExtension(filePath)

        ' Miniatura z cache; jeśli brak -> placeholder
        Try
            Dim thumb As Byte() = Nothing
            If ThumbnailsDict IsNot Nothing Then
                ' First lookup uses the exact path string as given; a path spelled differently,
                ' for example with other casing, falls through to the file-name lookup below.
                If Not String.IsNullOrWhiteSpace(filePath) Then ThumbnailsDict.TryGetValue(filePath, thumb)
                If (thumb Is Nothing OrElse thumb.Length = 0) Then
                    Dim fn = System.IO.Path.GetFileName(filePath)
                    If Not String.IsNullOrWhiteSpace(fn) Then ThumbnailsDict.TryGetValue(fn, thumb)
                End If
            End If
            If thumb IsNot Nothing AndAlso thumb.Length > 0 Then
                ' A decode failure jumps to the empty Catch, leaving Source unset so the
                ' placeholder branch below still runs.
                imgPreview.Source = BytesToBitmapImage(thumb)
            End If
        Catch
            ' pomijamy – pokażemy placeholder
        End Try

        If imgPreview.Source Is Nothing Then
            Dim tg As ThumbnailGenerator = New ThumbnailGenerator(invApp)
            imgPreview.Source = BytesToBitmapImage(tg.GetPlaceholderImageBytes())
        End If

        ' ===== Załaduj indeks 3 kategorii z istniejącego ROBO_LIBRARY =====
        LoadTagIndexFromLibrary()
        PopulatePrimary()
        ' start: najpierw wybór primary
        cmbSecondary.IsEnabled = False
        cmbTertiary.IsEnabled = False

        ' Zdarzenia kaskady
        AddHandler cmbPrimary.SelectionChanged, AddressOf cmbPrimary_Changed
        AddHandler cmbSecondary.SelectionChanged, AddressOf cmbSecondary_SelectionChanged

        ' Enter = OK (bez Shift)
        AddHandler txtInput.KeyDown,
        Sub(s, eArgs)
            ' Only plain Enter submits; Shift+Enter is left to the text box. Ok_Click is called
            ' with Nothing arguments, which it does not use.
            If eArgs.Key = Key.Enter AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) = 0 Then
                eArgs.Handled = True
                Ok_Click(Nothing, Nothing)
            End If
        End Sub

        ' Handlery do podpowiedzi; UPPERCASE
        AttachEditableHandlers(cmbPrimary)
        AttachEditableHandlers(cmbSecondary)
        AttachEditableHandlers(cmbTertiary)

        ' Runs in the preview (tunnelling) phase, so Enter is marked handled before the combo or
        ' its inner text box processes it.
        AddHandler cmbPrimary.PreviewKeyDown, AddressOf SuppressEnter
        AddHandler cmbSecondary.PreviewKeyDown, AddressOf SuppressEnter
        AddHandler cmbTertiary.PreviewKeyDown, AddressOf SuppressEnter

    End Sub
    Private Sub AttachEditableHandlers(cb As ComboBox)
        ' Editable combo boxes raise TextChanged from their internal TextBox; listening on the
        ' combo catches it as it bubbles up.
        cb.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf Combo_EditableTextChanged))
    End Sub

    ''' <summary>
    ''' Returns Nothing when the configured folder is blank or missing. Otherwise the name defaults
    ''' to ROBO_LIBRARY.mycc and gets .mycc appended if absent, so "LIB" becomes "LIB.mycc" while
    ''' "lib.MYCC" is kept.
    ''' </summary>
    Private Function LibraryFilePath() As String
        Dim libDir As String = My.Settings.ROBO_LIBRARY_PATH
        If String.IsNullOrWhiteSpace(libDir) OrElse Not Directory.Exists(libDir) Then Return Nothing
        Dim libName = My.Settings.ROBO_LIBRARY_FILE_NAME
        If String.IsNullOrWhiteSpace(libName) Then libName = "ROBO_LIBRARY.mycc"
        libName = libName.Trim()
        If Not libName.EndsWith(".mycc", StringComparison.OrdinalIgnoreCase) Then libName &= ".mycc"
        Return System.IO.Path.Combine(libDir, libName)
    End Function

    ''' <summary>
    ''' The library is read as a ZIP whose "data.json" entry holds a JSON array of LibraryItem. Any
    ''' failure is swallowed, so the index keeps whatever was added before the error, possibly
    ''' nothing.
    ''' </summary>
    Private Sub LoadTagIndexFromLibrary()
        Try
            Dim libFile = LibraryFilePath()
            If String.IsNullOrEmpty(libFile) OrElse Not File.Exists(libFile) Then Return

            Using zip As ZipArchive = ZipFile.Open(libFile, ZipArchiveMode.Read)
                Dim jsonEntry = zip.GetEntry("data.json")
                If jsonEntry Is Nothing Then Return

                Dim items As List(Of LibraryItem)
                Using sr As New StreamReader(jsonEntry.Open())
                    items = JsonConvert.DeserializeObject(Of List(Of LibraryItem))(sr.ReadToEnd())
                End Using
                If items Is Nothing Then Return

                For Each it In items
                    If it Is Nothing OrElse it.Tags Is Nothing OrElse it.Tags.Count = 0 Then Continue For
                    ' Example: Tags [" motor ", "ac", "3 phase"] adds MOTOR to primaries, AC under
                    ' MOTOR, and 3 PHASE under the pair (MOTOR, AC). A blank first tag blocks the
                    ' deeper levels, and a blank second tag blocks the third.
                    Dim pKey = Norm(it.Tags(0))
                    If pKey <> "" Then primarySet.Add(pKey)
                    If it.Tags.Count >= 2 Then
                        Dim s1 = Norm(it.Tags(1))
                        If pKey <> "" AndAlso s1 <> "" Then
                            If Not secondaryByPrimary.ContainsKey(pKey) Then secondaryByPrimary(pKey) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            secondaryByPrimary(pKey).Add(s1)
                            If it.Tags.Count >= 3 Then
                                Dim t1 = Norm(it.Tags(2))
                                If t1 <> "" Then
                                    Dim key = Tuple.Create(pKey, s1)
                                    If Not tertiaryByPair.ContainsKey(key) Then tertiaryByPair(key) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                    tertiaryByPair(key).Add(t1)
                                End If
                            End If
                        End If
                    End If
                Next
            End Using
        Catch
            ' cicho ignoruj
        End Try
    End Sub

    ''' <summary>
    ''' Counts typed text as a value, so a new category not in the index still qualifies.
    ''' </summary>
    Private Function HasRealValue(cb As ComboBox) As Boolean
        If cb Is Nothing Then Return False
        Return cb.SelectedIndex >= 0 OrElse Not String.IsNullOrWhiteSpace(cb.Text)
    End Function

    Private Sub PopulatePrimary()
        Dim items = primarySet.OrderBy(Function(x) x).ToList()
        cmbPrimary.ItemsSource = items
    End Sub


    Private Sub RefreshSecondary()
        ' Without a primary both lower boxes are emptied and disabled, keeping the cascade from
        ' holding stale choices.
        If Not HasRealValue(cmbPrimary) Then
            cmbSecondary.ItemsSource = New List(Of String)()
            cmbSecondary.IsEnabled = False
            cmbTertiary.ItemsSource = New List(Of String)()
            cmbTertiary.IsEnabled = False
            Exit Sub
        End If

        Dim p = Norm(cmbPrimary.Text)
        If secondaryByPrimary.ContainsKey(p) Then
            cmbSecondary.ItemsSource = secondaryByPrimary(p).OrderBy(Function(x) x).ToList()
        Else
            cmbSecondary.ItemsSource = New List(Of String)()
        End If

        ' Enabled even when the primary is unknown and the list is empty, so a new secondary can
        ' be typed. The tertiary level is always reset because its key depends on the secondary.
        cmbSecondary.IsEnabled = True
        cmbTertiary.ItemsSource = New List(Of String)()
        cmbTertiary.IsEnabled = False
    End Sub

    Private Sub RefreshTertiary()
        ' The secondary must have a value as well, because the tertiary lookup key is the
        ' normalized (primary, secondary) pair.
        If Not HasRealValue(cmbPrimary) OrElse Not HasRealValue(cmbSecondary) Then
            cmbTertiary.ItemsSource = New List(Of String)()
            cmbTertiary.IsEnabled = False
            Exit Sub
        End If

        Dim p = Norm(cmbPrimary.Text)
        Dim s1 = Norm(cmbSecondary.Text)
        Dim key = Tuple.Create(p, s1)

        If tertiaryByPair.ContainsKey(key) Then
            cmbTertiary.ItemsSource = tertiaryByPair(key).OrderBy(Function(x) x).ToList()
        Else
            cmbTertiary.ItemsSource = New List(Of String)()
        End If
        cmbTertiary.IsEnabled = True
        ' UWAGA: bez Focus(), bez automatycznego IsDropDownOpen
    End Sub

    ' Kaskada – primary
    Private Sub cmbPrimary_Changed(sender As Object, e As SelectionChangedEventArgs)
        ' RefreshSecondary already clears and disables the tertiary box; the repeat below does the
        ' same again.
        RefreshSecondary()
        cmbTertiary.ItemsSource = New List(Of String)()
        cmbTertiary.IsEnabled = False
    End Sub
    Private Sub Combo_EditableTextChanged(sender As Object, e As TextChangedEventArgs)
        Dim tb As TextBox = TryCast(e.OriginalSource, TextBox)
        If tb Is Nothing Then Exit Sub

        ' ComboBox, którego TextBox zmienił wartość
        Dim cb As ComboBox = FindAncestor(Of ComboBox)(tb)
        If cb Is Nothing Then Exit Sub

        ' UPPERCASE z zachowaniem kursora
        Dim oldText = tb.Text
        Dim up = oldText.ToUpperInvariant()
        If up <> oldText Then
            Dim pos = tb.SelectionStart
            tb.Text = up
            tb.SelectionStart = Math.Min(pos, tb.Text.Length)
        End If

        ' Kaskady – zero focusu/otwierania
        If cb Is cmbPrimary Then
            RefreshSecondary()
            cmbTertiary.ItemsSource = New List(Of String)()
            cmbTertiary.IsEnabled = False
        ElseIf cb Is cmbSecondary Then
            RefreshTertiary()
        ElseIf cb Is cmbTertiary Then
            ' nic – wpis może być dodatkowy, ale nie jest walidowany
        End If
    End Sub

    ''' <summary>
    ''' Checks the start element itself before walking up the visual tree, and returns Nothing if
    ''' the root is reached without a match.
    ''' </summary>
    Private Shared Function FindAncestor(Of T As DependencyObject)(start As DependencyObject) As T
        Dim current = start
        While current IsNot Nothing
            If TypeOf current Is T Then Return CType(current, T)
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

    Private Sub cmbSecondary_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        RefreshTertiary()
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string, which callers treat as "no value"; otherwise it trims and
    ''' upper-cases with invariant culture.
    ''' </summary>
    Private Shared Function Norm(s As String) As String
        If s Is Nothing Then Return ""
        Return s.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' A secondary is taken whenever it has a value. A tertiary is taken only while its box is
    ''' enabled, which requires both higher levels to have values.
    ''' </summary>
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        ' OK jest tylko gdy:
        ' - nazwa wyświetlana niepusta
        ' - opis niepusty
        ' - primary wybrane/wpisane

        Dim hasName = Not String.IsNullOrWhiteSpace(txtDisplayName.Text)
        Dim hasDesc = Not String.IsNullOrWhiteSpace(txtInput.Text)
        Dim hasPrimary = HasRealValue(cmbPrimary)

        If hasName AndAlso hasDesc AndAlso hasPrimary Then
            ' wszystko OK → zapisz i zamknij
            ResponseDisplayName = txtDisplayName.Text.Trim()
            ResponseText = txtInput.Text

            Dim selected As New List(Of String)
            If HasRealValue(cmbPrimary) Then selected.Add(Norm(cmbPrimary.Text))
            If HasRealValue(cmbSecondary) Then selected.Add(Norm(cmbSecondary.Text))
            If cmbTertiary.IsEnabled AndAlso HasRealValue(cmbTertiary) Then selected.Add(Norm(cmbTertiary.Text))
            ResponseTags = selected

            ' Setting DialogResult closes a window shown with ShowDialog; Close follows
            ' afterwards.
            Me.DialogResult = True
            Me.Close()
        Else
            ' Dialog tylko informuje, nie zapisuje
            Dim missing As New List(Of String)
            If Not hasName Then missing.Add("nazwę w bibliotece")
            If Not hasDesc Then missing.Add("opis elementu")
            If Not hasPrimary Then missing.Add("główną kategorię")

            ' With several gaps the names are joined with " i ", for example two missing fields
            ' give "Uzupełnij: A i B.".
            MessageBox.Show("Uzupełnij: " & String.Join(" i ", missing) & ".", "Brak danych", MessageBoxButton.OK, MessageBoxImage.Exclamation)

            ' focus na najbliższym braku
            If Not hasName Then
                txtDisplayName.Focus()
            ElseIf Not hasDesc Then
                txtInput.Focus()
            ElseIf Not hasPrimary Then
                cmbPrimary.Focus()
                cmbPrimary.IsDropDownOpen = True
            End If
        End If
    End Sub


    Private Sub SuppressEnter(sender As Object, e As KeyEventArgs)
        ' Zabij Enter globalnie dla ComboBoxów
        If e.Key = Key.Enter Then e.Handled = True
    End Sub


    ' Konwersja miniatury z pamięci
    Private Shared Function BytesToBitmapImage(bytes As Byte()) As BitmapImage
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Dim bmp As New BitmapImage()
        ' OnLoad reads the whole stream during EndInit, so disposing the MemoryStream right after
        ' is fine. Freeze then makes the bitmap immutable and usable from other threads.
        Using ms As New MemoryStream(bytes)
            bmp.BeginInit()
            bmp.CacheOption = BitmapCacheOption.OnLoad
            bmp.CreateOptions = BitmapCreateOptions.None
            bmp.StreamSource = ms
            bmp.EndInit()
        End Using
        bmp.Freeze()
        Return bmp
    End Function

End Class
