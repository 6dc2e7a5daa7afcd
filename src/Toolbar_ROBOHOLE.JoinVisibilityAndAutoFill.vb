' Decides which join-binding labels and combo boxes the toolbar shows for the current placement
' context, and fills the tap and dowel depth editors from the chosen diameters. It also holds
' helpers that parse sizes, map dropdown text onto modes, patterns and connection kinds, and build
' tooltip text. Visibility work takes one of three branches: projection insert, slot insert, or
' the general join case. Each branch sets every binding pair and then clears the washer bindings
' whose controls end up hidden. Depth auto-fill parses a size text into millimetres, scales it by
' a policy factor and writes it in document units. The two last-spec-key fields limit this to one
' fill per size change.
Imports Inventor
Imports System.Text.RegularExpressions

Partial Public Class Toolbar_ROBOHOLE

#Region "Inventor references"

    ''' <summary>
    ''' Toolbar controls used by this part of the class. Any of them may be Nothing, and every use
    ''' below checks for that before touching the control.
    ''' </summary>
    Private _checkboxWzThrough As MiniToolbarCheckBox
    Private _comboBoxWzDowelSize As MiniToolbarComboBox
    Private _veWzTapDepth As MiniToolbarValueEditor
    Private _veWzDowelDepth As MiniToolbarValueEditor
    Private _lblJoinScrewBinding As MiniToolbarControl
    Private _lblJoinCountersunkScrewBinding As MiniToolbarControl
    Private _checkboxWzThreadInsert As MiniToolbarCheckBox
    Private _checkboxWzRegulation As MiniToolbarCheckBox
    Private _lblJoinInsertBinding As MiniToolbarControl
    Private _lblJoinDowelBinding As MiniToolbarControl
    Private _lblJoinNutBinding As MiniToolbarControl
    Private _lblJoinHeadWasherBinding As MiniToolbarControl
    Private _lblJoinNutWasherBinding As MiniToolbarControl
    Private _lblJoinSpacerMaterial As MiniToolbarControl

    ''' <summary>
    ''' True only while SetValueEditorLengthFromMm writes an editor value. The previous value is
    ''' saved and restored around the write instead of being reset to False, so an enclosing update
    ''' keeps its own flag.
    ''' </summary>
    Private _isUiUpdating As Boolean
    ''' <summary>
    ''' Key of the size text the tap depth was last filled from. While the current size gives the
    ''' same key, no fill happens, so a depth the user typed survives later refreshes until the size
    ''' changes.
    ''' </summary>
    Private _lastAutoTapDepthSpecKey As String
    ''' <summary>
    ''' Same role as the tap key, for the dowel depth editor and the selected dowel size.
    ''' </summary>
    Private _lastAutoDowelDepthSpecKey As String

    ''' <summary>
    ''' Recomputes visibility of every binding label/combo pair, plus the thread-insert and
    ''' regulation checkboxes. A projection insert check runs before the slot insert check, so
    ''' projection wins if both report active. Each branch sets all pairs, so nothing keeps a state
    ''' left by the previous mode.
    ''' </summary>
    Private Sub UpdateJoinBindingControlsVisibility()
        Dim isJoinLikeMode As Boolean = IsJoinLikeToolbarMode()
        Dim isProjectionInsertActive As Boolean = IsProjectionInsertModeActive()
        Dim isSlotInsertActive As Boolean = IsSlotInsertModeActive()
        Dim connectionKind As RoboJoinConnectionKind = ResolveToolbarConnectionKind()

        ' Projection insert: visibility follows the connection kind alone. For example, with
        ' Przelot, the nut pair and the head and nut washer pairs are candidates, dowels need
        ' WzUseDowels, and the spacer material pair stays hidden. With Gwint, the thread insert
        ' checkbox shows, and its binding pair needs WzUseThreadInsert too.
        If isProjectionInsertActive Then
            Dim connectionBindingSupported As Boolean = IsProjectionInsertSupportedConnectionKind(connectionKind)
            Dim supportsNutBinding As Boolean = (connectionKind = RoboJoinConnectionKind.Gwint)
            Dim supportsCountersunkScrewBinding As Boolean = (connectionKind = RoboJoinConnectionKind.PodSrube)
            Dim supportsInsertBinding As Boolean = (connectionKind = RoboJoinConnectionKind.Przelot)
            Dim supportsNutWasherBinding As Boolean = (connectionKind = RoboJoinConnectionKind.PrzelotFit)
            Dim showNutControls As Boolean =
                connectionBindingSupported AndAlso (connectionKind = RoboJoinConnectionKind.Gwint OrElse connectionKind = RoboJoinConnectionKind.Przelot)
            Dim showDowelControls As Boolean
            ' Gwint and PodSrube always show the dowel pair here. Przelot shows it only when
            ' WzUseDowels is set. Every other kind hides it.
            Select Case connectionKind
                Case RoboJoinConnectionKind.Gwint, RoboJoinConnectionKind.PodSrube
                    showDowelControls = True
                Case Else
                    showDowelControls = supportsInsertBinding AndAlso WzUseDowels
            End Select
            Dim showThreadInsertControls As Boolean = supportsNutBinding AndAlso WzUseThreadInsert
            Dim showHeadWasherRegulationControls As Boolean = supportsCountersunkScrewBinding AndAlso CanUseJoinHeadWasherForRegulation()
            Dim showNutWasherControls As Boolean = supportsInsertBinding OrElse supportsNutWasherBinding
            Dim showNutWasherBindingControls As Boolean = showNutWasherControls AndAlso CanUseJoinNutWasher()
            ' The head washer pair appears for Przelot when a head washer can be used, or for
            ' PodSrube when a head washer can be used for regulation. The two routes are
            ' independent.
            Dim showHeadWasherControls As Boolean =
                (supportsInsertBinding AndAlso CanUseJoinHeadWasher()) OrElse showHeadWasherRegulationControls
            Dim showSpacerMaterialControl As Boolean = supportsNutWasherBinding

            If _lblJoinScrewBinding IsNot Nothing Then _lblJoinScrewBinding.Visible = connectionBindingSupported
            If _comboBoxJoinScrewBinding IsNot Nothing Then _comboBoxJoinScrewBinding.Visible = connectionBindingSupported
            ' The countersunk screw pair follows showNutControls, so it is visible for Gwint and
            ' Przelot when the kind is supported, not for PodSrube.
            If _lblJoinCountersunkScrewBinding IsNot Nothing Then _lblJoinCountersunkScrewBinding.Visible = showNutControls
            If _comboBoxJoinCountersunkScrewBinding IsNot Nothing Then _comboBoxJoinCountersunkScrewBinding.Visible = showNutControls
            If _lblJoinDowelBinding IsNot Nothing Then _lblJoinDowelBinding.Visible = showDowelControls
            If _comboBoxJoinDowelBinding IsNot Nothing Then _comboBoxJoinDowelBinding.Visible = showDowelControls
            If _checkboxWzThreadInsert IsNot Nothing Then _checkboxWzThreadInsert.Visible = supportsNutBinding
            If _checkboxWzRegulation IsNot Nothing Then _checkboxWzRegulation.Visible = supportsCountersunkScrewBinding
            If _lblJoinInsertBinding IsNot Nothing Then _lblJoinInsertBinding.Visible = showThreadInsertControls
            If _comboBoxJoinInsertBinding IsNot Nothing Then _comboBoxJoinInsertBinding.Visible = showThreadInsertControls
            If _lblJoinNutBinding IsNot Nothing Then _lblJoinNutBinding.Visible = showNutWasherControls
            If _comboBoxJoinNutBinding IsNot Nothing Then _comboBoxJoinNutBinding.Visible = showNutWasherControls
            If _lblJoinHeadWasherBinding IsNot Nothing Then _lblJoinHeadWasherBinding.Visible = showHeadWasherControls
            If _comboBoxJoinHeadWasherBinding IsNot Nothing Then _comboBoxJoinHeadWasherBinding.Visible = showHeadWasherControls
            If _lblJoinNutWasherBinding IsNot Nothing Then _lblJoinNutWasherBinding.Visible = showNutWasherBindingControls
            If _comboBoxJoinNutWasherBinding IsNot Nothing Then _comboBoxJoinNutWasherBinding.Visible = showNutWasherBindingControls
            If _lblJoinSpacerMaterial IsNot Nothing Then _lblJoinSpacerMaterial.Visible = showSpacerMaterialControl
            If _comboBoxJoinSpacerMaterial IsNot Nothing Then _comboBoxJoinSpacerMaterial.Visible = showSpacerMaterialControl

            ' Only washer pairs that ended up hidden are passed to the force-none calls. Visible
            ' pairs keep their current selection.
            If Not showHeadWasherControls Then ForceJoinHeadWasherBindingNone()
            If Not showNutWasherBindingControls Then ForceJoinNutWasherBindingNone()
            ' Return keeps the slot and general branches from overwriting what was just set.
            Return
        End If

        ' Slot insert uses a fixed layout whatever the connection kind: screw and dowel pairs
        ' shown, everything else hidden. Both washer bindings are then forced unconditionally.
        If isSlotInsertActive Then
            Dim showScrewControls As Boolean = True

            If _lblJoinScrewBinding IsNot Nothing Then _lblJoinScrewBinding.Visible = showScrewControls
            If _comboBoxJoinScrewBinding IsNot Nothing Then _comboBoxJoinScrewBinding.Visible = showScrewControls
            If _lblJoinCountersunkScrewBinding IsNot Nothing Then _lblJoinCountersunkScrewBinding.Visible = False
            If _comboBoxJoinCountersunkScrewBinding IsNot Nothing Then _comboBoxJoinCountersunkScrewBinding.Visible = False
            If _lblJoinDowelBinding IsNot Nothing Then _lblJoinDowelBinding.Visible = True
            If _comboBoxJoinDowelBinding IsNot Nothing Then _comboBoxJoinDowelBinding.Visible = True
            If _checkboxWzThreadInsert IsNot Nothing Then _checkboxWzThreadInsert.Visible = False
            If _checkboxWzRegulation IsNot Nothing Then _checkboxWzRegulation.Visible = False
            If _lblJoinInsertBinding IsNot Nothing Then _lblJoinInsertBinding.Visible = False
            If _comboBoxJoinInsertBinding IsNot Nothing Then _comboBoxJoinInsertBinding.Visible = False
            If _lblJoinNutBinding IsNot Nothing Then _lblJoinNutBinding.Visible = False
            If _comboBoxJoinNutBinding IsNot Nothing Then _comboBoxJoinNutBinding.Visible = False
            If _lblJoinHeadWasherBinding IsNot Nothing Then _lblJoinHeadWasherBinding.Visible = False
            If _comboBoxJoinHeadWasherBinding IsNot Nothing Then _comboBoxJoinHeadWasherBinding.Visible = False
            If _lblJoinNutWasherBinding IsNot Nothing Then _lblJoinNutWasherBinding.Visible = False
            If _comboBoxJoinNutWasherBinding IsNot Nothing Then _comboBoxJoinNutWasherBinding.Visible = False
            If _lblJoinSpacerMaterial IsNot Nothing Then _lblJoinSpacerMaterial.Visible = False
            If _comboBoxJoinSpacerMaterial IsNot Nothing Then _comboBoxJoinSpacerMaterial.Visible = False

            ForceJoinHeadWasherBindingNone()
            ForceJoinNutWasherBindingNone()
            Return
        End If

        ' General case: every flag is ANDed with isJoinLikeMode. Outside a join-like mode every
        ' pair and checkbox is hidden, and both washer bindings are forced to none.
        Dim showDowelControls0 As Boolean = (isJoinLikeMode AndAlso ToolbarAllowsDowels() AndAlso WzUseDowels)
        Dim showNutWasherControls0 As Boolean = (isJoinLikeMode AndAlso (IsToolbarNutWasherConnection() OrElse IsToolbarWkretConnection()))
        Dim showNutWasherBindingControls0 As Boolean = (isJoinLikeMode AndAlso IsToolbarNutWasherConnection() AndAlso CanUseJoinNutWasher())
        ' Unlike the projection branch, a head washer here needs the nut washer binding pair to be
        ' visible first, unless the regulation route applies on its own.
        Dim showHeadWasherControls0 As Boolean = (showNutWasherBindingControls0 AndAlso CanUseJoinHeadWasher())
        Dim showHeadWasherRegulationControls0 As Boolean = (isJoinLikeMode AndAlso CanUseJoinHeadWasherForRegulation())
        Dim showVisibleHeadWasherControls0 As Boolean = (showHeadWasherControls0 OrElse showHeadWasherRegulationControls0)
        Dim showInsertControls0 As Boolean = (isJoinLikeMode AndAlso IsToolbarThreadInsertSupportedConnection() AndAlso WzUseThreadInsert)
        Dim showRegulationControls0 As Boolean = (isJoinLikeMode AndAlso IsToolbarRegulationSupportedConnection())
        Dim showSpacerMaterialControl0 As Boolean = (isJoinLikeMode AndAlso ResolveToolbarConnectionKind() = RoboJoinConnectionKind.PrzelotFit)

        If _lblJoinScrewBinding IsNot Nothing Then _lblJoinScrewBinding.Visible = isJoinLikeMode
        If _comboBoxJoinScrewBinding IsNot Nothing Then _comboBoxJoinScrewBinding.Visible = isJoinLikeMode
        If _lblJoinCountersunkScrewBinding IsNot Nothing Then _lblJoinCountersunkScrewBinding.Visible = False
        If _comboBoxJoinCountersunkScrewBinding IsNot Nothing Then _comboBoxJoinCountersunkScrewBinding.Visible = False
        If _lblJoinDowelBinding IsNot Nothing Then _lblJoinDowelBinding.Visible = showDowelControls0
        If _comboBoxJoinDowelBinding IsNot Nothing Then _comboBoxJoinDowelBinding.Visible = showDowelControls0
        ' The checkbox shows whenever the connection supports thread inserts. The insert binding
        ' pair beneath it also needs WzUseThreadInsert to be checked.
        If _checkboxWzThreadInsert IsNot Nothing Then _checkboxWzThreadInsert.Visible = (isJoinLikeMode AndAlso IsToolbarThreadInsertSupportedConnection())
        If _checkboxWzRegulation IsNot Nothing Then _checkboxWzRegulation.Visible = showRegulationControls0
        If _lblJoinInsertBinding IsNot Nothing Then _lblJoinInsertBinding.Visible = showInsertControls0
        If _comboBoxJoinInsertBinding IsNot Nothing Then _comboBoxJoinInsertBinding.Visible = showInsertControls0
        If _lblJoinNutBinding IsNot Nothing Then _lblJoinNutBinding.Visible = showNutWasherControls0
        If _comboBoxJoinNutBinding IsNot Nothing Then _comboBoxJoinNutBinding.Visible = showNutWasherControls0
        If _lblJoinHeadWasherBinding IsNot Nothing Then _lblJoinHeadWasherBinding.Visible = showVisibleHeadWasherControls0
        If _comboBoxJoinHeadWasherBinding IsNot Nothing Then _comboBoxJoinHeadWasherBinding.Visible = showVisibleHeadWasherControls0
        If _lblJoinNutWasherBinding IsNot Nothing Then _lblJoinNutWasherBinding.Visible = showNutWasherBindingControls0
        If _comboBoxJoinNutWasherBinding IsNot Nothing Then _comboBoxJoinNutWasherBinding.Visible = showNutWasherBindingControls0
        If _lblJoinSpacerMaterial IsNot Nothing Then _lblJoinSpacerMaterial.Visible = showSpacerMaterialControl0
        If _comboBoxJoinSpacerMaterial IsNot Nothing Then _comboBoxJoinSpacerMaterial.Visible = showSpacerMaterialControl0

        If Not showVisibleHeadWasherControls0 Then ForceJoinHeadWasherBindingNone()
        If Not showNutWasherBindingControls0 Then ForceJoinNutWasherBindingNone()
    End Sub

    ''' <summary>
    ''' Runs both fills. Neither writes state the other reads, so either one may skip without
    ''' affecting the other.
    ''' </summary>
    Private Sub AutoFillVisibleDepthEditors()
        AutoFillTapDepthFromSelectedDiameter()
        AutoFillDowelDepthFromSelectedDiameter()
    End Sub

    ''' <summary>
    ''' Fills the tap depth only when the toolbar is open, a document is active, and the mode is
    ''' Wzorce or JoinMode. The editor must also be visible and the hole not marked through. For
    ''' example, size "M8" gives 8 mm times AutoTapDepthFactor, written once until the size text
    ''' changes.
    ''' </summary>
    Private Sub AutoFillTapDepthFromSelectedDiameter()
        If _isClosing OrElse _isInitializing Then Exit Sub
        If _inventor Is Nothing OrElse _inventor.ActiveDocument Is Nothing Then Exit Sub

        If _activeMode <> RoboHoleMode.Wzorce AndAlso _activeMode <> RoboHoleMode.JoinMode Then
            Exit Sub
        End If

        If _veWzTapDepth Is Nothing OrElse Not _veWzTapDepth.Visible Then Exit Sub
        If _checkboxWzThrough Is Nothing OrElse _checkboxWzThrough.Checked Then Exit Sub
        ' In Wzorce mode, only thread connections get a tap depth. JoinMode fills for any kind
        ' whose tap editor is visible.
        If _activeMode = RoboHoleMode.Wzorce AndAlso Not IsToolbarThreadConnection() Then Exit Sub

        Dim specText As String = ""
        ' If reading the property throws, the size is treated as empty text, which then fails
        ' parsing and ends the fill quietly.
        Try
            specText = WzEffectiveScrewSizeText
        Catch
            specText = ""
        End Try

        Dim nominalMm As Double = 0.0#
        If Not TryParseNominalMmFromSpec(specText, nominalMm) Then Exit Sub
        If nominalMm <= 0.0# Then Exit Sub

        Dim specKey As String = Normalize(specText)
        ' Equal keys mean this size was already applied. Skipping keeps any manual edit made since
        ' that fill.
        If specKey = _lastAutoTapDepthSpecKey Then Exit Sub

        SetValueEditorLengthFromMm(_veWzTapDepth, nominalMm * RoboHoleLimitPolicy.AutoTapDepthFactor)
        ' The key is stored after the write call returns, so the next refresh with the same size
        ' does nothing.
        _lastAutoTapDepthSpecKey = specKey
    End Sub

    Private Sub AutoFillDowelDepthFromSelectedDiameter()
        If _isClosing OrElse _isInitializing Then Exit Sub
        If _inventor Is Nothing OrElse _inventor.ActiveDocument Is Nothing Then Exit Sub

        If _activeMode <> RoboHoleMode.Wzorce AndAlso _activeMode <> RoboHoleMode.JoinMode Then
            Exit Sub
        End If

        If _veWzDowelDepth Is Nothing OrElse Not _veWzDowelDepth.Visible Then Exit Sub
        ' Dowel depth needs dowels enabled as well as a visible editor. The tap fill does not
        ' check this flag.
        If Not WzUseDowels Then Exit Sub
        If _checkboxWzThrough Is Nothing OrElse _checkboxWzThrough.Checked Then Exit Sub

        Dim specText As String = ""
        Try
            ' Null-conditional access yields empty text when the combo is missing or nothing is
            ' selected, and parsing then fails.
            specText = If(_comboBoxWzDowelSize?.SelectedItem?.Text, "").Trim()
        Catch
            specText = ""
        End Try

        Dim nominalMm As Double = 0.0#
        If Not TryParseNominalMmFromSpec(specText, nominalMm) Then Exit Sub
        If nominalMm <= 0.0# Then Exit Sub

        Dim specKey As String = Normalize(specText)
        If specKey = _lastAutoDowelDepthSpecKey Then Exit Sub

        SetValueEditorLengthFromMm(_veWzDowelDepth, nominalMm * RoboHoleLimitPolicy.AutoDowelDepthFactor)
        _lastAutoDowelDepthSpecKey = specKey
    End Sub

    ''' <summary>
    ''' Extracts the first number in a size text. "M10x1.25" gives 10, because the match stops at
    ''' the "x". "Ø8,5" gives 8.5. Returns False for blank text or text without digits, leaving
    ''' nominalMm at 0.
    ''' </summary>
    Private Function TryParseNominalMmFromSpec(ByVal raw As String, ByRef nominalMm As Double) As Boolean
        nominalMm = 0.0#

        If String.IsNullOrWhiteSpace(raw) Then Return False

        Dim m As Match = Regex.Match(raw, "(\d+(?:[.,]\d+)?)")
        If m Is Nothing OrElse Not m.Success Then Return False

        ' A decimal comma is turned into a dot, so parsing with the invariant culture below reads
        ' 8,5 as 8.5 whatever the system culture is.
        Dim s As String = m.Groups(1).Value.Replace(","c, "."c)

        Return Double.TryParse(
            s,
            Globalization.NumberStyles.Float,
            Globalization.CultureInfo.InvariantCulture,
            nominalMm)
    End Function

    ''' <summary>
    ''' Converts a millimetre length into Inventor database length units (centimetres) and writes it
    ''' to the editor. For example, 12 mm becomes 1.2. Non-positive values, a missing editor, or no
    ''' active document leave the editor unchanged.
    ''' </summary>
    Private Sub SetValueEditorLengthFromMm(ByVal ve As MiniToolbarValueEditor, ByVal valueMm As Double)
        If ve Is Nothing Then Exit Sub
        If valueMm <= 0.0# Then Exit Sub
        If _inventor Is Nothing OrElse _inventor.ActiveDocument Is Nothing Then Exit Sub

        Dim oldUi As Boolean = _isUiUpdating

        ' Any exception from the units lookup, conversion or assignment is swallowed. Finally
        ' restores the flag in every case.
        Try
            _isUiUpdating = True

            Dim uom As UnitsOfMeasure = _inventor.ActiveDocument.UnitsOfMeasure
            Dim valueInternal As Double = uom.ConvertUnits(valueMm, UnitsTypeEnum.kMillimeterLengthUnits, UnitsTypeEnum.kDatabaseLengthUnits)

            ve.Value = valueInternal
        Catch
        Finally
            _isUiUpdating = oldUi
        End Try
    End Sub

    ''' <summary>
    ''' Turns a size text into an "M" code built from its first number. " m10 " gives "M10", "M12,5"
    ''' gives "M12.5", and 1.23456 gives "M1.235". Blank text, no digits, failed parsing or a
    ''' non-positive number all return "M8".
    ''' </summary>
    Private Function NormalizeFitScrewSizeForLegacyPipeline(ByVal raw As String) As String
        Dim s As String = (If(raw, "")).Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(s) Then Return "M8"

        Dim match As Match = Regex.Match(s, "(\d+(?:[.,]\d+)?)")
        If match Is Nothing OrElse Not match.Success Then Return "M8"

        Dim value As String = match.Groups(1).Value.Replace(","c, "."c)
        Dim parsed As Double = 0.0#

        If Not Double.TryParse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) Then Return "M8"
        If parsed <= 0.0# Then Return "M8"

        ' Values within 0.0001 of a whole number are written without decimals, so "10.00001" gives
        ' "M10" rather than "M10.00001".
        If Math.Abs(parsed - Math.Round(parsed)) < 0.0001 Then Return "M" & CInt(parsed).ToString(Globalization.CultureInfo.InvariantCulture)
        Return "M" & parsed.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each tooltip builder here joins a fixed array of lines with vbCrLf: a heading line followed
    ''' by numbered entries, returned unchanged on every call.
    ''' </summary>
    Private Function BuildMainModeTooltip() As String
        Return String.Join(vbCrLf, {
            "Wybierz główny tryb działania addina:",
            "1. POŁĄCZENIE - tryb JOIN MODE do tworzenia i obsługi połączeń między elementami.",
            "2. INSERT NORMALIÓW - ręczne wstawianie normaliów z bindingów ROBOHOLE.",
            "3. OTWORY NOWE - tworzenie nowych otworów bez projekcji na drugi element.",
            "4. OTWORY RZUTY - tworzenie otworów przez rzutowanie na podstawie wskazanej geometrii.",
            "5. FASOLKI/KLUCZE RZUTY - tworzenie fasolek i kluczy przez rzutowanie."})
    End Function

    Private Function BuildMethodTooltip() As String
        Return String.Join(vbCrLf, {
            "Wybierz metodę tworzenia otworów:",
            "1. METODA OFFSETU - odsunięcie 4 krawędzi i budowa w rogach otworów pod gwint/śrubę, a w połowie boków otworów pod kołki.",
            "2. METODA CENTERLINE - budujesz otwory na linii łączącej śrdoki wskazanych krawędzi zgodnie z ustawieniami",
            "3. METODA LINII - budujesz otwory na linii łączącej wskazane krawędzie i odsunietej od 3 wskazanej krawędzi zgodnie z ustawieniami",
            "4. METODA SZKICU - budujesz otwory w oparciu o punkty ze szkicu 2D "})
    End Function

    ''' <summary>
    ''' Five numbered entries, one per join kind, each describing what is built on each side of the
    ''' connection.
    ''' </summary>
    Private Function BuildJoinModeTypeTooltip() As String
        Return String.Join(vbCrLf, {
            "Wybierz tryb działania narzędzia:",
            "1. GWINT - tworzysz gwint i rzutujesz go na drugi element, gdzie powstają otwory przelotowe pod śrubę.",
            "2. POD ŚRUBĘ - tworzysz otwory przelotowe pod śrubę i rzutujesz je na drugi element, gdzie powstaje gwint.",
            "3. PRZELOT - tworzysz po obu stronach otwory przelotowe, a docelowo połączenie śruba + nakrętka; kołki opcjonalne, tylko przelotowe.",
            "4. WKRĘT - tworzysz otwór gwintowany tylko po stronie SideA i docelowo wstawiasz wkręt bez budowania drugiej strony połączenia.",
            "5. PRZELOT FIT - tworzysz po obu stronach pasowane otwory przelotowe, a docelowo połączenie śruba pasowana + nakrętka, bez kołków."})
    End Function

    ''' <summary>
    ''' Shorter list with two entries, for the Wzorce mode type selector.
    ''' </summary>
    Private Function BuildWzorceTypeTooltip() As String
        Return String.Join(vbCrLf, {
            "Wybierz tryb działania narzędzia:",
            "1. GWINT - tworzysz otwory gwintowane według wybranego wzorca.",
            "2. POD ŚRUBĘ - tworzysz otwory przelotowe pod śrubę według wybranego wzorca i rodzaju gniazda."})
    End Function

    ''' <summary>
    ''' Prefixes text with the character at code point U+2699 and a space. For example, "X" becomes
    ''' that character followed by " X".
    ''' </summary>
    Private Function GearLabel(ByVal text As String) As String
        Return String.Format("{0} {1}", ChrW(&H2699), text)
    End Function

    ''' <summary>
    ''' Describes the shared settings group, covering the through option, fastening variant and
    ''' spacer material.
    ''' </summary>
    Private Function BuildCommonSettingsTooltip() As String
        Return String.Join(vbCrLf, {
            "Ustawienia wspólne dla bieżącej operacji:",
            "1. PRZEJŚCIOWY - określa, czy otwór ma być przelotowy czy nieprzelotowy.",
            "2. MOCOWANIE - dla PRZELOT FIT określa wariant pracy śruby pasowanej.",
            "3. MATERIAŁ PODKŁADKI - materiał ROBOSPACER z aktywnej biblioteki materiałowej projektu."})
    End Function

    Private Function BuildScrewSettingsTooltip() As String
        Return String.Join(vbCrLf, {
            "Parametry głównego otworu śruby / gwintu:",
            "1. Rozmiar śruby lub gwintu.",
            "2. Rodzaj gniazda / pogłębienia pod śrubę.",
            "3. CBORE MIN - minimalna głębokość pogłębienia pasowanego dla GWINT FIT / POD ŚRUBĘ FIT.",
            "4. Głębokość gwintu dla wariantu nieprzejściowego."})
    End Function

    Private Function BuildDowelSettingsTooltip() As String
        Return String.Join(vbCrLf, {
            "Parametry otworów pod kołki:",
            "1. KOŁKI - włącza lub wyłącza kołki w operacji.",
            "2. Tryb rozmieszczenia kołków.",
            "3. Rozmiar kołka.",
            "4. Głębokość otworu pod kołek dla wariantu nieprzejściowego."})
    End Function

    Private Function BuildGeometrySettingsTooltip() As String
        Return String.Join(vbCrLf, {
            "Parametry geometryczne układu otworów:",
            "1. ILOŚĆ OTWORÓW - liczba otworów w wybranym układzie.",
            "2. AUTO ROZSTAW - automatyczny dobór odległości między otworami.",
            "3. PITCH 1 / 2 / 3 - ręczne rozstawy między otworami.",
            "4. OFFSET - odsunięcie układu od krawędzi lub geometrii bazowej."})
    End Function

    ''' <summary>
    ''' False for a missing option. A missing profile is passed on as empty text, and the normalized
    ''' profile code is compared with "SetScrew" ignoring case.
    ''' </summary>
    Private Function IsWkretBinding(ByVal opt As JoinToolbarBindingOption) As Boolean
        If opt Is Nothing Then Return False
        Return String.Equals(FastenerBindingHelpers.NormalizeScrewProfileCode(If(opt.Profile, "")), "SetScrew", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads the compact toolbar setting. If reading it throws, the combo-based method UI is used
    ''' by default.
    ''' </summary>
    Private Function UseMethodComboUi() As Boolean
        Try
            Return My.Settings.RoboHole_CompactToolbarUi
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Compares the normalized dropdown text with each pattern's normalized caption and applies the
    ''' first match. Text that matches no caption changes nothing.
    ''' </summary>
    Private Sub ApplyMethodFromDropdownText(ByVal rawText As String)
        Dim t As String = Normalize(rawText)

        Select Case t
            Case Normalize(RoboHolePatternMeta.Caption(RoboHolePattern.Wzor1))
                SetPattern(RoboHolePattern.Wzor1)
            Case Normalize(RoboHolePatternMeta.Caption(RoboHolePattern.Wzor2))
                SetPattern(RoboHolePattern.Wzor2)
            Case Normalize(RoboHolePatternMeta.Caption(RoboHolePattern.Wzor3))
                SetPattern(RoboHolePattern.Wzor3)
            Case Normalize(RoboHolePatternMeta.Caption(RoboHolePattern.FromSketch))
                SetPattern(RoboHolePattern.FromSketch)
        End Select
    End Sub

    ''' <summary>
    ''' Case labels are written without spaces and in both accented and plain spellings. They match
    ''' only if Normalize produces text in that form. Unmatched text leaves the connection kind as
    ''' it was.
    ''' </summary>
    Private Sub ApplyJoinTypeFromDropdownText(ByVal rawText As String)
        Select Case Normalize(rawText)
            Case "GWINT" : SetToolbarConnectionKind(RoboJoinConnectionKind.Gwint)
            Case "PODŚRUBĘ", "PODSRUBĘ", "PODŚRUBE", "PODSRUBE" : SetToolbarConnectionKind(RoboJoinConnectionKind.PodSrube)
            Case "PRZELOT" : SetToolbarConnectionKind(RoboJoinConnectionKind.Przelot)
            Case "WKRĘT", "WKRET" : SetToolbarConnectionKind(RoboJoinConnectionKind.Wkret)
            Case "GWINTFIT" : SetToolbarConnectionKind(RoboJoinConnectionKind.GwintFit)
            Case "PODŚRUBĘFIT", "PODSRUBĘFIT", "PODŚRUBEFIT", "PODSRUBEFIT" : SetToolbarConnectionKind(RoboJoinConnectionKind.PodSrubeFit)
            Case "PRZELOTFIT" : SetToolbarConnectionKind(RoboJoinConnectionKind.PrzelotFit)
        End Select
    End Sub

    ''' <summary>
    ''' Maps the normalized dropdown text onto one of five modes by caption, then refreshes the
    ''' controls and raises the change event.
    ''' </summary>
    Private Sub ApplyMainModeFromDropdownText(ByVal rawText As String)
        Dim t As String = Normalize(rawText)

        ' Runs before _activeMode changes, so it acts on the bindings of the mode being left. It
        ' also runs when the text then matches no mode.
        CommitVisibleBindingSelections()

        If t = Normalize(RoboHoleModeMeta.Caption(RoboHoleMode.JoinMode)) Then
            _activeMode = RoboHoleMode.JoinMode
        ElseIf t = Normalize(RoboHoleModeMeta.Caption(RoboHoleMode.Wzorce)) Then
            _activeMode = RoboHoleMode.Wzorce
        ElseIf t = Normalize(RoboHoleModeMeta.Caption(RoboHoleMode.Otwor)) Then
            _activeMode = RoboHoleMode.Otwor
        ElseIf t = Normalize(RoboHoleModeMeta.Caption(RoboHoleMode.Fasolka)) Then
            _activeMode = RoboHoleMode.Fasolka
        ElseIf t = Normalize(RoboHoleModeMeta.Caption(RoboHoleMode.Insert)) Then
            _activeMode = RoboHoleMode.Insert
        Else
            ' Unrecognized text leaves the mode unchanged and skips the refresh and the change
            ' event.
            Exit Sub
        End If

        ' Visibility is refreshed before RaiseChanged, so listeners see controls that already
        ' match the new mode.
        SetControlsVisibility()
        RaiseChanged()
    End Sub

    ''' <summary>
    ''' Maps a hole count to a list index: 3 to 1, 4 to 2, 5 to 3, 6 to 4. Any other count,
    ''' including 2 or 8, also gives 4.
    ''' </summary>
    Private Function GetWzHoleCountIndexFromCanonical(ByVal canonicalCount As Integer) As Integer
        Select Case canonicalCount
            Case 3 : Return 1
            Case 4 : Return 2
            Case 5 : Return 3
            Case 6 : Return 4
            Case Else : Return 4
        End Select
    End Function

#End Region

End Class
