' Part of a class implementing IRoboHoleExecutor. It holds the constants and session fields that
' the hole and join tools share, and it sorts join connection kinds into groups using their
' recipes. It also returns Inventor to the top assembly, decides whether associative projection
' may run based on adaptive diagnostics, and runs slot-insert plans. For slot inserts,
' ExecuteSlotInsertExecution validates the context and passes the preview plans to
' ExecuteSlotInsertPlansLocal. That method refreshes each plan's mount references from live
' geometry before calling ExecuteSingleJoinInsertPlan. The assembly is updated between inserts, so
' each refresh sees the geometry left by the insert before it.
Option Strict On

Imports Inventor
Imports System
Imports System.Linq
Imports System.Globalization
Imports System.Drawing
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Text
Imports System.Windows
Imports System.Runtime.InteropServices.Marshal
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Windows.Input
Imports Point = Inventor.Point
Imports System.Windows.Forms
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports Toolbar_ROBOHOLE.ToolbarRoboholeDiagnostics
Imports System.Reflection

Imports RoboNCFiles.RoboNCFileService

Partial Public Class ThisRule_ROBOHOLE
        Implements IRoboHoleExecutor

#Region "JOIN_FIT_CONSTANTS"

    ''' <summary>
    ''' Unitless ratios, unlike the _MM constants further down; the names tie them to a diameter.
    ''' They run in ascending order: screw 2.0 ≤ 2.5 ≤ 3.0.
    ''' </summary>
    Private Const JOIN_SCREW_MIN_ENGAGEMENT_D As Double = 2.0
    Private Const JOIN_SCREW_PREFERRED_ENGAGEMENT_D As Double = 2.5
    Private Const JOIN_SCREW_MAX_ENGAGEMENT_D As Double = 3.0

    ''' <summary>
    ''' Dowel ratios are also ascending (1.5 ≤ 2.0 ≤ 2.5) and sit below the matching screw values.
    ''' </summary>
    Private Const JOIN_DOWEL_MIN_EMBEDMENT_D As Double = 1.5
    Private Const JOIN_DOWEL_PREFERRED_EMBEDMENT_D As Double = 2.0
    Private Const JOIN_DOWEL_MAX_EMBEDMENT_D As Double = 2.5

    ''' <summary>
    ''' The extra drill depth is in millimetres. The warning ratio of 1.0 is lower than both the
    ''' screw minimum (2.0) and the dowel minimum (1.5).
    ''' </summary>
    Private Const JOIN_THREAD_BLIND_EXTRA_DRILL_MM As Double = 3.0
    Private Const JOIN_WARNING_MIN_ENGAGEMENT_D As Double = 1.0

#End Region '--------------------------------------- JOIN_FIT_CONSTANTS

#Region "JOIN_CAPTURE_STATE"

    ''' <summary>
    ''' Side-A capture kept between calls for the GwintFit kind: the last pre-resolution result, a
    ''' list of feature names, and the target occurrence, face and head side.
    ''' </summary>
    Private _joinGwintFitLastPreResolution As RoboJoinFittedPreResolutionResult
    Private _joinGwintFitSideAFeatureNames As List(Of String)
    Private _joinGwintFitSideATargetOccurrence As ComponentOccurrence
    Private _joinGwintFitSideATargetFace As FaceProxy
    Private _joinGwintFitSideAHeadSide As RoboJoinHeadSide

    ''' <summary>
    ''' Inventor browser and highlight objects are held across calls so they can be reused or
    ''' cleared later. The two Const switches are fixed at compile time, unlike the debug fields
    ''' below.
    ''' </summary>
    Private _joinNormaliaBrowserPane As BrowserPane
    Private _joinNormaliaBrowserFolder As BrowserFolder
    Private _joinCaptureTargetFaceHighlight As HighlightSet
    Private _joinCaptureCylinderHighlight As HighlightSet
    Private Const ENABLE_JOIN_CAPTURE_HIGHLIGHT_TARGET_FACE As Boolean = True
    Private Const ENABLE_JOIN_CAPTURE_HIGHLIGHT_CYLINDERS As Boolean = True

    ''' <summary>
    ''' Side-B counterpart of the GwintFit capture above, used for PodSrubeFit.
    ''' </summary>
    Private _joinPodSrubeFitLastPreResolution As RoboJoinFittedPreResolutionResult
    Private _joinPodSrubeFitSideBFeatureNames As List(Of String)
    Private _joinPodSrubeFitSideBTargetOccurrence As ComponentOccurrence
    Private _joinPodSrubeFitSideBTargetFace As FaceProxy
    Private _joinPodSrubeFitSideBHeadSide As RoboJoinHeadSide
    ''' <summary>
    ''' Names for the spacer template resource, its cache folder and its output folder.
    ''' </summary>
    Private Const ROBO_SPACER_TEMPLATE_RESOURCE_SUFFIX As String = "ROBOSPACER.ipt"
    Private Const ROBO_SPACER_TEMPLATE_CACHE_FOLDER As String = "TELDENEX\Shared\Templates"
    Private Const ROBO_SPACER_OUTPUT_FOLDER_NAME As String = "ROBOSPACERS"

    ''' <summary>
    ''' Millimetre values used when fitting Przelot connections.
    ''' </summary>
    Private Const PRZELOT_FIT_CLAMP_WINDOW_MIN_OFFSET_MM As Double = 3.0
    Private Const PRZELOT_FIT_CLAMP_WINDOW_MAX_OFFSET_MM As Double = 0.2
    Private Const PRZELOT_FIT_MIN_VIRTUAL_SPACER_MM As Double = 3.0
    Private Const PRZELOTFIT_ROBOSPACER_PRIMARY_IMATE As String = "WSTAW"
    Private Const PRZELOTFIT_ROBOSPACER_SECONDARY_IMATE As String = "OS"
    Private Const PRZELOTFIT_ROBOSPACER_DEFAULT_MATERIAL As String = "B101"
    ''' <summary>
    ''' This is a diametral figure, so 0.5 mm on the diameter means 0.25 mm per side on a radius.
    ''' </summary>
    Private Const PRZELOTFIT_ROBOSPACER_ID_DIAMETRAL_CLEARANCE_MM As Double = 0.5
    ''' <summary>
    ''' These are Shared, so every instance in the process sees the same values. They start as an
    ''' empty path, an empty key and zero ticks.
    ''' </summary>
    Private Shared _roboSpacerPreparedTemplatePath As String = ""
    Private Shared _roboSpacerPreparedLibraryKey As String = ""
    Private Shared _roboSpacerPreparedTemplateWriteTicks As Long = 0L

    ''' <summary>
    ''' The last global requirements and the resolved pairs for PrzelotFit.
    ''' </summary>
    Private _joinPrzelotFitLastRequirements As JoinPrzelotFitGlobalRequirements
    Private _joinPrzelotFitResolvedPairs As List(Of RoboJoinPrzelotResolvedPair)

    '################################################################################
    '#################### [PRZELOT_SIDEB_PREEXEC] START ############################
    Private Const PRZELOT_MAIN_SCREW_PROTRUSION_MM As Double = 3.0

    ''' <summary>
    ''' These lists are ReadOnly, so only their contents can change. Resetting them needs Clear, not
    ''' a new list.
    ''' </summary>
    Private ReadOnly _joinPrzelotResolvedMainPairs As New List(Of RoboJoinPrzelotResolvedMainPair)
    Private ReadOnly _joinPrzelotResolvedDowelPairs As New List(Of RoboJoinPrzelotResolvedDowelPair)
    '#################### [PRZELOT_SIDEB_PREEXEC] END ##############################
    '################################################################################

#Region "DEBUG_SWITCHES"

    ''' <summary>
    ''' Ordinary instance fields rather than constants, so they start as False and can be switched
    ''' at runtime.
    ''' </summary>
    Private ENABLE_JOINMODE_INFO_MSGBOX As Boolean
    Private ENABLE_JOINMODE_MOUNTREF_MSGBOX As Boolean
    Private ENABLE_JOINMODE_INSERTPLAN_MSGBOX As Boolean
    Private ENABLE_JOINMODE_HIGHLIGHT_FAIL_MSGBOX As Boolean
    Private ENABLE_JOINMODE_MOUNTREF_HIGHLIGHT As Boolean

    Private DEBUG_JOINMODE_CAPTURE_ON_WZORCE As Boolean
    Private DEBUG_JOINMODE_EXECUTE_ON_OTWOR As Boolean

#End Region '--------------------------------------------------------------- DEBUG_SWITCHES

#Region "SESSION_JOIN_CAPTURE"

    ''' <summary>
    ''' ReadOnly fields with no initializer; the language allows them to be assigned only in a
    ''' constructor of this class. One list is for the main side and one for side B.
    ''' </summary>
    Private ReadOnly _sessionHoles As List(Of SessionHole)
    Private ReadOnly _sessionHolesSideB As List(Of SessionHole)
    Private _joinToolSessionActive As Boolean
    Private _suppressJoinCapture As Boolean
    Private _projectionInsertJoinCaptureActive As Boolean

    ''' <summary>
    ''' The join target context currently in use (occurrence, face, head side, logical side, kind,
    ''' fit names, regulation flag, face seed). It is shared across the capture steps of one
    ''' session.
    ''' </summary>
    Private _joinCurrentTargetOccurrence As ComponentOccurrence
    Private _joinCurrentTargetFace As FaceProxy
    Private _joinCurrentHeadSide As RoboJoinHeadSide
    Private _joinCurrentLogicalSide As RoboJoinLogicalSide
    Private _joinCurrentConnectionKind As RoboJoinConnectionKind
    Private _joinCurrentPrimaryFitName As String
    Private _joinCurrentCounterboreFitName As String
    Private _joinCurrentUseRegulation As Boolean
    Private _joinCurrentTargetFaceSeed As RoboStablePlanarFaceSeed

