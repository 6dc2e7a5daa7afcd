Imports System.IO
Imports System.Text

''' <summary>
''' Counters from AssignRoboIdsAndAdaptive. SkippedAdaptive counts every occurrence that got no new
''' ROBO_ADAPTIVE_ID, including non-adaptive ones.
''' </summary>
Public Class LibraryPrepareAssignIdsResult
    Public Property AddedIds As Integer
    Public Property ExistingIds As Integer
    Public Property AddedAdaptive As Integer
    Public Property SkippedAdaptive As Integer
    Public Property RemovedOldAdaptive As Integer
    Public Property Errors As Integer
End Class

''' <summary>
''' UnsuppressedCount counts only occurrences that were suppressed and were released without error.
''' </summary>
Public Class LibraryPrepareUnsuppressResult
    Public Property UnsuppressedCount As Integer
    Public Property Errors As Integer
End Class

''' <summary>
''' Counts from ClearConfiguratorData. The Occurrence* counts cover top-level occurrences and the
''' Assembly* counts cover the IAM itself.
''' </summary>
Public Class LibraryPrepareClearResult
    Public Property CheckedOccurrences As Integer
    Public Property RemovedOccurrenceAttributes As Integer
    Public Property RemovedOccurrenceSets As Integer
    Public Property RemovedAssemblyAttributes As Integer
    Public Property RemovedAssemblySets As Integer
    Public Property Errors As Integer
End Class

''' <summary>
''' WasUpdated is True when a STEROWANIE rule already existed and only its text was replaced.
''' </summary>
Public Class LibraryPrepareRuleResult
    Public Property Version As String
    Public Property WasUpdated As Boolean
End Class

''' <summary>
''' Counts are per pair of document and mapped parameter. In a dry run RenamedCount stays 0 and
''' WouldRenameCount is filled instead.
''' </summary>
Public Class LibraryPrepareRenameParametersResult
    Public Property DryRun As Boolean
    Public Property RenameMapCount As Integer
    Public Property CheckedDocuments As Integer
    Public Property WouldRenameCount As Integer
    Public Property RenamedCount As Integer
    Public Property AlreadyRenamedCount As Integer
    Public Property ConflictCount As Integer
    Public Property ErrorCount As Integer
    Public Property ReportPath As String
End Class

