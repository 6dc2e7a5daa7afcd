' Turns projected join points into hole requests for the target part, groups those requests into
' batches that share one hole definition, and then creates one grouped clearance or tapped hole
' per batch. BuildSingleJoinTargetHoleRequest copies each source session hole and then adjusts it
' by intent and connection kind. BuildJoinTargetHoleBatchKey and BuildJoinTargetHoleBatches then
' merge requests with equal keys, and the grouped executors build each batch's sketch points into
' one ObjectCollection. Blind thread depth is read from the toolbar, the request settings and the
' last GwintFit or PodSrubeFit pre-resolution fields. ExecuteGroupedJoinThreadOnTarget overwrites
' the shared _joinCurrent* fields and always restores them from a snapshot when it exits.
Imports Inventor
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Returns Nothing when the point, its session hole or its sketch point is missing, or when the
    ''' intent is Unknown or not handled. Otherwise it first copies the source hole's flavor,
    ''' diameter, designation and depth fields, and then lets the intent branch override the target
    ''' diameter, fit name, flavor and clearance type.
    ''' </summary>
    Private Function BuildSingleJoinTargetHoleRequest(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal pp As RoboJoinProjectedPoint) As RoboJoinTargetHoleRequest

        If pp Is Nothing Then Return Nothing
        If pp.SessionHole Is Nothing Then Return Nothing
        If pp.SketchPoint Is Nothing Then Return Nothing

        Dim sourceHole As SessionHole = pp.SessionHole
        ' Resolved once here and reused by the clearance, dowel and fit branches to pick the
        ' clearance type and the debug name.
        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
        Dim intent As RoboJoinTargetHoleIntent = ResolveJoinTargetHoleIntent(ctx, sourceHole)

        If intent = RoboJoinTargetHoleIntent.Unknown Then Return Nothing

        Dim req As New RoboJoinTargetHoleRequest()
        req.SourceSessionHole = sourceHole
        req.SourceProjectedPoint = pp
        req.TargetSketchPoint = pp.SketchPoint
        req.Intent = intent
        req.GeometryFlavor = sourceHole.GeometryFlavor
        req.DiameterMm = sourceHole.DiameterMm
        ' An empty string instead of Nothing keeps the later IsNullOrWhiteSpace checks and the
        ' batch key building working on a real string.
        req.ThreadDesignation = If(sourceHole.ThreadDesignation, "")
        ' Set before the intent branches and never changed by them, so any through or blind
        ' decision depends only on the connection kind and the intent.
        req.IsThrough = ResolveJoinTargetRequestIsThrough(ctx, req.Intent)

        req.ThreadDepthMm = sourceHole.ThreadDepthMm
        req.DowelEmbedmentMm = sourceHole.DowelEmbedmentMm
        req.EngagementMm = sourceHole.EngagementMm

        Select Case req.Intent
            Case RoboJoinTargetHoleIntent.ThreadOnTarget
                req.ThreadDesignation = If(sourceHole.ThreadDesignation, "")

                ' With PodSrubeFit the threaded target also gets a fitted counterbore. Its
                ' diameter comes from the screw size or the source diameter, and its fit from the
                ' counterbore fit name, which defaults to H7. The changed flavor later selects the
                ' THREAD_FIT_CBORE key and the counterbore route in
                ' ExecuteGroupedJoinThreadOnTarget.
                If ResolveJoinConnectionKindFromContext(ctx) = RoboJoinConnectionKind.PodSrubeFit Then
                    req.TargetDiameterMm = ResolveJoinPrimaryFitDiameterMm(ctx, sourceHole)
                    req.TargetFitName = ResolveJoinCounterboreFitName(ctx)
                    req.GeometryFlavor = RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore
                    req.DebugName = "JOIN_REQ_THREAD_WITH_FIT_CBORE_FROM_FIT_CLEARANCE"
                Else
                    req.DebugName = "JOIN_REQ_THREAD_FROM_CLEARANCE"
                End If

            Case RoboJoinTargetHoleIntent.ClearanceOnTarget
                req.ThreadDesignation = If(sourceHole.ThreadDesignation, "")

                ' Przelot and PrzelotFit store the literal "BRAK", and other kinds take the
                ' toolbar's clearance type. The type is part of the clearance batch key, so
                ' requests with different types never share a batch.
                Select Case connectionKind
                    Case RoboJoinConnectionKind.Przelot,
                         RoboJoinConnectionKind.PrzelotFit
                        req.ClearanceHoleType = "BRAK"
                    Case Else
                        req.ClearanceHoleType = ResolveJoinClearanceHoleTypeFromToolbar()
                End Select

                If connectionKind = RoboJoinConnectionKind.Przelot Then
                    req.DebugName = "JOIN_REQ_CLEARANCE_FROM_PRZELOT_SOURCE"
                Else
                    req.DebugName = "JOIN_REQ_CLEARANCE_FROM_THREAD"
                End If

            Case RoboJoinTargetHoleIntent.DowelOnTarget
                ' A dowel target keeps the source hole's own diameter and fit name unchanged.
                req.TargetDiameterMm = sourceHole.DiameterMm
                req.TargetFitName = If(sourceHole.FitName, "")

                If connectionKind = RoboJoinConnectionKind.Przelot Then
                    req.DebugName = "JOIN_REQ_DOWEL_THROUGH_FROM_PRZELOT_SOURCE"
                Else
                    req.DebugName = "JOIN_REQ_DOWEL_FROM_DOWEL"
                End If

            Case RoboJoinTargetHoleIntent.FitOnTarget
                ' A fit target always becomes a plain fitted hole, whatever flavor the source hole
                ' had.
                req.GeometryFlavor = RoboJoinHoleGeometryFlavor.FittedPlainHole

                If connectionKind = RoboJoinConnectionKind.PrzelotFit Then
                    req.TargetDiameterMm = ResolveJoinPrimaryFitDiameterMm(ctx, sourceHole)

                    ' Falls back to the source diameter when the resolver yields zero or less.
                    If req.TargetDiameterMm <= 0 Then
                        req.TargetDiameterMm = sourceHole.DiameterMm
                    End If

                    ' A fit name on the source hole wins and is normalized, so " h7 " becomes
                    ' "H7". Only when it is blank does the context's primary fit name, with H7 as
                    ' the default, apply.
                    If Not String.IsNullOrWhiteSpace(sourceHole.FitName) Then
                        req.TargetFitName = sourceHole.FitName.Trim.ToUpperInvariant
                    Else
                        req.TargetFitName = ResolveJoinPrimaryFitName(ctx)
                    End If

                    req.DebugName = "JOIN_REQ_FIT_FROM_PRZELOTFIT_SOURCE"
                Else
                    ' For kinds other than PrzelotFit, the source hole's fit name is ignored, and
                    ' both the diameter and the fit name come from the context settings.
                    req.TargetDiameterMm = ResolveJoinPrimaryFitDiameterMm(ctx, sourceHole)
                    req.TargetFitName = ResolveJoinPrimaryFitName(ctx)
                    req.DebugName = "JOIN_REQ_FIT_FROM_THREAD"
                End If

            Case Else
                ' Any other intent yields no request, as Unknown did above.
                Return Nothing
        End Select

        Return req
    End Function

    ''' <summary>
    ''' The total uses requests.Count, so null and invalid entries still count in it. They are
    ''' reported under invalid and never reach the intent switch. Example: one Nothing entry, one
    ''' valid thread request with a fitted counterbore and one valid clearance request give "target
    ''' requests=3", threadFitCbore=1, clearance=1, invalid=1, and 0 for the rest.
    ''' </summary>
    Private Function BuildJoinTargetHoleRequestSummary(ByVal requests As List(Of RoboJoinTargetHoleRequest)) As String
        If requests Is Nothing OrElse requests.Count = 0 Then
            Return "JOIN MODE: target requests=0"
        End If

        Dim fitCount As Integer = 0
        Dim clearanceCount As Integer = 0
        Dim dowelCount As Integer = 0
        Dim threadCount As Integer = 0
        Dim unknownCount As Integer = 0
        Dim invalidCount As Integer = 0
        Dim threadWithFittedCounterboreCount As Integer = 0

        For Each req As RoboJoinTargetHoleRequest In requests
            If req Is Nothing Then
                invalidCount += 1
                Continue For
            End If

            If Not req.IsValid() Then
                invalidCount += 1
                Continue For
            End If

            Select Case req.Intent
                Case RoboJoinTargetHoleIntent.ThreadOnTarget
                    If req.GeometryFlavor = RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore Then
                        threadWithFittedCounterboreCount += 1
                    Else
                        threadCount += 1
                    End If

                Case RoboJoinTargetHoleIntent.ClearanceOnTarget
                    clearanceCount += 1

                Case RoboJoinTargetHoleIntent.DowelOnTarget
                    dowelCount += 1

                Case RoboJoinTargetHoleIntent.FitOnTarget
                    fitCount += 1

                Case Else
                    unknownCount += 1
            End Select
        Next

        Return "JOIN MODE: target requests=" & requests.Count.ToString() &
               " | thread=" & threadCount.ToString() &
               " | threadFitCbore=" & threadWithFittedCounterboreCount.ToString() &
               " | clearance=" & clearanceCount.ToString() &
               " | dowel=" & dowelCount.ToString() &
               " | fit=" & fitCount.ToString() &
               " | invalid=" & invalidCount.ToString() &
               " | unknown=" & unknownCount.ToString()
    End Function

    ''' <summary>
    ''' The toolbar's ThroughHoles flag wins whenever a toolbar object exists. Otherwise the
    ''' request's ThroughHoles flag is used. An exception from either source is swallowed and the
    ''' next source is tried, and False is the final default.
    ''' </summary>
    Private Function ResolveJoinSideBDepthDrivenThroughFlag(ByVal ctx As RoboHoleExecutionContext) As Boolean
        Try
            If miniToolBar IsNot Nothing Then
                Return miniToolBar.ThroughHoles
            End If
        Catch
        End Try

        Try
            If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing Then
                Return ctx.Req.ThroughHoles
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Decides whether a target request is through or blind. ClearanceOnTarget and FitOnTarget are
    ''' always through, ThreadOnTarget follows the depth-driven flag, and DowelOnTarget is through
    ''' unless insert replacement or PodSrube source mode applies.
    ''' </summary>
    Private Function ResolveJoinTargetRequestIsThrough(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal intent As RoboJoinTargetHoleIntent) As Boolean

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)

        ' Connection kinds that IsPrzelotConnectionKind accepts are through for every intent,
        ' before the intent is even examined.
        If IsPrzelotConnectionKind(connectionKind) Then
            Return True
        End If

        Dim isPodSrube As Boolean = IsJoinSideBSourceModePodSrube(ctx)
        Dim depthDrivenThroughFlag As Boolean = ResolveJoinSideBDepthDrivenThroughFlag(ctx)

        Select Case intent
            Case RoboJoinTargetHoleIntent.ClearanceOnTarget
                Return True

            Case RoboJoinTargetHoleIntent.ThreadOnTarget
                Return depthDrivenThroughFlag

            Case RoboJoinTargetHoleIntent.FitOnTarget
                Return True

            Case RoboJoinTargetHoleIntent.DowelOnTarget
                Dim replaceByInsertEnabled As Boolean = False

                Try
                    ' Insert replacement counts only in the Otwor mode, with
                    ' UseProjectionInsertFasteners set and the Gwint kind. If evaluating this
                    ' throws, it is treated as disabled, so the dowel stays through unless
                    ' PodSrube mode applies.
                    replaceByInsertEnabled =
                    (ctx IsNot Nothing AndAlso
                     ctx.ActiveMode = RoboHoleMode.Otwor AndAlso
                     ctx.Req IsNot Nothing AndAlso
                     ctx.Req.UseProjectionInsertFasteners AndAlso
                     connectionKind = RoboJoinConnectionKind.Gwint)
                Catch
                    replaceByInsertEnabled = False
                End Try

                If replaceByInsertEnabled Then
                    Return depthDrivenThroughFlag
                End If

                If isPodSrube Then
                    Return depthDrivenThroughFlag
                End If

                Return True
        End Select

        ' Reached for Unknown or any intent without a case, giving a blind result.
        Return False
    End Function

    ''' <summary>
    ''' Pulls the first number out of a size text and converts a decimal comma to a point before an
    ''' invariant-culture parse. "M8x1.25" gives 8, and "6,5" gives 6.5. The output is left at 0
    ''' whenever the method returns False.
    ''' </summary>
    Private Function TryParseJoinPrimaryDiameterMmFromSpec(
    ByVal raw As String,
    ByRef diameterMm As Double) As Boolean

        diameterMm = 0.0

        If String.IsNullOrWhiteSpace(raw) Then Return False

        ' Matches digits with an optional single separator and fraction, and only the first
        ' occurrence in the text is used.
        Dim m As Match = Regex.Match(raw, "(\d+(?:[.,]\d+)?)")

        If m Is Nothing OrElse Not m.Success Then Return False

        Dim s As String = m.Groups(1).Value.Replace(","c, "."c)

        Return Double.TryParse(
        s,
        NumberStyles.Float,
        CultureInfo.InvariantCulture,
        diameterMm)
    End Function

    ''' <summary>
    ''' The screw size text of Req.Wz is tried first and accepted only when it parses to a positive
    ''' value. Next comes the session hole's positive diameter, and 0 is returned when neither is
    ''' usable. Example: ScrewSize "M10" gives 10 whatever the source hole's diameter is.
    ''' </summary>
    Private Function ResolveJoinPrimaryFitDiameterMm(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal sh As SessionHole) As Double

        Dim diameterMm As Double = 0.0

        Try
            If ctx IsNot Nothing AndAlso
           ctx.Req IsNot Nothing AndAlso
           ctx.Req.Wz IsNot Nothing Then

                If TryParseJoinPrimaryDiameterMmFromSpec(ctx.Req.Wz.ScrewSize, diameterMm) Then
                    If diameterMm > 0.0 Then
                        Return diameterMm
                    End If
                End If
            End If
        Catch
        End Try

        Try
            If sh IsNot Nothing AndAlso sh.DiameterMm > 0.0 Then
                Return sh.DiameterMm
            End If
        Catch
        End Try

        Return 0.0
    End Function
    ''' <summary>
    ''' Returns the request's primary fit name trimmed and upper-cased, or "H7" when it is blank or
    ''' reading it throws.
    ''' </summary>
    Private Function ResolveJoinPrimaryFitName(ByVal ctx As RoboHoleExecutionContext) As String
        Try
            If ctx IsNot Nothing AndAlso
               ctx.Req IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(ctx.Req.PrimaryFitName) Then
                Return ctx.Req.PrimaryFitName.Trim.ToUpperInvariant
            End If
        Catch
        End Try

        Return "H7"
    End Function

    ''' <summary>
    ''' Same rule as the primary fit name, applied to CounterboreFitName, again with "H7" as the
    ''' default.
    ''' </summary>
    Private Function ResolveJoinCounterboreFitName(ByVal ctx As RoboHoleExecutionContext) As String
        Try
            If ctx IsNot Nothing AndAlso
               ctx.Req IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(ctx.Req.CounterboreFitName) Then
                Return ctx.Req.CounterboreFitName.Trim.ToUpperInvariant
            End If
        Catch
        End Try

        Return "H7"
    End Function

    ''' <summary>
    ''' Only GwintFit and PodSrubeFit take their blind thread depth from the automatic and seed
    ''' sources instead of TapDepthMm.
    ''' </summary>
    Private Function IsJoinAutomaticBlindThreadDepthConnection(
    ByVal ctx As RoboHoleExecutionContext) As Boolean

        Dim connectionKind As RoboJoinConnectionKind = ResolveJoinConnectionKindFromContext(ctx)

        Return connectionKind = RoboJoinConnectionKind.GwintFit OrElse
           connectionKind = RoboJoinConnectionKind.PodSrubeFit
    End Function

    ''' <summary>
    ''' Reads the last pre-resolution object for the current kind and rounds its thread length up to
    ''' whole millimetres, so 11.2 gives 12. It gives 0 when that object is missing, its length is
    ''' not positive, the kind is another kind, or an exception occurs.
    ''' </summary>
    Private Function ResolveJoinAutomaticBlindThreadDepthMm(
    ByVal ctx As RoboHoleExecutionContext) As Double

        Try
            Select Case ResolveJoinConnectionKindFromContext(ctx)

                Case RoboJoinConnectionKind.GwintFit
                    If _joinGwintFitLastPreResolution IsNot Nothing AndAlso
                   _joinGwintFitLastPreResolution.ResolvedThreadLengthMm > 0.0 Then
                        Return Math.Max(0.0, Math.Ceiling(_joinGwintFitLastPreResolution.ResolvedThreadLengthMm))
                    End If

                Case RoboJoinConnectionKind.PodSrubeFit
                    If _joinPodSrubeFitLastPreResolution IsNot Nothing AndAlso
                   _joinPodSrubeFitLastPreResolution.ResolvedThreadLengthMm > 0.0 Then
                        Return Math.Max(0.0, Math.Ceiling(_joinPodSrubeFitLastPreResolution.ResolvedThreadLengthMm))
                    End If

            End Select
        Catch
        End Try

        Return 0.0
    End Function

    ''' <summary>
    ''' Parses the request's TapDepthExpr with the target document's units through
    ''' ParseDepthExprToMm, passing the "GWINT AUTO" label. Missing context pieces, an empty
    ''' expression, an exception or a negative result all give 0.
    ''' </summary>
    Private Function ResolveJoinSeedBlindThreadDepthMm(
    ByVal ctx As RoboHoleExecutionContext) As Double

        If ctx Is Nothing Then Return 0.0
        If ctx.Req Is Nothing Then Return 0.0
        If ctx.TargetDefinition Is Nothing Then Return 0.0
        If ctx.TargetDefinition.Document Is Nothing Then Return 0.0

        Try
            Dim dep As String = ""

            If ctx.Req.Prm IsNot Nothing Then
                dep = If(ctx.Req.Prm.TapDepthExpr, "").Trim
            End If

            If String.IsNullOrWhiteSpace(dep) Then
                Return 0.0
            End If

            Dim uom As UnitsOfMeasure = ctx.TargetDefinition.Document.UnitsOfMeasure

            Return Math.Max(
            0.0,
            ParseDepthExprToMm(dep, uom, "GWINT AUTO"))

        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' For the fit kinds it tries the automatic depth, then the seed depth, then returns 0, and it
    ''' never uses TapDepthMm. Other kinds use TapDepthMm clamped at 0. A 0 result makes the thread
    ''' executor show a warning and abort.
    ''' </summary>
    Private Function ResolveJoinBlindThreadDepthMm(
    ByVal ctx As RoboHoleExecutionContext) As Double

        If IsJoinAutomaticBlindThreadDepthConnection(ctx) Then
            Dim autoDepthMm As Double = ResolveJoinAutomaticBlindThreadDepthMm(ctx)

            If autoDepthMm > 0.0 Then
                JoinLog("ResolveJoinBlindThreadDepthMm | using resolved FIT thread depth = " &
                    autoDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
                Return autoDepthMm
            End If

            Dim seedDepthMm As Double = ResolveJoinSeedBlindThreadDepthMm(ctx)

            If seedDepthMm > 0.0 Then
                JoinLog("ResolveJoinBlindThreadDepthMm | using seed FIT thread depth = " &
                    seedDepthMm.ToString("0.###", CultureInfo.InvariantCulture))
                Return seedDepthMm
            End If

            Return 0.0
        End If

        Try
            If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing Then
                Return Math.Max(0.0, ctx.Req.TapDepthMm)
            End If
        Catch
        End Try

        Return 0.0
    End Function

    ''' <summary>
    ''' If NormalizeMetricThreadDesignationForInventor throws, the raw text is used instead.
    ''' Trimming and upper-casing then let designations that normalize to the same text share one
    ''' batch key.
    ''' </summary>
    Private Function NormalizeJoinThreadDesignationKey(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim rawNormalized As String = ""

        Try
            rawNormalized = NormalizeMetricThreadDesignationForInventor(value)
        Catch
            rawNormalized = value
        End Try

        Return If(rawNormalized, "").Trim.ToUpperInvariant
    End Function

    Private Function NormalizeJoinFitKey(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""

        Return value.Trim.ToUpperInvariant
    End Function

    ''' <summary>
    ''' Builds an intent-prefixed key that holds exactly the fields a grouped hole needs to share.
    ''' Diameters are rounded to 6 decimals and printed in invariant culture, so a through dowel of
    ''' 6.0000001 mm with fit "h7" gives "DOWEL|THRU|6|H7". Clearance keys carry the designation and
    ''' clearance type but no through flag. Null or invalid requests give "", which the batching
    ''' step skips.
    ''' </summary>
    Private Function BuildJoinTargetHoleBatchKey(ByVal req As RoboJoinTargetHoleRequest) As String
        If req Is Nothing Then Return ""
        If Not req.IsValid Then Return ""

        Select Case req.Intent
            Case RoboJoinTargetHoleIntent.ThreadOnTarget
                If req.GeometryFlavor = RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore Then
                    Return "THREAD_FIT_CBORE|" &
               If(req.IsThrough, "THRU", "BLIND") & "|" &
               NormalizeJoinThreadDesignationKey(req.ThreadDesignation) & "|" &
               Math.Round(req.TargetDiameterMm, 6).ToString(CultureInfo.InvariantCulture) & "|" &
               NormalizeJoinFitKey(req.TargetFitName)
                Else
                    Return "THREAD|" &
               If(req.IsThrough, "THRU", "BLIND") & "|" &
               NormalizeJoinThreadDesignationKey(req.ThreadDesignation)
                End If

            Case RoboJoinTargetHoleIntent.ClearanceOnTarget
                Return "CLEARANCE|" &
               NormalizeJoinThreadDesignationKey(req.ThreadDesignation) & "|" &
               If(req.ClearanceHoleType, "").Trim.ToUpperInvariant

            Case RoboJoinTargetHoleIntent.DowelOnTarget
                Return "DOWEL|" &
               If(req.IsThrough, "THRU", "BLIND") & "|" &
               Math.Round(req.TargetDiameterMm, 6).ToString(CultureInfo.InvariantCulture) & "|" &
               NormalizeJoinFitKey(req.TargetFitName)

            Case RoboJoinTargetHoleIntent.FitOnTarget
                Return "FIT|" &
               If(req.IsThrough, "THRU", "BLIND") & "|" &
               Math.Round(req.TargetDiameterMm, 6).ToString(CultureInfo.InvariantCulture) & "|" &
               NormalizeJoinFitKey(req.TargetFitName)
        End Select

        Return ""
    End Function

    ''' <summary>
    ''' Batches come out in the order their keys first appear, and each batch keeps its requests in
    ''' input order. Keys compare case-insensitively. Null, invalid and keyless requests are dropped
    ''' silently here, while the summary counts them.
    ''' </summary>
    Private Function BuildJoinTargetHoleBatches(ByVal requests As List(Of RoboJoinTargetHoleRequest)) As List(Of RoboJoinTargetHoleBatch)
        Dim result As New List(Of RoboJoinTargetHoleBatch)

        If requests Is Nothing OrElse requests.Count = 0 Then
            Return result
        End If

        Dim byKey As New Dictionary(Of String, RoboJoinTargetHoleBatch)(StringComparer.OrdinalIgnoreCase)

        For Each req As RoboJoinTargetHoleRequest In requests
            If req Is Nothing Then Continue For
            If Not req.IsValid Then Continue For

            Dim key As String = BuildJoinTargetHoleBatchKey(req)

            If String.IsNullOrWhiteSpace(key) Then Continue For

            Dim batch As RoboJoinTargetHoleBatch = Nothing

            If Not byKey.TryGetValue(key, batch) Then
                ' A new batch takes its intent from the first request that produced its key.
                batch = New RoboJoinTargetHoleBatch() With {
                .Intent = req.Intent
                }

                byKey.Add(key, batch)
                result.Add(batch)
            End If

            batch.Requests.Add(req)
        Next

        Return result
    End Function
    ''' <summary>
    ''' Always returns a collection, empty if the batch or its list is missing. Requests without a
    ''' sketch point are skipped, so the count can be lower than the number of requests.
    ''' </summary>
    Private Function BuildObjectCollectionFromJoinTargetHoleBatch(
    ByVal batch As RoboJoinTargetHoleBatch) As ObjectCollection

        Dim oc As ObjectCollection =
        ThisApplication.TransientObjects.CreateObjectCollection()

        If batch Is Nothing Then Return oc
        If batch.Requests Is Nothing Then Return oc

        For Each req As RoboJoinTargetHoleRequest In batch.Requests
            If req Is Nothing Then Continue For
            If req.TargetSketchPoint Is Nothing Then Continue For

            oc.Add(req.TargetSketchPoint)
        Next

        Return oc
    End Function

    ''' <summary>
    ''' Creates one clearance hole feature for the whole batch using only the representative's
    ''' designation and type. This relies on the batch key having grouped requests with equal values
    ''' for both.
    ''' </summary>
    Private Function ExecuteGroupedJoinClearanceOnTarget(
    ByVal targetDef As PartComponentDefinition,
    ByVal batch As RoboJoinTargetHoleBatch) As Boolean

        If targetDef Is Nothing Then Return False
        If batch Is Nothing OrElse Not batch.IsValid Then Return False

        Dim rep As RoboJoinTargetHoleRequest = batch.Representative
        If rep Is Nothing Then Return False

        If String.IsNullOrWhiteSpace(rep.ThreadDesignation) Then
            MsgBox("JOIN MODE: brak ThreadDesignation dla grupy clearance na target.",
               MsgBoxStyle.Exclamation,
               "JOIN MODE")
            Return False
        End If

        Dim oc As ObjectCollection = BuildObjectCollectionFromJoinTargetHoleBatch(batch)

        If oc Is Nothing OrElse oc.Count = 0 Then Return False

        ' A blank stored type falls back to the toolbar's current clearance type at execution
        ' time.
        Dim clearanceType As String = If(rep.ClearanceHoleType, "").Trim.ToUpperInvariant

        If String.IsNullOrWhiteSpace(clearanceType) Then
            clearanceType = ResolveJoinClearanceHoleTypeFromToolbar()
        End If

        ' Success means ExecuteClearanceHole returned without throwing. Any exception is shown in
        ' a message box and reported as False.
        Try
            ExecuteClearanceHole(targetDef, oc, rep.ThreadDesignation, clearanceType)
            Return True

        Catch ex As Exception
            MsgBox("JOIN MODE: błąd podczas grupowego tworzenia clearance na target: " & ex.Message,
               MsgBoxStyle.Critical,
               "JOIN MODE")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates one tapped hole feature for a batch, choosing plain or fitted-counterbore and
    ''' through or blind from the representative. The ctx, target definition and batch checks return
    ''' False before any shared state is touched.
    ''' </summary>
    Private Function ExecuteGroupedJoinThreadOnTarget(
    ByVal ctx As RoboHoleExecutionContext,
    ByVal batch As RoboJoinTargetHoleBatch) As Boolean

        If ctx Is Nothing Then Return False
        If ctx.TargetDefinition Is Nothing Then Return False
        If batch Is Nothing OrElse Not batch.IsValid Then Return False

        Dim rep As RoboJoinTargetHoleRequest = batch.Representative
        If rep Is Nothing Then Return False

        If String.IsNullOrWhiteSpace(rep.ThreadDesignation) Then
            MsgBox("JOIN MODE: brak ThreadDesignation dla grupy gwintów na target.",
               MsgBoxStyle.Exclamation,
               "JOIN MODE")
            Return False
        End If

        Dim oc As ObjectCollection = BuildObjectCollectionFromJoinTargetHoleBatch(batch)

        If oc Is Nothing OrElse oc.Count = 0 Then
            Return False
        End If

        ' Taken before the _joinCurrent* fields are changed. The Finally block restores it on
        ' every exit, including the early Return False paths and exceptions, so callers see the
        ' shared state unchanged.
        Dim snap As RoboJoinRuntimeContextSnapshot = CaptureJoinRuntimeContextSnapshot()

        Try
            ' These shared fields are overwritten for the duration of the hole creation: side B,
            ' the connection kind, and the primary and counterbore fit names resolved from the
            ' context.
            _joinCurrentLogicalSide = RoboJoinLogicalSide.SideB
            _joinCurrentConnectionKind = ResolveJoinConnectionKindFromContext(ctx)
            _joinCurrentPrimaryFitName = ResolveJoinPrimaryFitName(ctx)
            _joinCurrentCounterboreFitName = ResolveJoinCounterboreFitName(ctx)

            ' The representative's own fit name overrides the counterbore fit for counterbore
            ' requests and the primary fit otherwise.
            If Not String.IsNullOrWhiteSpace(rep.TargetFitName) Then
                If IsJoinThreadWithFittedCounterboreRequest(rep) Then
                    _joinCurrentCounterboreFitName = rep.TargetFitName.Trim.ToUpperInvariant
                Else
                    _joinCurrentPrimaryFitName = rep.TargetFitName.Trim.ToUpperInvariant
                End If
            End If

            Dim hf As HoleFeature = Nothing

            If IsJoinThreadWithFittedCounterboreRequest(rep) Then
                ' A fitted counterbore needs both a positive diameter and a fit class, and each
                ' missing value stops the batch with a warning.
                If rep.TargetDiameterMm <= 0.0 Then
                    MsgBox("JOIN MODE: brak średnicy dla pasowanego pogłębienia przy gwincie.",
                           MsgBoxStyle.Exclamation,
                           "JOIN MODE")
                    Return False
                End If

                If String.IsNullOrWhiteSpace(rep.TargetFitName) Then
                    MsgBox("JOIN MODE: brak klasy pasowania dla pasowanego pogłębienia przy gwincie.",
                           MsgBoxStyle.Exclamation,
                           "JOIN MODE")
                    Return False
                End If

                Dim targetCboreDia As Double = rep.TargetDiameterMm

                ' Through counterbored holes need no depth, while blind ones must first get a
                ' positive thread depth from ResolveJoinBlindThreadDepthMm.
                If rep.IsThrough Then
                    hf = ExecuteTappedThroughHoleWithFittedCounterbore(
                    ctx.TargetDefinition,
                    oc,
                    rep.ThreadDesignation,
                    rep.TargetDiameterMm,
                    targetCboreDia,
                    rep.TargetFitName)
                Else
                    Dim targetThreadDepthMm As Double = ResolveJoinBlindThreadDepthMm(ctx)

                    If targetThreadDepthMm <= 0.0 Then
                        ' The warning depends on the depth source: for GwintFit and PodSrubeFit
                        ' the automatic resolution found nothing, otherwise the entered thread
                        ' depth was not positive.
                        Dim msg As String =
                            If(IsJoinAutomaticBlindThreadDepthConnection(ctx),
                               "JOIN MODE: automat nie wyznaczył długości gwintu dla ślepego wariantu FIT.",
                               "JOIN MODE: dla ślepego gwintu na target głębokość ↓GWINT musi być > 0.")

                        MsgBox(msg,
                           MsgBoxStyle.Exclamation,
                           "JOIN MODE")
                        Return False
                    End If

                    hf = ExecuteTappedBlindHoleWithFittedCounterbore(
                    ctx.TargetDefinition,
                    oc,
                    rep.ThreadDesignation,
                    targetThreadDepthMm,
                    rep.TargetDiameterMm,
                    targetCboreDia,
                    rep.TargetFitName)
                End If

            Else
                ' A plain thread follows the same through or blind split as the counterbored
                ' route, using the same depth rules and warnings.
                If rep.IsThrough Then
                    hf = ExecuteTappedThroughHole(
                    ctx.TargetDefinition,
                    oc,
                    rep.ThreadDesignation)
                Else
                    Dim targetThreadDepthMm As Double = ResolveJoinBlindThreadDepthMm(ctx)

                    If targetThreadDepthMm <= 0.0 Then
                        Dim msg As String =
                        If(IsJoinAutomaticBlindThreadDepthConnection(ctx),
                           "JOIN MODE: automat nie wyznaczył długości gwintu dla ślepego wariantu FIT.",
                           "JOIN MODE: dla ślepego gwintu na target głębokość ↓GWINT musi być > 0.")

                        MsgBox(msg,
                           MsgBoxStyle.Exclamation,
                           "JOIN MODE")
                        Return False
                    End If

                    hf = ExecuteTappedBlindHole(
                    ctx.TargetDefinition,
                    oc,
                    rep.ThreadDesignation,
                    targetThreadDepthMm)
                End If
            End If

            ' Success requires a returned hole feature, so a helper that returns Nothing without
            ' throwing still counts as failure.
            Return hf IsNot Nothing

        Catch ex As Exception
            MsgBox("JOIN MODE: błąd podczas grupowego tworzenia gwintów na target: " & ex.Message,
               MsgBoxStyle.Critical,
               "JOIN MODE")
            Return False

        Finally
            RestoreJoinRuntimeContextSnapshot(snap)
        End Try
    End Function


End Class
