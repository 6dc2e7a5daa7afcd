Imports Inventor

Public Class RoboJoinAxisLine
    Public Property Origin As Inventor.Point
    Public Property Direction As Inventor.UnitVector

    ''' <summary>
    ''' This checks only that both parts are set. It does not test the direction itself.
    ''' </summary>
    Public Function IsValid() As Boolean
        Return Origin IsNot Nothing AndAlso Direction IsNot Nothing
    End Function
End Class

Public Class RoboJoinCounterboreData
    Public Property HasCounterbore As Boolean = False
    Public Property SeatFace As Inventor.FaceProxy = Nothing
    Public Property CounterboreDiameterMm As Double = 0R
    Public Property CounterboreDepthMm As Double = 0R
End Class

Public Class RoboJoinCountersinkData
    Public Property HasCountersink As Boolean = False
    Public Property SeatFace As Inventor.FaceProxy = Nothing
    Public Property CountersinkDiameterMm As Double = 0R
    Public Property CountersinkAngleDeg As Double = 0R
End Class

''' <summary>
''' One captured hole. Unset members keep Nothing, 0 or empty-string defaults. IsValid's three
''' checks are the only rule enforced here.
''' </summary>
Public Class SessionHole
    Public Property SessionId As String = ""
    Public Property DebugName As String = ""
    Public Property LogicalSide As RoboJoinLogicalSide = RoboJoinLogicalSide.Unknown
    Public Property CaptureStage As String = ""
    Public Property CaptureSource As String = ""
    Public Property SourceOccurrence As Inventor.ComponentOccurrence = Nothing
    Public Property SourceTargetFace As Inventor.FaceProxy = Nothing
    Public Property CreatedHoleFeature As Inventor.HoleFeature = Nothing
    Public Property Axis As RoboJoinAxisLine = Nothing
    Public Property HoleKind As RoboJoinHoleKind = RoboJoinHoleKind.Unknown
    Public Property GeometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
    Public Property DiameterMm As Double = 0R
    Public Property ThreadDesignation As String = ""
    Public Property FitName As String = ""
    Public Property IsThrough As Boolean = False
    Public Property ThreadDepthMm As Double = 0R
    Public Property DowelEmbedmentMm As Double = 0R
    Public Property EngagementMm As Double = 0R
    Public Property AvailableHoleDepthMm As Double = 0R
    Public Property HeadSide As RoboJoinHeadSide = RoboJoinHeadSide.StartSide
    Public Property InsertRefEdge As Inventor.EdgeProxy = Nothing
    Public Property SeatFace As Inventor.FaceProxy = Nothing
    ''' <summary>
    ''' This is Nothing by default, so test for Nothing before reading HasCounterbore. The same
    ''' holds for Countersink.
    ''' </summary>
    Public Property Counterbore As RoboJoinCounterboreData = Nothing
    Public Property Countersink As RoboJoinCountersinkData = Nothing
    Public Property TargetOccurrence As Inventor.ComponentOccurrence = Nothing
    Public Property TargetFace As Inventor.FaceProxy = Nothing
    Public Property AnchorEntryFace As Inventor.FaceProxy = Nothing
    Public Property SourceTargetFaceSeed As RoboStablePlanarFaceSeed = Nothing
    Public Property ConnectionKind As RoboJoinConnectionKind = RoboJoinConnectionKind.Unknown

    ''' <summary>
    ''' Thread, depth, face and counterbore data are not checked, so a hole with only an axis, a
    ''' positive diameter and a known kind passes.
    ''' </summary>
    Public Function IsValid() As Boolean
        If Axis Is Nothing OrElse Not Axis.IsValid() Then Return False
        If DiameterMm <= 0R Then Return False
        If HoleKind = RoboJoinHoleKind.Unknown Then Return False
        Return True
    End Function
End Class

Public Class RoboStablePlanarFaceSeed
    Public Property OccurrencePath As String = ""
    Public Property NativeFaceInternalName As String = ""
    Public Property BodyInternalName As String = ""
    Public Property NormalX As Double
    Public Property NormalY As Double
    Public Property NormalZ As Double
    Public Property PointX As Double
    Public Property PointY As Double
    Public Property PointZ As Double
    Public Property PlaneD As Double

    Public Function IsValid() As Boolean
        ' This rejects only a zero normal: the sum of absolute components must exceed 1e-7. So (0,
        ' 0, 1) passes, a non-unit normal is accepted too, and PlaneD and the names are not
        ' checked.
        Return Math.Abs(NormalX) + Math.Abs(NormalY) + Math.Abs(NormalZ) > 0.0000001R
    End Function
End Class
