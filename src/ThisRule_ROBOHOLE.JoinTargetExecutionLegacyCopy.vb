' Creates JOIN-mode holes on the target part and supports copying source surface bodies into the
' target occurrence. ExecuteJoinTargetHoleRequests groups requests into batches and sends each
' batch, by its intent, to a helper that makes one hole feature for all of that batch's points. It
' wraps the loop in a side-B capture session, or suppresses capture instead, and restores the
' shared _suppressJoinCapture flag afterwards. The copy path rebuilds the two body-name registries
' on every copy, and later validation and lookups read only those registries. The remaining
' helpers refresh source part documents, project sketch points from copied faces, and build capped
' debug text.
Imports Inventor
Imports System.Globalization
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "Pola"

#End Region

#Region "JOIN baseline – execution infrastructure (foundation only)"

#Region "JOIN – etap 4. : grupowe tworzenie otworów na target"

    ''' <summary>
    ''' Builds one hole feature for every point in the batch, taking diameter, through/blind mode
    ''' and fit from the batch's representative request. It returns False, sometimes after a message
    ''' box, on missing input, zero or negative diameter or depth, an exception, or when no
    ''' HoleFeature comes back.
    ''' </summary>
    Private Function ExecuteGroupedJoinDowelOnTarget(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext,
                                                     batch As ThisRule_ROBOHOLE.RoboJoinTargetHoleBatch) As Boolean
        If ctx Is Nothing Then Return False
        If ctx.TargetDefinition Is Nothing Then Return False
        If batch Is Nothing OrElse Not batch.IsValid() Then Return False

        Dim rep As RoboJoinTargetHoleRequest = batch.Representative
        If rep Is Nothing Then Return False

        If rep.TargetDiameterMm <= 0.0R Then
            MsgBox("JOIN MODE: brak średnicy dla grupy otworów pod kołek na target.",
               MsgBoxStyle.Exclamation,
               "JOIN MODE")
            Return False
        End If

        ' An empty point collection returns False silently, unlike the diameter and depth checks,
        ' which show a message.
        Dim holePoints As ObjectCollection = BuildObjectCollectionFromJoinTargetHoleBatch(batch)
        If holePoints Is Nothing OrElse holePoints.Count = 0 Then Return False

        ' The Inventor API takes lengths in centimetres, so a diameter of 8 mm becomes 0.8 here.
        Dim dia_cm As Double = rep.TargetDiameterMm / 10.0R
        ' A fit name on the request wins, then ctx.Req.DowelFit is used. An empty result selects
        ' the plain variant without a fit.
        Dim cleanFit As String = ResolveJoinDowelFitName(ctx, rep)

        Try
            Dim holeFeature As HoleFeature = Nothing

            If rep.IsThrough Then
                If String.IsNullOrWhiteSpace(cleanFit) Then
                    holeFeature = ExecutePlainThroughHole(ctx.TargetDefinition, holePoints, dia_cm)
                Else
                    holeFeature = ExecutePlainThroughHoleWithFit(ctx.TargetDefinition, holePoints, dia_cm, cleanFit)
                End If
            Else
                ' Blind depth comes from the execution context, not from the batch, so every blind
                ' dowel batch in one run shares the same depth. A missing ctx.Req leaves 0 and
                ' fails the check below.
                Dim depthMm As Double = 0.0R
                If ctx.Req IsNot Nothing Then depthMm = ctx.Req.DowelDepthMm

                If depthMm <= 0.0R Then
                    MsgBox("JOIN MODE: dla ślepego otworu pod kołek głębokość ↓KOŁEK musi być > 0.",
                       MsgBoxStyle.Exclamation,
                       "JOIN MODE")
                    Return False
                End If

                If String.IsNullOrWhiteSpace(cleanFit) Then
                    holeFeature = ExecutePlainBlindHole(ctx.TargetDefinition, holePoints, dia_cm, depthMm)
                Else
                    holeFeature = ExecutePlainBlindHoleWithFit(ctx.TargetDefinition, holePoints, dia_cm, depthMm, cleanFit)
                End If
            End If

            ' Success is judged only by a feature object being returned. Failures inside the
            ' helpers that yield Nothing produce no message here.
            Return (holeFeature IsNot Nothing)

        Catch ex As Exception
            ' Any exception from the helpers is reported with its message and turned into False,
            ' so the caller aborts the remaining batches.
            MsgBox("JOIN MODE: błąd podczas grupowego tworzenia otworów pod kołek na target: " & ex.Message,
               MsgBoxStyle.Critical,
               "JOIN MODE")
            Return False
        End Try
    End Function

