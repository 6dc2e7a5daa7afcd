Imports System.Windows
Imports Inventor

''' <summary>
''' Lista szablonów wymiarów ROBO DIM EDIT (My.Settings.DimFullTextList). Nowy szablon tworzy
''' DimTemplateBuilder; wybrany szablon zwraca SelectedTemplate, a zamknięcie bez wyboru zostawia Nothing.
''' </summary>
Public Class DimTemplateManager

    ''' <summary>
    ''' Read only to show how many dimensions are selected.
    ''' </summary>
    Public Property CurrentDimensions As List(Of DrawingDimension)
    Public Property SelectedTemplate As DimTemplate

    Public Sub New()
        InitializeComponent()
        ' The list is reloaded from settings each time the window is created.
        lbTemplates.ItemsSource = DimTemplate.WczytajZUstawien()
        ' The count is shown on Loaded because callers set CurrentDimensions after the constructor
        ' has run.
        AddHandler Loaded, Sub() txtInfo.Text = "Wybrane wymiary: " & If(CurrentDimensions Is Nothing, 0, CurrentDimensions.Count)
    End Sub

    Private Sub BtnNew_Click(sender As Object, e As RoutedEventArgs)
        Dim builder As New DimTemplateBuilder With {.Owner = Me}
        ' If the builder is cancelled or closed, nothing is saved.
        If Not builder.ShowDialog().GetValueOrDefault() Then Return

        ' The templates are reloaded from settings, the new one is appended and everything is
        ' written back.
        Dim lista = DimTemplate.WczytajZUstawien()
        lista.Add(New DimTemplate With {.Formatted = builder.FormattedResult,
                                        .ToleranceType = builder.ToleranceType,
                                        .TolUpper = builder.TolUpper,
                                        .TolLower = builder.TolLower})
        DimTemplate.ZapiszDoUstawien(lista)
        ' Persists at once, so the template survives even if this window is later cancelled.
        My.Settings.Save()
        lbTemplates.ItemsSource = lista
        ' The new template was appended last, so the last index selects it.
        lbTemplates.SelectedIndex = lista.Count - 1
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As RoutedEventArgs)
        If lbTemplates.SelectedIndex < 0 Then Return
        Dim lista = DimTemplate.WczytajZUstawien()
        ' The index from the displayed list is applied to a fresh load. Both lists come from
        ' WczytajZUstawien in the same order.
        lista.RemoveAt(lbTemplates.SelectedIndex)
        DimTemplate.ZapiszDoUstawien(lista)
        My.Settings.Save()
        lbTemplates.ItemsSource = lista
    End Sub

    Private Sub BtnApply_Click(sender As Object, e As RoutedEventArgs)
        ' If nothing is selected this stays Nothing and the window stays open.
        SelectedTemplate = TryCast(lbTemplates.SelectedItem, DimTemplate)
        If SelectedTemplate Is Nothing Then
            MessageBox.Show("Wybierz szablon z listy.", "ROBO DIM EDIT", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        ' Setting DialogResult tells ShowDialog's caller that a template was chosen.
        DialogResult = True
        Close()
    End Sub
End Class

''' <summary>
''' Jeden szablon wymiaru: tekst z &lt;DimensionValue/&gt; oraz tolerancja w postaci z DimTemplateBuilder.
''' W ustawieniach jeden szablon to jedna linia "Typ;Górna;Dolna;Tekst" (tekst na końcu, więc może zawierać ';').
''' </summary>
Public Class DimTemplate
    Public Property Formatted As String = ""
    Public Property ToleranceType As String = ""
    Public Property TolUpper As String = ""
    Public Property TolLower As String = ""

    Public Overrides Function ToString() As String
        ' The list shows each template with a sample value of 25.00 in place of the placeholder.
        Return Formatted.Replace("<DimensionValue/>", "25.00")
    End Function

    Public Shared Function WczytajZUstawien() As List(Of DimTemplate)
        Dim lista As New List(Of DimTemplate)
        ' Both line ending styles are accepted and blank lines are dropped. A setting of Nothing
        ' yields an empty list.
        For Each linia In If(My.Settings.DimFullTextList, "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Splits into at most four fields. For example, "T;0.1;0.05;R<DimensionValue/>;x"
            ' gives the text "R<DimensionValue/>;x".
            Dim pola = linia.Split(New Char() {";"c}, 4)
            ' Lines with fewer than three separators are ignored.
            If pola.Length < 4 Then Continue For
            lista.Add(New DimTemplate With {.ToleranceType = pola(0), .TolUpper = pola(1), .TolLower = pola(2), .Formatted = pola(3)})
        Next
        Return lista
    End Function

    Public Shared Sub ZapiszDoUstawien(lista As List(Of DimTemplate))
        ' Writes the fields in the same order that WczytajZUstawien reads them. The caller must
        ' still call My.Settings.Save.
        My.Settings.DimFullTextList = String.Join(vbCrLf, lista.Select(Function(t) String.Join(";", t.ToleranceType, t.TolUpper, t.TolLower, t.Formatted)))
    End Sub
End Class
