' Builds an adaptivity diagnostic for one Inventor component occurrence. It first inspects the
' target part's own features, sketches and non-parametric base features for adaptive evidence,
' then walks every occurrence from the top level down to the target, reading the occurrence,
' definition and document-level adaptive flags. DebugVerifyTargetAndPathAdaptive is the entry
' point: it runs both scans, copies their private result objects into the public verdict, derives
' three decision flags and assembles a text report that can be shown in a message box. The
' tree-analysis object given to the constructor supplies the top assembly document, used as the
' base for path resolution, and the snapshot tree root searched for the target's file. Nearly
' every Inventor property read sits in its own Try, so a failing read leaves a default value
' instead of aborting the scan.
Option Explicit On
Imports Inventor
Imports System.IO
Imports System.Text

Public Class RoboHoleAdaptiveDiagnostics

    ''' <summary>
    ''' Read only through AssemblyDocument and TreeRoot, and every use is guarded with ?. or an
    ''' IsNot Nothing check; when this is Nothing the snapshot check reports False and path
    ''' resolution gets an empty source path, so the project-based resolve step is skipped.
    ''' </summary>
    Private ReadOnly _treeAnalysis As BudowanieDrzewaIJegoAnaliza

    Public Sub New(treeAnalysis As BudowanieDrzewaIJegoAnaliza)
        _treeAnalysis = treeAnalysis
    End Sub

    ''' <summary>
    ''' Public result handed back to callers. On failure Success is False and ErrorMessage holds the
    ''' reason; on success it merges the target scan and the path scan, plus three derived decisions
    ''' and the full ReportText. Fields that are never reached keep their False, zero or empty
    ''' defaults.
    ''' </summary>
    Public Class AdaptiveDiagnosticVerdict
        Public Property Success As Boolean = False
        Public Property ErrorMessage As String = ""

        Public Property TargetOccurrenceName As String = ""
        Public Property TargetPartPath As String = ""
        Public Property InSnapshotTree As Boolean = False
        Public Property LocalPathKey As String = ""

        Public Property TargetOccurrenceAdaptive As Boolean = False
        Public Property TargetPartDefinitionAdaptive As Boolean = False
        ''' <summary>
        ''' When Known is False the document-level setting could not be read (no part or assembly
        ''' document, or the read threw), and the paired value is then False; it should not be read
        ''' as a real "not used".
        ''' </summary>
        Public Property TargetDocModelingAdaptiveUsedKnown As Boolean = False
        Public Property TargetDocModelingAdaptiveUsed As Boolean = False

        Public Property AdaptivePartFeatureCount As Integer = 0
        Public Property AdaptiveSketchCount As Integer = 0
        Public Property NonParametricBaseFeatureCount As Integer = 0
        Public Property AdaptiveNpfCount As Integer = 0
        Public Property ActiveAssociativeNpfCount As Integer = 0

        ''' <summary>
        ''' True when there is at least one active associative NPF, one unsuppressed adaptive
        ''' feature or one adaptive sketch; an adaptive NPF count on its own does not set it.
        ''' </summary>
        Public Property HasRealAdaptiveEvidence As Boolean = False
        Public Property HasAnyAdaptiveFlagOnPath As Boolean = False
        Public Property HasAnyAdaptiveSubAssemblyFlag As Boolean = False
        Public Property HasAnyDocModelingAdaptiveUsedOnPath As Boolean = False
        Public Property HasAnyParentDocModelingAdaptiveUsedOnPath As Boolean = False

        ''' <summary>
        ''' Both of these are set to the inverse of HasRealAdaptiveEvidence, so the path flags never
        ''' influence them.
        ''' </summary>
        Public Property CanTreatTargetPartAdaptiveAsFake As Boolean = False
        Public Property CanClearTargetPartAdaptiveFlag As Boolean = False
        Public Property PathMayBlockAssociativeCopy As Boolean = False

        Public Property TargetDetails As New List(Of String)
        Public Property PathStepLines As New List(Of String)
        Public Property ReportText As String = ""
    End Class

    ''' <summary>
    ''' Internal result of the target-part scan; its fields are copied one to one into the verdict.
    ''' </summary>
    Private Class TargetAdaptiveScanResult
        Public Property TargetOccurrenceName As String = ""
        Public Property TargetPartPath As String = ""

        Public Property TargetOccurrenceAdaptive As Boolean = False
        Public Property TargetPartDefinitionAdaptive As Boolean = False
        Public Property TargetDocModelingAdaptiveUsedKnown As Boolean = False
        Public Property TargetDocModelingAdaptiveUsed As Boolean = False

        Public Property AdaptivePartFeatureCount As Integer = 0
        Public Property AdaptiveSketchCount As Integer = 0
        Public Property NonParametricBaseFeatureCount As Integer = 0
        Public Property ActiveAssociativeNpfCount As Integer = 0
        Public Property AdaptiveNpfCount As Integer = 0

        Public Property HasRealAdaptiveEvidence As Boolean = False
        Public Property Details As New List(Of String)
    End Class

    ''' <summary>
    ''' One entry per occurrence on the path. Level 0 is the topmost occurrence and the last level
    ''' is the target. Each Known flag separates "could not be read or does not apply" from a
    ''' genuine False, and the report prints n/a for unknown values.
    ''' </summary>
    Private Class PathAdaptiveStepInfo
        Public Property Level As Integer
        Public Property OccName As String = ""
        Public Property DocPath As String = ""

        Public Property IsAssemblyOccurrence As Boolean = False
        Public Property IsLeafPartOccurrence As Boolean = False

        Public Property OccAdaptiveKnown As Boolean = False
        Public Property OccAdaptive As Boolean = False

        Public Property DefAdaptiveKnown As Boolean = False
        Public Property DefAdaptive As Boolean = False

        Public Property DocModelingAdaptiveUsedKnown As Boolean = False
        Public Property DocModelingAdaptiveUsed As Boolean = False
    End Class

    ''' <summary>
    ''' Aggregated path flags. HasAnyAdaptiveFlagOnPath is also set whenever either the sub-assembly
    ''' flag or the document-level flag is set, so it is the broadest of the four.
    ''' </summary>
    Private Class PathAdaptiveScanResult
        Public Property LocalPathKey As String = ""
        Public Property Steps As New List(Of PathAdaptiveStepInfo)

        Public Property HasAnyAdaptiveFlagOnPath As Boolean = False
        Public Property HasAnyAdaptiveSubAssemblyFlag As Boolean = False
        Public Property HasAnyDocModelingAdaptiveUsedOnPath As Boolean = False
        Public Property HasAnyParentDocModelingAdaptiveUsedOnPath As Boolean = False
    End Class

    ''' <summary>
    ''' Exceptions raised inside the main Try are turned into a verdict with Success False and the
    ''' exception text in ErrorMessage and ReportText instead of propagating. Pass showMsg False to
    ''' get the verdict silently.
    ''' </summary>
    Public Function DebugVerifyTargetAndPathAdaptive(targetOcc As ComponentOccurrence,
                                                     Optional showMsg As Boolean = True) _
        As AdaptiveDiagnosticVerdict

        Dim v As New AdaptiveDiagnosticVerdict

        Try
            ' Early exit: every other verdict field keeps its default, and ReportText equals the
            ' error message.
            If targetOcc Is Nothing Then
                v.Success = False
                v.ErrorMessage = "DebugVerifyTargetAndPathAdaptive: targetOcc = Nothing"
                v.ReportText = v.ErrorMessage
                If showMsg Then MsgBox(v.ReportText, MsgBoxStyle.Exclamation, "ROBOHOLE - adaptivity diagnostyka")
                Return v
            End If

            Dim sb As New StringBuilder()

            ' The top assembly's file is passed as the base for project-based resolution of the
            ' occurrence's logical document name. ScanTargetPartAdaptiveEvidence resolves the same
            ' path again on its own.
            Dim targetPartPath As String = GetOccurrenceDocumentPathSafe(
                targetOcc,
                If(_treeAnalysis?.AssemblyDocument IsNot Nothing, _treeAnalysis.AssemblyDocument.FullFileName, ""))

            ' The snapshot-tree check only feeds InSnapshotTree and the report header; it does not
            ' affect any decision. An unresolved (empty) path always yields False.
            Dim targetInTree As Boolean = False
            Try
                If _treeAnalysis IsNot Nothing AndAlso _treeAnalysis.TreeRoot IsNot Nothing Then
                    targetInTree = TreeContainsFilePath(_treeAnalysis.TreeRoot, targetPartPath)
                End If
            Catch
                targetInTree = False
            End Try

            ' The two scans are independent of each other and both run before the verdict is
            ' filled.
            Dim targetScan As TargetAdaptiveScanResult = ScanTargetPartAdaptiveEvidence(targetOcc)
            Dim pathScan As PathAdaptiveScanResult = ScanAdaptiveFlagsOnPathToTop(targetOcc)

            v.Success = True
            v.TargetOccurrenceName = targetScan.TargetOccurrenceName
            v.TargetPartPath = targetScan.TargetPartPath
            v.InSnapshotTree = targetInTree
            v.LocalPathKey = pathScan.LocalPathKey

            v.TargetOccurrenceAdaptive = targetScan.TargetOccurrenceAdaptive
            v.TargetPartDefinitionAdaptive = targetScan.TargetPartDefinitionAdaptive
            v.TargetDocModelingAdaptiveUsedKnown = targetScan.TargetDocModelingAdaptiveUsedKnown
            v.TargetDocModelingAdaptiveUsed = targetScan.TargetDocModelingAdaptiveUsed

            v.AdaptivePartFeatureCount = targetScan.AdaptivePartFeatureCount
            v.AdaptiveSketchCount = targetScan.AdaptiveSketchCount
            v.NonParametricBaseFeatureCount = targetScan.NonParametricBaseFeatureCount
            v.AdaptiveNpfCount = targetScan.AdaptiveNpfCount
            v.ActiveAssociativeNpfCount = targetScan.ActiveAssociativeNpfCount
            v.HasRealAdaptiveEvidence = targetScan.HasRealAdaptiveEvidence

            v.HasAnyAdaptiveFlagOnPath = pathScan.HasAnyAdaptiveFlagOnPath
            v.HasAnyAdaptiveSubAssemblyFlag = pathScan.HasAnyAdaptiveSubAssemblyFlag
            v.HasAnyDocModelingAdaptiveUsedOnPath = pathScan.HasAnyDocModelingAdaptiveUsedOnPath
            v.HasAnyParentDocModelingAdaptiveUsedOnPath = pathScan.HasAnyParentDocModelingAdaptiveUsedOnPath

            ' Example: a target whose occurrence is flagged Adaptive=True but which has no
            ' unsuppressed adaptive feature, no adaptive sketch and no active associative NPF gets
            ' True for both flags.
            v.CanTreatTargetPartAdaptiveAsFake = Not targetScan.HasRealAdaptiveEvidence
            v.CanClearTargetPartAdaptiveFlag = Not targetScan.HasRealAdaptiveEvidence
            ' Because the path scan sets HasAnyAdaptiveFlagOnPath whenever either of the other two
            ' flags is set, this works out equal to that flag alone. It includes the target's own
            ' step, so an adaptive target occurrence by itself makes this True.
            v.PathMayBlockAssociativeCopy =
                (pathScan.HasAnyAdaptiveFlagOnPath OrElse pathScan.HasAnyAdaptiveSubAssemblyFlag) _
                OrElse pathScan.HasAnyParentDocModelingAdaptiveUsedOnPath

            If targetScan.Details IsNot Nothing Then
                v.TargetDetails.AddRange(targetScan.Details)
            End If

            ' Unknown values print as n/a, and only the file name of the document is shown.
            ' Example line: "L0: Sub:1 | occ.Adaptive=False | def.Adaptive=True |
            ' doc.ModelingAdaptiveUsedInAsm=n/a | asm=True | doc=Sub.iam".
            For Each st In pathScan.Steps
                v.PathStepLines.Add(
                    $"L{st.Level}: {st.OccName} | occ.Adaptive={If(st.OccAdaptiveKnown, st.OccAdaptive.ToString(), "n/a")} | def.Adaptive={If(st.DefAdaptiveKnown, st.DefAdaptive.ToString(), "n/a")} | doc.ModelingAdaptiveUsedInAsm={If(st.DocModelingAdaptiveUsedKnown, st.DocModelingAdaptiveUsed.ToString(), "n/a")} | asm={st.IsAssemblyOccurrence.ToString()} | doc={ShortPath(st.DocPath)}")
            Next

            sb.AppendLine("ROBOHOLE - DIAGNOSTYKA ADAPTIVITY")
            sb.AppendLine("====================================")
            sb.AppendLine("Target occurrence: " & targetScan.TargetOccurrenceName)
            sb.AppendLine("Target part path : " & targetScan.TargetPartPath)
            sb.AppendLine("W snapshot tree? : " & targetInTree.ToString())
            sb.AppendLine()

            sb.AppendLine("[KROK 3] TARGET PART (feature/sketch/NPF)")
            sb.AppendLine("Occurrence.Adaptive                  = " & targetScan.TargetOccurrenceAdaptive.ToString())
            sb.AppendLine("PartDefinition.Adaptive              = " & targetScan.TargetPartDefinitionAdaptive.ToString())
            sb.AppendLine("TargetDoc.ModelingAdaptiveUsedInAsm  = " & If(targetScan.TargetDocModelingAdaptiveUsedKnown, targetScan.TargetDocModelingAdaptiveUsed.ToString(), "n/a"))
            sb.AppendLine("Adaptive PartFeatures                = " & targetScan.AdaptivePartFeatureCount.ToString())
            sb.AppendLine("Adaptive PlanarSketches              = " & targetScan.AdaptiveSketchCount.ToString())
            sb.AppendLine("NPF count                            = " & targetScan.NonParametricBaseFeatureCount.ToString())
            sb.AppendLine("NPF adaptive count                   = " & targetScan.AdaptiveNpfCount.ToString())
            sb.AppendLine("NPF active+associative count         = " & targetScan.ActiveAssociativeNpfCount.ToString())
            sb.AppendLine("=> TARGET REAL ADAPTIVE EVIDENCE     = " & targetScan.HasRealAdaptiveEvidence.ToString())

            ' Details contain one line per counted adaptive feature or sketch, one line for every
            ' NPF in any state, and any scan error messages.
            If targetScan.Details IsNot Nothing AndAlso targetScan.Details.Count > 0 Then
                sb.AppendLine()
                sb.AppendLine("Szczegóły targetu:")
                For Each d In targetScan.Details
                    sb.AppendLine(" - " & d)
                Next
            End If

            sb.AppendLine()
            sb.AppendLine("[KROK 4] ŚCIEŻKA target -> TOP (occ/def/doc-modeling)")
            sb.AppendLine("LocalPathKey = " & pathScan.LocalPathKey)
            sb.AppendLine("HasAnyAdaptiveFlagOnPath                 = " & pathScan.HasAnyAdaptiveFlagOnPath.ToString())
            sb.AppendLine("HasAnyAdaptiveSubAssemblyFlag (Def)      = " & pathScan.HasAnyAdaptiveSubAssemblyFlag.ToString())
            sb.AppendLine("HasAnyDocModelingAdaptiveUsedOnPath      = " & pathScan.HasAnyDocModelingAdaptiveUsedOnPath.ToString())
            sb.AppendLine("HasAnyParentDocModelingAdaptiveUsedOnPath= " & pathScan.HasAnyParentDocModelingAdaptiveUsedOnPath.ToString())
            sb.AppendLine()

            For Each ln In v.PathStepLines
                sb.AppendLine(ln)
            Next

            sb.AppendLine()
            sb.AppendLine("Werdykt praktyczny (TEN ETAP):")

            ' The practical verdict depends only on the target evidence and on two of the path
            ' flags. An adaptive occurrence flag alone shows up in the step lines and in
            ' PathMayBlockAssociativeCopy, but produces no warning line here.
            If targetScan.HasRealAdaptiveEvidence Then
                sb.AppendLine("TRUE -> target part ma realne ślady adaptacyjności (nie kasuj flagi w ciemno).")
            Else
                sb.AppendLine("FALSE -> target part nie ma realnych śladów adaptacyjności (flaga partu wygląda na fake/historyczną).")
            End If

            If pathScan.HasAnyAdaptiveSubAssemblyFlag Then
                sb.AppendLine("UWAGA -> na ścieżce są flagi adaptive subzłożeń (Def.Adaptive), co może blokować poprawne associative copy.")
            End If

            If pathScan.HasAnyParentDocModelingAdaptiveUsedOnPath Then
                sb.AppendLine("UWAGA -> na parentach do TOP wykryto Document.ModelingSettings.AdaptivelyUsedInAssembly=True (mocny sygnał ryzyka dla associative copy).")
            End If

            sb.AppendLine()
            sb.AppendLine("[AUTO-DECYZJE]")
            sb.AppendLine("CanTreatTargetPartAdaptiveAsFake   = " & v.CanTreatTargetPartAdaptiveAsFake.ToString())
            sb.AppendLine("CanClearTargetPartAdaptiveFlag     = " & v.CanClearTargetPartAdaptiveFlag.ToString())
            sb.AppendLine("PathMayBlockAssociativeCopy        = " & v.PathMayBlockAssociativeCopy.ToString())

            ' ReportText is set before any message box is shown, so callers that pass showMsg
            ' False still receive the full report.
            v.ReportText = sb.ToString()

            If showMsg Then
                MsgBox(v.ReportText, MsgBoxStyle.Information, "ROBOHOLE - adaptivity diagnostyka")
            End If

            Return v

        Catch ex As Exception
            ' Success may already be True at this point, and fields copied before the failure keep
            ' their values; Success is reset to False so callers should not trust the rest.
            v.Success = False
            v.ErrorMessage = ex.ToString()
            v.ReportText = "Błąd diagnostyki adaptivity:" & vbCrLf & ex.ToString()

            If showMsg Then
                MsgBox(v.ReportText, MsgBoxStyle.Exclamation, "ROBOHOLE - adaptivity diagnostyka")
            End If

            Return v
        End Try
    End Function

    ' =========================================================
    ' KROK 3 - TARGET: part / feature / sketch / NPF
    ' =========================================================
    Private Function ScanTargetPartAdaptiveEvidence(targetOcc As ComponentOccurrence) As TargetAdaptiveScanResult
        ' Counts three kinds of evidence in the target part definition and records a detail line
        ' for each hit. A property read that fails counts as not adaptive or not suppressed. For a
        ' non-part definition it returns early, with only the name, path and occurrence flag
        ' filled in.
        Dim r As New TargetAdaptiveScanResult()

        Try
            ' Left empty if the name cannot be read.
            r.TargetOccurrenceName = targetOcc.Name
        Catch
        End Try

        r.TargetPartPath = GetOccurrenceDocumentPathSafe(
            targetOcc,
            If(_treeAnalysis?.AssemblyDocument IsNot Nothing, _treeAnalysis.AssemblyDocument.FullFileName, ""))

        Try
            r.TargetOccurrenceAdaptive = targetOcc.Adaptive
        Catch
            r.TargetOccurrenceAdaptive = False
        End Try

        Dim targetPartDef As PartComponentDefinition = Nothing
        Try
            ' TryCast gives Nothing for an assembly or any other definition type, which triggers
            ' the early return below.
            targetPartDef = TryCast(targetOcc.Definition, PartComponentDefinition)
        Catch
            targetPartDef = Nothing
        End Try

        If targetPartDef Is Nothing Then
            r.Details.Add("Target occurrence nie jest PartComponentDefinition.")
            r.HasRealAdaptiveEvidence = False
            Return r
        End If

        Try
            ' Read late-bound through CObj. If the lookup or conversion fails the flag is recorded
            ' as False, with no separate Known marker, unlike the path scan.
            r.TargetPartDefinitionAdaptive = CBool(CObj(targetPartDef).Adaptive)
        Catch
            r.TargetPartDefinitionAdaptive = False
        End Try

        Try
            Dim doc As Document = Nothing
            Try
                ' A Nothing document is passed on to the helper, which then reports known=False.
                doc = CType(targetPartDef.Document, Document)
            Catch
                doc = Nothing
            End Try

            Dim known As Boolean = False
            Dim usedAdaptive As Boolean = False
            TryGetDocumentModelingAdaptiveUsedInAssembly(doc, known, usedAdaptive)

            r.TargetDocModelingAdaptiveUsedKnown = known
            r.TargetDocModelingAdaptiveUsed = usedAdaptive
        Catch
            r.TargetDocModelingAdaptiveUsedKnown = False
            r.TargetDocModelingAdaptiveUsed = False
        End Try

        ' ---------------- PartFeatures
        Try
            ' Items that are not PartFeature are skipped. Suppressed adaptive features neither
            ' count nor appear in the details.
            For Each obj As Object In targetPartDef.Features
                Dim f As PartFeature = TryCast(obj, PartFeature)
                If f Is Nothing Then Continue For

                Dim supp As Boolean = False
                Try
                    supp = f.Suppressed
                Catch
                End Try

                Dim adapt As Boolean = False
                Try
                    adapt = f.Adaptive
                Catch
                End Try

                If Not supp AndAlso adapt Then
                    r.AdaptivePartFeatureCount += 1

                    ' "?" remains when the health status cannot be read.
                    Dim health As String = "?"
                    Try
                        health = f.HealthStatus.ToString()
                    Catch
                    End Try

                    Dim featName As String = ""
                    Try
                        featName = f.Name
                    Catch
                        featName = "<brak nazwy>"
                    End Try

                    r.Details.Add("PartFeature adaptive: " & featName & " | Health=" & health)
                End If
            Next
        Catch ex As Exception
            ' An exception from the enumeration stops only this section; counts gathered so far
            ' are kept, and the sketch and NPF scans still run.
            r.Details.Add("Błąd skanowania PartFeatures: " & ex.Message)
        End Try

        ' ---------------- Sketches
        Try
            ' Unlike features, suppression is not checked here, so every sketch that reports
            ' Adaptive counts.
            For Each sk As PlanarSketch In targetPartDef.Sketches
                If sk Is Nothing Then Continue For

                Dim adapt As Boolean = False
                Try
                    adapt = sk.Adaptive
                Catch
                End Try

                If adapt Then
                    r.AdaptiveSketchCount += 1

                    Dim health As String = "?"
                    Try
                        health = sk.HealthStatus.ToString()
                    Catch
                    End Try

                    Dim name As String = ""
                    Try
                        name = sk.Name
                    Catch
                        name = "<brak nazwy>"
                    End Try

                    r.Details.Add("PlanarSketch adaptive: " & name & " | Health=" & health)
                End If
            Next
        Catch ex As Exception
            r.Details.Add("Błąd skanowania PlanarSketches: " & ex.Message)
        End Try

        ' ---------------- NonParametricBaseFeatures
        Try
            Dim npfCol As NonParametricBaseFeatures =
                targetPartDef.Features.NonParametricBaseFeatures

            If npfCol IsNot Nothing Then
                For Each npf As NonParametricBaseFeature In npfCol
                    If npf Is Nothing Then Continue For

                    ' Every non-null NPF is counted and gets a detail line, whatever its state.
                    r.NonParametricBaseFeatureCount += 1

                    Dim supp As Boolean = False
                    Dim adapt As Boolean = False
                    Dim assoc As Boolean = False
                    Dim health As String = "?"

                    Try
                        supp = npf.Suppressed
                    Catch
                    End Try

                    Try
                        adapt = npf.Adaptive
                    Catch
                    End Try

                    Try
                        assoc = npf.IsAssociative
                    Catch
                    End Try

                    Try
                        health = npf.HealthStatus.ToString()
                    Catch
                    End Try

                    ' Adaptive NPFs are counted regardless of suppression but do not feed the
                    ' evidence rule; associative ones count only when unsuppressed.
                    If adapt Then
                        r.AdaptiveNpfCount += 1
                    End If

                    If Not supp AndAlso assoc Then
                        r.ActiveAssociativeNpfCount += 1
                    End If

                    Dim nm As String = ""
                    Try
                        nm = npf.Name
                    Catch
                        nm = "<brak nazwy>"
                    End Try

                    r.Details.Add("NPF: " & nm & " | Supp=" & supp.ToString() &
                                  " | Adaptive=" & adapt.ToString() &
                                  " | IsAssociative=" & assoc.ToString() &
                                  " | Health=" & health)
                Next
            End If
        Catch ex As Exception
            r.Details.Add("Błąd skanowania NonParametricBaseFeatures: " & ex.Message)
        End Try

        ' Example: two NPFs, one adaptive but not associative and one associative but suppressed,
        ' give AdaptiveNpfCount=1 and ActiveAssociativeNpfCount=0. With no adaptive features or
        ' sketches, the evidence is False.
        r.HasRealAdaptiveEvidence =
            (r.ActiveAssociativeNpfCount > 0) OrElse
            (r.AdaptivePartFeatureCount > 0) OrElse
            (r.AdaptiveSketchCount > 0)

        Return r
    End Function

    ' =========================================================
    ' KROK 4 - PATH: target -> TOP
    '  1) occ.Adaptive
    '  2) assembly.Definition.Adaptive
    '  3) document.ModelingSettings.AdaptivelyUsedInAssembly
    ' =========================================================
    Private Function ScanAdaptiveFlagsOnPathToTop(targetOcc As ComponentOccurrence) As PathAdaptiveScanResult
        ' For each occurrence from the top down to the target, this records the occurrence flag,
        ' the definition flag and the document-level setting, then folds them into the aggregate
        ' flags. A Nothing target gives an empty key and no steps.
        Dim r As New PathAdaptiveScanResult()
        Dim pathSegs As List(Of ComponentOccurrence) = GetOccurrencePathSegmentsSafe(targetOcc)
        r.LocalPathKey = BuildLocalPathKeyFromOccurrences(pathSegs)

        For i As Integer = 0 To pathSegs.Count - 1
            Dim occ As ComponentOccurrence = pathSegs(i)
            If occ Is Nothing Then Continue For

            ' Level is the list index: 0 is the topmost occurrence and Count-1 is the target
            ' itself.
            Dim st As New PathAdaptiveStepInfo With {
                .Level = i
            }

            Try
                st.OccName = occ.Name
            Catch
                st.OccName = "<unknown occ>"
            End Try

            st.DocPath = GetOccurrenceDocumentPathSafe(
                occ,
                If(_treeAnalysis?.AssemblyDocument IsNot Nothing, _treeAnalysis.AssemblyDocument.FullFileName, ""))

            Try
                st.OccAdaptive = occ.Adaptive
                ' Known is set only after the read succeeds, so a throwing read leaves it False.
                st.OccAdaptiveKnown = True
            Catch
                st.OccAdaptiveKnown = False
            End Try

            Dim asmDef As AssemblyComponentDefinition = Nothing
            Dim partDef As PartComponentDefinition = Nothing

            Try
                ' The two TryCasts are exclusive. For any other definition type both stay Nothing,
                ' which leaves DefAdaptiveKnown False.
                asmDef = TryCast(occ.Definition, AssemblyComponentDefinition)
            Catch
                asmDef = Nothing
            End Try

            Try
                partDef = TryCast(occ.Definition, PartComponentDefinition)
            Catch
                partDef = Nothing
            End Try

            st.IsAssemblyOccurrence = (asmDef IsNot Nothing)
            ' Recorded for information only; the aggregation below does not use it.
            st.IsLeafPartOccurrence = (partDef IsNot Nothing) AndAlso (i = pathSegs.Count - 1)

            If asmDef IsNot Nothing Then
                Try
                    st.DefAdaptive = CBool(CObj(asmDef).Adaptive)
                    st.DefAdaptiveKnown = True
                Catch
                    st.DefAdaptiveKnown = False
                End Try
            ElseIf partDef IsNot Nothing Then
                ' Dla partu definition.Adaptive bywa sygnałem roboczym, ale nie używamy go jako twardego sygnału.
                Try
                    st.DefAdaptive = CBool(CObj(partDef).Adaptive)
                    st.DefAdaptiveKnown = True
                Catch
                    st.DefAdaptiveKnown = False
                End Try
            End If

            Try
                Dim doc As Document = Nothing
                Try
                    ' The helper only yields a known value for part and assembly documents.
                    doc = CType(occ.Definition.Document, Document)
                Catch
                    doc = Nothing
                End Try

                Dim known As Boolean = False
                Dim usedAdaptive As Boolean = False
                TryGetDocumentModelingAdaptiveUsedInAssembly(doc, known, usedAdaptive)

                st.DocModelingAdaptiveUsedKnown = known
                st.DocModelingAdaptiveUsed = usedAdaptive
            Catch
                st.DocModelingAdaptiveUsedKnown = False
                st.DocModelingAdaptiveUsed = False
            End Try

            ' The occurrence flag counts at every level, including the target step.
            If st.OccAdaptiveKnown AndAlso st.OccAdaptive Then
                r.HasAnyAdaptiveFlagOnPath = True
            End If

            ' The definition flag counts only on assembly steps, so a part definition's flag is
            ' shown in the report but never aggregated.
            If st.IsAssemblyOccurrence AndAlso st.DefAdaptiveKnown AndAlso st.DefAdaptive Then
                r.HasAnyAdaptiveFlagOnPath = True
                r.HasAnyAdaptiveSubAssemblyFlag = True
            End If

            If st.DocModelingAdaptiveUsedKnown AndAlso st.DocModelingAdaptiveUsed Then
                r.HasAnyAdaptiveFlagOnPath = True
                r.HasAnyDocModelingAdaptiveUsedOnPath = True

                ' Example: for the path Top-level Sub:1 then Part:1 (indices 0 and 1), the setting
                ' True on Sub:1 sets the parent flag, while True on Part:1 (the last index) sets
                ' only HasAnyDocModelingAdaptiveUsedOnPath.
                If i < (pathSegs.Count - 1) Then
                    r.HasAnyParentDocModelingAdaptiveUsedOnPath = True
                End If
            End If

            r.Steps.Add(st)
        Next

        Return r
    End Function

    ''' <summary>
    ''' Returns the occurrences from the top level down to occ, inclusive. It first tries
    ''' OccurrencePath and keeps only items that cast to ComponentOccurrence; if that gives nothing,
    ''' it falls back to climbing the ParentOccurrence chain.
    ''' </summary>
    Private Function GetOccurrencePathSegmentsSafe(occ As ComponentOccurrence) As List(Of ComponentOccurrence)
        Dim result As New List(Of ComponentOccurrence)()
        If occ Is Nothing Then Return result

        Try
            ' Held as Object so Count and Item are resolved late-bound at run time; Item is
            ' indexed from 1.
            Dim occPath As Object = occ.OccurrencePath
            If occPath IsNot Nothing Then
                Dim count As Integer = 0
                Try
                    count = CInt(occPath.Count)
                Catch
                    count = 0
                End Try
                If count > 0 Then
                    For i As Integer = 1 To count
                        Dim itemObj As Object = Nothing
                        Try
                            itemObj = occPath.Item(i)
                        Catch
                            itemObj = Nothing
                        End Try
                        Dim nodeOcc As ComponentOccurrence = TryCast(itemObj, ComponentOccurrence)
                        If nodeOcc IsNot Nothing Then
                            result.Add(nodeOcc)
                        End If
                    Next
                    ' Returns only a non-empty list; otherwise control falls through to the
                    ' parent-chain fallback.
                    If result.Count > 0 Then Return result
                End If
            End If
        Catch
        End Try

        Try
            ' The stack reverses the target-upward walk into top-first order. Example: Part:1
            ' inside Sub:1 pushes Part:1 then Sub:1 and pops Sub:1, Part:1. The walk ends when
            ' ParentOccurrence is Nothing or its read throws.
            Dim revStack As New Stack(Of ComponentOccurrence)()
            Dim cur As ComponentOccurrence = occ
            Do While cur IsNot Nothing
                revStack.Push(cur)
                Dim parentOcc As ComponentOccurrence = Nothing
                Try
                    parentOcc = cur.ParentOccurrence
                Catch
                    parentOcc = Nothing
                End Try
                cur = parentOcc
            Loop
            Do While revStack.Count > 0
                result.Add(revStack.Pop())
            Loop
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Joins occurrence names with "/", for example "Sub:1/Part:1". Nothing entries are skipped,
    ''' unreadable names become "&lt;unknown&gt;", and an empty or Nothing list gives "".
    ''' </summary>
    Private Function BuildLocalPathKeyFromOccurrences(pathSegs As List(Of ComponentOccurrence)) As String
        If pathSegs Is Nothing OrElse pathSegs.Count = 0 Then Return ""
        Dim parts As New List(Of String)()
        For Each occ In pathSegs
            If occ Is Nothing Then Continue For
            Try
                parts.Add(occ.Name)
            Catch
                parts.Add("<unknown>")
            End Try
        Next
        Return String.Join("/", parts)
    End Function

    ''' <summary>
    ''' Tries, in order: the referenced file descriptor's FullFileName if it is rooted and exists on
    ''' disk; the descriptor's FullDocumentName under the same checks; resolving that logical name
    ''' through the application's design project manager against sourceDocFullPath; and finally the
    ''' definition document's FullFileName. Returns "" when every step fails.
    ''' </summary>
    Private Function GetOccurrenceDocumentPathSafe(occ As ComponentOccurrence, sourceDocFullPath As String) As String
        If occ Is Nothing Then Return ""

        Try
            Dim docDesc As Inventor.DocumentDescriptor = occ.ReferencedDocumentDescriptor
            If docDesc IsNot Nothing Then
                Try
                    Dim fileDesc As Inventor.FileDescriptor = docDesc.ReferencedFileDescriptor
                    If fileDesc IsNot Nothing Then
                        Dim p0 As String = fileDesc.FullFileName
                        If Not String.IsNullOrWhiteSpace(p0) AndAlso
                           System.IO.Path.IsPathRooted(p0) AndAlso
                           System.IO.File.Exists(p0) Then
                            Return p0
                        End If
                    End If
                Catch
                End Try

                Dim logical As String = ""
                Try
                    logical = docDesc.FullDocumentName
                Catch
                    logical = ""
                End Try

                If Not String.IsNullOrWhiteSpace(logical) Then
                    If System.IO.Path.IsPathRooted(logical) AndAlso
                       (logical.IndexOfAny(System.IO.Path.GetInvalidPathChars()) < 0) AndAlso
                       System.IO.File.Exists(logical) Then
                        Return logical
                    End If

                    Try
                        If Not String.IsNullOrWhiteSpace(sourceDocFullPath) AndAlso System.IO.File.Exists(sourceDocFullPath) Then
                            ' The Application object is taken late-bound from the top assembly
                            ' document. Without that document, or when sourceDocFullPath does not
                            ' exist on disk, this resolution step is skipped.
                            Dim app As Object = If(_treeAnalysis?.AssemblyDocument IsNot Nothing, CObj(_treeAnalysis.AssemblyDocument).Application, Nothing)
                            If app IsNot Nothing Then
                                ' ResolveFile is called late-bound, and its result is accepted
                                ' only if it converts to a rooted path of an existing file.
                                Dim resolved As Object = app.DesignProjectManager.ResolveFile(sourceDocFullPath, logical)
                                If Not String.IsNullOrWhiteSpace(CStr(resolved)) AndAlso
                                   System.IO.Path.IsPathRooted(CStr(resolved)) AndAlso
                                   System.IO.File.Exists(CStr(resolved)) Then
                                    Return CStr(resolved)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                End If
            End If
        Catch
        End Try

        Try
            ' Last fallback: unlike the earlier steps, this path is not checked for rootedness or
            ' existence on disk.
            Dim d As Document = CType(occ.Definition.Document, Document)
            If d IsNot Nothing Then
                Dim p As String = d.FullFileName
                If Not String.IsNullOrWhiteSpace(p) Then
                    Return p
                End If
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Depth-first recursive search that stops at the first node whose FilePath equals filePath
    ''' under ordinal, case-insensitive comparison. An empty filePath returns False immediately, so
    ''' it never matches nodes that have no path.
    ''' </summary>
    Private Function TreeContainsFilePath(root As AssemblyTreeNode, filePath As String) As Boolean
        If root Is Nothing OrElse String.IsNullOrWhiteSpace(filePath) Then
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(root.FilePath) AndAlso
           root.FilePath.Equals(filePath, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If root.Children Is Nothing Then
            Return False
        End If

        For Each child In root.Children
            If TreeContainsFilePath(child, filePath) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Reduces a path to its file name for the step lines; if GetFileName throws, the input is
    ''' returned unchanged, and blank input gives "".
    ''' </summary>
    Private Function ShortPath(fullPath As String) As String
        If String.IsNullOrWhiteSpace(fullPath) Then Return ""
        Try
            Return System.IO.Path.GetFileName(fullPath)
        Catch
            Return fullPath
        End Try
    End Function

    ''' <summary>
    ''' known becomes True only for a PartDocument or AssemblyDocument whose ModelingSettings read
    ''' succeeds. Nothing, any other document type, or a failing read all end with known=False and
    ''' value=False.
    ''' </summary>
    Private Sub TryGetDocumentModelingAdaptiveUsedInAssembly(doc As Document, ByRef known As Boolean, ByRef value As Boolean)
        ' Both outputs are reset first, so values the caller passed in never leak through an early
        ' return.
        known = False
        value = False
        If doc Is Nothing Then Return

        Try
            Dim contentPartDoc As PartDocument = TryCast(doc, PartDocument)
            If contentPartDoc IsNot Nothing Then
                ' If this read throws, known stays False, and the assembly check below cannot
                ' match a part document.
                value = contentPartDoc.ModelingSettings.AdaptivelyUsedInAssembly
                known = True
                Return
            End If
        Catch
        End Try

        Try
            Dim asmDoc As AssemblyDocument = TryCast(doc, AssemblyDocument)
            If asmDoc IsNot Nothing Then
                value = asmDoc.ModelingSettings.AdaptivelyUsedInAssembly
                known = True
                Return
            End If
        Catch
        End Try

        known = False
        value = False
    End Sub

End Class
