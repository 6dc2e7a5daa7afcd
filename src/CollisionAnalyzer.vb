' Finds collisions between the top-level components of an Inventor assembly, and classifies holes
' by casting rays along their axes. CollisionAnalyzer builds a set from the non-suppressed,
' non-fastener top-level occurrences and passes it to AnalyzeInterference. It turns each reported
' pair into an error ValidationIssue that carries both occurrences and a copy of the interference
' body. If the API call throws, ExcludeUnsupportedOccurrences drops components one at a time until
' a subset can be analysed, and the analysis is retried once on that subset. HoleCoverageChecker
' casts one ray forward and one backward from a hole's midpoint, then decides pass-through,
' covered, free or unknown from the nearest hit on another part.
Imports Inventor

Public NotInheritable Class CollisionSettings
    ''' <summary>
    ''' The list starts as a new copy filled from FastenerFilter.DefaultKeywords, so adding or
    ''' removing keywords changes only this settings instance.
    ''' </summary>
    Public ReadOnly Property IgnoreNameKeywords As New List(Of String)(FastenerFilter.DefaultKeywords)
End Class

Public NotInheritable Class CollisionAnalyzer
    Private ReadOnly _app As Inventor.Application
    Private Const LogFile As String = "collision_analysis_log.txt"
    Private Const LogFolder As String = "ROBOINSPECTOR"

    ''' <summary>
    ''' Each message gets the [COLLISION] prefix and goes through LogLineToFileIf, using the shared
    ''' enable flag and folder.
    ''' </summary>
    Private Sub Log(message As String)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOINSPECTOR_LOG, LogFile, "[COLLISION] " & message, LogFolder)
    End Sub

    Public Sub New(app As Inventor.Application)
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        _app = app
    End Sub

    ''' <summary>
    ''' Collects non-fatal problems from the current run, together with the exclusions made during
    ''' retries; Analyze clears it at the start of each run.
    ''' </summary>
    Public ReadOnly Property Warnings As New List(Of String)
    ''' <summary>
    ''' Paths of occurrences removed so that AnalyzeInterference could complete; the path is not
    ''' checked against duplicates in the geometry.
    ''' </summary>
    Private ReadOnly _excludedOccurrencePaths As New List(Of String)
    ''' <summary>
    ''' Every occurrence whose removal alone made a trial analysis succeed, gathered over all
    ''' isolation rounds without duplicates.
    ''' </summary>
    Private ReadOnly _apiBlockerCandidates As New List(Of String)
    Public ReadOnly Property ExcludedOccurrencePaths As IReadOnlyList(Of String)
        Get
            Return _excludedOccurrencePaths
        End Get
    End Property
    Public ReadOnly Property ApiBlockerCandidates As IReadOnlyList(Of String)
        Get
            Return _apiBlockerCandidates
        End Get
    End Property
    ''' <summary>
    ''' Counts only occurrences rejected by the fastener filter; suppressed occurrences are not
    ''' included.
    ''' </summary>
    Public ReadOnly Property IgnoredCount As Integer
    Public ReadOnly Property CheckedCount As Integer
    ''' <summary>
    ''' Grows only in TopAssembly scope, when both sides of a collision share a top-level name.
    ''' </summary>
    Public ReadOnly Property InternalSkippedCount As Integer

    ''' <summary>
    ''' Returns one error issue per interference result that converts without error. The list is
    ''' empty when fewer than two components qualify, when Inventor returns Nothing, or when both
    ''' the first attempt and the retry fail. Null settings fall back to the defaults.
    ''' </summary>
    Public Function Analyze(asm As AssemblyDocument, settings As CollisionSettings, Optional scope As AnalysisScope = AnalysisScope.AllParts) As IReadOnlyList(Of ValidationIssue)
        If asm Is Nothing Then Throw New ArgumentNullException(NameOf(asm))
        settings = If(settings, New CollisionSettings())

        ' Resetting the lists and counters makes the public properties describe only this run.
        Warnings.Clear()
        _excludedOccurrencePaths.Clear()
        _apiBlockerCandidates.Clear()
        _IgnoredCount = 0
        _CheckedCount = 0
        _InternalSkippedCount = 0

        Dim result As New List(Of ValidationIssue)
        Dim def As AssemblyComponentDefinition = asm.ComponentDefinition

        ' The log file is cleared first, so it holds only the latest analysis.
        RoboLog.ClearLogFile(LogFile, LogFolder, RoboLog.ENABLE_ROBOINSPECTOR_LOG)
        Log("============================================================")
        Log("START ANALIZY KOLIZJI")
        Log("Dokument: " & asm.DisplayName)
        Log("Zakres: " & scope.ToString())

        ' The occurrence counts are only logged, so a failure to read them does not stop the
        ' analysis.
        Try
            Log("Wystąpienia główne: " & def.Occurrences.Count)
            Log("Wystąpienia leaf: " & def.Occurrences.AllLeafOccurrences.Count)
        Catch ex As Exception
            Log("Nie udało się odczytać liczby wystąpień: " & ex.Message)
        End Try

        ' 1. Zbiór komponentów
        Dim setA = _app.TransientObjects.CreateObjectCollection()
        ' Kept in step with setA as a typed list, because the exclusion search has to drop items
        ' and rebuild collections from it.
        Dim checkedOccurrences As New List(Of ComponentOccurrence)

        Dim occurrences = def.Occurrences
        Log("Zbiór analizy: tylko wystąpienia głównego złożenia (TopAssembly).")
        Log("Liczba wystąpień przekazanych do Inventora: " & occurrences.Count)
        ' Only def.Occurrences, the direct children of the top assembly, are walked; nested
        ' occurrences are never added individually.
        For Each occ As ComponentOccurrence In occurrences
            Try
                Dim full = RoboLog.OccFullPath(occ)
                Dim suppressed As Boolean = occ.Suppressed
                Dim visible As Boolean = occ.Visible
                Log($"OCC: {full} | Suppressed={suppressed} | Visible={visible}")

                ' Suppressed pomijamy zawsze.
                If suppressed Then
                    ' Suppressed occurrences are skipped before the fastener test, so they count
                    ' toward neither IgnoredCount nor CheckedCount. Visibility is logged but never
                    ' filters anything.
                    Log("  -> POMINIĘTY: Suppressed=True")
                    Continue For
                End If

                ' Fastener pomijamy, pozostałe komponenty niewidoczne w normalnym Activate są analizowane.
                If FastenerFilter.Matches(occ, settings.IgnoreNameKeywords) Then
                    _IgnoredCount += 1
                    Log("  -> POMINIĘTY: filtr łączników")
                    Continue For
                End If

                setA.Add(occ)
                checkedOccurrences.Add(occ)
                _CheckedCount += 1
                Log("  -> DODANY do AnalyzeInterference")
            Catch ex As Exception
                Dim warning = "Komponent pominięty przy budowie zbioru: " & ex.Message
                Warnings.Add(warning)
                Log("BŁĄD: " & warning)
            End Try
        Next
        Log("PODSUMOWANIE ZBIORU:")
        Log($"  CheckedCount={_CheckedCount}")
        Log($"  IgnoredCount={_IgnoredCount}")
        Log($"  SetA.Count={setA.Count}")

        ' Interference needs at least one pair, so with zero or one component the empty result is
        ' returned.
        If setA.Count < 2 Then
            Log("STOP: mniej niż dwa komponenty w zbiorze analizy.")
            Return result
        End If

        ' 2. Analizuj
        Dim interferences As InterferenceResults
        Try
            Log("Wywołuję def.AnalyzeInterference(setA)...")
            interferences = def.AnalyzeInterference(setA)
            If interferences Is Nothing Then
                Log("WYNIK: AnalyzeInterference zwróciło Nothing.")
                Return result
            End If
            Log($"WYNIK: liczba kolizji z Inventora = {interferences.Count}")
        Catch ex As Exception
            Dim warning = $"AnalyzeInterference nie powiodło się: {ex.Message}"
            Warnings.Add(warning)
            Log("BŁĄD: " & warning)
            Log(ex.ToString())
            Log("Próba automatycznego wykrycia komponentu powodującego błąd...")

            ' The call fills _excludedOccurrencePaths as a side effect. If that list is still
            ' empty afterwards, no single removal helped, and the run ends without results.
            Dim safeOccurrences = ExcludeUnsupportedOccurrences(def, checkedOccurrences)
            If _excludedOccurrencePaths.Count = 0 Then
                Warnings.Add("Inventor przerwał analizę, ale nie udało się automatycznie wskazać jednego komponentu powodującego błąd.")
                Log("Nie znaleziono pojedynczego komponentu do wykluczenia.")
                Return result
            End If
            If safeOccurrences.Count < 2 Then
                Log("Po wykluczeniu nie zostały co najmniej dwa komponenty.")
                Return result
            End If

            ' The retry runs on a fresh collection built from the reduced list; it is attempted
            ' only once.
            Dim retrySet = _app.TransientObjects.CreateObjectCollection()
            For Each occ In safeOccurrences
                retrySet.Add(occ)
            Next
            Try
                Log("Ponawiam analizę bez: " & String.Join("; ", _excludedOccurrencePaths))
                interferences = def.AnalyzeInterference(retrySet)
                Log($"WYNIK po wykluczeniu: liczba kolizji z Inventora = {interferences.Count}")
            Catch retryEx As Exception
                Dim retryWarning = "Analiza nie powiodła się również po wykluczeniu problematycznego komponentu: " & retryEx.Message
                Warnings.Add(retryWarning)
                Log("BŁĄD: " & retryWarning)
                Log(retryEx.ToString())
                Return result
            End Try
        End Try

        ' 3. Konwersja na ValidationIssue
        For k = 1 To interferences.Count
            ' InterferenceResults is indexed from 1. A result that throws is skipped with a
            ' warning, so the remaining results still convert.
            Try
                Dim icr As InterferenceResult = interferences(k)
                Dim cA As ComponentOccurrence = icr.OccurrenceOne
                Dim cB As ComponentOccurrence = icr.OccurrenceTwo

                Dim pathA = RoboLog.OccFullPath(cA)
                Dim pathB = RoboLog.OccFullPath(cB)
                ' If the volume cannot be read, it stays 0 and the issue is still reported.
                Dim volMm3 As Double = 0
                Try
                    ' Inventor zwraca objętość kolizji w cm³.
                    ' W ValidationIssue i logach przyjęto jednostkę mm³.
                    volMm3 = icr.Volume * 1000.0R
                Catch ex As Exception
                    Log($"RESULT #{k}: nie udało się odczytać objętości: {ex.Message}")
                End Try
                ' Example: a reported Volume of 0.002 cm³ becomes 0.002 × 1000 = 2 mm³.
                Log($"RESULT #{k}: A={pathA} | B={pathB} | VolumeMm3={volMm3.ToString("0.######")}")

                ' Ukrywamy trywialne podkolizje w tym samym zespole nadrzędnym.
                If scope = AnalysisScope.TopAssembly AndAlso
                   OccurrenceUtil.TopLevelName(cA) = OccurrenceUtil.TopLevelName(cB) Then
                    ' Applies only to the TopAssembly scope, as in HoleMatcher. Collisions between
                    ' parts under the same top-level occurrence are counted here but not reported.
                    _InternalSkippedCount += 1
                    Log("  -> POMINIĘTY: kolizja wewnątrz tego samego podzłożenia")
                    Continue For
                End If

                ' DeviationMm stays empty because a collision is described by a volume, not a
                ' distance.
                Dim issue = New ValidationIssue With {
                    .Type = IssueType.Collision,
                    .Severity = IssueSeverity.Error,
                    .Message = $"Kolizja: {pathA}  ×  {pathB}   (objętość {volMm3:0.###} mm³)",
                    .DeviationMm = Nothing
                }

                ' Powiązanie komponentów i bryła kolizji
                If cA IsNot Nothing AndAlso Not issue.Occurrences.Contains(cA) Then issue.Occurrences.Add(cA)
                ' The Contains checks stop the same occurrence from being listed twice.
                If cB IsNot Nothing AndAlso Not issue.Occurrences.Contains(cB) Then issue.Occurrences.Add(cB)
                ' CopyBody may return Nothing; the issue is added either way, only without a 3D
                ' body.
                issue.InterferenceBody = CopyBody(icr)
                If issue.InterferenceBody Is Nothing Then
                    Log("  -> DODANO na listę, ale bez bryły 3D.")
                Else
                    Log("  -> DODANO na listę razem z bryłą 3D.")
                End If
                result.Add(issue)

            Catch ex As Exception
                Dim warning = $"Wynik kolizji #{k} pominięty: {ex.Message}"
                Warnings.Add(warning)
                Log("BŁĄD: " & warning)
                Log(ex.ToString())
            End Try
        Next

        Log("KONIEC ANALIZY:")
        Log($"  Kolizje dodane do listy={result.Count}")
        Log($"  Pominięte wewnętrzne={_InternalSkippedCount}")
        Log($"  Ostrzeżenia={Warnings.Count}")

        Return result
    End Function

    ''' <summary>
    ''' Runs a complete trial AnalyzeInterference on the given list. It returns True only when the
    ''' call finishes and returns an object; otherwise the exception text is passed back through
    ''' errorMessage. Each call is a full interference run, so the isolation search costs one run
    ''' per tested subset.
    ''' </summary>
    Private Function CanAnalyze(def As AssemblyComponentDefinition, occurrences As List(Of ComponentOccurrence), ByRef errorMessage As String) As Boolean
        errorMessage = Nothing
        Try
            Dim testSet = _app.TransientObjects.CreateObjectCollection()
            For Each occ In occurrences
                testSet.Add(occ)
            Next
            Dim results = def.AnalyzeInterference(testSet)
            Return results IsNot Nothing
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function ExcludeUnsupportedOccurrences(def As AssemblyComponentDefinition, source As List(Of ComponentOccurrence)) As List(Of ComponentOccurrence)
        ' Works on a copy so the caller's list is not changed.
        Dim safeOccurrences As New List(Of ComponentOccurrence)(source)

        ' Each round tests the whole set, then every leave-one-out subset, removes the first
        ' subset's missing member that unblocked the analysis, and tests again. Example: with five
        ' occurrences where only removing C helps, a round makes 1 + 5 + 1 runs and returns the
        ' other four.
        Do
            Dim err As String = Nothing
            If CanAnalyze(def, safeOccurrences, err) Then
                Return safeOccurrences
            End If

            Log("Izolacja błędu API: " & err)

            ' Kandydaci to komponenty, których brak odblokowuje analizę dla pozostałego zbioru.
            Dim candidates As New List(Of ComponentOccurrence)
            For i As Integer = 0 To safeOccurrences.Count - 1
                Dim candidate = safeOccurrences(i)
                Dim withoutCandidate As New List(Of ComponentOccurrence)(safeOccurrences)
                withoutCandidate.RemoveAt(i)

                ' Subsets smaller than two are never tested, so once only two occurrences remain
                ' no candidate can be found and the loop ends.
                If withoutCandidate.Count < 2 Then
                    Continue For
                End If

                Dim errWithoutCandidate As String = Nothing
                If CanAnalyze(def, withoutCandidate, errWithoutCandidate) Then
                    candidates.Add(candidate)
                End If
            Next

            ' The set is returned still failing. On the first round _excludedOccurrencePaths stays
            ' empty, and Analyze reads that as failure to isolate a component.
            If candidates.Count = 0 Then
                Warnings.Add("Inventor zwrócił błąd analizy, ale nie udało się wskazać pojedynczego komponentu lub relacji powodującej problem.")
                Log("Nie znaleziono kandydatów do wykluczenia.")
                Return safeOccurrences
            End If

            ' All candidates are recorded as possible blockers, but only one is removed each
            ' round.
            For Each candidate In candidates
                Dim candidatePath = RoboLog.OccFullPath(candidate)
                If Not _apiBlockerCandidates.Contains(candidatePath) Then
                    _apiBlockerCandidates.Add(candidatePath)
                End If
                Log("KANDYDAT BŁĘDU API: " & candidatePath)
            Next

            ' The first candidate is the earliest one in the order of the top-level occurrences.
            Dim toRemove = candidates(0)
            Dim occurrencePath = RoboLog.OccFullPath(toRemove)
            safeOccurrences.Remove(toRemove)
            If Not _excludedOccurrencePaths.Contains(occurrencePath) Then
                _excludedOccurrencePaths.Add(occurrencePath)
            End If
            ' This warning is added on every round and lists all candidates gathered so far.
            Warnings.Add("Błąd API Inventora znika po wyłączeniu jednego z elementów: " & String.Join("; ", _apiBlockerCandidates))
            Warnings.Add("Analiza została kontynuowana bez: " & occurrencePath & ". To wybór techniczny — nie potwierdza błędu geometrii tego elementu.")
            Log("TECHNICZNIE WYKLUCZONO Z ANALIZY: " & occurrencePath)

            Dim postRemovalError As String = Nothing
            ' If the reduced set still fails, the loop starts another round on it, one occurrence
            ' smaller.
            If CanAnalyze(def, safeOccurrences, postRemovalError) Then
                Return safeOccurrences
            End If
        Loop
    End Function

    ' Kopiuje niezależnie bryłę, aby inventor nie nadpisał jej nowymi wynikami.
    Private Function CopyBody(r As InterferenceResult) As SurfaceBody
        ' Returns Nothing when the body cannot be read or is absent. If copying throws, the
        ' original body is returned instead, so the caller gets a body whenever one was readable.
        Dim body As SurfaceBody
        Try
            body = r.InterferenceBody
        Catch ex As Exception
            Log("CopyBody: nie udało się pobrać InterferenceBody: " & ex.Message)
            Return Nothing
        End Try
        If body Is Nothing Then
            Log("CopyBody: InterferenceBody = Nothing")
            Return Nothing
        End If

        Try
            Dim copied = _app.TransientBRep.Copy(body)
            Log("CopyBody: utworzono niezależną kopię bryły.")
            Return copied
        Catch ex As Exception
            Log("CopyBody: kopia bryły nieudana, używam bryły oryginalnej: " & ex.Message)
            ' Jeżeli kopia nie zadziała, zwracamy bryłę oryginalną.
            Return body
        End Try
    End Function
End Class

''' <summary>
''' Klasyfikuje otwory (przelotowe / zakryte / wolne) na podstawie promieni wzdłuż osi otworu.
''' </summary>
Public NotInheritable Class HoleCoverageChecker
    ''' <summary>
    ''' FindUsingRay works in centimetres, so this radius is 0.005 mm. InsideTolMm is in millimetres
    ''' and is used both to accept hits just behind the origin and to shrink the half-length in the
    ''' inside-hole test.
    ''' </summary>
    Private Const RayRadiusCm As Double = 0.0005
    Private Const InsideTolMm As Double = 0.05
    Private ReadOnly _def As Inventor.AssemblyComponentDefinition
    Private ReadOnly _tg As Inventor.TransientGeometry
    ''' <summary>
    ''' The largest gap in millimetres between a hole end and a foreign face that still counts as
    ''' covered.
    ''' </summary>
    Private ReadOnly _coverDistanceMm As Double

    ''' <summary>
    ''' T is the distance in millimetres along the ray from the hole midpoint. Own is True when the
    ''' hit occurrence's path equals the hole's own occurrence key.
    ''' </summary>
    Private NotInheritable Class RayHit
        Public T As Double
        Public Occ As Inventor.ComponentOccurrence
        Public Key As String
        Public Name As String
        Public TopLevel As String
        Public Own As Boolean
    End Class

    Public Sub New(app As Inventor.Application, asm As Inventor.AssemblyDocument, coverDistanceMm As Double)
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        If asm Is Nothing Then Throw New ArgumentNullException(NameOf(asm))
        _def = asm.ComponentDefinition
        _tg = app.TransientGeometry
        _coverDistanceMm = coverDistanceMm
    End Sub

    ''' <summary>
    ''' Counts TryFirstHit calls that threw. It is never reset, so it adds up over the life of the
    ''' instance.
    ''' </summary>
    Public ReadOnly Property RayFailures As Integer


    ''' <summary>
    ''' Checks run in this order: null gives Unknown and a hole on a fastener gives Free. After
    ''' casting both rays, the hole is pass-through if both rays hit the same foreign occurrence or
    ''' any foreign hit lies inside the hole. Otherwise it is covered by the nearest foreign hit
    ''' within the cover distance beyond the hole end. Failing that, it is Unknown if either ray
    ''' failed and Free if both succeeded.
    ''' </summary>
    Public Function Check(h As HoleInfo) As CoverageResult
        If h Is Nothing Then Return CoverageResult.Of(CoverageState.Unknown)
        If FastenerFilter.IsFastener(h.Occurrence) Then Return CoverageResult.Of(CoverageState.Free)

        Dim o = h.MidPoint
        ' Normalising the axis makes the dot products in TryFirstHit equal distances in
        ' millimetres.
        Dim d = h.AxisDir.Normalized()
        Dim halfLengthMm = 0.5 * h.LengthMm

        Dim hitFwd As RayHit = Nothing
        Dim hitBack As RayHit = Nothing
        Dim okFwd = TryFirstHit(o, d, h.OccurrenceKey, hitFwd)
        Dim okBack = TryFirstHit(o, d * -1.0, h.OccurrenceKey, hitBack)

        ' Unknown is returned early only when both rays fail; one good ray can still give
        ' pass-through or covered.
        If Not okFwd AndAlso Not okBack Then Return CoverageResult.Of(CoverageState.Unknown)

        ' A foreign occurrence reached first in both directions, with the same key, makes the hole
        ' pass-through into that part.
        If hitFwd IsNot Nothing AndAlso hitBack IsNot Nothing AndAlso
           Not hitFwd.Own AndAlso Not hitBack.Own AndAlso hitFwd.Key = hitBack.Key Then
            Return New CoverageResult With {.State = CoverageState.PassThrough, .OtherPart = hitFwd.Name}
        End If

        For Each rh As RayHit In New RayHit() {hitFwd, hitBack}
            ' Example: for a 10 mm hole, halfLengthMm = 5, so a foreign hit at T = 4.9 (below 4.95)
            ' counts as pass-through.
            If rh IsNot Nothing AndAlso Not rh.Own AndAlso rh.T < (halfLengthMm - InsideTolMm) Then
                Return New CoverageResult With {.State = CoverageState.PassThrough, .OtherPart = rh.Name}
            End If
        Next

        Dim cover As CoverageResult = Nothing
        For Each rh As RayHit In New RayHit() {hitFwd, hitBack}
            If rh Is Nothing OrElse rh.Own Then Continue For
            ' Example: for a 10 mm hole, halfLengthMm = 5. A hit at T = 6.2 gives a 1.2 mm gap,
            ' which counts as covered if _coverDistanceMm is 2. Hits between 4.95 and 5 would go
            ' negative, so they are clamped to 0.
            Dim dist = Math.Max(0.0, rh.T - halfLengthMm)
            ' When both directions qualify, the smaller gap wins.
            If dist <= _coverDistanceMm AndAlso (cover Is Nothing OrElse dist < cover.DistanceMm) Then
                cover = New CoverageResult With {
                    .State = CoverageState.Covered,
                    .OtherPart = rh.Name,
                    .OtherTopLevelKey = rh.TopLevel,
                    .DistanceMm = dist}
            End If
        Next
        If cover IsNot Nothing Then Return cover

        ' With no cover found, a failed ray means a cover on that side cannot be ruled out.
        If Not okFwd OrElse Not okBack Then Return CoverageResult.Of(CoverageState.Unknown)
        Return CoverageResult.Of(CoverageState.Free)
    End Function

    ''' <summary>
    ''' The origin is in millimetres and is divided by 10 for Inventor; hit points are multiplied by
    ''' 10 to come back to millimetres. The function returns True with hit = Nothing when nothing
    ''' relevant is hit, and False only when an exception occurs.
    ''' </summary>
    Private Function TryFirstHit(origin As Vector3, dir As Vector3, ownKey As String, ByRef hit As RayHit) As Boolean
        hit = Nothing
        Try
            Dim startPoint = _tg.CreatePoint(origin.X / 10.0, origin.Y / 10.0, origin.Z / 10.0)
            Dim UVec = _tg.CreateUnitVector(dir.X, dir.Y, dir.Z)
            Dim itemsObjType As Inventor.ObjectsEnumerator = Nothing, intersPnts As Inventor.ObjectsEnumerator = Nothing
            _def.FindUsingRay(startPoint, UVec, RayRadiusCm, itemsObjType, intersPnts, False)
            ' No returned enumerators is treated as a successful ray that hit nothing.
            If itemsObjType Is Nothing OrElse intersPnts Is Nothing Then Return True

            Dim candidates As New List(Of RayHit)()
            ' Taking the smaller count keeps the items and the points paired by index.
            Dim n = Math.Min(itemsObjType.Count, intersPnts.Count)
            For i = 1 To n
                Dim itm As Object = itemsObjType(i)
                ' Only face hits are kept.
                If Not TypeOf itm Is Inventor.Face Then Continue For
                Dim hitPoint = TryCast(intersPnts(i), Inventor.Point)
                If hitPoint Is Nothing Then Continue For
                Dim P As Vector3 = New Vector3(hitPoint.X * 10.0, hitPoint.Y * 10.0, hitPoint.Z * 10.0)
                Dim t = (P - origin).Dot(dir)
                ' Points more than 0.05 mm behind the origin are dropped and left to the opposite
                ' ray.
                If t < -InsideTolMm Then Continue For
                Dim Occ = TryCast(Com.LateGet(itm, "ContainingOccurrence"), Inventor.ComponentOccurrence)
                ' Faces with no containing occurrence are skipped.
                If Occ Is Nothing Then Continue For
                candidates.Add(New RayHit() With {.T = t, .Occ = Occ})
            Next

            ' Hits are sorted by distance, and the first non-fastener one is returned, so
            ' fasteners are looked through. A face of the hole's own occurrence can still be
            ' returned here; Check then treats that direction as having no foreign hit.
            For Each c In candidates.OrderBy(Function(x) x.T)
                If FastenerFilter.IsFastener(c.Occ) Then Continue For
                c.Key = OccurrenceUtil.Path(c.Occ)
                c.Own = (c.Key = ownKey)
                c.Name = OccurrenceUtil.SafeName(c.Occ)
                c.TopLevel = OccurrenceUtil.TopLevelName(c.Occ)
                hit = c
                Return True
            Next
            Return True
        Catch
            ' Any exception counts as a ray failure, and the ray is reported as not checked.
            _RayFailures += 1
            Return False
        End Try
    End Function
End Class