#End Region


#Region "JOIN – etap 2B : ExecuteGroupedJoinFitOnTarget"

    ''' <summary>
    ''' Creates the fitted holes for a FitOnTarget batch, and only for through requests; a blind
    ''' request shows an information message and returns False. The fit name is trimmed and
    ''' upper-cased, with null becoming an empty string. Unlike the dowel path, there is no fallback
    ''' to ctx.Req.DowelFit.
    ''' </summary>
    Private Function ExecuteGroupedJoinFitOnTarget(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext,
                                                 batch As ThisRule_ROBOHOLE.RoboJoinTargetHoleBatch) As Boolean
        If ctx Is Nothing Then Return False
        If ctx.TargetDefinition Is Nothing Then Return False
        If batch Is Nothing OrElse Not batch.IsValid() Then Return False

        Dim rep As RoboJoinTargetHoleRequest = batch.Representative
        If rep Is Nothing Then Return False

        If rep.TargetDiameterMm <= 0.0R Then
            MsgBox("JOIN MODE: brak średnicy dla grupy otworów pasowanych na target.",
               MsgBoxStyle.Exclamation,
               "JOIN MODE")
            Return False
        End If

        Dim holePoints As ObjectCollection = BuildObjectCollectionFromJoinTargetHoleBatch(batch)
        If holePoints Is Nothing OrElse holePoints.Count = 0 Then Return False

        Dim dia_cm As Double = rep.TargetDiameterMm / 10.0R
        Dim fitName As String = If(rep.TargetFitName, "").Trim().ToUpperInvariant()

        Try
            Dim holeFeature As HoleFeature = Nothing

            ' The connection kind is read from the context rather than the request. For
            ' PrzelotFit, the screw size comes from ctx.Req.Wz, and a missing Req, Wz or size
            ' becomes an empty string.
            If rep.IsThrough AndAlso ResolveJoinConnectionKindFromContext(ctx) = RoboJoinConnectionKind.PrzelotFit Then
                ' PRZELOT FIT: the fitted screw's clearance hole, paired with side A's as PRZELOT pairs
                ' its holes (GWINT FIT keeps its dowel-registered hole and reads its gap there).
                holeFeature = ExecuteFittedClearanceThroughHole(ctx.TargetDefinition, holePoints, dia_cm, fitName, If(ctx.Req?.Wz?.ScrewSize, "").Trim().ToUpperInvariant())
            ElseIf rep.IsThrough Then
                ' Any other connection kind with a through request uses the plain through hole
                ' with the fit applied.
                holeFeature = ExecutePlainThroughHoleWithFit(ctx.TargetDefinition, holePoints, dia_cm, fitName)
            Else
                MsgBox("JOIN MODE: ETAP 1B obsługuje tylko przejściowy wariant FitOnTarget.",
                   MsgBoxStyle.Information,
                   "JOIN MODE")
                Return False
            End If

            Return (holeFeature IsNot Nothing)
        Catch ex As Exception
            MsgBox("JOIN MODE: błąd podczas grupowego tworzenia otworów pasowanych na target: " & ex.Message,
               MsgBoxStyle.Critical,
               "JOIN MODE")
            Return False
        End Try
    End Function

#End Region


