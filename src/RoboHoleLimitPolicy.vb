' Keeps a fixed catalogue of numeric limits for hole and joint generation, and stores user
' overrides as Key=Value text in one application setting. BuildDefinitions fixes each key's
' default and allowed range. LoadMap starts from those defaults and overlays the parsed, clamped
' lines of the setting, and GetDouble serves values from a module-level cache that is filled on
' first use. SaveValues and ResetToDefaults rewrite the whole setting through SaveMap, which also
' replaces the cache, while Reload only drops the cache so the next read parses the setting again.
Imports System.Text

''' <summary>
''' Describes one tunable limit: its lookup key, its grouping and display texts, and a default with
''' the inclusive range that ClampValue forces every loaded or saved value into.
''' </summary>
Public Class RoboHoleLimitPolicyDefinition
    Public Property Key As String
    Public Property GroupName As String
    Public Property Caption As String
    Public Property UnitText As String
    Public Property DefaultValue As Double
    Public Property MinValue As Double
    Public Property MaxValue As Double
    Public Property Description As String

    Public Sub New(key As String, groupName As String, caption As String, unitText As String,
                   defaultValue As Double, minValue As Double, maxValue As Double, description As String)
        Me.Key = key
        Me.GroupName = groupName
        Me.Caption = caption
        Me.UnitText = unitText
        Me.DefaultValue = defaultValue
        Me.MinValue = minValue
        Me.MaxValue = maxValue
        Me.Description = description
    End Sub
End Class