#End Region '------------------------------------------------------- SESSION_JOIN_CAPTURE

#Region "SKETCH_PICK_STATE"

    ''' <summary>
    ''' Pick state for source faces. Results and the finished/Esc flags are stored in fields so the
    ''' code that started a pick can read them after the pick ends.
    ''' </summary>
    Private _sourcePickList As List(Of FaceProxy)
    Private _sourcePickTargetFace As FaceProxy
    Private _sourcePickMode As RoboHoleMode
    Private _sourcePickFinished As Boolean
    Private _sourcePickEndedByEsc As Boolean
    Private _sourcePickHighlight As HighlightSet
    Private _sourcePickEdgeHighlight As HighlightSet
    Private _sourcePickSimplifiedFeatures As List(Of RoboSimplifiedSourceFeature)
    Private _lastPickedSimplifiedFeatures As List(Of RoboSimplifiedSourceFeature)

    ''' <summary>
    ''' Batch sketch-point pick state: collected results, the target face, the owner sketch as
    ''' seeded and as resolved, a phase label and an Esc flag.
    ''' </summary>
    Private _sketchPointBatchResults As List(Of Object)
    Private _sketchPointBatchFinished As Boolean
    Private _sketchPointBatchTargetFace As FaceProxy
    Private _sketchPointBatchOwnerSketchSeed As PlanarSketch
    Private _sketchPointBatchResolvedOwnerSketch As PlanarSketch
    Private _sketchPointBatchPhaseLabel As String
    Private _sketchPointBatchEndedByEsc As Boolean

    ''' <summary>
    ''' Each single pick stores its result next to a Finished flag. Object-typed results can hold
    ''' more than one kind of sketch entity.
    ''' </summary>
    Private _edgePickResult As EdgeProxy
    Private _edgePickFinished As Boolean
    Private _vertexPickResult As VertexProxy
    Private _vertexPickFinished As Boolean
    Private _sketchPointPickResult As Object
    Private _sketchPointPickFinished As Boolean
    Private _sketchCirclePickResult As Object
    Private _sketchCirclePickFinished As Boolean
    Private _sketchPointBatchHighlightKind As SketchPointBatchHighlightKind
    Private _pickedScrewSketchPointsHighlight As HighlightSet
    Private _pickedDowelSketchPointsHighlight As HighlightSet