#Region "JOIN – etap 5B: wrapper wykonawczy requestów target"

    ''' <summary>
    ''' Turns target hole requests into batches and executes each one in order. The first failing
    ''' batch returns False at once, leaving holes from earlier batches in place. Null or invalid
    ''' batches are skipped and do not count, so a run where every batch is skipped returns False.
    ''' Otherwise the result is True once at least one batch ran.
    ''' </summary>
    Private Function ExecuteJoinTargetHoleRequests(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext,
                                               requests As List(Of RoboJoinTargetHoleRequest),
                                               Optional captureSideBSession As Boolean = True) As Boolean

        If ctx Is Nothing Then Return False
        If ctx.TargetDefinition Is Nothing Then Return False
        If requests Is Nothing OrElse requests.Count = 0 Then Return False

        ' An empty batch list returns False before the capture flag or any session is touched.
        Dim batches As List(Of RoboJoinTargetHoleBatch) = BuildJoinTargetHoleBatches(requests)
        If batches Is Nothing OrElse batches.Count = 0 Then Return False

        Dim anyCreated As Boolean = False

        ' zapamiętujemy poprzedni stan flagi suppressi (zwykle powinien być False)
        Dim previousSuppressJoinCapture As Boolean = _suppressJoinCapture

        ' Master Side B request – może być nieużywany.
        Dim requestSideB As RoboHoleOperationRequest = Nothing

        ' The side-B request is Nothing when ctx lacks an occurrence, face or definition, and it
        ' is passed to BeginJoinExecutionContext as is.
        If captureSideBSession Then
            requestSideB = BuildJoinSideBCaptureRequest(ctx)
        End If

        Try
            If captureSideBSession Then
                ' Ustaw domyślny stan: capture włączone (normalne dodanie),
                ' a BeginJoinExecutionContext / EndJoinExecutionContext kontrolują sesje.
                _suppressJoinCapture = False

                ' The session starts inside the Try, so the Finally ends it on every exit,
                ' including early Returns and exceptions.
                BeginJoinExecutionContext(requestSideB, RoboJoinLogicalSide.SideB)
            Else
                ' Środek overlapu jest wykonywany poza SideB session.
                ' Nie wolno tego obejmować zbieraniem SideB, bo zdublujemy HoleFeature.
                _suppressJoinCapture = True
            End If

            For Each batch In batches
                If batch Is Nothing Then
                    Continue For
                End If

                If Not batch.IsValid() Then
                    Continue For
                End If

                ' ClearanceOnTarget receives only the target definition, while the other three
                ' intents receive the whole context.
                Select Case batch.Intent
                    Case RoboJoinTargetHoleIntent.ThreadOnTarget
                        If Not ExecuteGroupedJoinThreadOnTarget(ctx, batch) Then
                            Return False
                        End If
                        anyCreated = True

                    Case RoboJoinTargetHoleIntent.ClearanceOnTarget
                        If Not ExecuteGroupedJoinClearanceOnTarget(ctx.TargetDefinition, batch) Then
                            Return False
                        End If
                        anyCreated = True

                    Case RoboJoinTargetHoleIntent.FitOnTarget
                        If Not ExecuteGroupedJoinFitOnTarget(ctx, batch) Then
                            Return False
                        End If
                        anyCreated = True

                    Case RoboJoinTargetHoleIntent.DowelOnTarget
                        If Not ExecuteGroupedJoinDowelOnTarget(ctx, batch) Then
                            Return False
                        End If
                        anyCreated = True

                    ' An intent outside the four handled values stops the whole run, not just this
                    ' batch.
                    Case Else
                        MsgBox("JOIN MODE: nieobsługiwany batch target hole.",
                           MsgBoxStyle.Information,
                           "JOIN MODE")
                        Return False
                End Select
            Next

            ' Both log lines print the same JoinSessionHoleCountSideB value.
            If captureSideBSession Then
                LogJoinBothSessions("AFTER_SIDEB_CAPTURE")

                JoinLog("ExecuteJoinTargetHoleRequests | SideB session count=" & JoinSessionHoleCountSideB.ToString())
                JoinLog("ExecuteJoinTargetHoleRequests | RAW SideB store count=" & JoinSessionHoleCountSideB.ToString())
            Else
                JoinLog("ExecuteJoinTargetHoleRequests | captureSideBSession=False | intermediate through holes only")
            End If

            Return anyCreated

        Finally
            ' The session is ended only when this call began one, so a call with
            ' captureSideBSession False never ends a session opened by its caller.
            If captureSideBSession Then
                EndJoinExecutionContext()
            End If

            ' The flag is restored to the value seen on entry rather than set to False, so a
            ' nested call with capture suppressed hands its caller back the caller's own setting.
            _suppressJoinCapture = previousSuppressJoinCapture
        End Try

    End Function

