Imports Inventor

''' <summary>
''' Pomocnicze dla tabeli konturu wewnętrznego: zapis punktu arkusza w logu analizy przekrojów.
''' </summary>
Friend Module RoboInternalContourTableHelper

    ''' <summary>Example: (1.23456, 2) gives "(1.2346,2)"; Nothing gives "-".</summary>
    Friend Function PointText(p As Point2d) As String
        If p Is Nothing Then Return "-"
        Return "(" & Math.Round(p.X, 4).ToString("0.####", Globalization.CultureInfo.InvariantCulture) & "," &
               Math.Round(p.Y, 4).ToString("0.####", Globalization.CultureInfo.InvariantCulture) & ")"
    End Function

End Module