''' <summary>
''' Prepares an assembly for the library: ROBO_ID attributes on its occurrences (attribute set
''' TELDENEX), the recorded visibility and parameter states (ROBO_VIS_STATE__*, ROBO_PARAM_STATE__*
''' on the main IAM) and the iLogic rule STEROWANIE that restores them.
''' </summary>
Public Class LibraryPrepareService
    ''' <summary>
    ''' Every attribute this class reads or writes lives in this one set, either on the IAM or on a
    ''' top-level occurrence.
    ''' </summary>
    Public Const ATTRIBUTE_SET As String = "TELDENEX"
    ''' <summary>
    ''' Followed by the occurrence name; the value is "True" or "False".
    ''' </summary>
    Public Const VIS_STATE_PREFIX As String = "ROBO_VIS_STATE__"
    ''' <summary>
    ''' Followed by the parameter name; the value is the parameter's expression.
    ''' </summary>
    Public Const PARAM_STATE_PREFIX As String = "ROBO_PARAM_STATE__"
    ''' <summary>
    ''' Added in front of a parameter name by the rename functions.
    ''' </summary>
    Public Const PARAMETER_PREFIX As String = "LORBETOR_"
    Private Const RULE_NAME As String = "STEROWANIE"
    ''' <summary>
    ''' Reported back in LibraryPrepareRuleResult only; it is not written into the rule here.
    ''' </summary>
    Private Const RULE_VERSION As String = "STEROWANIE_UNIWERSALNE_V1"
    ''' <summary>
    ''' Used with ApplicationAddIns.ItemById to reach the iLogic automation object.
    ''' </summary>
    Private Const ILOGIC_ADDIN_ID As String = "{3BDD8D79-2179-4B11-8A5A-257B1C0263AC}"

    Private ReadOnly invApp As Inventor.Application

    Public Sub New(app As Inventor.Application)
        invApp = app
    End Sub

    Public Function GetActiveAssembly() As Inventor.AssemblyDocument
        ' Returns Nothing when no document is active or the active one is not an assembly.
        Return TryCast(invApp.ActiveDocument, Inventor.AssemblyDocument)
    End Function

    ''' <summary>
    ''' Only the first level is returned, so no method here touches occurrences inside
    ''' sub-assemblies. Elements are late-bound Objects, so members such as Adaptive are read
    ''' without casts.
    ''' </summary>
    Private Shared Function TopOccurrences(doc As Inventor.AssemblyDocument) As List(Of Object)
        Dim list As New List(Of Object)()
        For Each occ As Object In doc.ComponentDefinition.Occurrences
            list.Add(occ)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Works on any object with AttributeSets, whether an assembly document or an occurrence. With
    ''' create False, a missing set gives Nothing instead of an empty set.
    ''' </summary>
    Private Shared Function FindSet(owner As Object, create As Boolean) As Object
        Dim sets As Object = owner.AttributeSets
        If sets.NameIsUsed(ATTRIBUTE_SET) Then Return sets.Item(ATTRIBUTE_SET)
        If create Then Return sets.Add(ATTRIBUTE_SET)
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives Nothing when the set or the attribute is missing, so callers can tell "absent" from
    ''' "".
    ''' </summary>
    Private Shared Function GetAttr(owner As Object, name As String) As String
        Dim s = FindSet(owner, False)
        If s Is Nothing OrElse Not s.NameIsUsed(name) Then Return Nothing
        Return CStr(s.Item(name).Value)
    End Function

    ''' <summary>
    ''' An existing attribute gets the new value in place. Otherwise a string attribute is added,
    ''' creating the set first if needed.
    ''' </summary>
    Private Shared Sub SetAttr(owner As Object, name As String, value As String)
        Dim s = FindSet(owner, True)
        If s.NameIsUsed(name) Then
            s.Item(name).Value = value
        Else
            s.Add(name, Inventor.ValueTypeEnum.kStringType, value)
        End If
    End Sub

    ''' <summary>
    ''' Read-only check: nothing is written. ERROR is used for an unsaved IAM, repeated IDs and
    ''' exceptions; WARNING for suppressed occurrences, a missing ROBO_ID and an adaptive occurrence
    ''' without ROBO_ADAPTIVE_ID.
    ''' </summary>
    Public Function ValidateAssembly(doc As Inventor.AssemblyDocument) As LibraryPrepareReport
        Dim report As New LibraryPrepareReport With {
            .IsAssembly = True,
            .DocumentName = doc.DisplayName,
            .FullFileName = doc.FullFileName
        }
        If String.IsNullOrWhiteSpace(doc.FullFileName) Then
            report.Issues.Add(New LibraryPrepareIssue With {.Severity = "ERROR", .OccurrencePath = doc.DisplayName, .Message = "Złożenie nie jest zapisane."})
        End If

        ' Maps each ID to the first occurrence that had it. If A, B and C share an ID, B and C
        ' each get an ERROR naming A, and the ID is listed once in DuplicateRoboIds.
        Dim seen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each occ In TopOccurrences(doc)
            report.OccurrenceCount += 1
            Dim name As String = occ.Name
            Try
                ' Suppressed occurrences are skipped before their attributes are read, so they add
                ' nothing to RoboIdCount and are not checked for duplicates.
                If occ.Suppressed Then
                    report.Issues.Add(New LibraryPrepareIssue With {.Severity = "WARNING", .OccurrencePath = name, .Message = "Wystąpienie jest wyłączone (suppressed)."})
                    Continue For
                End If
                Dim id = GetAttr(occ, "ROBO_ID")
                If String.IsNullOrWhiteSpace(id) Then
                    report.Issues.Add(New LibraryPrepareIssue With {.Severity = "WARNING", .OccurrencePath = name, .Message = "Brak ROBO_ID."})
                    Continue For
                End If
                report.RoboIdCount += 1
                If seen.ContainsKey(id) Then
                    If Not report.DuplicateRoboIds.Contains(id) Then report.DuplicateRoboIds.Add(id)
                    report.Issues.Add(New LibraryPrepareIssue With {.Severity = "ERROR", .OccurrencePath = name, .Message = "ROBO_ID powtarza się z " & seen(id) & ": " & id})
                Else
                    seen(id) = name
                End If
                If occ.Adaptive AndAlso String.IsNullOrWhiteSpace(GetAttr(occ, "ROBO_ADAPTIVE_ID")) Then
                    report.Issues.Add(New LibraryPrepareIssue With {.Severity = "WARNING", .OccurrencePath = name, .Message = "Wystąpienie adaptacyjne bez ROBO_ADAPTIVE_ID."})
                End If
            Catch ex As Exception
                ' A failure on one occurrence becomes an ERROR, and the remaining occurrences are
                ' still checked.
                report.Issues.Add(New LibraryPrepareIssue With {.Severity = "ERROR", .OccurrencePath = name, .Message = ex.Message})
            End Try
        Next
        Return report
    End Function

    ''' <summary>
    ''' Gives every top-level occurrence a ROBO_ID (a repeated one is replaced) and every adaptive
    ''' occurrence a ROBO_ADAPTIVE_ID equal to it; the old ROBO_ADAPTIVE marker is removed.
    ''' </summary>
    Public Function AssignRoboIdsAndAdaptive(doc As Inventor.AssemblyDocument) As LibraryPrepareAssignIdsResult
        Dim result As New LibraryPrepareAssignIdsResult()
        ' IDs kept so far. The first occurrence with a given ID keeps it, and each later one with
        ' the same ID gets a new GUID.
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each occ In TopOccurrences(doc)
            Try
                Dim id = GetAttr(occ, "ROBO_ID")
                If String.IsNullOrWhiteSpace(id) OrElse used.Contains(id) Then
                    ' The "D" format gives the 36-character GUID with hyphens.
                    id = Guid.NewGuid().ToString("D")
                    SetAttr(occ, "ROBO_ID", id)
                    result.AddedIds += 1
                Else
                    result.ExistingIds += 1
                End If
                used.Add(id)

                ' The set is created if missing so the old marker can be looked up; after the
                ' ROBO_ID step it normally exists already.
                Dim s = FindSet(occ, True)
                If s.NameIsUsed("ROBO_ADAPTIVE") Then
                    s.Item("ROBO_ADAPTIVE").Delete()
                    result.RemovedOldAdaptive += 1
                End If
                ' An existing ROBO_ADAPTIVE_ID is left as it is, even when ROBO_ID was just
                ' replaced.
                If occ.Adaptive AndAlso String.IsNullOrWhiteSpace(GetAttr(occ, "ROBO_ADAPTIVE_ID")) Then
                    SetAttr(occ, "ROBO_ADAPTIVE_ID", id)
                    result.AddedAdaptive += 1
                Else
                    result.SkippedAdaptive += 1
                End If
            Catch
                ' The error is counted and the loop goes on. Attribute changes made on that
                ' occurrence before the failure stay.
                result.Errors += 1
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes every TELDENEX attribute of the IAM and its top-level occurrences to a text file under
    ''' ROBOLOG\ROBOLIBRARY and returns its path.
    ''' </summary>
    Public Function ExportTeldenexAttributesToRoboLog(doc As Inventor.AssemblyDocument) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("IAM: " & doc.FullFileName)
        AppendAttributes(sb, doc, "  ")
        For Each occ In TopOccurrences(doc)
            sb.AppendLine("Occurrence: " & CStr(occ.Name))
            AppendAttributes(sb, occ, "  ")
        Next
        ' The file name is the document name without extension plus a time stamp, so repeated
        ' exports within different seconds do not overwrite each other.
        Dim reportPath = RoboLog.LogFilePath("TELDENEX_ATTRIBUTES_" & Path.GetFileNameWithoutExtension(doc.DisplayName) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt", "ROBOLIBRARY")
        File.WriteAllText(reportPath, sb.ToString(), Encoding.UTF8)
        Return reportPath
    End Function

    ''' <summary>
    ''' Lists every attribute in the set, not only the ROBO_ ones.
    ''' </summary>
    Private Shared Sub AppendAttributes(sb As StringBuilder, owner As Object, indent As String)
        Dim s = FindSet(owner, False)
        If s Is Nothing Then
            sb.AppendLine(indent & "(brak TELDENEX)")
            Return
        End If
        For Each att As Object In s
            sb.AppendLine(indent & CStr(att.Name) & " = " & CStr(att.Value))
        Next
    End Sub

    ''' <summary>
    ''' Only top-level occurrences are unsuppressed. A failure on one is counted and the rest are
    ''' still processed.
    ''' </summary>
    Public Function UnsuppressAllAndForceFullSync(doc As Inventor.AssemblyDocument) As LibraryPrepareUnsuppressResult
        Dim result As New LibraryPrepareUnsuppressResult()
        For Each occ In TopOccurrences(doc)
            Try
                If occ.Suppressed Then
                    occ.Unsuppress()
                    result.UnsuppressedCount += 1
                End If
            Catch
                result.Errors += 1
            End Try
        Next
        ' The STEROWANIE run after this applies every recorded visibility, not only changed ones.
        SetAttr(doc, "ROBO_FORCE_FULL_VIS_SYNC", "TRUE")
        Return result
    End Function

    ''' <summary>
    ''' Removes the configurator's ROBO_* attributes (not ROBO_LIBRARY_*) from the IAM and its
    ''' top-level occurrences, and TELDENEX sets left empty.
    ''' </summary>
    Public Function ClearConfiguratorData(doc As Inventor.AssemblyDocument) As LibraryPrepareClearResult
        Dim result As New LibraryPrepareClearResult()
        ' Occurrence errors are counted one per occurrence, and processing continues.
        For Each occ In TopOccurrences(doc)
            result.CheckedOccurrences += 1
            Try
                Dim removedSet As Boolean
                result.RemovedOccurrenceAttributes += ClearRoboAttributes(occ, removedSet)
                If removedSet Then result.RemovedOccurrenceSets += 1
            Catch
                result.Errors += 1
            End Try
        Next
        ' The IAM is cleared last, in its own Try, so it is cleared even if occurrences failed.
        Try
            Dim removedSet As Boolean
            result.RemovedAssemblyAttributes += ClearRoboAttributes(doc, removedSet)
            If removedSet Then result.RemovedAssemblySets += 1
        Catch
            result.Errors += 1
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Names are collected first and deleted afterwards, so the set is not changed while it is
    ''' being enumerated. The case-insensitive match removes "ROBO_ID" and "robo_vis_state__x" but
    ''' keeps "ROBO_LIBRARY_X" and non-ROBO names. The set itself is deleted only when nothing is
    ''' left in it.
    ''' </summary>
    Private Shared Function ClearRoboAttributes(owner As Object, ByRef removedSet As Boolean) As Integer
        removedSet = False
        Dim s = FindSet(owner, False)
        If s Is Nothing Then Return 0
        Dim names As New List(Of String)()
        For Each att As Object In s
            Dim n As String = att.Name
            If n.StartsWith("ROBO_", StringComparison.OrdinalIgnoreCase) AndAlso Not n.StartsWith("ROBO_LIBRARY_", StringComparison.OrdinalIgnoreCase) Then names.Add(n)
        Next
        For Each n In names
            s.Item(n).Delete()
        Next
        If s.Count = 0 Then
            s.Delete()
            removedSet = True
        End If
        Return names.Count
    End Function

    ''' <summary>
    ''' Matches the prefix regardless of case. Returns 0 when the IAM has no TELDENEX set.
    ''' </summary>
    Public Function CountMainIamAttributesByPrefix(doc As Inventor.AssemblyDocument, prefix As String) As Integer
        Dim s = FindSet(doc, False)
        If s Is Nothing Then Return 0
        Dim count As Integer = 0
        For Each att As Object In s
            If CStr(att.Name).StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' Records the visibility of every top-level occurrence (ROBO_VIS_STATE__name = True/False).
    ''' </summary>
    Public Function RecordVisibilityState(doc As Inventor.AssemblyDocument) As Integer
        Dim count As Integer = 0
        For Each occ In TopOccurrences(doc)
            ' One attribute per current occurrence, keyed by its name. Records for occurrences no
            ' longer present are not touched.
            SetAttr(doc, VIS_STATE_PREFIX & CStr(occ.Name), CStr(CBool(occ.Visible)))
            count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' The user parameters of the IAM, included when already recorded or when nothing is recorded
    ''' yet.
    ''' </summary>
    Public Function GetOutputParameterChoices(doc As Inventor.AssemblyDocument) As List(Of RoboOutputParameterChoice)
        ' Any ROBO_PARAM_STATE__ attribute switches to "recorded" mode. For example, with a record
        ' for A only and parameters A and B, A is ticked with its stored expression as Note and B
        ' is unticked. With no records at all, every parameter is ticked and Note is empty.
        Dim recorded = CountMainIamAttributesByPrefix(doc, PARAM_STATE_PREFIX) > 0
        Dim list As New List(Of RoboOutputParameterChoice)()
        For Each p As Object In doc.ComponentDefinition.Parameters.UserParameters
            Dim name As String = p.Name
            list.Add(New RoboOutputParameterChoice With {
                .Name = name,
                .Expression = CStr(p.Expression),
                .Role = "Parametr użytkownika",
                .Note = If(recorded, GetAttr(doc, PARAM_STATE_PREFIX & name), Nothing),
                .IsIncluded = Not recorded OrElse GetAttr(doc, PARAM_STATE_PREFIX & name) IsNot Nothing
            })
        Next
        Return list
    End Function

    ''' <summary>
    ''' Records the current value of each included parameter (ROBO_PARAM_STATE__name = expression)
    ''' and drops the record of each excluded one.
    ''' </summary>
    Public Function RecordParameterState(doc As Inventor.AssemblyDocument, choices As IEnumerable(Of RoboOutputParameterChoice)) As Integer
        ' Returns the number of included parameters; removed records are not counted.
        Dim count As Integer = 0
        For Each c In choices
            If c.IsIncluded Then
                SetAttr(doc, PARAM_STATE_PREFIX & c.Name, c.Expression)
                count += 1
            Else
                Dim s = FindSet(doc, False)
                ' If every choice is excluded, no records remain, and the next
                ' GetOutputParameterChoices ticks every parameter again.
                If s IsNot Nothing AndAlso s.NameIsUsed(PARAM_STATE_PREFIX & c.Name) Then s.Item(PARAM_STATE_PREFIX & c.Name).Delete()
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Embeds the STEROWANIE iLogic rule (LibraryPrepareRuleTemplate) in the IAM, replacing the text
    ''' of an existing one.
    ''' </summary>
    Public Function InstallSterowanieRule(doc As Inventor.AssemblyDocument) As LibraryPrepareRuleResult
        Dim ruleText = LibraryPrepareRuleTemplate.BuildSterowanieRuleText()
        ' The add-in's Automation object is used late-bound.
        Dim iLogic As Object = invApp.ApplicationAddIns.ItemById(ILOGIC_ADDIN_ID).Automation
        If iLogic Is Nothing Then Throw New InvalidOperationException("Dodatek iLogic nie jest dostępny.")

        Dim existing As Object = Nothing
        Try
            ' A lookup that throws is treated the same as a missing rule.
            existing = iLogic.GetRule(doc, RULE_NAME)
        Catch
        End Try
        ' The text of an existing rule is replaced in place, so the IAM keeps a single STEROWANIE
        ' rule.
        If existing IsNot Nothing Then
            existing.Text = ruleText
        Else
            iLogic.AddRule(doc, RULE_NAME, ruleText)
        End If
        Return New LibraryPrepareRuleResult With {.Version = RULE_VERSION, .WasUpdated = existing IsNot Nothing}
    End Function

    ''' <summary>
    ''' User parameters of the IAM without the LORBETOR_ prefix; UsedInfo tells whether a referenced
    ''' document has a parameter of the same name.
    ''' </summary>
    Public Function GetRenameParameterChoices(asm As Inventor.AssemblyDocument) As List(Of LibraryPrepareRenameParameterChoice)
        ' Collects the names of all parameters, of any kind, in every referenced document. A
        ' document whose parameters cannot be read is skipped.
        Dim referenced As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each d As Object In asm.AllReferencedDocuments
            Try
                For Each p As Object In d.ComponentDefinition.Parameters
                    referenced.Add(CStr(p.Name))
                Next
            Catch
            End Try
        Next

        Dim list As New List(Of LibraryPrepareRenameParameterChoice)()
        For Each p As Object In asm.ComponentDefinition.Parameters.UserParameters
            Dim name As String = p.Name
            ' Names that already have the prefix are left out, so a second run does not offer
            ' LORBETOR_LORBETOR_ names.
            If name.StartsWith(PARAMETER_PREFIX, StringComparison.OrdinalIgnoreCase) Then Continue For
            list.Add(New LibraryPrepareRenameParameterChoice With {
                .OldName = name,
                .NewName = PARAMETER_PREFIX & name,
                .Expression = CStr(p.Expression),
                .Source = "IAM",
                .UsedInfo = If(referenced.Contains(name), "TAK", "NIE")
            })
        Next
        Return list
    End Function

    ''' <summary>
    ''' Renames the chosen parameters to their new names in the IAM and every referenced document
    ''' that has them. A dry run only counts. Every step is written to a report under
    ''' ROBOLOG\ROBOLIBRARY.
    ''' </summary>
    Public Function RenameParametersToLorbetorPrefix(asm As Inventor.AssemblyDocument,
                                                      choices As IEnumerable(Of LibraryPrepareRenameParameterChoice),
                                                      dryRun As Boolean,
                                                      progress As Action(Of String, Integer, Integer)) As LibraryPrepareRenameParametersResult
        ' The map is keyed without regard to case. A later choice with the same old name wins, and
        ' choices with a blank name are dropped.
        Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each c In choices
            If Not String.IsNullOrWhiteSpace(c.OldName) AndAlso Not String.IsNullOrWhiteSpace(c.NewName) Then map(c.OldName) = c.NewName
        Next

        Dim result As New LibraryPrepareRenameParametersResult With {.DryRun = dryRun, .RenameMapCount = map.Count}
        ' The IAM comes first, then every referenced document. The progress callback gets the
        ' index and the total.
        Dim docs As New List(Of Object) From {asm}
        For Each d As Object In asm.AllReferencedDocuments
            docs.Add(d)
        Next

        Dim log As New StringBuilder()
        log.AppendLine(If(dryRun, "TEST / DRY RUN", "RENAME") & " " & asm.FullFileName)
        For i = 0 To docs.Count - 1
            Dim d = docs(i)
            progress?.Invoke("Dokument " & (i + 1).ToString() & "/" & docs.Count.ToString() & ": " & CStr(d.DisplayName), i, docs.Count)
            result.CheckedDocuments += 1
            Try
                Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' Parameters are indexed by name, so the rename below can find the object for an
                ' old name.
                Dim byName As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each p As Object In d.ComponentDefinition.Parameters
                    names.Add(CStr(p.Name))
                    byName(CStr(p.Name)) = p
                Next
                For Each kv In map
                    ' Each mapped pair is classed per document. Both names present is a conflict
                    ' and nothing is changed; only the new name is counted as already renamed;
                    ' only the old name is renamed; neither name is not counted. E.g. H→LORBETOR_H
                    ' is renamed on the first run and counted as already renamed on the next.
                    Dim hasOld = names.Contains(kv.Key), hasNew = names.Contains(kv.Value)
                    If hasOld AndAlso hasNew Then
                        result.ConflictCount += 1
                        log.AppendLine("KONFLIKT " & CStr(d.FullFileName) & ": " & kv.Key & " i " & kv.Value)
                    ElseIf hasNew Then
                        result.AlreadyRenamedCount += 1
                    ElseIf hasOld Then
                        If dryRun Then
                            result.WouldRenameCount += 1
                            log.AppendLine("DO ZMIANY " & CStr(d.FullFileName) & ": " & kv.Key & " -> " & kv.Value)
                        Else
                            Try
                                ' The rename sets Name. A failure on one parameter is logged and
                                ' the remaining pairs are still processed.
                                byName(kv.Key).Name = kv.Value
                                result.RenamedCount += 1
                                log.AppendLine("ZMIENIONO " & CStr(d.FullFileName) & ": " & kv.Key & " -> " & kv.Value)
                            Catch ex As Exception
                                result.ErrorCount += 1
                                log.AppendLine("BŁĄD " & CStr(d.FullFileName) & ": " & kv.Key & ": " & ex.Message)
                            End Try
                        End If
                    End If
                Next
            Catch ex As Exception
                ' A document whose parameters cannot be read counts as one error, whatever the
                ' size of the map.
                result.ErrorCount += 1
                log.AppendLine("BŁĄD " & CStr(d.DisplayName) & ": " & ex.Message)
            End Try
        Next

        ' The report is written in dry runs too. No document is saved by this method.
        result.ReportPath = RoboLog.LogFilePath("RENAME_PARAMETERS_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt", "ROBOLIBRARY")
        File.WriteAllText(result.ReportPath, log.ToString(), Encoding.UTF8)
        Return result
    End Function
End Class