#End Region

#Region "JOIN – średnice + dane (getter-y)"

    ''' <summary>
    ''' Maps the toolbar's selected socket to one of three labels, ignoring case and surrounding
    ''' spaces. "STOZEK" without the diacritic also maps to "STOŻEK". A missing toolbar, an unknown
    ''' value or any exception gives "BRAK".
    ''' </summary>
    Private Function ResolveJoinClearanceHoleTypeFromToolbar() As String
        Try
            If miniToolBar Is Nothing Then Return "BRAK"

            Select Case If(miniToolBar.SelectedGniazdo, "").Trim().ToUpperInvariant()
                Case "IMBUS"
                    Return "IMBUS"
                Case "STOŻEK", "STOZEK"
                    Return "STOŻEK"
                Case Else
                    Return "BRAK"
            End Select

        Catch
            Return "BRAK"
        End Try
    End Function

    ''' <summary>
    ''' Resolves the fit name in priority order: the request's TargetFitName, then the context
    ''' request's DowelFit, then an empty string. For example, a TargetFitName of " h7 " returns
    ''' "H7", and DowelFit is never read in that case.
    ''' </summary>
    Private Function ResolveJoinDowelFitName(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext,
                                             req As RoboJoinTargetHoleRequest) As String

        If req IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(req.TargetFitName) Then
                Return req.TargetFitName.Trim().ToUpperInvariant()
            End If
        End If

        If ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(ctx.Req.DowelFit) Then
                Return ctx.Req.DowelFit.Trim().ToUpperInvariant()
            End If
        End If

        Return ""
    End Function

#End Region

