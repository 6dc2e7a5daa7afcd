' Settles catalog-length conflicts for join-mode fasteners and builds the messages shown around
' them. Unresolved items are grouped by a composite key. For each group whose window decision
' offers a shorter catalog row, the user is asked once, and a yes copies that row into every item
' of the group. Groups whose decision has only longer rows or no candidate stop the run with a
' message. After selection, screws whose remaining thread engagement falls below one nominal
' diameter are listed in a warning that stops nothing. Helpers parse length and diameter text,
' normalize catalog tokens, and load the fastener-binding list from settings once, caching it for
' later calls.
Imports Inventor
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Returns True when every group either needs no action or had its shorter row accepted.
    ''' Returns False as soon as one group is blocked or the user declines. A null or empty list
    ''' counts as nothing to resolve and returns True.
    ''' </summary>
    Private Function TryResolveJoinCatalogWindowConflictsByUserChoice(resolvedFasteners As List(Of RoboJoinResolvedFastener)) As Boolean
        If resolvedFasteners Is Nothing OrElse resolvedFasteners.Count = 0 Then
            Return True
        End If

        ' Only unresolved items are collected: no catalog match or a non-positive length, a window
        ' resolution present, and a decision not yet accepted. They are grouped by kind,
        ' normalized primary and binding name, compared trimmed and upper-case, and by window
        ' decision, length window and shorter match, so that one answer from the user covers
        ' every item sharing that key.
        Dim groups =
            resolvedFasteners _
            .Where(Function(x) x IsNot Nothing) _
            .Where(Function(x) x.CatalogMatch Is Nothing OrElse x.CatalogLengthMm <= 0.0) _
            .Where(Function(x) x.WindowResolution IsNot Nothing) _
            .Where(Function(x) Not IsJoinCatalogWindowDecisionAccepted(x.WindowResolution)) _
            .GroupBy(Function(x) BuildJoinCatalogConflictGroupKey(x) & "|" & BuildJoinCatalogConflictResolutionKey(x)) _
            .ToList()

        ' When every item already has a usable match or an accepted decision, nothing is asked.
        If groups.Count = 0 Then
            Return True
        End If

        ' Groups are handled in order. A shorter row accepted for an earlier group stays written
        ' into its items even if a later group makes the method return False.
        For Each gr In groups
            Dim items = gr.ToList()
            If items Is Nothing OrElse items.Count = 0 Then
                Continue For
            End If

            Dim first = items(0)
            If first Is Nothing Then Continue For
            If first.WindowResolution Is Nothing Then Continue For

            ' The first item's decision stands for the whole group, because the decision text is
            ' part of the grouping key and so is shared by every member.
            Select Case first.WindowResolution.Decision
                ' None and ExactOrInsideWindow take no action. The loop moves on to the next group
                ' and leaves these items as they are.
                Case RoboJoinCatalogWindowDecision.None
                    Exit Select

                Case RoboJoinCatalogWindowDecision.ExactOrInsideWindow
                    Exit Select

                ' Both decisions with a shorter row on offer go to one yes/no question for the
                ' group. A no answer ends the whole resolution with False.
                Case RoboJoinCatalogWindowDecision.NoInsideWindow_ShorterAvailable,
                     RoboJoinCatalogWindowDecision.NoInsideWindow_BothSidesAvailable
                    If Not TryAcceptJoinShorterCatalogAlternativeForGroup(items) Then
                        Return False
                    End If

                ' With only longer rows or no candidate, there is no choice to offer. The message
                ' lists this group's items only, and the run stops.
                Case RoboJoinCatalogWindowDecision.NoInsideWindow_LongerAvailable,
                     RoboJoinCatalogWindowDecision.NoCandidateFound
                    Dim msg = BuildJoinCatalogWindowConflictMessage(items)

                    JoinLog("TryResolveJoinCatalogWindowConflictsByUserChoice | BLOCKED GROUP | key=" & gr.Key & " | count=" & items.Count.ToString())

                    MsgBox(
                        msg,
                        vbExclamation + vbOKOnly,
                        "JOIN MODE - konflikt doboru katalogowego")

                    Return False

                ' Any decision value not matched above is also treated as blocking, so a new enum
                ' member cannot pass through silently.
                Case Else
                    Dim msg = BuildJoinCatalogWindowConflictMessage(items)

                    JoinLog("TryResolveJoinCatalogWindowConflictsByUserChoice | UNKNOWN GROUP DECISION | key=" & gr.Key & " | count=" & items.Count.ToString())

                    MsgBox(
                        msg,
                        vbExclamation + vbOKOnly,
                        "JOIN MODE - konflikt doboru katalogowego")

                    Return False
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Asks once for the whole group. It returns False when the first item has no resolution or no
    ''' shorter row, or when the user does not answer yes.
    ''' </summary>
    Private Function TryAcceptJoinShorterCatalogAlternativeForGroup(items As List(Of RoboJoinResolvedFastener)) As Boolean
        If items Is Nothing OrElse items.Count = 0 Then Return False

        Dim first = items(0)
        If first Is Nothing Then Return False
        If first.WindowResolution Is Nothing Then Return False

        ' Taking the shorter row from the first item is sound for the group, because the group key
        ' includes that row's index and its length to three decimals.
        Dim shorter = first.WindowResolution.BestShorterMatch
        If shorter Is Nothing Then
            JoinLog("TryAcceptJoinShorterCatalogAlternativeForGroup | shorter = Nothing")
            Return False
        End If

        Dim q = BuildJoinCatalogShorterAlternativeQuestionForGroup(items)

        ' vbDefaultButton2 makes No the default button, so pressing Enter aborts instead of
        ' accepting a shorter fastener.
        Dim ans = MsgBox(
            q,
            vbYesNo + vbQuestion + vbDefaultButton2,
            "JOIN MODE - krótszy wariant")

        If ans <> vbYes Then
            JoinLog("TryAcceptJoinShorterCatalogAlternativeForGroup | USER REJECTED | req=" & first.DebugName & " | count=" & items.Count.ToString())
            Return False
        End If

        For Each item In items
            If item Is Nothing Then Continue For

            ' Each item gets its own copy, so a later change to one item's match cannot leak into
            ' other items or into the shared window resolution.
            item.CatalogMatch = CloneJoinCatalogMatch(shorter)
            ' CatalogLengthMm is set from the copied match, so the item is no longer picked up by
            ' the unresolved filter on a later pass.
            item.CatalogLengthMm = item.CatalogMatch.LengthMm
        Next

        ' The log keeps up to twelve decimals of the accepted length, while the dialogs round to
        ' three.
        JoinLog(
        "TryAcceptJoinShorterCatalogAlternativeForGroup | ACCEPTED | req=" & first.DebugName &
        " | count=" & items.Count.ToString() &
        " | row=" & shorter.RowIndex.ToString() &
        " | len=" & shorter.LengthMm.ToString("0.############", System.Globalization.CultureInfo.InvariantCulture))

        Return True
    End Function

    ''' <summary>
    ''' Text is built only from the first item, apart from the group count, since every member
    ''' shares the same window and shorter row through the group key.
    ''' </summary>
    Private Function BuildJoinCatalogShorterAlternativeQuestionForGroup(items As List(Of RoboJoinResolvedFastener)) As String
        If items Is Nothing OrElse items.Count = 0 Then
            Return "Brak danych konfliktu katalogowego."
        End If

        Dim first = items(0)
        If first Is Nothing Then
            Return "Brak danych konfliktu katalogowego."
        End If

        Dim sb As New StringBuilder()
        Dim resolution = first.WindowResolution
        ' The length window line is left out when the request or its length data is missing,
        ' rather than printing zeros.
        Dim req = first.SourceFastenerRequest
        Dim len As RoboJoinLengthInfo = Nothing

        If req IsNot Nothing Then
            len = req.Length
        End If

        sb.AppendLine("Nie znaleziono wariantu katalogowego w wymaganym oknie.")
        sb.AppendLine("")
        sb.AppendLine(BuildJoinCatalogWindowConflictItemTitle(first))
        sb.AppendLine("Liczba elementów w grupie: " & items.Count.ToString())

        If len IsNot Nothing Then
            sb.AppendLine(
                "Okno [min/pref/max]: " &
                len.MinCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " / " &
                len.PreferredCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " / " &
                len.MaxCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture))
        End If

        sb.AppendLine("")

        If resolution IsNot Nothing AndAlso resolution.BestShorterMatch IsNot Nothing Then
            sb.AppendLine("Dostępny krótszy wariant: " & BuildJoinCatalogAlternativeShortText(resolution.BestShorterMatch))
        Else
            sb.AppendLine("Dostępny krótszy wariant: BRAK")
        End If

        sb.AppendLine("")
        sb.AppendLine("Decyzja zostanie zastosowana do całej grupy tego fastenera.")
        sb.AppendLine("")
        sb.AppendLine("TAK = użyj krótszego wariantu")
        sb.AppendLine("NIE = przerwij JOIN MODE")

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Single-item counterpart of the group acceptance. It follows the same flow: no shorter row or
    ''' no yes answer returns False, and a yes writes a copy of the row into the item.
    ''' </summary>
    Private Function TryAcceptJoinShorterCatalogAlternative(item As RoboJoinResolvedFastener) As Boolean
        If item Is Nothing Then Return False
        If item.WindowResolution Is Nothing Then Return False

        Dim resolution = item.WindowResolution
        Dim shorter = resolution.BestShorterMatch

        If shorter Is Nothing Then
            JoinLog("TryAcceptJoinShorterCatalogAlternative | shorter = Nothing | req=" & item.DebugName)
            Return False
        End If

        Dim q = BuildJoinCatalogShorterAlternativeQuestion(item)

        Dim ans = MsgBox(
            q,
            vbYesNo + vbQuestion + vbDefaultButton2,
            "JOIN MODE - krótszy wariant")

        If ans <> vbYes Then
            JoinLog("TryAcceptJoinShorterCatalogAlternative | USER REJECTED | req=" & item.DebugName)
            Return False
        End If

        item.CatalogMatch = CloneJoinCatalogMatch(shorter)
        item.CatalogLengthMm = item.CatalogMatch.LengthMm
        JoinLog("TryAcceptJoinShorterCatalogAlternative | ACCEPTED | req=" & item.DebugName & " | row=" & item.CatalogMatch.RowIndex.ToString() & " | len=" & item.CatalogMatch.LengthMm.ToString("0.############", System.Globalization.CultureInfo.InvariantCulture))

        Return True
    End Function

    ''' <summary>
    ''' Copies every property into a new instance. A null source gives Nothing back, so callers that
    ''' read LengthMm right after must pass a non-null match.
    ''' </summary>
    Private Function CloneJoinCatalogMatch(src As RoboJoinCatalogMatch) As RoboJoinCatalogMatch
        If src Is Nothing Then Return Nothing
        Return New RoboJoinCatalogMatch() With {
            .RowIndex = src.RowIndex,
            .PrimaryRaw = src.PrimaryRaw,
            .LengthRaw = src.LengthRaw,
            .PrimaryNormalized = src.PrimaryNormalized,
            .LengthMm = src.LengthMm,
            .IsPrimaryMatch = src.IsPrimaryMatch,
            .IsLengthMatch = src.IsLengthMatch
        }
    End Function

    Private Function BuildJoinCatalogShorterAlternativeQuestion(item As RoboJoinResolvedFastener) As String
        If item Is Nothing Then
            Return "Brak danych konfliktu katalogowego."
        End If

        Dim sb As New StringBuilder()
        Dim resolution = item.WindowResolution
        Dim req = item.SourceFastenerRequest
        Dim len As RoboJoinLengthInfo = Nothing

        If req IsNot Nothing Then
            len = req.Length
        End If

        sb.AppendLine("Nie znaleziono wariantu katalogowego w wymaganym oknie.")
        sb.AppendLine("")
        sb.AppendLine(BuildJoinCatalogWindowConflictItemTitle(item))

        If len IsNot Nothing Then
            sb.AppendLine(
            "Okno [min/pref/max]: " &
            len.MinCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " / " &
            len.PreferredCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " / " &
            len.MaxCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture))
        End If

        sb.AppendLine("")

        If resolution IsNot Nothing AndAlso resolution.BestShorterMatch IsNot Nothing Then
            sb.AppendLine("Dostępny krótszy wariant: " & BuildJoinCatalogAlternativeShortText(resolution.BestShorterMatch))
        Else
            sb.AppendLine("Dostępny krótszy wariant: BRAK")
        End If

        sb.AppendLine("")
        sb.AppendLine("Możesz świadomie zaakceptować tylko krótszy wariant.")
        sb.AppendLine("")
        sb.AppendLine("TAK = użyj krótszego wariantu")
        sb.AppendLine("NIE = przerwij JOIN MODE")

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Lists every item that still has an unaccepted window resolution. The running number counts
    ''' only listed items, so skipped nulls leave no gaps.
    ''' </summary>
    Private Function BuildJoinCatalogWindowConflictMessage(resolvedFasteners As List(Of RoboJoinResolvedFastener)) As String
        Dim sb As New StringBuilder()

        sb.AppendLine("Nie udało się dobrać wszystkich fastenerów w wymaganym oknie katalogowym.")
        sb.AppendLine("")
        sb.AppendLine("Pozycje problematyczne:")

        Dim idx As Integer = 0

        For Each item In resolvedFasteners
            If item Is Nothing Then Continue For
            Dim resolution = item.WindowResolution
            If resolution Is Nothing Then Continue For
            If IsJoinCatalogWindowDecisionAccepted(resolution) Then Continue For

            idx += 1

            Dim req = item.SourceFastenerRequest
            Dim len As RoboJoinLengthInfo = Nothing

            If req IsNot Nothing Then
                len = req.Length
            End If

            sb.AppendLine("--------------------------------------------------")
            sb.AppendLine(idx.ToString() & ". " & BuildJoinCatalogWindowConflictItemTitle(item))

            sb.AppendLine("Decyzja: " & resolution.Decision.ToString())
            sb.AppendLine("Powód: " & resolution.DebugMessage)

            If len IsNot Nothing Then
                sb.AppendLine(
                "Okno [min/pref/max]: " &
                len.MinCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " / " &
                len.PreferredCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " / " &
                len.MaxCatalogLengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture))
            End If

            ' A missing shorter row is printed by the short-text helper as its fixed "none" text,
            ' so no null check is needed here.
            sb.AppendLine("Krótszy wariant: " & BuildJoinCatalogAlternativeShortText(resolution.BestShorterMatch))
        Next

        sb.AppendLine("")
        sb.AppendLine("Brak dopuszczalnej krótszej alternatywy dla tego połączenia.")
        sb.AppendLine("Pipeline został zatrzymany.")

        Return sb.ToString().Trim()
    End Function

    ''' <summary>
    ''' Builds "name | kind | spec | binding", dropping blank spec or binding parts. For example, a
    ''' screw named S1 with thread M8 and no binding gives "S1 | Screw | M8".
    ''' </summary>
    Private Function BuildJoinCatalogWindowConflictItemTitle(item As RoboJoinResolvedFastener) As String
        If item Is Nothing Then Return "UNKNOWN"

        Dim req = item.SourceFastenerRequest
        If req Is Nothing Then
            Return If(item.DebugName, "UNKNOWN")
        End If

        Dim specText As String = ""
        Select Case req.Kind
            Case RoboJoinFastenerKind.Screw
                specText = If(req.ThreadDesignation, "").Trim()
            Case RoboJoinFastenerKind.Dowel
                ' For dowels, the target diameter wins over the nominal one. When both are zero or
                ' negative, no spec part is added.
                Dim diaMm As Double = 0.0
                If req.TargetDiameterMm > 0 Then
                    diaMm = req.TargetDiameterMm
                ElseIf req.NominalDiameterMm > 0 Then
                    diaMm = req.NominalDiameterMm
                End If
                If diaMm > 0 Then
                    specText = "Ø" & diaMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
                End If
            Case Else
                specText = ""
        End Select

        Dim bindingText As String = If(item.BindingDisplayName, "").Trim()

        Return (If(item.DebugName, "REQ") & " | " & req.Kind.ToString() &
            (If(String.IsNullOrWhiteSpace(specText), "", " | " & specText)) &
            (If(String.IsNullOrWhiteSpace(bindingText), "", " | " & bindingText)))
    End Function

    ''' <summary>
    ''' Length is rounded to three decimals here. Because the resolution key also uses this text,
    ''' two shorter rows with the same index whose lengths differ only past the third decimal
    ''' produce the same key text.
    ''' </summary>
    Private Function BuildJoinCatalogAlternativeShortText(candidate As RoboJoinCatalogMatch) As String
        If candidate Is Nothing Then Return "BRAK"
        Return "row=" & candidate.RowIndex.ToString() & ", len=" & candidate.LengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Trims and upper-cases both text parts, so " m8 " and "M8" fall into one group. For example,
    ''' Screw, " m8 ", "Plate A" gives "Screw|M8|PLATE A".
    ''' </summary>
    Private Function BuildJoinCatalogConflictGroupKey(item As RoboJoinResolvedFastener) As String
        If item Is Nothing Then Return "NULL"

        Dim req = item.SourceFastenerRequest
        If req Is Nothing Then Return "NULL_REQ"

        Return req.Kind.ToString() & "|" &
           If(item.PrimaryNormalized, "").Trim().ToUpperInvariant() & "|" &
           If(item.BindingDisplayName, "").Trim().ToUpperInvariant()
    End Function

    Private Function BuildJoinCatalogConflictResolutionKey(item As RoboJoinResolvedFastener) As String
        If item Is Nothing OrElse item.WindowResolution Is Nothing Then Return "NO_RES"

        Dim ci = System.Globalization.CultureInfo.InvariantCulture
        Dim windowText As String = "NO_LEN"
        If item.SourceFastenerRequest IsNot Nothing AndAlso item.SourceFastenerRequest.Length IsNot Nothing Then
            Dim len = item.SourceFastenerRequest.Length
            ' The "R" round-trip format keeps full precision. Windows such as 12 and 12.0004,
            ' which print alike with three decimals, therefore still form separate groups.
            windowText = len.MinCatalogLengthMm.ToString("R", ci) & "/" &
                len.PreferredCatalogLengthMm.ToString("R", ci) & "/" &
                len.MaxCatalogLengthMm.ToString("R", ci)
        End If

        Return item.WindowResolution.Decision.ToString() & "|" & windowText & "|" &
           BuildJoinCatalogAlternativeShortText(item.WindowResolution.BestShorterMatch)
    End Function

    ''' <summary>
    ''' Only informs the user and changes no selection. No dialog appears when no item qualifies.
    ''' </summary>
    Private Sub ShowJoinSelectedCriticalDepthWarnings(resolvedFasteners As List(Of RoboJoinResolvedFastener))
        If resolvedFasteners Is Nothing OrElse resolvedFasteners.Count = 0 Then
            Return
        End If

        Dim warningLines As New List(Of String)

        For Each item In resolvedFasteners
            If item Is Nothing Then Continue For

            Dim selectedCriticalMm As Double = 0
            Dim oneDMm As Double = 0

            If Not TryGetJoinSelectedScrewCriticalDepthBelowOneD(item, selectedCriticalMm, oneDMm) Then
                Continue For
            End If

            ' CatalogMatch is certainly not null here, because the depth check returns False for
            ' items without one.
            warningLines.Add(
            BuildJoinCatalogWindowConflictItemTitle(item) &
            " | Lsel=" & item.CatalogMatch.LengthMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) &
            " | wejście=" & selectedCriticalMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm" &
            " | 1D=" & oneDMm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " mm")
        Next

        If warningLines.Count = 0 Then
            Return
        End If

        Dim sb As New StringBuilder()
        sb.AppendLine("Ostrzeżenie: po doborze katalogowym część śrub ma wejście gwintu poniżej 1D.")
        sb.AppendLine("")
        sb.AppendLine("Pozycje:")
        sb.AppendLine(String.Join(vbCrLf, warningLines.ToArray()))
        sb.AppendLine("")
        sb.AppendLine("Dobór został utrzymany, ale warto to świadomie zweryfikować technologicznie.")

        JoinLog("ShowJoinSelectedCriticalDepthWarnings | count=" & warningLines.Count.ToString())

        MsgBox(
        sb.ToString().Trim(),
        vbExclamation + vbOKOnly,
        "JOIN MODE - ostrzeżenie długości gwintu")
    End Sub
    ''' <summary>
    ''' Applies only to screws with a positive nominal diameter and a positive current critical
    ''' depth. Both output values are reset to zero first, so a False result never leaves stale
    ''' numbers behind.
    ''' </summary>
    Private Function TryGetJoinSelectedScrewCriticalDepthBelowOneD(item As RoboJoinResolvedFastener,
                                                               ByRef selectedCriticalMm As Double,
                                                               ByRef oneDMm As Double) As Boolean
        selectedCriticalMm = 0
        oneDMm = 0

        If item Is Nothing Then Return False
        If item.SourceFastenerRequest Is Nothing Then Return False
        If item.CatalogMatch Is Nothing Then Return False

        Dim req = item.SourceFastenerRequest
        If req.Kind <> RoboJoinFastenerKind.Screw Then Return False
        If req.NominalDiameterMm <= 0 Then Return False
        If req.Length Is Nothing Then Return False
        If req.Length.CurrentCriticalDepthMm <= 0 Then Return False

        selectedCriticalMm = ResolveJoinSelectedCriticalDepthMm(item)
        oneDMm = req.NominalDiameterMm

        If selectedCriticalMm <= 0 Then Return False
        If oneDMm <= 0 Then Return False

        ' The 0.001 mm tolerance keeps near-equal values from warning. For example, a depth of
        ' 7.9995 against a diameter of 8 gives 8.0005, which is not below 8.
        Return selectedCriticalMm + 0.001 < oneDMm
    End Function

    ''' <summary>
    ''' Example: a base length of 20 mm without the critical part and a 25 mm catalog row give 5 mm
    ''' of engagement. A row shorter than the base gives 0, which the caller treats as no warning.
    ''' </summary>
    Private Function ResolveJoinSelectedCriticalDepthMm(item As RoboJoinResolvedFastener) As Double
        If item Is Nothing Then Return 0
        If item.SourceFastenerRequest Is Nothing Then Return 0
        If item.CatalogMatch Is Nothing Then Return 0

        Dim req = item.SourceFastenerRequest
        If req.Length Is Nothing Then Return 0
        If req.Length.CurrentCriticalDepthMm <= 0 Then Return 0

        Dim baseLen As Double = Math.Max(0.0, req.Length.BaseLengthWithoutCriticalMm)
        Dim catalogLen As Double = Math.Max(0.0, item.CatalogMatch.LengthMm)

        ' Bezpieczny model textowy:
        ' L_wyb_kryt = L_katalogowa - bazowaLbezKryt
        ' Czyli dokładnie: ile przed nami "stało" gwintu kryterialnego
        ' i jaką ilość L_kryt_akt do tej pory zdążyliśmy odjąć.
        Return Math.Max(0.0, catalogLen - baseLen)
    End Function

    ''' <summary>
    ''' Removes all spaces and tabs, turns commas into points and upper-cases the text. For example,
    ''' "m10 x 1,25" becomes "M10X1.25".
    ''' </summary>
    Private Function NormalizeJoinCatalogToken(value As String) As String
        If value Is Nothing Then Return ""

        Return value.Trim() _
        .Replace(" ", "") _
        .Replace(vbTab, "") _
        .Replace(",", ".") _
        .ToUpperInvariant()
    End Function

    Private Function NormalizeJoinThreadDesignation(value As String) As String
        Return NormalizeJoinCatalogToken(NormalizeMetricThreadDesignationForInventor(value))
    End Function

    ''' <summary>
    ''' Accepts text such as "12,5 mm" or "Ø12". Zero, negative and unparsable values return False
    ''' with mm left at 0.
    ''' </summary>
    Private Function TryParseJoinLengthMm(rawValue As Object, ByRef mm As Double) As Boolean
        mm = 0

        If rawValue Is Nothing Then Return False

        Dim s As String = ""

        Try
            s = Convert.ToString(rawValue, System.Globalization.CultureInfo.InvariantCulture)
        Catch
            s = ""
        End Try

        If String.IsNullOrWhiteSpace(s) Then Return False

        s = s.Trim()
        s = s.Replace(",", ".")

        ' The regex removes every "mm" regardless of case, including one in the middle of the
        ' text, before parsing.
        If s.IndexOf("MM", StringComparison.OrdinalIgnoreCase) >= 0 Then
            s = Regex.Replace(s, "MM", "", RegexOptions.IgnoreCase)
        End If

        s = s.Replace("Ø", "")
        s = s.Trim()

        Dim v As Double = 0
        ' NumberStyles.Float allows surrounding whitespace, a leading sign, a decimal point and an
        ' exponent, but no thousands separators.
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
            If v > 0 Then
                mm = v
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Unlike the length parser, this keeps only the first run of digits, points and minus signs.
    ''' For example, "M8x1.25" skips the leading M, collects "8", stops at "X" and yields 8.
    ''' </summary>
    Private Function TryParseJoinDiameterMm(rawValue As Object, ByRef mm As Double) As Boolean
        mm = 0

        If rawValue Is Nothing Then Return False

        Dim s As String = ""

        Try
            s = Convert.ToString(rawValue, System.Globalization.CultureInfo.InvariantCulture)
        Catch
            s = ""
        End Try

        If String.IsNullOrWhiteSpace(s) Then Return False

        s = s.Trim().ToUpperInvariant()
        s = s.Replace(",", ".")
        s = s.Replace("MM", "")
        s = s.Replace("Ø", "")
        s = s.Trim()

        Dim sb As New StringBuilder()

        ' Characters before the first digit-like character are skipped, and the first other
        ' character after that ends the scan, so trailing text such as a tolerance is ignored.
        For Each ch In s
            If Char.IsDigit(ch) OrElse ch = "."c OrElse ch = "-"c Then
                sb.Append(ch)
            ElseIf sb.Length > 0 Then
                Exit For
            End If
        Next

        Dim v As Double = 0
        If Double.TryParse(sb.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
            If v > 0 Then
                mm = v
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads the settings text once per instance. Every call returns a new list, so callers cannot
    ''' change the cached rows through the returned list.
    ''' </summary>
    Private Function GetJoinFastenerBindings() As List(Of FastenerBindingRow)
        If _joinBindingCacheLoaded Then
            If _joinBindingCache Is Nothing Then
                Return New List(Of FastenerBindingRow)
            End If

            Return New List(Of FastenerBindingRow)(_joinBindingCache)
        End If

        ' The loaded flag is set before reading. If the read or the parse fails, the cache stays
        ' an empty list and later calls return empty without trying again.
        _joinBindingCacheLoaded = True
        _joinBindingCache = New List(Of FastenerBindingRow)

        Dim fastenerBindingList As String = ""

        Try
            fastenerBindingList = My.Settings.FastenerBindingList
            If fastenerBindingList Is Nothing Then
                fastenerBindingList = ""
            End If
        Catch ex As Exception
            JoinLog("GetJoinFastenerBindings | Settings read ERROR: " & ex.Message)
            Return New List(Of FastenerBindingRow)
        End Try

        If String.IsNullOrWhiteSpace(fastenerBindingList) Then
            JoinLog("GetJoinFastenerBindings | FastenerBindingList empty")
            Return New List(Of FastenerBindingRow)
        End If

        Dim parsed As List(Of FastenerBindingRow) = Nothing
        If Not TryParseJoinFastenerBindingList(fastenerBindingList, parsed) Then
            JoinLog("GetJoinFastenerBindings | parse FAILED")
            Return New List(Of FastenerBindingRow)
        End If

        If parsed Is Nothing Then
            JoinLog("GetJoinFastenerBindings | parsed = Nothing")
            Return New List(Of FastenerBindingRow)
        End If

        _joinBindingCache = parsed
        JoinLog("GetJoinFastenerBindings | loaded = " & _joinBindingCache.Count.ToString())

        Return New List(Of FastenerBindingRow)(_joinBindingCache)
    End Function

End Class
