' Handles bookkeeping for join mode in the Inventor assembly: it re-links a join insert plan to
' the matching hole in the live session store, builds session holes and temporary hole requests,
' and files placed occurrences into a top-level "NORMALIA" browser folder. The folder path runs
' from TryAddJoinOccurrenceToNormaliaFolder through a filter that skips spacer occurrences and
' resolves the effective BOM structure, then into AddJoinOccurrenceToNormaliaFolderStable. That
' method finds the browser node, then finds, creates or rebuilds the folder. State shared across
' calls is asmDoc, the cached browser pane, the last folder used, and JoinCurrentLogicalSide,
' which stamps new session holes and their default source label.
Imports Inventor
Imports System.Globalization
Imports System.Reflection
Imports System.Threading

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Builds a short log tag listing the surface type of each face next to the edge, in the order
    ''' GetFaceProxiesFromEdge returns them; for example, two readable faces give "Adj=&lt;type1&gt;
    ''' + &lt;type2&gt;".
    ''' </summary>
    Private Function BuildJoinEdgeAdjacentFacesInfo(edgeProxy As Inventor.EdgeProxy) As String
        If edgeProxy Is Nothing Then
            Return "Adj=None"
        End If

        Dim adjacentFaces As List(Of Inventor.FaceProxy) =
        GetFaceProxiesFromEdge(edgeProxy)

        ' A null list, an empty list, and a list of only null faces (checked at the end) all
        ' collapse to the same "Adj=None" text.
        If adjacentFaces Is Nothing OrElse adjacentFaces.Count = 0 Then
            Return "Adj=None"
        End If

        Dim faceTypes As New List(Of String)()

        For Each faceProxy As Inventor.FaceProxy In adjacentFaces
            If faceProxy Is Nothing Then
                Continue For
            End If

            Try
                faceTypes.Add(faceProxy.SurfaceType.ToString())
            Catch
                faceTypes.Add("UnknownSurface")
            End Try
        Next

        If faceTypes.Count = 0 Then
            Return "Adj=None"
        End If

        Return "Adj=" & String.Join(" + ", faceTypes)
    End Function

    ''' <summary>
    ''' Best-effort assembly update used between browser-node lookups: it tries Update2(True) first
    ''' and falls back to Update(). Every exception is swallowed, so callers can never be stopped by
    ''' a failed update.
    ''' </summary>
    Private Sub UpdateJoinAssemblySafe()
        If asmDoc Is Nothing Then
            Return
        End If

        Try
            asmDoc.Update2(True)
        Catch
            Try
                asmDoc.Update()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Repoints the plan's insert edge and seat face at the live session hole that matches the
    ''' plan's source hole. It returns True only when a match with both references set is found, and
    ''' on success it replaces plan.SourceSessionHole with that live hole.
    ''' </summary>
    Private Function RefreshJoinInsertPlanMountRefsFromLiveSession(ctx As RoboHoleExecutionContext,
                                                               plan As RoboJoinInsertPlan) As Boolean

        If ctx Is Nothing Then Return False
        If plan Is Nothing Then Return False
        If plan.SourceSessionHole Is Nothing Then Return False

        ' The side is resolved in three steps: the plan's own side, then the context's active
        ' side, then ResolveActiveJoinSourceSide. The store is looked up even if all three give
        ' Unknown.
        Dim liveSide As RoboJoinLogicalSide = plan.LiveLogicalSide
        If liveSide = RoboJoinLogicalSide.Unknown Then
            liveSide = ctx.ActiveJoinSourceSide
        End If
        If liveSide = RoboJoinLogicalSide.Unknown Then
            liveSide = ResolveActiveJoinSourceSide(ctx)
        End If

        Dim liveStore As List(Of SessionHole) = GetJoinSessionStore(liveSide)

        If liveStore Is Nothing OrElse liveStore.Count = 0 Then
            JoinLog("RefreshJoinInsertPlanMountRefsFromLiveSession | liveStore empty | side=" & liveSide.ToString())
            Return False
        End If

        Dim sourceHole As SessionHole = plan.SourceSessionHole
        ' The id is trimmed and a null id becomes empty. An empty id skips the id match and goes
        ' straight to the geometric fallback.
        Dim sourceSessionId As String = (If(sourceHole.SessionId, "")).Trim()

        Dim liveMatch As SessionHole = Nothing

        ' 1) el més primitiu i fiable: mateix SessionId
        If Not String.IsNullOrWhiteSpace(sourceSessionId) Then
            ' The id comparison ignores case and surrounding spaces, and the first hole that
            ' matches wins.
            For Each sh As SessionHole In liveStore
                If sh Is Nothing Then Continue For

                Dim liveSessionId As String = (If(sh.SessionId, "")).Trim()
                If String.Equals(liveSessionId, sourceSessionId, StringComparison.OrdinalIgnoreCase) Then
                    liveMatch = sh
                    Exit For
                End If
            Next
        End If

        ' 2) si per lo que sigui no hi és l'id, fem fallback per matching geomètric
        If liveMatch Is Nothing Then
            ' A lower score means a better match. Holes for which no score can be computed are
            ' left out. Because the test is a strict "<", a tie keeps the earlier hole: scores
            ' 2.0, 0.5, 0.5 pick the second hole.
            Dim bestHole As SessionHole = Nothing
            Dim bestScore As Double = Double.MaxValue

            For Each sh As SessionHole In liveStore
                If sh Is Nothing Then Continue For

                Dim score As Double = 0.0

                If Not TryGetJoinMountRefMatchScore(sourceHole, sh, score) Then
                    Continue For
                End If

                If score < bestScore Then
                    bestScore = score
                    bestHole = sh
                End If
            Next

            liveMatch = bestHole
        End If

        If liveMatch Is Nothing Then
            JoinLog("RefreshJoinInsertPlanMountRefsFromLiveSession | liveMatch = Nothing | " &
                "plan=" & plan.DebugName & " | " &
                "side=" & liveSide.ToString())
            Return False
        End If

        ' An id match with a missing edge or seat face fails here at once, and the geometric
        ' fallback is not tried for it.
        If liveMatch.InsertRefEdge Is Nothing OrElse liveMatch.SeatFace Is Nothing Then
            JoinLog("RefreshJoinInsertPlanMountRefsFromLiveSession | liveMatch refs invalid | " &
                "plan=" & plan.DebugName & " | " &
                "side=" & liveSide.ToString() & " | " &
                "insert=" & BuildJoinEdgeShortInfoSafe(liveMatch.InsertRefEdge) & " | " &
                "seat=" & DescribeFaceProxySurface(liveMatch.SeatFace))
            Return False
        End If

        ' After this assignment the plan holds the live hole, so a later refresh can match on that
        ' hole's own SessionId.
        plan.SourceSessionHole = liveMatch
        plan.InsertRefEdge = liveMatch.InsertRefEdge
        plan.SeatFace = liveMatch.SeatFace

        ' The logged sessionId is the source hole's id even when the match came from the geometric
        ' fallback.
        JoinLog("RefreshJoinInsertPlanMountRefsFromLiveSession | plan=" & plan.DebugName &
            " | side=" & liveSide.ToString() &
            " | sessionId=" & sourceSessionId &
            " | insert=" & BuildJoinEdgeShortInfoSafe(plan.InsertRefEdge) &
            " | seat=" & DescribeFaceProxySurface(plan.SeatFace))

        Return True
    End Function

    ''' <summary>
    ''' Copies the target occurrence, face, face seed and connection kind of a session hole into a
    ''' request set to JoinMode. It returns Nothing unless the hole, its occurrence and its target
    ''' face are all present.
    ''' </summary>
    Private Function BuildTempJoinExecutionRequestForSessionHole(sh As SessionHole) As RoboHoleOperationRequest
        If sh Is Nothing Then Return Nothing
        If sh.SourceOccurrence Is Nothing Then Return Nothing
        If sh.SourceTargetFace Is Nothing Then Return Nothing

        Dim req As New RoboHoleOperationRequest()
        req.ActiveMode = RoboHoleMode.JoinMode
        req.TargetOccurrence = sh.SourceOccurrence
        req.TargetFace = sh.SourceTargetFace
        req.TargetFaceSeed = sh.SourceTargetFaceSeed
        req.ConnectionKind = sh.ConnectionKind

        Try
            ' TargetDefinition stays Nothing when the occurrence's definition is not a part
            ' definition or cannot be read.
            req.TargetDefinition = TryCast(sh.SourceOccurrence.Definition, Inventor.PartComponentDefinition)
        Catch
            req.TargetDefinition = Nothing
        End Try

        Return req
    End Function

    ''' <summary>
    ''' Entry point for filing an occurrence under "NORMALIA". Skips are logged with the filter's
    ''' reason, and a failed add is logged but not raised.
    ''' </summary>
    Private Sub TryAddJoinOccurrenceToNormaliaFolder(occ As Inventor.ComponentOccurrence)
        If occ Is Nothing Then Exit Sub
        If asmDoc Is Nothing Then Exit Sub

        Dim reason As String = ""

        If Not ShouldAddJoinOccurrenceToNormaliaFolder(occ, reason) Then
            JoinLog("TryAddJoinOccurrenceToNormaliaFolder | SKIP | " &
                GetJoinOccurrenceNameSafe(occ) & " | " &
                reason)
            Exit Sub
        End If

        If AddJoinOccurrenceToNormaliaFolderStable(occ) Then
            JoinLog("TryAddJoinOccurrenceToNormaliaFolder | OK | " &
                GetJoinOccurrenceNameSafe(occ))
        Else
            JoinLog("TryAddJoinOccurrenceToNormaliaFolder | ADD FAILED | " &
                GetJoinOccurrenceNameSafe(occ))
        End If
    End Sub

    ''' <summary>
    ''' Decides whether an occurrence belongs in the folder. Spacer occurrences and those whose BOM
    ''' structure cannot be resolved are refused, as are Normal and Default. Purchased, Phantom,
    ''' Reference, Inseparable and Varies are accepted.
    ''' </summary>
    Private Function ShouldAddJoinOccurrenceToNormaliaFolder(occ As Inventor.ComponentOccurrence,
                                                         ByRef reason As String) As Boolean
        reason = ""

        If occ Is Nothing Then
            reason = "occ = Nothing"
            Return False
        End If

        If IsJoinRoboSpacerOccurrence(occ) Then
            reason = "ROBOSPACER"
            Return False
        End If

        Dim bom As Inventor.BOMStructureEnum = Inventor.BOMStructureEnum.kDefaultBOMStructure
        If Not TryResolveJoinOccurrenceEffectiveBomStructure(occ, bom) Then
            reason = "BOM unknown"
            Return False
        End If

        ' The reason is filled in even when the method returns True, but the caller only logs it
        ' on a skip.
        reason = "BOM=" & JoinBomStructureText(bom)

        If bom = Inventor.BOMStructureEnum.kNormalBOMStructure OrElse
       bom = Inventor.BOMStructureEnum.kDefaultBOMStructure Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resolves the BOM structure that applies to the occurrence. A non-Default override on the
    ''' occurrence wins; otherwise the definition's structure is used, with Default read as Normal.
    ''' For example, an occurrence set to Default with a part definition set to Purchased resolves
    ''' to Purchased.
    ''' </summary>
    Private Function TryResolveJoinOccurrenceEffectiveBomStructure(occ As Inventor.ComponentOccurrence,
                                                               ByRef bom As Inventor.BOMStructureEnum) As Boolean
        bom = Inventor.BOMStructureEnum.kDefaultBOMStructure
        If occ Is Nothing Then Return False

        Dim gotOccurrenceBom As Boolean = False
        Dim occurrenceBom As Inventor.BOMStructureEnum = Inventor.BOMStructureEnum.kDefaultBOMStructure

        Try
            occurrenceBom = occ.BOMStructure
            gotOccurrenceBom = True

            If occurrenceBom <> Inventor.BOMStructureEnum.kDefaultBOMStructure Then
                bom = occurrenceBom
                Return True
            End If
        Catch
        End Try

        Dim defObj As Object = Nothing
        Try
            defObj = occ.Definition
        Catch
            defObj = Nothing
        End Try

        ' Reached when the occurrence reads Default or its read threw, so the definition decides
        ' the result.
        If TryReadJoinComponentDefinitionBomStructure(defObj, bom) Then
            If bom = Inventor.BOMStructureEnum.kDefaultBOMStructure Then
                bom = Inventor.BOMStructureEnum.kNormalBOMStructure
            End If
            Return True
        End If

        ' The definition could not be read but the occurrence did report Default, so the result
        ' falls back to Normal instead of failing.
        If gotOccurrenceBom Then
            bom = Inventor.BOMStructureEnum.kNormalBOMStructure
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reads BOMStructure from a part, assembly or virtual component definition, trying them in
    ''' that order. Any other definition type, or a read that throws for every type, gives False.
    ''' </summary>
    Private Function TryReadJoinComponentDefinitionBomStructure(defObj As Object,
                                                            ByRef bom As Inventor.BOMStructureEnum) As Boolean
        bom = Inventor.BOMStructureEnum.kDefaultBOMStructure
        If defObj Is Nothing Then Return False

        Try
            Dim pDef As Inventor.PartComponentDefinition = TryCast(defObj, Inventor.PartComponentDefinition)
            If pDef IsNot Nothing Then
                bom = pDef.BOMStructure
                Return True
            End If
        Catch
        End Try

        Try
            Dim aDef As Inventor.AssemblyComponentDefinition = TryCast(defObj, Inventor.AssemblyComponentDefinition)
            If aDef IsNot Nothing Then
                bom = aDef.BOMStructure
                Return True
            End If
        Catch
        End Try

        Try
            Dim vDef As Inventor.VirtualComponentDefinition = TryCast(defObj, Inventor.VirtualComponentDefinition)
            If vDef IsNot Nothing Then
                bom = vDef.BOMStructure
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Null-safe, trimmed occurrence name used only for log text. Any read failure gives an empty
    ''' string.
    ''' </summary>
    Private Function GetJoinOccurrenceNameSafe(occ As Inventor.ComponentOccurrence) As String
        If occ Is Nothing Then Return ""

        Try
            Return If(occ.Name, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns a BOM structure into a short word for the skip reason. Values not listed fall back to
    ''' the enum's own name.
    ''' </summary>
    Private Function JoinBomStructureText(bom As Inventor.BOMStructureEnum) As String
        Select Case bom
            Case Inventor.BOMStructureEnum.kNormalBOMStructure
                Return "Normal"
            Case Inventor.BOMStructureEnum.kPurchasedBOMStructure
                Return "Purchased"
            Case Inventor.BOMStructureEnum.kPhantomBOMStructure
                Return "Phantom"
            Case Inventor.BOMStructureEnum.kReferenceBOMStructure
                Return "Reference"
            Case Inventor.BOMStructureEnum.kInseparableBOMStructure
                Return "Inseparable"
            Case Inventor.BOMStructureEnum.kDefaultBOMStructure
                Return "Default"
            Case Inventor.BOMStructureEnum.kBOMStructureVaries
                Return "Varies"
            Case Else
                Return bom.ToString()
        End Select
    End Function

    ''' <summary>
    ''' An occurrence counts as a spacer when either its occurrence name or its definition
    ''' document's file name starts with "ROBOSPACER", ignoring case.
    ''' </summary>
    Private Function IsJoinRoboSpacerOccurrence(occ As Inventor.ComponentOccurrence) As Boolean
        If occ Is Nothing Then Return False

        Dim occNameRaw As String = ""
        Dim defDocFullName As String = ""
        Dim defDocFileNameNoExt As String = ""

        Try
            occNameRaw = If(occ.Name, "").Trim()
        Catch
            occNameRaw = ""
        End Try

        If Not String.IsNullOrWhiteSpace(occNameRaw) Then
            If occNameRaw.StartsWith("ROBOSPACER", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If

        Try
            ' Any failure while reading the definition, its document or its path leaves the name
            ' empty, so only the occurrence-name test can then match.
            Dim defDoc As Inventor.Document = DirectCast(occ.Definition.Document, Inventor.Document)
            If defDoc IsNot Nothing Then
                defDocFullName = If(defDoc.FullFileName, "").Trim()
            End If
        Catch
            defDocFullName = ""
        End Try

        Try
            If Not String.IsNullOrWhiteSpace(defDocFullName) Then
                ' GetFileName keeps the extension, but the prefix test gives the same result with
                ' or without it.
                defDocFileNameNoExt = System.IO.Path.GetFileName(defDocFullName).Trim()
            End If
        Catch
            defDocFileNameNoExt = ""
        End Try

        If Not String.IsNullOrWhiteSpace(defDocFileNameNoExt) Then
            If defDocFileNameNoExt.StartsWith("ROBOSPACER", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' The pane is cached on the first successful lookup and returned on every later call without
    ''' checking asmDoc again. A failed lookup is not cached, so it is retried next time.
    ''' </summary>
    Private Function EnsureJoinNormaliaBrowserPane() As Inventor.BrowserPane
        If _joinNormaliaBrowserPane IsNot Nothing Then
            Return _joinNormaliaBrowserPane
        End If

        If asmDoc Is Nothing Then Return Nothing
        _joinNormaliaBrowserPane = GetJoinModelBrowserPane(asmDoc)
        Return _joinNormaliaBrowserPane
    End Function

    ''' <summary>
    ''' Prefers the document's active browser pane. Otherwise it takes the first pane with a top
    ''' node that accepts a new folder.
    ''' </summary>
    Private Function GetJoinModelBrowserPane(doc As Inventor.AssemblyDocument) As Inventor.BrowserPane
        If doc Is Nothing Then Return Nothing

        Try
            Dim activePane As Inventor.BrowserPane = doc.BrowserPanes.ActivePane
            If activePane IsNot Nothing Then
                Return activePane
            End If
        Catch
        End Try

        Try
            Dim paneCount As Integer = doc.BrowserPanes.Count
            For i As Integer = 1 To paneCount
                Dim pane As Inventor.BrowserPane = doc.BrowserPanes.Item(i)
                If pane Is Nothing Then Continue For

                Dim topNode As Inventor.BrowserNode = Nothing
                Try
                    topNode = pane.TopNode
                Catch
                    topNode = Nothing
                End Try

                If topNode Is Nothing Then Continue For

                Try
                    ' Probe: a throwaway folder with no nodes is added and then deleted at once,
                    ' to confirm the pane can hold folders before it is chosen.
                    Dim tmpFolder As Inventor.BrowserFolder = pane.AddBrowserFolder("~tmp_test~", Missing.Value)
                    If tmpFolder IsNot Nothing Then
                        Try
                            tmpFolder.Delete(True)
                        Catch
                        End Try
                        Return pane
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Puts the occurrence's browser node into the top-level "NORMALIA" folder. If the folder is
    ''' missing, it is created with this node as its first member. If adding to an existing folder
    ''' fails, the folder is deleted and created again, but only when it is empty.
    ''' </summary>
    Private Function AddJoinOccurrenceToNormaliaFolderStable(occ As Inventor.ComponentOccurrence) As Boolean
        If occ Is Nothing Then Return False

        Dim pane As Inventor.BrowserPane = EnsureJoinNormaliaBrowserPane()
        If pane Is Nothing Then
            JoinLog("AddJoinOccurrenceToNormaliaFolderStable | BrowserPane = Nothing")
            Return False
        End If

        Dim browserNode As Inventor.BrowserNode = GetJoinOccurrenceBrowserNodeWithRetry(pane, occ)
        If browserNode Is Nothing Then
            JoinLog("AddJoinOccurrenceToNormaliaFolderStable | BrowserNode = Nothing | " & GetJoinOccurrenceNameSafe(occ))
            Return False
        End If

        Dim normaliaFolder As Inventor.BrowserFolder = FindJoinBrowserFolder(pane, "NORMALIA")

        If normaliaFolder Is Nothing Then
            ' The folder is created together with its first node, so no empty "NORMALIA" folder is
            ' left behind when the add fails.
            normaliaFolder = CreateJoinBrowserFolderWithFirstNode(pane, "NORMALIA", browserNode)
            If normaliaFolder IsNot Nothing Then
                _joinNormaliaBrowserFolder = normaliaFolder
                JoinLog("AddJoinOccurrenceToNormaliaFolderStable | CREATED_WITH_NODE | " & GetJoinOccurrenceNameSafe(occ))
                Return True
            End If

            JoinLog("AddJoinOccurrenceToNormaliaFolderStable | create folder failed | " & GetJoinOccurrenceNameSafe(occ))
            Return False
        End If

        _joinNormaliaBrowserFolder = normaliaFolder

        If AddJoinBrowserNodeToExistingFolder(normaliaFolder, browserNode) Then
            Return True
        End If

        ' An existing folder that already holds nodes is never deleted, so in that case a failed
        ' add just returns False.
        If TryDeleteEmptyJoinBrowserFolder(normaliaFolder) Then
            _joinNormaliaBrowserFolder = Nothing
            normaliaFolder = CreateJoinBrowserFolderWithFirstNode(pane, "NORMALIA", browserNode)
            If normaliaFolder IsNot Nothing Then
                _joinNormaliaBrowserFolder = normaliaFolder
                JoinLog("AddJoinOccurrenceToNormaliaFolderStable | RECREATED_WITH_NODE | " & GetJoinOccurrenceNameSafe(occ))
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' The browser node of a newly placed occurrence may not exist yet. Up to five lookups are
    ''' made, and each miss is followed by an assembly update, a view refresh and a 50 ms sleep. A
    ''' complete miss therefore costs five updates and about 250 ms of sleeping.
    ''' </summary>
    Private Function GetJoinOccurrenceBrowserNodeWithRetry(pane As Inventor.BrowserPane,
                                                       occ As Inventor.ComponentOccurrence) As Inventor.BrowserNode
        If pane Is Nothing OrElse occ Is Nothing Then Return Nothing

        For retry As Integer = 1 To 5
            Try
                Dim node As Inventor.BrowserNode = pane.GetBrowserNodeFromObject(occ)
                If node IsNot Nothing Then Return node
            Catch
            End Try

            Try
                UpdateJoinAssemblySafe()
            Catch
            End Try

            Try
                If ThisApplication IsNot Nothing AndAlso ThisApplication.ActiveView IsNot Nothing Then
                    ThisApplication.ActiveView.Update()
                End If
            Catch
            End Try

            Try
                Thread.Sleep(50)
            Catch
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only folders directly under the pane's top node are searched. Names are compared ignoring
    ''' case, and the first match is returned.
    ''' </summary>
    Private Function FindJoinBrowserFolder(pane As Inventor.BrowserPane,
                                        folderName As String) As Inventor.BrowserFolder
        If pane Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(folderName) Then Return Nothing

        Dim topNode As Inventor.BrowserNode = Nothing
        Try
            topNode = pane.TopNode
        Catch
            topNode = Nothing
        End Try

        If topNode Is Nothing Then Return Nothing

        Try
            For Each f As Inventor.BrowserFolder In topNode.BrowserFolders
                If f Is Nothing Then Continue For
                If String.Equals(f.Name, folderName, StringComparison.OrdinalIgnoreCase) Then
                    Return f
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the folder from an object collection that holds just the given node. If creation
    ''' throws or returns Nothing, a folder with that name found by lookup is returned instead,
    ''' which covers a folder that already exists.
    ''' </summary>
    Private Function CreateJoinBrowserFolderWithFirstNode(pane As Inventor.BrowserPane,
                                                       folderName As String,
                                                       node As Inventor.BrowserNode) As Inventor.BrowserFolder
        If pane Is Nothing Then Return Nothing
        If node Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(folderName) Then Return Nothing

        Try
            Dim col As Inventor.ObjectCollection =
            ThisApplication.TransientObjects.CreateObjectCollection(Missing.Value)
            col.Add(node)

            Dim folder As Inventor.BrowserFolder = pane.AddBrowserFolder(folderName, col)
            If folder IsNot Nothing Then
                Return folder
            End If
        Catch ex As Exception
            JoinLog("CreateJoinBrowserFolderWithFirstNode | AddBrowserFolder failed | " & ex.Message)
        End Try

        Return FindJoinBrowserFolder(pane, folderName)
    End Function

    ''' <summary>
    ''' Tries three browser calls in turn: folder.Add, then folder.AddBrowserNode, then
    ''' node.MoveToFolder. The first call that does not throw counts as success.
    ''' </summary>
    Private Function AddJoinBrowserNodeToExistingFolder(folder As Inventor.BrowserFolder,
                                                     node As Inventor.BrowserNode) As Boolean
        If folder Is Nothing Then Return False
        If node Is Nothing Then Return False

        Try
            folder.Add(node, Missing.Value, False)
            Return True
        Catch
        End Try

        Try
            folder.AddBrowserNode(node)
            Return True
        Catch
        End Try

        Try
            node.MoveToFolder(folder)
            Return True
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Deletes the folder only when it reports zero nodes. A missing node collection counts as
    ''' empty, and any error while reading the count keeps the folder.
    ''' </summary>
    Private Function TryDeleteEmptyJoinBrowserFolder(folder As Inventor.BrowserFolder) As Boolean
        If folder Is Nothing Then Return False

        Try
            If folder.BrowserNodes IsNot Nothing AndAlso folder.BrowserNodes.Count > 0 Then
                Return False
            End If
        Catch
            Return False
        End Try

        Try
            folder.Delete(True)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An explicit label wins after trimming. Otherwise the label is taken from
    ''' JoinCurrentLogicalSide, and any side other than A or B gives "UNKNOWN".
    ''' </summary>
    Private Function ResolveJoinCaptureSourceLabel(Optional explicitSource As String = "") As String
        If Not String.IsNullOrWhiteSpace(explicitSource) Then
            Return explicitSource.Trim()
        End If

        Select Case JoinCurrentLogicalSide
            Case RoboJoinLogicalSide.SideA
                Return "SIDE_A"

            Case RoboJoinLogicalSide.SideB
                Return "SIDE_B"

            Case Else
                Return "UNKNOWN"
        End Select
    End Function

    ''' <summary>
    ''' A blank or missing stage label falls back to "KNOWN_DATA".
    ''' </summary>
    Private Function ResolveJoinCaptureStageLabel(Optional explicitStage As String = "") As String
        If Not String.IsNullOrWhiteSpace(explicitStage) Then
            Return explicitStage.Trim()
        End If

        Return "KNOWN_DATA"
    End Function

    ''' <summary>
    ''' The counterbore values are stored as given even when hasCounterbore is False, so callers
    ''' should check the flag before using them.
    ''' </summary>
    Private Function CreateJoinCounterboreData(hasCounterbore As Boolean,
                                            seatFace As Inventor.FaceProxy,
                                            counterboreDiameterMm As Double,
                                            counterboreDepthMm As Double) As RoboJoinCounterboreData
        Return New RoboJoinCounterboreData() With {
        .HasCounterbore = hasCounterbore,
        .SeatFace = seatFace,
        .CounterboreDiameterMm = counterboreDiameterMm,
        .CounterboreDepthMm = counterboreDepthMm
    }
    End Function

    ''' <summary>
    ''' Same rule as the counterbore data: the diameter and angle are stored whether or not
    ''' hasCountersink is set.
    ''' </summary>
    Private Function CreateJoinCountersinkData(hasCountersink As Boolean,
                                            seatFace As Inventor.FaceProxy,
                                            countersinkDiameterMm As Double,
                                            countersinkAngleDeg As Double) As RoboJoinCountersinkData
        Return New RoboJoinCountersinkData() With {
        .HasCountersink = hasCountersink,
        .SeatFace = seatFace,
        .CountersinkDiameterMm = countersinkDiameterMm,
        .CountersinkAngleDeg = countersinkAngleDeg
    }
    End Function

    ''' <summary>
    ''' The diameter is rounded to 3 decimals and formatted with the invariant culture, so it always
    ''' uses "." whatever the session locale. For example, 8.4999 and a thread of " M8 " give
    ''' "&lt;kind&gt;_8.5mm_M8".
    ''' </summary>
    Private Function BuildJoinDebugName(holeKind As RoboJoinHoleKind,
                                     diameterMm As Double,
                                     Optional threadDesignation As String = "") As String
        Dim kindText As String = holeKind.ToString()
        Dim diaText As String = Math.Round(diameterMm, 3).ToString(CultureInfo.InvariantCulture)

        If Not String.IsNullOrWhiteSpace(threadDesignation) Then
            Return kindText & "_" & diaText & "mm_" & threadDesignation.Trim()
        End If

        Return kindText & "_" & diaText & "mm"
    End Function

    ''' <summary>
    ''' Builds a session hole from values the caller already knows. It returns Nothing when the axis
    ''' line is missing or invalid, or when the finished hole fails its own IsValid check. The hole
    ''' is only returned here, not stored.
    ''' </summary>
    Private Function BuildSessionHoleFromKnownData(sourceOccurrence As Inventor.ComponentOccurrence,
                                                sourceTargetFace As Inventor.FaceProxy,
                                                createdHoleFeature As Inventor.HoleFeature,
                                                axisOrigin As Inventor.Point,
                                                axisDirection As Inventor.UnitVector,
                                                holeKind As RoboJoinHoleKind,
                                                diameterMm As Double,
                                                isThrough As Boolean,
                                                threadDesignation As String,
                                                fitName As String,
                                                threadDepthMm As Double,
                                                dowelEmbedmentMm As Double,
                                                engagementMm As Double,
                                                availableHoleDepthMm As Double,
                                                headSide As RoboJoinHeadSide,
                                                seatFace As Inventor.FaceProxy,
                                                hasCounterbore As Boolean,
                                                counterboreDiameterMm As Double,
                                                counterboreDepthMm As Double,
                                                hasCountersink As Boolean,
                                                countersinkDiameterMm As Double,
                                                countersinkAngleDeg As Double,
                                                Optional debugName As String = "",
                                                Optional captureStage As String = "",
                                                Optional captureSource As String = "",
                                                Optional geometryFlavor As RoboJoinHoleGeometryFlavor =
                                                    RoboJoinHoleGeometryFlavor.DefaultGeometry) As SessionHole

        ' The axis is checked before anything else is built, so a bad origin or direction never
        ' gets a session id.
        Dim axis As RoboJoinAxisLine = CreateJoinAxisLine(axisOrigin, axisDirection)
        If axis Is Nothing OrElse Not axis.IsValid() Then Return Nothing

        ' Each call makes a new SessionId, and the side comes from JoinCurrentLogicalSide rather
        ' than a parameter. A null thread designation or fit name becomes an empty string.
        ' debugName is stored as given, and BuildJoinDebugName is not applied here.
        Dim hole As New SessionHole() With {
        .SessionId = GenerateJoinSessionHoleId(),
        .DebugName = debugName,
        .LogicalSide = JoinCurrentLogicalSide,
        .CaptureStage = ResolveJoinCaptureStageLabel(captureStage),
        .CaptureSource = ResolveJoinCaptureSourceLabel(captureSource),
        .SourceOccurrence = sourceOccurrence,
        .SourceTargetFace = sourceTargetFace,
        .CreatedHoleFeature = createdHoleFeature,
        .Axis = axis,
        .HoleKind = holeKind,
        .GeometryFlavor = geometryFlavor,
        .DiameterMm = diameterMm,
        .ThreadDesignation = If(threadDesignation, ""),
        .FitName = If(fitName, ""),
        .IsThrough = isThrough,
        .ThreadDepthMm = threadDepthMm,
        .DowelEmbedmentMm = dowelEmbedmentMm,
        .EngagementMm = engagementMm,
        .AvailableHoleDepthMm = availableHoleDepthMm,
        .HeadSide = headSide,
        .SeatFace = seatFace,
        .Counterbore = CreateJoinCounterboreData(hasCounterbore,
                                                 seatFace,
                                                 counterboreDiameterMm,
                                                 counterboreDepthMm),
        .Countersink = CreateJoinCountersinkData(hasCountersink,
                                                 seatFace,
                                                 countersinkDiameterMm,
                                                 countersinkAngleDeg)
    }

        If Not hole.IsValid() Then Return Nothing
        Return hole
    End Function

End Class
