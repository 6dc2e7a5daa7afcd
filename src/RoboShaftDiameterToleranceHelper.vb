Imports Inventor

''' <summary>
''' Tolerancja średnicy wałka z modelu. Krzywa rysunku prowadzi do krawędzi albo ściany modelu, a
''' te (jak w tabeli wycięć) do parametru otworu lub wymiaru łuku szkicu o tej średnicy. Parametr z
''' tolerancją inną niż domyślna daje tolerancję wymiaru. Dwie krzywe wskazujące różne tolerancje
''' to konflikt: wymiar zostaje bez tolerancji.
''' </summary>
Friend Module RoboShaftDiameterToleranceHelper

    ''' <summary>
    ''' Result of mapping a drawing curve to a model parameter. Fit carries the parameter and its
    ''' multiplier, and IsConflict is set only when two curves point to different tolerances.
    ''' </summary>
    Friend Class ShaftToleranceResolution
        Public Property Fit As RoboCutoutHoleTableAdapter.HoleFitResolution
        Public Property Source As String = ""
        Public Property IsConflict As Boolean
    End Class

    ''' <summary>
    ''' An edge goes to the hole-fit lookup and a face to the sketch-arc lookup. Any other geometry,
    ''' a thrown error, or a fit without SourceParameter gives Nothing, so a non-Nothing result
    ''' always has Fit.SourceParameter.
    ''' </summary>
    Friend Function ResolveFromDrawingCurve(curve As DrawingCurve, diameterCm As Double) As ShaftToleranceResolution
        If curve Is Nothing OrElse diameterCm <= 0.0 Then Return Nothing

        Dim fit As RoboCutoutHoleTableAdapter.HoleFitResolution = Nothing
        Try
            Dim geometry As Object = curve.ModelGeometry
            If TypeOf geometry Is Edge Then
                fit = RoboCutoutHoleTableAdapter.TryResolveFitFromEdge(DirectCast(geometry, Edge), diameterCm)
            ElseIf TypeOf geometry Is Face Then
                fit = RoboCutoutHoleTableAdapter.TryResolveSketchArcFitFromFace(DirectCast(geometry, Face), diameterCm)
            End If
        Catch
            fit = Nothing
        End Try

        If fit Is Nothing OrElse fit.SourceParameter Is Nothing Then Return Nothing
        Return New ShaftToleranceResolution With {.Fit = fit, .Source = fit.Source}
    End Function

    ''' <summary>
    ''' If one curve gives nothing, the other curve's result is returned as is. Both Nothing gives
    ''' Nothing.
    ''' </summary>
    Friend Function ResolveFromDrawingCurves(curveA As DrawingCurve, curveB As DrawingCurve, diameterCm As Double) As ShaftToleranceResolution
        Dim a = ResolveFromDrawingCurve(curveA, diameterCm)
        Dim b = ResolveFromDrawingCurve(curveB, diameterCm)
        If a Is Nothing Then Return b
        ' Two curves agree when they share the same parameter object or have equal tolerance keys.
        ' Two unreadable tolerances both give an empty key, so they also count as agreeing.
        If b Is Nothing OrElse a.Fit.SourceParameter Is b.Fit.SourceParameter OrElse ToleranceKey(a) = ToleranceKey(b) Then Return a
        ' The conflict keeps curve A's fit and joins both sources with "+", for example
        ' "hole+arc".
        Return New ShaftToleranceResolution With {.Fit = a.Fit, .Source = a.Source & "+" & b.Source, .IsConflict = True}
    End Function

    ''' <summary>Przenosi typ i wartości tolerancji parametru na wymiar; False gdy się nie da.</summary>
    Friend Function ApplyTolerance(dimObj As Object, resolution As ShaftToleranceResolution) As Boolean
        ' A conflict is refused here, so the dimension keeps no tolerance.
        If dimObj Is Nothing OrElse resolution Is Nothing OrElse resolution.IsConflict OrElse resolution.Fit Is Nothing Then Return False

        Try
            Dim tol As Tolerance = resolution.Fit.SourceParameter.Tolerance
            ' The multiplier scales only the numeric upper and lower values. Fit class strings are
            ' copied unchanged.
            Dim m As Double = resolution.Fit.ToleranceMultiplier
            Dim target As Object = dimObj.Tolerance

            Select Case CType(tol.ToleranceType, ToleranceTypeEnum)
                Case ToleranceTypeEnum.kSymmetricTolerance
                    target.SetToSymmetric(tol.Upper * m)
                Case ToleranceTypeEnum.kDeviationTolerance
                    target.SetToDeviation(tol.Upper * m, tol.Lower * m)
                Case ToleranceTypeEnum.kLimitsStackedTolerance, ToleranceTypeEnum.kLimitsLinearTolerance
                    ' The original limit type is passed through, so stacked and linear layouts
                    ' stay distinct.
                    target.SetToLimits(tol.ToleranceType, tol.Upper * m, tol.Lower * m)
                Case ToleranceTypeEnum.kLimitsFitsShowSizeTolerance, ToleranceTypeEnum.kLimitsFitsShowTolerance,
                     ToleranceTypeEnum.kLimitsFitsStackedTolerance, ToleranceTypeEnum.kLimitsFitsLinearTolerance
                    target.SetToFits(tol.ToleranceType, If(tol.HoleTolerance, ""), If(tol.ShaftTolerance, ""))
                ' Any tolerance type not listed above returns False and leaves the dimension's
                ' tolerance untouched.
                Case Else
                    Return False
            End Select
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the key from the type, the scaled upper and lower values, and the hole and shaft
    ''' classes, joined by "|". For example, upper 0.0015 with multiplier 10 gives "0.015". Values
    ''' that differ only below the sixth decimal compare as equal.
    ''' </summary>
    Private Function ToleranceKey(r As ShaftToleranceResolution) As String
        Try
            Dim tol As Tolerance = r.Fit.SourceParameter.Tolerance
            Return CInt(tol.ToleranceType).ToString() & "|" & (tol.Upper * r.Fit.ToleranceMultiplier).ToString("0.######") & "|" &
                   (tol.Lower * r.Fit.ToleranceMultiplier).ToString("0.######") & "|" & tol.HoleTolerance & "|" & tol.ShaftTolerance
        Catch
            Return ""
        End Try
    End Function

End Module
