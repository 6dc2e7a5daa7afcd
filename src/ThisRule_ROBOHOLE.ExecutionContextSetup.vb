Imports Inventor

Partial Public Class ThisRule_ROBOHOLE

#Region "EXECUTION_CONTEXT"

    ''' <summary>
    ''' A context for one operation on the request's target, the request's source faces taken as
    ''' the operation's; Nothing when the request has no target face, occurrence or part definition.
    ''' </summary>
    Private Function CreateExecutionContext(req As RoboHoleOperationRequest) As RoboHoleExecutionContext
        If req Is Nothing OrElse req.TargetFace Is Nothing OrElse req.TargetOccurrence Is Nothing OrElse req.TargetDefinition Is Nothing Then
            JoinLog("CreateExecutionContext | incomplete request")
            Return Nothing
        End If
        ' The executors read the picked faces from sourceFaceList; every pick path puts them in the request.
        If req.SourceFaces IsNot Nothing AndAlso req.SourceFaces.Count > 0 Then sourceFaceList = req.SourceFaces
        Return New RoboHoleExecutionContext() With {
            .Req = req,
            .UseAssociative = req.UseAssociative,
            .TargetOccurrence = req.TargetOccurrence,
            .TargetDefinition = req.TargetDefinition,
            .TargetFace = req.TargetFace,
            .ActiveMode = req.ActiveMode,
            .SimplifiedFeatures = If(req.SimplifiedSourceFeatures, New List(Of RoboSimplifiedSourceFeature)()),
            .EffectiveSourceFaces = If(req.SourceFaces, New List(Of FaceProxy)()),
            .JoinSession = req.JoinSession,
            .OccurrencesGroundedStatus = New Dictionary(Of ComponentOccurrence, Boolean)()}
    End Function

    ''' <summary>
    ''' Associative copies follow their sources, so the target and every source occurrence are
    ''' grounded while the operation runs; the previous states are kept for the cleanup.
    ''' </summary>
    Private Sub ApplyAssociativeGroundingIfNeeded(ctx As RoboHoleExecutionContext)
        If ctx Is Nothing OrElse Not ctx.UseAssociative Then Exit Sub
        If ctx.OccurrencesGroundedStatus Is Nothing Then ctx.OccurrencesGroundedStatus = New Dictionary(Of ComponentOccurrence, Boolean)()
        Dim occurrences As New List(Of ComponentOccurrence)()
        If ctx.TargetOccurrence IsNot Nothing Then occurrences.Add(ctx.TargetOccurrence)
        For Each face In If(ctx.EffectiveSourceFaces, New List(Of FaceProxy)())
            If face IsNot Nothing AndAlso face.ContainingOccurrence IsNot Nothing Then occurrences.Add(face.ContainingOccurrence)
        Next
        For Each occ In occurrences
            If ctx.OccurrencesGroundedStatus.ContainsKey(occ) Then Continue For
            Try
                Dim wasGrounded As Boolean = occ.Grounded
                ctx.OccurrencesGroundedStatus(occ) = wasGrounded
                If occ Is ctx.TargetOccurrence Then
                    ctx.WasTargetGrounded = wasGrounded
                    ctx.DidGroundTarget = Not wasGrounded
                End If
                If Not wasGrounded Then occ.Grounded = True
            Catch ex As Exception
                JoinLog("ApplyAssociativeGroundingIfNeeded | occ=" & JoinOccurrenceDebugName(occ) & " | " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The sketch on the target face that anchors the operation's geometry.
    ''' </summary>
    Private Function CreateExecutionAnchorSketch(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.TargetDefinition Is Nothing OrElse ctx.TargetFace Is Nothing Then Return False
        Try
            ctx.AnchorSketch = ctx.TargetDefinition.Sketches.Add(ctx.TargetFace.NativeObject, False)
            Return ctx.AnchorSketch IsNot Nothing
        Catch ex As Exception
            JoinLog("CreateExecutionAnchorSketch | " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The sketch on the target face that receives the projected holes and carries the hole
    ''' centres.
    ''' </summary>
    Private Function CreateExecutionWorkSketch(ctx As RoboHoleExecutionContext) As Boolean
        If ctx Is Nothing OrElse ctx.TargetDefinition Is Nothing OrElse ctx.TargetFace Is Nothing Then Return False
        Try
            ctx.WorkSketch = ctx.TargetDefinition.Sketches.Add(ctx.TargetFace.NativeObject, False)
            Return ctx.WorkSketch IsNot Nothing
        Catch ex As Exception
            JoinLog("CreateExecutionWorkSketch | " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the bodies of the operation's source faces into the target part (associative or
    ''' not, as the request says); the keys are the copies' body names.
    ''' </summary>
    Private Function CopySurfaceBodiesForExecution(ctx As RoboHoleExecutionContext) As Dictionary(Of String, List(Of FaceProxy))
        If ctx Is Nothing Then Return Nothing
        Dim faces As List(Of FaceProxy) = If(ctx.EffectiveSourceFaces IsNot Nothing AndAlso ctx.EffectiveSourceFaces.Count > 0, ctx.EffectiveSourceFaces, sourceFaceList)
        Dim prefix As String = BuildLegacyJoinCopyNamePrefix()
        If ctx.UseAssociative Then
            Return New RoboAssociativeCopy(ThisApplication).CopySurfaceBodiesList_Associative(faces, ctx.TargetOccurrence, prefix, False, Nothing, Nothing)
        End If
        Return New RoboNonAssociativeCopy(ThisApplication).CopySurfaceBodiesList(faces, ctx.TargetOccurrence, prefix, Nothing, Nothing)
    End Function

    Private Sub UpdateDocumentsAfterCopy(targetDef As PartComponentDefinition)
        Try
            If targetDef IsNot Nothing Then targetDef.Document.Update()
        Catch ex As Exception
            JoinLog("UpdateDocumentsAfterCopy | target | " & ex.Message)
        End Try
        Try
            ThisApplication.ActiveDocument.Update()
        Catch ex As Exception
            JoinLog("UpdateDocumentsAfterCopy | assembly | " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' After a source-driven step: the copied bodies and the sketches are hidden (the holes stand
    ''' on the work sketch), grounding and the target's visibility are put back.
    ''' </summary>
    Private Sub CleanupAfterSourceDrivenMode(ctx As RoboHoleExecutionContext)
        If ctx Is Nothing Then Exit Sub
        If ctx.JoinCopiedSurfaceBodies IsNot Nothing AndAlso ctx.TargetDefinition IsNot Nothing Then
            For Each name In ctx.JoinCopiedSurfaceBodies.Keys
                Try
                    Dim body = FindSurfaceBodyByName(ctx.TargetDefinition, name)
                    If body IsNot Nothing Then body.Visible = False
                Catch
                End Try
            Next
        End If
        For Each sketch In {ctx.AnchorSketch, ctx.WorkSketch}
            Try
                If sketch IsNot Nothing Then sketch.Visible = False
            Catch
            End Try
        Next
        If ctx.OccurrencesGroundedStatus IsNot Nothing Then
            For Each kv In ctx.OccurrencesGroundedStatus
                Try
                    kv.Key.Grounded = kv.Value
                Catch
                End Try
            Next
            ctx.OccurrencesGroundedStatus.Clear()
        End If
        If ctx.Req IsNot Nothing AndAlso ctx.Req.TargetVisibilityCaptured AndAlso Not ctx.Req.TargetHiddenDeferredRestore AndAlso ctx.TargetOccurrence IsNot Nothing Then
            Try
                ctx.TargetOccurrence.Visible = ctx.Req.TargetOriginalVisible
            Catch
            End Try
        End If
    End Sub

#End Region

End Class
