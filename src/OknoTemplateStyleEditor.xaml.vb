Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Edits the style settings of one template binding row. When a drawing is open, its centermark
''' styles, hole table styles and layers are offered in the lists; any name may still be typed.
''' </summary>
Public Class OknoTemplateStyleEditor
    Inherits Window

    Private ReadOnly _row As TemplateBindingRow

    Public Sub New(app As Inventor.Application, row As TemplateBindingRow)
        InitializeComponent()
        _row = row

        Dim styles As Object = Nothing
        Try
            If app IsNot Nothing AndAlso TypeOf app.ActiveDocument Is Inventor.DrawingDocument Then styles = CType(app.ActiveDocument, Object).StylesManager
        Catch
        End Try
        FillNames(cbCentermarkStyle, styles, "CentermarkStyles")
        FillNames(cbHoleTableStyle, styles, "HoleTableStyles")
        FillNames(cbCentermarkLayer, styles, "Layers")
        FillNames(cbHoleTableLayer, styles, "Layers")

        cbCentermarkStyle.Text = row.CentermarkStyleName
        cbCentermarkLayer.Text = row.CentermarkLayerName
        cbHoleTableStyle.Text = row.HoleTableStyleName
        cbHoleTableLayer.Text = row.HoleTableLayerName
        txtSortColumn.Text = row.PartsListSortColumnTitle
        chkSortAscending.IsChecked = row.PartsListSortAscending
        txtLaserDxfLayers.Text = row.LaserDxfLayers

        AddHandler btnOk.Click, AddressOf Ok_Click
    End Sub

    ''' <summary>
    ''' Names of a StylesManager collection; a collection the document cannot give leaves the list
    ''' empty.
    ''' </summary>
    Private Shared Sub FillNames(combo As ComboBox, stylesManager As Object, collectionName As String)
        Dim names As New List(Of String)()
        Try
            If stylesManager IsNot Nothing Then
                For Each style As Object In CallByName(stylesManager, collectionName, CallType.Get)
                    names.Add(CStr(style.Name))
                Next
            End If
        Catch
        End Try
        combo.ItemsSource = names.Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(n) n).ToList()
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        _row.CentermarkStyleName = cbCentermarkStyle.Text.Trim()
        _row.CentermarkLayerName = cbCentermarkLayer.Text.Trim()
        _row.HoleTableStyleName = cbHoleTableStyle.Text.Trim()
        _row.HoleTableLayerName = cbHoleTableLayer.Text.Trim()
        _row.PartsListSortColumnTitle = txtSortColumn.Text.Trim()
        _row.PartsListSortAscending = chkSortAscending.IsChecked.GetValueOrDefault()
        _row.LaserDxfLayers = txtLaserDxfLayers.Text.Trim()
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
