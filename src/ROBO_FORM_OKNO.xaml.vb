' A WPF dialog for picking drawing notes 6 and 7 from fixed lists, typing a free-text note 8 and
' choosing a corner code. ZaladujZDokumentu reads UWAGA6, UWAGA7, UWAGA8 and UWAGA_ROG from the
' drawing's user-defined property set and preselects the matching entries, filling the lists first
' if needed. Akceptuj copies the choices into the public properties and sets DialogResult, and the
' caller reads those properties once the dialog closes. Corner codes are always reduced to LD, LG,
' PG or PD, with LD as the fallback.
Imports System.Windows
Imports System.Windows.Controls
Imports Inventor

Public Class ROBO_FORM_OKNO
    Inherits Window

    Public Property Uwaga6 As String
    Public Property Uwaga7 As String
    Public Property Uwaga8 As String
    ''' <summary>
    ''' This value stays "LD" unless Akceptuj runs, so a cancelled dialog still reports "LD".
    ''' </summary>
    Public Property RogUwag As String = "LD"

    'Konstruktor
    Public Sub New()
        InitializeComponent()
    End Sub

    'Przygotowuje listy rozwijane
    Public Sub UstawListy()
        ' The first entry, a single space, is the blank choice, and Akceptuj returns that same " "
        ' when nothing is selected.
        cbUwaga6.ItemsSource = New List(Of String) From {
            " ",
            "6. Pod otwory M10x1,5 wkręcić ""na kleju"" tuleje gwintowane M10x1,5/M6",
            "6. Pod otwory M12x1,5 wkręcić ""na kleju"" tuleje gwintowane M12x1,5/M8",
            "6. Pod otwory M14x1,5 wkręcić ""na kleju"" tuleje gwintowane M14x1,5/M10",
            "6. Pod otwory M16x1,5 wkręcić ""na kleju"" tuleje gwintowane M16x1,5/M12",
            "6. Wykonać wg modelu 3D",
            "6. Wykonać wg profilu 2D"
        }
        cbUwaga7.ItemsSource = New List(Of String) From {
            " ",
            "7. Pod otwory M10x1,5 wkręcić ""na kleju"" tuleje gwintowane M10x1,5/M6",
            "7. Pod otwory M12x1,5 wkręcić ""na kleju"" tuleje gwintowane M12x1,5/M8",
            "7. Pod otwory M14x1,5 wkręcić ""na kleju"" tuleje gwintowane M14x1,5/M10",
            "7. Pod otwory M16x1,5 wkręcić ""na kleju"" tuleje gwintowane M16x1,5/M12",
            "7. Wykonać wg modelu 3D",
            "7. Wykonać wg profilu 2D"
        }

        cbRogUwag.ItemsSource = New List(Of RogItem) From {
            New RogItem With {.Tag = "LD", .Nazwa = "Lewy dół"},
            New RogItem With {.Tag = "LG", .Nazwa = "Lewy górny"},
            New RogItem With {.Tag = "PG", .Nazwa = "Prawy górny"},
            New RogItem With {.Tag = "PD", .Nazwa = "Prawy dół"}
        }
        ' The list shows Nazwa, while SelectedValue works in Tag codes, so setting "LD" selects
        ' "Lewy dół".
        cbRogUwag.DisplayMemberPath = "Nazwa"
        cbRogUwag.SelectedValuePath = "Tag"
        cbRogUwag.SelectedValue = "LD"
    End Sub

    'Przepisuje i zamyka
    Public Sub Akceptuj()
        ' The null-conditional call yields Nothing when no item is selected, and the If then
        ' replaces it with " ".
        Uwaga6 = If(cbUwaga6.SelectedItem?.ToString(), " ")
        Uwaga7 = If(cbUwaga7.SelectedItem?.ToString(), " ")
        ' Only trimming happens here, because the number prefix is stripped at load time.
        Uwaga8 = tbUwaga8.Text.Trim()
        'Uwaga_rog
        RogUwag = TryCast(cbRogUwag.SelectedValue, String)
        ' This guards against no selection, because every list item's Tag is already a valid code.
        If RogUwag Is Nothing Then RogUwag = "LD"
        RogUwag = RogUwag.Trim().ToUpperInvariant()

        'Zabezpieczenie
        If RogUwag <> "LD" AndAlso RogUwag <> "LG" AndAlso RogUwag <> "PG" AndAlso RogUwag <> "PD" Then
            RogUwag = "LD"
        End If

        ' Setting DialogResult closes a window shown with ShowDialog, and ShowDialog then returns
        ' this value.
        DialogResult = True
    End Sub

    'Anulowanie
    Public Sub Anuluj()
        DialogResult = False
    End Sub

    'Przyciski
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        Akceptuj()
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        Anuluj()
    End Sub
    Public Sub ZaladujZDokumentu(drawingDoc As DrawingDocument)
        If drawingDoc Is Nothing Then Return

        Dim propSet As PropertySet = Nothing
        Try
            ' Item throws when the set is absent, so the catch returns and the controls keep their
            ' current state.
            propSet = drawingDoc.PropertySets.Item("Inventor User Defined Properties")
        Catch
            Return 'Brak zestawu ustawień
        End Try

        Dim u6 As String = PropertyHelper.PobierzPropertyBezpiecznie(propSet, "UWAGA6", " ")
        Dim u7 As String = PropertyHelper.PobierzPropertyBezpiecznie(propSet, "UWAGA7", " ")
        Dim u8 As String = PropertyHelper.PobierzPropertyBezpiecznie(propSet, "UWAGA8", " ")

        'Zabezpieczenie gdyby lista nie była załadowana
        If cbUwaga6.ItemsSource Is Nothing OrElse cbUwaga7.ItemsSource Is Nothing OrElse cbRogUwag.ItemsSource Is Nothing Then
            UstawListy()
        End If

        'Domyślna pusta pozycja
        cbUwaga6.SelectedIndex = 0
        cbUwaga7.SelectedIndex = 0

        'Jeżeli w pliku istnieje zapisana "Uwaga" to ustawia ją jako wybraną
        cbUwaga6.SelectedItem = FindInCombo(cbUwaga6, u6)
        cbUwaga7.SelectedItem = FindInCombo(cbUwaga7, u7)

        'TextBox8 - usunięcie prefiksu "6./7./8."
        tbUwaga8.Text = System.Text.RegularExpressions.Regex.Replace(u8, "^\s*[678]\.\s*", "")

        'Uwaga_rog
        Dim rog = PropertyHelper.PobierzPropertyBezpiecznie(propSet, "UWAGA_ROG", "LD").Trim().ToUpperInvariant()
        ' An unknown stored code such as "XX" falls back to "LD".
        If rog <> "LD" AndAlso rog <> "LG" AndAlso rog <> "PG" AndAlso rog <> "PD" Then rog = "LD"
        cbRogUwag.SelectedValue = rog
    End Sub
    ''' <summary>
    ''' Returns the first item whose trimmed text equals the trimmed value, ignoring case. Items
    ''' that are not strings compare as empty, and Nothing is returned when no item matches.
    ''' </summary>
    Private Function FindInCombo(cb As ComboBox, value As String) As Object
        If cb Is Nothing OrElse cb.Items Is Nothing Then Return Nothing
        Dim key = If(value, "").Trim()
        For Each it In cb.Items
            Dim s = TryCast(it, String)
            Dim t = If(s, "").Trim()
            If String.Equals(t, key, StringComparison.OrdinalIgnoreCase) Then Return it
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' Pairs a stored corner code with the name shown in the list.
''' </summary>
Public Class RogItem
    Public Property Tag As String
    Public Property Nazwa As String
End Class
