Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json

Partial Public Class LibraryTagsDialog
    Inherits Window

    ' wynikowe wartości
    Public Property Tags As List(Of String)
    Public Property DescriptionText As String

    Private ReadOnly _libraryPath As String

    ' Bankowanie WSZYSTKICH dostępnych tagów po poziomach + relacje P->S i (P,S)->T
    Private primarySet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Case-insensitive sets merge "okna" and "Okna". The spelling seen first in the index is kept,
    ''' because Add does not replace an existing entry.
    ''' </summary>
    Private secondaryByPrimary As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The key is built by PairKey, e.g. " Okna " and "drzwi" give "OKNA|DRZWI", so lookups ignore
    ''' case and surrounding spaces.
    ''' </summary>
    Private tertiaryByPair As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase) ' klucz: "P|S"

    Public Sub New(fileName As String, currentDescription As String, currentTags As List(Of String), libraryPath As String)
        ' Bez parametrów Inventora
        InitializeComponent()

        _libraryPath = libraryPath

        ' Prefill nazwy pliku
        txtFileName.Text = fileName

        ' Pusta domyślna, ale przekazujemy jeżeli cokolwiek jest
        txtDescription.Text = If(currentDescription, String.Empty)

        ' Wczytaj istniejące tagi z library (wszystkie dostępne)
        LoadTagIndexFromLibrary()

        ' Ustawienie Primary
        PopulatePrimary()

        ' Ustawienie wartości początkowych wg przekazanych tagów
        SetInitialTags(currentTags)

        ' Handlery zmian
        AddHandler cmbPrimary.SelectionChanged, AddressOf cmbPrimary_Changed
        ' The handlers are attached only after SetInitialTags, so the prefill does not fire them.
        ' That is why SetInitialTags calls UpdateSecondary and UpdateTertiary itself.
        AddHandler cmbSecondary.SelectionChanged, AddressOf cmbSecondary_Changed
        ' Edytowalne – listujemy po wpisywaniu
        AttachEditableHandlers(cmbPrimary)
        AttachEditableHandlers(cmbSecondary)
        AttachEditableHandlers(cmbTertiary)

        ' OK / Cancel
        AddHandler btnOk.Click, AddressOf Ok_Click
        AddHandler btnCancel.Click, AddressOf Cancel_Click
    End Sub

    ' --- Wczytanie indeksu tagów z library.zip ---
    Private Sub LoadTagIndexFromLibrary()
        Try
            ' With no path or no file, all sets stay empty and the combos show no suggestions.
            If String.IsNullOrWhiteSpace(_libraryPath) OrElse Not File.Exists(_libraryPath) Then Return

            Using zip = ZipFile.Open(_libraryPath, ZipArchiveMode.Read)
                Dim entry = zip.GetEntry("data.json")
                If entry Is Nothing Then Return

                Dim allItems As List(Of LibraryItem)
                Using sr As New StreamReader(entry.Open())
                    ' A JSON "null" deserializes to Nothing, which is handled below.
                    allItems = JsonConvert.DeserializeObject(Of List(Of LibraryItem))(sr.ReadToEnd())
                End Using
                If allItems Is Nothing Then Return

                For Each it In allItems
                    ' Bierzemy tagi z dowolnego pliku
                    If it Is Nothing OrElse it.Tags Is Nothing OrElse it.Tags.Count = 0 Then Continue For

                    ' Only the first three tags of an item are indexed. A secondary is recorded
                    ' only under a non-empty primary, and a tertiary only under a non-empty pair.
                    Dim p = Norm(it.Tags(0))
                    If p <> "" Then primarySet.Add(p)

                    If it.Tags.Count >= 2 Then
                        Dim s = Norm(it.Tags(1))
                        If p <> "" AndAlso s <> "" Then
                            If Not secondaryByPrimary.ContainsKey(p) Then
                                secondaryByPrimary(p) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            End If
                            secondaryByPrimary(p).Add(s)

                            If it.Tags.Count >= 3 Then
                                Dim t = Norm(it.Tags(2))
                                If t <> "" Then
                                    Dim pair = PairKey(p, s)
                                    If Not tertiaryByPair.ContainsKey(pair) Then
                                        tertiaryByPair(pair) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                    End If
                                    tertiaryByPair(pair).Add(t)
                                End If
                            End If
                        End If
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Jak coś nie działa – po prostu nie podpowiadaj.
        End Try
    End Sub


    ' --- Wypełnianie Primary ---
    Private Sub PopulatePrimary()
        ' Primary to WSZYSTKIE istniejące tagi głównej kategorii
        cmbPrimary.ItemsSource = primarySet.OrderBy(Function(x) x).ToList()

        ' Na start: bez sugestii (czysty formularz). Nie przewidujemy żadnych wartości.
        cmbSecondary.ItemsSource = New List(Of String)()
        cmbTertiary.ItemsSource = New List(Of String)()
        cmbSecondary.IsEnabled = False
        cmbTertiary.IsEnabled = False
    End Sub

    ' --- Ustawienie wartości początkowych wg currentTags ---
    Private Sub SetInitialTags(currentTags As List(Of String))
        If currentTags Is Nothing Then currentTags = New List(Of String)()

        ' Primary ustawiamy jeżeli istnieje (ComboBox jest edytowalny)
        If currentTags.Count >= 1 Then
            ' The primary text must be set before UpdateSecondary, because that method reads
            ' cmbPrimary.Text.
            cmbPrimary.Text = Norm(currentTags(0))
        End If

        ' Secondary: odśwież i ustaw jeżeli pasuje do P
        UpdateSecondary()
        If currentTags.Count >= 2 Then
            ' The text is set whether or not it appears in the suggestion list.
            cmbSecondary.Text = Norm(currentTags(1))
        End If

        ' Tertiary: odśwież i ustaw jeżeli pasuje do (P,S)
        UpdateTertiary()
        If currentTags.Count >= 3 Then
            cmbTertiary.Text = Norm(currentTags(2))
        End If
    End Sub

    ' --- Primary zmienia się z listy (po wybraniu z rozwijanej) ---
    Private Sub cmbPrimary_Changed(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        UpdateSecondary()
    End Sub

    ' --- Secondary zmienia się z listy (po wybraniu z rozwijanej) ---
    Private Sub cmbSecondary_Changed(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        UpdateTertiary()
    End Sub

    ' ====== Handlery edycji (pozwolenie na wpisywanie i odświeżanie listy) ======
    Private Sub AttachEditableHandlers(cb As ComboBox)
        ' An editable ComboBox raises TextChanged from its inner TextBox, and the event bubbles up
        ' to here. Typed text refreshes the lists, while SelectionChanged covers only picks from
        ' the dropdown.
        cb.AddHandler(TextBoxBase.TextChangedEvent,
            New System.Windows.Controls.TextChangedEventHandler(AddressOf ComboTextChanged))
    End Sub

    Private Sub ComboTextChanged(sender As Object, e As TextChangedEventArgs)
        Dim tb = TryCast(e.OriginalSource, TextBox)
        ' If the source is not a TextBox, tb is Nothing and FindAncestor returns Nothing, so
        ' nothing is recalculated.
        Dim parentCombo = FindAncestor(Of ComboBox)(tb)
        If parentCombo Is cmbPrimary Then
            UpdateSecondary() ' przelicz listę S na podstawie wpisanego P
        ElseIf parentCombo Is cmbSecondary Then
            UpdateTertiary()  ' przelicz listę T na podstawie wpisanego S
        End If
    End Sub

    ' ====== Filtrowanie list SUGESTII (nigdy nie przewidujemy więcej niż historia) ======
    Private Sub UpdateSecondary()
        Dim p = Norm(cmbPrimary.Text)
        ' An empty primary disables both lower levels. Disabling does not clear text already typed
        ' there.
        If p = "" Then
            cmbSecondary.ItemsSource = New List(Of String)()
            cmbSecondary.IsEnabled = False
            cmbTertiary.ItemsSource = New List(Of String)()
            cmbTertiary.IsEnabled = False
            Return
        End If

        If secondaryByPrimary.ContainsKey(p) Then
            cmbSecondary.ItemsSource = secondaryByPrimary(p).OrderBy(Function(x) x).ToList()
        Else
            cmbSecondary.ItemsSource = New List(Of String)()
        End If
        ' Enabled even without history, so a new secondary can be typed.
        cmbSecondary.IsEnabled = True
        UpdateTertiary()
    End Sub

    Private Sub UpdateTertiary()
        Dim p = Norm(cmbPrimary.Text)
        Dim s = Norm(cmbSecondary.Text)
        If p = "" OrElse s = "" Then
            cmbTertiary.ItemsSource = New List(Of String)()
            cmbTertiary.IsEnabled = False
            Return
        End If

        Dim k = PairKey(p, s)
        If tertiaryByPair.ContainsKey(k) Then
            cmbTertiary.ItemsSource = tertiaryByPair(k).OrderBy(Function(x) x).ToList()
        Else
            cmbTertiary.ItemsSource = New List(Of String)()
        End If
        ' Enabled even without history, so a new tertiary can be typed.
        cmbTertiary.IsEnabled = True
    End Sub

    ' --- OK ---
    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        ' Checked before any result is assigned, so Tags and DescriptionText stay Nothing while
        ' the dialog remains open.
        If Norm(cmbPrimary.Text) = "" Then
            MessageBox.Show("Podaj przynajmniej kategorię główną.", "LORBETOR LIBRARY", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            cmbPrimary.Focus()
            Return
        End If

        ' Wynik tagów — akceptujemy dokładnie to, co jest w polach (nawet jeżeli wpisane ręcznie)
        Dim newTags As New List(Of String)()
        ' Blank fields are skipped, so the list holds 1 to 3 entries in field order.
        If Norm(cmbPrimary.Text) <> "" Then newTags.Add(Norm(cmbPrimary.Text))
        If Norm(cmbSecondary.Text) <> "" Then newTags.Add(Norm(cmbSecondary.Text))
        If Norm(cmbTertiary.Text) <> "" Then newTags.Add(Norm(cmbTertiary.Text))

        ' Opis (nazwa) na zapis do manifestu
        DescriptionText = (If(txtDescription.Text, String.Empty)).Trim()
        Tags = newTags

        ' DialogResult is the value ShowDialog returns to the caller.
        Me.DialogResult = True
        Me.Close()
    End Sub

    ' --- Cancel ---
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Tags and DescriptionText are left unassigned on cancel.
        Me.DialogResult = False
        Me.Close()
    End Sub

    ' --- Helpers ---

    Private Function Norm(value As String) As String
        ' Nothing becomes "" and whitespace is trimmed, e.g. "  Okna " gives "Okna".
        Return If(value, String.Empty).Trim()
    End Function

    Private Function PairKey(primary As String, secondary As String) As String
        Return Norm(primary).ToUpperInvariant() & "|" & Norm(secondary).ToUpperInvariant()
    End Function

    Private Function FindAncestor(Of T As DependencyObject)(start As DependencyObject) As T
        Dim current = start
        While current IsNot Nothing
            ' The start element itself is tested first, then each visual parent in turn.
            Dim typed = TryCast(current, T)
            If typed IsNot Nothing Then Return typed
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

End Class
