' Runs one Inventor selection session at a time. Each public Begin method funnels into
' BeginInteraction, which stops any previous session, records a mode, builds InteractionEvents
' with a single selection filter and starts it. The mode then drives three handlers. OnPreSelect
' decides whether a hovered entity is highlighted. OnSelect validates the clicked entity and
' either ends the session and raises a picked event or, in multi-pick modes, resets the selection
' and keeps going. OnTerminate raises a cancel or finished event when the session ends other than
' through StopCurrentPick. The shared flags _isActive, _suppressTerminateEvent, _sessionMode and
' two filter options tie these together and are reset whenever a session ends.
Option Strict On

Imports Inventor

Public Class RoboPicker

    ''' <summary>
    ''' Used for CommandManager when starting a session, ActiveView for refreshes and ActiveDocument
    ''' for clearing the document selection.
    ''' </summary>
    Private ReadOnly _app As Inventor.Application

    ''' <summary>
    ''' These three hold the current session's event sources; WithEvents wires the handlers below,
    ''' and setting them to Nothing detaches them. They are Nothing between sessions.
    ''' </summary>
    Private WithEvents _interaction As InteractionEvents
    Private WithEvents _selectEvents As SelectEvents
    Private WithEvents _keyboardEvents As KeyboardEvents

    ''' <summary>
    ''' True only from a successful Start until the session ends; the key, select and preselect
    ''' handlers check it first, so late events from a stopped session are ignored.
    ''' </summary>
    Private _isActive As Boolean = False
    ''' <summary>
    ''' Set True by StopCurrentPick before Stop so OnTerminate treats the end as programmatic and
    ''' raises no cancel or finished event. Cleared by BeginInteraction, CancelCurrentPickByUser and
    ''' OnTerminate, so it can stay True after StopCurrentPick until one of those runs.
    ''' </summary>
    Private _suppressTerminateEvent As Boolean = False

    ''' <summary>
    ''' Only the target face and depth reference modes start with this True, so the M hotkey works
    ''' only in those two sessions.
    ''' </summary>
    Private _allowHotkeys As Boolean = True

    ''' <summary>
    ''' Chooses the validation in OnPreSelect and OnSelect and the event raised on success or
    ''' termination. None means no session is running.
    ''' </summary>
    Private Enum PickerSessionMode
        None = 0
        TargetFace = 1
        WkretDepthReferenceFace = 2
        SourceFaces = 3
        SingleEdge = 4
        SingleVertex = 5
        SingleSketchPoint = 6
        SingleSketchCircle = 7
        MultiSketchPoints = 8
        ProjectionInsertFirstFace = 9
    End Enum

    Private _sessionMode As PickerSessionMode = PickerSessionMode.None

    ''' <summary>
    ''' TargetFace and WkretDepthReferenceFace both report through TargetFacePicked and
    ''' PickCancelled; the other modes have their own pairs, as mapped in OnSelect and OnTerminate.
    ''' </summary>
    Public Event TargetFacePicked(face As FaceProxy)
    Public Event PickCancelled()
    Public Event MeasureHotkeyPressed()
    Public Event StatusChanged(message As String)

    Public Event SourceFacePicked(face As FaceProxy)
    Public Event SourceFacePickingFinished()

    Public Event EdgePicked(edge As EdgeProxy)
    Public Event EdgePickCancelled()

    Public Event VertexPicked(vertex As VertexProxy)
    Public Event VertexPickCancelled()

    Public Event SketchPointPicked(sketchPointObj As Object)
    Public Event SketchCirclePicked(sketchCircleObj As Object)
    Public Event SketchEntityPickCancelled()

    Public Event SketchPointBatchPicked(sketchPointObj As Object)
    Public Event SketchPointBatchFinished()

    Public Event ProjectionInsertFirstFacePicked(face As FaceProxy)
    Public Event ProjectionInsertFirstPickFinished()

    ''' <summary>
    ''' Option flags for SourceFaces and SingleEdge, checked both at preselect (no highlight) and at
    ''' select (rejected with a status message). Reset whenever a session ends.
    ''' </summary>
    Private _sourceFacesCylinderOnly As Boolean = False
    Private _singleEdgeCircularOrArcOnly As Boolean = False

    Public Sub New(app As Inventor.Application)
        _app = app
    End Sub

    Public ReadOnly Property IsActive As Boolean
        Get
            Return _isActive
        End Get
    End Property

    ''' <summary>
    ''' StopCurrentPick runs first and tears down any running session, which also resets the option
    ''' flags, so callers that need those flags set them after this returns. The filter is the
    ''' coarse Inventor-level restriction; finer checks per mode happen in the handlers. _isActive
    ''' is set only after Start returns, so if Start throws the picker stays inactive.
    ''' </summary>
    Private Sub BeginInteraction(prompt As String,
                                 filter As SelectionFilterEnum,
                                 mode As PickerSessionMode,
                                 allowHotkeys As Boolean)
        StopCurrentPick()

        _suppressTerminateEvent = False
        _allowHotkeys = allowHotkeys
        _sessionMode = mode

        _interaction = _app.CommandManager.CreateInteractionEvents()
        _interaction.InteractionDisabled = False
        _interaction.StatusBarText = prompt

        _selectEvents = _interaction.SelectEvents
        _selectEvents.Enabled = True
        _selectEvents.SingleSelectEnabled = True
        ' Leftover selections and filters are cleared so that only the given filter applies.
        _selectEvents.ResetSelections()
        _selectEvents.ClearSelectionFilter()
        _selectEvents.AddSelectionFilter(filter)

        _keyboardEvents = _interaction.KeyboardEvents

        _interaction.Start()
        _isActive = True

        ' The prompt appears in Inventor's status bar and is also passed to listeners.
        RaiseEvent StatusChanged(prompt)
    End Sub

    Public Sub BeginPickTargetFace(Optional prompt As String = "Wskaż płaszczyznę docelową")
        BeginInteraction(prompt, SelectionFilterEnum.kPartFacePlanarFilter, PickerSessionMode.TargetFace, True)
    End Sub

    ''' <summary>
    ''' The filter allows any part face. OnPreSelect narrows highlighting to planes and cylinders,
    ''' while OnSelect accepts any FaceProxy and reports it through TargetFacePicked.
    ''' </summary>
    Public Sub BeginPickWkretDepthReferenceFace(Optional prompt As String = "WKRET: wskaż referencję głębokości (płaszczyzna lub walec). ESC = pomiń.")
        BeginInteraction(prompt, SelectionFilterEnum.kPartFaceFilter, PickerSessionMode.WkretDepthReferenceFace, True)
    End Sub

    ''' <summary>
    ''' The session stays open after each pick and raises SourceFacePicked once per accepted face.
    ''' When it ends other than through StopCurrentPick, OnTerminate raises
    ''' SourceFacePickingFinished.
    ''' </summary>
    Public Sub BeginPickSourceFaces(Optional prompt As String = "Wybierz powierzchnie źródłowe (ESC aby zakończyć)",
                                    Optional cylinderOnly As Boolean = False)
        BeginInteraction(prompt, SelectionFilterEnum.kPartFaceFilter, PickerSessionMode.SourceFaces, False)
        ' Set after BeginInteraction because the StopCurrentPick call inside it resets this flag
        ' to False.
        _sourceFacesCylinderOnly = cylinderOnly
    End Sub

    ''' <summary>
    ''' The caller supplies the Inventor filter, and circularOrArcOnly adds the IsCircularOrArcEdge
    ''' check on top of it.
    ''' </summary>
    Public Sub BeginPickSingleEdge(filter As SelectionFilterEnum,
                                   Optional prompt As String = "Wskaż krawędź",
                                   Optional circularOrArcOnly As Boolean = False)
        BeginInteraction(prompt, filter, PickerSessionMode.SingleEdge, False)
        _singleEdgeCircularOrArcOnly = circularOrArcOnly
    End Sub

    Public Sub BeginPickSingleVertex(Optional prompt As String = "Wskaż punkt")
        BeginInteraction(prompt, SelectionFilterEnum.kPartVertexFilter, PickerSessionMode.SingleVertex, False)
    End Sub

    ''' <summary>
    ''' Multi-pick: each valid point raises SketchPointBatchPicked and the session continues, and
    ''' ending it by any route except StopCurrentPick raises SketchPointBatchFinished.
    ''' </summary>
    Public Sub BeginPickSketchPointsBatch(Optional prompt As String = "Wskaż punkty szkicu (ESC aby zakończyć)")
        BeginInteraction(prompt, SelectionFilterEnum.kSketchPointFilter, PickerSessionMode.MultiSketchPoints, False)
    End Sub

    ''' <summary>
    ''' Ends the current session programmatically and may be called when none is running. The fields
    ''' are copied to locals first because the Finally block clears them. Each Inventor call is
    ''' wrapped so that a failure does not skip the later cleanup.
    ''' </summary>
    Public Sub StopCurrentPick()
        Dim intact = _interaction
        Dim selEv = _selectEvents

        ' 1) Oznacz stan, żeby event OnTerminate nie wyzwolił callbacku
        _isActive = False
        _suppressTerminateEvent = True

        Try
            ' 2) Najpierw wyczyść selekcję i filtr
            If selEv IsNot Nothing Then
                Try
                    selEv.Enabled = False
                Catch
                End Try

                ClearInventorSelectionState(selEv)
            Else
                ClearInventorSelectionState(Nothing)
            End If

            ' 3) Dopiero na końcu stop interakcji
            If intact IsNot Nothing Then
                Try
                    intact.Stop()
                Catch
                End Try
            End If

        Finally
            ' 4) Upewnij się, że nic nie zostanie po restore / kolejnym pickerze
            ClearInventorSelectionState(Nothing)

            ' Setting the WithEvents fields to Nothing unhooks the handlers from this session's
            ' objects, so events from them no longer reach this class.
            _selectEvents = Nothing
            _keyboardEvents = Nothing
            _interaction = Nothing
            _sessionMode = PickerSessionMode.None
            ' Nie opuszczamy _suppressTerminateEvent = True tutaj na stałe,
            ' bo event OnTerminate już może nie wystąpić

            _sourceFacesCylinderOnly = False
            _singleEdgeCircularOrArcOnly = False
        End Try
    End Sub

    ''' <summary>
    ''' The key arrives as a character code and both cases of M are accepted. The event only signals
    ''' the request; the session keeps running.
    ''' </summary>
    Private Sub _keyboardEvents_OnKeyPress(KeyASCII As Integer) Handles _keyboardEvents.OnKeyPress

        If Not _allowHotkeys Then Exit Sub
        If Not _isActive Then Exit Sub

        If KeyASCII = AscW("m"c) OrElse KeyASCII = AscW("M"c) Then
            RaiseEvent MeasureHotkeyPressed()
        End If
    End Sub

    ''' <summary>
    ''' Only the first entity of JustSelectedEntities is used, and the collection is indexed from 1.
    ''' If reading it throws, selectedEntity stays Nothing and the active mode reports a status
    ''' message instead of a pick.
    ''' </summary>
    Private Sub _selectEvents_OnSelect(JustSelectedEntities As ObjectsEnumerator,
                                       SelectionDevice As SelectionDeviceEnum,
                                       ModelPosition As Inventor.Point,
                                       ViewPosition As Point2d,
                                       View As Inventor.View) Handles _selectEvents.OnSelect
        If Not _isActive Then Exit Sub

        Dim selectedEntity As Object = Nothing

        Try
            If JustSelectedEntities IsNot Nothing AndAlso JustSelectedEntities.Count > 0 Then
                selectedEntity = JustSelectedEntities(1)
            End If
        Catch
        End Try

        ' Single-pick modes call StopCurrentPick before raising their picked event, so a handler
        ' that starts a new pick is not stopped afterwards and sees IsActive False. Rejected
        ' entities only raise StatusChanged and leave the session running.
        Select Case _sessionMode

            Case PickerSessionMode.TargetFace,
                 PickerSessionMode.WkretDepthReferenceFace

                Dim pickedFace = TryCast(selectedEntity, FaceProxy)
                If pickedFace Is Nothing Then
                    If _sessionMode = PickerSessionMode.WkretDepthReferenceFace Then
                        RaiseEvent StatusChanged("Wybrany obiekt nie jest FaceProxy. Wskaż płaszczyznę lub walec w złożeniu.")
                    Else
                        RaiseEvent StatusChanged("Wybrany obiekt nie jest FaceProxy. Wskaż planar FaceProxy w złożeniu.")
                    End If
                    Exit Sub
                End If

                ClearInventorSelectionState(_selectEvents)
                StopCurrentPick()
                RaiseEvent TargetFacePicked(pickedFace)

            Case PickerSessionMode.ProjectionInsertFirstFace
                Dim pickedFace = TryCast(selectedEntity, FaceProxy)
                If pickedFace Is Nothing Then
                    RaiseEvent StatusChanged("Wskaż FaceProxy: płaszczyznę albo cylinder otworu.")
                    Exit Sub
                End If

                ' A plane ends the session like a single pick. A cylinder keeps the session open,
                ' so several hole cylinders can be picked one after another, each raising
                ' ProjectionInsertFirstFacePicked, and ending the session then raises
                ' ProjectionInsertFirstPickFinished. Any other surface is rejected and deselected.
                Select Case pickedFace.SurfaceType
                    Case SurfaceTypeEnum.kPlaneSurface
                        ClearInventorSelectionState(_selectEvents)
                        StopCurrentPick()
                        RaiseEvent ProjectionInsertFirstFacePicked(pickedFace)

                    Case SurfaceTypeEnum.kCylinderSurface
                        ' The selection is reset before the event with the filter kept, so the
                        ' next click selects afresh. The view is refreshed on both sides of the
                        ' handler call, and a failed refresh is ignored.
                        ResetPickedSelection(_selectEvents)
                        Try
                            _app.ActiveView.Update()
                        Catch
                        End Try
                        RaiseEvent ProjectionInsertFirstFacePicked(pickedFace)
                        Try
                            _app.ActiveView.Update()
                        Catch
                        End Try
                    Case Else
                        RaiseEvent StatusChanged("W tym trybie wybierz płaszczyznę albo cylinder otworu.")
                        ResetPickedSelection(_selectEvents)
                End Select

            Case PickerSessionMode.SourceFaces
                Dim pickedFace = TryCast(selectedEntity, FaceProxy)
                If pickedFace Is Nothing Then
                    RaiseEvent StatusChanged("Wybrany obiekt nie jest FaceProxy. Wskaż powierzchnię FaceProxy w złożeniu.")
                    Exit Sub
                End If

                If _sourceFacesCylinderOnly AndAlso pickedFace.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then
                    RaiseEvent StatusChanged("W tym trybie można wskazywać wyłącznie cylindryczne FaceProxy otworów.")
                    ResetPickedSelection(_selectEvents)
                    Exit Sub
                End If

                ' Finally resets the selection even if a handler throws, so the next face can
                ' still be picked.
                Try
                    RaiseEvent SourceFacePicked(pickedFace)
                Finally
                    ResetPickedSelection(_selectEvents)
                End Try

            Case PickerSessionMode.SingleEdge
                Dim pickedEdge = TryCast(selectedEntity, EdgeProxy)
                If pickedEdge Is Nothing Then
                    RaiseEvent StatusChanged("Wybrany obiekt nie jest EdgeProxy. Wskaż krawędź w TOP złożenia.")
                    Exit Sub
                End If

                ' This repeats the OnPreSelect check, so a non-circular edge that passes the
                ' Inventor filter is also rejected at select time.
                If _singleEdgeCircularOrArcOnly AndAlso Not IsCircularOrArcEdge(pickedEdge) Then
                    RaiseEvent StatusChanged("Wskaż krawędź okrągłą albo łukową.")
                    ResetPickedSelection(_selectEvents)
                    Exit Sub
                End If

                ClearInventorSelectionState(_selectEvents)
                StopCurrentPick()
                RaiseEvent EdgePicked(pickedEdge)

            Case PickerSessionMode.SingleVertex
                Dim pickedVertex = TryCast(selectedEntity, VertexProxy)
                If pickedVertex Is Nothing Then
                    RaiseEvent StatusChanged("Wybrany obiekt nie jest VertexProxy. Wskaż punkt w TOP złożenia.")
                    Exit Sub
                End If

                ClearInventorSelectionState(_selectEvents)
                StopCurrentPick()
                RaiseEvent VertexPicked(pickedVertex)

            Case PickerSessionMode.SingleSketchPoint
                If selectedEntity Is Nothing Then
                    RaiseEvent StatusChanged("Nie wybrano punktu szkicu.")
                    Exit Sub
                End If

                ' Both plain sketch points and their proxies are accepted.
                If TypeOf selectedEntity IsNot SketchPoint AndAlso TypeOf selectedEntity IsNot SketchPointProxy Then
                    RaiseEvent StatusChanged("Wskaż punkt szkicu.")
                    Exit Sub
                End If

                ClearInventorSelectionState(_selectEvents)
                StopCurrentPick()
                RaiseEvent SketchPointPicked(selectedEntity)

            ' Only a non-Nothing entity is required here; the circular sketch curve filter chosen
            ' in BeginPickSingleSketchCircle is what restricts the type.
            Case PickerSessionMode.SingleSketchCircle
                If selectedEntity Is Nothing Then
                    RaiseEvent StatusChanged("Nie wybrano okręgu szkicu.")
                    Exit Sub
                End If

                ClearInventorSelectionState(_selectEvents)
                StopCurrentPick()
                RaiseEvent SketchCirclePicked(selectedEntity)

            Case PickerSessionMode.MultiSketchPoints
                If selectedEntity Is Nothing Then
                    RaiseEvent StatusChanged("Wskaż punkt szkicu.")
                    Exit Sub
                End If

                If TypeOf selectedEntity IsNot SketchPoint AndAlso TypeOf selectedEntity IsNot SketchPointProxy Then
                    RaiseEvent StatusChanged("Wskaż punkt szkicu.")
                    Exit Sub
                End If

                ' This follows the same pattern as cylinder picks: reset while keeping the filter,
                ' refresh the view around the event and keep the session running.
                ResetPickedSelection(_selectEvents)

                Try
                    _app.ActiveView.Update()
                Catch
                End Try

                RaiseEvent SketchPointBatchPicked(selectedEntity)

                Try
                    _app.ActiveView.Update()
                Catch
                End Try

        End Select
    End Sub

    ''' <summary>
    ''' Runs when the interaction ends. explicitStop is True unless StopCurrentPick set the suppress
    ''' flag, for example when Inventor ends the session itself or CancelCurrentPickByUser stops it.
    ''' Mode and SelectEvents are read before the fields are reset, and the event is raised only
    ''' after all state is cleared, so a handler can start a new pick without this method
    ''' overwriting it.
    ''' </summary>
    Private Sub _interaction_OnTerminate() Handles _interaction.OnTerminate
        Dim explicitStop As Boolean = Not _suppressTerminateEvent
        Dim mode = _sessionMode
        Dim selectEventsObj = _selectEvents

        _isActive = False
        ClearInventorSelectionState(selectEventsObj)

        _selectEvents = Nothing
        _keyboardEvents = Nothing
        _interaction = Nothing
        ' Clearing the flag here means the next session starts unsuppressed even when
        ' StopCurrentPick left it True.
        _suppressTerminateEvent = False
        _sessionMode = PickerSessionMode.None

        _sourceFacesCylinderOnly = False
        _singleEdgeCircularOrArcOnly = False

        If explicitStop Then
            Select Case mode
                Case PickerSessionMode.TargetFace,
                     PickerSessionMode.WkretDepthReferenceFace
                    RaiseEvent PickCancelled()

                Case PickerSessionMode.SourceFaces
                    RaiseEvent SourceFacePickingFinished()

                Case PickerSessionMode.SingleEdge
                    RaiseEvent EdgePickCancelled()

                Case PickerSessionMode.SingleVertex
                    RaiseEvent VertexPickCancelled()

                Case PickerSessionMode.SingleSketchPoint,
                     PickerSessionMode.SingleSketchCircle
                    RaiseEvent SketchEntityPickCancelled()

                Case PickerSessionMode.MultiSketchPoints
                    RaiseEvent SketchPointBatchFinished()

                Case PickerSessionMode.ProjectionInsertFirstFace
                    RaiseEvent ProjectionInsertFirstPickFinished()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Unlike StopCurrentPick, this leaves _suppressTerminateEvent False. When OnTerminate runs for
    ''' the stopped interaction, it therefore raises the mode's cancel or finished event, for
    ''' example SourceFacePickingFinished in SourceFaces mode. It does nothing when no session
    ''' exists and leaves the event fields for OnTerminate to clear.
    ''' </summary>
    Public Sub CancelCurrentPickByUser()
        Dim intact = _interaction
        Dim selEv = _selectEvents

        If intact Is Nothing Then Exit Sub

        _isActive = False
        _suppressTerminateEvent = False

        Try
            If selEv IsNot Nothing Then
                Try
                    selEv.Enabled = False
                Catch
                End Try
                ClearInventorSelectionState(selEv)
            Else
                ClearInventorSelectionState(Nothing)
            End If

            Try
                intact.Stop()
            Catch
            End Try
        Catch
        Finally
            ClearInventorSelectionState(Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Each step has its own Try so one failure does not skip the rest. With Nothing, only the
    ''' active document's SelectSet is cleared. Without an active document, nothing at document
    ''' level is cleared. With keepFilter, the session's selection filter stays in place.
    ''' </summary>
    Private Sub ClearInventorSelectionState(Optional ByVal sel As SelectEvents = Nothing, Optional ByVal keepFilter As Boolean = False)
        Try
            If sel IsNot Nothing Then
                Try
                    sel.ResetSelections()
                Catch
                End Try
                If Not keepFilter Then
                    Try
                        sel.ClearSelectionFilter()
                    Catch
                    End Try
                End If
            End If
        Catch
        End Try

        ' bezpieczne czyszczenie całego dokumentu bez zgłaszania wyjątków
        Try
            Dim doc As Document = Nothing
            Try
                doc = _app.ActiveDocument
            Catch
                doc = Nothing
            End Try

            If doc IsNot Nothing Then
                Try
                    ' This clears the active document's whole SelectSet, including selections not
                    ' made through this picker.
                    doc.SelectSet.Clear()
                Catch
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears the picked selection but keeps the session's selection filter in place.
    ''' </summary>
    Private Sub ResetPickedSelection(sel As SelectEvents)
        ' Used by the multi-pick paths and rejections, where the session continues and must still
        ' filter the next pick.
        ClearInventorSelectionState(sel, keepFilter:=True)
    End Sub

    ''' <summary>
    ''' Hotkeys are off. It ends on the first valid sketch point with SketchPointPicked, or raises
    ''' SketchEntityPickCancelled when the session ends any other way except through
    ''' StopCurrentPick.
    ''' </summary>
    Public Sub BeginPickSingleSketchPoint(Optional prompt As String = "Wskaż punkt szkicu")
        BeginInteraction(prompt, SelectionFilterEnum.kSketchPointFilter, PickerSessionMode.SingleSketchPoint, False)
    End Sub

    Public Sub BeginPickSingleSketchCircle(Optional prompt As String = "Wskaż okrąg szkicu")
        BeginInteraction(prompt, SelectionFilterEnum.kSketchCurveCircularFilter, PickerSessionMode.SingleSketchCircle, False)
    End Sub

    ''' <summary>
    ''' Runs while hovering. When the picker is inactive, DoHighlight is left as Inventor passed it.
    ''' </summary>
    Private Sub _selectEvents_OnPreSelect(ByRef PreSelectEntity As Object,
                                     ByRef DoHighlight As Boolean,
                                     ByRef MorePreSelectEntities As ObjectCollection,
                                     SelectionDevice As SelectionDeviceEnum,
                                     ModelPosition As Inventor.Point,
                                     ViewPosition As Point2d,
                                     View As Inventor.View) Handles _selectEvents.OnPreSelect
        If Not _isActive Then Exit Sub

        If Not IsAllowedPreselectEntity(PreSelectEntity) Then
            DoHighlight = False
        Else
            DoHighlight = True
        End If
    End Sub

    ''' <summary>
    ''' Decides highlighting only. A Nothing candidate is never highlighted, and modes without a
    ''' case here, such as ProjectionInsertFirstFace, allow every other candidate.
    ''' </summary>
    Private Function IsAllowedPreselectEntity(candidate As Object) As Boolean
        If candidate Is Nothing Then Return False

        Select Case _sessionMode

            Case PickerSessionMode.TargetFace
                Dim f = TryCast(candidate, FaceProxy)
                If f Is Nothing Then Return False
                ' TargetFace highlights planes only, while WkretDepthReferenceFace also allows
                ' cylinders.
                Return (f.SurfaceType = SurfaceTypeEnum.kPlaneSurface)

            Case PickerSessionMode.WkretDepthReferenceFace
                Dim f = TryCast(candidate, FaceProxy)
                If f Is Nothing Then Return False
                Select Case f.SurfaceType
                    Case SurfaceTypeEnum.kPlaneSurface,
                         SurfaceTypeEnum.kCylinderSurface
                        Return True
                    Case Else
                        Return False
                End Select

            Case PickerSessionMode.SourceFaces
                Dim f = TryCast(candidate, FaceProxy)
                If f Is Nothing Then Return False
                If _sourceFacesCylinderOnly AndAlso f.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Return False
                Return True

            Case PickerSessionMode.SingleSketchPoint,
                 PickerSessionMode.MultiSketchPoints
                Return (TypeOf candidate Is SketchPoint) OrElse (TypeOf candidate Is SketchPointProxy)

            Case PickerSessionMode.SingleSketchCircle
                Return TypeOf candidate Is SketchCircle

            Case PickerSessionMode.SingleEdge
                Dim e = TryCast(candidate, EdgeProxy)
                If e Is Nothing Then Return False
                If _singleEdgeCircularOrArcOnly AndAlso Not IsCircularOrArcEdge(e) Then Return False
                Return True
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Hotkeys are off; OnSelect decides per surface type whether the session ends or continues.
    ''' </summary>
    Public Sub BeginPickProjectionInsertFirstFace(Optional prompt As String = "Wskaż płaszczyznę albo cylindry otworów")
        BeginInteraction(prompt, SelectionFilterEnum.kPartFaceFilter, PickerSessionMode.ProjectionInsertFirstFace, False)
    End Sub

    ''' <summary>
    ''' Checks GeometryType first. If that throws or names another curve type, it falls back to the
    ''' type of the Geometry object, so an edge counts when either check recognises a circle or an
    ''' arc. It returns False for Nothing or when neither check succeeds.
    ''' </summary>
    Private Function IsCircularOrArcEdge(candidate As EdgeProxy) As Boolean
        If candidate Is Nothing Then Return False

        Try
            Select Case candidate.GeometryType
                Case CurveTypeEnum.kCircleCurve,
                     CurveTypeEnum.kCircularArcCurve
                    Return True
            End Select
        Catch
        End Try

        Try
            Dim g = candidate.Geometry

            If TypeOf g Is Circle Then
                Return True
            End If

            If TypeOf g Is Arc3d Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function
End Class
