' Decides, for one drawing sheet, which hole-table points need section view A and which need
' section view B, and hands the chosen geometry intents to the view manager. AnalizujRzuty resets
' the shared decision state and reads candidates from the hole table and, when given, the internal
' contour table. It may let a shaft half section C absorb the central holes, then plans A along X
' over all description groups and plans B along Y over the groups A left uncovered.
' SelectedGeometryList and SelectedImpossibleGeometryList are the same instances handed to
' _menadzerWidokow, and every exit of the analysis ends with CommitSectionResultsToViewManager.
' ZablokujPrzekrojeDlaSheetMetal is the separate path that switches both sections off.
Imports System.Windows
Imports Inventor

Partial Public Class AnalizaTabeliIRzutow

    ''' <summary>
    ''' Switches sections off: both flags become false, both selections are emptied and "A"/"B"
    ''' leave ListaWidokow. Unlike ResetSectionDecisionState_NewPolicy, it does not create missing
    ''' lists or clear the manager's per-intent diameter and cutout-meta maps.
    ''' </summary>
    Private Sub ZablokujPrzekrojeDlaSheetMetal()
        RzutAPotrzebny = False
        RzutBPotrzebny = False
        PrzekrojeUtworzoneWAnalizie = False

        If SelectedGeometryList IsNot Nothing Then SelectedGeometryList.Clear()
        If SelectedImpossibleGeometryList IsNot Nothing Then SelectedImpossibleGeometryList.Clear()

        If ListaWidokow IsNot Nothing Then
            ' Names are compared case-insensitively, so entries such as "a" or "b" are removed
            ' too.
            ListaWidokow.RemoveAll(Function(n)
                                       Return String.Equals(n, "A", StringComparison.OrdinalIgnoreCase) OrElse
                                              String.Equals(n, "B", StringComparison.OrdinalIgnoreCase)
                                   End Function)
        End If

        ' Re-pointing the manager keeps it on the same list instances that this class clears and
        ' fills.
        If _menadzerWidokow IsNot Nothing Then
            _menadzerWidokow.OtworyDoPrzekroju = SelectedGeometryList
            _menadzerWidokow.OtworyPozaZakresem = SelectedImpossibleGeometryList
        End If

        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SKIP SECTIONS | reason=sheetmetal part")
    End Sub
    ''' <summary>
    ''' Runs the whole section decision: reset, candidate collection, optional shaft section C, then
    ''' plan A on X and plan B on Y for what A leaves. Each early exit still commits the current,
    ''' possibly empty, lists so the manager never keeps results from an earlier run.
    ''' </summary>
    Private Sub AnalizujRzuty(oSheet As Sheet,
                              holeTable As HoleTable,
                              Optional internalContourTable As HoleTable = Nothing)
        ' Clearing the log first means it only describes this run.
        ClearSectionAnalysisLog()

        LogSectionSep("START ANALIZA PRZEKROJÓW - NOWA POLITYKA")
        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("CONTEXT | " & SheetInfo(oSheet))
        ' The two trailing True values are literals, so those two entries record fixed behaviour
        ' rather than configurable settings.
        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("POLICY | zeroPolicy=" & ZeroPolicyText() & " | zeroTolerance=" & Fmt(SECTION_ZERO_TOLERANCE) & " | sameLaneTolerance=" & Fmt(SECTION_SAME_LANE_TOLERANCE) & " | selectionClearance=" & Fmt(SECTION_SELECTION_CLEARANCE) & " | maxSearchNodes=" & SECTION_MAX_SEARCH_NODES.ToString() & " | walekSkipOnlyZeroZero=" & True.ToString() & " | walekHalfSectionC=" & True.ToString())
        ' The reset has to come before the first exit, so that even a Nothing sheet commits empty
        ' selections.
        ResetSectionDecisionState_NewPolicy()

        If oSheet Is Nothing Then
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("EXIT | oSheet is Nothing")
            CommitSectionResultsToViewManager()
            LogSectionSep("KONIEC ANALIZY PRZEKROJÓW")
            Exit Sub
        End If

        Dim candidates As New List(Of HoleSectionCandidate)
        AppendSectionCandidatesFromTable(oSheet, holeTable, "HOLE_TABLE", candidates)
        ' The internal contour table is read only when a hole table exists; without one, any
        ' contour table passed in is ignored and the skip is logged.
        If holeTable IsNot Nothing Then
            AppendSectionCandidatesFromTable(oSheet, internalContourTable, "INTERNAL_CONTOUR_TABLE", candidates)
        Else
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SECTION TABLE SKIP | source=INTERNAL_CONTOUR_TABLE | reason=hole_table_missing")
        End If
        If candidates.Count > 0 Then
            candidates = CollapseInternalContourSectionCandidates(candidates)
        End If
        LogCandidatesSummary(candidates)

        ' The Nothing test also covers a Nothing result from
        ' CollapseInternalContourSectionCandidates.
        If candidates Is Nothing OrElse candidates.Count = 0 Then
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("EXIT | no valid candidates")
            CommitSectionResultsToViewManager()
            LogSectionSep("KONIEC ANALIZY PRZEKROJÓW")
            Exit Sub
        End If

        ' The shaft branch needs all three: a shaft result, a true Item1 and a view manager; Item2
        ' is passed on to build the half section.
        If _wynikWalek IsNot Nothing AndAlso _wynikWalek.Item1 AndAlso _menadzerWidokow IsNot Nothing Then
            ' Central candidates have both parsed coordinates at zero by IsZeroValue and a
            ' non-Nothing intent. They are sorted by descending protection diameter, so with
            ' central holes of diameter 8 and 20 the 20 one is the candidate handed to section C.
            Dim centerCandidates = candidates.
                Where(Function(c) c IsNot Nothing AndAlso c.Intent IsNot Nothing AndAlso IsZeroValue(c.X) AndAlso IsZeroValue(c.Y)).
                OrderByDescending(Function(c) c.SectionProtectionDiameterModel).
                ToList()

            If centerCandidates.Count > 0 Then
                Dim centralCandidate = centerCandidates(0)
                If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SHAFT HALF SECTION C | try | centerCandidates=" & centerCandidates.Count.ToString() & " | selected={" & CandidateText(centralCandidate) & "}")

                Dim shaftCCreated As Boolean = _menadzerWidokow.TryZastapWidokLewyPolprzekrojemC(_wynikWalek.Item2,
                                                                                                  centralCandidate.Intent)

                If shaftCCreated Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SHAFT HALF SECTION C | created=True | removedCenterCandidates=" & centerCandidates.Count.ToString())

                    If ListaWidokowWalek IsNot Nothing Then
                        ' Any earlier "WIDOK LEWY" or "C" entries are removed before "C" is
                        ' inserted at index 0, so the shaft view list holds exactly one "C", at
                        ' the front, and no left view.
                        ListaWidokowWalek.RemoveAll(Function(n)
                                                        Return String.Equals(n, "WIDOK LEWY", StringComparison.OrdinalIgnoreCase) OrElse
                                                               String.Equals(n, "C", StringComparison.OrdinalIgnoreCase)
                                                    End Function)
                        ListaWidokowWalek.Insert(0, "C")
                    End If

                    ' Coverage is kept by trimmed description, compared case-insensitively. One
                    ' intersected hole therefore removes every candidate with the same text: with
                    ' two "Ø10" holes and only one on the C path, both leave the candidate list.
                    Dim shaftCovered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    Dim shaftCSectionPath = _menadzerWidokow.PolprzekrojWalkaCPath
                    For Each cCandidate In candidates
                        If cCandidate Is Nothing Then Continue For
                        If Not IsCandidateIntersectedByHalfSectionC(cCandidate, shaftCSectionPath) Then Continue For

                        Dim cCandidateDescription = If(cCandidate.Description, "").Trim()
                        ' A candidate with an empty description cannot be matched by the filter
                        ' below, so it stays in the list even when the path crosses it.
                        If cCandidateDescription = "" Then Continue For
                        shaftCovered.Add(cCandidateDescription)
                        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("C COVERED CANDIDATE | description='" & OneLine(cCandidateDescription) & "' | " & CandidateText(cCandidate))
                    Next

                    ' When the path crosses no candidate, the central candidate's description
                    ' counts as covered, so at least its group is dropped. If that description is
                    ' empty too, nothing is removed.
                    If shaftCovered.Count = 0 Then
                        Dim centralDescription = If(centralCandidate.Description, "").Trim()
                        If centralDescription <> "" Then
                            shaftCovered.Add(centralDescription)
                            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("C COVERAGE FALLBACK | centralDescription='" & OneLine(centralDescription) & "'")
                        End If
                    End If

                    Dim candidateCountBeforeShaftSectionA As Integer = candidates.Count
                    ' Candidates whose trimmed description is in the covered set are dropped here,
                    ' since section C already shows them. If no candidate remains, the method
                    ' exits below.
                    candidates = candidates.
                        Where(Function(c) Not shaftCovered.Contains(If(c.Description, "").Trim())).
                        ToList()
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("C PRIORITY RESULT | coveredDescriptions=" & String.Join(" ; ", shaftCovered.ToArray()) & " | candidatesBefore=" & candidateCountBeforeShaftSectionA.ToString() & " | candidatesAfter=" & candidates.Count.ToString())

                    If candidates.Count = 0 Then
                        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("EXIT | shaft central holes handled by half section C")
                        CommitSectionResultsToViewManager()
                        LogSectionSep("KONIEC ANALIZY PRZEKROJÓW")
                        Exit Sub
                    End If
                Else
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SHAFT HALF SECTION C | created=False | fallback=current shaft policy")
                End If
            End If
        End If

        ' This check sees the list left after any section C filtering. When it returns True, no
        ' section is planned and the empty selections are committed.
        If ShouldSkipSectionsForShaft(candidates) Then
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("EXIT | shaft rule: only zero-zero holes")
            CommitSectionResultsToViewManager()
            LogSectionSep("KONIEC ANALIZY PRZEKROJÓW")
            Exit Sub
        End If

        ' Groups are keyed by the raw, untrimmed Description, so here "Ø10" and "Ø10 " are
        ' separate groups, unlike in the C coverage set. Groups are ordered by ascending size
        ' before the dictionary is built.
        Dim groupedDict = candidates.
            GroupBy(Function(p) p.Description).
            OrderBy(Function(g) g.Count).
            ToDictionary(Function(g) g.Key, Function(g) g.ToList())

        LogGroupsSummary("GROUPS ALL", groupedDict)

        ' Plan A sees every group. Plan B is searched only over plan A's UncoveredGroups, so a
        ' group that A covers is never offered to B.
        Dim planA As SectionPlan = FindBestSectionPlan(groupedDict, SectionAnalysisAxis.X)
        LogPlanSummary("A", planA)

        ApplyPlanToSelectedList(planA, SelectedGeometryList)
        ' Reconciliation runs after plan A is applied and before the flag below is read, so
        ' RzutAPotrzebny reflects the list as it stands after both calls.
        ReconcileCutoutsAlreadyCoveredByPlanA(planA)

        ' The flag comes from the list count, not from the plan itself; a plan that selects
        ' nothing leaves A off and "A" out of ListaWidokow.
        RzutAPotrzebny = (SelectedGeometryList.Count > 0)
        If RzutAPotrzebny Then EnsureSectionNameInViewList("A")

        ' A Nothing plan A also lands in the else branch, so B is skipped and the log reports that
        ' A covered all groups.
        If planA IsNot Nothing AndAlso planA.UncoveredGroups IsNot Nothing AndAlso planA.UncoveredGroups.Count > 0 Then
            LogGroupsSummary("GROUPS FOR B FROM A UNCOVERED", planA.UncoveredGroups)

            Dim planB As SectionPlan = FindBestSectionPlan(planA.UncoveredGroups, SectionAnalysisAxis.Y)
            LogPlanSummary("B", planB)

            ApplyPlanToSelectedList(planB, SelectedImpossibleGeometryList)
            RzutBPotrzebny = (SelectedImpossibleGeometryList.Count > 0)
            If RzutBPotrzebny Then EnsureSectionNameInViewList("B")
        Else
            RzutBPotrzebny = False
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("B SKIPPED | A covered all groups")
        End If

        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("FINAL | RzutAPotrzebny=" & RzutAPotrzebny.ToString() & " | A_count=" & SelectedGeometryList.Count.ToString() & " | RzutBPotrzebny=" & RzutBPotrzebny.ToString() & " | B_count=" & SelectedImpossibleGeometryList.Count.ToString())

        CommitSectionResultsToViewManager()
        LogSectionSep("KONIEC ANALIZY PRZEKROJÓW")
    End Sub
    ''' <summary>
    ''' Tests whether the candidate's sheet point lies on a near-vertical segment of the section C
    ''' path. Each pair of consecutive points is a segment, and only segments whose X spread is
    ''' within SECTION_SAME_LANE_TOLERANCE while their Y spread exceeds it are checked. With a
    ''' tolerance of 0.1 and a segment from (5, 0) to (5.05, 10), lineX is 5.025 and the accepted Y
    ''' range is [-0.1, 10.1]. A point at (5.1, 10.05) matches; a point at (5.2, 3) does not,
    ''' because its X is 0.175 off.
    ''' </summary>
    Private Function IsCandidateIntersectedByHalfSectionC(candidate As HoleSectionCandidate,
                                                          sectionPath As List(Of Point2d)) As Boolean
        If candidate Is Nothing Then Return False
        If candidate.Intent Is Nothing Then Return False
        If candidate.Intent.PointOnSheet Is Nothing Then Return False
        ' At least two points are needed to form a segment; a Nothing or shorter path never
        ' matches.
        If sectionPath Is Nothing OrElse sectionPath.Count < 2 Then Return False

        Dim candidatePoint = candidate.Intent.PointOnSheet
        For i = 1 To sectionPath.Count - 1
            Dim p0 = sectionPath(i - 1)
            Dim p1 = sectionPath(i)
            ' A Nothing point skips only the segments it belongs to; later segments are still
            ' tested.
            If p0 Is Nothing OrElse p1 Is Nothing Then Continue For

            Dim dx = Math.Abs(p1.X - p0.X)
            Dim dy = Math.Abs(p1.Y - p0.Y)

            If dx <= SECTION_SAME_LANE_TOLERANCE AndAlso dy > SECTION_SAME_LANE_TOLERANCE Then
                Dim lineX = (p0.X + p1.X) / 2.0
                Dim minY = Math.Min(p0.Y, p1.Y)
                Dim maxY = Math.Max(p0.Y, p1.Y)

                Dim matchesAxis = Math.Abs(candidatePoint.X - lineX) <= SECTION_SAME_LANE_TOLERANCE
                Dim matchesRange = candidatePoint.Y >= (minY - SECTION_SAME_LANE_TOLERANCE) AndAlso
                                   candidatePoint.Y <= (maxY + SECTION_SAME_LANE_TOLERANCE)

                If matchesAxis AndAlso matchesRange Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("C COVERAGE AXIS MATCH | candidateCenter=" & RoboInternalContourTableHelper.PointText(candidatePoint) &
                                                                       " | lineX=" & Fmt(lineX) &
                                                                       " | lineYRange=[" & Fmt(minY) & " .. " & Fmt(maxY) & "] | " &
                                                                       CandidateText(candidate))
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Creates the selection lists if they are missing, otherwise clears them in place, and
    ''' re-binds them to the manager. The manager's per-intent protection-diameter and cutout-meta
    ''' maps are also cleared, so values keyed by intents from a previous run cannot reach this one.
    ''' </summary>
    Private Sub ResetSectionDecisionState_NewPolicy()
        RzutAPotrzebny = False
        RzutBPotrzebny = False
        If SelectedGeometryList Is Nothing Then
            SelectedGeometryList = New List(Of GeometryIntent)()
        Else
            SelectedGeometryList.Clear()
        End If

        If SelectedImpossibleGeometryList Is Nothing Then
            SelectedImpossibleGeometryList = New List(Of GeometryIntent)()
        Else
            SelectedImpossibleGeometryList.Clear()
        End If

        If ListaWidokow IsNot Nothing Then
            ListaWidokow.RemoveAll(Function(n)
                                       Return String.Equals(n, "A", StringComparison.OrdinalIgnoreCase) OrElse
                                              String.Equals(n, "B", StringComparison.OrdinalIgnoreCase)
                                   End Function)
        End If

        If _menadzerWidokow IsNot Nothing Then
            _menadzerWidokow.OtworyDoPrzekroju = SelectedGeometryList
            _menadzerWidokow.OtworyPozaZakresem = SelectedImpossibleGeometryList
            If _menadzerWidokow.SectionProtectionDiameterByIntentKey IsNot Nothing Then
                _menadzerWidokow.SectionProtectionDiameterByIntentKey.Clear()
            End If
            If _menadzerWidokow.SectionCutoutMetaByIntentKey IsNot Nothing Then
                _menadzerWidokow.SectionCutoutMetaByIntentKey.Clear()
            End If
        End If

        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("RESET | section decision state cleared")
    End Sub
    ''' <summary>
    ''' Turns each hole-table row into a candidate, with parsed X/Y, a center-point intent, a
    ''' protection diameter and cutout metadata. rowIndex counts every row, skipped or not, so
    ''' SourceIndex is the row's 1-based position in the table. Each row has its own Try, so one
    ''' failing row is logged and skipped without stopping the rest.
    ''' </summary>
    Private Function BuildSectionCandidates(oSheet As Sheet,
                                            holeTable As HoleTable,
                                            columnOpis As Integer,
                                            xColumn As Integer,
                                            yColumn As Integer,
                                            Optional sourceName As String = "") As List(Of HoleSectionCandidate)

        Dim result As New List(Of HoleSectionCandidate)
        Dim rowIndex As Integer = 0

        ' holeTable is dereferenced here outside the per-row Try, so a Nothing table throws out of
        ' the method.
        For Each row As HoleTableRow In holeTable.HoleTableRows
            rowIndex += 1

            Try
                Dim desc As String = ""
                Dim xText As String = ""
                Dim yText As String = ""

                desc = ReadHoleTableCellText(row, columnOpis)
                ' The fallback description is built only for internal contour sources, and only
                ' when the cell is blank.
                If String.IsNullOrWhiteSpace(desc) AndAlso IsInternalContourSectionSource(sourceName) Then
                    desc = BuildInternalContourOpisFallbackFromRow(row)
                End If

                ' An unreadable cell becomes empty text, which then fails parsing and skips the
                ' row.
                Try
                    xText = row.Item(xColumn).Text
                Catch
                    xText = ""
                End Try

                Try
                    yText = row.Item(yColumn).Text
                Catch
                    yText = ""
                End Try

                Dim xValue As Double
                Dim yValue As Double
                Dim useCutoutHandlingForThisRow As Boolean = True

                If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW RAW | row=" & rowIndex.ToString() & " | opis='" & OneLine(desc) & "' | xText='" & OneLine(xText) & "' | yText='" & OneLine(yText) & "'")

                ' A row is kept only if both coordinates parse, through TryReadHoleTableDouble.
                If Not TryReadHoleTableDouble(xText, xValue) Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=X parse failed | xText='" & OneLine(xText) & "'")
                    Continue For
                End If

                If Not TryReadHoleTableDouble(yText, yValue) Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=Y parse failed | yText='" & OneLine(yText) & "'")
                    Continue For
                End If

                Dim refHole As Object = Nothing
                Try
                    refHole = row.ReferencedHole
                Catch
                    refHole = Nothing
                End Try

                ' The referenced object is either a DrawingCurve (a drawn hole) or a Centermark (a
                ' cutout point); any other type skips the row.
                Dim curveFromHoleTable As DrawingCurve = TryCast(refHole, DrawingCurve)
                Dim centermarkFromHoleTable As Centermark = TryCast(refHole, Centermark)
                Dim cutoutBinding As RoboCutoutHoleTableAdapter.CutoutHoleTableCentermarkBinding = Nothing
                ' For a centermark row, a bound cutout point with a non-blank Opis replaces the
                ' table description, so grouping and metadata use that text.
                If centermarkFromHoleTable IsNot Nothing Then
                    cutoutBinding = ResolveCutoutBindingFromCentermark(centermarkFromHoleTable)
                    If cutoutBinding IsNot Nothing AndAlso
                       cutoutBinding.Point IsNot Nothing Then
                        Dim cutoutDescription As String = If(cutoutBinding.Point.Opis, "")
                        If Not String.IsNullOrWhiteSpace(cutoutDescription) Then
                            desc = cutoutDescription
                        End If
                    End If
                End If

                Dim centerPointIntent As GeometryIntent = Nothing
                Dim requiresCustomCutoutCenterIntent As Boolean = False

                If curveFromHoleTable IsNot Nothing Then
                    ' A curve yields a center-point intent. A centermark intent is created
                    ' directly, and a failure there leaves Nothing, which the next check skips.
                    centerPointIntent = oSheet.CreateGeometryIntent(curveFromHoleTable, PointIntentEnum.kCenterPointIntent)
                ElseIf centermarkFromHoleTable IsNot Nothing Then
                    requiresCustomCutoutCenterIntent = True
                    Try
                        centerPointIntent = oSheet.CreateGeometryIntent(centermarkFromHoleTable)
                    Catch
                        centerPointIntent = Nothing
                    End Try
                Else
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=ReferencedHole is not DrawingCurve/Centermark")
                    Continue For
                End If

                If centerPointIntent Is Nothing Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=centerPointIntent is Nothing")
                    Continue For
                End If

                If centerPointIntent.PointOnSheet Is Nothing Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=PointOnSheet is Nothing")
                    Continue For
                End If

                ' Missing Geometry is tolerated only for centermark rows, which need a custom
                ' center intent.
                If centerPointIntent.Geometry Is Nothing AndAlso Not requiresCustomCutoutCenterIntent Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=Geometry is Nothing")
                    Continue For
                End If

                If centerPointIntent Is Nothing Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=centerPointIntent is Nothing")
                    Continue For
                End If

                If centerPointIntent.PointOnSheet Is Nothing Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=PointOnSheet is Nothing")
                    Continue For
                End If

                If centerPointIntent.Geometry Is Nothing AndAlso Not requiresCustomCutoutCenterIntent Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=Geometry is Nothing")
                    Continue For
                End If

                ' Metadata starts from the description and is then refined from a detected
                ' feature. A bound cutout is looked up by its FeatureKey; an internal contour row
                ' is looked up through ExtractKwPrefix of its row label in
                ' InternalContourFeatureByKw. Either lookup may find nothing, leaving the
                ' description-based metadata.
                Dim sectionCutoutMeta As UtworzWidoki.SectionCutoutMeta = BuildSectionCutoutMetaFromOpis(desc)
                If cutoutBinding IsNot Nothing AndAlso cutoutBinding.Point IsNot Nothing Then
                    Dim detectedCutout = FindDetectedCutoutByStableKey(cutoutBinding.Point.FeatureKey)
                    If detectedCutout IsNot Nothing Then
                        sectionCutoutMeta = BuildSectionCutoutMetaFromFeature(detectedCutout, desc, sectionCutoutMeta)
                    End If
                ElseIf sectionCutoutMeta IsNot Nothing AndAlso sectionCutoutMeta.IsInternalContour Then
                    Dim rowLabel As String = ReadHoleTableRowLabelText(row)
                    Dim kwKey As String = ExtractKwPrefix(rowLabel)
                    Dim contourFeature As RoboCutoutDetector.RoboCutoutFeature3D = Nothing
                    If Not String.IsNullOrWhiteSpace(kwKey) AndAlso
                       InternalContourFeatureByKw.TryGetValue(kwKey, contourFeature) Then
                        sectionCutoutMeta = BuildSectionCutoutMetaFromFeature(contourFeature, desc, sectionCutoutMeta)
                    End If
                End If

                ' Open edge cutouts never become section candidates.
                If sectionCutoutMeta IsNot Nothing AndAlso
                   sectionCutoutMeta.Feature IsNot Nothing AndAlso
                   sectionCutoutMeta.Feature.Kind = RoboCutoutDetector.RoboCutoutKind.OpenEdgeCutout Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=OpenEdgeCutout_excluded_from_section | desc='" & OneLine(desc) & "' | featureKey=" & sectionCutoutMeta.FeatureKey)
                    Continue For
                End If

                Dim isInternalContourCandidate As Boolean = (sectionCutoutMeta IsNot Nothing AndAlso sectionCutoutMeta.IsInternalContour)
                ' Having metadata or coming from a centermark marks a row as a cutout, allows
                ' missing geometry and gives it a synthetic section range.
                Dim isCutoutCandidate As Boolean = (sectionCutoutMeta IsNot Nothing OrElse requiresCustomCutoutCenterIntent)
                Dim allowMissingGeometry As Boolean = (requiresCustomCutoutCenterIntent OrElse sectionCutoutMeta IsNot Nothing)

                Dim protectionInfo As SectionHoleProtectionInfo
                ' Only curve rows get a real protection diameter. Centermark rows get 0.0 and
                ' fixed name and type texts, so in the section C ordering they come after any hole
                ' with a positive diameter.
                If curveFromHoleTable IsNot Nothing Then
                    protectionInfo = ResolveSectionProtectionInfoFromHoleTableCurve(curveFromHoleTable)
                Else
                    protectionInfo = New SectionHoleProtectionInfo() With {
                        .MaxDiameterModel = 0.0,
                        .HoleName = "CUTOUT_TABLE_POINT",
                        .HoleType = "CutoutCentermark"
                    }
                End If

                ' Rows that allow missing geometry get a synthetic range radius of 0.15 on both X
                ' and Y; all other rows get 0.0.
                Dim candidateRangeRadiusModel As Double = 0.0
                If allowMissingGeometry Then
                    candidateRangeRadiusModel = 0.15
                End If

                Dim candidate As New HoleSectionCandidate() With {
                    .Description = desc,
                    .Intent = centerPointIntent,
                    .X = xValue,
                    .Y = yValue,
                    .SourceIndex = rowIndex,
                    .SectionProtectionDiameterModel = protectionInfo.MaxDiameterModel,
                    .SectionProtectionHoleName = protectionInfo.HoleName,
                    .SectionProtectionHoleType = protectionInfo.HoleType,
                    .AllowMissingGeometry = allowMissingGeometry,
                    .HasSyntheticSectionRange = allowMissingGeometry,
                    .SyntheticRangeRadiusX = candidateRangeRadiusModel,
                    .SyntheticRangeRadiusY = candidateRangeRadiusModel,
                    .IsCutoutCandidate = isCutoutCandidate,
                    .IsInternalContourCandidate = isInternalContourCandidate,
                    .SectionCutoutMeta = sectionCutoutMeta
                }

                result.Add(candidate)
                If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW ADD | " & CandidateText(candidate) & " | rangeA/X=" & CandidateRangeText(candidate, SectionAnalysisAxis.X) & " | rangeB/Y=" & CandidateRangeText(candidate, SectionAnalysisAxis.Y))
            Catch ex As Exception
                If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("ROW SKIP | row=" & rowIndex.ToString() & " | reason=exception | " & ex.GetType().Name & " | " & ex.Message)
            End Try
        Next

        Return result
    End Function
    ''' <summary>
    ''' Parses with the current culture first, then retries with commas turned into dots under the
    ''' invariant culture. Under a culture with "." as the decimal mark, "12,5" fails the first
    ''' attempt, since Float does not allow group separators, and then parses as 12.5. value is
    ''' reset to 0.0 so it is 0.0 whenever the method returns False; blank text returns False at
    ''' once.
    ''' </summary>
    Private Function TryReadHoleTableDouble(text As String, ByRef value As Double) As Boolean
        value = 0.0
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim s = text.Trim()
        If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) Then Return True

        Dim alt = s.Replace(",", ".")
        If Double.TryParse(alt, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return True

        Return False
    End Function

End Class
