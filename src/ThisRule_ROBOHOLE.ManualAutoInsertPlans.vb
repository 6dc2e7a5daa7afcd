' Turns manually picked mount points into inserted standard parts, in two stages.
' ResolveManualAutoScrewMount looks up a mount's diameter in a hole map and assigns a fastener
' role: countersunk screw, dowel or standard screw. ExecuteManualAutoInsertPlans takes the
' resolved mounts in order. For each one it builds a session hole and a join fastener request,
' resolves a catalog part, builds an insert plan and executes it. Diameters are carried in
' millimetres, while Inventor geometry and the hole-map lookup use centimetres, so values are
' divided or multiplied by 10 (radius by 20) where they cross over. Every failure is reported
' through ErrorText, the insert log or a user message rather than thrown.
Imports Inventor
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' The result always carries Mount and the edge diameter, even when it returns early, so
    ''' callers can report which mount failed; a non-empty ErrorText marks the failure. The role is
    ''' chosen in a fixed priority: a cone seat first, then a dowel hole type, then THROUGH.
    ''' THREADED and any other type are rejected.
    ''' </summary>
    Private Function ResolveManualAutoScrewMount(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal mount As RoboManualMountPoint,
    ByVal resolver As HoleMapResolver) As RoboManualResolvedMount

        Dim resolvedMount As New RoboManualResolvedMount()
        resolvedMount.Mount = mount
        resolvedMount.EdgeDiameterMm = mount.DiameterMm


        ' A zero or negative length is treated as a missing length limit, and resolution stops
        ' before the hole map is consulted.
        Dim requiredLen As Double = GetManualMountRequiredLengthMm(mount)
        If requiredLen <= 0.0 Then
            resolvedMount.ErrorText = "brak limitu długości AUTO ŚRUBY"
            Return resolvedMount
        End If
        resolvedMount.RequiredLengthMm = requiredLen

        If resolver Is Nothing Then
            resolvedMount.ErrorText = "resolver = Nothing"
            Return resolvedMount
        End If


        ' The hole map is queried in centimetres, for example a 6.6 mm mount becomes 0.66 cm.
        Dim diaCm As Double = mount.DiameterMm / 10.0

        Dim rr As HoleResolveResult = resolver.Resolve(diaCm, False)

        Dim holeMapResult As HoleResolveResult = rr


        Dim resolvedFromRange As Boolean = False

        ' The second lookup, with True, runs only when the first result is missing or not exact.
        ' If the fallback is not accepted, a non-exact first result is still used below.
        If holeMapResult Is Nothing OrElse Not holeMapResult.IsExact Then
            Dim rrThru As HoleResolveResult = resolver.Resolve(diaCm, True)

            ' The fallback is taken only as a range match: it must be non-exact, typed THROUGH and
            ' carry a non-blank spec. Taking it sets ResolvedFromRange.
            Dim isThroughFallback As Boolean =
            (rrThru IsNot Nothing) AndAlso
            (Not rrThru.IsExact) AndAlso
            String.Equals(If(rrThru.HoleType, ""), "THROUGH", StringComparison.OrdinalIgnoreCase) AndAlso
            (Not String.IsNullOrWhiteSpace(rrThru.Spec))

            If isThroughFallback Then
                holeMapResult = rrThru
                resolvedFromRange = True
            End If
        End If

        If holeMapResult Is Nothing Then
            resolvedMount.ErrorText = "hole map returned Nothing"
            Return resolvedMount
        End If

        ' Both values are normalised before any comparison, so " through " matches "THROUGH" and a
        ' spec such as "m6 × 20" becomes "M6x20".
        Dim holeTypeNorm As String = NormalizeManualToken(If(holeMapResult.HoleType, ""))
        Dim specNorm As String = NormalizeManualSpec(If(holeMapResult.Spec, ""))

        Dim isDowel As Boolean = IsManualHoleMapDowel(holeTypeNorm)
        Dim isThrough As Boolean = String.Equals(holeTypeNorm, "THROUGH", StringComparison.OrdinalIgnoreCase)
        Dim isThreaded As Boolean =
        String.Equals(holeTypeNorm, "THREADED", StringComparison.OrdinalIgnoreCase) OrElse
        String.Equals(holeTypeNorm, "SPECIAL_GWINT", StringComparison.OrdinalIgnoreCase)

        resolvedMount.HoleType = holeTypeNorm
        resolvedMount.SpecText = specNorm
        resolvedMount.ResolvedFromRange = resolvedFromRange

        ' The cone seat is checked before the hole type, so a countersunk mount becomes a
        ' countersunk screw even when the map reports a dowel or threaded hole. Concatenating with
        ' "" turns a Nothing binding name into an empty string before Trim.
        If mount.HasConeSeat Then
            resolvedMount.Role = RoboManualFastenerRole.CountersunkScrew
            resolvedMount.BindingDisplayName = (ctx.Req.ManualInsertCountersunkScrewBindingDisplayName & "").Trim()
            resolvedMount.NominalDiameterMm = ResolveManualNominalDiameterFromSpec(specNorm, mount.DiameterMm)
            resolvedMount.RequiredLengthMm = requiredLen
            Return resolvedMount
        End If

        If isDowel Then
            resolvedMount.Role = RoboManualFastenerRole.Dowel
            resolvedMount.BindingDisplayName = (ctx.Req.ManualInsertDowelBindingDisplayName & "").Trim()
            ' Dowels take their size from the hole-map key diameter rather than from the spec
            ' text.
            resolvedMount.NominalDiameterMm = ResolveManualDowelDiameterMm(holeMapResult, mount.DiameterMm)
            resolvedMount.RequiredLengthMm = requiredLen
            Return resolvedMount
        End If

        If isThrough Then
            resolvedMount.Role = RoboManualFastenerRole.StandardScrew
            resolvedMount.BindingDisplayName = (ctx.Req.ManualInsertScrewBindingDisplayName & "").Trim()
            resolvedMount.NominalDiameterMm = ResolveManualNominalDiameterFromSpec(specNorm, mount.DiameterMm)
            resolvedMount.RequiredLengthMm = requiredLen
            Return resolvedMount
        End If

        ' A threaded hole cannot receive any of the three roles this method assigns, so it is
        ' reported as an error instead of being guessed.
        If isThreaded Then
            resolvedMount.ErrorText = "wskazano tor gwintu, a AUTO ŚRUBY oczekuje otworu przelotowego / stożka / kołka"
            Return resolvedMount
        End If

        resolvedMount.ErrorText = "nierozpoznany HoleType=" & holeTypeNorm & " | spec=" & specNorm
        Return resolvedMount
    End Function

    ''' <summary>
    ''' The input is normalised again, so raw text may be passed in. Any token containing "KOLEK"
    ''' counts as a dowel, which also covers the two exact matches.
    ''' </summary>
    Private Function IsManualHoleMapDowel(ByVal holeTypeNorm As String) As Boolean
        Dim t As String = NormalizeManualToken(holeTypeNorm)
        Return (
            String.Equals(t, "SPECIAL_KOLEK", StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(t, "KOLEK", StringComparison.OrdinalIgnoreCase) OrElse
            t.Contains("KOLEK")
        )
    End Function

    ''' <summary>
    ''' Spaces and tabs are removed everywhere, not only at the ends, so "special gwint" becomes
    ''' "SPECIALGWINT" and does not equal "SPECIAL_GWINT".
    ''' </summary>
    Private Function NormalizeManualToken(ByVal raw As String) As String
        Return (raw & "").Trim().Replace(" ", "").Replace(vbTab, "").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Upper-casing comes first, then both "×" and "X" are turned into lower-case "x" and a comma
    ''' becomes a dot. For example "m6 X 8,5" becomes "M6x8.5".
    ''' </summary>
    Private Function NormalizeManualSpec(ByVal raw As String) As String
        Dim s As String = (raw & "").Trim().ToUpperInvariant()
        s = s.Replace(" ", "")
        s = s.Replace(","c, "."c)
        s = s.Replace("×", "x")
        s = s.Replace("X", "x")
        Return s
    End Function

    ''' <summary>
    ''' Returns the first positive number parsed from the spec, for example 6 from "M6x20".
    ''' Otherwise it returns the fallback clamped at zero and rounded to 3 decimals away from zero,
    ''' so 6.6005 becomes 6.601.
    ''' </summary>
    Private Function ResolveManualNominalDiameterFromSpec(ByVal specText As String, ByVal fallbackMm As Double) As Double
        Dim d As Double = 0.0#
        If TryParseManualDiameterMm(specText, d) AndAlso d > 0.0# Then
            Return d
        End If
        Return Math.Round(Math.Max(0.0#, fallbackMm), 3, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' The key diameter is read as centimetres and converted, so 0.8 gives 8 mm. An exception while
    ''' reading it is swallowed and the fallback path runs instead.
    ''' </summary>
    Private Function ResolveManualDowelDiameterMm(ByVal rr As HoleResolveResult, ByVal fallbackMm As Double) As Double
        Try
            If rr IsNot Nothing AndAlso rr.KeyDiameter > 0.0# Then
                Return Math.Round(rr.KeyDiameter * 10.0#, 3, MidpointRounding.AwayFromZero)
            End If
        Catch
        End Try

        Return Math.Round(Math.Max(0.0#, fallbackMm), 3, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Accepts any object, so numbers are converted with the invariant culture first. "MM", "Ø" and
    ''' then single "M" are stripped. Then only the first run of digits, dots and minus signs is
    ''' kept: leading non-numeric characters are skipped and the first non-numeric character after
    ''' the run ends it. Traces: "M6x20" gives "6X20", then 6. "Ø8,5 mm" gives "8.5", then 8.5.
    ''' Zero, negative and unparsable runs return False with mm left at 0.
    ''' </summary>
    Private Function TryParseManualDiameterMm(ByVal rawValue As Object, ByRef mm As Double) As Boolean
        mm = 0.0#
        If rawValue Is Nothing Then Return False

        Dim s As String = ""
        Try
            s = Convert.ToString(rawValue, Globalization.CultureInfo.InvariantCulture)
        Catch
            s = ""
        End Try

        If String.IsNullOrWhiteSpace(s) Then Return False

        s = s.Trim().ToUpperInvariant()
        s = s.Replace(",", ".")
        s = s.Replace("MM", "")
        s = s.Replace("Ø", "")
        s = s.Replace("M", "")
        s = s.Trim()

        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In s
            If Char.IsDigit(ch) OrElse ch = "."c OrElse ch = "-"c Then
                sb.Append(ch)
            ElseIf sb.Length > 0 Then
                Exit For
            End If
        Next

        Dim v As Double = 0.0#
        If Double.TryParse(
        sb.ToString(),
        Globalization.NumberStyles.Float,
        Globalization.CultureInfo.InvariantCulture,
        v) Then

            If v > 0.0# Then
                mm = v
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' Maps each role to a fixed English name; a value not listed yields "Unknown".
    ''' </summary>
    Private Function ManualRoleText(ByVal role As RoboManualFastenerRole) As String
        Select Case role
            Case RoboManualFastenerRole.StandardScrew
                Return "StandardScrew"
            Case RoboManualFastenerRole.CountersunkScrew
                Return "CountersunkScrew"
            Case RoboManualFastenerRole.Dowel
                Return "Dowel"
            Case RoboManualFastenerRole.Washer
                Return "Washer"
            Case RoboManualFastenerRole.Nut
                Return "Nut"
            Case RoboManualFastenerRole.ThreadInsert
                Return "ThreadInsert"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Each item goes through request, part resolution, plan and execution. A failure in the first
    ''' three stages skips only that item, with a log line and a user message. A failed execution
    ''' stops the whole run and returns False. Returns True only if at least one item was inserted.
    ''' </summary>
    Private Function ExecuteManualAutoInsertPlans(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal items As List(Of RoboManualResolvedMount)) As Boolean

        If ctx Is Nothing OrElse ctx.Req Is Nothing Then
            AddManualInsertUserMessage("Brak kontekstu wykonania INSERT.")
            Return False
        End If

        If items Is Nothing OrElse items.Count = 0 Then
            AddManualInsertUserMessage("Nie rozpoznano żadnych normaliów do wstawienia.")
            Return False

        End If

        ManualInsertLogSep("CC INSERT START")
        ManualInsertLog("items=" & items.Count.ToString())

        Try
            ' Catalog resolution caches are reset once per run, before any item is resolved. A
            ' failure to reset is ignored.
            ResetJoinCatalogResolutionRuntimeCaches()
        Catch
        End Try

        ' These shared fields are cleared at the start of every run, so nothing from an earlier
        ' run is carried into this one.
        _joinNormaliaBrowserPane = Nothing
        _joinNormaliaBrowserFolder = Nothing

        Dim insertedAny As Boolean = False
        Dim idx As Integer = 0

        For Each item As RoboManualResolvedMount In items
            ' The 1-based idx appears in every message and is passed on to the builders, which put
            ' it into the debug names and session ids.
            idx += 1

            If item Is Nothing OrElse Not item.IsValid Then
                ManualInsertLog("CC INSERT [" & idx.ToString() & "] skip: invalid resolved item")
                AddManualInsertUserMessage("[" & idx.ToString() & "] Pominięto pozycję: niepoprawne dane rozpoznanego normalium.")
                Continue For
            End If

            Dim fastenerRequest As RoboJoinFastenerRequest =
            BuildManualJoinFastenerRequest(item, idx)

            If fastenerRequest Is Nothing OrElse Not fastenerRequest.IsValid() Then
                ManualInsertLog("CC INSERT [" & idx.ToString() & "] FAIL: fastener request invalid")
                AddManualInsertUserMessage("[" & idx.ToString() & "] Nie udało się zbudować żądania wstawienia dla " & item.Role.ToString() & " " & item.SpecText & ".")
                Continue For
            End If

            Dim resolved As RoboJoinResolvedFastener = Nothing
            ' Fitted-screw mode uses a separate resolver that also receives the index. Every other
            ' mode uses the generic join resolver.
            If ctx.Req.ManualInsertMode = RoboManualInsertMode.FittedScrews Then
                resolved = BuildManualFittedScrewResolvedFastener(item, idx, fastenerRequest)
            Else
                resolved = BuildManualJoinResolvedFastener(item, fastenerRequest)
            End If

            If resolved Is Nothing Then
                ManualInsertLog("CC INSERT [" & idx.ToString() & "] FAIL: resolved = Nothing")

                AddManualInsertUserMessage("[" & idx.ToString() & "] Nie znaleziono pasującego elementu Content Center dla " & item.Role.ToString() & " | spec=" & item.SpecText & " | Ø=" & item.NominalDiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " | L=" & item.RequiredLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & ".")

                Continue For
            End If

            Dim plan As RoboJoinInsertPlan =
            BuildSingleJoinInsertPlanFromResolvedFastener(ctx, resolved)

            If plan Is Nothing Then
                ManualInsertLog("CC INSERT [" & idx.ToString() & "] FAIL: plan = Nothing")
                AddManualInsertUserMessage("[" & idx.ToString() & "] Element został znaleziony w Content Center, ale nie udało się przygotować planu wstawienia.")
                Continue For
            End If

            If Not plan.IsValid() Then
                ManualInsertLog("CC INSERT [" & idx.ToString() & "] FAIL: plan invalid | kind=" & plan.FastenerKind.ToString() & " | conn=" & plan.ConnectionType.ToString() & " | file=" & plan.FilePath & " | thread=" & plan.ThreadDesignation & " | dia=" & plan.DiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " | L=" & plan.LengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " | hasEdge=" & (plan.InsertRefEdge IsNot Nothing).ToString() & " | hasSeat=" & (plan.SeatFace IsNot Nothing).ToString() & " | iMate=" & plan.PrimaryIMateName)

                AddManualInsertUserMessage("[" & idx.ToString() & "] Element został znaleziony, ale plan wstawienia jest niepoprawny. Sprawdź iMate, krawędź bazową oraz binding.")
                Continue For
            End If

            ManualInsertLog(
            "CC INSERT [" & idx.ToString() & "] PLAN | role=" & item.Role.ToString() &
            " | file=" & plan.FilePath &
            " | dia=" & plan.DiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | L=" & plan.LengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
            " | conn=" & plan.ConnectionType.ToString()
        )


            ' The assembly is refreshed before each insertion except the first, and once more
            ' after the loop. Refresh errors are ignored.
            If insertedAny Then
                Try
                    UpdateJoinAssemblySafe()
                Catch
                End Try
            End If

            ' Stops at the first failed insertion. The remaining items are not attempted, and the
            ' update after the loop is skipped.
            If Not ExecuteSingleJoinInsertPlan(ctx, plan) Then
                ManualInsertLog("CC INSERT [" & idx.ToString() & "] FAIL: ExecuteSingleJoinInsertPlan")
                AddManualInsertUserMessage("[" & idx.ToString() & "] Nie udało się osadzić normalium w modelu.")
                Return False
            End If

            insertedAny = True
        Next

        If insertedAny Then
            Try
                UpdateJoinAssemblySafe()
            Catch
            End Try
        End If

        ' When every item was skipped, the user is told that nothing was inserted, and False is
        ' returned.
        If Not insertedAny Then
            AddManualInsertUserMessage("Żadne normalium nie zostało wstawione.")
        End If

        ManualInsertLog("CC INSERT DONE | executedAny=" & insertedAny.ToString())
        Return insertedAny

    End Function

    ''' <summary>
    ''' Only StandardScrew, CountersunkScrew and Dowel are supported; any other role, or a session
    ''' hole that cannot be built, yields Nothing. The target request and the fastener request are
    ''' filled separately per role and then validated together.
    ''' </summary>
    Private Function BuildManualJoinFastenerRequest(
    ByVal item As RoboManualResolvedMount,
    ByVal index As Integer) As RoboJoinFastenerRequest

        If item Is Nothing Then Return Nothing
        If item.Mount Is Nothing Then Return Nothing

        Dim sh As SessionHole = BuildManualSessionHoleFromResolvedMount(item, index)
        If sh Is Nothing OrElse Not sh.IsValid() Then
            ManualInsertLog("BuildManualJoinFastenerRequest | SessionHole invalid | index=" & index.ToString())
            Return Nothing
        End If

        Dim tr As New RoboJoinTargetHoleRequest()
        tr.SourceSessionHole = sh
        ' The same session hole serves as both source and opposite seed, so the target is the
        ' picked hole itself.
        tr.OppositeSeedSessionHole = sh

        Select Case item.Role

            Case RoboManualFastenerRole.StandardScrew
                tr.Intent = RoboJoinTargetHoleIntent.ClearanceOnTarget
                ' The two screw roles differ only in the clearance hole type token: plain for
                ' standard screws, cone for countersunk ones.
                tr.ClearanceHoleType = "BRAK"
                tr.ThreadDesignation = NormalizeMetricThreadDesignationForInventor(item.SpecText)
                ' Screws use the picked edge diameter for the target, while dowels use their
                ' resolved nominal diameter.
                tr.DiameterMm = item.EdgeDiameterMm

            Case RoboManualFastenerRole.CountersunkScrew
                tr.Intent = RoboJoinTargetHoleIntent.ClearanceOnTarget
                tr.ClearanceHoleType = "STOŻEK"
                tr.ThreadDesignation = NormalizeMetricThreadDesignationForInventor(item.SpecText)
                tr.DiameterMm = item.EdgeDiameterMm

            Case RoboManualFastenerRole.Dowel
                tr.Intent = RoboJoinTargetHoleIntent.DowelOnTarget
                tr.TargetDiameterMm = item.NominalDiameterMm
                tr.TargetFitName = item.SpecText
                tr.DiameterMm = item.NominalDiameterMm

            Case Else
                Return Nothing
        End Select

        ' Every manual target is marked as through, whatever the role.
        tr.IsThrough = True
        tr.DebugName = "MANUAL_TARGET_" & index.ToString()

        Dim fr As New RoboJoinFastenerRequest()
        fr.SourceSessionHole = sh
        fr.TargetRequest = tr

        Select Case item.Role

            Case RoboManualFastenerRole.StandardScrew,
             RoboManualFastenerRole.CountersunkScrew

                fr.Kind = RoboJoinFastenerKind.Screw
                fr.ThreadDesignation = NormalizeMetricThreadDesignationForInventor(item.SpecText)
                fr.NominalDiameterMm = item.NominalDiameterMm

            Case RoboManualFastenerRole.Dowel

                fr.Kind = RoboJoinFastenerKind.Dowel
                fr.ThreadDesignation = ""
                fr.NominalDiameterMm = item.NominalDiameterMm
                fr.TargetDiameterMm = item.NominalDiameterMm

            Case Else
                Return Nothing
        End Select

        fr.GeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        fr.Axis = sh.Axis
        ' Origin and direction are left Nothing when the session hole has no axis.
        fr.InsertionOrigin = If(sh.Axis Is Nothing, Nothing, sh.Axis.Origin)
        fr.InsertionDirection = If(sh.Axis Is Nothing, Nothing, sh.Axis.Direction)
        fr.Seat = BuildJoinSeatInfoFromSessionHole(sh)

        ' Only a required length is set, and IsWindowValid is False, so no length window is given
        ' to catalog resolution.
        Dim requiredCatalogLengthMm As Double = ResolveManualCatalogRequiredLengthMm(item)

        fr.Length = New RoboJoinLengthInfo() With {
        .RequiredLengthMm = requiredCatalogLengthMm,
        .IsWindowValid = False
    }

        fr.DebugName = "MANUAL_FASTENER_" & index.ToString() & "_" & item.Role.ToString()

        ' The request is validated only after every field is filled. An invalid request is logged
        ' with its thread and diameters, and Nothing is returned.
        If Not fr.IsValid() Then
            ManualInsertLog("BuildManualJoinFastenerRequest | INVALID | index=" & index.ToString() & " | role=" & item.Role.ToString() & " | thread=" & fr.ThreadDesignation & " | nominalMm=" & fr.NominalDiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " | targetMm=" & fr.TargetDiameterMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture))
            Return Nothing
        End If

        Return fr
    End Function

    ''' <summary>
    ''' Non-countersunk roles return the stored length clamped at zero. Countersunk screws add the
    ''' part of the cone depth that exceeds the seat reserve. For example, a base of 20 mm, a cone
    ''' depth of 3.3 mm and a reserve of 0.5 mm give 20 + 2.8 = 22.8 mm. A cone no deeper than the
    ''' reserve adds nothing.
    ''' </summary>
    Private Function ResolveManualCatalogRequiredLengthMm(
    ByVal item As RoboManualResolvedMount) As Double

        If item Is Nothing Then Return 0.0#

        Dim baseLengthMm As Double = Math.Max(0.0, item.RequiredLengthMm)

        If item.Role <> RoboManualFastenerRole.CountersunkScrew Then
            Return baseLengthMm
        End If

        Dim coneDepthMm As Double = ResolveManualCountersinkAxialDepthMm(item.Mount)
        Dim reserveMm As Double = Math.Max(0.0, RoboHoleLimitPolicy.CountersunkSeatReserveMm)
        Dim addHeadMm As Double = Math.Max(0.0, coneDepthMm - reserveMm)

        Dim catalogRequiredLengthMm As Double = baseLengthMm + addHeadMm

        ManualInsertLog(
        "MANUAL INSERT countersunk catalog length" &
        " | baseMm=" & baseLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | coneDepthMm=" & coneDepthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | reserveMm=" & reserveMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | addHeadMm=" & addHeadMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
        " | catalogRequiredMm=" & catalogRequiredLengthMm.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    )

        Return catalogRequiredLengthMm
    End Function


    ''' <summary>
    ''' Measures how far the cone rim lies from the mount centre along the axis, in millimetres. The
    ''' rim is the circular cone-face edge with the largest radius. Both centres are projected onto
    ''' the normalised axis, and the difference is taken in absolute value, so the axis sign does
    ''' not matter. For example, a centre at z=0, an axis (0,0,2) and a rim centre at z=0.33 cm give
    ''' 3.3 mm. Any missing input, or a rim that cannot be found, returns 0.
    ''' </summary>
    Private Function ResolveManualCountersinkAxialDepthMm(
    ByVal mount As RoboManualMountPoint) As Double

        If mount Is Nothing Then Return 0.0#
        If mount.ConeSeatFace Is Nothing Then Return 0.0#
        If mount.CenterPoint Is Nothing Then Return 0.0#
        If mount.AxisVector Is Nothing Then Return 0.0#

        Dim ax As Double = mount.AxisVector.X
        Dim ay As Double = mount.AxisVector.Y
        Dim az As Double = mount.AxisVector.Z

        ' A near-zero axis would make the division below blow up, so it returns 0 instead.
        Dim axisLen As Double = Math.Sqrt(ax * ax + ay * ay + az * az)
        If axisLen <= 0.0000001 Then Return 0.0#

        ax /= axisLen
        ay /= axisLen
        az /= axisLen

        ' The hole radius is in centimetres: 6.6 mm / 20 = 0.33 cm.
        Dim cylRadiusCm As Double = Math.Max(0.0, mount.DiameterMm / 20.0)

        Dim coneCenterPt As Inventor.Point = Nothing
        Dim coneRadiusCm As Double = 0.0#

        ' If enumerating the edges throws, the scan stops, but a rim already found is kept.
        Try
            For Each edgeObj As Object In mount.ConeSeatFace.Edges

                Dim ep As EdgeProxy = TryGetManualEdgeProxyFromConeEdgeObject(edgeObj, mount.InsertRefEdge)
                If ep Is Nothing Then Continue For

                Dim pt As Inventor.Point = Nothing
                Dim rCm As Double = 0.0#

                If Not TryGetManualCircularEdgeCenterAndRadius(ep, pt, rCm) Then
                    Continue For
                End If

                If rCm > coneRadiusCm Then
                    coneRadiusCm = rCm
                    coneCenterPt = pt
                End If
            Next
        Catch
        End Try

        If coneCenterPt Is Nothing Then Return 0.0#
        If coneRadiusCm <= 0.0# Then Return 0.0#

        ' A rim radius within 0.001 cm of the hole radius means the largest edge found is the
        ' hole's own circle, so there is no countersink depth to add.
        If cylRadiusCm > 0.0 AndAlso Math.Abs(cylRadiusCm - coneRadiusCm) <= 0.001 Then
            Return 0.0#
        End If

        Dim cylProj As Double = mount.CenterPoint.X * ax + mount.CenterPoint.Y * ay + mount.CenterPoint.Z * az
        Dim coneProj As Double = coneCenterPt.X * ax + coneCenterPt.Y * ay + coneCenterPt.Z * az

        Return Math.Abs(coneProj - cylProj) * 10.0
    End Function

    ''' <summary>
    ''' Returns an edge that is already a proxy as it is. A raw edge is placed into assembly context
    ''' through the occurrence that holds the reference edge. Any missing piece or API failure
    ''' yields Nothing.
    ''' </summary>
    Private Function TryGetManualEdgeProxyFromConeEdgeObject(
    ByVal edgeObj As Object,
    ByVal referenceEdge As EdgeProxy) As EdgeProxy

        If edgeObj Is Nothing Then Return Nothing

        Dim ep As EdgeProxy = TryCast(edgeObj, EdgeProxy)
        If ep IsNot Nothing Then Return ep

        Dim edge3d As Edge = TryCast(edgeObj, Edge)
        If edge3d Is Nothing Then Return Nothing
        If referenceEdge Is Nothing Then Return Nothing

        Dim occ As ComponentOccurrence = Nothing
        Try
            occ = referenceEdge.ContainingOccurrence
        Catch
            occ = Nothing
        End Try

        If occ Is Nothing Then Return Nothing

        Try
            Dim proxyObj As Object = Nothing
            occ.CreateGeometryProxy(edge3d, proxyObj)
            Return TryCast(proxyObj, EdgeProxy)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Requires the reference edge, centre point and axis. Seat-face priority is the cone for
    ''' countersunk screws, otherwise the planar face, with the cone as a last resort. The
    ''' countersink data is filled only for countersunk screws. The hole is returned only if it
    ''' passes its own validity check.
    ''' </summary>
    Private Function BuildManualSessionHoleFromResolvedMount(
    ByVal item As RoboManualResolvedMount,
    ByVal index As Integer) As SessionHole

        If item Is Nothing OrElse item.Mount Is Nothing Then Return Nothing

        Dim mount As RoboManualMountPoint = item.Mount
        If mount.InsertRefEdge Is Nothing Then Return Nothing
        If mount.CenterPoint Is Nothing Then Return Nothing
        If mount.AxisVector Is Nothing Then Return Nothing

        Dim tg As TransientGeometry = ThisApplication.TransientGeometry

        Dim axisDir As UnitVector = Nothing
        ' Any exception while creating the unit vector yields Nothing for the whole session hole.
        Try
            axisDir = tg.CreateUnitVector(mount.AxisVector.X, mount.AxisVector.Y, mount.AxisVector.Z)
        Catch
            axisDir = Nothing
        End Try

        If axisDir Is Nothing Then Return Nothing

        Dim seatFace As FaceProxy = Nothing
        If item.Role = RoboManualFastenerRole.CountersunkScrew Then
            seatFace = mount.ConeSeatFace
        End If
        If seatFace Is Nothing Then
            seatFace = mount.PlanarSeatFace
        End If
        If seatFace Is Nothing Then
            seatFace = mount.ConeSeatFace
        End If
        If seatFace Is Nothing Then Return Nothing

        Dim sh As New SessionHole()
        ' Ids and debug names embed the index, so each item of one run gets distinct names.
        sh.SessionId = "MANUAL_" & index.ToString()
        sh.DebugName = "MANUAL_SH_" & index.ToString() & "_" & item.Role.ToString()
        sh.CaptureSource = "MANUAL_INSERT_EDGE"
        sh.CaptureStage = "MANUAL_INSERT"
        ' Manual holes are always placed on side A.
        sh.LogicalSide = RoboJoinLogicalSide.SideA

        Try
            ' If the occurrence cannot be read, SourceOccurrence is left unset and building
            ' continues.
            sh.SourceOccurrence = mount.InsertRefEdge.ContainingOccurrence
        Catch
        End Try

        sh.SourceTargetFace = seatFace
        sh.Axis = New RoboJoinAxisLine() With {
        .Origin = mount.CenterPoint,
        .Direction = axisDir
    }

        Select Case item.Role

            Case RoboManualFastenerRole.StandardScrew,
             RoboManualFastenerRole.CountersunkScrew

                ' Unlike the fastener request, the session hole stores the spec text as it is,
                ' without the Inventor thread-designation normalisation.
                sh.HoleKind = RoboJoinHoleKind.Clearance
                sh.DiameterMm = item.EdgeDiameterMm
                sh.ThreadDesignation = item.SpecText
                sh.IsThrough = True

            Case RoboManualFastenerRole.Dowel

                sh.HoleKind = RoboJoinHoleKind.Dowel
                sh.DiameterMm = item.NominalDiameterMm
                sh.FitName = item.SpecText
                sh.IsThrough = True

            Case Else
                Return Nothing
        End Select

        sh.InsertRefEdge = mount.InsertRefEdge
        sh.SeatFace = seatFace

        ' The countersink always uses a fixed 90° angle, and the picked edge diameter serves as
        ' its diameter.
        If item.Role = RoboManualFastenerRole.CountersunkScrew Then
            sh.Countersink = New RoboJoinCountersinkData() With {
            .HasCountersink = True,
            .SeatFace = mount.ConeSeatFace,
            .CountersinkDiameterMm = item.EdgeDiameterMm,
            .CountersinkAngleDeg = 90.0
        }
        Else
            sh.Countersink = New RoboJoinCountersinkData() With {
            .HasCountersink = False
        }
        End If

        If Not sh.IsValid() Then Return Nothing
        Return sh
    End Function

End Class
