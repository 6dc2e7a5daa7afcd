Imports Inventor

''' <summary>
''' Wiersz My.Settings.TemplateBindingList dla biblioteki materiałów (format jak w
''' OknoTemplateBindingEditor: 1 wiersz = 1 linia, pola rozdzielone ';' lub ',').
''' </summary>
Public NotInheritable Class TemplateBindingResolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Wiersz aktywnej biblioteki materiałów aktywnego projektu; Nothing bez aplikacji.
    ''' </summary>
    Public Shared Function ResolveForInventor(app As Inventor.Application) As TemplateBindingRow
        If app Is Nothing Then Return Nothing
        Return ResolveByMaterialLibrary(app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name)
    End Function

    ''' <summary>
    ''' Pierwszy wiersz, którego Col1 (nazwa .adsklib bez katalogu i rozszerzenia) równa się nazwie
    ''' biblioteki bez rozróżniania wielkości liter; bez takiego wiersza pierwszy wiersz "_"
    ''' (dowolna biblioteka); bez obu Nothing.
    ''' </summary>
    Public Shared Function ResolveByMaterialLibrary(materialLibraryName As String) As TemplateBindingRow
        Dim key As String = NormalizujKlucz(materialLibraryName)
        Dim fallback As TemplateBindingRow = Nothing

        For Each row In WczytajWiersze(My.Settings.TemplateBindingList)
            Dim rowKey As String = NormalizujKlucz(row.Col1)
            If key <> "" AndAlso String.Equals(rowKey, key, StringComparison.OrdinalIgnoreCase) Then Return row
            If fallback Is Nothing AndAlso rowKey = "_" Then fallback = row
        Next
        Return fallback
    End Function

    Private Shared Function WczytajWiersze(raw As String) As List(Of TemplateBindingRow)
        Dim result As New List(Of TemplateBindingRow)
        If String.IsNullOrWhiteSpace(raw) Then Return result

        For Each line In raw.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = Text.RegularExpressions.Regex.Split(line, "[;,]").Select(Function(p) p.Trim()).ToArray()
            If parts.Length < 2 Then Continue For
            Dim pole As Func(Of Integer, String) = Function(i) If(parts.Length > i, parts(i), "")
            result.Add(New TemplateBindingRow With {
                .Col1 = pole(0), .Col2 = pole(1), .Col3 = pole(2), .Col4 = pole(3),
                .Col5 = pole(4), .Col6 = pole(5), .Col7 = pole(6), .Col8 = pole(7),
                .CentermarkStyleName = pole(8), .CentermarkLayerName = pole(9),
                .HoleTableStyleName = pole(10), .HoleTableLayerName = pole(11),
                .PartsListSortColumnTitle = pole(12),
                .PartsListSortAscending = Not {"false", "0", "nie", "no"}.Contains(pole(13).ToLowerInvariant()),
                .LaserDxfLayers = pole(14)
            })
        Next
        Return result
    End Function

    Private Shared Function NormalizujKlucz(raw As String) As String
        Dim v = If(raw, "").Trim()
        Try
            v = IO.Path.GetFileName(v)
        Catch
        End Try
        If v.EndsWith(".adsklib", StringComparison.OrdinalIgnoreCase) Then v = IO.Path.GetFileNameWithoutExtension(v)
        Return v.Trim()
    End Function
End Class
