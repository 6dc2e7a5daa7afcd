' Holds the data passed through the join-fastener workflow of the partial ThisRule_ROBOHOLE class.
' It covers a snapshot of the target context, a per-fastener request bundling source hole, target
' request, axis, diameters and nested seat, anchor, gap and length records, a length record with
' catalog and critical-embedment windows plus warning flags, and a result record for fitted
' pre-resolution against catalog candidates. Only the request and length classes carry logic, and
' that logic reads just their own properties to judge completeness or warnings.
Imports Inventor
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Point = Inventor.Point
Imports UnitVector = Inventor.UnitVector

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Groups the chosen target occurrence and face with side, connection kind and fit names; none
    ''' of these properties has a default, so any unset one stays Nothing.
    ''' </summary>
    Private Class RoboJoinRuntimeContextSnapshot
        Public Property TargetOccurrence As ComponentOccurrence
        Public Property TargetFace As FaceProxy
        Public Property HeadSide As RoboJoinHeadSide
        Public Property LogicalSide As RoboJoinLogicalSide
        Public Property ConnectionKind As RoboJoinConnectionKind
        Public Property PrimaryFitName As String
        Public Property CounterboreFitName As String
    End Class

    ''' <summary>
    ''' Per-fastener request; string and numeric defaults of empty and zero stand for "not set",
    ''' which IsValid treats as missing.
    ''' </summary>
    Private Class RoboJoinFastenerRequest
        Public Property SourceSessionHole As SessionHole
        Public Property TargetRequest As RoboJoinTargetHoleRequest
        Public Property SourceProjectedPoint As RoboJoinProjectedPoint
        Public Property TargetSketchPoint As SketchPoint
        ''' <summary>
        ''' Defaults to Unknown, which IsValid rejects, so a request never passes until a concrete
        ''' kind is assigned.
        ''' </summary>
        Public Property Kind As RoboJoinFastenerKind = RoboJoinFastenerKind.Unknown
        Public Property GeometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry
        Public Property Axis As RoboJoinAxisLine
        Public Property InsertionOrigin As Point
        Public Property InsertionDirection As UnitVector
        Public Property ThreadDesignation As String = ""
        Public Property NominalDiameterMm As Double = 0.0R
        Public Property TargetDiameterMm As Double = 0.0R
        Public Property Seat As RoboJoinSeatInfo
        Public Property Anchor As RoboJoinAnchorInfo
        Public Property Gap As RoboJoinGapInfo
        Public Property Length As RoboJoinLengthInfo
        Public Property HeadWasherStackMm As Double = 0.0R
        Public Property DebugName As String = ""

        ''' <summary>
        ''' Checks completeness in a fixed order and returns False at the first gap: source hole,
        ''' target request, then a placement source, kind, axis, and finally the kind-specific size
        ''' data.
        ''' </summary>
        Public Function IsValid() As Boolean
            If SourceSessionHole Is Nothing Then
                Return False
            End If

            If TargetRequest Is Nothing Then
                Return False
            End If

            Dim hasTarget As Boolean = False
            ' Reading the opposite seed hole inside Try means any exception raised during that
            ' access counts as having no target instead of escaping.
            Try
                hasTarget = (TargetRequest IsNot Nothing AndAlso TargetRequest.OppositeSeedSessionHole IsNot Nothing)
            Catch
                hasTarget = False
            End Try

            ' A request with an opposite seed hole needs no projected point or sketch point;
            ' without one, both must be present.
            If Not hasTarget Then
                If SourceProjectedPoint Is Nothing Then
                    Return False
                End If

                If TargetSketchPoint Is Nothing Then
                    Return False
                End If
            End If

            If Kind = RoboJoinFastenerKind.Unknown Then
                Return False
            End If

            If Axis Is Nothing OrElse Not Axis.IsValid() Then
                Return False
            End If

            ' Kinds other than Screw and Dowel get no size checks and pass once kind and axis are
            ' valid.
            Select Case Kind
                Case RoboJoinFastenerKind.Screw
                    If String.IsNullOrWhiteSpace(ThreadDesignation) Then
                        Return False
                    End If

                    If NominalDiameterMm <= 0.0R Then
                        Return False
                    End If

                Case RoboJoinFastenerKind.Dowel
                    ' A dowel needs only one positive diameter, e.g. TargetDiameterMm 0 with
                    ' NominalDiameterMm 8 passes, while both at 0 fails.
                    If TargetDiameterMm <= 0.0R AndAlso NominalDiameterMm <= 0.0R Then
                        Return False
                    End If
            End Select

            Return True
        End Function
    End Class

    ''' <summary>
    ''' Length sizing data for one fastener; zero in any length field means the value was not
    ''' supplied.
    ''' </summary>
    Private Class RoboJoinLengthInfo

        Public Property RequiredLengthMm As Double = 0.0R

        Public Property CatalogLengthMm As Double = 0.0R

        Public Property EngagementMm As Double = 0.0R

        Public Property SourceEmbedmentMm As Double = 0.0R

        Public Property TargetEmbedmentMm As Double = 0.0R

        Public Property HasCatalogMatch As Boolean = False

        ''' <summary>
        ''' Catalog length window read by HasCatalogWindow as minimum, preferred and maximum.
        ''' </summary>
        Public Property MinCatalogLengthMm As Double = 0.0R
        Public Property PreferredCatalogLengthMm As Double = 0.0R
        Public Property MaxCatalogLengthMm As Double = 0.0R

        ''' <summary>
        ''' Embedment window for the side named by CriticalCarrierSide, kept apart from the overall
        ''' catalog lengths.
        ''' </summary>
        Public Property MinCriticalEmbedmentMm As Double = 0.0R
        Public Property PreferredCriticalEmbedmentMm As Double = 0.0R
        Public Property MaxCriticalEmbedmentMm As Double = 0.0R

        Public Property CriticalCarrierSide As RoboJoinLogicalSide = RoboJoinLogicalSide.Unknown
        Public Property AvailableCriticalDepthMm As Double = 0.0R

        Public Property IsWindowValid As Boolean = False
        Public Property ValidationMessage As String = ""

        Public Property CurrentCriticalDepthMm As Double = 0.0R
        Public Property BaseLengthWithoutCriticalMm As Double = 0.0R

        Public Property EffectiveCriticalDepthMm As Double = 0.0R
        Public Property EffectiveCriticalDepthD As Double = 0.0R

        Public Property HasGeometryCapWarning As Boolean = False
        Public Property HasBelowPolicyMinWarning As Boolean = False
        Public Property HasBelowOneDWarning As Boolean = False
        Public Property WarningMessage As String = ""

        Public Function HasRequiredLength() As Boolean
            Return RequiredLengthMm > 0.0R
        End Function

        ''' <summary>
        ''' Needs all three lengths positive and ordered: 20/25/30 passes, 25/25/25 passes since
        ''' equal bounds are allowed, and 20/35/30 fails.
        ''' </summary>
        Public Function HasCatalogWindow() As Boolean
            Return MinCatalogLengthMm > 0.0R _
               AndAlso PreferredCatalogLengthMm > 0.0R _
               AndAlso MaxCatalogLengthMm > 0.0R _
               AndAlso MinCatalogLengthMm <= PreferredCatalogLengthMm _
               AndAlso PreferredCatalogLengthMm <= MaxCatalogLengthMm
        End Function

        ''' <summary>
        ''' A non-blank WarningMessage alone is enough to report warnings, even when every flag is
        ''' False.
        ''' </summary>
        Public Function HasWarnings() As Boolean
            Return HasGeometryCapWarning OrElse HasBelowPolicyMinWarning OrElse HasBelowOneDWarning OrElse Not String.IsNullOrWhiteSpace(WarningMessage)
        End Function

    End Class

    ''' <summary>
    ''' Outcome of matching a fitted fastener against its catalog before final resolution, holding
    ''' the binding, family snapshot, counterbore and shoulder depths and the candidate matches.
    ''' </summary>
    Private Class RoboJoinFittedPreResolutionResult
        Public Property Binding As FastenerBindingRow = Nothing
        Public Property Snapshot As FastenerFamilySnapshotDto = Nothing

        Public Property RequestedPrimaryMm As Double = 0.0R

        Public Property GapMm As Double = 0.0R
        Public Property CurrentCounterboreDepthMm As Double = 0.0R
        Public Property RequiredCounterboreDepthMm As Double = 0.0R
        Public Property MinimumCounterboreDepthMm As Double = 0.0R
        Public Property RequiredShoulderLengthMm As Double = 0.0R

        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so candidates can be added or counted
        ''' without a null check.
        ''' </summary>
        Public Property Candidates As New List(Of RoboJoinCatalogMatch)
        Public Property ExactMatch As RoboJoinCatalogMatch = Nothing
        Public Property SelectedMatch As RoboJoinCatalogMatch = Nothing

        Public Property ResolvedThreadDesignation As String = ""
        Public Property ResolvedThreadLengthMm As Double = 0.0R
        Public Property ResolvedHeadDiameterMm As Double = 0.0R
        Public Property ResolvedHeadHeightMm As Double = 0.0R
    End Class

End Class