#End Region '-------------------------------------------------------- SKETCH_PICK_STATE

#Region "COMMON_HOLE_STATE"

    ''' <summary>
    ''' Dim at class level declares Private fields. EnsureTopAssemblyContext overwrites asmDoc.
    ''' GroupedHole uses Double keys, so two values group together only when they are exactly equal.
    ''' </summary>
    Dim asmDoc As AssemblyDocument
    Dim continueLoop As Boolean
    Dim sourceFaceList As List(Of FaceProxy)
    Dim GroupedHole As Dictionary(Of Double, ObjectCollection)

#End Region '--------------------------------------------------------- COMMON_HOLE_STATE
    ''' <summary>
    ''' ReadOnly; AbortRoboHoleOperationAfterAdaptiveDecision unlocks its input.
    ''' </summary>
    Private ReadOnly miniToolBar As Toolbar_ROBOHOLE
    Public Event OnMiniToolbarClosed As EventHandler
    Public ThisApplication As Inventor.Application
    Private ReadOnly myButton As MyButton

    ''' <summary>
    ''' _isRunningOperation is cleared when the adaptive check blocks a run.
    ''' </summary>
    Private _isRunningOperation As Boolean
    Private _isShuttingDown As Boolean

    '---------------------------------------------------------------------------
    Private _pendingFace As FaceProxy
    ''' <summary>
    ''' A Windows Forms timer raises its Tick on the UI thread, the same thread as the Inventor
    ''' calls.
    ''' </summary>
    Private _deferTimer As System.Windows.Forms.Timer
    '---------------------------------------------------------------------------
    Private _joinProjectionPickActive As Boolean
    Private _joinProjectionPickFinished As Boolean
    Private _joinProjectionPickResult As FaceProxy
    '-------------------------------------------------------------------------------------------------
    Private _lastAsmTreeAnalysis As BudowanieDrzewaIJegoAnaliza
    ''' <summary>
    ''' The user message shown when a feature is not available in the running Inventor release.
    ''' </summary>
    Private Const MSG_CLEARANCEINFO_NOT_SUPPORTED As String =
        "Niestety ta funkcjonalność jest obsługiwana od wersji Inventor 2020.1." & vbCrLf &
        "Zaktualizuj Inventora do wersji 2020.1 lub późniejszej, aby móc w pełni korzystać z narzędzia ROBO HOLE."
    '-------------------------------------------------------------------------------------------------
    Private _acceptedEdgeHighlight As HighlightSet
    Private _joinMountRefInsertHighlight As HighlightSet
    Private _joinMountRefSeatHighlight As HighlightSet

    ''' <summary>
    ''' State for the projection-insert flow in which cylinders are picked before the target face.
    ''' It includes a timer with its start time and a cancel-guard flag.
    ''' </summary>
    Private _projectionInsertCylinderFirstSources As List(Of FaceProxy)
    Private _projectionInsertCylinderFirstPending As List(Of FaceProxy)
    Private _projectionInsertCylinderFirstHighlight As HighlightSet
    Private _projectionInsertWaitingForTargetAfterCylinders As Boolean
    Private _projectionInsertCylinderFirstEdgeHighlight As HighlightSet
    Private _projectionInsertTargetAfterCylinderTimer As System.Windows.Forms.Timer
    Private _projectionInsertTargetAfterCylinderStartedAt As DateTime
    Private _projectionInsertTargetAfterCylinderCancelGuardActive As Boolean

    ''' <summary>
    ''' Copied bodies and features are looked up by body name; a repeated name maps to one entry.
    ''' </summary>
    Private _joinLegacyCopiedBodiesByName As Dictionary(Of String, SurfaceBody)
    Private _joinLegacyCopiedFeaturesByBodyName As Dictionary(Of String, NonParametricBaseFeature)


    Private ReadOnly _picker As RoboPicker
    ''' <summary>
    ''' Each lazily loaded cache has a Loaded flag, so an empty result can be told apart from "not
    ''' loaded yet". The string-keyed dictionaries are ReadOnly.
    ''' </summary>
    Private _joinBindingCache As List(Of FastenerBindingRow)
    Private _joinBindingCacheLoaded As Boolean
    Private ReadOnly _joinCatalogProbeCache As Dictionary(Of String, RoboJoinCatalogProbeCacheEntry)
    Private _joinFamilySnapshotStoreCache As FastenerFamilySnapshotStore
    Private _joinFamilySnapshotStoreCacheLoaded As Boolean
    Private ReadOnly _joinResolvedFamilyRuntimeCache As Dictionary(Of String, RoboJoinResolvedFamilyCacheEntry)
    Private ReadOnly _joinPurchasedFileRuntimeCache As Dictionary(Of String, RoboJoinPurchasedFileCacheEntry)
    ''' <summary>
    ''' The most recent catalog-resolution error, kept as both user text and debug text.
    ''' </summary>
    Private _joinCatalogResolutionLastErrorUserMessage As String
    Private _joinCatalogResolutionLastErrorDebugMessage As String

    ''' <summary>
    ''' Side-A and side-B capture for thread inserts, the last pre-resolution result and a thread
    ''' override.
    ''' </summary>
    Private _joinThreadInsertSideATargetOccurrence As ComponentOccurrence
    Private _joinThreadInsertSideATargetFace As FaceProxy
    Private _joinThreadInsertSideAHeadSide As RoboJoinHeadSide
    Private _joinThreadInsertSideAFeatureNames As List(Of String)
    Private _joinThreadInsertSideBTargetOccurrence As ComponentOccurrence
    Private _joinThreadInsertSideBTargetFace As FaceProxy
    Private _joinThreadInsertSideBHeadSide As RoboJoinHeadSide
    Private _joinThreadInsertSideBFeatureNames As List(Of String)
    Private _joinThreadInsertSideBTargetFaceSeed As RoboStablePlanarFaceSeed
    Private _joinThreadInsertLastPreResolution As RoboJoinThreadInsertPreResolutionResult
    Private _joinThreadInsertRequestedThreadOverride As String

    ''' <summary>
    ''' Manual-insert state: the resolved mounts, user messages, the pick stage, the session, the
    ''' first mount, highlights and an Esc guard.
    ''' </summary>
    Private _manualInsertLastResolvedMounts As List(Of RoboManualResolvedMount)
    Private _manualInsertUserMessages As List(Of String)
    Private _manualInsertPickStage As RoboManualInsertPickStage
    Private _manualInsertSession As RoboManualInsertSession
    Private _manualInsertFirstMount As RoboManualMountPoint
    Private _manualInsertMountEdgeHighlight As HighlightSet
    Private _manualInsertLengthEdgeHighlight As HighlightSet
    Private _manualInsertEscHandling As Boolean

    ''' <summary>
    ''' Shared across instances and Nothing at start.
    ''' </summary>
    Private Shared _preferredMetricThreadMap As Dictionary(Of String, String) = Nothing

