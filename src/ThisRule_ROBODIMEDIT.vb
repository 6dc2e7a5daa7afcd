' Lets the user pick dimensions on the active drawing and then writes one template's text and
' tolerance onto all of them. Start checks for a drawing and collects picks through
' SelectDrawingDimensions. It shows DimTemplateManager and calls ZastosujSzablon only when that
' dialog leaves a SelectedTemplate. The tolerance kind follows the template's ToleranceType text,
' and the numeric limits are parsed from TolUpper and TolLower.
Imports Inventor

''' <summary>
''' Reguła ROBO DIM EDIT:
''' Umożliwia seryjną zmianę tekstu oraz tolerancji wymiarów na rysunku złożeniowym lub części.
''' </summary>
Public Class ThisRule_ROBODIMEDIT

    Private ReadOnly _invApp As Inventor.Application
    Public Sub New(app As Inventor.Application)
        _invApp = app
    End Sub

    Public Sub Start()
        Dim oDrawing As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        If oDrawing Is Nothing Then
            MsgBox("Otwarty dokument nie jest rysunkiem.", vbCritical, "ROBO DIM EDIT")
            Exit Sub
        End If

        ' Wybór wymiarów
        Dim selectedDimensions As List(Of DrawingDimension) = SelectDrawingDimensions()
        ' An empty list means Esc on the first prompt or a failed pick, so nothing is shown or
        ' changed.
        If selectedDimensions.Count = 0 Then
            MsgBox("Nie wybrano żadnych wymiarów.", vbExclamation)
            Exit Sub
        End If

        ' Formularz Dim Manager
        Dim dimTemplateForm As New DimTemplateManager()
        dimTemplateForm.CurrentDimensions = selectedDimensions
        dimTemplateForm.WindowStartupLocation = System.Windows.WindowStartupLocation.Manual

        dimTemplateForm.ShowDialog()

        ' If the dialog closes without a template, every dimension stays as it was.
        If dimTemplateForm.SelectedTemplate Is Nothing Then Exit Sub
        ZastosujSzablon(selectedDimensions, dimTemplateForm.SelectedTemplate)
    End Sub

    ''' <summary>
    ''' The text is written before the tolerance, so each dimension gets the template text even when
    ''' the tolerance case changes nothing. A parse error partway through leaves the earlier
    ''' dimensions already changed.
    ''' </summary>
    Private Sub ZastosujSzablon(selectedDimensions As List(Of DrawingDimension), selectedTemplate As DimTemplate)
        ' Zastosowanie do wszystkich wybranych wymiarów
        For Each drawingDimension As DrawingDimension In selectedDimensions
            ' Sformatowany tekst
            drawingDimension.Text.FormattedText = selectedTemplate.Formatted

            ' Opcje tolerancji
            Select Case selectedTemplate.ToleranceType
                ' ToleranceType is matched as exact text. Any other value, empty included, falls
                ' to Case Else and resets the tolerance.
                Case "Odchyłki"
                    ' Commas become dots before parsing with the invariant culture.
                    ' Dividing by 10 turns millimetres into the centimetres the Inventor API uses,
                    ' e.g. "0.05" gives 0.005. An empty or non-numeric value throws here.
                    Dim GornaOdchyłka As Double = Double.Parse(selectedTemplate.TolUpper.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture) / 10
                    Dim DolnaOdchyłka As Double = Double.Parse(selectedTemplate.TolLower.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture) / 10
                    drawingDimension.Tolerance.SetToDeviation(GornaOdchyłka, DolnaOdchyłka)
                ' Only one fit string is used: TolUpper if it isn't empty, otherwise TolLower.
                ' With both empty the old tolerance stays.
                Case "Pasowanie"
                    If selectedTemplate.TolUpper <> "" Then
                        drawingDimension.Tolerance.SetToFits(ToleranceTypeEnum.kLimitsFitsStackedTolerance, selectedTemplate.TolUpper, "")
                    ElseIf selectedTemplate.TolLower <> "" Then
                        drawingDimension.Tolerance.SetToFits(ToleranceTypeEnum.kLimitsFitsStackedTolerance, "", selectedTemplate.TolLower)
                    End If
                Case "Symetria"
                    ' Only TolUpper is read, e.g. "0,1" becomes "0.1", then 0.01.
                    Dim GornaOdchyłka As Double = Double.Parse(selectedTemplate.TolUpper.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture) / 10
                    drawingDimension.Tolerance.SetToSymmetric(GornaOdchyłka)
                Case Else
                    drawingDimension.Tolerance.SetToDefault()
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Wybór wymiarów bez komponentów.
    ''' </summary>
    Private Function SelectDrawingDimensions() As List(Of DrawingDimension)
        ' Picks keep their order. A dimension picked twice appears twice and is simply edited
        ' twice.
        Dim selectedDimensions As New List(Of DrawingDimension)
        Dim oDrawingDoc As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        If oDrawingDoc Is Nothing Then Return selectedDimensions

        Dim highlightSet As HighlightSet = oDrawingDoc.CreateHighlightSet()
        Dim cmdManager = _invApp.CommandManager

        Dim pickingComponents As Boolean = True

        While pickingComponents
            Try
                Dim oDrawingDimension As DrawingDimension = TryCast(cmdManager.Pick(
                SelectionFilterEnum.kDrawingDimensionFilter,
                "Wybierz wymiar (ESC aby zakończyć)"
            ), DrawingDimension)

                ' A cancelled Pick gives Nothing. That, or any exception from Pick, ends the loop
                ' and keeps the picks made so far.
                If oDrawingDimension Is Nothing Then
                    pickingComponents = False
                Else
                    selectedDimensions.Add(oDrawingDimension)
                    highlightSet.AddItem(CType(oDrawingDimension, Object))
                End If

            Catch ex As Exception
                pickingComponents = False
            End Try
        End While
        ' The highlight marks the picks only during selection and is cleared before returning.
        highlightSet.Clear()
        Return selectedDimensions
    End Function

End Class
