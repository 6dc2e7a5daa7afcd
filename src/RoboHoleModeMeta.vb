''' <summary>
''' Gives the fixed display caption for each hole mode, one Select branch per known value.
''' </summary>
Public NotInheritable Class RoboHoleModeMeta

    Private Sub New()
    End Sub

    Public Shared Function Caption(m As RoboHoleMode) As String
        Select Case m
            Case RoboHoleMode.Otwor
                Return "OTWORY RZUTY"
            Case RoboHoleMode.Fasolka
                Return "FASOLKI/KLUCZE RZUTY"
            Case RoboHoleMode.Wzorce
                Return "OTWORY NOWE"
            Case RoboHoleMode.JoinMode
                Return "POŁĄCZENIE"
            Case RoboHoleMode.Insert
                Return "WSTAW NORMALIA"
            ' A mode without its own branch falls back to its enum member name, so it still shows
            ' readable text.
            Case Else
                Return m.ToString()
        End Select
    End Function

End Class