#Region "JOIN – pomocnicze obiekty request / log (legacy helpers)"

    ' ******************************* JOIN ***********************************************************************************
    Private Function BuildJoinSideBCaptureRequest(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext) _
        As ThisRule_ROBOHOLE.RoboHoleOperationRequest

        ' A missing occurrence, face or definition gives Nothing rather than a partial request.
        If ctx Is Nothing Then Return Nothing
        If ctx.TargetOccurrence Is Nothing Then Return Nothing
        If ctx.TargetFace Is Nothing Then Return Nothing
        If ctx.TargetDefinition Is Nothing Then Return Nothing

        Dim req As New RoboHoleOperationRequest()
        req.ActiveMode = RoboHoleMode.JoinMode
        req.TargetOccurrence = ctx.TargetOccurrence
        req.TargetFace = ctx.TargetFace
        req.TargetDefinition = ctx.TargetDefinition
        ' Without ctx.Req, the connection kind falls back to Unknown and UseRegulation to False;
        ' everything else is copied from ctx.
        req.ConnectionKind = If(ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing,
                            ctx.Req.ConnectionKind,
                            RoboJoinConnectionKind.Unknown)
        req.UseRegulation = (ctx IsNot Nothing AndAlso ctx.Req IsNot Nothing AndAlso ctx.Req.UseRegulation)

        Return req
    End Function

    ''' <summary>
    ''' Writes a header, the count and at most 12 entries. With 13 points, 12 are listed and then
    ''' one "skipped" line is added; with exactly 12, no such line appears. Coordinates are rounded
    ''' to 4 places with invariant culture, so the decimal separator is always a dot. A failure
    ''' reading Geometry is written into the text instead of being thrown.
    ''' </summary>
    Private Function BuildJoinProjectedPointsDebugDump(projectedPoints As List(Of ThisRule_ROBOHOLE.RoboJoinProjectedPoint)) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("JOIN PROJECTED POINTS DEBUG")
        sb.AppendLine("Count = " & If(projectedPoints Is Nothing, 0, projectedPoints.Count).ToString())
        sb.AppendLine()

        If projectedPoints Is Nothing Then
            Return sb.ToString()
        End If

        Dim limit As Integer = 12

        For i As Integer = 0 To projectedPoints.Count - 1

            If i >= limit Then
                sb.AppendLine("... pominięto kolejne wpisy ...")
                Exit For
            End If

            Dim pp As ThisRule_ROBOHOLE.RoboJoinProjectedPoint = projectedPoints(i)

            If pp Is Nothing Then
                sb.AppendLine("[" & (i + 1).ToString() & "] = Nothing")
                sb.AppendLine()
                Continue For
            End If

            ' A point without a session hole concatenates Nothing, which prints as just "[n] ".
            sb.AppendLine("[" & (i + 1).ToString() & "] " & If(pp.SessionHole Is Nothing, Nothing, pp.SessionHole.DebugName))

            If pp.SketchPoint Is Nothing Then
                sb.AppendLine("SketchPoint = Nothing")
            Else
                Try
                    Dim p2 As Point2d = pp.SketchPoint.Geometry

                    sb.AppendLine("SketchPoint=(" &
                              Math.Round(p2.X, 4).ToString(CultureInfo.InvariantCulture) & "," &
                              Math.Round(p2.Y, 4).ToString(CultureInfo.InvariantCulture) & ")")
                Catch ex As Exception
                    sb.AppendLine("SketchPoint inspect ERROR = " & ex.Message)
                End Try
            End If

            sb.AppendLine()
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Uses the same 12-entry cap and null handling as the projected-points dump. The diameter is
    ''' rounded to 3 places, and a null thread or fit is shown as "-".
    ''' </summary>
    Private Function BuildJoinTargetRequestsDebugDump(requests As List(Of ThisRule_ROBOHOLE.RoboJoinTargetHoleRequest)) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("JOIN TARGET REQUESTS DEBUG")
        sb.AppendLine("Count = " & If(requests Is Nothing, 0, requests.Count).ToString())
        sb.AppendLine()

        If requests Is Nothing Then
            Return sb.ToString()
        End If

        Dim limit As Integer = 12

        For i As Integer = 0 To requests.Count - 1

            If i >= limit Then
                sb.AppendLine("... pominięto kolejne wpisy ...")
                Exit For
            End If

            Dim req As ThisRule_ROBOHOLE.RoboJoinTargetHoleRequest = requests(i)

            If req Is Nothing Then
                sb.AppendLine("[" & (i + 1).ToString() & "] = Nothing")
                sb.AppendLine()
                Continue For
            End If

            sb.AppendLine("[" & (i + 1).ToString() & "] " & req.DebugName)
            sb.AppendLine(
            "Intent=" & req.Intent.ToString() &
            " | Through=" & req.IsThrough.ToString() &
            " | Thread=" & If(req.ThreadDesignation, "-") &
            " | TargetDia=" & Math.Round(req.TargetDiameterMm, 3).ToString(CultureInfo.InvariantCulture) &
            " | Fit=" & If(req.TargetFitName, "-")
        )
            sb.AppendLine(
        "SketchPoint=" & If(req.TargetSketchPoint Is Nothing, "Nothing", "OK")
    )
            sb.AppendLine()
        Next

        Return sb.ToString()
    End Function
#End Region