Public Module RoboHoleLimitPolicy
    ''' <summary>
    ''' Invariant culture is used for both parsing and formatting, so the stored text always uses
    ''' '.' decimals whatever the user's regional settings are.
    ''' </summary>
    Private ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    ''' <summary>
    ''' Nothing means not loaded yet: GetDouble and GetCurrentValues fill it from LoadMap on first
    ''' use, SaveMap replaces it, and Reload clears it.
    ''' </summary>
    Private _cache As Dictionary(Of String, Double) = Nothing

    ''' <summary>
    ''' Built once when the module initialises; its order is the order in which SaveMap writes keys.
    ''' </summary>
    Private ReadOnly _definitions As List(Of RoboHoleLimitPolicyDefinition) = BuildDefinitions()

    ''' <summary>
    ''' Returns the shared list itself rather than a copy, so callers see the same definition
    ''' objects the module clamps against.
    ''' </summary>
    Public ReadOnly Property Definitions As List(Of RoboHoleLimitPolicyDefinition)
        Get
            Return _definitions
        End Get
    End Property

    ''' <summary>
    ''' Each Key must match the string literal used by its property further down, or that property
    ''' reads 0.0 through GetDouble. Every default listed here lies inside its own min/max range.
    ''' </summary>
    Private Function BuildDefinitions() As List(Of RoboHoleLimitPolicyDefinition)
        Dim result As New List(Of RoboHoleLimitPolicyDefinition)()

        result.Add(New RoboHoleLimitPolicyDefinition("ThreadBlindExtraDrillMm", "GWINT", "Dodatkowe wiercenie pod gwintownik", "mm", 3.0, 0.0, 20.0, "Dodawane do głębokości gwintu przy otworach nieprzejściowych."))
        result.Add(New RoboHoleLimitPolicyDefinition("AutoTapDepthFactor", "TOOLBAR", "Auto głębokość gwintu", "D", 3.0, 0.5, 10.0, "Proponowana głębokość gwintu = średnica * współczynnik."))
        result.Add(New RoboHoleLimitPolicyDefinition("AutoDowelDepthFactor", "TOOLBAR", "Auto głębokość kołka", "D", 2.5, 0.5, 10.0, "Proponowana głębokość kołka = średnica * współczynnik."))
        result.Add(New RoboHoleLimitPolicyDefinition("AutoFitTapDepthFactor", "TOOLBAR", "Auto głębokość gwintu FIT", "D", 3.0, 0.5, 10.0, "Proponowana głębokość dla trybów FIT."))

        result.Add(New RoboHoleLimitPolicyDefinition("JoinScrewMinEngagementD", "JOIN", "Śruba minimum", "D", 2.0, 0.1, 10.0, "Minimalne wejście gwintu."))
        result.Add(New RoboHoleLimitPolicyDefinition("JoinScrewPreferredEngagementD", "JOIN", "Śruba preferowane", "D", 2.5, 0.1, 10.0, "Preferowane wejście gwintu."))
        result.Add(New RoboHoleLimitPolicyDefinition("JoinScrewMaxEngagementD", "JOIN", "Śruba maksimum", "D", 3.0, 0.1, 15.0, "Maksymalne wejście gwintu."))

        result.Add(New RoboHoleLimitPolicyDefinition("JoinDowelMinEmbedmentD", "JOIN", "Kołek minimum", "D", 1.5, 0.1, 10.0, "Minimalne osadzenie kołka."))
        result.Add(New RoboHoleLimitPolicyDefinition("JoinDowelPreferredEmbedmentD", "JOIN", "Kołek preferowane", "D", 2.0, 0.1, 10.0, "Preferowane osadzenie kołka."))
        result.Add(New RoboHoleLimitPolicyDefinition("JoinDowelMaxEmbedmentD", "JOIN", "Kołek maksimum", "D", 2.5, 0.1, 15.0, "Maksymalne osadzenie kołka."))

        result.Add(New RoboHoleLimitPolicyDefinition("JoinWarningMinEngagementD", "JOIN", "Próg ostrzeżenia", "D", 1.0, 0.1, 5.0, "Ostrzegaj, gdy realne wejście spada poniżej tej wartości."))
        result.Add(New RoboHoleLimitPolicyDefinition("JoinDegradedPreferredEngagementD", "JOIN", "Awaryjne preferowane wejście", "D", 1.5, 0.1, 10.0, "Używane przy zdegradowanym oknie katalogowym."))
        result.Add(New RoboHoleLimitPolicyDefinition("JoinCompensationWarningFloorD", "JOIN", "Floor kompensacji", "D", 0.5, 0.1, 5.0, "Najniższy próg ostrzeżenia po kompensacji katalogu."))

        result.Add(New RoboHoleLimitPolicyDefinition("SlotInsertMinEngagementD", "FASOLKA", "Fasolka minimum", "D", 1.0, 0.1, 10.0, "Minimalne wejście dla FASOLKA/KLUCZ + WSTAW NORMALIA."))
        result.Add(New RoboHoleLimitPolicyDefinition("SlotInsertPreferredEngagementD", "FASOLKA", "Fasolka preferowane", "D", 1.5, 0.1, 10.0, "Preferowane wejście dla FASOLKA/KLUCZ + WSTAW NORMALIA."))
        result.Add(New RoboHoleLimitPolicyDefinition("CountersunkSeatReserveMm", "JOIN", "Rezerwa gniazda stożkowego", "mm", 0.5, 0.0, 5.0, "Odejmowana od zmierzonej osiowej głębokości gniazda stożkowego przy szacowaniu długości katalogowej śruby stożkowej."))

        result.Add(New RoboHoleLimitPolicyDefinition("PrzelotMainScrewProtrusionMm", "PRZELOT", "Wystawanie śruby", "mm", 3.0, 0.0, 20.0, "Zapas długości za nakrętką."))
        result.Add(New RoboHoleLimitPolicyDefinition("PrzelotStackLengthReserveMm", "PRZELOT", "Zapas stacku", "mm", 5.0, 0.0, 50.0, "Fallback: długość stacku + zapas."))
        result.Add(New RoboHoleLimitPolicyDefinition("PrzelotFitClampWindowMinOffsetMm", "PRZELOT FIT", "Clamp min offset", "mm", 3.0, 0.0, 20.0, "Dolna granica okna śruby pasowanej."))
        result.Add(New RoboHoleLimitPolicyDefinition("PrzelotFitClampWindowMaxOffsetMm", "PRZELOT FIT", "Clamp max offset", "mm", 0.2, 0.0, 20.0, "Górna granica okna śruby pasowanej."))
        result.Add(New RoboHoleLimitPolicyDefinition("PrzelotFitMinVirtualSpacerMm", "PRZELOT FIT", "Min. virtual spacer", "mm", 3.0, 0.0, 50.0, "Minimalna grubość wirtualnego ROBOSPACER."))
        result.Add(New RoboHoleLimitPolicyDefinition("PrzelotFitRobospacerIdClearanceMm", "PRZELOT FIT", "Luz średnicy ROBOSPACER", "mm", 0.5, 0.0, 5.0, "Luz średnicy wewnętrznej ROBOSPACER."))

        result.Add(New RoboHoleLimitPolicyDefinition("ThreadInsertCarrierExtraThreadMm", "WKŁADKA", "Gwint nośny za wkładką", "mm", 3.0, 0.0, 30.0, "Wkładka: L + zapas gwintu nośnego."))

        result.Add(New RoboHoleLimitPolicyDefinition("WkretLockNutExtraLengthMm", "WKRĘT", "Zapas nakrętki kontrującej", "mm", 3.0, 0.0, 30.0, "Wkręt: KOH nakrętki + zapas."))

        result.Add(New RoboHoleLimitPolicyDefinition("Wzor3MinMaterialMm", "WZOR3", "Minimalny materiał", "mm", 2.0, 0.0, 20.0, "Minimalny wolny materiał między obrysami."))
        result.Add(New RoboHoleLimitPolicyDefinition("Wzor3MinDowelPairPitchMmFor4Holes", "WZOR3", "Min. pitch kołków dla 4 otworów", "mm", 15.0, 0.0, 100.0, "Wymuszony minimalny rozstaw pary kołków."))
        result.Add(New RoboHoleLimitPolicyDefinition("Wzor3AutoPitchEndMarginMm", "WZOR3", "AutoPitch margines końca", "mm", 2.0, 0.0, 50.0, "Margines od końca osi roboczej."))
        result.Add(New RoboHoleLimitPolicyDefinition("Wzor3AutoPitchMinPitch1Mm", "WZOR3", "AutoPitch min Pitch1", "mm", 20.0, 0.0, 200.0, "Minimalny rozstaw pierwszej pary."))
        ' The 0.1 minimum means a clamped step is never zero or negative.
        result.Add(New RoboHoleLimitPolicyDefinition("Wzor3AutoPitchStepMm", "WZOR3", "AutoPitch krok", "mm", 2.5, 0.1, 50.0, "Siatka dobierania rozstawu."))

        Return result
    End Function

    ''' <summary>
    ''' Case-insensitive lookup that returns Nothing for an unknown key; LoadMap then ignores the
    ''' line and GetDouble returns 0.0.
    ''' </summary>
    Private Function DefinitionByKey(key As String) As RoboHoleLimitPolicyDefinition
        Return _definitions.FirstOrDefault(Function(x) String.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Forces the value into [MinValue, MaxValue]: a stored Wzor3AutoPitchStepMm of 0.05 becomes
    ''' 0.1, and an AutoTapDepthFactor of 12 becomes 10. Without a definition the value passes
    ''' through unchanged.
    ''' </summary>
    Private Function ClampValue(def As RoboHoleLimitPolicyDefinition, value As Double) As Double
        If def Is Nothing Then Return value
        If value < def.MinValue Then value = def.MinValue
        If value > def.MaxValue Then value = def.MaxValue
        Return value
    End Function

    Private Function LoadMap() As Dictionary(Of String, Double)
        ' Every key is seeded with its default first, so keys that are absent from the setting or
        ' malformed still resolve.
        Dim map As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        For Each def In _definitions
            map(def.Key) = def.DefaultValue
        Next

        Dim s As String = ""
        ' Any failure while reading the setting is swallowed and leaves s empty, so the map stays
        ' at pure defaults.
        Try
            s = If(My.Settings.RH_RoboHoleLimitPolicy, "")
        Catch
        End Try

        ' CRLF is turned into LF before splitting, so both line-ending styles parse the same way.
        Dim lines = (s).Replace(vbCrLf, vbLf).Split(CChar(vbLf))
        For Each line In lines
            Dim t = If(line, "").Trim()
            If t = "" Then Continue For
            ' Lines starting with # are comments, which skips the header lines SaveMap writes.
            If t.StartsWith("#") Then Continue For

            Dim k = t.IndexOf("="c)
            ' k <= 0 skips lines with no '=' and lines whose key would be empty because they start
            ' with '='.
            If k <= 0 Then Continue For

            Dim key = t.Substring(0, k).Trim()
            Dim val = t.Substring(k + 1).Trim()
            ' Accepts a comma as the decimal separator, so 'Wzor3MinMaterialMm=2,5' is read as
            ' 2.5.
            val = val.Replace(",", ".")

            Dim d As Double
            If Double.TryParse(val, Globalization.NumberStyles.Float, Inv, d) Then
                Dim def = DefinitionByKey(key)
                ' Unknown keys and values that fail to parse are dropped without notice. A later
                ' line for the same key overwrites an earlier one, and the map always uses the
                ' definition's own key casing.
                If def IsNot Nothing Then map(def.Key) = ClampValue(def, d)
            End If
        Next

        Return map
    End Function

    ''' <summary>
    ''' Rewrites the whole setting from the definition list. Keys in the map that have no definition
    ''' are never written, and defined keys missing from the map are written with their defaults.
    ''' </summary>
    Private Sub SaveMap(map As Dictionary(Of String, Double))
        Dim sb As New StringBuilder()
        sb.AppendLine("# ROBOHOLE LIMIT POLICY")
        sb.AppendLine("# Format: Key=Value")

        For Each def In _definitions
            Dim v As Double = def.DefaultValue
            If map IsNot Nothing AndAlso map.ContainsKey(def.Key) Then v = ClampValue(def, map(def.Key))
            ' '0.###' keeps at most three decimals, so 0.1234 is stored as 0.123, while the cache
            ' set below still holds 0.1234 until Reload.
            sb.Append(def.Key).Append("=").AppendLine(v.ToString("0.###", Inv))
        Next

        My.Settings.RH_RoboHoleLimitPolicy = sb.ToString()
        My.Settings.Save()
        ' The cache becomes a copy of the map that was passed in, not a re-parse of the text just
        ' written, so reads right after a save skip LoadMap.
        _cache = New Dictionary(Of String, Double)(map, StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Only invalidates the cache; the next GetDouble or GetCurrentValues call reads the setting
    ''' again and picks up any changes written to it in the meantime.
    ''' </summary>
    Public Sub Reload()
        _cache = Nothing
    End Sub

    Public Function GetCurrentValues() As Dictionary(Of String, Double)
        If _cache Is Nothing Then _cache = LoadMap()
        ' Returns a copy, so a caller can modify it without altering the cache.
        Return New Dictionary(Of String, Double)(_cache, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Merges rather than replaces. It starts from a fresh LoadMap rather than the cache,
    ''' overwrites only the defined keys present in values (clamping each one), and keeps the stored
    ''' values for the rest. Passing Nothing writes the current stored values back unchanged.
    ''' </summary>
    Public Sub SaveValues(values As Dictionary(Of String, Double))
        Dim current = LoadMap()
        For Each def In _definitions
            If values IsNot Nothing AndAlso values.ContainsKey(def.Key) Then
                current(def.Key) = ClampValue(def, values(def.Key))
            End If
        Next
        SaveMap(current)
    End Sub

    ''' <summary>
    ''' Writes every default to both the setting and the cache, so all earlier overrides are lost.
    ''' </summary>
    Public Sub ResetToDefaults()
        Dim defaults As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        For Each def In _definitions
            defaults(def.Key) = def.DefaultValue
        Next
        SaveMap(defaults)
    End Sub

    ''' <summary>
    ''' Loads the cache on the first call. The lookup is case-insensitive, and a key with no
    ''' definition returns 0.0.
    ''' </summary>
    Public Function GetDouble(key As String) As Double
        If _cache Is Nothing Then _cache = LoadMap()
        If _cache.ContainsKey(key) Then Return _cache(key)
        Dim def = DefinitionByKey(key)
        If def IsNot Nothing Then Return def.DefaultValue
        Return 0.0
    End Function

    ''' <summary>
    ''' Each property below reads one key through GetDouble, so it shows a saved change at once
    ''' through SaveMap's cache update, and a change made to the setting elsewhere after Reload.
    ''' </summary>
    Public ReadOnly Property ThreadBlindExtraDrillMm As Double
        Get
            Return GetDouble("ThreadBlindExtraDrillMm")
        End Get
    End Property

    Public ReadOnly Property AutoTapDepthFactor As Double
        Get
            Return GetDouble("AutoTapDepthFactor")
        End Get
    End Property

    Public ReadOnly Property AutoDowelDepthFactor As Double
        Get
            Return GetDouble("AutoDowelDepthFactor")
        End Get
    End Property

    Public ReadOnly Property AutoFitTapDepthFactor As Double
        Get
            Return GetDouble("AutoFitTapDepthFactor")
        End Get
    End Property

    ''' <summary>
    ''' Each of the three screw values is clamped only against its own range, independently of the
    ''' other two; the defaults 2.0, 2.5 and 3.0 are in rising order.
    ''' </summary>
    Public ReadOnly Property JoinScrewMinEngagementD As Double
        Get
            Return GetDouble("JoinScrewMinEngagementD")
        End Get
    End Property

    Public ReadOnly Property JoinScrewPreferredEngagementD As Double
        Get
            Return GetDouble("JoinScrewPreferredEngagementD")
        End Get
    End Property

    Public ReadOnly Property JoinScrewMaxEngagementD As Double
        Get
            Return GetDouble("JoinScrewMaxEngagementD")
        End Get
    End Property

    Public ReadOnly Property JoinDowelMinEmbedmentD As Double
        Get
            Return GetDouble("JoinDowelMinEmbedmentD")
        End Get
    End Property

    Public ReadOnly Property JoinDowelPreferredEmbedmentD As Double
        Get
            Return GetDouble("JoinDowelPreferredEmbedmentD")
        End Get
    End Property

    Public ReadOnly Property JoinDowelMaxEmbedmentD As Double
        Get
            Return GetDouble("JoinDowelMaxEmbedmentD")
        End Get
    End Property

    Public ReadOnly Property JoinWarningMinEngagementD As Double
        Get
            Return GetDouble("JoinWarningMinEngagementD")
        End Get
    End Property

    Public ReadOnly Property JoinDegradedPreferredEngagementD As Double
        Get
            Return GetDouble("JoinDegradedPreferredEngagementD")
        End Get
    End Property

    Public ReadOnly Property JoinCompensationWarningFloorD As Double
        Get
            Return GetDouble("JoinCompensationWarningFloorD")
        End Get
    End Property

    Public ReadOnly Property SlotInsertMinEngagementD As Double
        Get
            Return GetDouble("SlotInsertMinEngagementD")
        End Get
    End Property

    Public ReadOnly Property SlotInsertPreferredEngagementD As Double
        Get
            Return GetDouble("SlotInsertPreferredEngagementD")
        End Get
    End Property

    Public ReadOnly Property PrzelotMainScrewProtrusionMm As Double
        Get
            Return GetDouble("PrzelotMainScrewProtrusionMm")
        End Get
    End Property

    Public ReadOnly Property PrzelotStackLengthReserveMm As Double
        Get
            Return GetDouble("PrzelotStackLengthReserveMm")
        End Get
    End Property

    Public ReadOnly Property PrzelotFitClampWindowMinOffsetMm As Double
        Get
            Return GetDouble("PrzelotFitClampWindowMinOffsetMm")
        End Get
    End Property

    Public ReadOnly Property PrzelotFitClampWindowMaxOffsetMm As Double
        Get
            Return GetDouble("PrzelotFitClampWindowMaxOffsetMm")
        End Get
    End Property

    Public ReadOnly Property PrzelotFitMinVirtualSpacerMm As Double
        Get
            Return GetDouble("PrzelotFitMinVirtualSpacerMm")
        End Get
    End Property

    Public ReadOnly Property PrzelotFitRobospacerIdClearanceMm As Double
        Get
            Return GetDouble("PrzelotFitRobospacerIdClearanceMm")
        End Get
    End Property

    Public ReadOnly Property ThreadInsertCarrierExtraThreadMm As Double
        Get
            Return GetDouble("ThreadInsertCarrierExtraThreadMm")
        End Get
    End Property

    Public ReadOnly Property WkretLockNutExtraLengthMm As Double
        Get
            Return GetDouble("WkretLockNutExtraLengthMm")
        End Get
    End Property

    Public ReadOnly Property Wzor3MinMaterialMm As Double
        Get
            Return GetDouble("Wzor3MinMaterialMm")
        End Get
    End Property

    Public ReadOnly Property Wzor3MinDowelPairPitchMmFor4Holes As Double
        Get
            Return GetDouble("Wzor3MinDowelPairPitchMmFor4Holes")
        End Get
    End Property

    Public ReadOnly Property Wzor3AutoPitchEndMarginMm As Double
        Get
            Return GetDouble("Wzor3AutoPitchEndMarginMm")
        End Get
    End Property

    Public ReadOnly Property Wzor3AutoPitchMinPitch1Mm As Double
        Get
            Return GetDouble("Wzor3AutoPitchMinPitch1Mm")
        End Get
    End Property

    Public ReadOnly Property Wzor3AutoPitchStepMm As Double
        Get
            Return GetDouble("Wzor3AutoPitchStepMm")
        End Get
    End Property

    ''' <summary>
    ''' Declared last although its definition sits among the JOIN entries; where it appears here has
    ''' no effect on SaveMap's write order, which follows the definition list.
    ''' </summary>
    Public ReadOnly Property CountersunkSeatReserveMm As Double
        Get
            Return GetDouble("CountersunkSeatReserveMm")
        End Get
    End Property
End Module
