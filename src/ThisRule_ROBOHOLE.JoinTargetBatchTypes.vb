' Defines the data types for join-hole work. A batch groups join-target hole requests under one
' intent and checks them before use, and it exposes its first request as the representative. A
' projected point pairs a session hole with an Inventor sketch point. Through-face inputs and
' operation requests carry face proxies together with the occurrences and part definitions they
' belong to.
Imports System.Runtime.CompilerServices
Imports Inventor

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    Partial Private Class RoboJoinTargetHoleBatch
        ''' <summary>
        ''' Gives Nothing for a missing or empty list instead of indexing position 0, so IsValid can
        ''' test it without an exception.
        ''' </summary>
        Public ReadOnly Property Representative As RoboJoinTargetHoleRequest
            Get
                If Requests Is Nothing OrElse Requests.Count = 0 Then Return Nothing
                Return Requests(0)
            End Get
        End Property

        ''' <summary>
        ''' A batch passes only with a known intent, at least one request, and every request
        ''' non-null and valid. The first failing check returns False at once, so with three
        ''' requests where the second is Nothing, the third is never checked.
        ''' </summary>
        Public Function IsValid() As Boolean
            If Intent = RoboJoinTargetHoleIntent.Unknown Then Return False
            If Requests Is Nothing OrElse Requests.Count = 0 Then Return False
            For Each request As RoboJoinTargetHoleRequest In Requests
                If request Is Nothing Then Return False
                If Not request.IsValid() Then Return False
            Next
            Return Representative IsNot Nothing
        End Function
    End Class

    Private Class RoboJoinProjectedPoint
        Public Property SessionHole As SessionHole
        Public Property SketchPoint As Inventor.SketchPoint
    End Class

    Public Class RoboJoinThroughFaceInput
        Public Property Face As FaceProxy
        Public Property Occurrence As ComponentOccurrence
        Public Property Definition As PartComponentDefinition
        Public Property PickIndex As Integer
        Public Property Role As String
    End Class

    Partial Public Class RoboHoleOperationRequest
        ''' <summary>
        ''' The target, join-source and depth-reference faces each come with the occurrence and part
        ''' definition they were taken from, as three parallel triples.
        ''' </summary>
        Public Property TargetFace As FaceProxy
        Public Property TargetOccurrence As ComponentOccurrence
        Public Property TargetDefinition As PartComponentDefinition
        Public Property JoinSourceFace As FaceProxy
        Public Property JoinSourceOccurrence As ComponentOccurrence
        Public Property JoinSourceDefinition As PartComponentDefinition
        Public Property WkretDepthReferenceFace As FaceProxy
        Public Property WkretDepthReferenceOccurrence As ComponentOccurrence
        Public Property WkretDepthReferenceDefinition As PartComponentDefinition
        Public Property ActiveMode As RoboHoleMode
        Public Property UseAssociative As Boolean
        Public Property ThroughHoles As Boolean
        Public Property TypFasolka As String
        Public Property TypOtworu As String
        Public Property SlotHeight As Double
        Public Property Wz As WzSettings
        Public Property ConnectionKind As RoboJoinConnectionKind
        Public Property UseProjectionInsertFasteners As Boolean
        Public Property UseSlotInsertFasteners As Boolean
        Public Property Prm As RoboHolePatternParams
        Public Property DowelMm As Double
        Public Property DowelFit As String
        Public Property PrimaryFitName As String
        Public Property CounterboreFitName As String
        Public Property TapDepthMm As Double
        Public Property WkretResolvedHoleDepthMm As Double
        Public Property WkretResolvedFastenerMaxLengthMm As Double
        Public Property DowelDepthMm As Double
        Public Property BuildKey As Boolean
        Public Property DirectionEdgeData As DirectionEdgeSnapshot
        ''' <summary>
        ''' Starts at 1, so a request that never sets it keeps a sign of 1.
        ''' </summary>
        Public Property KeyDirectionSign As Integer = 1
        Public Property SourceFaces As List(Of FaceProxy)
    End Class
End Class
