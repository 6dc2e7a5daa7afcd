' Runs the interactive manual INSERT picking loop. Each picked circular edge becomes a mount
' point. In auto or fitted screw modes, a second picked edge sets a length limit, measured along
' the first mount's axis and shortened for blind tapped holes whose thread stops short of the hole
' depth. The picking state lives in shared fields (_manualInsertPickStage, _manualInsertSession,
' _manualInsertFirstMount and the two highlights): BeginManualInsertPlacementPick sets it up, the
' edge handlers advance it, and ClearManualInsertRuntimeState resets it. Each accepted mount
' reopens the placement pick, so only a cancelled pick ends the loop; with mounts collected it
' runs the insert, with none it clears the session. The geometry helpers read Inventor face and
' feature data through late-bound property gets and turn Inventor's internal centimetre lengths
' into millimetres.
Option Strict Off

Imports Inventor
Imports System.Globalization


Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ' ===== MANUAL INSERT RUNTIME STATE =====


    Private Function ResolveManualInsertMeasuredLengthLimitMm(
        ByVal limitEdge As Inventor.EdgeProxy,
        ByVal measuredLengthLimitMm As Double) As Double

        ' Corrects a measured length limit when the limit edge belongs to a tapped hole whose
        ' thread is shorter than the hole, by subtracting the unthreaded bottom part. A
        ' measurement of zero or less collapses to 0. When the hole, its tap data or either depth
        ' cannot be resolved, the measurement is returned unchanged.
        If measuredLengthLimitMm <= 0.0 Then Return 0.0

        ' Without a limit edge there is no hole to inspect, so the geometric measurement stands.
        If limitEdge Is Nothing Then Return measuredLengthLimitMm

        Dim limitHoleFeature As Inventor.HoleFeature = Nothing

        ' The hole is found by walking the faces that share the edge; a failed lookup keeps the
        ' measurement.
        If Not TryResolveManualHoleFeatureFromEdge(limitEdge, limitHoleFeature) Then
            Return measuredLengthLimitMm
        End If

        If limitHoleFeature Is Nothing Then
            Return measuredLengthLimitMm
        End If

        Dim tapInfo As Object = Nothing

        ' TapInfo is read inside Try, and a throw is handled the same as missing tap data, which
        ' leaves the measurement as is.
        Try
            tapInfo = limitHoleFeature.TapInfo
        Catch
            tapInfo = Nothing
        End Try

        If tapInfo Is Nothing Then
            Return measuredLengthLimitMm
        End If

        Dim fullTapDepth As Boolean = False

        ' A tap flagged as full depth runs to the hole bottom, so there is nothing to remove;
        ' FullThreadDepth below is handled the same way. A flag that cannot be read counts as not
        ' set, and the check falls through to the depth comparison.
        If TryReadManualBooleanNoReflection(tapInfo, "FullTapDepth", fullTapDepth) AndAlso fullTapDepth Then
            Return measuredLengthLimitMm
        End If

        Dim fullThreadDepth As Boolean = False

        If TryReadManualBooleanNoReflection(tapInfo, "FullThreadDepth", fullThreadDepth) AndAlso fullThreadDepth Then
            Return measuredLengthLimitMm
        End If

        ' Both depths come back in mm (Inventor centimetres times 10), or 0 when unreadable.
        ' Values at or below 0.001 mm are treated as missing rather than as real depths.
        Dim holeDepthMm As Double = ReadManualLengthMmNoReflection(limitHoleFeature, "Depth")
        Dim threadDepthMm As Double = ReadManualLengthMmNoReflection(tapInfo, "ThreadDepth")

        If holeDepthMm <= 0.001 OrElse threadDepthMm <= 0.001 Then
            Return measuredLengthLimitMm
        End If

        ' Example: hole depth 20 mm and thread depth 15 mm give 5 mm to subtract. A thread deeper
        ' than the hole clamps to 0 here, and the measurement is kept.
        Dim subtractMm As Double = Math.Max(0.0, holeDepthMm - threadDepthMm)

        If subtractMm <= 0.001 Then
            Return measuredLengthLimitMm
        End If

        ' Clamped at zero, so a subtraction larger than the measurement never gives a negative
        ' limit. For example, measured 30 mm minus 5 mm gives 25 mm, while 3 mm minus 5 mm gives
        ' 0.
        Dim correctedMm As Double = Math.Max(0.0, measuredLengthLimitMm - subtractMm)

        ' Numbers are formatted with the invariant culture, so the log uses a dot decimal
        ' separator whatever the user's locale.
        ManualInsertLog(
        "MANUAL INSERT blind tap length correction | measuredMm=" & measuredLengthLimitMm.ToString(
            "0.###",
            CultureInfo.InvariantCulture) &
        " | holeDepthMm=" & holeDepthMm.ToString(
            "0.###",
            CultureInfo.InvariantCulture) &
        " | threadDepthMm=" & threadDepthMm.ToString(
            "0.###",
            CultureInfo.InvariantCulture) &
        " | subtractMm=" & subtractMm.ToString(
            "0.###",
            CultureInfo.InvariantCulture) &
        " | correctedMm=" & correctedMm.ToString(
            "0.###",
            CultureInfo.InvariantCulture))

        Return correctedMm

    End Function

    ''' <summary>
    ''' Reads a property by late-bound name and converts it with CBool. It returns False, with
    ''' result False, when the property is missing, throws, is Nothing or cannot be converted, so
    ''' callers treat an unknown flag the same as a false one.
    ''' </summary>
    Private Function TryReadManualBooleanNoReflection(
        ByVal instance As Object,
        ByVal propertyName As String,
        ByRef result As Boolean) As Boolean

        result = False

        Try
            Dim value As Object =
            CallByName(
                instance,
                propertyName,
                CallType.Get)

            If value Is Nothing Then Return False

            result = CBool(value)

            Return True

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a length property in millimetres, never negative. It tries three shapes in order: an
    ''' Inventor Parameter (its Value), any object exposing a Value property, and finally the raw
    ''' value as a number. Each path multiplies Inventor's centimetre value by 10; for example, 1.2
    ''' becomes 12 mm. Every unreadable case yields 0, which callers treat as missing.
    ''' </summary>
    Private Function ReadManualLengthMmNoReflection(
        ByVal instance As Object,
        ByVal propertyName As String) As Double

        If instance Is Nothing Then Return 0.0

        Dim value As Object = Nothing

        Try
            value =
            CallByName(
                instance,
                propertyName,
                CallType.Get)
        Catch
            value = Nothing
        End Try

        If value Is Nothing Then Return 0.0

        Try
            Dim inventorParameter As Inventor.Parameter =
            TryCast(value, Inventor.Parameter)

            If inventorParameter IsNot Nothing Then
                ' A negative parameter value is clamped to 0, which the caller then treats as a
                ' missing depth.
                Return Math.Max(0,
                                inventorParameter.Value * 10.0)
            End If
        Catch
        End Try

        ' Objects that are not a Parameter but expose Value are unwrapped here; if that throws or
        ' returns Nothing, the raw value itself is tried as a number.
        Try
            Dim innerValue As Object =
            CallByName(
                value,
                "Value",
                CallType.Get)

            If innerValue IsNot Nothing Then Return Math.Max(0.0,
                    Convert.ToDouble(innerValue,
                                     CultureInfo.InvariantCulture) * 10.0)
        Catch
        End Try

        Try
            Return Math.Max(0.0,
                Convert.ToDouble(value,
                             CultureInfo.InvariantCulture) * 10.0)

        Catch
            Return 0.0
        End Try

    End Function
    ''' <summary>
    ''' Finds the hole feature that owns an assembly edge by checking each face that shares the
    ''' edge, stopping at the first face that resolves. The containing occurrence is passed along so
    ''' that a face can still be matched against that part's hole features when the direct
    ''' CreatedByFeature lookup gives nothing.
    ''' </summary>
    Private Function TryResolveManualHoleFeatureFromEdge(
    ByVal edgeProxy As Inventor.EdgeProxy,
    ByRef result As Inventor.HoleFeature) As Boolean

        result = Nothing

        If edgeProxy Is Nothing Then Return False

        Dim sourceOcc As Inventor.ComponentOccurrence = Nothing

        Try
            sourceOcc = edgeProxy.ContainingOccurrence
        Catch
            sourceOcc = Nothing
        End Try

        For Each faceProxy As Inventor.FaceProxy In GetManualFaceProxiesFromEdge(edgeProxy)
            If TryResolveManualHoleFeatureFromFace(faceProxy, sourceOcc, result) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Two-stage lookup. First, the native face's CreatedByFeature is cast to HoleFeature; any
    ''' other feature type gives Nothing and falls through. Second, every hole feature in the
    ''' occurrence's part definition is searched for a face that is the same object as the native
    ''' face.
    ''' </summary>
    Private Function TryResolveManualHoleFeatureFromFace(
        ByVal sourceFace As Inventor.FaceProxy,
        ByVal sourceOcc As Inventor.ComponentOccurrence,
        ByRef result As Inventor.HoleFeature) As Boolean

        result = Nothing

        If sourceFace Is Nothing Then Return False

        Dim nativeFace As Inventor.Face = Nothing

        Try
            ' NativeObject maps the assembly-context proxy back to the face inside the part
            ' definition, which is the object that features and their face collections refer to.
            nativeFace = sourceFace.NativeObject
        Catch
            nativeFace = Nothing
        End Try

        If nativeFace IsNot Nothing Then

            Try
                result = TryCast(
                    CallByName(
                        nativeFace,
                        "CreatedByFeature",
                        CallType.Get),
                    Inventor.HoleFeature)

                If result IsNot Nothing Then Return True

            Catch
            End Try

        End If

        ' The fallback search needs both the native face and the occurrence. An occurrence whose
        ' definition is not a PartComponentDefinition ends the search with False.
        If nativeFace Is Nothing OrElse sourceOcc Is Nothing Then Return False

        Dim sourceCompDef As Inventor.PartComponentDefinition =
            TryCast(sourceOcc.Definition, Inventor.PartComponentDefinition)

        If sourceCompDef Is Nothing Then Return False

        Try
            For Each holeFeature As Inventor.HoleFeature In sourceCompDef.Features.HoleFeatures
                ' Each feature has its own Try, so one feature that cannot be read is skipped
                ' without stopping the scan of the others.
                Try
                    For Each candidateFace As Inventor.Face In holeFeature.Faces
                        ' Matching uses reference identity with Is, so only the same face object
                        ' returned by both collections counts as a hit.
                        If candidateFace Is nativeFace Then
                            result = holeFeature
                            Return True
                        End If
                    Next

                Catch
                End Try
            Next

        Catch
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Measures the length limit as the distance from the first mount's centre to the limit edge's
    ''' circle centre, projected onto the mount axis, so sideways offset between the two edges is
    ''' ignored. It returns False for a missing mount, centre, axis or edge, for a limit edge that
    ''' is not circular, for an axis of near-zero length, or for a distance of 0.001 mm or less.
    ''' </summary>
    Private Function TryComputeManualLengthLimitMm(
        ByVal firstMount As RoboManualMountPoint,
        ByVal limitEdge As Inventor.EdgeProxy,
        ByRef lengthLimitMm As Double) As Boolean

        lengthLimitMm = 0.0

        If firstMount Is Nothing Then Return False

        If firstMount.CenterPoint Is Nothing Then Return False

        If firstMount.AxisVector Is Nothing Then Return False

        If limitEdge Is Nothing Then Return False

        Dim limitCenter As Inventor.Point = Nothing
        Dim limitRadiusCm As Double = 0.0

        If Not TryGetManualCircularEdgeCenterAndRadius(limitEdge,
                                                       limitCenter,
                                                       limitRadiusCm) Then
            Return False
        End If

        Dim ax As Double =
            firstMount.AxisVector.X

        Dim ay As Double =
            firstMount.AxisVector.Y

        Dim az As Double =
            firstMount.AxisVector.Z

        Dim axisLen As Double =
            Math.Sqrt(ax * ax + ay * ay + az * az)

        If axisLen <= 0.0000001 Then Return False

        ' The axis is normalised so that the dot product below gives the true distance along the
        ' axis, whatever length the stored vector has.
        ax /= axisLen
        ay /= axisLen
        az /= axisLen

        Dim dx As Double =
            limitCenter.X - firstMount.CenterPoint.X

        Dim dy As Double =
            limitCenter.Y - firstMount.CenterPoint.Y

        Dim dz As Double =
            limitCenter.Z - firstMount.CenterPoint.Z

        ' Abs makes the result independent of which way the axis points. Example: axis (0,0,2)
        ' normalises to (0,0,1); centres (0,0,0) and (0.5,0.3,-2.5) cm give |-2.5| = 2.5 cm.
        Dim distanceCm As Double =
            Math.Abs(dx * ax + dy * ay + dz * az)

        ' Converts Inventor's centimetres to millimetres, so the 2.5 cm above becomes 25 mm.
        Dim distanceMm As Double =
            distanceCm * 10.0

        If distanceMm <= 0.001 Then Return False

        lengthLimitMm = distanceMm

        Return lengthLimitMm > 0.001

    End Function

    ''' <summary>
    ''' Generic late-bound getter. It returns False for a null instance, a blank property name, a
    ''' throw or a Nothing value, and value is Nothing on every False path.
    ''' </summary>
    Private Function TryGetManualComPropertyNoReflection(
        ByVal instance As Object,
        ByVal propertyName As String,
        ByRef value As Object) As Boolean

        value = Nothing

        If instance Is Nothing Then Return False

        If String.IsNullOrWhiteSpace(propertyName) Then Return False

        Try
            value =
                CallByName(
                    instance,
                    propertyName,
                    CallType.Get)

            Return value IsNot Nothing

        Catch
            value = Nothing
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Takes the axis of the first cylindrical face that shares the edge, copies it into a new
    ''' TransientGeometry vector and normalises it where possible. Faces of other surface types, and
    ''' cylinders without an axis, are skipped. If no cylinder is found, or the enumeration throws,
    ''' the method returns False with axisVector Nothing.
    ''' </summary>
    Private Function TryResolveManualEdgeAxisVector(
        ByVal edgeProxy As Inventor.EdgeProxy,
        ByRef axisVector As Inventor.Vector) As Boolean

        axisVector = Nothing

        If edgeProxy Is Nothing Then Return False

        Try
            For Each candidateFaceProxy As Inventor.FaceProxy In GetManualFaceProxiesFromEdge(edgeProxy)
                If candidateFaceProxy Is Nothing Then Continue For

                If candidateFaceProxy.SurfaceType <> Inventor.SurfaceTypeEnum.kCylinderSurface Then Continue For

                Dim cyl As Inventor.Cylinder =
                    TryCast(candidateFaceProxy.Geometry, Inventor.Cylinder)

                If cyl Is Nothing Then Continue For
                If cyl.AxisVector Is Nothing Then Continue For

                axisVector = ThisApplication.TransientGeometry.CreateVector(cyl.AxisVector.X,
                                                                            cyl.AxisVector.Y,
                                                                            cyl.AxisVector.Z)
                ' If Normalize throws, the copy is still returned as a success without being
                ' normalised.
                Try
                    axisVector.Normalize()
                Catch
                End Try

                Return True
            Next
        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' From the faces that share the edge, keeps the first planar face and the first conical face
    ''' it meets. Either output stays Nothing when no face of that surface type touches the edge.
    ''' </summary>
    Private Sub TryFindManualSeatFacesForCircularEdge(
    ByVal edgeProxy As Inventor.EdgeProxy,
    ByRef planarSeatFace As Inventor.FaceProxy,
    ByRef coneSeatFace As Inventor.FaceProxy)

        planarSeatFace = Nothing
        coneSeatFace = Nothing

        If edgeProxy Is Nothing Then Exit Sub

        For Each faceProxy As Inventor.FaceProxy In GetManualFaceProxiesFromEdge(edgeProxy)
            If faceProxy Is Nothing Then Continue For

            Select Case faceProxy.SurfaceType
                Case Inventor.SurfaceTypeEnum.kPlaneSurface
                    If planarSeatFace Is Nothing Then
                        planarSeatFace = faceProxy
                    End If

                Case Inventor.SurfaceTypeEnum.kConeSurface
                    If coneSeatFace Is Nothing Then
                        coneSeatFace = faceProxy
                    End If
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Collects the faces of the edge that are FaceProxy objects (assembly-context faces) and drops
    ''' any other entries. It always returns a list: empty for a null edge, and holding the faces
    ''' gathered so far if the enumeration throws midway. Callers can therefore loop over the result
    ''' without checking for null.
    ''' </summary>
    Private Function GetManualFaceProxiesFromEdge(
    ByVal edgeProxy As Inventor.EdgeProxy) _
    As List(Of Inventor.FaceProxy)

        Dim result As New List(Of Inventor.FaceProxy)

        If edgeProxy Is Nothing Then Return result

        Try
            For Each faceObj As Object In edgeProxy.Faces
                Dim faceProxy As Inventor.FaceProxy =
                    TryCast(faceObj, Inventor.FaceProxy)

                If faceProxy IsNot Nothing Then result.Add(faceProxy)
            Next
        Catch
        End Try

        Return result

    End Function
    ''' <summary>
    ''' A missing toolbar, or a throw while reading its mode, counts as not being in Insert mode.
    ''' </summary>
    Private Function IsManualInsertToolbarModeActive() As Boolean

        Try
            Return miniToolBar IsNot Nothing AndAlso
               miniToolBar.ActiveMode = RoboHoleMode.Insert
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Tears down a manual insert pick once the toolbar has switched away from Insert mode. It does
    ''' nothing while Insert mode is still active, or when there is neither a session nor a pick in
    ''' progress. The running pick is stopped before the state is cleared, so no late pick lands in
    ''' a cleared session.
    ''' </summary>
    Private Sub StopManualInsertIfToolbarLeftInsert()

        If IsManualInsertToolbarModeActive() Then Exit Sub

        If _manualInsertSession Is Nothing AndAlso Not IsManualInsertEdgePickActive() Then Exit Sub

        Try
            If _picker IsNot Nothing AndAlso _picker.IsActive Then _picker.StopCurrentPick()
        Catch
        End Try

        ClearManualInsertRuntimeState()

    End Sub

    Private Function IsManualInsertEdgePickActive() As Boolean

        ' A pick counts as in progress whenever the stage is anything other than None.
        Return _manualInsertPickStage <> RoboManualInsertPickStage.None

    End Function

    ''' <summary>
    ''' Resets all manual-insert state. Highlights go first, which also refreshes the view; then the
    ''' stage, the session and any pending first mount are reset. Mounts collected so far are
    ''' discarded along with the session.
    ''' </summary>
    Private Sub ClearManualInsertRuntimeState()

        ClearManualInsertHighlights()

        _manualInsertPickStage = RoboManualInsertPickStage.None
        _manualInsertSession = Nothing
        _manualInsertFirstMount = Nothing

    End Sub

    ''' <summary>
    ''' Starts or restarts the placement-edge pick. With startNewSession True, all state is cleared
    ''' first. Otherwise the current session is kept, and a new one is created only when there is
    ''' none or when the toolbar's mode, or the length mode derived from it, differs from the
    ''' session's. The method exits silently when the loop has stopped, the toolbar is unavailable
    ''' or an operation is running.
    ''' </summary>
    Private Sub BeginManualInsertPlacementPick(
        Optional ByVal startNewSession As Boolean = True)

        If Not continueLoop Then Exit Sub

        If miniToolBar Is Nothing OrElse miniToolBar._toolBar Is Nothing Then Exit Sub

        If _isRunningOperation Then Exit Sub

        Try
            EnsureTopAssemblyContext()

            If startNewSession Then
                ClearManualInsertRuntimeState()
            End If

            Dim manualMode As RoboManualInsertMode =
                miniToolBar.SelectedManualInsertMode

            Dim lengthMode As RoboManualInsertLengthMode =
                GetManualInsertLengthModeForMode(manualMode)

            ' Example: a session began as AutoScrews with PerMount, and the setting then changed
            ' to session-wide. The derived lengthMode now differs, so a fresh session with no
            ' mounts replaces it.
            Dim shouldCreateNewSession As Boolean =
                _manualInsertSession Is Nothing OrElse
                _manualInsertSession.Mode <> manualMode OrElse
                _manualInsertSession.LengthMode <> lengthMode

            If shouldCreateNewSession Then
                ' A new session clears the log file and writes a header with the mode, the length
                ' mode and the toolbar bindings, so each log covers one session.
                RoboLog.ClearLogFile(
                    "robohole_copy_log.txt",
                    "ROBOHOLE",
                    RoboLog.ENABLE_JOIN_FILE_LOG)

                _manualInsertSession =
                    New RoboManualInsertSession With {
                        .Mode = manualMode,
                        .LengthMode = lengthMode
                    }

                ' A pending first mount from the replaced session must not carry over into the new
                ' one.
                _manualInsertFirstMount = Nothing

                RoboLog.LogSepIf(
                    RoboLog.ENABLE_JOIN_FILE_LOG,
                    "ROBOHOLE TEST START")

                ManualInsertLogSep(
                    "PICK START")

                ManualInsertLog(
                    "mode=" & _manualInsertSession.Mode.ToString())

                ManualInsertLog(
                    "lengthMode=" & _manualInsertSession.LengthMode.ToString())

                ManualInsertLog(
                    "perMountFlag=" &
                    ManualInsertAutoScrewLengthPerMountEnabled().ToString())

                ManualInsertLogToolbarSnapshot()
            End If

            ' The stage is set before the pick starts, so HandleManualInsertEdgePicked routes the
            ' next edge to the placement handler.
            _manualInsertPickStage =
                RoboManualInsertPickStage.PlacementEdge

            Dim promptText As String =
                "INSERT: wskaż krawędź montażową"

            ' Once at least one mount is collected, the prompt changes to say that ESC finishes
            ' and runs the insert.
            If _manualInsertSession.Mounts.Count > 0 Then

                promptText =
                    "INSERT: wskaż kolejną krawędź montażową. ESC kończy."
            End If

            _picker.BeginPickSingleEdge(
                SelectionFilterEnum.kAllEntitiesFilter,
                promptText,
                True)

            miniToolBar.IsInputLocked = False

            Try
                ThisApplication.StatusBarText = promptText
            Catch
            End Try

        Catch ex As Exception

            ' On failure only the stage is reset, so a later pick is not routed as a placement;
            ' the session and its mounts are kept.
            _manualInsertPickStage = RoboManualInsertPickStage.None

            MsgBox(
                "Manual INSERT pick ERROR: " & ex.Message,
                vbExclamation + vbOKOnly,
                "ROBOHOLE")

        End Try

    End Sub
    ''' <summary>
    ''' Entry point for every picked edge, routed by _manualInsertPickStage. A Nothing edge reopens
    ''' the placement pick and keeps the session. When no session exists, one is made from the
    ''' toolbar mode without setting its length mode. An unexpected stage resets to None and starts
    ''' no new pick.
    ''' </summary>
    Private Sub HandleManualInsertEdgePicked(
    ByVal edgeProxy As Inventor.EdgeProxy)

        If edgeProxy Is Nothing Then
            BeginManualInsertPlacementPick(False)
            Return
        End If

        If _manualInsertSession Is Nothing Then
            _manualInsertSession = New RoboManualInsertSession With {
                .Mode = miniToolBar.SelectedManualInsertMode
            }
        End If

        Select Case _manualInsertPickStage

            Case RoboManualInsertPickStage.PlacementEdge
                HandleManualInsertPlacementEdgePicked(edgeProxy)

            Case RoboManualInsertPickStage.LengthLimitEdge
                HandleManualInsertLengthLimitEdgePicked(edgeProxy)

            Case Else
                _manualInsertPickStage = RoboManualInsertPickStage.None

        End Select

    End Sub
    ''' <summary>
    ''' Turns a placement edge into a mount. An edge that is not circular gives no mount, a status
    ''' message and a new placement pick. In modes that need a length limit, the mount is parked in
    ''' _manualInsertFirstMount and a second pick for the limit edge begins; otherwise the mount is
    ''' added straight away.
    ''' </summary>
    Private Sub HandleManualInsertPlacementEdgePicked(
    ByVal edgeProxy As Inventor.EdgeProxy)

        If _manualInsertSession Is Nothing Then
            BeginManualInsertPlacementPick(True)
            Return
        End If

        Dim currentMount As RoboManualMountPoint =
            AnalyzeManualCircularEdgeMountPoint(edgeProxy)

        If currentMount Is Nothing Then

            Try
                ThisApplication.StatusBarText =
                "INSERT: to nie jest krawędź okrągła / łukowa."
            Catch
            End Try

            BeginManualInsertPlacementPick(False)
            Return

        End If

        HighlightManualInsertMountEdge(currentMount.InsertRefEdge)

        ' PerMount asks for a limit on every mount; SessionWide asks only until the session has a
        ' limit; all other modes never ask.
        If ManualInsertShouldAskLengthLimitForCurrentMount() Then

            _manualInsertFirstMount = currentMount
            _manualInsertPickStage =
            RoboManualInsertPickStage.LengthLimitEdge

            Dim secondPromptText As String

            If _manualInsertSession.LengthMode =
           RoboManualInsertLengthMode.PerMount Then

                secondPromptText =
                "INSERT AUTO: wskaż drugą krawędź jako limit długości tego insertu"

            Else

                secondPromptText =
                "INSERT AUTO: wskaż drugą krawędź jako limit długości sesji"

            End If

            _picker.BeginPickSingleEdge(
            SelectionFilterEnum.kAllEntitiesFilter,
            secondPromptText,
            True)

            Try
                ThisApplication.StatusBarText = secondPromptText
            Catch
            End Try

            Return
        End If

        ' Once a session-wide limit has been measured, a mount without its own limit inherits it.
        ' Example: with a session limit of 25 mm, a new mount whose limit is 0 gets 25 mm.
        If _manualInsertSession.Mode = RoboManualInsertMode.AutoScrews AndAlso
       _manualInsertSession.LengthMode =
       RoboManualInsertLengthMode.SessionWide AndAlso
       currentMount.LengthLimitMm <= 0.0 AndAlso
       _manualInsertSession.LengthLimitMm > 0.0 Then

            currentMount.LengthLimitMm =
            _manualInsertSession.LengthLimitMm
        End If

        AddManualInsertMountAndContinue(currentMount)

    End Sub

    ''' <summary>
    ''' Completes the pending mount with a length limit measured from the limit edge, then adds it.
    ''' Without a pending mount the whole session is restarted. When the distance cannot be
    ''' computed, the same limit pick is reopened, and the pending mount and stage stay unchanged.
    ''' </summary>
    Private Sub HandleManualInsertLengthLimitEdgePicked(
        ByVal edgeProxy As Inventor.EdgeProxy)

        If _manualInsertFirstMount Is Nothing Then
            BeginManualInsertPlacementPick(True)
            Return
        End If

        Dim lengthLimitMm As Double = 0.0

        If Not TryComputeManualLengthLimitMm(
               _manualInsertFirstMount,
               edgeProxy,
               lengthLimitMm) Then

            Dim retryLimitText As String =
                "INSERT AUTO: nie udało się policzyć długości. Wskaż limit ponownie."

            _picker.BeginPickSingleEdge(
                SelectionFilterEnum.kAllEntitiesFilter,
                retryLimitText,
                True)

            Try
                ThisApplication.StatusBarText =
                retryLimitText
            Catch
            End Try

            Return

        End If

        ' The blind-tap correction is applied to the axial distance before the value is stored
        ' anywhere.
        lengthLimitMm =
            ResolveManualInsertMeasuredLengthLimitMm(
                edgeProxy,
                lengthLimitMm)

        HighlightManualInsertLengthEdge(edgeProxy)

        ' PerMount stores the limit on this mount only. SessionWide also stores it on the session,
        ' so later mounts inherit it and ManualInsertShouldAskLengthLimitForCurrentMount stops
        ' asking.
        If _manualInsertSession.LengthMode = RoboManualInsertLengthMode.PerMount Then
            _manualInsertFirstMount.LengthLimitMm = lengthLimitMm
        Else
            _manualInsertSession.LengthLimitMm = lengthLimitMm
            _manualInsertFirstMount.LengthLimitMm = lengthLimitMm
        End If

        AddManualInsertMountAndContinue(_manualInsertFirstMount)

        ' Cleared after the add. The placement pick that the add has already started keeps the
        ' session, and it does not touch this field in that case.
        _manualInsertFirstMount = Nothing

    End Sub

    ''' <summary>
    ''' Appends a mount to the session, logs it and reopens the placement pick, which keeps the loop
    ''' going until a cancel ends it.
    ''' </summary>
    Private Sub AddManualInsertMountAndContinue(
        ByVal mount As RoboManualMountPoint)

        If mount Is Nothing Then Exit Sub

        If _manualInsertSession Is Nothing Then
            BeginManualInsertPlacementPick(True)
            Exit Sub
        End If

        ' The same inheritance check as in the placement handler, repeated so that every path into
        ' this method gives a mount with no limit the session-wide value.
        If _manualInsertSession.Mode = RoboManualInsertMode.AutoScrews AndAlso
   _manualInsertSession.LengthMode = RoboManualInsertLengthMode.SessionWide AndAlso
   mount.LengthLimitMm <= 0.0 AndAlso
   _manualInsertSession.LengthLimitMm > 0.0 Then

            mount.LengthLimitMm = _manualInsertSession.LengthLimitMm
        End If

        _manualInsertSession.Mounts.Add(mount)

        ' The logged length is the effective one: the mount's own limit, otherwise the session's,
        ' otherwise 0.
        Dim requiredLengthMm As Double =
    GetManualMountRequiredLengthMm(mount)

        ManualInsertLog(
    "Mount accepted | index=" &
    _manualInsertSession.Mounts.Count.ToString() &
    " | diaMm=" &
    mount.DiameterMm.ToString(
        "0.###",
        CultureInfo.InvariantCulture) &
    " | hasCone=" &
    mount.HasConeSeat.ToString() &
    " | lengthMode=" &
    _manualInsertSession.LengthMode.ToString() &
    " | lengthLimitMm=" &
    requiredLengthMm.ToString(
        "0.###",
        CultureInfo.InvariantCulture))

        BeginManualInsertPlacementPick(False)

    End Sub

    ''' <summary>
    ''' A cancel or ESC ends the pick loop. With at least one mount the collected session is
    ''' executed; otherwise the state is cleared. _manualInsertEscHandling blocks re-entry while
    ''' this runs, for example a second cancel raised during settling or execution, and Finally
    ''' resets it even if execution throws.
    ''' </summary>
    Private Sub HandleManualInsertEdgePickCancelled()

        If _manualInsertEscHandling Then Exit Sub

        _manualInsertEscHandling = True

        Try
            ' The stage is cleared first, so any edge pick delivered while settling falls into the
            ' router's reset branch instead of adding a mount.
            _manualInsertPickStage = RoboManualInsertPickStage.None
            SettleAfterInteractiveTransition()

            Dim mountsCount As Integer = 0
            Try
                If _manualInsertSession IsNot Nothing AndAlso _manualInsertSession.Mounts IsNot Nothing Then
                    mountsCount = _manualInsertSession.Mounts.Count
                End If
            Catch
                mountsCount = 0
            End Try

            ManualInsertLog(
                "PICK CANCELLED / ESC FINISH | mounts=" & mountsCount.ToString())

            If mountsCount > 0 Then
                ExecuteManualInsertFromPickedSession()
            Else
                ClearManualInsertRuntimeState()

                Try
                    ThisApplication.StatusBarText =
                        "INSERT: anulowano pustą sesję."
                Catch
                End Try
            End If

        Finally
            _manualInsertEscHandling = False
        End Try

    End Sub



    ''' <summary>
    ''' Logs the toolbar's selected mode and the display name of each fastener binding once, when a
    ''' session starts.
    ''' </summary>
    Private Sub ManualInsertLogToolbarSnapshot()

        If miniToolBar Is Nothing Then Exit Sub

        ManualInsertLog(
        "mode=" &
        miniToolBar.SelectedManualInsertMode.ToString())

        ManualInsertLog(
        "screwBinding=" &
        miniToolBar.SelectedJoinScrewBindingDisplayName)

        ManualInsertLog(
        "countersunkBinding=" &
        miniToolBar.SelectedJoinCountersunkScrewBindingDisplayName)

        ManualInsertLog(
        "dowelBinding=" &
        miniToolBar.SelectedJoinDowelBindingDisplayName)

        ManualInsertLog(
        "washerBinding=" &
        miniToolBar.SelectedJoinHeadWasherBindingDisplayName)

        ManualInsertLog(
        "nutBinding=" &
        miniToolBar.SelectedJoinNutBindingDisplayName)

        ManualInsertLog(
        "insertBinding=" &
        miniToolBar.SelectedJoinInsertBindingDisplayName)

    End Sub

    ''' <summary>
    ''' Effective length limit: the mount's own positive limit wins, then the session's positive
    ''' limit, and 0 means no limit is known.
    ''' </summary>
    Private Function GetManualMountRequiredLengthMm(
    ByVal mount As RoboManualMountPoint) As Double

        If mount IsNot Nothing AndAlso
           mount.LengthLimitMm > 0.0 Then

            Return mount.LengthLimitMm

        End If

        If _manualInsertSession IsNot Nothing AndAlso
           _manualInsertSession.LengthLimitMm > 0.0 Then

            Return _manualInsertSession.LengthLimitMm

        End If

        Return 0.0

    End Function

    ''' <summary>
    ''' MANUAL's DŁUGOŚĆ: the lengths (mm) of the bound screw or dowel family's rows of the size given
    ''' (its diameter, "M8" for M8x1.25 rows), read as the JOIN catalogue reads them; none for a family
    ''' without rows, a binding without a length column or one of another kind (MANUAL takes no length
    ''' for it). With no size given, ROZMIAR's values: the rows' primary cells (an insert's outer
    ''' thread, which MANUAL chooses it by).
    ''' </summary>
    Private Function GetManualInsertCatalogLengths(bindingDisplayName As String, sizeText As String) As IEnumerable(Of String)
        ' The kind is normalised once and then decides both the size listing below and whether a
        ' length query is allowed.
        Dim binding As FastenerBindingRow = ResolveJoinBindingByDisplayName(bindingDisplayName)
        Dim snap As FastenerFamilySnapshotDto = FindJoinFamilySnapshotForBinding(binding)
        Dim sizeMm As Double = 0.0, rowMm As Double = 0.0, cell As String = ""
        Dim kind As String = FastenerBindingHelpers.NormalizeKindCode(binding?.Kind)
        ' An unusable family snapshot gives an empty list for both the size and the length query.
        If Not IsJoinFamilySnapshotUsable(snap) Then Return New String() {}
        If sizeText Is Nothing Then
            ' The shared cell variable is overwritten on each row, and its trimmed text is used
            ' only when that row's read succeeded. Blank results are dropped, and Distinct removes
            ' duplicates while keeping catalogue order.
            Return snap.Rows.Select(Function(r) If(If(kind = "Insert", TryResolveJoinThreadInsertCarrierThreadFromSnapshotRow(r, cell),
                                                      TryGetSnapshotRowCellText(r, binding.PrimaryColumnName, cell)), If(cell, "").Trim(), "")).
                Where(Function(v) v <> "").Distinct().ToList()
        End If
        ' Only screw and dowel bindings carry lengths. A size text that does not parse as a
        ' diameter also gives an empty list.
        If (kind <> "Screw" AndAlso kind <> "Dowel") OrElse Not TryParseManualDiameterMm(sizeText, sizeMm) Then Return New String() {}
        ' Rows are matched on diameter within 0.001 mm, then their lengths are deduplicated,
        ' sorted numerically and formatted invariantly. Example: rows of 8 mm diameter with
        ' lengths 20, 16 and 20, plus a 10 mm row of length 20, give "16" and "20" for size 8.
        Return snap.Rows.Select(Function(r) BuildJoinCatalogMatchFromSnapshotRowForBinding(r, binding)).
            Where(Function(m) m IsNot Nothing AndAlso TryParseManualDiameterMm(m.PrimaryNormalized, rowMm) AndAlso Math.Abs(rowMm - sizeMm) < 0.001).
            Select(Function(m) m.LengthMm).Distinct().OrderBy(Function(l) l).Select(Function(l) l.ToString("0.###", CultureInfo.InvariantCulture)).ToList()
    End Function

    Private Function ManualInsertAutoScrewLengthPerMountEnabled() _
    As Boolean

        ' A setting that is missing or cannot be read defaults to asking for a length on each
        ' mount.
        Try
            Return My.Settings.RH_ManualInsert_AutoScrewLengthPerMount
        Catch
            Return True
        End Try

    End Function

    Private Function GetManualInsertLengthModeForMode(
    ByVal mode As RoboManualInsertMode) _
    As RoboManualInsertLengthMode

        ' Only the two screw modes use a length limit; the per-mount setting chooses between
        ' PerMount and SessionWide, and every other mode gets None.
        Select Case mode

            Case RoboManualInsertMode.AutoScrews,
                 RoboManualInsertMode.FittedScrews

                If ManualInsertAutoScrewLengthPerMountEnabled() Then

                    Return RoboManualInsertLengthMode.PerMount
                End If

                Return RoboManualInsertLengthMode.SessionWide

            Case Else

                Return RoboManualInsertLengthMode.None

        End Select

    End Function

    Private Function ManualInsertShouldAskLengthLimitForCurrentMount() As Boolean

        If _manualInsertSession Is Nothing Then Return False

        ' Any mode other than the two screw modes, or a length mode of None, never asks for a
        ' limit edge.
        Select Case _manualInsertSession.Mode

            Case RoboManualInsertMode.AutoScrews,
                 RoboManualInsertMode.FittedScrews

                Select Case _manualInsertSession.LengthMode

                    Case RoboManualInsertLengthMode.PerMount

                        Return True

                    Case RoboManualInsertLengthMode.SessionWide

                        Return _manualInsertSession.LengthLimitMm <= 0.0

                    Case Else

                        Return False

                End Select

            Case Else

                Return False

        End Select

    End Function

    ''' <summary>
    ''' Clears both edge highlights, each in its own Try so that one failure does not block the
    ''' other. It then drops both references and refreshes the active view so the cleared highlights
    ''' disappear from screen.
    ''' </summary>
    Private Sub ClearManualInsertHighlights()

        Try
            If _manualInsertMountEdgeHighlight IsNot Nothing Then
                _manualInsertMountEdgeHighlight.Clear()
            End If
        Catch
        End Try

        Try
            If _manualInsertLengthEdgeHighlight IsNot Nothing Then
                _manualInsertLengthEdgeHighlight.Clear()
            End If
        Catch
        End Try

        _manualInsertMountEdgeHighlight = Nothing
        _manualInsertLengthEdgeHighlight = Nothing

        Try
            ThisApplication.ActiveView.Update()
        Catch
        End Try
    End Sub

End Class
