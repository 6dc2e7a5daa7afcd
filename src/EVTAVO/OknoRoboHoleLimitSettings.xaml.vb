' A WPF dialog for editing the numeric limits held by RoboHoleLimitPolicy, one grid line per
' setting. The constructor builds RoboHoleLimitUiRow objects from the policy's current values and
' binds them to dgLimits. Some rows feed several policy keys, which then share one value. On OK,
' pending grid edits are committed and each row's text is parsed and range-checked. Its value is
' written to every key of the row, cross-row relations are checked, and only then are the values
' saved and the policy reloaded. The defaults button resets the policy and rebuilds the rows.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls

Namespace EVTAVO

    Partial Public Class OknoRoboHoleLimitSettings
        Inherits Window

        ''' <summary>
        ''' Backing list for the grid; LoadRows clears and refills it, and each element is one
        ''' editable line.
        ''' </summary>
        Private ReadOnly _rows As New ObservableCollection(Of RoboHoleLimitUiRow)()
        ''' <summary>
        ''' Invariant culture keeps the dot as decimal separator whatever the system locale, so
        ''' formatted text parses back the same way in TryParseUserDouble.
        ''' </summary>
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Public Sub New()
            InitializeComponent()
            ' Must follow InitializeComponent, because LoadRows assigns dgLimits.ItemsSource and
            ' needs the grid to exist.
            LoadRows()
        End Sub

        Private Sub LoadRows()
            _rows.Clear()

            ' Keys missing from this dictionary are read one by one through GetDouble in AddRow.
            Dim values = RoboHoleLimitPolicy.GetCurrentValues()

            ' Arguments are group, caption, unit, inclusive min and max, hint text, then one or
            ' more policy keys; the call order here is the display order.
            AddRow(values, "GWINT", "Dodatkowe wiercenie pod gwintownik", "mm", 0.0, 20.0,
                   "Ile ROBOHOLE dodaje do głębokości gwintu przy otworach nieprzejściowych. To jest ten technologiczny zapas typu threadDepth + 3 mm.",
                   "ThreadBlindExtraDrillMm")

            ' Three keys share this row: the shown value comes from the first key only, and on OK
            ' the entered value is written to all three. Since JoinScrewMaxEngagementD is one of
            ' them, ValidateRelations compares the screw minimum and preferred rows against this
            ' row.
            AddRow(values, "GWINT", "Głębokość / górny limit śruby", "D", 0.5, 10.0,
                   "Wspólne ustawienie: proponowana głębokość gwintu w MiniToolbarze oraz górny limit okna doboru śruby. Przykład: 3 oznacza 3D.",
                   "AutoTapDepthFactor", "AutoFitTapDepthFactor", "JoinScrewMaxEngagementD")

            AddRow(values, "ŚRUBA", "Minimalne wejście gwintu", "D", 0.1, 10.0,
                   "Minimalna długość wejścia gwintu używana przy doborze śruby w JOIN. Przykład: 2 oznacza 2D.",
                   "JoinScrewMinEngagementD")

            AddRow(values, "ŚRUBA", "Preferowane wejście gwintu", "D", 0.1, 10.0,
                   "Preferowana długość wejścia gwintu. Program wybiera najbliższy wariant katalogowy w tym kierunku, jeśli geometria pozwala.",
                   "JoinScrewPreferredEngagementD")

            AddRow(values, "ŚRUBA", "Próg ostrzeżenia", "D", 0.1, 5.0,
                   "Jeśli realne wejście gwintu spadnie poniżej tej wartości, ROBOHOLE powinien ostrzec użytkownika.",
                   "JoinWarningMinEngagementD")

            AddRow(values, "ŚRUBA", "Awaryjne preferowane wejście", "D", 0.1, 10.0,
                   "Wspólne ustawienie dla zdegradowanego okna katalogowego i trybów fasolka/klucz. Używane, gdy geometria nie pozwala na normalne okno.",
                   "JoinDegradedPreferredEngagementD", "SlotInsertPreferredEngagementD")

            AddRow(values, "ŚRUBA", "Awaryjny floor kompensacji", "D", 0.1, 5.0,
                   "Dolny próg bezpieczeństwa po kompensacji długości katalogowej. Zostaw nisko, np. 0,5D, żeby nie blokować trudnych przypadków.",
                   "JoinCompensationWarningFloorD")

            AddRow(values, "ŚRUBA", "Rezerwa gniazda stożkowego", "mm", 0.0, 5.0,
                   "Odejmowana od głębokości gniazda stożkowego przy szacowaniu katalogowej długości śruby stożkowej.",
                   "CountersunkSeatReserveMm")

            AddRow(values, "FASOLKA", "Minimalne wejście", "D", 0.1, 10.0,
                   "Minimalne wejście dla FASOLKA/KLUCZ + WSTAW NORMALIA.",
                   "SlotInsertMinEngagementD")

            AddRow(values, "KOŁEK", "Minimalne osadzenie", "D", 0.1, 10.0,
                   "Minimalne osadzenie kołka po stronie materiału.",
                   "JoinDowelMinEmbedmentD")

            AddRow(values, "KOŁEK", "Preferowane osadzenie", "D", 0.1, 10.0,
                   "Preferowana głębokość osadzenia kołka.",
                   "JoinDowelPreferredEmbedmentD")

            ' JoinDowelMaxEmbedmentD is shared here, so this row is the upper bound in the dowel
            ' relation check.
            AddRow(values, "KOŁEK", "Głębokość / górny limit kołka", "D", 0.5, 10.0,
                   "Wspólne ustawienie: proponowana głębokość kołka w MiniToolbarze oraz górny limit okna doboru kołka.",
                   "AutoDowelDepthFactor", "JoinDowelMaxEmbedmentD")

            AddRow(values, "PRZELOT", "Wystawanie śruby za nakrętkę", "mm", 0.0, 20.0,
                   "Zapas długości śruby za nakrętką/podkładką w połączeniach przelotowych.",
                   "PrzelotMainScrewProtrusionMm")

            AddRow(values, "PRZELOT", "Awaryjny zapas długości stacku", "mm", 0.0, 50.0,
                   "Fallback dla starszego doboru: długość stacku + ten zapas.",
                   "PrzelotStackLengthReserveMm")

            ' ValidateRelations requires this offset to be at least the max offset, because a
            ' larger subtraction from OuterSpan gives the lower window bound.
            AddRow(values, "PRZELOT FIT", "Clamp window - min offset", "mm", 0.0, 20.0,
                   "Dla MOCOWANIE/FIT: dolna granica okna części pasowanej liczona jako OuterSpan minus ta wartość.",
                   "PrzelotFitClampWindowMinOffsetMm")

            AddRow(values, "PRZELOT FIT", "Clamp window - max offset", "mm", 0.0, 20.0,
                   "Dla MOCOWANIE/FIT: górna granica okna części pasowanej liczona jako OuterSpan minus ta wartość.",
                   "PrzelotFitClampWindowMaxOffsetMm")

            AddRow(values, "PRZELOT FIT", "Minimalny virtual spacer", "mm", 0.0, 50.0,
                   "Minimalna grubość wirtualnego ROBOSPACER używana do liczenia wymagań dla śruby pasowanej.",
                   "PrzelotFitMinVirtualSpacerMm")

            AddRow(values, "PRZELOT FIT", "Luz średnicy ROBOSPACER", "mm", 0.0, 5.0,
                   "Luz średnicy wewnętrznej ROBOSPACER względem średnicy części pasowanej śruby.",
                   "PrzelotFitRobospacerIdClearanceMm")

            AddRow(values, "WKŁADKA", "Zapas gwintu nośnego za wkładką", "mm", 0.0, 30.0,
                   "Wkładka gwintowana: wymagany gwint nośny = długość wkładki + ten zapas.",
                   "ThreadInsertCarrierExtraThreadMm")

            AddRow(values, "WKRĘT", "Zapas dla nakrętki kontrującej", "mm", 0.0, 30.0,
                   "Wkręt z nakrętką: dodatkowy zapas doliczany do KOH nakrętki kontrującej.",
                   "WkretLockNutExtraLengthMm")

            AddRow(values, "WZOR3", "Minimalny materiał", "mm", 0.0, 20.0,
                   "Minimalny wolny materiał między obrysami otworów w automatycznym rozstawie WZOR3.",
                   "Wzor3MinMaterialMm")

            AddRow(values, "WZOR3", "Min. pitch kołków dla 4 otworów", "mm", 0.0, 100.0,
                   "Specjalna reguła dla układu 4-otworowego z kołkami: minimalny rozstaw pary kołków.",
                   "Wzor3MinDowelPairPitchMmFor4Holes")

            AddRow(values, "WZOR3", "AutoPitch margines końca", "mm", 0.0, 50.0,
                   "Margines od końca osi roboczej przy automatycznym rozstawie.",
                   "Wzor3AutoPitchEndMarginMm")

            AddRow(values, "WZOR3", "AutoPitch min Pitch1", "mm", 0.0, 200.0,
                   "Minimalny pierwszy rozstaw w automatycznym rozstawie.",
                   "Wzor3AutoPitchMinPitch1Mm")

            AddRow(values, "WZOR3", "AutoPitch krok", "mm", 0.1, 50.0,
                   "Krok siatki, po której solver dobiera automatyczny rozstaw.",
                   "Wzor3AutoPitchStepMm")

            dgLimits.ItemsSource = _rows
        End Sub

        Private Sub AddRow(values As Dictionary(Of String, Double),
                           groupName As String,
                           caption As String,
                           unitText As String,
                           minValue As Double,
                           maxValue As Double,
                           description As String,
                           ParamArray policyKeys As String())

            ' Only the first key supplies the displayed value; any other keys in the row are not
            ' shown and get overwritten with this value on OK.
            Dim firstKey As String = If(policyKeys IsNot Nothing AndAlso policyKeys.Length > 0, policyKeys(0), "")
            Dim value As Double = 0.0

            ' The snapshot is preferred, with a per-key policy lookup as the fallback.
            If values IsNot Nothing AndAlso values.ContainsKey(firstKey) Then
                value = values(firstKey)
            Else
                value = RoboHoleLimitPolicy.GetDouble(firstKey)
            End If

            _rows.Add(New RoboHoleLimitUiRow() With {
                .GroupName = groupName,
                .Caption = caption,
                .UnitText = unitText,
                .MinValue = minValue,
                .MaxValue = maxValue,
                .Description = description,
                .PolicyKeys = policyKeys.ToList(),
                .ValueText = FormatValue(value)
            })
        End Sub

        Private Shared Function FormatValue(value As Double) As String
            ' "0.###" rounds to three decimals and drops trailing zeros: 3.0 gives "3", 0.2 gives
            ' "0.2", 1.23456 gives "1.235". Because OK saves what the text holds, a stored value
            ' with more decimals is saved rounded.
            Return value.ToString("0.###", Inv)
        End Function

        ''' <summary>
        ''' Returns False with value 0 for null or blank text; otherwise accepts comma or dot, so
        ''' "0,5" and "0.5" both give 0.5.
        ''' </summary>
        Private Shared Function TryParseUserDouble(raw As String, ByRef value As Double) As Boolean
            value = 0.0
            Dim txt = If(raw, "").Trim()
            If String.IsNullOrWhiteSpace(txt) Then Return False

            ' Every comma becomes a dot, so a comma thousands separator reads as a decimal point:
            ' "1,000" parses as 1.
            txt = txt.Replace(","c, "."c)
            Return Double.TryParse(txt, Globalization.NumberStyles.Float, Inv, value)
        End Function

        Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
            ' Committing first moves text still in an editing cell into row.ValueText before it is
            ' read below.
            If Not CommitGridEdits() Then Exit Sub

            ' Rows overwrite their keys in this dictionary; keys that belong to no row keep their
            ' current values and are saved unchanged.
            Dim values = RoboHoleLimitPolicy.GetCurrentValues()
            Dim uniqueValues As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

            For Each row In _rows
                Dim value As Double = 0.0

                ' The loop stops at the first bad row, so nothing is saved unless every row parses
                ' and is in range.
                If Not TryParseUserDouble(row.ValueText, value) Then
                    ShowRowError(row, "Wpisz liczbę. Możesz użyć przecinka albo kropki.")
                    Exit Sub
                End If

                ' Bounds are inclusive: for 0.1 to 5.0, 5 passes and 5.01 is rejected.
                If value < row.MinValue OrElse value > row.MaxValue Then
                    ShowRowError(row, "Wartość musi być w zakresie " & row.AllowedText & " " & row.UnitText & ".")
                    Exit Sub
                End If

                ' A shared row writes the same value to each of its keys.
                For Each key In row.PolicyKeys
                    values(key) = value
                    uniqueValues(key) = value
                Next
            Next

            Dim errorText As String = ""
            ' Relations span several rows, so they are checked only after every row has been
            ' merged into values.
            If Not ValidateRelations(values, errorText) Then
                MessageBox.Show(errorText, "Limity ROBOHOLE", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

            ' Save comes before Reload, and DialogResult is set only after both return.
            RoboHoleLimitPolicy.SaveValues(values)
            RoboHoleLimitPolicy.Reload()
            ' A caller using ShowDialog receives True only on this path.
            DialogResult = True
            Close()
        End Sub

        Private Function CommitGridEdits() As Boolean
            Try
                ' Cell then row, both leaving edit mode; an exception here makes OK stop without
                ' saving.
                dgLimits.CommitEdit(DataGridEditingUnit.Cell, True)
                dgLimits.CommitEdit(DataGridEditingUnit.Row, True)
                Return True
            Catch ex As Exception
                MessageBox.Show("Nie udało się zakończyć edycji tabeli: " & ex.Message, "Limity ROBOHOLE", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End Try
        End Function

        Private Sub ShowRowError(row As RoboHoleLimitUiRow, message As String)
            If row IsNot Nothing Then
                ' The failing row is selected and scrolled into view, so the user sees which
                ' setting the message refers to.
                dgLimits.SelectedItem = row
                dgLimits.ScrollIntoView(row)
            End If

            MessageBox.Show((If(row Is Nothing, "", row.Caption & vbCrLf & vbCrLf)) & message, "Limity ROBOHOLE", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Sub

        ''' <summary>
        ''' Three checks in order, and the first failure sets errorText and returns False. Screw and
        ''' dowel need minimum ≤ preferred ≤ max: 2, 3, 3 passes and 2, 4, 3 fails. The clamp pair
        ''' needs min offset ≥ max offset: 3 and 0.2 pass, 0.2 and 3 fail.
        ''' </summary>
        Private Function ValidateRelations(values As Dictionary(Of String, Double), ByRef errorText As String) As Boolean
            errorText = ""

            Dim min As Double = GetValueLimits(values, "JoinScrewMinEngagementD")
            Dim pref As Double = GetValueLimits(values, "JoinScrewPreferredEngagementD")
            Dim max As Double = GetValueLimits(values, "JoinScrewMaxEngagementD")

            If min > pref OrElse pref > max Then
                errorText = "ŚRUBA: wartości muszą spełniać warunek:" & vbCrLf & "minimum <= preferowane <= górny limit."
                Return False
            End If

            Dim dowelMin As Double = GetValueLimits(values, "JoinDowelMinEmbedmentD")
            Dim dowelPref As Double = GetValueLimits(values, "JoinDowelPreferredEmbedmentD")
            Dim dowelMax As Double = GetValueLimits(values, "JoinDowelMaxEmbedmentD")

            If dowelMin > dowelPref OrElse dowelPref > dowelMax Then
                errorText = "KOŁEK: wartości muszą spełniać warunek:" & vbCrLf & "minimum <= preferowane <= górny limit."
                Return False
            End If

            Dim clampMin As Double = GetValueLimits(values, "PrzelotFitClampWindowMinOffsetMm")
            Dim clampMax As Double = GetValueLimits(values, "PrzelotFitClampWindowMaxOffsetMm")

            ' Example: with OuterSpan 40, offsets 3 and 0.2 give a window from 37 to 39.8;
            ' reversed offsets would put the lower bound above the upper.
            If clampMin < clampMax Then
                errorText = "PRZELOT FIT: min offset powinien być większy lub równy max offset." & vbCrLf & "Dla typowego okna zostaw np. 3 mm oraz 0,2 mm."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Same lookup order as AddRow: dictionary value first, then the policy.
        ''' </summary>
        Private Function GetValueLimits(values As Dictionary(Of String, Double), key As String) As Double
            If values IsNot Nothing AndAlso values.ContainsKey(key) Then
                Return values(key)
            End If

            Return RoboHoleLimitPolicy.GetDouble(key)
        End Function

        Private Sub BtnDefaults_Click(sender As Object, e As RoutedEventArgs)
            Dim res = MessageBox.Show("Przywrócić domyślne limity ROBOHOLE?", "Limity ROBOHOLE",
                                      MessageBoxButton.YesNo, MessageBoxImage.Question)

            If res <> MessageBoxResult.Yes Then Exit Sub

            ' Reset, reload, then rebuild the rows from the new values; any unsaved edits in the
            ' grid are discarded.
            RoboHoleLimitPolicy.ResetToDefaults()
            RoboHoleLimitPolicy.Reload()
            LoadRows()
        End Sub

    End Class

End Namespace
