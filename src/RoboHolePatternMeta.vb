''' <summary>
''' Supplies the list of hole patterns and, for each pattern, a caption, a tooltip and a button
''' label, all worked out from the pattern value alone with no shared state.
''' </summary>
Public NotInheritable Class RoboHolePatternMeta

    Private Sub New()
    End Sub

    Public Shared Function Values() As IReadOnlyList(Of RoboHolePattern)
        ' Enum.GetValues returns members sorted by their underlying value, so the list follows
        ' that order rather than declaration order.
        Dim arr = [Enum].GetValues(GetType(RoboHolePattern))
        Dim list As New List(Of RoboHolePattern)(arr.Length)

        For Each v In arr
            list.Add(DirectCast(v, RoboHolePattern))
        Next

        Return list
    End Function

    Public Shared Function Caption(p As RoboHolePattern) As String
        Select Case p
            Case RoboHolePattern.Wzor1
                Return "METODA OFFSETU"
            Case RoboHolePattern.Wzor2
                Return "METODA CENTERLINE"
            Case RoboHolePattern.Wzor3
                Return "METODA LINI"
            Case RoboHolePattern.FromSketch
                Return "METODA SZKICU"
            Case Else
                Return p.ToString()
        End Select
    End Function

    Public Shared Function ToolTip(p As RoboHolePattern) As String
        Select Case p
            Case RoboHolePattern.Wzor1
                Return "Offset + 4 rogi + 2 kołki"
            Case RoboHolePattern.Wzor2
                Return "Linie środków + 4 punkty (M8/Ø8H7)"
            Case RoboHolePattern.Wzor3
                Return "Punkty na linii miedzy dwoma krawedziami równoległymi do trzeciej"
            Case RoboHolePattern.FromSketch
                Return "Wybór punktów i okręgów z istniejącego szkicu 2D na target face"
            ' A pattern without a branch gets an empty tooltip, not its name as in Caption.
            Case Else
                Return ""
        End Select
    End Function

    Public Shared Function ButtonText(p As RoboHolePattern) As String
        ' The label is the pattern's underlying integer as text, so a pattern whose value is 3
        ' shows "3".
        Return CInt(p).ToString()
    End Function

End Class
