' Declares private data classes nested in ThisRule_ROBOHOLE that carry the state for placing
' fasteners into holes: one insert plan, captured cylinder geometry, a seed gathered around a
' created hole feature, a snapshot of hole parameters, spacer specs and screw candidates. The
' classes hold only properties, apart from a few checks for required fields (IsValid,
' HasBasicData). Each class keeps its own state and none needs a particular call order. Length
' units differ by class and are carried in property names: Mm for millimetres, Cm for centimetres,
' Deg for degrees.
Option Strict Off

Imports System.Text.RegularExpressions

Imports System.Collections.Generic

Imports Microsoft.VisualBasic

Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Collects everything needed to place one fastener: the source hole and request, its kind and
    ''' connection type, the part file, its sizes, the edge and seat face used for placement, and
    ''' the iMate names.
    ''' </summary>
    Private Class RoboJoinInsertPlan
        Public Property SourceSessionHole As SessionHole
        Public Property SourceFastenerRequest As RoboJoinFastenerRequest
        Public Property FastenerKind As RoboJoinInsertFastenerKind = RoboJoinInsertFastenerKind.Unknown
        Public Property ConnectionType As RoboJoinInsertConnectionType = RoboJoinInsertConnectionType.Unknown
        Public Property GeometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        Public Property FilePath As String = ""
        Public Property ThreadDesignation As String = ""
        Public Property DiameterMm As Double = 0.0
        Public Property LengthMm As Double = 0.0
        Public Property FitName As String = ""
        Public Property InsertRefEdge As EdgeProxy
        Public Property SeatFace As FaceProxy
        Public Property PrimaryIMateName As String = ""
        Public Property SecondaryIMateName As String = ""
        'dodanie dod.dlugosci do zagl mm
        Public Property AdditionalInsertDistanceMm As Double = 0.0
        Public Property DebugName As String = ""
        Public Property LiveLogicalSide As RoboJoinLogicalSide = RoboJoinLogicalSide.Unknown

        ''' <summary>
        ''' Checks the fields every kind needs, then adds checks for the given kind. A Nut with
        ''' DiameterMm 8 but a blank ThreadDesignation returns False. A Dowel needs only a positive
        ''' diameter. Kinds not named in the Select pass on the shared checks alone.
        ''' </summary>
        Public Function IsValid() As Boolean
            If FastenerKind = RoboJoinInsertFastenerKind.Unknown Then Return False
            If ConnectionType = RoboJoinInsertConnectionType.Unknown Then Return False
            If String.IsNullOrWhiteSpace(FilePath) Then Return False
            If LengthMm <= 0.0 Then Return False
            If InsertRefEdge Is Nothing Then Return False
            If SeatFace Is Nothing Then Return False

            Select Case FastenerKind
                Case RoboJoinInsertFastenerKind.Screw,
                     RoboJoinInsertFastenerKind.Nut
                    If String.IsNullOrWhiteSpace(ThreadDesignation) Then Return False
                    If DiameterMm <= 0.0 Then Return False
                Case RoboJoinInsertFastenerKind.Dowel,
                     RoboJoinInsertFastenerKind.Washer
                    If DiameterMm <= 0.0 Then Return False
            End Select

            Return True
        End Function
    End Class

    ''' <summary>
    ''' RadiusCm is in centimetres, unlike the millimetre sizes in the plan and snapshot.
    ''' </summary>
    Private Class RoboJoinCapturedCylinder
        Public Property Face As FaceProxy
        Public Property RadiusCm As Double = 0.0
        Public Property Axis As RoboJoinAxisLine
        Public Property AxisOrigin As Inventor.Point
        Public Property AxisDirection As UnitVector

        Public Function IsValid() As Boolean
            ' AndAlso short-circuits, so Axis.IsValid() runs only after Axis is known not to be
            ' Nothing.
            Return (Face IsNot Nothing) AndAlso
                   (RadiusCm > 0.0) AndAlso
                   (Axis IsNot Nothing) AndAlso
                   Axis.IsValid() AndAlso
                   (AxisOrigin IsNot Nothing) AndAlso
                   (AxisDirection IsNot Nothing)
        End Function
    End Class

    ''' <summary>
    ''' FeatureFaces and Cylinders start as empty lists, so they are Nothing only if something
    ''' assigns Nothing to them.
    ''' </summary>
    Private Class RoboJoinFeatureCaptureSeed
        Public Property CreatedHoleFeature As HoleFeature
        Public Property HostOccurrence As ComponentOccurrence
        Public Property HostTargetFace As FaceProxy
        Public Property Snapshot As RoboJoinHoleFeatureSnapshot
        Public Property FeatureFaces As New List(Of FaceProxy)
        Public Property Cylinders As New List(Of RoboJoinCapturedCylinder)

        ''' <summary>
        ''' Needs at least one feature face. Cylinders is not checked, so a seed with no captured
        ''' cylinders still passes.
        ''' </summary>
        Public Function HasBasicData() As Boolean
            Return (CreatedHoleFeature IsNot Nothing) AndAlso
                   (HostOccurrence IsNot Nothing) AndAlso
                   (HostTargetFace IsNot Nothing) AndAlso
                   (Snapshot IsNot Nothing) AndAlso
                   (FeatureFaces IsNot Nothing) AndAlso
                   (FeatureFaces.Count > 0)
        End Function
    End Class

    ''' <summary>
    ''' Holds a bare origin and direction, with no validity check of its own.
    ''' </summary>
    Private Class RoboJoinFeatureAxisSeed
        Public Property AxisOrigin As Inventor.Point
        Public Property AxisDirection As UnitVector
    End Class

    ''' <summary>
    ''' The Has flags show which optional dimensions apply. When a flag is False, the values that go
    ''' with it stay at their defaults of 0 or an empty string.
    ''' </summary>
    Private Class RoboJoinHoleFeatureSnapshot
        Public Property DiameterMm As Double = 0.0
        Public Property HasThread As Boolean = False
        Public Property ThreadDesignation As String = ""
        Public Property HasCounterbore As Boolean = False
        Public Property CounterboreDiameterMm As Double = 0.0
        Public Property CounterboreDepthMm As Double = 0.0
        Public Property HasCountersink As Boolean = False
        Public Property CountersinkDiameterMm As Double = 0.0
        Public Property CountersinkAngleDeg As Double = 0.0
    End Class

    ''' <summary>
    ''' Both values are in centimetres.
    ''' </summary>
    Private Class RoboJoinAxisBoundaryCandidate
        Public Property ParamCm As Double = 0.0
        Public Property CorrectionCm As Double = 0.0
    End Class

    ''' <summary>
    ''' Side defaults to SideA rather than Unknown, so a spec built without setting Side is treated
    ''' as side A.
    ''' </summary>
    Private Class RoboSpacerSpec
        Public Property InnerDiaMm As Double = 0.0
        Public Property OuterDiaMm As Double = 0.0
        Public Property ThicknessMm As Double = 0.0
        Public Property MaterialName As String = ""
        Public Property Side As RoboJoinLogicalSide = RoboJoinLogicalSide.SideA
        Public Property Source As String = ""

        ''' <summary>
        ''' Inner 8.4, outer 16 and thickness 1.6 pass. Inner 8.4 with outer 8.4 fails, because the
        ''' outer diameter must be strictly larger.
        ''' </summary>
        Public Function IsValid() As Boolean
            If InnerDiaMm <= 0.0 Then Return False
            If OuterDiaMm <= 0.0 Then Return False
            If ThicknessMm <= 0.0 Then Return False
            If OuterDiaMm <= InnerDiaMm Then Return False
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Match and RowDto start as Nothing, and the three lengths are in millimetres.
    ''' </summary>
    Private Class RoboJoinPrzelotFitScrewCandidate
        Public Property Match As RoboJoinCatalogMatch = Nothing
        Public Property RowDto As FastenerFamilyRowSnapshotDto = Nothing
        Public Property ThreadDesignation As String = ""
        Public Property FittedLengthMm As Double = 0.0
        Public Property ThreadLengthMm As Double = 0.0
        Public Property TotalLengthMm As Double = 0.0
    End Class

    Partial Private Class JoinPrzelotFitPairRequirements
        Public Property PairIndex As Integer = 0
        Public Property OuterSpanMm As Double = 0.0
    End Class

End Class
