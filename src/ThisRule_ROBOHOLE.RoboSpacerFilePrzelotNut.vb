' Finds or builds a parametric spacer part file for Inventor, and picks the thread texts and nut
' binding used for a through-hole joint. EnsureJoinPrzelotFitRobospacerFile cleans up raw
' dimensions into a RoboSpacerSpec and passes it to EnsureRoboSpacerFile. That method either
' returns an existing .ipt named from the spec or copies a prepared template, then sets its ID,
' OD, SD and MATERIAL parameters, applies the material, writes iProperties, updates, saves and
' closes it. The thread resolvers read the resolved pair lists held in the class fields
' _joinPrzelotResolvedMainPairs and _joinPrzelotFitResolvedPairs. The nut-thread resolver chooses
' a catalog row by shoulder length and falls back to the fit screw thread whenever a step fails.
Imports Inventor
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ' ==========================================================
    '   ROBOSPACER / JOINEXE PATCH
    ' ==========================================================

    Private Function TrySetRoboSpacerMaterial(partDoc As PartDocument, materialName As String) As Boolean
        ' Returns True when the name is blank or activation succeeds, and False for a missing
        ' document, unavailable material or any exception.
        ' EnsureRoboSpacerMaterialExistsInDocument does the actual work; the rest only logs.
        Try
            If partDoc Is Nothing Then Return False

            ' Turns Nothing into an empty string, so the blank check below treats Nothing and
            ' whitespace the same way.
            materialName = If(materialName, "").Trim

            ' A blank name counts as success so the caller logs no failure; the part keeps
            ' whatever material the template already had.
            If String.IsNullOrWhiteSpace(materialName) Then
                Return True
            End If

            Dim matAsset As MaterialAsset = Nothing
            If Not EnsureRoboSpacerMaterialExistsInDocument(partDoc, materialName, matAsset) Then
                JoinLog("TrySetRoboSpacerMaterial | material unavailable/activation failed | " & materialName)
                Return False
            End If

            Dim activeName As String = ""
            Dim activeDisplayName As String = ""

            ' The active material names are read back only for the log line; if either read fails
            ' it becomes an empty string and the result does not change.
            Try : activeName = If(partDoc.ActiveMaterial.Name, "").Trim : Catch : activeName = "" : End Try
            Try : activeDisplayName = If(partDoc.ActiveMaterial.DisplayName, "").Trim : Catch : activeDisplayName = "" : End Try

            JoinLog("TrySetRoboSpacerMaterial | ACTIVE OK | requested=" & materialName & " | activeName=" & activeName & " | activeDisplayName=" & activeDisplayName)

            Return True

        Catch ex As Exception
            JoinLog("TrySetRoboSpacerMaterial | FAIL | material=" & materialName & " | ex=" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the Part Number and Description into the Design Tracking property set. Each write has
    ''' its own guard, so one failing does not block the other; other errors are only logged.
    ''' </summary>
    Private Sub TryStampRoboSpacerIProperties(partDoc As PartDocument, spec As RoboSpacerSpec)
        Try
            If partDoc Is Nothing OrElse spec Is Nothing Then Exit Sub

            Dim propSets As PropertySets = partDoc.PropertySets
            If propSets Is Nothing Then Exit Sub

            Dim designProps As PropertySet = propSets.Item("Design Tracking Properties")
            If designProps Is Nothing Then Exit Sub

            Dim materialName As String =
                If(spec.MaterialName, "").Trim

            If String.IsNullOrWhiteSpace(materialName) Then
                ' DEFAULT replaces a blank material only in the description text; the document
                ' material and parameters are not touched.
                materialName = "DEFAULT"
            End If

            Dim fileBaseName As String = BuildRoboSpacerFileBaseName(spec)

            ' Values are rounded to 3 decimals away from zero, and "0.###" drops trailing zeros
            ' with a dot separator. For example, ID 8.5, OD 16.0, SD 2.25 and a blank material
            ' give "ROBOSPACER ID 8.5 OD 16 SD 2.25 MAT DEFAULT".
            Dim description As String =
                "ROBOSPACER " &
                "ID " & Math.Round(spec.InnerDiaMm, 3, MidpointRounding.AwayFromZero).ToString("0.###", CultureInfo.InvariantCulture) & " " &
                "OD " & Math.Round(spec.OuterDiaMm, 3, MidpointRounding.AwayFromZero).ToString("0.###", CultureInfo.InvariantCulture) & " " &
                "SD " & Math.Round(spec.ThicknessMm, 3, MidpointRounding.AwayFromZero).ToString("0.###", CultureInfo.InvariantCulture) & " " &
                "MAT " & materialName

            Try
                designProps.Item("Part Number").Value = fileBaseName
            Catch
            End Try

            Try
                designProps.Item("Description").Value = description
            Catch
            End Try

        Catch ex As Exception
            JoinLog("TryStampRoboSpacerIProperties | WARN | ex=" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the full .ipt path for the spec, or "" on any failure. The path comes from the
    ''' spec's base name, so an existing file at that path is returned as is, without checking its
    ''' parameters.
    ''' </summary>
    Private Function EnsureRoboSpacerFile(spec As RoboSpacerSpec) As String
        If spec Is Nothing Then
            JoinLog("EnsureRoboSpacerFile | spec = Nothing")
            Return ""
        End If

        If Not spec.IsValid() Then
            JoinLog(
            "EnsureRoboSpacerFile | invalid spec | ID=" & spec.InnerDiaMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | OD=" & spec.OuterDiaMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | SD=" & spec.ThicknessMm.ToString("0.###", CultureInfo.InvariantCulture))
            Return ""
        End If

        Dim outputDir As String = GetRoboSpacerOutputFolder()
        If String.IsNullOrWhiteSpace(outputDir) Then
            JoinLog("EnsureRoboSpacerFile | outputDir empty")
            Return ""
        End If

        Dim fileBaseName As String = BuildRoboSpacerFileBaseName(spec)
        Dim targetPath As String = IO.Path.Combine(outputDir, fileBaseName & ".ipt")

        If System.IO.File.Exists(targetPath) Then
            JoinLog("EnsureRoboSpacerFile | REUSE | " & targetPath)
            Return targetPath
        End If

        ' There are two template stages: a raw template is extracted, then a version prepared for
        ' the active library is made from it. Both must exist on disk.
        Dim rawTemplatePath As String = EnsureRoboSpacerTemplateExtracted()
        If String.IsNullOrWhiteSpace(rawTemplatePath) OrElse Not IO.File.Exists(rawTemplatePath) Then
            JoinLog("EnsureRoboSpacerFile | raw template missing")
            Return ""
        End If

        Dim templatePath As String = EnsureRoboSpacerPreparedTemplateForActiveLibrary(rawTemplatePath)
        If String.IsNullOrWhiteSpace(templatePath) OrElse Not IO.File.Exists(templatePath) Then
            JoinLog("EnsureRoboSpacerFile | prepared template missing")
            Return ""
        End If

        JoinLog("EnsureRoboSpacerFile | using template | " & templatePath)

        ' These are declared outside the Try so that Catch and Finally can restore the previous
        ' SilentOperation value and close the document.
        Dim oldSilent As Boolean = False
        Dim oldPartDoc As PartDocument = Nothing

        Try
            Try : oldSilent = ThisApplication.SilentOperation : Catch : End Try
            ' Silent operation suppresses Inventor dialogs while the copy is opened and saved.
            Try : ThisApplication.SilentOperation = True : Catch : End Try

            ' Copies the prepared template to the target name and edits the copy in place; it is
            ' opened invisibly because the second Open argument is False.
            System.IO.File.Copy(templatePath, targetPath, False)

            oldPartDoc = TryCast(ThisApplication.Documents.Open(targetPath, False), PartDocument)
            ' If the copy does not open as a part, it is deleted so a later call will not return
            ' an unparameterized file through the reuse check.
            If oldPartDoc Is Nothing Then
                JoinLog("EnsureRoboSpacerFile | cannot open copied part")
                Try : System.IO.File.Delete(targetPath) : Catch : End Try
                Return ""
            End If


            ' The three length parameters are required. A failure throws into the Catch, which
            ' closes and deletes the copy so it cannot be reused with template dimensions.
            If Not TrySetUserLengthParameterMm(oldPartDoc, "ID", spec.InnerDiaMm) Then
                Throw New Exception("Cannot set parameter ID.")
            End If

            If Not TrySetUserLengthParameterMm(oldPartDoc, "OD", spec.OuterDiaMm) Then
                Throw New Exception("Cannot set parameter OD.")
            End If

            If Not TrySetUserLengthParameterMm(oldPartDoc, "SD", spec.ThicknessMm) Then
                Throw New Exception("Cannot set parameter SD.")
            End If

            ' The MATERIAL text parameter is written regardless of whether material activation
            ' succeeds. A material failure is only logged, and the file is still saved and
            ' returned.
            TrySetUserTextParameter(oldPartDoc, "MATERIAL", If(spec.MaterialName, "").Trim)

            If Not TrySetRoboSpacerMaterial(oldPartDoc, spec.MaterialName) Then
                JoinLog("EnsureRoboSpacerFile | material apply skipped/failed | material=" & spec.MaterialName)
            End If

            TryStampRoboSpacerIProperties(oldPartDoc, spec)

            ' Update2(True) is tried first with plain Update as a fallback, so the new parameter
            ' values rebuild the geometry before saving.
            Try
                oldPartDoc.Update2(True)
            Catch
                Try : oldPartDoc.Update() : Catch : End Try
            End Try

            ' If the Save fallback also throws, control goes to the Catch, and the unsaved copy is
            ' closed and deleted.
            Try
                oldPartDoc.Save2(True)
            Catch
                oldPartDoc.Save()
            End Try

            JoinLog(
            "EnsureRoboSpacerFile | CREATED | file=" & targetPath &
            " | ID=" & spec.InnerDiaMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | OD=" & spec.OuterDiaMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | SD=" & spec.ThicknessMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | MAT=" & spec.MaterialName)

            Return targetPath

        Catch ex As Exception
            JoinLog("EnsureRoboSpacerFile | FAIL | ex=" & ex.Message)

            Try
                If oldPartDoc IsNot Nothing Then
                    oldPartDoc.Close(True)
                End If
            Catch
            End Try

            Try
                If System.IO.File.Exists(targetPath) Then
                    System.IO.File.Delete(targetPath)
                End If
            Catch
            End Try

            Return ""
        Finally
            Try
                If oldPartDoc IsNot Nothing Then oldPartDoc.Close(True)
            Catch
            End Try

            Try : ThisApplication.SilentOperation = oldSilent : Catch : End Try
        End Try
    End Function


    ''' <summary>
    ''' Negative inputs are clamped to 0 and every dimension is rounded to 3 decimals away from zero
    ''' (12.3456 becomes 12.346). Inputs that differ only below 0.001 mm therefore produce the same
    ''' spec. Side and Source default to SideA and "PRZELOTFIT".
    ''' </summary>
    Private Function EnsureJoinPrzelotFitRobospacerFile(
    innerDiaMm As Double,
    outerDiaMm As Double,
    thicknessMm As Double,
    materialName As String,
    Optional side As RoboJoinLogicalSide = RoboJoinLogicalSide.SideA,
    Optional source As String = "PRZELOTFIT"
) As String

        Dim spec As New RoboSpacerSpec With {
        .InnerDiaMm = Math.Round(Math.Max(0.0, innerDiaMm), 3, MidpointRounding.AwayFromZero),
        .OuterDiaMm = Math.Round(Math.Max(0.0, outerDiaMm), 3, MidpointRounding.AwayFromZero),
        .ThicknessMm = Math.Round(Math.Max(0.0, thicknessMm), 3, MidpointRounding.AwayFromZero),
        .MaterialName = If(materialName, "").Trim,
        .Side = side,
        .Source = If(source, "").Trim
    }

        ' Checked here so the log line includes the material; EnsureRoboSpacerFile checks validity
        ' again for callers that build a spec themselves.
        If Not spec.IsValid() Then
            JoinLog(
            "EnsureJoinPrzelotFitRobospacerFile | invalid spec" &
            " | ID=" & spec.InnerDiaMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | OD=" & spec.OuterDiaMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | SD=" & spec.ThicknessMm.ToString("0.###", CultureInfo.InvariantCulture) &
            " | MAT=" & spec.MaterialName)
            Return ""
        End If

        Return EnsureRoboSpacerFile(spec)
    End Function


    ''' <summary>
    ''' Returns the binding named by the request only if its Kind is "Nut" (case-insensitive) and it
    ''' has a non-blank PrimaryColumnName. Otherwise it returns Nothing and logs the reason.
    ''' </summary>
    Private Function ResolveJoinPrzelotSelectedNutBinding(ctx As RoboHoleExecutionContext) As FastenerBindingRow
        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            JoinLog("ResolveJoinPrzelotSelectedNutBinding | ctx/req = Nothing")
            Return Nothing
        End If

        Dim selectedNutDisplayName As String = ""

        ' Appending "" turns a Nothing property value into an empty string before trimming.
        Try : selectedNutDisplayName = (ctx.Req.JoinSelectedNutBindingDisplayName & "").Trim : Catch : selectedNutDisplayName = "" : End Try

        If String.IsNullOrWhiteSpace(selectedNutDisplayName) Then
            JoinLog("ResolveJoinPrzelotSelectedNutBinding | JoinSelectedNutBindingDisplayName empty")
            Return Nothing
        End If

        Dim selectedNutBinding As FastenerBindingRow = ResolveJoinBindingByDisplayName(selectedNutDisplayName)
        If selectedNutBinding Is Nothing Then
            JoinLog("ResolveJoinPrzelotSelectedNutBinding | binding not found | " & selectedNutDisplayName)
            Return Nothing
        End If

        If Not String.Equals((selectedNutBinding.Kind & "").Trim, "Nut", StringComparison.OrdinalIgnoreCase) Then
            JoinLog("ResolveJoinPrzelotSelectedNutBinding | binding is not Nut | " & selectedNutDisplayName)
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace((selectedNutBinding.PrimaryColumnName & "").Trim) Then
            JoinLog("ResolveJoinPrzelotSelectedNutBinding | empty PrimaryColumnName | " & selectedNutDisplayName)
            Return Nothing
        End If

        Return selectedNutBinding
    End Function

    ''' <summary>
    ''' Returns the first non-blank ScrewSizeText in list order, or "" when the list is missing,
    ''' empty or all blank. Distinct keeps first occurrences, so pairs "M8", "m8", "M10" give "M8"
    ''' and any other sizes are ignored.
    ''' </summary>
    Private Function ResolveJoinPrzelotRepresentativeThreadText() As String
        If _joinPrzelotResolvedMainPairs Is Nothing OrElse _joinPrzelotResolvedMainPairs.Count = 0 Then
            Return ""
        End If

        Dim threadTexts As List(Of String) =
    (From x In _joinPrzelotResolvedMainPairs
     Where x IsNot Nothing
     Select (x.ScrewSizeText & "").Trim).
    Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
    Distinct(StringComparer.OrdinalIgnoreCase).
    ToList()

        If threadTexts.Count = 0 Then
            Return ""
        End If

        Return threadTexts(0)
    End Function

    ''' <summary>
    ''' Works the same way over the fit pair list; the nut-thread resolver below uses it as its
    ''' fallback.
    ''' </summary>
    Private Function ResolveJoinPrzelotFitRepresentativeThreadText() As String
        If _joinPrzelotFitResolvedPairs Is Nothing OrElse _joinPrzelotFitResolvedPairs.Count = 0 Then
            Return ""
        End If

        Dim threadTexts As List(Of String) =
    (From x In _joinPrzelotFitResolvedPairs
     Where x IsNot Nothing
     Select (x.ScrewSizeText & "").Trim).
    Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
    Distinct(StringComparer.OrdinalIgnoreCase).
    ToList()

        If threadTexts.Count = 0 Then
            Return ""
        End If

        Return threadTexts(0)
    End Function

    ''' <summary>
    ''' Finds the snapshot rows of the selected screw family that match the fitted screw size. It
    ''' picks the shortest row at least as long as the required shoulder, or else the longest
    ''' shorter row, and reads the thread designation from that row. Any missing input or failed
    ''' step returns the fit screw thread from the method above.
    ''' </summary>
    Private Function ResolveJoinPrzelotFitRepresentativeNutThreadText(ctx As RoboHoleExecutionContext) As String
        Dim fallbackScrewThread As String = ResolveJoinPrzelotFitRepresentativeThreadText()

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            Return fallbackScrewThread
        End If

        Dim screwBinding As FastenerBindingRow = ResolveJoinGwintFitSelectedBinding(ctx)
        If screwBinding Is Nothing Then
            JoinLog("ResolveJoinPrzelotFitRepresentativeNutThreadText | screwBinding = Nothing")
            Return fallbackScrewThread
        End If

        Dim screwSnap As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(screwBinding)
        If Not IsJoinFamilySnapshotUsable(screwSnap) Then
            JoinLog("ResolveJoinPrzelotFitRepresentativeNutThreadText | screwSnap unusable")
            Return fallbackScrewThread
        End If

        Dim requestedPrimaryText As String = ResolveJoinPrzelotFitRepresentativeScrewSizeText()
        If String.IsNullOrWhiteSpace(requestedPrimaryText) Then
            JoinLog("ResolveJoinPrzelotFitRepresentativeNutThreadText | requestedPrimaryText empty")
            Return fallbackScrewThread
        End If

        Dim requestedPrimaryNormalized As String =
        NormalizeJoinCatalogPrimaryRawForBinding(screwBinding, requestedPrimaryText)

        If String.IsNullOrWhiteSpace(requestedPrimaryNormalized) Then
            JoinLog("ResolveJoinPrzelotFitRepresentativeNutThreadText | requestedPrimaryNormalized empty | primary=" & requestedPrimaryText)
            Return fallbackScrewThread
        End If

        Dim requiredShoulderLengthMm As Double = ResolveJoinPrzelotFitRequiredShoulderLengthMm()
        If requiredShoulderLengthMm <= 0.0 Then
            JoinLog("ResolveJoinPrzelotFitRepresentativeNutThreadText | requiredShoulderLengthMm <= 0")
            Return fallbackScrewThread
        End If

        Dim compatibleMatches As List(Of RoboJoinCatalogMatch) = New List(Of RoboJoinCatalogMatch)()

        ' Keeps only rows whose normalized primary value equals the requested one, compared
        ' case-insensitively.
        For Each snapshotRowDto As FastenerFamilyRowSnapshotDto In screwSnap.Rows
            If snapshotRowDto Is Nothing Then Continue For

            Dim match As RoboJoinCatalogMatch =
            BuildJoinCatalogMatchFromSnapshotRowForBinding(snapshotRowDto, screwBinding)

            If match Is Nothing Then Continue For

            If String.Equals(match.PrimaryNormalized & "", requestedPrimaryNormalized, StringComparison.OrdinalIgnoreCase) Then
                compatibleMatches.Add(match)
            End If
        Next

        ' Rows with a non-positive length are dropped. Sorting by length and then row index makes
        ' the next FirstOrDefault return the shortest sufficient row, with ties going to the lower
        ' row index.
        compatibleMatches =
        (From x In compatibleMatches
         Where x IsNot Nothing AndAlso x.LengthMm > 0.0
         Order By x.LengthMm, x.RowIndex).
         ToList()

        ' The 0.0001 tolerance lets a length such as 19.99995 satisfy a required 20. For example,
        ' with lengths 16, 25 and 30 and a required 20, the row with 25 is chosen.
        Dim selectedMatch As RoboJoinCatalogMatch =
        compatibleMatches.FirstOrDefault(Function(x) x.LengthMm >= (requiredShoulderLengthMm - 0.0001))

        If selectedMatch Is Nothing Then
            ' If no row is long enough, the longest shorter row is used instead: a required 40
            ' with lengths 16, 25 and 30 picks 30.
            selectedMatch =
            (From x In compatibleMatches
             Where x.LengthMm < requiredShoulderLengthMm
             Order By x.LengthMm Descending, x.RowIndex).
             FirstOrDefault()
        End If

        If selectedMatch Is Nothing Then
            JoinLog("ResolveJoinPrzelotFitRepresentativeNutThreadText | selectedMatch = Nothing | fallback=" & fallbackScrewThread)
            Return fallbackScrewThread
        End If

        ' The full snapshot row is fetched again by index because the thread lookup needs the row
        ' itself, not the match.
        Dim selectedSnapshotRow As FastenerFamilyRowSnapshotDto =
        FindJoinSnapshotRowByRowIndex(screwSnap, selectedMatch.RowIndex)

        If selectedSnapshotRow Is Nothing Then
            JoinLog("ResolveJoinPrzelotFitRepresentativeNutThreadText | selectedRowDto = Nothing | row=" & selectedMatch.RowIndex.ToString(CultureInfo.InvariantCulture))
            Return fallbackScrewThread
        End If

        Dim resolvedNutThread As String = ""

        If Not TryResolveJoinShoulderThreadDesignationFromSnapshotRow(
        screwSnap,
        selectedSnapshotRow,
        resolvedNutThread) Then

            JoinLog(
            "ResolveJoinPrzelotFitRepresentativeNutThreadText | thread not resolved from selected row" &
            " | row=" & selectedMatch.RowIndex.ToString(CultureInfo.InvariantCulture) &
            " | fallback=" & fallbackScrewThread)

            Return fallbackScrewThread
        End If

        ' Appending "" guards against the out value coming back as Nothing.
        resolvedNutThread = (resolvedNutThread & "").Trim

        If String.IsNullOrWhiteSpace(resolvedNutThread) Then
            JoinLog(
            "ResolveJoinPrzelotFitRepresentativeNutThreadText | resolvedThreadDesignation empty" &
            " | row=" & selectedMatch.RowIndex.ToString(CultureInfo.InvariantCulture) &
            " | fallback=" & fallbackScrewThread)

            Return fallbackScrewThread
        End If

        JoinLog(
        "ResolveJoinPrzelotFitRepresentativeNutThreadText | fittedPrimary=" & requestedPrimaryText &
        " | selectedRow=" & selectedMatch.RowIndex.ToString(CultureInfo.InvariantCulture) &
        " | nutThread=" & resolvedNutThread)

        Return resolvedNutThread
    End Function

End Class
