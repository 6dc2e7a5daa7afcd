' Turns manually chosen mounts into resolved catalog fasteners and insert plans for screws,
' dowels, washers and nuts. BuildManualJoinResolvedFastener and BuildManualResolvedNutByThread
' look up a binding row by display name, resolve its content family, pick a catalog row and ensure
' a purchased file, returning Nothing at the first failed step. The washer and nut plan builders
' pass their resolved part through IsManualResolvedFastenerUsable and then wrap it in a
' RoboJoinInsertPlan seated on the mount's planar or cone face.
' TryResolveManualNominalFromClearanceEdge turns a measured edge diameter into a thread spec and
' nominal size through a HoleMapResolver, trying an exact lookup before a range lookup.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "JOIN – MANUAL RESOLVE / MANUAL WASHER/NUT"

    ''' <summary>
    ''' Builds a screw or dowel fastener in a fixed order: binding, role to connection type, primary
    ''' key, iMate names, content family, catalog row, purchased file. Each later step reads fields
    ''' set by earlier ones, so the order matters. Any failure returns Nothing, so the caller gets
    ''' either a complete fastener or none at all.
    ''' </summary>
    Private Function BuildManualJoinResolvedFastener(item As RoboManualResolvedMount,
                                                 req As RoboJoinFastenerRequest) As RoboJoinResolvedFastener
        If item Is Nothing Then Return Nothing
        If req Is Nothing OrElse Not req.IsValid() Then Return Nothing

        ' A missing display name becomes an empty string and is trimmed, so blank and
        ' whitespace-only bindings take the same logged exit.
        Dim compactBindingName As String = If(item.BindingDisplayName, "").Trim()
        If String.IsNullOrWhiteSpace(compactBindingName) Then
            ManualInsertLog("BuildManualJoinResolvedFastener | binding empty | role=" & item.Role.ToString())
            Return Nothing
        End If

        Dim b As FastenerBindingRow = ResolveJoinBindingByDisplayName(compactBindingName)
        If b Is Nothing Then
            ManualInsertLog("BuildManualJoinResolvedFastener | binding NOT FOUND | " & compactBindingName)
            Return Nothing
        End If

        Dim rf As New RoboJoinResolvedFastener()
        rf.SourceFastenerRequest = req
        rf.Binding = b

        ' Only these three roles are accepted; any other role returns Nothing without writing a
        ' log entry.
        Select Case item.Role
            Case RoboManualFastenerRole.StandardScrew
                rf.ConnectionType = RoboJoinInsertConnectionType.ScrewSocket
            Case RoboManualFastenerRole.CountersunkScrew
                rf.ConnectionType = RoboJoinInsertConnectionType.ScrewCountersunk
            Case RoboManualFastenerRole.Dowel
                rf.ConnectionType = RoboJoinInsertConnectionType.Dowel
            Case Else
                Return Nothing
        End Select

        rf.GeometryFlavor = req.GeometryFlavor
        rf.BindingDisplayName = If(b.DisplayName, "").Trim()
        rf.BindingKind = If(b.Kind, "").Trim()
        rf.FamilyDisplayName = If(b.FamilyDisplayName, "").Trim()
        rf.FamilyFullPath = If(b.FamilyFullPath, "").Trim()
        rf.FamilyInternalName = If(b.FamilyInternalName, "").Trim()
        rf.FamilyContentIdentifier = If(b.FamilyContentIdentifier, "").Trim()
        rf.PrimaryColumnName = If(b.PrimaryColumnName, "").Trim()
        rf.LengthColumnName = If(b.LengthColumnName, "").Trim()

        ' The primary key follows the request kind, not the item role, and a mismatch between the
        ' two is not rejected here. For dowels the diameter is rounded to three decimals with
        ' invariant culture, e.g. 5.9996 gives "6" and 4.25 gives "4.25".
        Select Case req.Kind
            Case RoboJoinFastenerKind.Screw
                rf.PrimaryNormalized = NormalizeJoinThreadDesignation(If(req.ThreadDesignation, "").Trim())
            Case RoboJoinFastenerKind.Dowel
                rf.PrimaryNormalized = Math.Round(item.NominalDiameterMm, 3).ToString(CultureInfo.InvariantCulture)
            Case Else
                Return Nothing
        End Select

        ' IMatek: TU NIE MA JUŻ ŻADNEGO MAPOWANIA!
        ' Bierzemy bezpośrednio to, co ma katalog w kolumnie Insert_IMateName 
        rf.PrimaryIMateName = If(b.InsertiMateName, "").Trim()

        ' Only countersunk screws get a second iMate for the seat; socket screws and dowels get an
        ' empty string.
        If rf.ConnectionType = RoboJoinInsertConnectionType.ScrewCountersunk Then
            rf.SecondaryIMateName = If(b.SeatiMateName, "").Trim()
        Else
            rf.SecondaryIMateName = ""
        End If

        ' For example, a dowel with a 6 mm diameter gets the debug name "MANUAL_RESOLVED_Dowel_6".
        rf.DebugName = "MANUAL_RESOLVED_" & item.Role.ToString() & "_" & rf.PrimaryNormalized

        Dim fam As Inventor.ContentFamily = ResolveJoinContentFamilyForBinding(b)
        If fam Is Nothing Then
            ManualInsertLog("BuildManualJoinResolvedFastener | family NOT FOUND | binding=" & compactBindingName)
            Return Nothing
        End If

        rf.ResolvedFamily = fam
        rf.HasResolvedFamily = True
        ' The resolved family names are copied from the binding row rather than read from fam,
        ' which the nut path does differently.
        rf.ResolvedFamilyDisplayName = rf.FamilyDisplayName
        rf.ResolvedFamilyInternalName = rf.FamilyInternalName

        ' The catalog lookup reads the family together with the fields already filled on rf, such
        ' as PrimaryNormalized and LengthColumnName. Those fields must be set before this call.
        ' Here RequiredLengthMm is only written to the log.
        rf.CatalogMatch = ResolveJoinBestCatalogMatch(fam, rf)
        If rf.CatalogMatch Is Nothing Then
            ManualInsertLog("BuildManualJoinResolvedFastener | catalog match NOT FOUND | role=" & item.Role.ToString() &
                        " | primary=" & rf.PrimaryNormalized &
                        " | requiredL=" & item.RequiredLengthMm.ToString("0.###", CultureInfo.InvariantCulture))
            Return Nothing
        End If

        rf.CatalogLengthMm = rf.CatalogMatch.LengthMm

        ' On success this call leaves PurchasedFilePath set, and the OK log below reads it.
        If Not EnsureJoinPurchasedFileForResolvedFastener(rf) Then
            ManualInsertLog("BuildManualJoinResolvedFastener | purchased file FAILED | " & rf.DebugName)
            Return Nothing
        End If

        ManualInsertLog("BuildManualJoinResolvedFastener | OK | role=" & item.Role.ToString() &
                    " | binding=" & rf.BindingDisplayName &
                    " | primary=" & rf.PrimaryNormalized &
                    " | row=" & rf.CatalogMatch.RowIndex.ToString() &
                    " | catalogL=" & rf.CatalogLengthMm.ToString("0.###", CultureInfo.InvariantCulture) &
                    " | file=" & rf.PurchasedFilePath)
        Return rf

    End Function

    ''' <summary>
    ''' The edge diameter is in millimetres, but the resolver is queried in centimetres, so 9.0 mm
    ''' is looked up as 0.9. The exact pass runs first, then the range pass. resolvedFromRange tells
    ''' the caller which pass produced the result. All outputs are cleared up front, so a False
    ''' return leaves empty strings and zero.
    ''' </summary>
    Private Function TryResolveManualNominalFromClearanceEdge(edgeDiameterMm As Double,
                                                          resolver As HoleMapResolver,
                                                          ByRef threadText As String,
                                                          ByRef nominalMm As Double,
                                                          ByRef holeType As String,
                                                          ByRef resolvedFromRange As Boolean) As Boolean
        threadText = ""
        nominalMm = 0.0
        holeType = ""
        resolvedFromRange = False

        If resolver Is Nothing Then Return False
        ' Zero or negative diameters are rejected before the resolver is called.
        If edgeDiameterMm <= 0.0 Then Return False

        Dim lookupCm As Double = edgeDiameterMm / 10.0

        Dim rrExact As HoleResolveResult = resolver.Resolve(lookupCm, False)
        If TryUseManualClearanceResolveResult(rrExact, edgeDiameterMm, threadText, nominalMm, holeType) Then
            resolvedFromRange = False
            Return True
        End If

        Dim rrRange As HoleResolveResult = resolver.Resolve(lookupCm, True)
        If TryUseManualClearanceResolveResult(rrRange, edgeDiameterMm, threadText, nominalMm, holeType) Then
            resolvedFromRange = True
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Accepts a THROUGH result from either pass. THREADED and SPECIAL_GWINT results count only
    ''' when the lookup was exact. Any other hole type, or a blank spec, is refused.
    ''' </summary>
    Private Function TryUseManualClearanceResolveResult(rr As HoleResolveResult,
                                                    edgeDiameterMm As Double,
                                                    ByRef threadText As String,
                                                    ByRef nominalMm As Double,
                                                    ByRef holeType As String) As Boolean
        ' Outputs are cleared so a refused result cannot leave values from an earlier call in the
        ' caller's variables.
        threadText = ""
        nominalMm = 0.0
        holeType = ""

        If rr Is Nothing Then Return False

        Dim ht As String = NormalizeManualToken(If(rr.HoleType, ""))
        Dim spec As String = NormalizeManualSpec(If(rr.Spec, ""))
        If String.IsNullOrWhiteSpace(spec) Then Return False

        Dim isThrough = String.Equals(ht, "THROUGH", StringComparison.OrdinalIgnoreCase)
        Dim isThreadedExactMatch = rr.IsExact AndAlso
                               (String.Equals(ht, "THREADED", StringComparison.OrdinalIgnoreCase) OrElse
                                String.Equals(ht, "SPECIAL_GWINT", StringComparison.OrdinalIgnoreCase))

        If Not isThrough AndAlso Not isThreadedExactMatch Then Return False

        ' The edge diameter is passed along with the spec. A non-positive result means no usable
        ' nominal size, so the result is refused.
        Dim nominalMmResolved As Double = ResolveManualNominalDiameterFromSpec(spec, edgeDiameterMm)
        If nominalMmResolved <= 0.0 Then Return False

        ' A spec that does not already start with M is rewritten from the nominal size, e.g. 8
        ' becomes "M8" and 8.5 becomes "M8.5". The spec is then upper-cased on output.
        If Not spec.StartsWith("M", StringComparison.OrdinalIgnoreCase) Then
            spec = "M" & nominalMmResolved.ToString("0.###", CultureInfo.InvariantCulture)
        End If

        holeType = ht
        threadText = spec.ToUpperInvariant
        nominalMm = nominalMmResolved

        ' Only exact threaded matches are logged; accepted THROUGH results pass silently.
        If isThreadedExactMatch Then
            ManualInsertLog("HARDWARE EDGE RESOLVE | exact thread accepted | edgeDiaMm=" & edgeDiameterMm.ToString("0.###", CultureInfo.InvariantCulture) &
                        " | holeType=" & ht &
                        " | spec=" & threadText)
        End If

        Return True
    End Function

    ''' <summary>
    ''' A resolved part counts as insertable only when it has both a non-blank purchased file path
    ''' and a non-blank primary iMate name. The plan builders check this before building a plan.
    ''' </summary>
    Private Function IsManualResolvedFastenerUsable(resolved As RoboJoinResolvedFastener) As Boolean
        If resolved Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(If(resolved.PurchasedFilePath, "").Trim()) Then Return False
        If String.IsNullOrWhiteSpace(If(resolved.PrimaryIMateName, "").Trim()) Then Return False
        Return True
    End Function


    ''' <summary>
    ''' A planar seat face wins over a cone seat face when both are set. Nothing is returned when
    ''' neither is set.
    ''' </summary>
    Private Function ResolveManualDirectSeatFace(item As RoboManualResolvedMount) As Inventor.FaceProxy
        If item Is Nothing OrElse item.Mount Is Nothing Then Return Nothing

        If item.Mount.PlanarSeatFace IsNot Nothing Then
            Return item.Mount.PlanarSeatFace
        End If

        If item.Mount.ConeSeatFace IsNot Nothing Then
            Return item.Mount.ConeSeatFace
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Picks the washer binding named on the item and resolves the catalog washer by the item's
    ''' nominal diameter. The plan has no thread designation, and its length is the washer's axial
    ''' stack.
    ''' </summary>
    Private Function BuildManualWasherInsertPlan(ctx As RoboHoleExecutionContext,
                                             item As RoboManualResolvedMount,
                                             index As Integer) As RoboJoinInsertPlan
        If item Is Nothing OrElse item.Mount Is Nothing Then Return Nothing

        Dim washerBinding As FastenerBindingRow =
        ResolveJoinSelectedWasherBindingCore(item.BindingDisplayName, "MANUAL WASHER")

        If washerBinding Is Nothing Then Return Nothing

        Dim targetDiameter = item.NominalDiameterMm
        Dim resolvedWasher As RoboJoinResolvedFastener =
        BuildJoinSelectedResolvedWasherByDiameter(washerBinding, targetDiameter, "MANUAL_WASHER_" & item.SpecText, "MANUAL WASHER RESOLUTION")

        If Not IsManualResolvedFastenerUsable(resolvedWasher) Then
            ManualInsertLog("MANUAL WASHER | resolvedWasher invalid")
            Return Nothing
        End If

        Dim planWasher As New RoboJoinInsertPlan()
        planWasher.FastenerKind = RoboJoinInsertFastenerKind.Washer
        planWasher.ConnectionType = RoboJoinInsertConnectionType.Washer
        planWasher.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        planWasher.FilePath = If(resolvedWasher.PurchasedFilePath, "").Trim()
        planWasher.ThreadDesignation = ""
        planWasher.DiameterMm = item.NominalDiameterMm
        ' The length is clamped to a positive minimum, so a washer with a zero stack height still
        ' gets 0.001 mm.
        planWasher.LengthMm = Math.Max(0.001, resolvedWasher.AxialStackMm)
        planWasher.FitName = ""
        planWasher.InsertRefEdge = item.Mount.InsertRefEdge
        planWasher.SeatFace = ResolveManualDirectSeatFace(item)
        planWasher.PrimaryIMateName = If(resolvedWasher.PrimaryIMateName, "").Trim()
        planWasher.SecondaryIMateName = If(resolvedWasher.SecondaryIMateName, "").Trim()
        planWasher.LiveLogicalSide = RoboJoinLogicalSide.SideA
        ' The plan's debug name uses the item index, while the resolved washer is tagged with the
        ' spec text.
        planWasher.DebugName = "MANUAL_WASHER_" & index.ToString()

        Return planWasher
    End Function

    ''' <summary>
    ''' Resolves a nut by matching the item's thread text against every row of the binding's family
    ''' snapshot. The lowest matching row index is chosen. The binding must have kind "Nut",
    ''' compared case-insensitively.
    ''' </summary>
    Private Function BuildManualResolvedNutByThread(item As RoboManualResolvedMount,
                                                debugName As String,
                                                logCaption As String) As RoboJoinResolvedFastener
        If item Is Nothing Then Return Nothing

        Dim requestedThreadRaw As String = If(item.SpecText, "").Trim()
        If String.IsNullOrWhiteSpace(requestedThreadRaw) Then Return Nothing

        Dim bind As FastenerBindingRow = ResolveJoinBindingByDisplayName(item.BindingDisplayName)
        If bind Is Nothing Then
            ManualInsertLog(logCaption & " | binding not found | " & item.BindingDisplayName)
            Return Nothing
        End If

        If Not String.Equals(If(bind.Kind, "").Trim(), "Nut", StringComparison.OrdinalIgnoreCase) Then
            ManualInsertLog(logCaption & " | binding is not Nut | kind=" & bind.Kind)
            Return Nothing
        End If

        Dim snap As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(bind)
        If Not IsJoinFamilySnapshotUsable(snap) Then
            ManualInsertLog(logCaption & " | snapshot unusable")
            Return Nothing
        End If

        ' The requested thread is normalized by the same binding-specific rules used for the
        ' snapshot rows below, so the string comparison compares like with like.
        Dim requestedPrimaryNormalized As String =
            NormalizeJoinCatalogPrimaryRawForBinding(bind, requestedThreadRaw)
        If String.IsNullOrWhiteSpace(requestedPrimaryNormalized) Then
            ManualInsertLog(logCaption & " | requestedPrimaryNormalized empty | thread=" & requestedThreadRaw)
            Return Nothing
        End If

        Dim possible As New List(Of RoboJoinCatalogMatch)()

        For Each row As FastenerFamilyRowSnapshotDto In snap.Rows
            If row Is Nothing Then Continue For

            Dim cm As RoboJoinCatalogMatch =
            BuildJoinCatalogPrimaryOnlyMatchFromSnapshotRowForBinding(row, bind)
            If cm Is Nothing Then Continue For

            If String.Equals(If(cm.PrimaryNormalized, ""),
                         requestedPrimaryNormalized, StringComparison.OrdinalIgnoreCase) Then
                possible.Add(cm)
            End If
        Next

        ' Sorting by row index makes the earliest catalog row win when several rows share a
        ' thread, e.g. rows 7 and 3 both matching M10 select row 3.
        possible = possible.
        Where(Function(x) x IsNot Nothing).
        OrderBy(Function(x) x.RowIndex).
        ToList()

        Dim bestMatch As RoboJoinCatalogMatch = possible.FirstOrDefault()

        ManualInsertLog(logCaption & " | binding=" & bind.DisplayName &
                    " | thread=" & requestedThreadRaw &
                    " | primaryNorm=" & requestedPrimaryNormalized &
                    " | candidates=" & possible.Count.ToString() &
                    " | selectedRow=" & If(bestMatch Is Nothing, "-", bestMatch.RowIndex.ToString()))

        If bestMatch Is Nothing Then Return Nothing

        Dim rf As New RoboJoinResolvedFastener()
        rf.Binding = bind
        rf.ConnectionType = RoboJoinInsertConnectionType.Nut
        rf.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        rf.BindingDisplayName = If(bind.DisplayName, "").Trim()
        rf.BindingKind = If(bind.Kind, "").Trim()
        rf.FamilyDisplayName = If(bind.FamilyDisplayName, "").Trim()
        rf.FamilyFullPath = If(bind.FamilyFullPath, "").Trim()
        rf.FamilyInternalName = If(bind.FamilyInternalName, "").Trim()
        rf.FamilyContentIdentifier = If(bind.FamilyContentIdentifier, "").Trim()
        rf.PrimaryColumnName = If(bind.PrimaryColumnName, "").Trim()
        ' Nuts have no length column. CatalogLengthMm is fixed at 1.0, and that value becomes the
        ' plan's LengthMm.
        rf.LengthColumnName = ""
        rf.CatalogMatch = bestMatch
        rf.PrimaryNormalized = requestedPrimaryNormalized
        rf.CatalogLengthMm = 1.0
        rf.PrimaryIMateName = If(bind.InsertiMateName, "").Trim()
        ' Unlike screws, where only countersunk types carry a seat iMate, nuts always take the
        ' binding's seat iMate as the secondary name.
        rf.SecondaryIMateName = If(bind.SeatiMateName, "").Trim()
        rf.DebugName = debugName

        Dim fam As ContentFamily = ResolveJoinContentFamilyForBinding(bind)
        ' A missing family returns Nothing here without a log entry, unlike the screw path.
        If fam Is Nothing Then Return Nothing

        rf.ResolvedFamily = fam
        rf.HasResolvedFamily = True

        ' Each family property read is wrapped so that a failing read leaves an empty name instead
        ' of aborting the resolution.
        Try
            rf.ResolvedFamilyDisplayName = If(fam.DisplayName, "").Trim()
        Catch
            rf.ResolvedFamilyDisplayName = ""
        End Try

        Try
            rf.ResolvedFamilyInternalName = If(fam.InternalName, "").Trim()
        Catch
            rf.ResolvedFamilyInternalName = ""
        End Try

        ' A failed purchased-file step also returns Nothing without logging. The plan builder then
        ' reports the nut as invalid.
        If Not EnsureJoinPurchasedFileForResolvedFastener(rf) Then Return Nothing

        Return rf
    End Function

    ''' <summary>
    ''' Builds the nut plan from the thread-resolved nut. It is seated on the same face the washer
    ''' plan uses, and the live side is fixed to SideA.
    ''' </summary>
    Private Function BuildManualNutInsertPlan(ctx As RoboHoleExecutionContext,
                                              item As RoboManualResolvedMount,
                                              index As Integer) As RoboJoinInsertPlan
        If item Is Nothing OrElse item.Mount Is Nothing Then Return Nothing

        Dim resolvedNut As RoboJoinResolvedFastener =
            BuildManualResolvedNutByThread(item, "MANUAL_NUT_" & item.SpecText, "MANUAL NUT RESOLUTION")
        If Not IsManualResolvedFastenerUsable(resolvedNut) Then
            ManualInsertLog("MANUAL NUT | resolvedNut invalid")
            Return Nothing
        End If

        Dim planNut As New RoboJoinInsertPlan()
        planNut.FastenerKind = RoboJoinInsertFastenerKind.Nut
        planNut.ConnectionType = RoboJoinInsertConnectionType.Nut
        planNut.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        planNut.FilePath = If(resolvedNut.PurchasedFilePath, "").Trim()
        ' The thread designation is the item's spec text as given, not the normalized primary key
        ' used for the catalog match.
        planNut.ThreadDesignation = item.SpecText
        planNut.DiameterMm = item.NominalDiameterMm
        planNut.LengthMm = Math.Max(0.001, resolvedNut.CatalogLengthMm)
        planNut.FitName = ""
        planNut.InsertRefEdge = item.Mount.InsertRefEdge
        planNut.SeatFace = ResolveManualDirectSeatFace(item)
        planNut.PrimaryIMateName = If(resolvedNut.PrimaryIMateName, "").Trim()
        planNut.SecondaryIMateName = If(resolvedNut.SecondaryIMateName, "").Trim()
        planNut.LiveLogicalSide = RoboJoinLogicalSide.SideA
        planNut.DebugName = "MANUAL_NUT_" & index.ToString()

        Return planNut
    End Function


#End Region

End Class
