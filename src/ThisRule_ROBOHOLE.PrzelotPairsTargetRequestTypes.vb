' Declares the data types that the partial rule class uses to carry fit requirements, resolved
' hole pairs and target-hole requests. Per-pair requirement records are kept in a list on the
' global requirements object, which also holds its own single set of the same limits and the
' washer, nut and protrusion stacks. Target-hole requests are grouped in a batch that carries one
' intent. Only two members compute anything: HasClampWindow compares the clamp limits, and IsValid
' checks that a request has the fields its intent needs.
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    Partial Private Class JoinPrzelotFitPairRequirements
        ''' <summary>
        ''' Every value is in millimetres, as the suffixes mark, and none has an initializer, so
        ''' each reads 0.0 until it is assigned.
        ''' </summary>
        Public Property GuidedStackMm As Double
        Public Property RequiredTotalMinMm As Double
        Public Property RequiredThreadMinMm As Double
        Public Property FloatingRequiredFittedMinMm As Double
        Public Property ClampAllowedFittedMinMm As Double
        Public Property ClampAllowedFittedMaxMm As Double
    End Class

    Private Class JoinPrzelotFitGlobalRequirements
        Public Property Semantics As RoboJoinPrzelotFitSemantics = RoboJoinPrzelotFitSemantics.FloatingPin
        Public Property MountingEnabled As Boolean = False
        Public Property HeadWasherStackMm As Double = 0.0
        Public Property NutWasherStackMm As Double = 0.0
        Public Property NutKohMm As Double = 0.0
        Public Property ProtrusionMm As Double = 0.0
        Public Property MinimumVirtualSpacerMm As Double = 0.0
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so items can be added without a null check.
        ''' </summary>
        Public Property PairRequirements As List(Of JoinPrzelotFitPairRequirements) = New List(Of JoinPrzelotFitPairRequirements)()
        Public Property RequiredTotalMinMm As Double = 0.0
        Public Property RequiredThreadMinMm As Double = 0.0
        Public Property FloatingRequiredFittedMinMm As Double = 0.0
        Public Property ClampAllowedFittedMinMm As Double = 0.0
        Public Property ClampAllowedFittedMaxMm As Double = 0.0

        Public ReadOnly Property HasClampWindow As Boolean
            Get
                ' The comparison is strict, so equal limits mean no window. With the defaults of
                ' 0.0 and 0.0 this is False; with a minimum of 3.0 and a maximum of 5.0 it is
                ' True.
                Return ClampAllowedFittedMaxMm > ClampAllowedFittedMinMm
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds both ScrewSizeText and FitName, so one record type can describe either kind of pair.
    ''' The nut-side fields stay Nothing, and the side stays Unknown, until they are set.
    ''' </summary>
    Private Class RoboJoinPrzelotResolvedPair
        Public Property PairIndex As Integer
        Public Property ConnectionKind As RoboJoinConnectionKind
        Public Property ScrewSizeText As String = ""
        Public Property FitName As String = ""
        Public Property SpanMm As Double
        Public Property OuterFaceSpanMm As Double
        Public Property SideAHole As SessionHole = Nothing
        Public Property SideBHole As SessionHole = Nothing
        Public Property IsForkMode As Boolean = False
        Public Property NutSideSessionHole As SessionHole = Nothing
        Public Property NutSideInsertRefEdge As EdgeProxy = Nothing
        Public Property NutSideSeatFace As FaceProxy = Nothing
        Public Property NutSideLogicalSide As RoboJoinLogicalSide = RoboJoinLogicalSide.Unknown
    End Class

    ''' <summary>
    ''' Same shape as the resolved pair, but keeps only the screw size and none of the fit or
    ''' nut-side data.
    ''' </summary>
    Private Class RoboJoinPrzelotResolvedMainPair
        Public Property PairIndex As Integer
        Public Property ScrewSizeText As String = ""
        Public Property SpanMm As Double
        Public Property OuterFaceSpanMm As Double
        Public Property SideAHole As SessionHole = Nothing
        Public Property SideBHole As SessionHole = Nothing
    End Class

    ''' <summary>
    ''' Counterpart of the main pair that keeps FitName in place of the screw size.
    ''' </summary>
    Private Class RoboJoinPrzelotResolvedDowelPair
        Public Property PairIndex As Integer
        Public Property FitName As String = ""
        Public Property SpanMm As Double
        Public Property OuterFaceSpanMm As Double
        Public Property SideAHole As SessionHole = Nothing
        Public Property SideBHole As SessionHole = Nothing
    End Class

    Private Class RoboJoinTargetHoleRequest
        Public Property SourceSessionHole As SessionHole
        Public Property OppositeSeedSessionHole As SessionHole
        Public Property SourceProjectedPoint As RoboJoinProjectedPoint
        Public Property TargetSketchPoint As SketchPoint
        Public Property Intent As RoboJoinTargetHoleIntent = RoboJoinTargetHoleIntent.Unknown
        Public Property GeometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        Public Property DiameterMm As Double = 0.0
        Public Property ThreadDesignation As String = ""
        Public Property ClearanceHoleType As String = ""
        Public Property IsThrough As Boolean = False
        Public Property ThreadDepthMm As Double = 0.0
        Public Property DowelEmbedmentMm As Double = 0.0
        Public Property EngagementMm As Double = 0.0
        Public Property DebugName As String = ""
        Public Property TargetDiameterMm As Double = 0.0
        Public Property TargetFitName As String = ""

        ''' <summary>
        ''' Checks run in order and the first failure returns False. Without a source hole or a
        ''' known intent, nothing else is looked at.
        ''' </summary>
        Public Function IsValid() As Boolean
            If SourceSessionHole Is Nothing Then
                Return False
            ElseIf Intent = RoboJoinTargetHoleIntent.Unknown Then
                Return False
            End If

            ' A request needs either an opposite seed hole, or both a projected source point and a
            ' target sketch point. When the seed hole is present, the two points are not checked
            ' at all.
            If OppositeSeedSessionHole Is Nothing Then
                Dim hasSeedProjection As Boolean = (SourceProjectedPoint IsNot Nothing)
                Dim hasSeedSketchPoint As Boolean = (TargetSketchPoint IsNot Nothing)
                If Not hasSeedProjection OrElse Not hasSeedSketchPoint Then
                    Return False
                End If
            End If

            Select Case Intent
                Case RoboJoinTargetHoleIntent.ThreadOnTarget
                    ' A thread request is checked further only for the fitted-counterbore flavor,
                    ' which needs a positive target diameter and a non-blank fit name. Any other
                    ' flavor passes here.
                    If GeometryFlavor = RoboJoinHoleGeometryFlavor.ThreadWithFittedCounterbore Then
                        If TargetDiameterMm <= 0.0 OrElse String.IsNullOrWhiteSpace(TargetFitName) Then
                            Return False
                        End If
                    End If
                ' Fit and dowel requests need only a positive target diameter; their fit name is
                ' not checked. Intents not listed fall through to True.
                Case RoboJoinTargetHoleIntent.FitOnTarget,
                     RoboJoinTargetHoleIntent.DowelOnTarget
                    If TargetDiameterMm <= 0.0 Then
                        Return False
                    End If
            End Select

            Return True
        End Function
    End Class

    Partial Private Class RoboJoinTargetHoleBatch
        ''' <summary>
        ''' The batch intent defaults to Unknown, and nothing here makes the intents of the listed
        ''' requests match it.
        ''' </summary>
        Public Property Intent As RoboJoinTargetHoleIntent = RoboJoinTargetHoleIntent.Unknown
        Public Property Requests As List(Of RoboJoinTargetHoleRequest) = New List(Of RoboJoinTargetHoleRequest)()
    End Class
End Class