#End Region '---------------------------------------------------------------- FIELDS

#Region "CONNECTION_RECIPE AND FITTED WORKFLOW POLICIES"
    '------------------------------------------------------------------------------------------------------------  
    Private Function ResolveConnectionKind(fastenerFamily As String) As RoboJoinConnectionKind
        ' Turns a legacy fastener family string into a connection kind; all the kind checks below
        ' start from this result.
        Return RoboJoinConnectionResolver.FromLegacyFastenerFamily(fastenerFamily)
    End Function

    Private Function GetConnectionRecipe(connectionKind As RoboJoinConnectionKind) As RoboJoinConnectionRecipe
        Return RoboJoinConnectionRecipeFactory.GetRecipe(connectionKind)
    End Function

    ''' <summary>
    ''' Fetches the recipe again on every call, so it always reflects the current factory result.
    ''' </summary>
    Private Function AllowsDowels(connectionKind As RoboJoinConnectionKind) As Boolean
        Return GetConnectionRecipe(connectionKind).AllowsDowels
    End Function

    Private Function ResolvePreferredActiveSourceSide(connectionKind As RoboJoinConnectionKind) As RoboJoinLogicalSide
        Return GetConnectionRecipe(connectionKind).PreferredActiveSourceSide
    End Function

    ''' <summary>
    ''' PodSrube group. It includes both Przelot kinds, so any kind for which
    ''' IsPrzelotConnectionKind is True is also True here.
    ''' </summary>
    Private Function IsPodSrubeConnectionKind(connectionKind As RoboJoinConnectionKind) As Boolean
        Select Case connectionKind
            Case RoboJoinConnectionKind.PodSrube,
             RoboJoinConnectionKind.PodSrubeFit,
             RoboJoinConnectionKind.Przelot,
             RoboJoinConnectionKind.PrzelotFit
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Gwint group. Wkret belongs here too, so a Wkret kind is True both here and in
    ''' IsWkretConnectionKind.
    ''' </summary>
    Private Function IsGwintConnectionKind(connectionKind As RoboJoinConnectionKind) As Boolean
        Select Case connectionKind
            Case RoboJoinConnectionKind.Gwint,
             RoboJoinConnectionKind.GwintFit,
             RoboJoinConnectionKind.Wkret
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function IsWkretConnectionKind(connectionKind As RoboJoinConnectionKind) As Boolean
        Return connectionKind = RoboJoinConnectionKind.Wkret
    End Function

    Private Function IsPrzelotConnectionKind(connectionKind As RoboJoinConnectionKind) As Boolean
        Select Case connectionKind
            Case RoboJoinConnectionKind.Przelot,
             RoboJoinConnectionKind.PrzelotFit
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Fitted kinds: exactly one from each fit pair (PodSrubeFit, GwintFit, PrzelotFit).
    ''' </summary>
    Private Function UsesFittedScrewBinding(connectionKind As RoboJoinConnectionKind) As Boolean
        Select Case connectionKind
            Case RoboJoinConnectionKind.PodSrubeFit,
             RoboJoinConnectionKind.GwintFit,
             RoboJoinConnectionKind.PrzelotFit
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' True when the usage flag agrees with the kind. For example, usageFitted=True with GwintFit
    ''' gives True, True with Gwint gives False, and False with Gwint gives True.
    ''' </summary>
    Private Function MatchesScrewBindingSemantics(
    connectionKind As RoboJoinConnectionKind,
    usageFitted As Boolean) As Boolean

        Return usageFitted = UsesFittedScrewBinding(connectionKind)
    End Function

    ''' <summary>
    ''' A family counts as clearance when its resolved kind is in the PodSrube group. That group
    ''' also covers Przelot and PrzelotFit.
    ''' </summary>
    Private Function IsClearanceFastenerFamily(fastenerFamily As String) As Boolean
        Return IsPodSrubeConnectionKind(ResolveConnectionKind(fastenerFamily))
    End Function

    ''' <summary>
    ''' Returns the mode unchanged.
    ''' </summary>
    Private Function GetEffectiveToolbarModeForDebug(rawMode As RoboHoleMode) As RoboHoleMode
        Return rawMode
    End Function
#End Region '------------------------------------------------------------------------------------------------------------------------------------CONNECTION_RECIPE
#Region "TOP_ASSEMBLY_CONTEXT_GUARD"
    ''' <summary>
    ''' Item throws for an unknown command name; the Catch turns that into Nothing.
    ''' </summary>
    Private Function GetCmd(name As String) As ControlDefinition
        Try
            Return ThisApplication.CommandManager.ControlDefinitions.Item(name)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Top context is inferred from the return-to-top command being disabled. If the command is
    ''' missing or Enabled cannot be read, the method assumes it is already at top.
    ''' </summary>
    Private Function IsInTopAssemblyContext() As Boolean
        Dim cmd As ControlDefinition = GetCmd("AppReturnTopCmd")
        If cmd Is Nothing Then Return True

        Try
            Return Not CBool(cmd.Enabled)
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Order matters here. It cancels any running command, requires an assembly, steps back up
    ''' while return-to-top stays enabled, clears the selection, and finally reloads asmDoc.
    ''' </summary>
    Private Sub EnsureTopAssemblyContext()
        Try
            ' Failures are ignored, so the method carries on when there is nothing to cancel.
            ThisApplication.CommandManager.ControlDefinitions.Item("AppCancelCmd").Execute2(True)
        Catch
        End Try

        Dim top As AssemblyDocument = TryCast(ThisApplication.ActiveDocument, AssemblyDocument)
        If top Is Nothing Then
            Throw New InvalidOperationException("ROBOHOLE działa tylko w złożeniu (AssemblyDocument).")
        End If

        Dim cmd As ControlDefinition = GetCmd("AppReturnTopCmd")
        If cmd Is Nothing Then
            Throw New InvalidOperationException("Nie znaleziono komendy AppReturnTopCmd (Return to top assembly).")
        End If

        ' At most 25 return steps, so a command that stays enabled cannot loop forever. The loop
        ' exits early once the command is disabled or Execute2 throws.
        For i As Integer = 1 To 25
            Dim canReturn As Boolean = False
            Try
                canReturn = CBool(cmd.Enabled)
            Catch
                canReturn = False
            End Try

            If Not canReturn Then Exit For

            Try
                cmd.Execute2(True)
            Catch
                Exit For
            End Try

            ' Processing UI events lets the Enabled state settle before the next check.
            Try
                ThisApplication.UserInterfaceManager.DoEvents()
            Catch
            End Try
        Next

        ' Clears the selection left over from the earlier editing context before any new picks.
        Try
            CType(ThisApplication.ActiveDocument, Document).SelectSet.Clear()
        Catch
        End Try

        ' The active document can change while returning to top, so asmDoc is read again. A
        ' non-assembly document here is a hard failure.
        asmDoc = TryCast(ThisApplication.ActiveDocument, AssemblyDocument)
        If asmDoc Is Nothing Then
            Throw New InvalidOperationException("Po powrocie do TOP nie ma aktywnego AssemblyDocument.")
        End If
    End Sub
    '-------------------------------------------------------------------------------------------------------BUDOWANIE DRZEWA TESTY
    Private Sub BuildTopAssemblyTreeSnapshotForDiagnostics()
        ' Falls back to the active document only when asmDoc has not been set yet.
        If asmDoc Is Nothing Then
            asmDoc = TryCast(ThisApplication.ActiveDocument, AssemblyDocument)
        End If
        If asmDoc Is Nothing Then
            Throw New InvalidOperationException("Brak aktywnego AssemblyDocument (TOP).")
        End If

        Dim b As New BudowanieDrzewaIJegoAnaliza(asmDoc, ThisApplication)

        b.Build(Nothing, False, Nothing, 0, 100, Nothing)

        ' The analysis is kept in _lastAsmTreeAnalysis for later use.
        _lastAsmTreeAnalysis = b
    End Sub
    ''' <summary>
    ''' Returns True when the run may go on and reports the associative choice through ByRef
    ''' useAssoc. If useAssoc is already False, nothing changes. A missing or failed verdict sets
    ''' useAssoc to False with a warning and returns True. If neither the target nor any parent on
    ''' the path is flagged, it keeps True. Otherwise it shows the blocked message, aborts and
    ''' returns False.
    ''' </summary>
    Private Function ResolveAssociativeProjectionByAdaptiveDiagnostics(ByRef useAssoc As Boolean,
                                                                       v As RoboHoleAdaptiveDiagnostics.AdaptiveDiagnosticVerdict) _
                                                                       As Boolean
        If Not useAssoc Then Return True

        If v Is Nothing OrElse Not v.Success Then
            useAssoc = False

            Dim msg As String =
            "Diagnostyka adaptivity nie powiodła się." & vbCrLf &
            "Projekcja asocjatywna zostaje wyłączona dla tego uruchomienia." & vbCrLf & vbCrLf &
            "Możesz kontynuować w trybie non-associative."

            MsgBox(msg, MsgBoxStyle.Exclamation, "ROBOHOLE")
            Return True
        End If

        'Hard blocker = Document.ModelingSettings.AdaptivelyUsedInAssembly=True (target || ancestors na PathToTop)
        Dim docAdaptiveTarget As Boolean = False
        Dim docAdaptiveOnPath As Boolean = False
        Dim subAsmFaadapFlagOnPath As Boolean = False
        Dim targetHasRealEvidence As Boolean = False

        ' Each read is guarded; if a property throws, its flag stays False.
        Try : docAdaptiveTarget = CBool(v.TargetDocModelingAdaptiveUsed) : Catch : End Try
        Try : docAdaptiveOnPath = CBool(v.HasAnyParentDocModelingAdaptiveUsedOnPath) : Catch : End Try
        Try : subAsmFaadapFlagOnPath = CBool(v.HasAnyAdaptiveSubAssemblyFlag) : Catch : End Try
        Try : targetHasRealEvidence = CBool(v.HasRealAdaptiveEvidence) : Catch : End Try

        ' Only the two document-level flags decide the outcome. The sub-assembly flag and the
        ' evidence flag only change the message text. For example, target=False and path=True
        ' blocks the run even when the target has no real evidence.
        Dim docAdaptuerAdaptyjnaUsed As Boolean = docAdaptiveTarget OrElse docAdaptiveOnPath
        Dim targetLooksFake As Boolean = Not targetHasRealEvidence

        If Not docAdaptuerAdaptyjnaUsed Then
            useAssoc = True
            Return True
        End If

        useAssoc = False

        Dim msgBlocked As String =
        BuildAssociativeBlockedPreciseMessage(
        docAdaptiveTarget,
        docAdaptiveOnPath,
        subAsmFaadapFlagOnPath,
        targetHasRealEvidence,
        targetLooksFake,
        v)

        MsgBox(msgBlocked, MsgBoxStyle.Exclamation, "ROBOHOLE")
        AbortRoboHoleOperationAfterAdaptiveDecision()
        Return False
    End Function

    ''' <summary>
    ''' Builds the text for the blocked case: the hard condition, which flag triggered it, extra
    ''' information, then the two options offered to the user.
    ''' </summary>
    Private Function BuildAssociativeBlockedPreciseMessage(
    targetDocModelingAdaptive As Boolean,
    parentDocsModelingAdaptiveOnPath As Boolean,
    subAsmAdaptiveDefOnPath As Boolean,
    targetHasRealAdaptiveEvidence As Boolean,
    targetLooksFake As Boolean,
    v As RoboHoleAdaptiveDiagnostics.AdaptiveDiagnosticVerdict) As String

        Dim sb As New System.Text.StringBuilder()

        sb.AppendLine("Nie można wykonać projekcji asocjatywnej dla tego targetu.")
        sb.AppendLine()
        sb.AppendLine("Powód (twardy warunek):")
        sb.AppendLine("Wykryto blocker typu Document.ModelingSettings.AdaptivelyUsedInAssembly=True.")
        sb.AppendLine()
        sb.AppendLine("Co dokładnie wykryto:")
        If targetDocModelingAdaptive Then
            sb.AppendLine("• Target document ma ModelingSettings.AdaptivelyUsedInAssembly = True.")
        End If
        If parentDocsModelingAdaptiveOnPath Then
            sb.AppendLine("• Co najmniej jeden parent na ścieżce do TOP ma ModelingSettings.AdaptivelyUsedInAssembly = True.")
        End If
        ' A fallback line for when neither document-level flag was passed in as True.
        If Not targetDocModelingAdaptive AndAlso Not parentDocsModelingAdaptiveOnPath Then
            sb.AppendLine("• (Brak szczegółu – blocker doc-modeling zgłoszony zbiorczo.)")
        End If
        sb.AppendLine()
        sb.AppendLine("Dodatkowa diagnostyka (informacyjnie):")
        If subAsmAdaptiveDefOnPath Then
            sb.AppendLine("• Wykryto również Def.Adaptive=True na subzłożeniu na ścieżce do TOP.")
        Else
            sb.AppendLine("• Nie wykryto Def.Adaptive=True na subzłożeniach na ścieżce.")
        End If
        If targetHasRealAdaptiveEvidence Then
            sb.AppendLine("• Target ma realne ślady adaptacyjności (feature/sketch/NPF).")
        ElseIf targetLooksFake Then
            sb.AppendLine("• Target wygląda na 'fake/historyczny' (brak realnych śladów adaptacyjności).")
        Else
            sb.AppendLine("• Nie udało się jednoznacznie sklasyfikować targetu (real/fake).")
        End If
        ' Reading LocalPathKey is guarded, so a failure there only leaves out the path line.
        Try
            If v IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(v.LocalPathKey) Then
                sb.AppendLine("• Ścieżka (LocalPathKey): " & v.LocalPathKey)
            End If
        Catch
        End Try
        sb.AppendLine()
        sb.AppendLine("Propozycje:")
        sb.AppendLine("1) Jeśli to NIE jest kopiowanie między subzłożeniami — otwórz odpowiedni zespół (podzłożenie) w nowym oknie")
        sb.AppendLine("   i spróbuj kopiowania asocjatywnego w tamtym kontekście.")
        sb.AppendLine("2) Przełącz ROBOHOLE na tryb non-associative i wykonaj kopiowanie bez asocjatywności.")

        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Resets the running flag and unlocks the toolbar input, so the user can start again after a
    ''' blocked run. A failure while unlocking is ignored.
    ''' </summary>
    Private Sub AbortRoboHoleOperationAfterAdaptiveDecision()
        _isRunningOperation = False
        Try : miniToolBar.IsInputLocked = False : Catch : End Try
    End Sub

    ''' <summary>
    ''' Returns False when the context or request is missing or the mode is not Fasolka. Returns
    ''' True, with nothing done, when slot-insert fasteners are off. Returns False when there are no
    ''' preview plans.
    ''' </summary>
    Private Function ExecuteSlotInsertExecution(ctx As RoboHoleExecutionContext) As Boolean

        If ctx Is Nothing Then
            Return False
        End If

        If ctx.Req Is Nothing Then
            Return False
        End If

        If ctx.ActiveMode <> RoboHoleMode.Fasolka Then
            Return False
        End If

        If Not ctx.Req.UseSlotInsertFasteners Then
            Return True
        End If

        Dim plans = ctx.SlotInsertPreviewInsertPlans

        If plans Is Nothing OrElse plans.Count = 0 Then
            JoinLog("SLOT INSERT EXECUTION | preview plans empty")
            Return False
        End If

        JoinLogSep("SLOT INSERT EXECUTION START")
        ' Shows the plan diagnostics before anything is inserted.
        ShowJoinInsertPlanDiagnostics(plans, "SLOT_INSERT_BEFORE_EXECUTION")

        Dim ok As Boolean = ExecuteSlotInsertPlansLocal(ctx, plans)

        JoinLog("SLOT INSERT EXECUTION FINISH | ok=" & ok.ToString() &
            " | count=" & If(plans Is Nothing, 0, plans.Count).ToString())

        Return ok

    End Function

    ''' <summary>
    ''' Runs the plans in list order and stops at the first missing, invalid, unrefreshable or
    ''' failed plan, returning False. Inserts that already ran are left in place.
    ''' </summary>
    Private Function ExecuteSlotInsertPlansLocal(
    ctx As RoboHoleExecutionContext,
    plans As List(Of RoboJoinInsertPlan)) As Boolean

        If ctx Is Nothing Then
            Return False
        End If

        If plans Is Nothing OrElse plans.Count = 0 Then
            Return False
        End If

        Dim anyInserted As Boolean = False
        Dim i As Integer = 0

        For Each plan In plans

            i += 1

            If plan Is Nothing Then
                JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] = Nothing")
                Return False
            End If

            If Not plan.IsValid() Then
                JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] invalid | " & plan.DebugName)
                Return False
            End If

            ' The assembly is updated only after at least one insert, so the next refresh sees
            ' live geometry. With three plans this gives updates before plans 2 and 3 and one
            ' after the loop: three in total.
            If anyInserted Then
                UpdateJoinAssemblySafe()
            End If

            ' References are refreshed just before each insert, not once at the start, because
            ' earlier inserts can change the geometry.
            If Not RefreshSlotInsertInsertPlanMountRefsLocal(ctx, plan) Then
                JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] refresh FAILED")
                Return False
            End If

            JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] START | " & plan.DebugName &
                " | side=" & plan.LiveLogicalSide.ToString())

            JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] host=" &
                BuildJoinEdgeShortInfoSafe(plan.InsertRefEdge))

            JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] seat=" &
                DescribeFaceProxySurface(plan.SeatFace))

            JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] addMm=" &
                plan.AdditionalInsertDistanceMm.ToString("0.###", CultureInfo.InvariantCulture))

            If Not ExecuteSingleJoinInsertPlan(ctx, plan) Then
                JoinLog("ExecuteSlotInsertPlansLocal | PLAN[" & i.ToString() & "] FAILED")
                Return False
            End If

            anyInserted = True

        Next

        If anyInserted Then
            UpdateJoinAssemblySafe()
        End If

        ' For a non-empty list, the loop only reaches this point when every plan succeeded, so the
        ' result is True.
        Return anyInserted

    End Function

    ''' <summary>
    ''' Rebuilds a plan's host references from the seed of its session hole. The live edge falls
    ''' back to the seed edge, and the seat face found from that edge falls back to the seed face.
    ''' It fails if either one is still Nothing.
    ''' </summary>
    Private Function RefreshSlotInsertInsertPlanMountRefsLocal(
    ctx As RoboHoleExecutionContext,
    plan As RoboJoinInsertPlan) As Boolean

        If ctx Is Nothing Then
            Return False
        End If

        If plan Is Nothing Then
            Return False
        End If

        If plan.SourceSessionHole Is Nothing Then
            Return False
        End If

        Dim seed As RoboSlotInsertHostSeed =
        ResolveSlotInsertHostSeedForSessionHole(
            ctx,
            plan.SourceSessionHole
        )

        If seed Is Nothing Then
            JoinLog("[SLOT-INSERT] LOCAL REFRESH | seed NOT FOUND | plan=" & plan.DebugName &
                " | sessionId=" & plan.SourceSessionHole.SessionId)
            Return False
        End If

        Dim liveHostInsertEdge As EdgeProxy =
        ReacquireLiveOccurrenceCircularEdge(seed.InsertRefEdge)

        If liveHostInsertEdge Is Nothing Then
            liveHostInsertEdge = seed.InsertRefEdge
        End If

        Dim liveHostSeatFace As FaceProxy =
        ResolveLiveSeatFaceFromHostEdge(
            liveHostInsertEdge,
            seed.SeatFace
        )

        If liveHostInsertEdge Is Nothing Then
            JoinLog("[SLOT-INSERT] LOCAL REFRESH | liveHostInsertEdge = Nothing | plan=" & plan.DebugName)
            Return False
        End If

        If liveHostSeatFace Is Nothing Then
            liveHostSeatFace = seed.SeatFace
        End If

        If liveHostSeatFace Is Nothing Then
            JoinLog("[SLOT-INSERT] LOCAL REFRESH | liveHostSeatFace = Nothing | plan=" & plan.DebugName)
            Return False
        End If

        ' Both the plan and its session hole get the same live edge, face and occurrence, and both
        ' are set to SideA, so later steps reading either one agree.
        plan.LiveLogicalSide = RoboJoinLogicalSide.SideA
        plan.InsertRefEdge = liveHostInsertEdge
        plan.SeatFace = liveHostSeatFace

        plan.SourceSessionHole.InsertRefEdge = liveHostInsertEdge
        plan.SourceSessionHole.SeatFace = liveHostSeatFace
        plan.SourceSessionHole.SourceOccurrence = seed.SourceOccurrence
        plan.SourceSessionHole.SourceTargetFace = liveHostSeatFace
        plan.SourceSessionHole.LogicalSide = RoboJoinLogicalSide.SideA

        JoinLog("[SLOT-INSERT] LOCAL REFRESH | plan=" & plan.DebugName &
            " | sessionId=" & plan.SourceSessionHole.SessionId &
            " | insert=" & BuildJoinEdgeShortInfoSafe(plan.InsertRefEdge) &
            " | seat=" & DescribeFaceProxySurface(plan.SeatFace))

        Return True

    End Function
#End Region '------------------------------------------------------------------------------------------------------------------TOP ASSEMBLY CONTEXT GUARD
End Class
