' Declares the data holders for a hole operation in an Inventor assembly. They hold live Inventor
' references such as edges, faces, sketches, sketch points and occurrences, alongside plain flags,
' numbers and display-name strings. RoboHoleOperationRequest carries the chosen inputs. The
' private RoboHoleExecutionContext holds that request in Req, plus the target, sketches and join
' and slot-insert working lists. DirectionEdgeSnapshot stores one edge's start and end points as
' six plain coordinates.
Imports Inventor
Imports Newtonsoft.Json

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

#Region "Middle"
    Partial Public Class RoboHoleOperationRequest

        ''' <summary>
        ''' Friend rather than Public, so only code in the same assembly can read or set it. Like
        ''' every list property here, it starts as Nothing until assigned.
        ''' </summary>
        Friend Property SimplifiedSourceFeatures As List(Of RoboSimplifiedSourceFeature)
        Public Property SelectedPattern As RoboHolePattern
        ''' <summary>
        ''' These three pattern flags start False. Nothing in this class stops more than one of them
        ''' from being True.
        ''' </summary>
        Public Property PatternAutoPitch As Boolean
        Public Property PatternMiddleMode As Boolean
        Public Property PatternCircleMode As Boolean
        ''' <summary>
        ''' The four edges are proxies, so each refers to geometry in the context of an assembly
        ''' occurrence rather than inside the part.
        ''' </summary>
        Public Property WzorEdge1 As EdgeProxy
        Public Property WzorEdge2 As EdgeProxy
        Public Property WzorEdge3 As EdgeProxy
        Public Property WzorEdge4 As EdgeProxy

        Public Property FromSketchSourceSketch As PlanarSketch
        Public Property FromSketchHolePoints As List(Of SketchPoint)
        Public Property FromSketchDowelPoints As List(Of SketchPoint)

        ''' <summary>
        ''' All three start False. TargetOriginalVisible alone can't tell a captured False from an
        ''' unset value, and TargetVisibilityCaptured is the separate flag that can record that.
        ''' </summary>
        Public Property TargetOriginalVisible As Boolean
        Public Property TargetVisibilityCaptured As Boolean
        Public Property TargetHiddenDeferredRestore As Boolean

        Public Property JoinSession As List(Of SessionHole)
        Public Property JoinSelectedScrewBindingDisplayName As String
        Public Property JoinSelectedCountersunkScrewBindingDisplayName As String
        Public Property JoinSelectedDowelBindingDisplayName As String
        Public Property JoinSelectedNutBindingDisplayName As String
        Public Property JoinSelectedHeadWasherBindingDisplayName As String
        Public Property JoinSelectedNutWasherBindingDisplayName As String
        Public Property JoinSelectedSpacerMaterialName As String
        Public Property UseThreadInsert As Boolean
        Public Property UseRegulation As Boolean
        Public Property JoinSelectedInsertBindingDisplayName As String
        Public Property FitMounting As Boolean
        Public Property JoinAllowMultiThrough As Boolean
        Public Property JoinIsForkMode As Boolean
        ''' <summary>
        ''' The face, occurrence and definition are set independently. Nothing here checks that they
        ''' describe the same part.
        ''' </summary>
        Public Property JoinForkNutSeatFace As FaceProxy
        Public Property JoinForkNutSeatOccurrence As ComponentOccurrence
        Public Property JoinForkNutSeatDefinition As PartComponentDefinition
        Public Property JoinExtraThroughFaces As List(Of RoboJoinThroughFaceInput)
        ''' <summary>
        ''' Defaults to 0.0 when never assigned.
        ''' </summary>
        Public Property JoinMinimumCounterboreDepthMm As Double
        Public Property ProjectionInsertGwintDetectedSeatMode As RoboProjectionInsertGwintSeatMode
        Public Property ProjectionInsertHeadOnSourceSide As Boolean
        Public Property ProjectionInsertPrzelotDetectedHeadType As RoboHoleHeadType
        Public Property ProjectionInsertForkModeRequested As Boolean
        Public Property ManualInsertMode As RoboManualInsertMode
        Public Property ManualInsertScrewBindingDisplayName As String
        Public Property ManualInsertCountersunkScrewBindingDisplayName As String
        Public Property ManualInsertDowelBindingDisplayName As String
        Public Property ManualInsertBindingDisplayName As String
        Public Property ManualInsertPrimaryValueText As String
        Public Property ManualInsertLengthValueText As String
        Public Property TargetFaceSeed As RoboStablePlanarFaceSeed

    End Class

    ''' <summary>
    ''' Holds only public Double properties, so unlike the surrounding classes it keeps no live
    ''' Inventor object, only coordinates.
    ''' </summary>
    Public Class DirectionEdgeSnapshot
        Public Property StartX As Double
        Public Property StartY As Double
        Public Property StartZ As Double
        Public Property EndX As Double
        Public Property EndY As Double
        Public Property EndZ As Double
    End Class

    ''' <summary>
    ''' Private and nested, so only ThisRule_ROBOHOLE can create or pass it.
    ''' </summary>
    Private Class RoboHoleExecutionContext
        Public Property Req As RoboHoleOperationRequest
        Public Property UseAssociative As Boolean

        Public Property TargetOccurrence As ComponentOccurrence
        Public Property TargetDefinition As PartComponentDefinition
        Public Property TargetFace As FaceProxy
        Public Property ActiveMode As RoboHoleMode

        Public Property AnchorSketch As PlanarSketch
        Public Property WorkSketch As PlanarSketch

        Public Property SimplifiedFeatures As List(Of RoboSimplifiedSourceFeature)
        Public Property EffectiveSourceFaces As List(Of FaceProxy)

        ''' <summary>
        ''' Separate from Req.JoinSession, and nothing here keeps the two in step unless both are
        ''' given the same list.
        ''' </summary>
        Public Property JoinSession As List(Of SessionHole)
        Public Property JoinCopiedSurfaceBodies As Dictionary(Of String, List(Of FaceProxy))
        ''' <summary>
        ''' Keyed by the ComponentOccurrence object itself. It stays Nothing until assigned, like
        ''' the other collections here.
        ''' </summary>
        Public Property OccurrencesGroundedStatus As Dictionary(Of ComponentOccurrence, Boolean)
        ''' <summary>
        ''' Both Booleans start False until the code that grounds the target sets them.
        ''' </summary>
        Public Property WasTargetGrounded As Boolean
        Public Property DidGroundTarget As Boolean
        Public Property ActiveJoinSourceSession As List(Of SessionHole)
        ''' <summary>
        ''' The only member with an explicit initializer, so the side reads Unknown rather than the
        ''' enum's first value until assigned.
        ''' </summary>
        Public Property ActiveJoinSourceSide As RoboJoinLogicalSide = RoboJoinLogicalSide.Unknown
        ''' <summary>
        ''' The slot-insert lists all start as Nothing. Code must create each one before adding to
        ''' it.
        ''' </summary>
        Public Property SlotInsertHostSeeds As List(Of RoboSlotInsertHostSeed)
        Public Property SlotInsertSyntheticRows As List(Of RoboSlotInsertSyntheticRow)
        Public Property SlotInsertSyntheticSourceSession As List(Of SessionHole)
        Public Property SlotInsertSyntheticTargetRequests As List(Of RoboJoinTargetHoleRequest)
        Public Property SlotInsertPlannedFastenerRequests As List(Of RoboJoinFastenerRequest)
        Public Property SlotInsertResolvedFasteners As List(Of RoboJoinResolvedFastener)
        Public Property SlotInsertPreviewInsertPlans As List(Of RoboJoinInsertPlan)
    End Class



#End Region

End Class
