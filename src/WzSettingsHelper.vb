' Builds the WzSettings and RoboHolePatternParams objects from the state of a Toolbar_ROBOHOLE.
' Blank toolbar texts are replaced with fixed defaults, and most texts are trimmed and
' upper-cased. Screw and dowel specs are parsed from free text: ParseDowelSpec splits a diameter
' from a fit, and TryParseNominalMmFromSpec takes the first number it finds. When the selected
' connection kind is one of the three fitted kinds, the counterbore fit is forced to H7. For those
' kinds the tap depth expression is also recomputed from the screw's nominal size. A null toolbar
' yields defaults rather than an exception.
Imports System
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Module WzSettingsHelper

    Public Function ParseDowelSpec(dowelText As String) As (Double, String)
        ' Blank input returns the same defaults that are used when parsing fails: 8 mm and H7.
        If String.IsNullOrWhiteSpace(dowelText) Then Return (8.0, "H7")

        Dim cleaned As String = dowelText.Trim().Replace("Ø", "").Trim()
        ' The diameter sign is removed before splitting on spaces and tabs, so "Ø10 g6" yields the
        ' tokens "10" and "g6".
        Dim parts As String() = cleaned.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim diameter As Double = 8.0
        Dim fit As String = "H7"

        If Not (parts.Length < 1) Then
            ' A comma decimal becomes a dot so the invariant-culture parse accepts it, turning
            ' "6,5" into 6.5. An unparsable first token leaves the diameter at 8.0.
            Dim numText As String = parts(0).Replace(","c, "."c)
            Dim parsed As Double
            If Double.TryParse(numText,
                               System.Globalization.NumberStyles.Any,
                               System.Globalization.CultureInfo.InvariantCulture,
                               parsed) Then diameter = parsed
        End If
        ' The second token becomes the fit in upper case, so "Ø10 g6" gives (10, "G6"). Any
        ' further tokens are ignored.
        If Not (parts.Length < 2) Then fit = parts(1).Trim().ToUpperInvariant()

        Return (diameter, fit)
    End Function

    ''' <summary>Zwraca WzSettings z Toolbar_ROBOHOLE</summary>
    Public Function GetWzSettingsFromToolbar(tb As Toolbar_ROBOHOLE) As WzSettings
        ' A null toolbar gets the same defaults that the blank-field checks below apply.
        If tb Is Nothing Then
            Return New WzSettings() With {
                .FastenerFamily = "GWINT",
                .ScrewSize = "M8",
                .DowelSize = "Ø8 H7",
                .DowelFit = "H7",
                .PrimaryFitName = "H7",
                .CounterboreFitName = "H7",
                .Through = True,
                .Gniazdo = "BRAK"
            }
        End If

        Dim fastenerFamily As String = RoboHoleFastenerMeta.Caption(tb.WzFastenerFamily)
        Dim screwSize As String = tb.WzEffectiveScrewSizeText
        If String.IsNullOrWhiteSpace(screwSize) Then screwSize = "M8"

        Dim dowelSize As String = tb.WzDowelSizeText
        If String.IsNullOrWhiteSpace(dowelSize) Then dowelSize = "Ø8 H7"

        Dim gniazdoValue As String = tb.WzGniazdoText
        If String.IsNullOrWhiteSpace(gniazdoValue) Then gniazdoValue = "BRAK"

        Dim primaryFitText As String = tb.WzPrimaryFitText
        If String.IsNullOrWhiteSpace(primaryFitText) Then primaryFitText = "H7"

        Dim isClassicFitJoin As Boolean = False
        ' If reading SelectedConnectionKind throws, the join is treated as not fitted.
        Try
            Select Case tb.SelectedConnectionKind
                Case RoboJoinConnectionKind.PodSrubeFit,
                     RoboJoinConnectionKind.GwintFit,
                     RoboJoinConnectionKind.PrzelotFit
                    isClassicFitJoin = True
            End Select
        Catch
            isClassicFitJoin = False
        End Try

        ' Fitted joins always get an H7 counterbore, while other joins reuse the primary fit.
        Dim counterboreFitName As String = If(isClassicFitJoin, "H7", primaryFitText)
        ' Only the fit part of the parsed dowel is kept; DowelSize stores the trimmed original
        ' text.
        Dim parsedDowel = ParseDowelSpec(dowelSize)

        Return New WzSettings() With {
            .FastenerFamily = fastenerFamily.Trim().ToUpperInvariant(),
            .ScrewSize = screwSize.Trim().ToUpperInvariant(),
            .DowelSize = dowelSize.Trim(),
            .DowelFit = parsedDowel.Item2.Trim().ToUpperInvariant(),
            .PrimaryFitName = primaryFitText.Trim().ToUpperInvariant(),
            .CounterboreFitName = counterboreFitName.Trim().ToUpperInvariant(),
            .Through = tb.WzThrough,
            .Gniazdo = gniazdoValue.Trim().ToUpperInvariant()
        }
    End Function

    ''' <summary>
    ''' Applies the same connection-kind test as GetWzSettingsFromToolbar. Null input or an
    ''' exception counts as not fitted.
    ''' </summary>
    Private Function IsFittedJoinConnection(tb As Toolbar_ROBOHOLE) As Boolean
        If tb Is Nothing Then Return False
        Try
            Select Case tb.SelectedConnectionKind
                Case RoboJoinConnectionKind.PodSrubeFit,
                     RoboJoinConnectionKind.GwintFit,
                     RoboJoinConnectionKind.PrzelotFit
                    Return True
            End Select
        Catch
        End Try
        Return False
    End Function

    Friend Function TryParseNominalMmFromSpec(raw As String, ByRef nominalMm As Double) As Boolean
        nominalMm = 0.0
        If String.IsNullOrWhiteSpace(raw) Then Return False

        ' The pattern matches the first integer or decimal anywhere in the text, so "M8x1.25"
        ' gives 8 and "M10" gives 10.
        Dim m = System.Text.RegularExpressions.Regex.Match(raw, "(\d+(?:[.,]\d+)?)")
        If m Is Nothing OrElse Not m.Success Then Return False

        Dim txt = m.Groups(1).Value.Replace(","c, "."c)
        Return Double.TryParse(txt,
                               System.Globalization.NumberStyles.Float,
                               System.Globalization.CultureInfo.InvariantCulture,
                               nominalMm)
    End Function

    Private Function BuildAutoFitTapDepthExpr(tb As Toolbar_ROBOHOLE) As String
        Dim nominalMm As Double = 0.0
        Try
            If tb IsNot Nothing Then
                If Not TryParseNominalMmFromSpec(tb.WzEffectiveScrewSizeText, nominalMm) Then
                    nominalMm = 8.0
                End If
            Else
                nominalMm = 8.0
            End If
        Catch
            nominalMm = 8.0
        End Try

        ' This guards against a parsed zero, as in "M0", by falling back to 8.
        If nominalMm <= 0.0 Then nominalMm = 8.0

        Dim depthMm As Double = nominalMm * RoboHoleLimitPolicy.AutoFitTapDepthFactor
        ' A non-positive factor would give zero or a negative depth, so the depth falls back to 24
        ' mm.
        If depthMm <= 0.0 Then depthMm = 24.0
        ' The value is formatted with at most three decimals and an invariant dot, so 12.5 becomes
        ' "12.5 mm".
        Return depthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm"
    End Function

    ''' <summary>Zwraca RoboHolePatternParams z Toolbar_ROBOHOLE</summary>
    Public Function GetPatternParamsFromToolbar(tb As Toolbar_ROBOHOLE) As RoboHolePatternParams
        ' A null toolbar yields parameters with their default values.
        If tb Is Nothing Then Return New RoboHolePatternParams()

        Dim tapDepthExpr As String = tb.WzTapDepthExpr
        ' For fitted joins, the toolbar's own tap depth expression is discarded in favour of the
        ' computed depth.
        If IsFittedJoinConnection(tb) Then
            tapDepthExpr = BuildAutoFitTapDepthExpr(tb)
        End If

        Return New RoboHolePatternParams() With {
            .HoleCount = tb.WzHoleCount,
            .Pitch1Expr = tb.WzPitch1Expr,
            .Pitch2Expr = tb.WzPitch2Expr,
            .Pitch3Expr = tb.WzPitch3Expr,
            .OffsetExpr = tb.WzOffsetExpr,
            .TapDepthExpr = tapDepthExpr,
            .DowelDepthExpr = tb.WzDowelDepthExpr,
            .UseDowels = tb.WzUseDowels,
            .DowelMode = tb.WzDowelMode
        }
    End Function

End Module
