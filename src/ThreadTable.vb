' Turns a measured minor (core) diameter into an ISO metric thread designation. It uses a table of
' nominal diameter, pitch and a preferred flag, with coarse-pitch rows first and then fine-pitch
' rows. Rows are tried in table order and the first one whose basic minor diameter lies within
' MatchTolMm wins.
Imports System.Globalization

Public NotInheritable Class ThreadTable
    ''' <summary>
    ''' Allowed difference in millimetres on either side of the computed minor diameter.
    ''' </summary>
    Public Const MatchTolMm As Double = 0.006

    ' M, pitch p, preferowany hint
    Private Shared ReadOnly Metric As Double()() = {
        New Double() {1.6, 0.35, 1}, New Double() {2.0, 0.4, 1}, New Double() {2.5, 0.45, 1},
        New Double() {3.0, 0.5, 1}, New Double() {3.5, 0.6, 1}, New Double() {4.0, 0.7, 1},
        New Double() {5.0, 0.8, 1}, New Double() {6.0, 1.0, 1}, New Double() {8.0, 1.25, 1},
        New Double() {10.0, 1.5, 1}, New Double() {12.0, 1.75, 1}, New Double() {14.0, 2.0, 1},
        New Double() {16.0, 2.0, 1}, New Double() {18.0, 2.5, 1}, New Double() {20.0, 2.5, 1},
        New Double() {22.0, 2.5, 1}, New Double() {24.0, 3.0, 1}, New Double() {27.0, 3.0, 1},
        New Double() {30.0, 3.5, 1}, New Double() {33.0, 3.5, 1}, New Double() {36.0, 4.0, 1},
        New Double() {42.0, 4.5, 1}, New Double() {48.0, 5.0, 1},
        New Double() {8.0, 1.0, 0}, New Double() {10.0, 1.0, 0}, New Double() {10.0, 1.25, 0},
        New Double() {12.0, 1.0, 0}, New Double() {12.0, 1.25, 0}, New Double() {12.0, 1.5, 0},
        New Double() {14.0, 1.5, 0}, New Double() {16.0, 1.5, 0}, New Double() {18.0, 1.5, 0},
        New Double() {20.0, 1.5, 0}, New Double() {20.0, 2.0, 0}, New Double() {22.0, 1.5, 0},
        New Double() {24.0, 1.5, 0}, New Double() {24.0, 2.0, 0}
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' On a match, designation is set and the result is True. Otherwise designation stays Nothing
    ''' and the result is False. For example, 8.376 matches M10x1.5: 10 − 1.0825317547·1.5 ≈ 8.3762,
    ''' which is within 0.006.
    ''' </summary>
    Public Shared Function TryMatchMinorDiameter(diameterMm As Double, ByRef designation As String) As Boolean
        designation = Nothing
        For Each row In Metric
            Dim d = row(0), pitch = row(1)
            ' D1 dla ISO metric: D - 1.0825*P
            Dim D1 = d - (1.0825317547 * pitch)
            If Math.Abs(diameterMm - D1) <= MatchTolMm Then
                Dim Ds = d.ToString(CultureInfo.InvariantCulture)
                ' Rows flagged 1 are written without pitch ("M10"). Rows flagged 0 include it in
                ' invariant culture ("M10x1.25"), so the decimal point never becomes a comma.
                designation = If(row(2) > 0.5, (String.Concat("M", Ds)), (String.Concat("M", Ds, "x", pitch.ToString(CultureInfo.InvariantCulture))))
                Return True
            End If
        Next
        Return False
    End Function
End Class
