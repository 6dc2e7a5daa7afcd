''' <summary>
''' Progi tolerancji dopasowania osi otworów (mm).
''' </summary>
Public NotInheritable Class MatcherThresholds

    ''' <summary>
    ''' Millimetres, except PairingMaxAngleDeg in degrees; public fields may be changed per
    ''' instance.
    ''' </summary>
    Public AlignOkMm As Double = 0.02
    Public AlignErrorMm As Double = 0.1
    Public DowelDiaTolMm As Double = 0.05
    Public PairingRadiusMm As Double = 1.0
    Public PairingMaxAngleDeg As Double = 1.0
    Public MaxAxialGapMm As Double = 12.0
    Public CoverDistanceMm As Double = 10.0

End Class
