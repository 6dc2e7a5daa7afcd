' Runs two checks on the active Inventor assembly, a hole check and a collision check, lists their
' issues in a WPF window, and takes the user to an issue in the model when a row is picked. Each
' run goes through PrepareAnalysis, then RunCollection or OnCollision, then ShowResults, which
' keeps the unfiltered issues and renders them through the collision filters. Picking a row starts
' a short timer whose tick calls OnIssueActivated. That call either draws the interference body as
' client graphics or selects, highlights and zooms to the issue's components and holes.
' _resultsDocument ties the shown results to one assembly; once another document is active,
' results, highlight, selection and overlay are cleared. _busy and _ready gate the run, refresh,
' scope and selection paths.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32

Partial Public Class ROBOINSPECTOR
    Inherits Window

    ''' <summary>
    ''' Set only by the constructor that takes an Inventor instance; with the parameterless
    ''' constructor it stays null and _ready stays False, so the gated paths never reach it.
    ''' </summary>
    Private ReadOnly _inventor As Inventor.Application
    ''' <summary>
    ''' Debounces row selection: each selection change restarts it, and ActivateSelectedResult runs
    ''' only after the selection has rested for the 150 ms set in the constructor.
    ''' </summary>
    Private ReadOnly _selectionTimer As New System.Windows.Threading.DispatcherTimer()
    ''' <summary>
    ''' True only between attaching an Inventor instance and OnClosed.
    ''' </summary>
    Private _ready As Boolean
    ''' <summary>
    ''' True while an analysis runs; changed only through SetBusy.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Assembly the current results belong to; compared by reference with the active document to
    ''' decide whether the list is still valid.
    ''' </summary>
    Private _resultsDocument As Inventor.AssemblyDocument
    ''' <summary>
    ''' Unfiltered data of the last run, kept so toggling a collision filter can rebuild the list
    ''' without rerunning the analysis.
    ''' </summary>
    Private _allIssues As IReadOnlyList(Of ValidationIssue)
    Private _allDiagnostics As IReadOnlyList(Of String)
    Private _resultsSummary As String

    ''' <summary>
    ''' Per-user registry key where the chosen scope is stored as the AnalysisScope name.
    ''' </summary>
    Private Const SettingsKey As String = "Software\TELDENEX\HoleValidator"

    ''' <summary>
    ''' Highlight set and the document it was created in; reused while that document stays active
    ''' and replaced otherwise.
    ''' </summary>
    Private _highlight As Inventor.HighlightSet
    Private _highlightDoc As Inventor.Document
    ''' <summary>
    ''' Document whose SelectSet this window last filled, kept so it can be cleared later even if
    ''' another document has become active.
    ''' </summary>
    Private _selectionDoc As Inventor.Document

    ''' <summary>
    ''' Fixed name for the single overlay, so an existing one can be found and deleted before a new
    ''' one is added.
    ''' </summary>
    Private Const FragmentGraphicsId As String = "ROBOINSPECTOR.Interference"
    ''' <summary>
    ''' Current overlay and its document, needed to delete it and to restore that document's dirty
    ''' flag.
    ''' </summary>
    Private _fragmentGraphics As Inventor.ClientGraphics
    Private _fragmentDoc As Inventor.Document

    ''' <summary>
    ''' Sets the version label, wires the debounce timer and restores the saved scope; a registry
    ''' failure falls back to index 0. Setting SelectedIndex here raises ScopeSelectionChanged, but
    ''' _ready is still False, so the handler neither clears results nor writes the value back.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Dim ver = GetType(ROBOINSPECTOR).Assembly.GetName().Version

        If (ver IsNot Nothing) Then txtVersion.Text = $"WERSJA: {ver.Major}.{ver.Minor}.{ver.Build}"

        _selectionTimer.Interval = TimeSpan.FromMilliseconds(150)
        AddHandler _selectionTimer.Tick, AddressOf ActivateSelectedResult

        Try
            Using key = Registry.CurrentUser.OpenSubKey(SettingsKey)
                ' Only the exact string "AllParts" selects index 1; any other value, a missing
                ' value or a missing key selects 0.
                cmbScope.SelectedIndex = If(TryCast(key?.GetValue("Scope"), String) = "AllParts", 1, 0)
            End Using
        Catch
            cmbScope.SelectedIndex = 0
        End Try
    End Sub

    ''' <summary>
    ''' Runs the parameterless constructor first, then attaches Inventor and only then sets _ready,
    ''' so RefreshContext is the first call allowed to touch Inventor.
    ''' </summary>
    Public Sub New(inventor As Inventor.Application)
        Me.New()

        If inventor Is Nothing Then Throw New ArgumentNullException(NameOf(inventor))
        _inventor = inventor
        _ready = True
        RefreshContext()
    End Sub

    ''' <summary>
    ''' Index 1 maps to AllParts; every other index, including -1 with nothing selected, maps to
    ''' TopAssembly.
    ''' </summary>
    Public ReadOnly Property Scope As AnalysisScope
        Get
            Return If(cmbScope.SelectedIndex = 1, AnalysisScope.AllParts, AnalysisScope.TopAssembly)
        End Get
    End Property

    ''' <summary>
    ''' Any value other than TopAssembly gets the SUBASSEMBLY label.
    ''' </summary>
    Public Shared Function ScopeName(value As AnalysisScope) As String
        Return If(value = AnalysisScope.TopAssembly, "TOP ASSEMBLY", "SUBASSEMBLY")
    End Function

    ''' <summary>
    ''' Common gate for both analyses. It returns False untouched when not ready or busy. It sets a
    ''' status and returns False when the license feature is inactive or no assembly is active.
    ''' Otherwise it clears old results and binds the new run to the active assembly.
    ''' </summary>
    Private Function PrepareAnalysis() As Boolean
        If Not _ready OrElse _busy Then Return False

        If Not LicenseCacheManager.IsFeatureActive("EVTAVO") Then
            SetStatus("Brak aktywnej licencji EVTAVO.")
            Return False
        End If

        Dim assy = GetActiveAssembly()

        If assy Is Nothing Then
            RefreshContext()
            SetStatus("Otwórz aktywne złożenie (.iam) i spróbuj ponownie.")
            Return False
        End If

        ' ClearResults resets _resultsDocument, so the assignment has to come after it.
        ClearResults()
        _resultsDocument = assy
        SetAssemblyName(assy.DisplayName)
        Return True
    End Function

    ''' <summary>
    ''' Re-checks the active document: results are dropped when a different document, or none, is
    ''' now active, and the run buttons are enabled only with an active assembly and an active
    ''' license feature. Returns early while busy, which is why SetBusy(False) calls it again.
    ''' </summary>
    Private Sub RefreshContext()
        If Not _ready OrElse _busy Then Return

        Dim assy = GetActiveAssembly()

        If _resultsDocument IsNot Nothing AndAlso Not ReferenceEquals(assy, _resultsDocument) Then
            ClearResults()
            SetStatus("Zmieniono dokument. Uruchom analizę ponownie.")
        End If

        SetAssemblyName(assy?.DisplayName)
        AnalysisActions.IsEnabled = assy IsNot Nothing AndAlso LicenseCacheManager.IsFeatureActive("EVTAVO")
    End Sub

    ''' <summary>
    ''' Returning to the window after working in Inventor re-validates the results against the
    ''' now-active document.
    ''' </summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        RefreshContext()
    End Sub

    ''' <summary>
    ''' Blank or null names show the no-assembly placeholder.
    ''' </summary>
    Public Sub SetAssemblyName(name As String)
        txtAssembly.Text = If(String.IsNullOrWhiteSpace(name), "BRAK AKTYWNEGO ZŁOŻENIA", name)
    End Sub

    ''' <summary>
    ''' Null text becomes an empty string; the tooltip mirrors the text so long summaries can still
    ''' be read in full.
    ''' </summary>
    Public Sub SetStatus(text As String)
        txtStatus.Text = If(text, String.Empty)
        txtStatus.ToolTip = txtStatus.Text

        ' Skipped before the window is loaded and once dispatcher shutdown has begun.
        If IsLoaded AndAlso Not Dispatcher.HasShutdownStarted Then
            ' Force a render pass so the new status text is repainted while the UI thread is busy.
            Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Render,
                               New Action(Sub() txtStatus.UpdateLayout()))
        End If
    End Sub

    ''' <summary>
    ''' Stopping the timer drops a pending row activation so it cannot reach Inventor during a run.
    ''' </summary>
    Public Sub SetBusy(busy As Boolean)
        _busy = busy
        _selectionTimer.Stop()
        AnalysisActions.IsEnabled = Not busy AndAlso _ready
        cmbScope.IsEnabled = Not busy
        lvResults.IsEnabled = Not busy
        ' Nothing removes the override so the window's normal cursor returns.
        Cursor = If(busy, Cursors.Wait, Nothing)
        ' Must follow the _busy assignment, since RefreshContext returns immediately while busy.
        If Not busy Then RefreshContext()
    End Sub

    ''' <summary>
    ''' Drops the list and every stored result, then through OnScopeChanged removes the highlight,
    ''' the interference overlay and the Inventor selection made for the last result.
    ''' </summary>
    Private Sub ClearResults()
        _selectionTimer.Stop()
        lvResults.ItemsSource = Nothing
        _resultsDocument = Nothing
        _allIssues = Nothing
        _allDiagnostics = Nothing
        _resultsSummary = Nothing
        OnScopeChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A scope change invalidates the current results, since TopLevelOnly and the analyzer both
    ''' depend on scope, and persists the new scope; a registry failure is ignored and the choice
    ''' still applies to this session.
    ''' </summary>
    Private Sub ScopeSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbScope.SelectionChanged
        If Not _ready OrElse _busy Then Return
        ClearResults()

        Try
            Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
                key?.SetValue("Scope", Scope.ToString())
            End Using
        Catch
        End Try

        SetStatus("Zakres: " & ScopeName(Scope) & " — uruchom analizę.")
    End Sub

    ''' <summary>
    ''' Turns issues into display rows and appends one row per diagnostic message after them;
    ''' diagnostic rows carry no Issue, so selecting one activates nothing.
    ''' </summary>
    Private Sub RenderResults(issues As IReadOnlyList(Of ValidationIssue), summary As String, Optional diagnostics As IReadOnlyList(Of String) = Nothing)
        Dim list = New List(Of InspectorRow)()

        For Each issue In issues
            ' Anything that is neither Error nor Warning is labelled OK.
            Dim severity = If(issue.Severity = IssueSeverity.Error, "BŁĄD",
                              If(issue.Severity = IssueSeverity.Warning, "OSTRZEŻENIE", "OK"))
            ' Deviation uses up to three decimals: 0.25 shows as "0.25 mm", 1.23456 as "1.235 mm";
            ' a missing deviation shows a dash.
            list.Add(New InspectorRow With {
                .Category = ValidationIssue.TypeLabel(issue.Type),
                .Severity = severity,
                .Deviation = If(issue.DeviationMm Is Nothing, "—", issue.DeviationMm.GetValueOrDefault().ToString("0.###") & " mm"),
                .Description = issue.Message,
                .Issue = issue
            })
        Next

        If diagnostics IsNot Nothing Then
            For Each message In diagnostics
                list.Add(New InspectorRow With {
                    .Category = "diagnostyka API",
                    .Severity = "OSTRZEŻENIE",
                    .Deviation = "—",
                    .Description = message,
                    .IsDiagnostic = True
                })
            Next
        End If

        lvResults.ItemsSource = list
        SetStatus(summary)
    End Sub

    ''' <summary>
    ''' Entry point for finished runs: stores the unfiltered data and renders it through the
    ''' filters, so later filter toggles can re-render from the same data.
    ''' </summary>
    Public Sub ShowResults(issues As IReadOnlyList(Of ValidationIssue), summary As String, Optional diagnostics As IReadOnlyList(Of String) = Nothing)
        _allIssues = issues
        _allDiagnostics = diagnostics
        _resultsSummary = summary
        ApplyCollisionFilters()
    End Sub

    ''' <summary>
    ''' Does nothing until a run has stored issues, which makes the checkbox resets in
    ''' SetCollisionFiltersEnabled harmless after ClearResults. Example: 10 issues with 3 hidden
    ''' append a hidden count of 3 and a shown count of 7 to the summary; with none hidden the
    ''' summary is unchanged.
    ''' </summary>
    Private Sub ApplyCollisionFilters()
        If _allIssues Is Nothing Then Return

        Dim filtered = New List(Of ValidationIssue)()
        For Each issue In _allIssues
            If ShouldHideCollision(issue) Then Continue For
            filtered.Add(issue)
        Next

        Dim hidden = _allIssues.Count - filtered.Count
        Dim summary = _resultsSummary
        If hidden > 0 Then summary &= $"  |  Ukryto filtrami: {hidden}  |  Wyświetlono: {filtered.Count}"
        RenderResults(filtered, summary, _allDiagnostics)
    End Sub

    ''' <summary>
    ''' Only Collision issues can be hidden; a collision is hidden as soon as any one of its
    ''' occurrences matches any checked filter. Checkboxes that do not exist yet count as unchecked.
    ''' </summary>
    Private Function ShouldHideCollision(issue As ValidationIssue) As Boolean
        If issue Is Nothing OrElse issue.Type <> IssueType.Collision Then Return False

        Dim hideContentCenter = chkHideContentCenter IsNot Nothing AndAlso chkHideContentCenter.IsChecked.GetValueOrDefault(False)
        Dim hidePurchased = chkHidePurchased IsNot Nothing AndAlso chkHidePurchased.IsChecked.GetValueOrDefault(False)
        Dim hideReference = chkHideReference IsNot Nothing AndAlso chkHideReference.IsChecked.GetValueOrDefault(False)
        ' With no filter checked the occurrences are never read, so no per-issue Inventor calls
        ' are made.
        If Not hideContentCenter AndAlso Not hidePurchased AndAlso Not hideReference Then Return False

        For Each occurrence In issue.Occurrences
            If occurrence Is Nothing Then Continue For
            If hideContentCenter AndAlso IsContentCenterOccurrence(occurrence) Then Return True
            If hidePurchased AndAlso occurrence.BOMStructure = Inventor.BOMStructureEnum.kPurchasedBOMStructure Then Return True
            If hideReference AndAlso occurrence.BOMStructure = Inventor.BOMStructureEnum.kReferenceBOMStructure Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Unchecking the boxes raises their Unchecked handlers, which call ApplyCollisionFilters;
    ''' after ClearResults that finds no stored issues and returns.
    ''' </summary>
    Public Sub SetCollisionFiltersEnabled(enabled As Boolean)
        If CollisionFilters Is Nothing Then Return
        CollisionFilters.IsEnabled = enabled
        If Not enabled Then
            chkHideContentCenter.IsChecked = False
            chkHidePurchased.IsChecked = False
            chkHideReference.IsChecked = False
        End If
    End Sub

    ' Content Center parts are marked as content members on their part definition.
    Private Shared Function IsContentCenterOccurrence(occurrence As Inventor.ComponentOccurrence) As Boolean
        ' Subassembly occurrences have no part definition and count as not Content Center; a
        ' failure while reading the definition also returns False.
        Try
            Dim part = TryCast(occurrence.Definition, Inventor.PartComponentDefinition)
            Return part IsNot Nothing AndAlso part.IsContentMember
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each change restarts the debounce; an empty selection leaves the timer stopped, so nothing
    ''' is activated.
    ''' </summary>
    Private Sub ResultSelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvResults.SelectionChanged
        If Not _ready OrElse _busy Then Return
        _selectionTimer.Stop()
        If lvResults.SelectedItem IsNot Nothing Then _selectionTimer.Start()
    End Sub

    ''' <summary>
    ''' Timer tick, stopped first so it fires once per selection. Results are re-validated against
    ''' the active assembly before Inventor is touched, since the user may have switched documents
    ''' after the run.
    ''' </summary>
    Private Sub ActivateSelectedResult(sender As Object, e As EventArgs)
        _selectionTimer.Stop()
        If _busy OrElse Not IsLoaded Then Return
        If Not LicenseCacheManager.IsFeatureActive("EVTAVO") Then Return

        If _resultsDocument Is Nothing OrElse Not ReferenceEquals(GetActiveAssembly(), _resultsDocument) Then
            ClearResults()
            RefreshContext()
            SetStatus("Zmieniono dokument. Uruchom analizę ponownie.")
            Return
        End If

        Dim row = TryCast(lvResults.SelectedItem, InspectorRow)
        If row Is Nothing OrElse row.Issue Is Nothing Then Return

        OnIssueActivated(Me, row.Issue)

        ' Brings focus back to this window and the list after the Inventor calls, so the keyboard
        ' keeps moving through results.
        If IsLoaded Then
            Activate()
            lvResults.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Closing is refused while an analysis runs, so OnClosed cleanup never overlaps a run.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If _busy Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Unhooks the timer and, through ClearResults, removes the highlight, overlay and selection
    ''' left in Inventor; _ready is cleared in Finally so the gated handlers stay inert even if
    ''' cleanup throws.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        Try
            _selectionTimer.Stop()
            RemoveHandler _selectionTimer.Tick, AddressOf ActivateSelectedResult
            ClearResults()
        Finally
            _ready = False
            MyBase.OnClosed(e)
        End Try
    End Sub

    ' ===== Event handlers ===================================

    Private Sub OnRun(sender As Object, e As RoutedEventArgs) Handles btnCheckHoles.Click
        ' PrepareAnalysis has already cleared old results and bound the run to the active
        ' assembly.
        If Not PrepareAnalysis() Then Return
        RunCollection()
    End Sub

    ''' <summary>
    ''' Clears the highlight, and with it the overlay, plus the selection this window made; a
    ''' failing SelectSet.Clear is ignored so the reference is still dropped.
    ''' </summary>
    Private Sub OnScopeChanged(sender As Object, e As EventArgs)
        ClearHighlight()
        If _selectionDoc IsNot Nothing Then
            Try : _selectionDoc.SelectSet.Clear() : Catch : End Try
            _selectionDoc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs the interference analysis. Filters are disabled and reset for the run and re-enabled
    ''' only after a successful ShowResults, so a failed run leaves them off.
    ''' </summary>
    Private Sub OnCollision(sender As Object, e As RoutedEventArgs) Handles btnCheckCollisions.Click
        If Not PrepareAnalysis() Then Return

        Dim assy = GetActiveAssembly()
        If assy Is Nothing Then
            SetStatus("Otwórz aktywne złożenie (.iam) i spróbuj ponownie.")
            Return
        End If

        SetAssemblyName(assy.DisplayName)

        ' Interference analysis on a large assembly can take a long time.
        Dim spinner As SpinnerManager = Nothing
        SetCollisionFiltersEnabled(False)
        SetBusy(True)
        SetStatus("Analiza kolizji (może potrwać przy dużym złożeniu)...")
        spinner = New SpinnerManager()
        spinner.Start(New System.Windows.Interop.WindowInteropHelper(Me).Handle, Me, Nothing, "ROBO INSPECTOR - analiza kolizji...")
        spinner.UpdateProgressIndeterminate(0, 0)

        ClearHighlight()

        Try
            Dim selectedScope = Me.Scope
            Dim analyzer = New CollisionAnalyzer(_inventor)
            Dim settings = New CollisionSettings()
            Dim issues = analyzer.Analyze(assy, settings, selectedScope)

            ' The subassembly-internal count appears only for top-assembly scope, and the warning
            ' count only when nonzero.
            Dim summary = $"Zakres: {ScopeName(selectedScope)}  |  Kolizje: {issues.Count}  |  " &
                           $"Sprawdzono komponentów: {analyzer.CheckedCount}  " &
                           $"Pominięto (łączniki): {analyzer.IgnoredCount}" &
                           If(selectedScope = AnalysisScope.TopAssembly, $"  |  Wewnątrz podzłożeń (pominięte): {analyzer.InternalSkippedCount}", "") &
                           If(analyzer.Warnings.Count > 0, $"  |  Ostrzeżenia: {analyzer.Warnings.Count}", "")
            ' Excluded occurrence paths are listed in the summary, separated by semicolons.
            If analyzer.ExcludedOccurrencePaths.Count > 0 Then
                summary &= "  |  Wykluczono z analizy: " & String.Join("; ", analyzer.ExcludedOccurrencePaths)
            End If

            ' Occurrences the analyzer flagged as API blockers become one diagnostic row listing
            ' them one per line, shown after the issues.
            Dim apiBlockerCandidates = New List(Of String)()

            If analyzer.ApiBlockerCandidates.Count > 0 Then
                apiBlockerCandidates.Add("BŁĄD API INVENTORA: analizy kolizji nie można było wykonać z udziałem jednego z poniższych elementów:" & vbCrLf &
                                          String.Join(vbCrLf, analyzer.ApiBlockerCandidates))
            End If

            ShowResults(issues, summary, apiBlockerCandidates)
            SetCollisionFiltersEnabled(True)
        Catch ex As Exception
            ' A failure ends as a status message only; the list stays empty from PrepareAnalysis.
            SetStatus("Błąd analizy kolizji: " & ex.Message)
        Finally
            ' Spinner failures are swallowed so SetBusy(False) always runs and the window is
            ' unlocked.
            Try
                If spinner IsNot Nothing Then spinner.Stop()
            Catch
            End Try
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Re-filters the stored run result without rerunning any analysis.
    ''' </summary>
    Private Sub OnCollisionFilterChanged(sender As Object, e As RoutedEventArgs) Handles chkHideContentCenter.Checked, chkHideContentCenter.Unchecked, chkHidePurchased.Checked, chkHidePurchased.Unchecked, chkHideReference.Checked, chkHideReference.Unchecked
        ApplyCollisionFilters()
    End Sub

    ''' <summary>
    ''' Hole check: collect holes, match them with TopLevelOnly taken from the scope, then count
    ''' severities for the summary. Holes the matcher hands to the lambda are checked for coverage
    ''' by HoleCoverageChecker.
    ''' </summary>
    Private Sub RunCollection()
        Dim assy = GetActiveAssembly()
        If assy Is Nothing Then
            SetStatus("Otwórz aktywne złożenie (.iam) i spróbuj ponownie.")
            Return
        End If

        SetCollisionFiltersEnabled(False)
        Dim spinner As SpinnerManager = Nothing
        SetAssemblyName(assy.DisplayName)
        SetBusy(True)

        spinner = New SpinnerManager()
        spinner.Start(New System.Windows.Interop.WindowInteropHelper(Me).Handle, Me, Nothing, "ROBO INSPECTOR - kontrola otworów...")
        spinner.UpdateProgressIndeterminate(0, 0)
        SetStatus("Kontrola otworów...")
        ClearHighlight()

        Try
            Dim traverser = New AssemblyTraverser(_inventor)
            Dim holes = traverser.Collect(assy)
            Dim selectedScope = Me.Scope
            Dim thresholds = New MatcherThresholds()

            Dim coverage = New HoleCoverageChecker(_inventor, assy, thresholds.CoverDistanceMm)
            Dim lonelyHoleCount = 0
            ' The lambda runs once per handed-over hole; the status updates on the 1st, 11th, 21st
            ' call and so on, so progress shows without a forced repaint for every hole.
            Dim matcher = New HoleMatcher(thresholds, Function(h)
                                                          lonelyHoleCount += 1
                                                          If lonelyHoleCount Mod 10 = 1 Then
                                                              SetStatus($"Weryfikacja samotnych otworów... {lonelyHoleCount}")
                                                          End If
                                                          Return coverage.Check(h)
                                                      End Function) With {
                .TopLevelOnly = (selectedScope = AnalysisScope.TopAssembly)
            }
            Dim issues = matcher.Match(holes)

            ' Severities other than Error and Warning count toward neither total.
            Dim errors = 0
            Dim warnings = 0
            For Each issue In issues
                If issue.Severity = IssueSeverity.Error Then
                    errors += 1
                ElseIf issue.Severity = IssueSeverity.Warning Then
                    warnings += 1
                End If
            Next

            ' Scope-specific and nonzero counts are appended only when they apply, as in the
            ' collision summary.
            Dim summary = $"Zakres: {ScopeName(selectedScope)}  |  Sprawdzono {holes.Count} otworów  |  " &
                           $"Błędy: {errors}  Ostrzeżenia: {warnings}" &
                           $"  |  Otwory niezależne (pominięte): {matcher.FreeHoleCount}" &
                           If(selectedScope = AnalysisScope.TopAssembly, $"  |  Wewnątrz podzłożeń (pominięte): {matcher.InternalSkippedCount}", "") &
                           If(traverser.Warnings.Count > 0, $"  |  Diagnostyka: {traverser.Warnings.Count}", "") &
                           If(coverage.RayFailures > 0, $"  |  Błędy raycastu: {coverage.RayFailures}", "")
            ' No diagnostics argument, so hole runs show issue rows only.
            ShowResults(issues, summary)
        Catch ex As Exception
            SetStatus("Błąd kontroli: " & ex.Message)
        Finally
            Try
                If spinner IsNot Nothing Then spinner.Stop()
            Catch
            End Try
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows an issue in Inventor. Any previous overlay is removed first; if the issue has an
    ''' interference body and the overlay draws, the highlight and selection are cleared and the
    ''' method returns. Otherwise the issue's occurrences are selected, its hole faces highlighted
    ''' and the view zoomed.
    ''' </summary>
    Private Sub OnIssueActivated(sender As Object, issue As ValidationIssue)
        If issue Is Nothing Then Return

        Dim doc As Inventor.Document
        Try
            doc = _inventor.ActiveDocument
            If doc Is Nothing Then Return

            ClearFragment()
            If issue.InterferenceBody IsNot Nothing AndAlso ShowInterferenceFragment(doc, issue) Then
                Try : _highlight?.Clear() : Catch : End Try
                If _selectionDoc IsNot Nothing Then
                    Try : _selectionDoc.SelectSet.Clear() : Catch : End Try
                    _selectionDoc = Nothing
                End If
                Return
            End If

            doc.SelectSet.Clear()
            _selectionDoc = doc
            For Each occurrence In issue.Occurrences
                ' An occurrence that cannot be selected is skipped so the rest are still selected.
                Try : doc.SelectSet.Select(occurrence) : Catch : End Try
            Next

            HighlightIssue(doc, issue)
            ' Zoom to the issue's holes when it has any; otherwise frame the selected components.
            If Not ZoomToHoles(issue) Then ZoomToSelection()
        Catch ex As Exception
            SetStatus("Nie udało się zaznaczyć komponentu: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the highlight from the issue's hole faces. Each face becomes a proxy through its
    ''' occurrence, so it refers to that face in the assembly's context where the highlight set
    ''' lives; faces failing this are skipped.
    ''' </summary>
    Private Sub HighlightIssue(doc As Inventor.Document, issue As ValidationIssue)
        Try
            EnsureHighlightSet(doc)
            If _highlight Is Nothing Then Return
            _highlight.Clear()

            For Each hole In issue.Holes
                ' Holes lacking an occurrence or faces cannot be proxied and are skipped.
                If hole?.Occurrence Is Nothing OrElse hole.Faces Is Nothing Then Continue For

                For Each face In hole.Faces
                    Try
                        Dim proxy As Object = Nothing
                        hole.Occurrence.CreateGeometryProxy(face, proxy)
                        If proxy IsNot Nothing Then _highlight.AddItem(proxy)
                    Catch
                    End Try
                Next
            Next
        Catch
        End Try
    End Sub

    ' Draw the interference body as transient client graphics instead of using
    ' Inventor's native highlight, with a thick curve overlay on its edges.
    Private Function ShowInterferenceFragment(doc As Inventor.Document, issue As ValidationIssue) As Boolean
        ' Only assembly documents can host the overlay; False sends the caller to selection and
        ' highlighting instead.
        Dim assyDoc = TryCast(doc, Inventor.AssemblyDocument)
        If assyDoc Is Nothing Then Return False

        ' Dirty state is captured before any graphics change; see IsDirty.
        Dim wasDirty = IsDirty(doc)
        Try
            Dim graphics = assyDoc.ComponentDefinition.ClientGraphicsCollection
            Try
                ' Deleting by the fixed name removes a leftover overlay; when none exists the
                ' lookup throws and the error is ignored.
                graphics(FragmentGraphicsId).Delete()
            Catch
            End Try

            Dim clientGraphics = graphics.Add(FragmentGraphicsId)
            ' These fields are set as soon as the graphics exist. On any failure,
            ' ClearFragment removes partial graphics and False makes the caller fall back to
            ' selection and highlighting.
            _fragmentGraphics = clientGraphics
            _fragmentDoc = doc
            Dim node = clientGraphics.AddNode(1)
            node.Selectable = False

            ' Red fill body with a thick dark-red edge overlay. Depth priorities keep the
            ' body from hiding its own edges and place the edges on top of it.
            Dim body = node.AddSurfaceGraphics(issue.InterferenceBody)
            Try : body.Color = _inventor.TransientObjects.CreateColor(235, 60, 60, 1.0) : Catch : End Try
            Try : body.BurnThrough = True : Catch : End Try
            Try : body.DepthPriority = 2 : Catch : End Try

            Dim markerColor = _inventor.TransientObjects.CreateColor(200, 0, 0, 1.0)
            Dim edgeCount = 0
            ' Each edge is drawn as one curve; the counter stops adding curves once about two
            ' thousand are drawn, and an edge whose geometry cannot become a curve is skipped.
            For Each edge As Inventor.Edge In issue.InterferenceBody.Edges
                If edgeCount > 2000 Then Exit For
                edgeCount += 1
                Try
                    Dim curve = node.AddCurveGraphics(edge.Geometry)
                    curve.Color = markerColor
                    curve.LineWeight = 3.0
                    curve.BurnThrough = True
                    curve.DepthPriority = 3
                Catch
                End Try
            Next

        Catch
            ClearFragment()
            Return False
        Finally
            ' Runs on both success and failure, after the graphics are in place or removed.
            RestoreDirty(doc, wasDirty)
        End Try

        ' Centre the camera on the fragment and repaint the view.
        ZoomToFragment(issue)
        Try : _inventor.ActiveView.Update() : Catch : End Try
        Return True
    End Function

    ''' <summary>
    ''' Removes the overlay, keeps the document's dirty flag as it was around the delete, and
    ''' repaints; the fields are reset even if deleting failed.
    ''' </summary>
    Private Sub ClearFragment()
        If _fragmentGraphics IsNot Nothing Then
            Dim wasDirty = IsDirty(_fragmentDoc)
            Try : _fragmentGraphics.Delete() : Catch : End Try
            RestoreDirty(_fragmentDoc, wasDirty)
            Try : _inventor?.ActiveView?.Update() : Catch : End Try
        End If
        _fragmentGraphics = Nothing
        _fragmentDoc = Nothing
    End Sub

    ' The collision fragment is drawn as a transient ClientGraphics overlay on the
    ' assembly component definition. Creating client graphics dirties the document,
    ' which would falsely flag an unsaved .iam. Capture the dirty state before
    ' drawing and restore it afterwards.
    Private Shared Function IsDirty(doc As Inventor.Document) As Boolean
        ' Null documents and unreadable flags count as dirty, which makes RestoreDirty leave such
        ' documents alone.
        Try
            Return doc Is Nothing OrElse doc.Dirty
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Clears the flag only when the document was clean beforehand, so edits the user had not saved
    ''' stay flagged.
    ''' </summary>
    Private Shared Sub RestoreDirty(doc As Inventor.Document, wasDirty As Boolean)
        If doc Is Nothing OrElse wasDirty Then Return
        Try : doc.Dirty = False : Catch : End Try
    End Sub

    ' Centre the camera on the interference body, keeping the current view direction.
    Private Sub ZoomToFragment(issue As ValidationIssue)
        ' Any failure is swallowed; the overlay stays drawn either way.
        Try
            Dim qbox = issue.InterferenceBody.RangeBox
            Dim mn = qbox.MinPoint
            Dim mx = qbox.MaxPoint
            Dim cx = (mn.X + mx.X) / 2.0
            Dim cy = (mn.Y + mx.Y) / 2.0
            Dim cz = (mn.Z + mx.Z) / 2.0

            ' Frame the interference with padding.
            Dim interferenceSize = Math.Sqrt((mx.X - mn.X) ^ 2 + (mx.Y - mn.Y) ^ 2 + (mx.Z - mn.Z) ^ 2)
            ' Four times the body diagonal, at least 5: a diagonal of 2 gives max(8, 5) = 8.
            Dim extent = Math.Max(interferenceSize * 4.0, 5.0)

            ' Adjust the extent to the size of the components involved.
            Dim holeDiameter = OccurrencesDiagonal(issue.Occurrences)
            ' The components' diagonal sets a floor of 40% of it and a ceiling of 110% of it, but
            ' not below 1.5 times the body diagonal. Body diagonal 2, components diagonal 5:
            ' max(8, 2) = 8, then min(8, max(5.5, 3)) = 5.5. Components diagonal 30: max(8, 12) =
            ' 12, then min(12, 33) = 12.
            If holeDiameter > 0 Then
                extent = Math.Max(extent, holeDiameter * 0.4)
                extent = Math.Min(extent, Math.Max(holeDiameter * 1.1, interferenceSize * 1.5))
            End If

            Dim geom = _inventor.TransientGeometry
            Dim camera = _inventor.ActiveView.Camera
            ' The target-to-eye vector is kept, so both points shift together and only the point
            ' looked at moves.
            Dim v = camera.Target.VectorTo(camera.Eye)
            camera.Target = geom.CreatePoint(cx, cy, cz)
            camera.Eye = geom.CreatePoint(cx + v.X, cy + v.Y, cz + v.Z)
            camera.SetExtents(extent, extent)
            camera.Apply()
        Catch
        End Try
    End Sub

    ' Diagonal of the combined range box of the given occurrences; 0 if none could be read.
    Private Shared Function OccurrencesDiagonal(occs As IEnumerable(Of Inventor.ComponentOccurrence)) As Double
        ' Extremes start inverted so the first readable box sets them; any records whether at
        ' least one box was read.
        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim minZ As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue
        Dim maxZ As Double = Double.MinValue
        Dim any = False
        For Each occ In occs
            ' An occurrence whose range box cannot be read is skipped and does not affect the
            ' result.
            Try
                Dim box = occ.RangeBox
                minX = Math.Min(minX, box.MinPoint.X)
                minY = Math.Min(minY, box.MinPoint.Y)
                minZ = Math.Min(minZ, box.MinPoint.Z)
                maxX = Math.Max(maxX, box.MaxPoint.X)
                maxY = Math.Max(maxY, box.MaxPoint.Y)
                maxZ = Math.Max(maxZ, box.MaxPoint.Z)
                any = True
            Catch
            End Try
        Next
        If Not any Then Return 0.0
        Return Math.Sqrt((maxX - minX) ^ 2 + (maxY - minY) ^ 2 + (maxZ - minZ) ^ 2)
    End Function

    ''' <summary>
    ''' Reuses the set for the same document; otherwise ClearHighlight drops the old set and the
    ''' overlay before a new red set is created in doc.
    ''' </summary>
    Private Sub EnsureHighlightSet(doc As Inventor.Document)
        If _highlight IsNot Nothing AndAlso ReferenceEquals(_highlightDoc, doc) Then Return

        ClearHighlight()
        _highlight = doc.CreateHighlightSet()
        Try : _highlight.Color = _inventor.TransientObjects.CreateColor(226, 34, 34, 1.0) : Catch : End Try
        _highlightDoc = doc
    End Sub

    ''' <summary>
    ''' Also removes the overlay, so every path that clears the highlight clears both.
    ''' </summary>
    Private Sub ClearHighlight()
        Try : _highlight?.Clear() : Catch : End Try
        _highlight = Nothing
        _highlightDoc = Nothing
        ClearFragment()
    End Sub

    ' Frames the camera tightly on the issue's hole(s), instead of framing all
    ' selected components fully.
    Private Function ZoomToHoles(issue As ValidationIssue) As Boolean
        ' Returns False when there are no usable holes or on any error, letting OnIssueActivated
        ' fall back to ZoomToSelection.
        If issue Is Nothing OrElse issue.Holes Is Nothing OrElse issue.Holes.Count = 0 Then Return False

        Try
            Dim minX As Double = Double.MaxValue
            Dim minY As Double = Double.MaxValue
            Dim minZ As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue
            Dim maxY As Double = Double.MinValue
            Dim maxZ As Double = Double.MinValue
            Dim anyHole = False

            For Each hole In issue.Holes
                If hole Is Nothing Then Continue For
                Dim p1 = hole.StartPoint
                Dim p2 = hole.EndPoint
                ' Each hole's start-to-end segment is padded by 1.5 times its diameter, at least
                ' 10.
                Dim pad = Math.Max(hole.DiameterMm * 1.5, 10.0)

                minX = Math.Min(minX, Math.Min(p1.X, p2.X) - pad)
                minY = Math.Min(minY, Math.Min(p1.Y, p2.Y) - pad)
                minZ = Math.Min(minZ, Math.Min(p1.Z, p2.Z) - pad)
                maxX = Math.Max(maxX, Math.Max(p1.X, p2.X) + pad)
                maxY = Math.Max(maxY, Math.Max(p1.Y, p2.Y) + pad)
                maxZ = Math.Max(maxZ, Math.Max(p1.Z, p2.Z) + pad)
                anyHole = True
            Next
            If Not anyHole Then Return False

            ' (min+max)/20 is the box midpoint divided by ten, the same factor the extent uses.
            ' Example: a hole of diameter 8 from (0,0,0) to (0,0,20) pads by 12, giving z from -12
            ' to 32, so cz = 20/20 = 1.0.
            Dim cx = (minX + maxX) / 20.0
            Dim cy = (minY + maxY) / 20.0
            Dim cz = (minZ + maxZ) / 20.0

            Dim sizeX = maxX - minX
            Dim sizeY = maxY - minY
            Dim sizeZ = maxZ - minZ
            ' Largest box side divided by ten and enlarged by 1.6, at least 3; in the example
            ' above the largest side 44 gives max(7.04, 3) = 7.04.
            Dim extent = Math.Max(Math.Max(sizeX, Math.Max(sizeY, sizeZ)) / 10.0 * 1.6, 3.0)

            Dim geom = _inventor.TransientGeometry
            Dim camera = _inventor.ActiveView.Camera
            Dim v = camera.Target.VectorTo(camera.Eye)
            camera.Target = geom.CreatePoint(cx, cy, cz)
            camera.Eye = geom.CreatePoint(cx + v.X, cy + v.Y, cz + v.Z)
            camera.SetExtents(extent, extent)
            camera.Apply()

            ' Repaints immediately, since this path returns straight to OnIssueActivated without
            ' another view update.
            _inventor.ActiveView.Update()

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs Inventor's zoom-selected command synchronously on the current selection; if it cannot
    ''' be found or run, the whole view is fitted instead.
    ''' </summary>
    Private Sub ZoomToSelection()
        Try
            Dim zoomSelectedCmd = _inventor.CommandManager.ControlDefinitions("AppZoomSelectedCmd")
            zoomSelectedCmd.Execute2(True)

            Return
        Catch
        End Try

        Try
            _inventor.ActiveView.Fit(True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Null when no document is active, when the active one is not an assembly, or when the call
    ''' fails, so callers need only one null check.
    ''' </summary>
    Private Function GetActiveAssembly() As Inventor.AssemblyDocument
        Try
            Return TryCast(_inventor.ActiveDocument, Inventor.AssemblyDocument)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes to the trace listeners with a fixed prefix and to the status line; a status failure
    ''' is swallowed so reporting never throws.
    ''' </summary>
    Private Sub ShowError(message As String)
        System.Diagnostics.Trace.WriteLine("HoleValidator: " & message)

        Try
            SetStatus(message)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Row bound to the results list; for diagnostic rows Issue is null and IsDiagnostic is True.
    ''' </summary>
    Private NotInheritable Class InspectorRow
        Public Property Category As String
        Public Property Severity As String
        Public Property Deviation As String
        Public Property Description As String
        Public Property Issue As ValidationIssue
        Public Property IsDiagnostic As Boolean
    End Class
End Class
