' Rebuilds hole-like cylindrical geometry and slots in a single-solid Inventor part as native
' features. Run is the entry point, and a shared interlocked flag keeps it to one run at a time.
' It calls Prepare to check the options and the document, shows a spinner for interactive runs,
' then calls Convert. Convert scans the faces and reads, maps, merges and groups the holes. It
' rebuilds to-face groups together with their target groups, then the remaining groups, then slots
' found again on the rebuilt body. Run's Finally block restores silent mode, the status bar, the
' view and the spinner, then releases the flag.
Imports Inventor
Imports System.Threading

Partial Public Class RoboNativeEngine

    ''' <summary>
    ''' Written into the START log line of each run.
    ''' </summary>
    Public Version As String = "0.7.0"
    ''' <summary>
    ''' HasNativeHole counts a face whose creating feature carries an attribute set under this name
    ''' as already native, so the scan leaves it alone.
    ''' </summary>
    Private Const TagName As String = "TELDENEX_ROBONATIVE"
    Private Const LogFile As String = "ROBONATIVE_log.txt"
    ''' <summary>
    ''' Shared across all instances, so only one run can proceed per process at a time: 0 means
    ''' idle, 1 means running. Run claims it with CompareExchange and releases it in its Finally
    ''' block.
    ''' </summary>
    Private Shared _running As Integer
    Private ReadOnly _app As Inventor.Application
    ''' <summary>
    ''' Replaced with a fresh 32-hex-digit GUID (format "N") at the start of each run.
    ''' </summary>
    Private _runId As String
    ''' <summary>
    ''' Set by Prepare for each run; falls back to default options when the caller passes Nothing.
    ''' </summary>
    Private _opt As RoboNativeOptions
    ''' <summary>
    ''' Geometry tolerance in centimetres, the internal length unit of the Inventor API. For
    ''' example, 0.05 mm becomes 0.005 cm; Convert uses it when comparing slot diameters.
    ''' </summary>
    Private _tol As Double
    ''' <summary>
    ''' 3 mm expressed in centimetres.
    ''' </summary>
    Private Const BlindThreadRunoutCm As Double = 0.3

    Public Sub New(app As Inventor.Application)
        _app = app
    End Sub


    ''' <summary>
    ''' Never throws for a failed conversion: problems are collected in the result and its Status.
    ''' Status becomes ERROR when Prepare or Convert throws, and counts gathered before the throw
    ''' are kept.
    ''' </summary>
    Public Function Run(doc As PartDocument,
                        Optional options As RoboNativeOptions = Nothing,
                        Optional automatic As Boolean = False,
                        Optional resetLog As Boolean = True) As RoboNativeResult

        Dim result = New RoboNativeResult()
        ' Claims the flag only if it is 0. A second caller returns here, before the Try block, so
        ' its Finally cannot clear the flag the running call holds.
        If Interlocked.CompareExchange(_running, 1, 0) <> 0 Then
            result.Errors.Add("ROBONATIVE jest juz uruchomiony.")
            Return result
        End If

        _runId = Guid.NewGuid().ToString("N")
        If resetLog Then RoboLog.ClearLogFile(LogFile, "ROBONATIVE", RoboLog.ENABLE_ROBONATIVE_LOG)
        ' Passed ByRef into Convert so that Finally can restore SilentOperation even when Convert
        ' throws after switching it on.
        Dim oldSilent = False
        Dim silentChanged = False

        Dim spinner As SpinnerManagerWithoutWPFWindow = Nothing
        Dim spinnerActive = False

        Try

            ' Runs before the spinner starts, so bad options or a missing or locked document fail
            ' without showing it.
            Prepare(doc, options, automatic)

            If Not automatic Then
                spinner = New SpinnerManagerWithoutWPFWindow()
                spinner.StartForInventor(_app, "ROBONATIVE: rozpoznawanie i przebudowa otworów...")
                spinnerActive = True
            End If

            Convert(doc, result, oldSilent, silentChanged)
        Catch ex As Exception
            result.Status = "ERROR"
            result.Errors.Add(ex.Message)
            Log($"RUN ERROR | {ex.ToString()}")
        Finally
            ' Restores silent mode only if Convert actually saved the old value and switched it
            ' on.
            If silentChanged Then
                Try
                    _app.SilentOperation = oldSilent
                Catch ex As Exception
                    Log($"RESTORE SILENT ERROR | {ex.ToString()}")
                End Try
            End If
            ' The summary is logged and shown even after an error. A failure to set the status bar
            ' is deliberately ignored.
            Log($"END | {result.Summary()}")
            Try
                _app.StatusBarText = result.Summary()
            Catch
            End Try

            If Not automatic Then
                Try
                    _app.ActiveView.Fit(True)
                Catch ex As Exception
                    Log($"FIT ERROR | {ex.ToString()}")
                End Try
            End If

            If spinnerActive AndAlso (spinner IsNot Nothing) Then
                Try
                    ' Green for SUCCESS or NO_CHANGE, amber for PARTIAL, red for anything else,
                    ' including ERROR.
                    Select Case result.Status
                        Case "SUCCESS", "NO_CHANGE"
                            spinner.StopForInventor(Windows.Media.Color.FromRgb(0, 180, 0), "ROBONATIVE zakończony.")
                        Case "PARTIAL"
                            spinner.StopForInventor(Windows.Media.Color.FromRgb(220, 150, 0), result.Summary())
                        Case Else
                            spinner.StopForInventor(Windows.Media.Color.FromRgb(200, 0, 0), result.Summary())
                    End Select
                Catch ex As Exception
                    Log($"SPINNER STOP ERROR | {ex.ToString()}")
                End Try
            End If

            ' Released last, so a new run cannot start while this one's cleanup still uses _app.
            Interlocked.Exchange(_running, 0)
        End Try

        Return result
    End Function

    ''' <summary>The options and the document checked, before the spinner starts.</summary>
    Private Sub Prepare(doc As PartDocument, options As RoboNativeOptions, automatic As Boolean)
        _opt = If(options, New RoboNativeOptions())
        ValidateOptions()
        ' For example, GeometryToleranceMm 0.1 gives _tol 0.01 cm.
        _tol = _opt.GeometryToleranceMm / 10.0

        Log($"START | version={Version} | automatic={automatic.ToString()}")

        ' Checked after the START line is written, so a Nothing document still leaves START, then
        ' RUN ERROR, in the log.
        If doc Is Nothing Then
            Throw New InvalidOperationException("Wymagany dokument IPT.")
        End If
        Log($"DOCUMENT | {doc.FullFileName} | display={doc.DisplayName}")
        If Not doc.IsModifiable Then
            Throw New InvalidOperationException("IPT nie jest edytowalny.")
        End If
    End Sub

    ''' <summary>What the run does beside its spinner: holes read, grouped and rebuilt, slots, status and mark.</summary>
    Private Sub Convert(doc As PartDocument, result As RoboNativeResult, ByRef oldSilent As Boolean, ByRef silentChanged As Boolean)
        ' Logs the current transaction for diagnostics only; a failure to read it is logged and
        ' the run carries on.
        Try
            Dim currentTransaction = _app.TransactionManager.CurrentTransaction
            If currentTransaction Is Nothing Then
                Log("TRANSACTION CONTEXT | current=None")
            Else
                Log($"TRANSACTION CONTEXT | name={currentTransaction.DisplayName} | id={currentTransaction.Id.ToString()} | state={currentTransaction.State.ToString()}")
            End If
        Catch ex As Exception
            Log($"TRANSACTION CONTEXT READ ERROR | {ex.ToString()}")
        End Try

        ' Throws unless the part has exactly one solid body, which ends the run as ERROR.
        Dim body = GetBody(doc)
        Log($"OPTIONS | matchMm={F(_opt.MatchToleranceMm)} | geometryMm={F(_opt.GeometryToleranceMm)} | preparation=DELETE_FACE_HEAL | threadDeltaMm={F(_opt.MaxThreadDiameterChangeMm)} | shapeErrorMm3={F(_opt.MaxShapeErrorMm3)}")

        Dim resolver As HoleMapResolver = Nothing
        ' The embedded CSV is needed only for thread or fit recognition. If it is needed and
        ' absent, the whole run fails before any change is made.
        Dim usesHoleMappingResource = _opt.RecognizeThreads OrElse _opt.ApplyFitTolerances
        If usesHoleMappingResource Then
            Dim resourceNames = GetType(HoleMapResolver).Assembly.GetManifestResourceNames()
            If Not resourceNames.Any(Function(s) s.EndsWith("hole_diameter_mapping.csv", StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("Brak zasobu hole_diameter_mapping.csv.")
            End If
            ' The match tolerance is converted from mm to cm to agree with the measured diameters.
            resolver = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv", _opt.MatchToleranceMm / 10.0)
            Log($"HOLE MAPPING | loaded=hole_diameter_mapping.csv | threads={_opt.RecognizeThreads.ToString()} | fits={_opt.ApplyFitTolerances.ToString()} | exactOnly=True")
        End If

        Dim holes = New List(Of Hole)()
        ' Slots are probed on the untouched body first. Profile faces of slots with a positive
        ' KeyLargeDiameter are recorded so the hole scan skips them.
        Dim slots = ProbeSlots(body, False)
        Dim slotProfileKeys = New HashSet(Of Integer)()
        For Each slot In slots
            If slot.KeyLargeDiameter <= 0.0 Then Continue For
            For Each profileFace In slot.ProfileFaces
                slotProfileKeys.Add(profileFace.TransientKey)
            Next
        Next

        For Each currentFace As Face In body.Faces
            If slotProfileKeys.Contains(currentFace.TransientKey) Then
                Log($"SCAN SKIP | reason=KEY_PROFILE | face={currentFace.TransientKey.ToString()}")
                Continue For
            End If
            If currentFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For
            Dim cyl = DirectCast(currentFace.Geometry, Cylinder)
            ' Radius in cm times 20 gives the diameter in mm; for example, radius 0.4 cm gives 8
            ' mm.
            Dim faceInfo = $"face={currentFace.TransientKey.ToString()} | Dmm={F(cyl.Radius * 20.0)} | axisPointCm={PointText(cyl.BasePoint)} | axis={F(cyl.AxisVector.X)},{F(cyl.AxisVector.Y)},{F(cyl.AxisVector.Z)} | edges={currentFace.Edges.Count.ToString()} | loops={currentFace.EdgeLoops.Count.ToString()}"
            If HasNativeHole(currentFace) Then
                Log($"SCAN SKIP NATIVE | {faceInfo}")
                Continue For
            End If
            Dim skip As String = ""
            Dim foundHole = ReadHole(currentFace, skip)
            ' When the reader expected two ring levels, the face is retried as a hole ending on
            ' another cylinder. If that also fails, both reasons are kept in the skip text.
            If foundHole Is Nothing AndAlso skip.StartsWith("EXPECTED_TWO_RING_LEVELS", StringComparison.Ordinal) Then
                Dim toSkip As String = ""
                foundHole = ReadHoleToForeignCylinder(currentFace, toSkip)
                If foundHole Is Nothing Then skip &= " | TO_FACE=" & toSkip
            End If
            If foundHole Is Nothing Then
                Log($"SCAN SKIP | {faceInfo} | {skip}")
                ' External cylinders and recess walls are normal non-holes, so only the other
                ' reasons count as skipped faces.
                If skip <> "EXTERNAL_CYLINDER" AndAlso skip <> "RECESS_WALL" Then result.SkippedFaces += 1
                Continue For
            End If
            If foundHole.ProfileFaces.Any(Function(f) HasNativeHole(f)) Then
                Log($"SCAN SKIP NATIVE PROFILE | {faceInfo}")
                Continue For
            End If
            Dim sourceProfileVoidMm3 As Double
            ' Rejects a hole whose profile region would remove material instead of describing
            ' empty space; the volume found is logged in mm3.
            If Not SourceProfileIsVoid(foundHole, body, sourceProfileVoidMm3) Then
                Log($"SCAN SKIP | {faceInfo} | SOURCE_PROFILE_CONTAINS_STOCK; mm3={F(sourceProfileVoidMm3)} | {Describe(foundHole)}")
                result.SkippedFaces += 1
                Continue For
            End If
            If resolver IsNot Nothing Then
                ' Only exact table matches are used. THREADED sets Thread and SPECIAL_KOLEK sets
                ' FitTolerance, each only when its option is on. An empty Spec throws here, before
                ' silent mode changes, and fails the whole run.
                Dim mapped = resolver.Resolve(foundHole.Diameter, False)
                If mapped IsNot Nothing AndAlso mapped.IsExact Then
                    If _opt.RecognizeThreads AndAlso String.Equals(mapped.HoleType, "THREADED", StringComparison.OrdinalIgnoreCase) Then
                        If String.IsNullOrWhiteSpace(mapped.Spec) Then Throw New InvalidOperationException("Pusta nazwa gwintu w mapowaniu CSV.")
                        foundHole.Thread = mapped.Spec.Trim()
                        Log($"THREAD MATCH | measuredMm={F(foundHole.Diameter * 10.0)} | tableMm={F(mapped.KeyDiameter * 10.0)} | thread={foundHole.Thread}")
                    End If
                    If _opt.ApplyFitTolerances AndAlso String.Equals(mapped.HoleType, "SPECIAL_KOLEK", StringComparison.OrdinalIgnoreCase) Then
                        If String.IsNullOrWhiteSpace(mapped.Spec) Then Throw New InvalidOperationException("Puste pasowanie w mapowaniu CSV.")
                        foundHole.FitTolerance = mapped.Spec.Trim().ToUpperInvariant()
                        Log($"FIT MATCH | measuredMm={F(foundHole.Diameter * 10.0)} | tableMm={F(mapped.KeyDiameter * 10.0)} | fit={foundHole.FitTolerance}")
                    End If
                End If
            End If
            ' A fragment that continues an already accepted hole adds its faces to that hole and
            ' is not added itself, so Detected counts the merged hole once.
            Dim existingHole = holes.FirstOrDefault(Function(h) CanMergeHoleFragment(h, foundHole))
            If existingHole IsNot Nothing Then
                MergeHoleFaces(existingHole, foundHole)
                Log($"SCAN MERGE FRAGMENT | {faceInfo}")
                Continue For
            End If
            holes.Add(foundHole)
            Log($"SCAN ACCEPT | {faceInfo} | {Describe(foundHole)}")
        Next

        Dim groups = GroupHoles(holes)
        result.Detected = holes.Count
        result.Groups = groups.Count
        Log($"PLAN | holes={holes.Count.ToString()} | groups={groups.Count.ToString()}")

        ' silentChanged is set before the assignment, so Finally restores the saved value even if
        ' the assignment throws.
        oldSilent = _app.SilentOperation
        silentChanged = True
        _app.SilentOperation = True

        ' First pass: each group containing a to-face hole must consist only of to-face holes with
        ' one common target key. The mixed-content checks throw outside any Try and end the whole
        ' run as ERROR.
        For Each group In groups
            Dim hasForeignCylinderHole = False
            For Each candidate In group.Items
                If candidate.EndsOnForeignCylinder Then
                    hasForeignCylinderHole = True
                    Exit For
                End If
            Next
            If Not hasForeignCylinderHole OrElse group.Processed Then Continue For

            Dim endingHoles = New List(Of Hole)()
            For Each candidate In group.Items
                If candidate.EndsOnForeignCylinder Then endingHoles.Add(candidate)
            Next
            If endingHoles.Count <> group.Items.Count Then
                Throw New InvalidOperationException("TO_FACE_GROUP_MIXED_CONTENT")
            End If

            Dim targetFaceKey = endingHoles(0).ForeignCylinderKey
            For Each candidate In endingHoles
                If candidate.ForeignCylinderKey <> targetFaceKey Then
                    Throw New InvalidOperationException("TO_FACE_GROUP_MIXED_TARGETS")
                End If
            Next

            Dim targetGroup As HoleGroup = Nothing
            ' The target group is the first other group, not yet processed, with an item whose face
            ' key equals the target key. A target already taken by another to-face group (built or
            ' failed) is not built again, so this group then fails as not found.
            For Each candidateGroup In groups
                If ReferenceEquals(candidateGroup, group) OrElse candidateGroup.Processed Then Continue For
                Dim containsTargetFace = False
                For Each candidate In candidateGroup.Items
                    If candidate.Face.TransientKey = targetFaceKey Then
                        containsTargetFace = True
                        Exit For
                    End If
                Next
                If containsTargetFace Then
                    targetGroup = candidateGroup
                    Exit For
                End If
            Next

            ' Marked processed so the second pass does not try it again as an ordinary group.
            If targetGroup Is Nothing Then
                result.FailedGroups += 1
                result.Errors.Add($"{group.Id}: Nie znaleziono grupy cylindra docelowego.")
                Log($"LINK ERROR | endingGroup={group.Id} | targetFace={targetFaceKey.ToString()} | TARGET_GROUP_NOT_FOUND")
                group.Processed = True
                Continue For
            End If

            Log($"LINK START | targetGroup={targetGroup.Id} | endingGroup={group.Id} | targetCount={targetGroup.Items.Count.ToString()} | endingCount={endingHoles.Count.ToString()}")
            ' The target group and the ending group are built together. On success both count as
            ' converted; on success or failure both are marked processed.
            Try
                ExecuteLinkedCylinderComponent(doc, targetGroup, group)
                targetGroup.Processed = True
                group.Processed = True
                result.Converted += targetGroup.Items.Count
                result.Converted += group.Items.Count
                Log($"LINK COMMIT | targetGroup={targetGroup.Id} | endingGroup={group.Id}")
            Catch ex As Exception
                targetGroup.Processed = True
                group.Processed = True
                result.FailedGroups += 1
                result.Errors.Add($"{group.Id}: {ex.Message}")
                Log($"LINK ERROR | targetGroup={targetGroup.Id} | endingGroup={group.Id} | {ex.ToString()}")
            End Try
        Next

        ' Second pass: builds every group that the to-face pass left unprocessed.
        For Each group In groups
            If group.Processed Then Continue For

            Dim hasForeignCylinderHole = False
            For Each candidate In group.Items
                If candidate.EndsOnForeignCylinder Then
                    hasForeignCylinderHole = True
                    Exit For
                End If
            Next

            If hasForeignCylinderHole Then
                result.FailedGroups += 1
                result.Errors.Add($"{group.Id}: Otwór Do powierzchni nie ma cylindra docelowego.")
                Log($"GROUP SKIP | id={group.Id} | TO_FACE_TARGET_NOT_PLANNED")
                Continue For
            End If

            Log($"GROUP START | id={group.Id} | count={group.Items.Count.ToString()} | {Describe(group.Items(0))}")

            Try
                ' A failed group is recorded and the loop continues. An AggregateException is
                ' rethrown and ends the run as ERROR.
                ExecuteGroup(doc, group)
                result.Converted += group.Items.Count
                Log($"GROUP COMMIT | id={group.Id}")
            Catch ex As Exception
                result.FailedGroups += 1
                result.Errors.Add($"{group.Id}: {ex.Message}")
                Log($"GROUP ERROR | id={group.Id} | {ex.ToString()}")
                If TypeOf ex Is AggregateException Then Throw
            End Try
        Next

        ' Slots are probed again on the body as rebuilt. Each source slot must match exactly one
        ' of them by SameSlotLevel: zero or two matches count as a failed group.
        Dim reacquiredSlots = ProbeSlots(GetBody(doc), True)
        Dim reacquiredPlans As New List(Of SlotPlan)()
        For Each source In slots
            Dim candidates As New List(Of SlotPlan)()
            For Each candidate In reacquiredSlots
                If SameSlotLevel(source, candidate) Then candidates.Add(candidate)
            Next
            If candidates.Count <> 1 Then
                result.FailedGroups += 1
                Dim slotError = "SLOT_REACQUIRE_COUNT=" & candidates.Count.ToString()
                result.Errors.Add($"SLOT {source.Id}: {slotError}")
                Log($"SLOT REACQUIRE ERROR | id={source.Id} | Dmm={F(source.Diameter * 10.0)} | {slotError}")
                Continue For
            End If
            Dim reacquired = candidates(0)
            Dim duplicate = False
            ' Two source slots that reacquire the same level add that plan only once.
            For Each existing In reacquiredPlans
                If SameSlotLevel(existing, reacquired) Then duplicate = True : Exit For
            Next
            If Not duplicate Then
                reacquiredPlans.Add(reacquired)
                Log($"SLOT REACQUIRE OK | sourceId={source.Id} | Dmm={F(reacquired.Diameter * 10.0)} | spacingMm={F(reacquired.A.DistanceTo(reacquired.B) * 10.0)} | depthMm={F(reacquired.Depth * 10.0)}")
            End If
        Next

        ' At a shared location only the smallest-diameter plan is kept. For example, with 10 mm
        ' and 6 mm at one spot and _tol 0.005 cm, 0.6 < 1.0 - 0.005, so the 10 mm plan is dropped.
        Dim slotGroups As New List(Of SlotPlan)()
        For Each plan In reacquiredPlans
            Dim isLarger = False
            For Each candidate In reacquiredPlans
                If SameSlotLocation(plan, candidate) AndAlso candidate.Diameter < plan.Diameter - _tol Then
                    isLarger = True
                    Exit For
                End If
            Next
            If Not isLarger Then slotGroups.Add(plan)
        Next

        result.Detected += slotGroups.Count
        Dim nativeSlotExecutionGroups As New List(Of List(Of SlotExecution))()
        ' Each prepared slot joins the first bucket whose first execution SameSlotExecutionGroup
        ' accepts, or starts a new bucket. A slot that fails preparation counts as a failed group
        ' and is left out.
        For Each slotGroup In slotGroups
            Try
                Dim execution = PrepareNativeSlot(doc, slotGroup)
                Dim pendingGroup As List(Of SlotExecution) = Nothing
                For Each pending In nativeSlotExecutionGroups
                    If SameSlotExecutionGroup(pending(0), execution) Then
                        pendingGroup = pending
                        Exit For
                    End If
                Next
                If pendingGroup Is Nothing Then
                    pendingGroup = New List(Of SlotExecution)()
                    nativeSlotExecutionGroups.Add(pendingGroup)
                End If
                pendingGroup.Add(execution)
            Catch ex As Exception
                result.FailedGroups += 1
                result.Errors.Add($"SLOT PLAN {slotGroup.Id}: {ex.Message}")
                Log($"SLOT PLAN ERROR | id={slotGroup.Id} | {ex.ToString()}")
            End Try
        Next
        result.Groups += nativeSlotExecutionGroups.Count
        ' Each bucket is executed as one unit. An AggregateException is rethrown, as in the hole
        ' pass.
        For Each nativeSlotExecutionGroup In nativeSlotExecutionGroups
            Try
                ExecuteNativeSlotGroup(doc, nativeSlotExecutionGroup)
                result.Converted += nativeSlotExecutionGroup.Count
            Catch ex As Exception
                result.FailedGroups += 1
                result.Errors.Add($"SLOT GROUP {nativeSlotExecutionGroup(0).Seed.Id}: {ex.Message}")
                Log($"SLOT GROUP ERROR | count={nativeSlotExecutionGroup.Count.ToString()} | {ex.ToString()}")
                If TypeOf ex Is AggregateException Then Throw
            End Try
        Next

        ' Any failure gives PARTIAL even when something was converted; otherwise SUCCESS if
        ' anything was converted, else NO_CHANGE.
        result.Status = If(result.FailedGroups > 0, "PARTIAL", If(result.Converted > 0, "SUCCESS", "NO_CHANGE"))
        ' The document is marked only when at least one hole or slot was converted.
        If result.Converted > 0 Then WriteDocumentMark(doc, result)
    End Sub

    ''' <summary>
    ''' Each of the four tolerances must be a finite number above zero; zero, negatives, NaN and
    ''' infinity are all rejected.
    ''' </summary>
    Private Sub ValidateOptions()
        If {_opt.MatchToleranceMm, _opt.GeometryToleranceMm, _opt.MaxThreadDiameterChangeMm, _opt.MaxShapeErrorMm3}.
            Any(Function(v) Double.IsNaN(v) OrElse Double.IsInfinity(v) OrElse v <= 0.0) Then
            Throw New ArgumentException("Tolerancje musza byc dodatnimi liczbami.")
        End If
    End Sub

    Private Function GetBody(doc As PartDocument) As SurfaceBody
        Dim bodies = doc.ComponentDefinition.SurfaceBodies
        ' SurfaceBodies is indexed from 1 in the Inventor API; exactly one body, and a solid one,
        ' is accepted.
        If bodies.Count <> 1 OrElse Not bodies(1).IsSolid Then
            Throw New InvalidOperationException("Wersja 0.1 wymaga dokladnie jednej bryly stalej.")
        End If
        Return bodies(1)
    End Function

    ''' <summary>
    ''' A face counts as native if a hole or thread feature created it, if it carries thread info,
    ''' or if its creating feature has the TagName attribute set. The feature is checked for Nothing
    ''' before the attribute lookup, because faces need not have a creating feature.
    ''' </summary>
    Private Function HasNativeHole(checkedFace As Face) As Boolean
        Dim feature = checkedFace.CreatedByFeature
        If TypeOf feature Is HoleFeature OrElse TypeOf feature Is ThreadFeature Then Return True
        If checkedFace.ThreadInfos IsNot Nothing AndAlso checkedFace.ThreadInfos.Count > 0 Then Return True
        If feature IsNot Nothing AndAlso feature.AttributeSets.NameIsUsed(TagName) Then Return True
        Return False
    End Function

End Class
