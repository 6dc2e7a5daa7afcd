Imports Inventor

Partial Public Class AnalizaTabeliIRzutow

    ''' <summary>Oś linii przekroju: X dla przekroju A (linia wzdłuż X), Y dla B.</summary>
    Public Enum SectionAnalysisAxis
        X
        Y
    End Enum

    ''' <summary>Czy otwory o współrzędnej 0 w tabeli (na krawędzi bazowej) mogą być w przekroju.</summary>
    Public Enum SectionZeroCoordinatePolicy
        AllowZeroCoordinates
        SkipZeroCoordinates
    End Enum

    ''' <summary>Wiersz tabeli otworów, który może trafić do przekroju. X i Y w mm z tabeli.</summary>
    Friend Class HoleSectionCandidate
        Public Property Description As String
        Public Property Intent As GeometryIntent
        Public Property X As Double
        Public Property Y As Double
        Public Property SourceIndex As Integer
        Public Property SourceName As String = ""
        Public Property SectionProtectionDiameterModel As Double
        Public Property SectionProtectionHoleName As String = ""
        Public Property SectionProtectionHoleType As String = ""
        Public Property AllowMissingGeometry As Boolean
        Public Property HasSyntheticSectionRange As Boolean
        Public Property SyntheticRangeRadiusX As Double
        Public Property SyntheticRangeRadiusY As Double
        Public Property IsCutoutCandidate As Boolean
        Public Property IsInternalContourCandidate As Boolean
        Public Property SectionCutoutMeta As UtworzWidoki.SectionCutoutMeta
    End Class

    ''' <summary>
    ''' Wybór punktów jednej linii przekroju: po jednym wierszu z jak największej liczby grup (opisów),
    ''' linia schodkowa przez nie musi iść monotonicznie wzdłuż osi.
    ''' </summary>
    Friend Class SectionPlan
        Public Property Axis As SectionAnalysisAxis
        Public Property Selected As New List(Of HoleSectionCandidate)
        Public Property CoveredGroups As New List(Of String)
        Public Property UncoveredGroups As New Dictionary(Of String, List(Of HoleSectionCandidate))
        Public Property LaneCount As Integer
        Public Property LaneTravel As Double
        Public Property SearchNodes As Integer
        Public Property SearchTruncated As Boolean
    End Class

#Region "Kandydaci do przekroju"

    Private Sub AppendSectionCandidatesFromTable(oSheet As Sheet, table As HoleTable, sourceName As String, candidates As List(Of HoleSectionCandidate))
        If table Is Nothing Then
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SECTION TABLE SKIP | source=" & sourceName & " | reason=table_missing")
            Return
        End If

        Dim colOpis As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(table, HolePropertyEnum.kDescriptionHoleProperty)
        Dim colX As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(table, HolePropertyEnum.kXDimHoleProperty)
        Dim colY As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(table, HolePropertyEnum.kYDimHoleProperty)
        If colX < 1 OrElse colY < 1 Then
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SECTION TABLE SKIP | source=" & sourceName & " | reason=no_xy_columns | x=" & colX & " | y=" & colY)
            Return
        End If

        Dim found = BuildSectionCandidates(oSheet, table, colOpis, colX, colY, sourceName)
        For Each c In found
            c.SourceName = sourceName
        Next
        candidates.AddRange(found)
        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SECTION TABLE | source=" & sourceName & " | rows=" & table.HoleTableRows.Count & " | candidates=" & found.Count)
    End Sub

    Private Shared Function ReadHoleTableCellText(row As HoleTableRow, column As Integer) As String
        If row Is Nothing OrElse column < 1 Then Return ""
        Try
            Return If(CStr(row.Item(column).Text), "")
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function ReadHoleTableRowLabelText(row As HoleTableRow) As String
        If row Is Nothing Then Return ""
        Try
            Return If(CStr(row.HoleTag.Text), "")
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function IsInternalContourSectionSource(sourceName As String) As Boolean
        Return String.Equals(sourceName, "INTERNAL_CONTOUR_TABLE", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Prefix of an internal-contour row label: "KW3.12" gives "KW3", "kw 1" gives "KW1"; anything
    ''' else gives "".
    ''' </summary>
    Private Shared Function ExtractKwPrefix(label As String) As String
        If String.IsNullOrWhiteSpace(label) Then Return ""
        Dim m = System.Text.RegularExpressions.Regex.Match(label.Trim(), "^KW\s*(\d+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return If(m.Success, "KW" & m.Groups(1).Value, "")
    End Function

    ''' <summary>Rows of one internal contour share the description "KONTUR WEW KWn".</summary>
    Private Shared Function BuildInternalContourOpisFallbackFromRow(row As HoleTableRow) As String
        Dim kw As String = ExtractKwPrefix(ReadHoleTableRowLabelText(row))
        Return If(kw = "", "", "KONTUR WEW " & kw)
    End Function

    Private Function ResolveCutoutBindingFromCentermark(centermark As Centermark) As RoboCutoutHoleTableAdapter.CutoutHoleTableCentermarkBinding
        If centermark Is Nothing Then Return Nothing
        Return CutoutHoleTableCentermarks.Concat(_konturWewCentermarks).FirstOrDefault(Function(b) b IsNot Nothing AndAlso b.Centermark Is centermark)
    End Function

    Private Function FindDetectedCutoutByStableKey(key As String) As RoboCutoutDetector.RoboCutoutFeature3D
        If String.IsNullOrWhiteSpace(key) Then Return Nothing
        Return DetectedCutouts.FirstOrDefault(Function(f) f IsNot Nothing AndAlso String.Equals(If(String.IsNullOrWhiteSpace(f.StableKey), f.Kind.ToString(), f.StableKey), key, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Slots and keyholes ("FASOLKA", "KLUCZ") are cut across their whole width, internal contours
    ''' too; ordinary holes get no metadata (Nothing).
    ''' </summary>
    Private Shared Function BuildSectionCutoutMetaFromOpis(desc As String) As UtworzWidoki.SectionCutoutMeta
        If String.IsNullOrWhiteSpace(desc) Then Return Nothing
        Dim d As String = desc.Trim().ToUpperInvariant()
        Dim isContour As Boolean = d.StartsWith("KONTUR WEW")
        If Not isContour AndAlso Not d.StartsWith("FASOLKA") AndAlso Not d.StartsWith("KLUCZ") Then Return Nothing

        Dim meta As New UtworzWidoki.SectionCutoutMeta With {
            .IsInternalContour = isContour,
            .LinePolicy = UtworzWidoki.SectionCutoutMeta.POLICY_FULL_DIAMETER}
        ' "FASOLKA Ø10x30" and "KLUCZ Ø12/Ø6x15": the first diameter (mm) protects the line.
        Dim m = System.Text.RegularExpressions.Regex.Match(d, "Ø\s*(\d+(?:[.,]\d+)?)")
        Dim diameterMm As Double
        If m.Success AndAlso Double.TryParse(m.Groups(1).Value.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, diameterMm) Then
            meta.ProtectionDiameterModel = diameterMm / 10.0
        End If
        Return meta
    End Function

    ''' <summary>
    ''' The detected cutout refines the metadata: its key and width; a blind or closed pocket is cut
    ''' by a short window of its width only.
    ''' </summary>
    Private Shared Function BuildSectionCutoutMetaFromFeature(feature As RoboCutoutDetector.RoboCutoutFeature3D, desc As String, baseMeta As UtworzWidoki.SectionCutoutMeta) As UtworzWidoki.SectionCutoutMeta
        If feature Is Nothing Then Return baseMeta
        Dim meta As UtworzWidoki.SectionCutoutMeta = If(baseMeta, New UtworzWidoki.SectionCutoutMeta With {.LinePolicy = UtworzWidoki.SectionCutoutMeta.POLICY_FULL_DIAMETER})
        meta.Feature = feature
        meta.FeatureKey = If(String.IsNullOrWhiteSpace(feature.StableKey), feature.Kind.ToString(), feature.StableKey)
        If feature.Width > 0.0 Then meta.ProtectionDiameterModel = feature.Width

        If feature.Kind = RoboCutoutDetector.RoboCutoutKind.BlindCutout OrElse feature.Kind = RoboCutoutDetector.RoboCutoutKind.EncapsulatedCutout Then
            meta.LinePolicy = UtworzWidoki.SectionCutoutMeta.POLICY_SHORT_WINDOW
            meta.ShortWindowLengthModel = Math.Max(feature.Width, 0.0)
        End If
        Return meta
    End Function

    ''' <summary>
    ''' The largest diameter of the hole feature behind a hole-table curve (counterbore or spot face
    ''' included), its name and type. Without a feature, the drawn circle at view scale.
    ''' </summary>
    Private Shared Function ResolveSectionProtectionInfoFromHoleTableCurve(curve As DrawingCurve) As SectionHoleProtectionInfo
        Dim info As New SectionHoleProtectionInfo()
        If curve Is Nothing Then Return info

        Try
            Dim edge As Edge = TryCast(curve.ModelGeometry, Edge)
            If edge IsNot Nothing Then
                For Each f As Face In edge.Faces
                    Dim hole As HoleFeature = TryCast(f.CreatedByFeature, HoleFeature)
                    If hole Is Nothing Then Continue For
                    info.HoleName = hole.Name
                    info.HoleType = hole.HoleType.ToString()
                    For Each hf As Face In hole.Faces
                        If hf.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For
                        info.MaxDiameterModel = Math.Max(info.MaxDiameterModel, 2.0 * CDbl(hf.Geometry.Radius))
                    Next
                    Exit For
                Next
            End If
        Catch
        End Try

        If info.MaxDiameterModel <= 0.0 Then
            Try
                Dim box As Box2d = curve.Evaluator2D.RangeBox
                Dim scale As Double = CDbl(curve.Parent.Scale)
                If scale > 0 Then info.MaxDiameterModel = Math.Max(box.MaxPoint.X - box.MinPoint.X, box.MaxPoint.Y - box.MinPoint.Y) / scale
            Catch
            End Try
        End If
        Return info
    End Function

    ''' <summary>
    ''' Rows of one internal contour (one description) become one candidate: the row nearest the
    ''' centre of the contour's rows, with a synthetic range spanning them all.
    ''' </summary>
    Private Function CollapseInternalContourSectionCandidates(candidates As List(Of HoleSectionCandidate)) As List(Of HoleSectionCandidate)
        Dim result = candidates.Where(Function(c) c IsNot Nothing AndAlso Not c.IsInternalContourCandidate).ToList()

        For Each g In candidates.Where(Function(c) c IsNot Nothing AndAlso c.IsInternalContourCandidate).GroupBy(Function(c) If(c.Description, "").Trim(), StringComparer.OrdinalIgnoreCase)
            Dim rows = g.ToList()
            Dim cx As Double = rows.Average(Function(c) c.X), cy As Double = rows.Average(Function(c) c.Y)
            Dim keep = rows.OrderBy(Function(c) (c.X - cx) ^ 2 + (c.Y - cy) ^ 2).First()
            keep.HasSyntheticSectionRange = True
            ' Table mm to model cm.
            keep.SyntheticRangeRadiusX = Math.Max(keep.SyntheticRangeRadiusX, (rows.Max(Function(c) c.X) - rows.Min(Function(c) c.X)) / 20.0)
            keep.SyntheticRangeRadiusY = Math.Max(keep.SyntheticRangeRadiusY, (rows.Max(Function(c) c.Y) - rows.Min(Function(c) c.Y)) / 20.0)
            result.Add(keep)
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("CONTOUR COLLAPSE | desc='" & OneLine(g.Key) & "' | rows=" & rows.Count & " | keep={" & CandidateText(keep) & "}")
        Next

        Return result
    End Function

    Private Shared Function IsZeroValue(v As Double) As Boolean
        Return Math.Abs(v) <= SECTION_ZERO_TOLERANCE
    End Function

    ''' <summary>A shaft whose only candidates lie on its axis (0,0) gets no sections.</summary>
    Private Function ShouldSkipSectionsForShaft(candidates As List(Of HoleSectionCandidate)) As Boolean
        If Not SECTION_WALEK_SKIP_IF_ONLY_ZERO_ZERO Then Return False
        If _wynikWalek Is Nothing OrElse Not _wynikWalek.Item1 Then Return False
        If candidates Is Nothing OrElse candidates.Count = 0 Then Return False
        Return candidates.All(Function(c) c IsNot Nothing AndAlso IsZeroValue(c.X) AndAlso IsZeroValue(c.Y))
    End Function

#End Region

#Region "Plan linii przekroju"

    ''' <summary>
    ''' Picks at most one row per group so that one stepped line along the axis passes through all
    ''' of them: rows on the line must lie at least SECTION_SELECTION_CLEARANCE apart along the
    ''' axis, unless they share a lane (the same coordinate across it). Most groups first, then
    ''' fewest lanes, then the least stepping. Depth-first over the groups in their order, at most
    ''' SECTION_MAX_SEARCH_NODES nodes; the best plan found so far is kept when the search stops.
    ''' </summary>
    Private Function FindBestSectionPlan(groups As Dictionary(Of String, List(Of HoleSectionCandidate)), axis As SectionAnalysisAxis) As SectionPlan
        Dim plan As New SectionPlan With {.Axis = axis}
        If groups Is Nothing OrElse groups.Count = 0 Then Return plan

        Dim keys = groups.Keys.ToList()
        Dim options = keys.Select(Function(k) groups(k).Where(Function(c) c IsNot Nothing AndAlso c.Intent IsNot Nothing AndAlso
                                                                    (SECTION_ZERO_COORDINATE_POLICY = SectionZeroCoordinatePolicy.AllowZeroCoordinates OrElse
                                                                     (Not IsZeroValue(c.X) AndAlso Not IsZeroValue(c.Y)))).ToList()).ToList()

        Dim along As Func(Of HoleSectionCandidate, Double) = If(axis = SectionAnalysisAxis.X, New Func(Of HoleSectionCandidate, Double)(Function(c) c.X), New Func(Of HoleSectionCandidate, Double)(Function(c) c.Y))
        Dim across As Func(Of HoleSectionCandidate, Double) = If(axis = SectionAnalysisAxis.X, New Func(Of HoleSectionCandidate, Double)(Function(c) c.Y), New Func(Of HoleSectionCandidate, Double)(Function(c) c.X))

        Dim best As List(Of HoleSectionCandidate) = Nothing
        Dim bestLanes As Integer = 0
        Dim bestTravel As Double = 0.0
        Dim nodes As Integer = 0
        Dim truncated As Boolean = False
        Dim current As New List(Of HoleSectionCandidate)

        Dim score = Sub()
                        Dim lanes As Integer = LiczTory(current, across)
                        Dim travel As Double = Przeskoki(current, along, across)
                        If best Is Nothing OrElse current.Count > best.Count OrElse
                           (current.Count = best.Count AndAlso (lanes < bestLanes OrElse (lanes = bestLanes AndAlso travel < bestTravel - SECTION_SAME_LANE_TOLERANCE))) Then
                            best = New List(Of HoleSectionCandidate)(current)
                            bestLanes = lanes
                            bestTravel = travel
                        End If
                    End Sub

        Dim search As Action(Of Integer) = Nothing
        search = Sub(i As Integer)
                     nodes += 1
                     If nodes > SECTION_MAX_SEARCH_NODES Then truncated = True : Return
                     If i = options.Count Then score() : Return
                     ' No branch can beat the best when even taking every remaining group falls short.
                     If best IsNot Nothing AndAlso current.Count + (options.Count - i) < best.Count Then Return

                     For Each c In options(i)
                         If Not current.All(Function(s) PasujaDoLinii(s, c, along, across)) Then Continue For
                         current.Add(c)
                         search(i + 1)
                         current.RemoveAt(current.Count - 1)
                         If truncated Then Return
                     Next
                     search(i + 1)
                 End Sub
        search(0)

        plan.Selected = If(best, New List(Of HoleSectionCandidate)).OrderBy(along).ThenBy(across).ToList()
        plan.LaneCount = bestLanes
        plan.LaneTravel = bestTravel
        plan.SearchNodes = nodes
        plan.SearchTruncated = truncated
        For i As Integer = 0 To keys.Count - 1
            If plan.Selected.Any(Function(s) groups(keys(i)).Contains(s)) Then
                plan.CoveredGroups.Add(keys(i))
            Else
                plan.UncoveredGroups(keys(i)) = groups(keys(i))
            End If
        Next
        Return plan
    End Function

    Private Shared Function PasujaDoLinii(a As HoleSectionCandidate, b As HoleSectionCandidate, along As Func(Of HoleSectionCandidate, Double), across As Func(Of HoleSectionCandidate, Double)) As Boolean
        If Math.Abs(across(a) - across(b)) <= SECTION_SAME_LANE_TOLERANCE Then Return True
        Return Math.Abs(along(a) - along(b)) >= SECTION_SELECTION_CLEARANCE
    End Function

    Private Shared Function LiczTory(selected As List(Of HoleSectionCandidate), across As Func(Of HoleSectionCandidate, Double)) As Integer
        Dim lanes As New List(Of Double)
        For Each c In selected
            If Not lanes.Any(Function(l) Math.Abs(l - across(c)) <= SECTION_SAME_LANE_TOLERANCE) Then lanes.Add(across(c))
        Next
        Return lanes.Count
    End Function

    Private Shared Function Przeskoki(selected As List(Of HoleSectionCandidate), along As Func(Of HoleSectionCandidate, Double), across As Func(Of HoleSectionCandidate, Double)) As Double
        Dim ordered = selected.OrderBy(along).ToList()
        Dim travel As Double = 0.0
        For i As Integer = 1 To ordered.Count - 1
            travel += Math.Abs(across(ordered(i)) - across(ordered(i - 1)))
        Next
        Return travel
    End Function

    ''' <summary>
    ''' Puts the plan's intents into the list and registers, per intent point, the protected
    ''' diameter and cutout metadata the section line is built around.
    ''' </summary>
    Private Sub ApplyPlanToSelectedList(plan As SectionPlan, target As List(Of GeometryIntent))
        If plan Is Nothing OrElse target Is Nothing Then Return
        For Each c In plan.Selected
            If c.Intent Is Nothing OrElse target.Contains(c.Intent) Then Continue For
            target.Add(c.Intent)

            If _menadzerWidokow Is Nothing Then Continue For
            Dim key As String = UtworzWidoki.BuildSectionIntentKey(c.Intent)
            If key = "" Then Continue For
            If c.SectionProtectionDiameterModel > 0.0 Then _menadzerWidokow.SectionProtectionDiameterByIntentKey(key) = c.SectionProtectionDiameterModel
            If c.SectionCutoutMeta IsNot Nothing Then _menadzerWidokow.SectionCutoutMetaByIntentKey(key) = c.SectionCutoutMeta
        Next
    End Sub

    ''' <summary>
    ''' Cutout groups left out of plan A that the A line crosses anyway are covered: the stepped line
    ''' runs at the lane of the last chosen row before the cutout, and crosses it when that lane lies
    ''' within the cutout's range across the axis. They are taken out of A's uncovered groups, so B
    ''' does not plan them again.
    ''' </summary>
    Private Sub ReconcileCutoutsAlreadyCoveredByPlanA(planA As SectionPlan)
        If planA Is Nothing OrElse planA.Selected.Count = 0 OrElse planA.UncoveredGroups.Count = 0 Then Return

        Dim ordered = planA.Selected.OrderBy(Function(c) c.X).ToList()
        For Each key In planA.UncoveredGroups.Keys.ToList()
            Dim rows = planA.UncoveredGroups(key)
            If rows.Count = 0 OrElse Not rows.All(Function(c) c.IsCutoutCandidate) Then Continue For

            Dim crossed = rows.FirstOrDefault(Function(c)
                                                  Dim lane As Double = ordered.Where(Function(s) s.X <= c.X).Select(Function(s) s.Y).DefaultIfEmpty(ordered(0).Y).Last()
                                                  Dim rangeMm As Double = Math.Max(c.SyntheticRangeRadiusY, c.SectionProtectionDiameterModel / 2.0) * 10.0
                                                  Return Math.Abs(lane - c.Y) <= rangeMm
                                              End Function)
            If crossed Is Nothing Then Continue For

            planA.UncoveredGroups.Remove(key)
            planA.CoveredGroups.Add(key)
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("A RECONCILE | cutout group crossed by A line | desc='" & OneLine(key) & "' | " & CandidateText(crossed))
        Next
    End Sub

    Private Sub EnsureSectionNameInViewList(name As String)
        If ListaWidokow Is Nothing Then Return
        If Not ListaWidokow.Any(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)) Then ListaWidokow.Add(name)
    End Sub

    ''' <summary>The view manager builds sections A and B from these two lists.</summary>
    Private Sub CommitSectionResultsToViewManager()
        If _menadzerWidokow Is Nothing Then Return
        _menadzerWidokow.OtworyDoPrzekroju = SelectedGeometryList
        _menadzerWidokow.OtworyPozaZakresem = SelectedImpossibleGeometryList
        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("COMMIT | A=" & SelectedGeometryList.Count & " | B=" & SelectedImpossibleGeometryList.Count & " | views=" & If(ListaWidokow Is Nothing, "-", String.Join(",", ListaWidokow)))
    End Sub

#End Region

#Region "Log analizy przekrojów"

    Private Sub ClearSectionAnalysisLog()
        RoboLog.ClearLogFile(SECTION_ANALYSIS_LOG_FILE, SECTION_ANALYSIS_LOG_FOLDER, RoboLog.ENABLE_SECTION_ANALYSIS_LOG)
    End Sub

    Private Sub LogSection(text As String)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_SECTION_ANALYSIS_LOG, SECTION_ANALYSIS_LOG_FILE, text, SECTION_ANALYSIS_LOG_FOLDER)
    End Sub

    Private Sub LogSectionSep(title As String)
        LogSection("==================== " & title & " ====================")
    End Sub

    Private Shared Function OneLine(text As String) As String
        Return RoboCutoutDetector.OneLine(text)
    End Function

    Private Shared Function SheetInfo(oSheet As Sheet) As String
        If oSheet Is Nothing Then Return "sheet=<null>"
        Try
            Return "sheet=" & oSheet.Name & " | views=" & oSheet.DrawingViews.Count
        Catch
            Return "sheet=<error>"
        End Try
    End Function

    Private Shared Function ZeroPolicyText() As String
        Return SECTION_ZERO_COORDINATE_POLICY.ToString()
    End Function

    Private Shared Function CandidateText(c As HoleSectionCandidate) As String
        If c Is Nothing Then Return "<null>"
        Return "row=" & c.SourceIndex & " | src=" & c.SourceName & " | desc='" & OneLine(c.Description) & "' | X=" & Fmt(c.X) & " | Y=" & Fmt(c.Y) &
               " | protDia=" & Fmt(c.SectionProtectionDiameterModel) & " | cutout=" & c.IsCutoutCandidate.ToString() & " | contour=" & c.IsInternalContourCandidate.ToString()
    End Function

    ''' <summary>Range of the candidate across the axis, in table mm: "Y±r" for A, "X±r" for B.</summary>
    Private Shared Function CandidateRangeText(c As HoleSectionCandidate, axis As SectionAnalysisAxis) As String
        If c Is Nothing Then Return "-"
        Dim r As Double = If(axis = SectionAnalysisAxis.X, c.SyntheticRangeRadiusY, c.SyntheticRangeRadiusX)
        r = Math.Max(r, c.SectionProtectionDiameterModel / 2.0) * 10.0
        Return If(axis = SectionAnalysisAxis.X, Fmt(c.Y), Fmt(c.X)) & "±" & Fmt(r)
    End Function

    Private Sub LogCandidatesSummary(candidates As List(Of HoleSectionCandidate))
        If Not RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then Return
        LogSection("CANDIDATES | count=" & If(candidates Is Nothing, 0, candidates.Count))
        If candidates Is Nothing OrElse Not SECTION_LOG_ROW_DETAILS Then Return
        For Each c In candidates
            LogSection("  CANDIDATE | " & CandidateText(c))
        Next
    End Sub

    Private Sub LogGroupsSummary(title As String, groups As Dictionary(Of String, List(Of HoleSectionCandidate)))
        If Not RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then Return
        LogSection(title & " | groups=" & If(groups Is Nothing, 0, groups.Count))
        If groups Is Nothing Then Return
        For Each kv In groups
            LogSection("  GROUP | desc='" & OneLine(kv.Key) & "' | rows=" & kv.Value.Count)
        Next
    End Sub

    Private Sub LogPlanSummary(name As String, plan As SectionPlan)
        If Not RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then Return
        If plan Is Nothing Then LogSection("PLAN " & name & " | <null>") : Return
        LogSection("PLAN " & name & " | axis=" & plan.Axis.ToString() & " | selected=" & plan.Selected.Count & " | covered=" & plan.CoveredGroups.Count &
                   " | uncovered=" & plan.UncoveredGroups.Count & " | lanes=" & plan.LaneCount & " | travel=" & Fmt(plan.LaneTravel) &
                   " | nodes=" & plan.SearchNodes & If(plan.SearchTruncated, " | TRUNCATED", ""))
        If Not SECTION_LOG_SEARCH_DETAILS Then Return
        For Each c In plan.Selected
            LogSection("  PLAN " & name & " ROW | " & CandidateText(c))
        Next
    End Sub

    Private Sub LogSectionIntentState(label As String, intents As List(Of GeometryIntent))
        If Not RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then Return
        LogSection("INTENTS | " & label & " | count=" & If(intents Is Nothing, 0, intents.Count) &
                   If(intents Is Nothing, "", " | points=" & String.Join(" ", intents.Select(Function(i) UtworzWidoki.BuildSectionIntentKey(i)))))
    End Sub

#End Region

#Region "Kroki analizy części"

    ''' <summary>Środki wycięć (fasolki, klucze) przygotowane do tabeli otworów widoku.</summary>
    Friend ReadOnly Property CutoutHoleTablePoints As New List(Of RoboCutoutHoleTableAdapter.RoboCutoutHoleTablePoint)
    ''' <summary>Znaczniki środków utworzone dla tych punktów; tabela otworów wskazuje na nie.</summary>
    Friend ReadOnly Property CutoutHoleTableCentermarks As New List(Of RoboCutoutHoleTableAdapter.CutoutHoleTableCentermarkBinding)

    Private ReadOnly Property MaPunktySlotowDoTabeli As Boolean
        Get
            Return CutoutHoleTableCentermarks.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Fills CutoutHoleTablePoints from the detected cutouts seen in true shape on the view, when
    ''' slots in the hole table are enabled and a cutout list was given. requireMainViewName keeps
    ''' the adapter to a view named WIDOK1.
    ''' </summary>
    Private Function PrzygotujSlotyDoTabeliOtworow(oSheet As Sheet, view As DrawingView, origin As Point2d, clearLog As Boolean, requireMainViewName As Boolean) As Boolean
        CutoutHoleTablePoints.Clear()
        CutoutHoleTableCentermarks.Clear()
        If Not CzySlotyWTabeliOtworowWlaczone OrElse Not _detectedCutoutsProvided OrElse DetectedCutouts.Count = 0 Then Return False

        Dim opt As New RoboCutoutHoleTableAdapter.Options With {.ClearLog = clearLog, .RequireMainViewName = requireMainViewName}
        CutoutHoleTablePoints.AddRange(RoboCutoutHoleTableAdapter.BuildWIDOK1CutoutHolePoints(TryCast(_inventor, Application), oSheet, view, DetectedCutouts, origin, opt))
        Return CutoutHoleTablePoints.Count > 0
    End Function

    ''' <summary>
    ''' A parts list built the way the final one is (the template's binding row); with
    ''' usunIstniejace any list already on the sheet is removed first, as the final creation does.
    ''' </summary>
    Private Function UtworzPartsListJakDocelowa(oSheet As Sheet, view As DrawingView, punkt As Point2d, usunIstniejace As Boolean) As PartsList
        If usunIstniejace Then
            For Each pl As PartsList In oSheet.PartsLists.Cast(Of PartsList)().ToList()
                Try : pl.Delete() : Catch : End Try
            Next
        End If
        Return LorbetorPartsListHelper.UtworzPartsList(oSheet, view, punkt, _activeBindingRow)
    End Function

    ''' <summary>
    ''' The first listed view that shows the shaft end on (a circle holding the whole view, as
    ''' RoboSaver.IsWidokWalek decides) makes the part a shaft: that view, the centre intent of the
    ''' circle and the circle itself.
    ''' </summary>
    Private Function SprawdzWalek(nazwyWidokow As List(Of String)) As Tuple(Of Boolean, DrawingView, GeometryIntent, DrawingCurve)
        Dim none = Tuple.Create(Of Boolean, DrawingView, GeometryIntent, DrawingCurve)(False, Nothing, Nothing, Nothing)
        If nazwyWidokow Is Nothing OrElse _menadzerWidokow Is Nothing OrElse _menadzerWidokow.WidokGlowny Is Nothing Then Return none

        Dim sheet As Sheet = TryCast(_menadzerWidokow.WidokGlowny.Parent, Sheet)
        If sheet Is Nothing Then Return none
        Dim saver As New RoboSaver(TryCast(_inventor, Application), Nothing)

        For Each nazwa In nazwyWidokow
            Dim view As DrawingView = sheet.DrawingViews.Cast(Of DrawingView)().FirstOrDefault(Function(v) String.Equals(v.Name, nazwa, StringComparison.OrdinalIgnoreCase))
            If view Is Nothing Then Continue For
            Try
                Dim wynik = saver.IsWidokWalek(view)
                If wynik.Item1 AndAlso wynik.Item2 IsNot Nothing Then
                    If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SHAFT | view=" & view.Name)
                    Return Tuple.Create(True, view, wynik.Item2, TryCast(wynik.Item2.Geometry, DrawingCurve))
                End If
            Catch
            End Try
        Next
        Return none
    End Function

    ''' <summary>Origin of the shaft view at the centre of its circle; the returned point is that centre.</summary>
    Private Function UstawWskaźnikPoczątkuWalek(view As DrawingView, centrum As GeometryIntent) As Point2d
        UstawWskaznik(view, centrum, 0.0, 0.0)
        Return centrum.PointOnSheet
    End Function

    ''' <summary>
    ''' Origin at the lower-left corner of the view's geometry: the indicator sits on the intent
    ''' nearest that corner, moved onto the corner. The returned point is the corner.
    ''' </summary>
    Private Function UstawWskaźnikPoczątku(oSheet As Sheet, view As DrawingView, intents As List(Of GeometryIntent)) As Point2d
        Dim tg As TransientGeometry = _inventor.TransientGeometry
        Dim points = If(intents, New List(Of GeometryIntent)).Where(Function(i) i IsNot Nothing AndAlso i.PointOnSheet IsNot Nothing).ToList()
        If points.Count = 0 Then Return tg.CreatePoint2d(view.Left, view.Top - view.Height)

        Dim minX As Double = points.Min(Function(i) i.PointOnSheet.X)
        Dim minY As Double = points.Min(Function(i) i.PointOnSheet.Y)
        Dim nearest = points.OrderBy(Function(i) (i.PointOnSheet.X - minX) ^ 2 + (i.PointOnSheet.Y - minY) ^ 2).First()

        Dim scale As Double = If(view.Scale > 0, view.Scale, 1.0)
        UstawWskaznik(view, nearest, (minX - nearest.PointOnSheet.X) / scale, (minY - nearest.PointOnSheet.Y) / scale)
        Return tg.CreatePoint2d(minX, minY)
    End Function

    Private Shared Sub UstawWskaznik(view As DrawingView, intent As GeometryIntent, relativeX As Double, relativeY As Double)
        If view.HasOriginIndicator Then
            view.OriginIndicator.Intent = intent
        Else
            view.CreateOriginIndicator(intent)
        End If
        view.OriginIndicator.RelativeX = relativeX
        view.OriginIndicator.RelativeY = relativeY
    End Sub

    ''' <summary>
    ''' 3D machining: the largest body has a face other than plane, cylinder, cone or torus
    ''' (free-form or spherical), which a 2D drawing cannot define.
    ''' </summary>
    Private Shared Function KlasyfikujObrobke(compDef As PartComponentDefinition) As ManufacturingClass
        Dim body As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(CType(compDef, ComponentDefinition))
        If body Is Nothing Then Return ManufacturingClass._2D
        For Each f As Face In body.Faces
            Select Case f.SurfaceType
                Case SurfaceTypeEnum.kPlaneSurface, SurfaceTypeEnum.kCylinderSurface, SurfaceTypeEnum.kConeSurface, SurfaceTypeEnum.kTorusSurface
                Case Else
                    Return ManufacturingClass._3D
            End Select
        Next
        Return ManufacturingClass._2D
    End Function

    ''' <summary>Sections A and B planned by AnalizujRzuty are created at once by the view manager.</summary>
    Private Sub UtworzPrzekrojeWAnalizieJesliPotrzebne()
        If _menadzerWidokow Is Nothing OrElse (Not RzutAPotrzebny AndAlso Not RzutBPotrzebny) Then Return
        _menadzerWidokow.UtworzPrzekrojeSimple()
        PrzekrojeUtworzoneWAnalizie = True
        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SECTIONS CREATED | A=" & RzutAPotrzebny.ToString() & " | B=" & RzutBPotrzebny.ToString())
    End Sub

    ''' <summary>
    ''' On a shaft, a hole table of only axial holes (all rows at 0,0) served the section analysis
    ''' alone: it does not go on the drawing, so its size is dropped and the anchor falls back to
    ''' the border, as with no table.
    ''' </summary>
    Private Sub OznaczCentralnaTabeleWalkaJakoTylkoDoAnalizy(oSheet As Sheet, wysokoscSymLG As Double)
        If _wynikWalek Is Nothing OrElse Not _wynikWalek.Item1 OrElse TabelaOtworowZAnalizy Is Nothing Then Return

        Dim colX As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(TabelaOtworowZAnalizy, HolePropertyEnum.kXDimHoleProperty)
        Dim colY As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(TabelaOtworowZAnalizy, HolePropertyEnum.kYDimHoleProperty)
        If colX < 1 OrElse colY < 1 OrElse TabelaOtworowZAnalizy.HoleTableRows.Count = 0 Then Return

        For Each row As HoleTableRow In TabelaOtworowZAnalizy.HoleTableRows
            Dim x As Double, y As Double
            If Not TryReadHoleTableDouble(ReadHoleTableCellText(row, colX), x) OrElse Not TryReadHoleTableDouble(ReadHoleTableCellText(row, colY), y) Then Return
            If Not IsZeroValue(x) OrElse Not IsZeroValue(y) Then Return
        Next

        TabelaOtworowTylkoDoAnalizy = True
        TabelaPotrzebna = False
        SzerokoscTabeli = 0
        WysokoscTabeli = 0
        PunktLewyDolny = _inventor.TransientGeometry.CreatePoint2d(oSheet.Border.RangeBox.MinPoint.X, oSheet.Border.RangeBox.MaxPoint.Y - wysokoscSymLG)
        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("SHAFT CENTRAL TABLE | analysis only | rows=" & TabelaOtworowZAnalizy.HoleTableRows.Count)
    End Sub

    ''' <summary>Removes the hole table kept only for the analysis (see OznaczCentralnaTabeleWalkaJakoTylkoDoAnalizy).</summary>
    Public Sub UsunTabeleOtworowTylkoDoAnalizy()
        If Not TabelaOtworowTylkoDoAnalizy OrElse TabelaOtworowZAnalizy Is Nothing Then Return
        Try
            TabelaOtworowZAnalizy.Delete()
        Catch
        End Try
        TabelaOtworowZAnalizy = Nothing
        TabelaOtworowTylkoDoAnalizy = False
    End Sub

#End Region

#Region "Tabele konturu"

    ''' <summary>Znaczniki wierzchołków konturów wewnętrznych (z opisem KONTUR WEW KWn).</summary>
    Private ReadOnly _konturWewCentermarks As New List(Of RoboCutoutHoleTableAdapter.CutoutHoleTableCentermarkBinding)

    ''' <summary>
    ''' Outer contour table: a centermark on each contour work point (KonturProcessor) and a hole
    ''' table of them; at least three points are needed. The table stays as TabelaKonturuZAnalizy,
    ''' the centermarks as CentermarksKonturu. Returns (needed, width, height).
    ''' </summary>
    Private Function AnalizujTabeleKonturu(oSheet As Sheet, view As DrawingView, konturResult As KonturResult) As Tuple(Of Boolean, Double, Double)
        Dim none = Tuple.Create(False, 0.0R, 0.0R)
        CentermarksKonturu.Clear()
        TabelaKonturuZAnalizy = Nothing
        If oSheet Is Nothing OrElse view Is Nothing OrElse konturResult Is Nothing OrElse konturResult.WorkPointsList Is Nothing OrElse konturResult.WorkPointsList.Count < 3 Then Return none

        Dim app As Application = TryCast(_inventor, Application)
        Dim selection As ObjectCollection = app.TransientObjects.CreateObjectCollection()
        For Each wp In konturResult.WorkPointsList
            Try
                Dim cm As Centermark = oSheet.Centermarks.AddByWorkFeature(wp, view)
                If cm Is Nothing Then Continue For
                CentermarksKonturu.Add(cm)
                selection.Add(cm)
            Catch
            End Try
        Next
        If CentermarksKonturu.Count < 3 Then Return none

        Try
            Dim table As HoleTable = oSheet.HoleTables.AddSelected(selection, _inventor.TransientGeometry.CreatePoint2d(view.Left, view.Top))
            If table Is Nothing Then Return none
            ' COPY IDW tells the contour table from the hole table by this title.
            table.Title = "KONTUR"
            TabelaKonturuZAnalizy = table
            Return Tuple.Create(True, CDbl(table.RangeBox.MaxPoint.X - table.RangeBox.MinPoint.X), CDbl(table.RangeBox.MaxPoint.Y - table.RangeBox.MinPoint.Y))
        Catch ex As Exception
            If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("CONTOUR TABLE FAIL | " & OneLine(ex.Message))
            Return none
        End Try
    End Function

    ''' <summary>
    ''' Internal contour table: every detected closed cutout other than slots and keyholes that the
    ''' view shows is contour KWn; a centermark goes on each of its vertices, and the rows of one
    ''' contour share the description "KONTUR WEW KWn". Returns (needed, width, height).
    ''' </summary>
    Private Function AnalizujTabeleKonturuWew(oSheet As Sheet, view As DrawingView) As Tuple(Of Boolean, Double, Double)
        Dim none = Tuple.Create(False, 0.0R, 0.0R)
        TabelaKonturuWewZAnalizy = Nothing
        InternalContourFeatureByKw.Clear()
        _konturWewCentermarks.Clear()
        If oSheet Is Nothing OrElse view Is Nothing OrElse Not _detectedCutoutsProvided OrElse DetectedCutouts.Count = 0 Then Return none

        Dim app As Application = TryCast(_inventor, Application)
        Dim visible = LorbetorCutoutViewCoverageHelper.PobierzKluczeCutoutowWidoczneWWidoku(view, DetectedCutouts, 7.0, False)
        Dim points As New List(Of RoboCutoutHoleTableAdapter.RoboCutoutHoleTablePoint)
        Dim index As Integer = 0
        Dim kwNumber As Integer = 0

        For Each f In DetectedCutouts
            index += 1
            If f Is Nothing Then Continue For
            Select Case f.Kind
                Case RoboCutoutDetector.RoboCutoutKind.TrueShapeCutout, RoboCutoutDetector.RoboCutoutKind.EncapsulatedCutout,
                     RoboCutoutDetector.RoboCutoutKind.BlindCutout, RoboCutoutDetector.RoboCutoutKind.CounterBoreCutout
                Case Else
                    Continue For
            End Select
            Dim key As String = If(String.IsNullOrWhiteSpace(f.StableKey), "CUTOUT_" & index, f.StableKey)
            If Not visible.Contains(key) Then Continue For

            kwNumber += 1
            Dim kw As String = "KW" & kwNumber
            InternalContourFeatureByKw(kw) = f

            Dim vertices As New List(Of Point)
            For Each e In f.SourceEdges
                For Each v In {e.StartVertex, e.StopVertex}
                    If v Is Nothing Then Continue For
                    Dim p As Point = v.Point
                    If Not vertices.Any(Function(q) q.DistanceTo(p) <= 0.0001) Then vertices.Add(p)
                Next
            Next

            For i As Integer = 0 To vertices.Count - 1
                Dim sheetPoint As Point2d = view.ModelToSheetSpace(vertices(i))
                points.Add(New RoboCutoutHoleTableAdapter.RoboCutoutHoleTablePoint With {
                    .FeatureKey = key, .StableKey = key & "|" & kw & "." & (i + 1), .PointIndex = i + 1, .SourceOrder = points.Count,
                    .ModelPoint = vertices(i), .SheetPoint = sheetPoint, .Opis = "KONTUR WEW " & kw})
            Next
        Next
        If points.Count = 0 Then Return none

        Dim opt As New RoboCutoutHoleTableAdapter.Options With {.ClearLog = False, .RequireMainViewName = False}
        _konturWewCentermarks.AddRange(RoboCutoutHoleTableAdapter.CreateCentermarksForCutoutPoints(app, oSheet, view, points, opt))
        Dim table As HoleTable = RoboCutoutHoleTableAdapter.CreateCutoutOnlyHoleTable(app, oSheet, _konturWewCentermarks, _inventor.TransientGeometry.CreatePoint2d(view.Left, view.Top), _activeBindingRow, opt)
        If table Is Nothing Then Return none

        TabelaKonturuWewZAnalizy = table
        If RoboLog.ENABLE_SECTION_ANALYSIS_LOG Then LogSection("INTERNAL CONTOUR TABLE | contours=" & kwNumber & " | points=" & points.Count & " | rows=" & table.HoleTableRows.Count)
        Return Tuple.Create(True, CDbl(table.RangeBox.MaxPoint.X - table.RangeBox.MinPoint.X), CDbl(table.RangeBox.MaxPoint.Y - table.RangeBox.MinPoint.Y))
    End Function

#End Region

End Class
