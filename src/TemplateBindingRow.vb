''' <summary>
''' Holds one row of template binding settings as plain mutable properties with no validation, so
''' every string property stays Nothing until a caller sets it.
''' </summary>
Public Class TemplateBindingRow
    ''' <summary>
    ''' The eight columns are named only by position, so their meaning rests on the code that fills
    ''' and reads them.
    ''' </summary>
    Public Property Col1 As String
    Public Property Col2 As String
    Public Property Col3 As String
    Public Property Col4 As String
    Public Property Col5 As String
    Public Property Col6 As String
    Public Property Col7 As String
    Public Property Col8 As String
    Public Property CentermarkStyleName As String
    Public Property CentermarkLayerName As String
    Public Property HoleTableStyleName As String
    Public Property HoleTableLayerName As String
    Public Property PartsListSortColumnTitle As String
    ''' <summary>
    ''' Defaults to ascending when the setting is not given.
    ''' </summary>
    Public Property PartsListSortAscending As Boolean = True
    Public Property LaserDxfLayers As String
End Class