#Region "JOIN – pomocnicze legacy helpers"

    ''' <summary>
    ''' Silently does nothing if the context, definition or document is missing. If Update2(True)
    ''' throws, it falls back to a plain Update, and any error from that is swallowed.
    ''' </summary>
    Private Sub UpdateJoinTargetDocumentAfterSideB(ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext)

        If ctx Is Nothing Then
            Exit Sub
        End If

        If ctx.TargetDefinition Is Nothing Then
            Exit Sub
        End If

        If ctx.TargetDefinition.Document Is Nothing Then
            Exit Sub
        End If

        Try
            ctx.TargetDefinition.Document.Update2(True)

        Catch
            Try
                ctx.TargetDefinition.Document.Update()
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Clears ctx.JoinCopiedSurfaceBodies first, even if the copy later fails. Copy exceptions are
    ''' logged and rethrown. A Nothing or empty result is returned unchanged. A non-empty result is
    ''' returned only if every body in it resolves to a readable SurfaceBody in the registry;
    ''' otherwise Nothing is returned.
    ''' </summary>
    Private Function CopySurfaceBodiesForExecutionWithValidationLegacy(
    ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext
    ) As Dictionary(Of String, List(Of FaceProxy))

        If ctx Is Nothing Then
            Return Nothing
        End If

        Try
            ctx.JoinCopiedSurfaceBodies = Nothing
        Catch
        End Try

        Dim copiedBodies As Dictionary(Of String, List(Of FaceProxy)) = Nothing

        Try
            copiedBodies = CopySurfaceBodiesForExecutionLegacy(ctx)
        Catch ex As Exception
            RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN2020] CopySurfaceBodiesForExecution FAILED | " & ex.Message)
            Throw
        End Try

        If copiedBodies Is Nothing OrElse copiedBodies.Count = 0 Then
            Return copiedBodies
        End If

        ' Validation reads the registry that CopySurfaceBodiesForExecutionLegacy filled during
        ' this same copy, so it must run after the copy.
        If ValidateLegacyCopiedSurfaceBodyObjectsReadable(copiedBodies) Then
            Return copiedBodies
        End If

        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN2020] copied bodies exist in dict, but direct SurfaceBody refs are not readable")
        Return Nothing
    End Function

    ''' <summary>
    ''' Every key of the copy result must exist in _joinLegacyCopiedBodiesByName and point to a body
    ''' with faces. The first missing or unreadable body is logged and gives False, and an empty
    ''' input is also False.
    ''' </summary>
    Private Function ValidateLegacyCopiedSurfaceBodyObjectsReadable(
    copied As Dictionary(Of String, List(Of FaceProxy))
) As Boolean

        If copied Is Nothing OrElse copied.Count = 0 Then
            Return False
        End If

        If _joinLegacyCopiedBodiesByName Is Nothing Then
            Return False
        End If

        For Each bodyName As String In copied.Keys
            If Not _joinLegacyCopiedBodiesByName.ContainsKey(bodyName) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN2020] direct copied body missing in registry | body=" & bodyName)
                Return False
            End If

            If Not IsSurfaceBodyReadableBasic(_joinLegacyCopiedBodiesByName(bodyName)) Then
                RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN2020] direct copied body unreadable | body=" & bodyName)
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' A body counts as readable only if it exposes at least one face. A COM exception while
    ''' reading faces counts as unreadable.
    ''' </summary>
    Private Function IsSurfaceBodyReadableBasic(sb As SurfaceBody) As Boolean
        If sb Is Nothing Then Return False

        Try
            Return (sb.Faces IsNot Nothing AndAlso sb.Faces.Count > 0)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prefers the definition read now from the target occurrence and writes it back into
    ''' ctx.TargetDefinition, so later code sees the fresher object. If that read fails or is not a
    ''' part definition, the stored value is returned.
    ''' </summary>
    Private Function GetLiveTargetDefinition(
    ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext
) As PartComponentDefinition

        If ctx Is Nothing Then Return Nothing

        Try
            If ctx.TargetOccurrence IsNot Nothing Then
                Dim defFromOcc As PartComponentDefinition = TryCast(ctx.TargetOccurrence.Definition, PartComponentDefinition)
                If defFromOcc IsNot Nothing Then
                    ctx.TargetDefinition = defFromOcc
                    Return defFromOcc
                End If
            End If
        Catch
        End Try

        Return ctx.TargetDefinition

    End Function

    ''' <summary>
    ''' Builds the prefix from the time of day only. For example, 14:03:07.250 gives
    ''' "ROBOHOLE140307250_".
    ''' </summary>
    Private Function BuildLegacyJoinCopyNamePrefix() As String
        Return "ROBOHOLE" & DateTime.Now.ToString("HHmmssfff", CultureInfo.InvariantCulture) & "_"
    End Function

    Private Function CopySurfaceBodiesForExecutionLegacy(
    ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext
) As Dictionary(Of String, List(Of FaceProxy))

        If ctx Is Nothing Then Return Nothing

        Dim copyNamePrefix As String = BuildLegacyJoinCopyNamePrefix()
        RoboLog.LogLineIf(RoboLog.ENABLE_JOIN_FILE_LOG, "[JOIN2020] legacy copy prefix=" & copyNamePrefix)

        ' świeże rejestry kopii
        _joinLegacyCopiedBodiesByName = New Dictionary(Of String, SurfaceBody)(StringComparer.OrdinalIgnoreCase)
        _joinLegacyCopiedFeaturesByBodyName = New Dictionary(Of String, NonParametricBaseFeature)(StringComparer.OrdinalIgnoreCase)

        ' Both copiers take the class-level sourceFaceList and the target occurrence, and they
        ' fill the two new registries. The associative copier also gets an extra False argument.
        If ctx.UseAssociative Then
            Dim copier As New RoboAssociativeCopy(ThisApplication)
            Return copier.CopySurfaceBodiesList_Associative(
            sourceFaceList,
            ctx.TargetOccurrence,
            copyNamePrefix,
            False,
            _joinLegacyCopiedBodiesByName,
            _joinLegacyCopiedFeaturesByBodyName
        )
        Else

            Dim copier As New RoboNonAssociativeCopy(ThisApplication)
            Return copier.CopySurfaceBodiesList(
            sourceFaceList,
            ctx.TargetOccurrence,
            copyNamePrefix,
            _joinLegacyCopiedBodiesByName,
            _joinLegacyCopiedFeaturesByBodyName
        )
        End If
    End Function

    ''' <summary>
    ''' Looks up a copied body by name, first in the live target definition and then in the registry
    ''' kept by the last copy. A body from either source is accepted only if it has faces, and
    ''' Nothing is returned when neither qualifies.
    ''' </summary>
    Private Function GetCopiedSurfaceBodyForJoinLegacy(
       ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext,
       surfaceBodyName As String
   ) As SurfaceBody

        If ctx Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(surfaceBodyName) Then Return Nothing

        ' This call may replace ctx.TargetDefinition as a side effect.
        Dim targetDef As PartComponentDefinition = GetLiveTargetDefinition(ctx)

        If targetDef IsNot Nothing Then
            Dim sbFromDef As SurfaceBody = FindSurfaceBodyByName(targetDef, surfaceBodyName)
            If IsSurfaceBodyReadableBasic(sbFromDef) Then
                JoinLog("[JOIN2020] copied body resolved from live targetDef | name=" & surfaceBodyName)
                Return sbFromDef
            Else
                JoinLog("[JOIN2020] copied body NOT readable from live targetDef | name=" & surfaceBodyName)
            End If
        Else
            JoinLog("[JOIN2020] targetDef = Nothing in GetCopiedSurfaceBodyForJoinLegacy")
        End If

        If _joinLegacyCopiedBodiesByName IsNot Nothing AndAlso _joinLegacyCopiedBodiesByName.ContainsKey(surfaceBodyName) Then
            Dim sbFromDict As SurfaceBody = _joinLegacyCopiedBodiesByName(surfaceBodyName)
            If IsSurfaceBodyReadableBasic(sbFromDict) Then
                JoinLog("[JOIN2020] copied body resolved from direct registry | name=" & surfaceBodyName)
                Return sbFromDict
            Else
                JoinLog("[JOIN2020] direct registry body exists but is NOT readable | name=" & surfaceBodyName)
            End If
        Else
            JoinLog("[JOIN2020] direct registry has no body | name=" & surfaceBodyName)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Tries each face of the copied body in order and returns the first sketch point projected
    ''' with tolerance 0.05. faceIndex is 1-based and also counts null faces, so logged indexes
    ''' match the body's face order. An exception stops the scan and falls through to the FAILED
    ''' log.
    ''' </summary>
    Private Function TryProjectJoinPointFromCopiedBodyCircleLegacy(
        copiedBody As SurfaceBody,
        targetOcc As ComponentOccurrence,
        workSketch As PlanarSketch,
        axisOriginAsm As Inventor.Point,
        axisDirectionAsm As UnitVector
    ) As SketchPoint

        If copiedBody Is Nothing Then Return Nothing
        If targetOcc Is Nothing Then Return Nothing
        If workSketch Is Nothing Then Return Nothing
        If axisOriginAsm Is Nothing Then Return Nothing
        If axisDirectionAsm Is Nothing Then Return Nothing

        Dim faceIndex As Integer = 0

        Try
            For Each f As Face In copiedBody.Faces
                faceIndex += 1

                If f Is Nothing Then
                    Continue For
                End If

                JoinLog("[JOIN2020] legacy body-axis scan | faceIndex=" & faceIndex.ToString())

                Dim spNew As SketchPoint =
                TryProjectJoinPointFromCopiedFaceCircle(
                    f, targetOcc, workSketch, axisOriginAsm, axisDirectionAsm, 0.05
                )

                If spNew IsNot Nothing Then
                    JoinLog("[JOIN2020] legacy body-axis scan OK | faceIndex=" & faceIndex.ToString())
                    Return spNew
                End If
            Next
        Catch ex As Exception
            JoinLog("[JOIN2020] legacy body-axis scan ERROR: " & ex.Message)
        End Try

        JoinLog("[JOIN2020] legacy body-axis scan FAILED")
        Return Nothing
    End Function

    ''' <summary>
    ''' Works like the body scan but over the feature's faces. Only the feature is null-checked
    ''' here; the other arguments go to the projection helper unchecked.
    ''' </summary>
    Private Function TryProjectJoinPointFromCopiedFeatureFacesLegacy(
        copiedFeature As NonParametricBaseFeature,
        targetOcc As ComponentOccurrence,
        workSketch As PlanarSketch,
        axisOriginAsm As Inventor.Point,
        axisDirectionAsm As UnitVector
    ) As SketchPoint

        If copiedFeature Is Nothing Then Return Nothing

        Try
            For Each f As Face In copiedFeature.Faces
                Dim spNew As SketchPoint =
                TryProjectJoinPointFromCopiedFaceCircle(
                    f, targetOcc, workSketch, axisOriginAsm, axisDirectionAsm, 0.05
                )

                If spNew IsNot Nothing Then
                    JoinLog("[JOIN2020] feature-faces projection OK")
                    Return spNew
                End If
            Next
        Catch ex As Exception
            JoinLog("[JOIN2020] feature-faces projection ERROR: " & ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Updates each distinct part document behind the source face proxies once, then updates the
    ''' active document and pumps pending UI events. Faces whose occurrence, part definition or
    ''' document cannot be read are skipped.
    ''' </summary>
    Private Sub RefreshJoinSourceBodiesBeforeCopy(
    ctx As ThisRule_ROBOHOLE.RoboHoleExecutionContext
)

        If ctx Is Nothing Then Exit Sub
        If sourceFaceList Is Nothing Then Exit Sub

        Dim updatedDocs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each fp As FaceProxy In sourceFaceList
            If fp Is Nothing Then Continue For

            Dim occ As ComponentOccurrence = Nothing
            Try
                occ = fp.ContainingOccurrence
            Catch
                occ = Nothing
            End Try

            If occ Is Nothing Then Continue For

            Dim partDef As PartComponentDefinition = Nothing
            Try
                partDef = TryCast(occ.Definition, PartComponentDefinition)
            Catch
                partDef = Nothing
            End Try

            If partDef Is Nothing Then Continue For

            Dim partDoc As PartDocument = Nothing
            Try
                partDoc = TryCast(partDef.Document, PartDocument)
            Catch
                partDoc = Nothing
            End Try

            If partDoc Is Nothing Then Continue For

            ' Documents are keyed by full file name, ignoring case, with the display name used if
            ' the path throws or is blank.
            Dim docKey As String = ""
            Try
                docKey = partDoc.FullFileName
            Catch
                docKey = partDoc.DisplayName
            End Try

            If String.IsNullOrWhiteSpace(docKey) Then
                docKey = partDoc.DisplayName
            End If

            ' Three faces from two occurrences of the same part file share one key, so that part
            ' is updated only once.
            If updatedDocs.Contains(docKey) Then
                Continue For
            End If

            updatedDocs.Add(docKey)

            Try
                partDoc.Update2(True)
                JoinLog("[JOIN2020] source part Update2 before copy OK | " & partDoc.DisplayName)


            Catch ex As Exception
                JoinLog("[JOIN2020] source part Update2 before copy ERROR | " & ex.Message)
            End Try
        Next
        Try
            ' The active document is updated after all source parts, whatever their outcome, and
            ' errors here are ignored.
            ThisApplication.ActiveDocument.Update()
        Catch
        End Try

        Try
            ' DoEvents lets Inventor process queued messages before the caller continues; failures
            ' are ignored.
            ThisApplication.UserInterfaceManager.DoEvents()
        Catch
        End Try

    End Sub

#End Region

#End Region

End Class
