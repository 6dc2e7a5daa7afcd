' Gathers the user's face picks for join mode in an Inventor assembly and stores them on a
' RoboHoleOperationRequest, then builds fastener requests from planned target holes.
' CollectJoinModeInputs is the entry point: it copies the first pick into the JoinSource fields,
' clears the WKRET depth reference, runs pattern selection and resolves the connection kind. It
' then branches to the WKRET collector, which takes an optional depth-reference pick, or to the
' standard collector, which takes the second pick. For Przelot kinds the standard collector goes
' on to gather through-stack faces. Occurrences are hidden while the user picks, and Finally
' blocks restore them from recorded snapshots, so visibility comes back on every exit path.
Imports Inventor
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor
    ''' <summary>
    ''' Writes each coordinate with at most three decimals in invariant culture, so the decimal
    ''' separator is always a dot; for example X=1.5, Y=0, Z=-2.25 gives "(1.5,0,-2.25)". A null
    ''' point gives "None", and an exception while reading a coordinate gives "ERR", so a log line
    ''' built from this call is still produced.
    ''' </summary>
    Private Function FormatSlotInsertPoint(ByVal pt As Point) As String
        If pt Is Nothing Then Return "None"
        Try
            Return "(" &
                   pt.X.ToString("0.###", CultureInfo.InvariantCulture) & "," &
                   pt.Y.ToString("0.###", CultureInfo.InvariantCulture) & "," &
                   pt.Z.ToString("0.###", CultureInfo.InvariantCulture) & ")"
        Catch
            Return "ERR"
        End Try
    End Function

    ''' <summary>
    ''' Uses the same formatting and fallbacks as FormatSlotInsertPoint, applied to a unit vector;
    ''' for example (0,0,1) is written as "(0,0,1)".
    ''' </summary>
    Private Function FormatSlotInsertVector(ByVal v As UnitVector) As String
        If v Is Nothing Then Return "None"
        Try
            Return "(" &
                   v.X.ToString("0.###", CultureInfo.InvariantCulture) & "," &
                   v.Y.ToString("0.###", CultureInfo.InvariantCulture) & "," &
                   v.Z.ToString("0.###", CultureInfo.InvariantCulture) & ")"
        Catch
            Return "ERR"
        End Try
    End Function


    ''' <summary>
    ''' Expects the first pick to be in the Target fields on entry and returns False if the request
    ''' or any of those three fields is Nothing. Its result is the result of the chosen branch
    ''' collector, so False means join mode should not continue.
    ''' </summary>
    Private Function CollectJoinModeInputs(ByVal req As RoboHoleOperationRequest) As Boolean
        If req Is Nothing Then Return False
        If req.TargetFace Is Nothing Then Return False
        If req.TargetOccurrence Is Nothing Then Return False
        If req.TargetDefinition Is Nothing Then Return False

        ' Start wejścia join: pierwszy pick zachowuje znaczenie SourceFace.
        req.JoinSourceFace = req.TargetFace
        ' The copy has to happen before any second pick, because the standard collector later
        ' overwrites the Target fields with the second face.
        req.JoinSourceOccurrence = req.TargetOccurrence
        req.JoinSourceDefinition = req.TargetDefinition

        ' Join nie używa WKRET depth reference.
        req.WkretDepthReferenceFace = Nothing
        req.WkretDepthReferenceOccurrence = Nothing
        req.WkretDepthReferenceDefinition = Nothing

        ' Pattern selection runs after the source is captured and before the kind is resolved; if
        ' it fails, entry stops before any further picks.
        If Not CollectPatternSelectionInputs(req) Then Return False

        ' The kind is written back to the request, so the later call to
        ' ResolveJoinEntryConnectionKind in the standard collector returns this same value through
        ' its first rule instead of resolving it again.
        Dim resolvedKind As RoboJoinConnectionKind = ResolveJoinEntryConnectionKind(req)
        req.ConnectionKind = resolvedKind

        JoinLog("JOIN ENTRY | connectionKind=" & resolvedKind.ToString() &
                " | sourceOcc=" & If(req.JoinSourceOccurrence IsNot Nothing, req.JoinSourceOccurrence.Name, "") &
                " | sourceSurfaceType=" & If(req.JoinSourceFace IsNot Nothing, req.JoinSourceFace.SurfaceType.ToString(), "NULL"))

        ' For the WKRET kind there is no second join face, only an optional depth-reference pick,
        ' and the standard collector is skipped.
        If IsWkretConnectionKind(resolvedKind) Then
            JoinLog("JOIN ENTRY | WKRET branch")
            Return CollectJoinModeInputsForWkret(req)
        End If

        ' Przelot and all other kinds go through the same standard collector; this branch only
        ' changes the log line, and the kind-specific prompts and through-stack picks are handled
        ' inside that collector.
        If IsPrzelotConnectionKind(resolvedKind) Then
            JoinLog("JOIN ENTRY | PRZELOT branch -> standard join input")
        Else
            JoinLog("JOIN ENTRY | STANDARD branch -> standard join input")
        End If

        Return CollectJoinModeInputsForStandardJoin(req)
    End Function


    ' ROBO_JOIN_SYNC_CONNECTION_KIND_WITH_FASTENER_BEGIN
    ' JOIN nie ma własnych wizualnego wyboru złącza. ConnectionKind odwzorowuje
    ' tylko istniejący wybór łącznika z Reczny/Auto i zapewnia precyzyjny Przelot.
    Private Function ResolveJoinEntryConnectionKind(ByVal req As RoboHoleOperationRequest) As RoboJoinConnectionKind
        If req Is Nothing Then Return RoboJoinConnectionKind.Unknown

        ' 1) Jeżeli krok 1 fastener / FORCE join już ustawił ConnectionKind, zachowaj precyzyjny wybór.
        If req.ConnectionKind <> RoboJoinConnectionKind.Unknown Then
            ' A kind that is already known wins. When it is Unknown, the fastener family from
            ' req.Wz decides, and an empty string is passed when Wz is Nothing.
            Return req.ConnectionKind
        End If

        ' 2) Normalny JOIN: wybór rodziny z UI Reczny/Auto musi rządzić Executorem.
        Return ResolveConnectionKind(If(req.Wz IsNot Nothing, req.Wz.FastenerFamily, ""))
    End Function
    ' ROBO_JOIN_SYNC_CONNECTION_KIND_WITH_FASTENER_END

    Private Sub ShowJoinModeStandardTargetPickHint(ByVal connectionKind As RoboJoinConnectionKind)
        ' Only Przelot kinds get this hint, which tells the user that the second pick is the outer
        ' parallel face of element B on the nut/exit side, not the hole entry side.
        If Not IsPrzelotConnectionKind(connectionKind) Then Return

        Dim msg As String =
            "W trybie " & RoboJoinConnectionMeta.Caption(connectionKind) & " drugi pick oznacza:" & vbCrLf & vbCrLf &
            "- zewnętrzną, drugą, równoległą płaszczyznę elementu B" & vbCrLf &
            "- stronę nakrętki / wyjścia połączenia" & vbCrLf &
            "- nie stronę wejścia otworu"

        ' Showing the dialog is wrapped so that a failure to display it cannot stop the pick flow.
        Try
            MsgBox(msg, MsgBoxStyle.Information, "JOIN MODE - " & RoboJoinConnectionMeta.Caption(connectionKind))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles the second pick for every kind except WKRET. For PrzelotFit the source occurrence
    ''' stays visible, because the second face may lie on the same occurrence (the fork case), and
    ''' that flag is also passed to PickJoinProjectionFace. For other kinds the source is hidden
    ''' during the pick and put back in Finally.
    ''' </summary>
    Private Function CollectJoinModeInputsForStandardJoin(ByVal req As RoboHoleOperationRequest) As Boolean
        ' These defaults let Finally show the source when its original visibility could not be
        ' read.
        Dim initialVisible As Boolean = True
        Dim hasInitialVisible As Boolean = False
        ' Gives the same kind that CollectJoinModeInputs stored on the request, because a
        ' non-Unknown ConnectionKind is returned unchanged.
        Dim connectionKindForToggle As RoboJoinConnectionKind = ResolveJoinEntryConnectionKind(req)
        Dim isPrzelotFitSameOccurrence As Boolean = (connectionKindForToggle = RoboJoinConnectionKind.PrzelotFit)
        Dim shouldToggleSourceOccurrence As Boolean = Not isPrzelotFitSameOccurrence

        Try
            ' Hides the source occurrence so the second pick is made with it out of view.
            If req.JoinSourceOccurrence IsNot Nothing AndAlso shouldToggleSourceOccurrence Then
                Try
                    initialVisible = req.JoinSourceOccurrence.Visible
                    hasInitialVisible = True
                Catch
                    initialVisible = True
                    hasInitialVisible = False
                End Try

                Try
                    req.JoinSourceOccurrence.Visible = False
                Catch
                End Try

                ' Each visibility change in this file is followed by this settle call before the
                ' next interaction.
                SettleAfterInteractiveTransition()
            End If

            JoinLog("JOIN ENTRY | second pick start | connectionKind=" & connectionKindForToggle.ToString())

            Dim secondPickMessage As String = "JOIN MODE: wskaż drugą płaszczyznę połączenia."
            Dim secondPickCommand As String = "JOIN MODE: wskaż drugą płaszczyznę połączenia"

            ' Przelot and PrzelotFit replace the generic prompt with a nut/exit-side prompt; for
            ' these two kinds the status text and the command text are the same string.
            If connectionKindForToggle = RoboJoinConnectionKind.Przelot Then
                secondPickMessage = "PRZELOT: wskaż płaszczyznę końcową połączenia (strona nakrętki / wyjścia)."
                secondPickCommand = secondPickMessage
            ElseIf connectionKindForToggle = RoboJoinConnectionKind.PrzelotFit Then
                secondPickMessage = "PRZELOT FIT: wskaż płaszczyznę końcową połączenia. Ten sam element = widełki."
                secondPickCommand = secondPickMessage
            End If

            Dim targetFace As FaceProxy =
                PickJoinProjectionFace(req.JoinSourceFace,
                                       isPrzelotFitSameOccurrence,
                                       secondPickMessage,
                                       secondPickCommand)

            ' Nothing means the user cancelled or the pick failed; the Finally block still
            ' restores the source.
            If targetFace Is Nothing Then
                JoinLog("JOIN ENTRY | second pick cancelled / failed")
                Return False
            End If

            ' The target must resolve to an occurrence whose definition is a part. Any other
            ' definition fails the TryCast below, and entry stops with a message.
            Dim targetOcc As ComponentOccurrence = targetFace.ContainingOccurrence
            If targetOcc Is Nothing Then
                MsgBox("JOIN MODE: nie udało się ustalić occurrence dla płaszczyzny docelowej.",
                       MsgBoxStyle.Exclamation)
                Return False
            End If

            Dim targetDef As PartComponentDefinition = TryCast(targetOcc.Definition, PartComponentDefinition)
            If targetDef Is Nothing Then
                MsgBox("JOIN MODE: płaszczyzna docelowa nie należy do PartComponentDefinition.",
                       MsgBoxStyle.Exclamation)
                Return False
            End If

            ' From here the Target fields hold the second pick, while the first pick is kept only
            ' in the JoinSource fields.
            req.TargetFace = targetFace
            req.TargetOccurrence = targetOcc
            req.TargetDefinition = targetDef
            req.JoinSession = Nothing

            ' For Przelot kinds this call can replace the Target fields again (fork mode) and
            ' fills JoinExtraThroughFaces; for other kinds it only resets those fields.
            If Not CollectJoinPrzelotThroughDebugInputs(req, connectionKindForToggle) Then
                Return False
            End If

            If IsPrzelotConnectionKind(connectionKindForToggle) Then
                JoinLog("JOIN ENTRY | PRZELOT target accepted as external SideB face | " &
                        "connectionKind=" & connectionKindForToggle.ToString() &
                        " | targetOcc=" & If(targetOcc IsNot Nothing, targetOcc.Name, "") &
                        " | targetSurfaceType=" & targetFace.SurfaceType.ToString())
            Else
                JoinLog("JOIN ENTRY | standard target accepted | " &
                        "connectionKind=" & connectionKindForToggle.ToString() &
                        " | targetOcc=" & If(targetOcc IsNot Nothing, targetOcc.Name, "") &
                        " | targetSurfaceType=" & targetFace.SurfaceType.ToString())
            End If

            ' A debug-only stop once the through-stack picks are collected, before any geometry.
            If IsJoinThroughDebugOnlyInputActive(req) Then
                ' Returning False here cancels entry even though every pick succeeded, so no
                ' geometry is built from the collected stack.
                JoinLog("JOIN ENTRY | KROK 1 debug-only | stop before geometry | " &
                        "multi=" & req.JoinAllowMultiThrough.ToString() &
                        " | kind=" & req.ConnectionKind.ToString() &
                        " | extraCount=" & If(req.JoinExtraThroughFaces Is Nothing, 0, req.JoinExtraThroughFaces.Count).ToString())
                Try
                    MsgBox("KROK 1 JOIN STACK: dodatkowe płaszczyzny / widełki zostały zebrane i zapisane do logu." & vbCrLf &
                       "Geometria dla tego wariantu nie jest jeszcze wykonywana.",
                       MsgBoxStyle.Information,
                       "ROBOHOLE - JOIN STACK DEBUG")
                Catch
                End Try
                Return False
            End If

            ' Success leaves the Target, JoinSource and through-stack fields filled on the request
            ' for the caller.
            Return True

        Finally
            ' W JoinMode pierwsza wskazana płaszczyzna zawsze działa na całym modelu SourceOcc,
            ' a nie pojedynczej ścianie. Dlatego SourceOcc nie może zostać niewidoczny po finalizacji,
            ' inaczej potem otwory są liczone/uspójniane tylko dla reszty elementów A.
            If req.JoinSourceOccurrence IsNot Nothing AndAlso shouldToggleSourceOccurrence Then
                Try
                    ' If the original state was read, it is restored as it was; if it could not be
                    ' read, the source is shown, in line with the reason given above.
                    req.JoinSourceOccurrence.Visible = If(hasInitialVisible, initialVisible, True)
                Catch
                End Try

                SettleAfterInteractiveTransition()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Records the visibility of an occurrence in a snapshot and then hides it, so
    ''' RestoreJoinOccurrencesHiddenForStackPicking can undo the change. If the list is Nothing,
    ''' nothing happens; callers outside multi-through mode rely on this to turn hiding off. An
    ''' occurrence that is already in the list is skipped, because hiding it again would record
    ''' False as its original state.
    ''' </summary>
    Private Sub HideJoinOccurrenceForStackPicking(ByVal occ As ComponentOccurrence,
                                                 ByVal hiddenOccurrences As List(Of RoboJoinHiddenOccurrenceSnapshot),
                                                 Optional ByVal reason As String = "")
        If occ Is Nothing Then Return
        If hiddenOccurrences Is Nothing Then Return

        For Each snap In hiddenOccurrences
            If snap Is Nothing Then Continue For
            If AreJoinOccurrencesSame(snap.Occurrence, occ) Then Return
        Next

        Dim newSnap As New RoboJoinHiddenOccurrenceSnapshot With {
            .Occurrence = occ,
            .Reason = If(reason, "")
        }

        ' If Visible cannot be read, the snapshot is marked as not captured, and the restore step
        ' then shows the occurrence.
        Try
            newSnap.OriginalVisible = occ.Visible
            newSnap.VisibilityCaptured = True
        Catch
            newSnap.OriginalVisible = True
            newSnap.VisibilityCaptured = False
        End Try

        Try
            occ.Visible = False
        Catch
        End Try

        ' The snapshot is added even when setting Visible threw, so the restore step still tries
        ' to put it back.
        hiddenOccurrences.Add(newSnap)
        JoinLog("JOIN ENTRY | stack pick hide occurrence | occ=" & JoinOccurrenceDebugName(occ) & " | reason=" & newSnap.Reason)
        SettleAfterInteractiveTransition()
    End Sub

    ''' <summary>
    ''' Walks the snapshots in reverse order of hiding and then clears the list, so a second call
    ''' does nothing. A null or empty list returns at once, without the settle step.
    ''' </summary>
    Private Sub RestoreJoinOccurrencesHiddenForStackPicking(ByVal hiddenOccurrences As List(Of RoboJoinHiddenOccurrenceSnapshot),
                                                           Optional ByVal reason As String = "")
        If hiddenOccurrences Is Nothing OrElse hiddenOccurrences.Count = 0 Then Return

        For i As Integer = hiddenOccurrences.Count - 1 To 0 Step -1
            Dim snap As RoboJoinHiddenOccurrenceSnapshot = hiddenOccurrences(i)
            If snap Is Nothing OrElse snap.Occurrence Is Nothing Then Continue For

            Try
                If snap.VisibilityCaptured Then
                    snap.Occurrence.Visible = snap.OriginalVisible
                Else
                    ' When the original visibility is unknown, the occurrence is shown rather than
                    ' left hidden.
                    snap.Occurrence.Visible = True
                End If
            Catch
            End Try
            JoinLog("JOIN ENTRY | stack pick restore occurrence | occ=" & JoinOccurrenceDebugName(snap.Occurrence) & " | reason=" & reason)
        Next

        hiddenOccurrences.Clear()
        SettleAfterInteractiveTransition()
    End Sub

    ''' <summary>
    ''' Resets the fork fields and empties the extra-face list on every call, so values from an
    ''' earlier pass cannot carry over. Non-Przelot kinds return True with an empty list. Przelot
    ''' kinds may take a mandatory fork pick and, in multi-through mode, any number of optional
    ''' extra picks.
    ''' </summary>
    Private Function CollectJoinPrzelotThroughDebugInputs(ByVal req As RoboHoleOperationRequest,
                                                         ByVal connectionKind As RoboJoinConnectionKind) As Boolean
        If req Is Nothing Then Return False

        req.JoinIsForkMode = False
        req.JoinForkNutSeatFace = Nothing
        req.JoinForkNutSeatOccurrence = Nothing
        req.JoinForkNutSeatDefinition = Nothing

        If req.JoinExtraThroughFaces Is Nothing Then
            req.JoinExtraThroughFaces = New List(Of RoboJoinThroughFaceInput)()
        Else
            req.JoinExtraThroughFaces.Clear()
        End If

        If Not IsPrzelotConnectionKind(connectionKind) Then Return True

        Dim hiddenStackOccurrences As List(Of RoboJoinHiddenOccurrenceSnapshot) = Nothing
        ' The snapshot list exists only in multi-through mode. Otherwise it stays Nothing, every
        ' hide call is skipped and the Finally restore returns at once.
        If req.JoinAllowMultiThrough Then hiddenStackOccurrences = New List(Of RoboJoinHiddenOccurrenceSnapshot)()

        Try
            ' Fork mode is detected when the kind is PrzelotFit and the second pick landed on the
            ' same occurrence as the first, compared with AreJoinOccurrencesSame.
            Dim isForkSameOccurrence As Boolean =
                (connectionKind = RoboJoinConnectionKind.PrzelotFit AndAlso
                 AreJoinOccurrencesSame(req.JoinSourceOccurrence, req.TargetOccurrence))

            If isForkSameOccurrence Then
                ' PRZELOT FIT + wejście i wyjście z tej samej Occurrence:
                ' etap 2 = tylko płaszczyzna nakrętki na ElementC.
                ' Etap 3 = trzecia płaszczyzna, czyli element łączony nr 1 A/B/C.
                req.JoinIsForkMode = True
                ' In fork mode the second pick is treated as the nut-seat face instead of the
                ' final target.
                req.JoinForkNutSeatFace = req.TargetFace
                req.JoinForkNutSeatOccurrence = req.TargetOccurrence
                req.JoinForkNutSeatDefinition = req.TargetDefinition

                JoinLog("JOIN ENTRY | PRZELOT FIT fork detected | " &
                        "sourceOcc=" & JoinOccurrenceDebugName(req.JoinSourceOccurrence) &
                        " | nutSeatOcc=" & JoinOccurrenceDebugName(req.JoinForkNutSeatOccurrence))

                ' KROK 3. W tym etapie Source/Nakrętka ElementC musi pozostać niewidoczny,
                ' żeby snapy z elementu łączonego nr 1 były widoczne.
                If req.JoinAllowMultiThrough Then
                    HideJoinOccurrenceForStackPicking(req.JoinSourceOccurrence,
                                                     hiddenStackOccurrences,
                                                     "PRZELOT FIT WIDEŁKI | source/nut-seat after second pick")
                End If

                ' This third pick is required in fork mode, even when multi-through is off;
                ' cancelling it cancels the whole entry.
                Dim firstLinkedFace As FaceProxy =
                    PickJoinProjectionFace(req.JoinSourceFace,
                                           False,
                                           "PRZELOT FIT WIDEŁKI: wskaż płaszczyznę elementu łączonego nr 1.",
                                           "PRZELOT FIT WIDEŁKI: wskaż płaszczyznę elementu łączonego nr 1")

                If firstLinkedFace Is Nothing Then
                    JoinLog("JOIN ENTRY | PRZELOT FIT fork | required third pick cancelled")
                    Return False
                End If

                ' Pick index 3 with the role FORK_TARGET_THROUGH marks this face as linked element
                ' 1.
                Dim firstLinkedInput As RoboJoinThroughFaceInput =
                    BuildJoinThroughFaceInput(firstLinkedFace,
                                              3,
                                              "FORK_TARGET_THROUGH")

                ' A missing Definition means the face did not resolve to a part occurrence.
                If firstLinkedInput Is Nothing OrElse firstLinkedInput.Definition Is Nothing Then
                    MsgBox("PRZELOT FIT WIDEŁKI: nie udało się ustalić elementu dla trzeciej płaszczyzny.",
                           MsgBoxStyle.Exclamation)
                    Return False
                End If

                ' The Target fields now point at linked element 1, and the nut seat is kept only
                ' in the fork fields.
                req.TargetFace = firstLinkedInput.Face
                req.TargetOccurrence = firstLinkedInput.Occurrence
                req.TargetDefinition = firstLinkedInput.Definition

                If req.JoinAllowMultiThrough Then
                    HideJoinOccurrenceForStackPicking(firstLinkedInput.Occurrence,
                                                     hiddenStackOccurrences,
                                                     "PRZELOT FIT WIDEŁKI | element łączony nr 1")
                    ' Extra picks start at index 4 here, so the prompts number them from linked
                    ' element 2.
                    If Not CollectJoinOptionalExtraThroughFaces(req, 4, hiddenStackOccurrences) Then Return False
                End If

                LogJoinThroughDebugDump(req, connectionKind)
                Return True
            End If

            ' PRZELOT / PRZELOT FIT bez widełek:
            ' drugi pick jest płaszczyzną końcową, trzeci jest pierwszą dodatkową płaszczyzną łączoną.
            If req.JoinAllowMultiThrough Then
                ' Od kroku 2 Secondary/nakrętka przestaje być elementem łączonym nr 1 i powinna zniknąć
                ' ze sceny wyboru płaszczyzn.
                HideJoinOccurrenceForStackPicking(req.TargetOccurrence,
                                                 hiddenStackOccurrences,
                                                 "PRZELOT/PRZELOT FIT | płaszczyzna końcowa after second pick")
                ' Only PrzelotFit also hides the start (source) occurrence; for plain Przelot the
                ' source stays visible during the extra picks.
                If connectionKind = RoboJoinConnectionKind.PrzelotFit Then
                    HideJoinOccurrenceForStackPicking(req.JoinSourceOccurrence,
                                                     hiddenStackOccurrences,
                                                     "PRZELOT FIT | płaszczyzna startowa after second pick")
                End If
                ' Starting at index 3 means the first optional extra pick is prompted as linked
                ' element 1.
                If Not CollectJoinOptionalExtraThroughFaces(req, 3, hiddenStackOccurrences) Then Return False
            End If

            ' The log dump runs only on the success paths; a cancelled pick returns before it.
            LogJoinThroughDebugDump(req, connectionKind)
            Return True

        Finally
            ' Runs on every exit, including cancels and failed resolutions, so no occurrence
            ' hidden for stack picking stays hidden.
            RestoreJoinOccurrencesHiddenForStackPicking(hiddenStackOccurrences, "CollectJoinPrzelotThroughDebugInputs finished")
        End Try
    End Function

    ''' <summary>
    ''' Asks for one more face on each pass until the user presses ESC; a cancelled pick ends the
    ''' loop with True, so zero extras is valid. The linked element number is pickIndex - 2: with
    ''' firstPickIndex 3 the prompts read 1, 2, 3 and so on, and with 4 they start at 2. A face that
    ''' does not resolve to a part returns False and leaves earlier accepted faces in the list.
    ''' </summary>
    Private Function CollectJoinOptionalExtraThroughFaces(ByVal req As RoboHoleOperationRequest,
                                                         ByVal firstPickIndex As Integer,
                                                         Optional ByVal hiddenStackOccurrences As List(Of RoboJoinHiddenOccurrenceSnapshot) = Nothing) As Boolean
        If req Is Nothing Then Return False
        ' Callers normally reset the list first, but a missing list is created here so that Add
        ' cannot fail.
        If req.JoinExtraThroughFaces Is Nothing Then req.JoinExtraThroughFaces = New List(Of RoboJoinThroughFaceInput)()

        Dim pickIndex As Integer = firstPickIndex

        Do
            Dim linkedElementIndex As Integer = pickIndex - 2

            Dim face As FaceProxy =
                PickJoinProjectionFace(req.JoinSourceFace,
                                       False,
                                       "JOIN MODE: wskaż płaszczyznę elementu łączonego nr " & linkedElementIndex.ToString() & " albo ESC, aby zakończyć.",
                                       "JOIN MODE: wskaż płaszczyznę elementu łączonego nr " & linkedElementIndex.ToString() & ". ESC = koniec")

            ' ESC, or a failed pick, ends the loop normally.
            If face Is Nothing Then
                JoinLog("JOIN ENTRY | extra through pick loop finished | nextPickIndex=" & pickIndex.ToString())
                Exit Do
            End If

            Dim input As RoboJoinThroughFaceInput =
            BuildJoinThroughFaceInput(face, pickIndex, "EXTRA_THROUGH")

            If input Is Nothing OrElse input.Definition Is Nothing Then
                MsgBox("JOIN MODE: nie udało się ustalić elementu dla dodatkowej płaszczyzny.",
                   MsgBoxStyle.Exclamation)
                Return False
            End If

            req.JoinExtraThroughFaces.Add(input)
            JoinLog("JOIN ENTRY | extra through face accepted | pickIndex=" & input.PickIndex.ToString() &
                    " | linkedElementIndex=" & linkedElementIndex.ToString() &
                    " | occ=" & JoinOccurrenceDebugName(input.Occurrence) &
                    " | surfaceType=" & If(input.Face IsNot Nothing, input.Face.SurfaceType.ToString(), "NULL"))
            ' The accepted occurrence is hidden so the next pick can reach elements behind it;
            ' when no snapshot list is given, this call does nothing.
            HideJoinOccurrenceForStackPicking(input.Occurrence,
                                             hiddenStackOccurrences,
                                             "JOIN extra through pickIndex=" & input.PickIndex.ToString())
            pickIndex += 1
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Resolves the occurrence and part definition for a face and swallows any errors while doing
    ''' so. Only a null face gives Nothing; otherwise an input is always returned, possibly with a
    ''' null Occurrence or Definition, which callers check through Definition. A null role is stored
    ''' as an empty string.
    ''' </summary>
    Private Function BuildJoinThroughFaceInput(ByVal face As FaceProxy,
                                               ByVal pickIndex As Integer,
                                               ByVal role As String) As RoboJoinThroughFaceInput
        If face Is Nothing Then Return Nothing

        Dim occ As ComponentOccurrence = Nothing
        Dim partDef As PartComponentDefinition = Nothing

        Try
            occ = face.ContainingOccurrence
        Catch
            occ = Nothing
        End Try

        If occ IsNot Nothing Then
            Try
                partDef = TryCast(occ.Definition, PartComponentDefinition)
            Catch
                partDef = Nothing
            End Try
        End If

        Return New RoboJoinThroughFaceInput With {
        .Face = face,
        .Occurrence = occ,
        .Definition = partDef,
        .PickIndex = pickIndex,
        .Role = If(role, "")
    }
    End Function

    ''' <summary>
    ''' Compares two occurrences in three steps: reference identity, then full paths (ignoring case)
    ''' when both are non-empty, then names (ignoring case). A null on either side gives False. If
    ''' both paths are non-empty but differ, the result is False and names are not compared.
    ''' </summary>
    Private Function AreJoinOccurrencesSame(ByVal a As ComponentOccurrence,
                                            ByVal b As ComponentOccurrence) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False

        Try
            If a Is b Then Return True
        Catch
        End Try

        Try
            ' Appending an empty string turns a null path into an empty string, which pushes the
            ' comparison on to the name step.
            Dim ap As String = (RoboLog.OccFullPath(a) & "").Trim()
            Dim bp As String = (RoboLog.OccFullPath(b) & "").Trim()
            If ap <> "" AndAlso bp <> "" Then
                Return String.Equals(ap, bp, StringComparison.OrdinalIgnoreCase)
            End If
        Catch
        End Try

        Try
            Return String.Equals((a.Name & ""), (b.Name & ""), StringComparison.OrdinalIgnoreCase)
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Prefers the full path, falls back to the occurrence name, and gives an empty string for null
    ''' or on error, so log lines are always built.
    ''' </summary>
    Private Function JoinOccurrenceDebugName(ByVal occ As ComponentOccurrence) As String
        If occ Is Nothing Then Return ""

        Try
            Dim p As String = (RoboLog.OccFullPath(occ) & "").Trim()
            If p <> "" Then Return p
        Catch
        End Try

        Try
            Return occ.Name & ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes one summary line and then one line per extra through face; kinds other than Przelot
    ''' produce no output.
    ''' </summary>
    Private Sub LogJoinThroughDebugDump(ByVal req As RoboHoleOperationRequest,
                                        ByVal connectionKind As RoboJoinConnectionKind)
        If req Is Nothing Then Return
        If Not IsPrzelotConnectionKind(connectionKind) Then Return

        Dim extraCount As Integer = 0
        If req.JoinExtraThroughFaces IsNot Nothing Then extraCount = req.JoinExtraThroughFaces.Count

        JoinLog("JOIN ENTRY | THROUGH STACK DEBUG | connectionKind=" & connectionKind.ToString() &
                " | multi=" & req.JoinAllowMultiThrough.ToString() &
                " | fork=" & req.JoinIsForkMode.ToString() &
                " | sourceOcc=" & JoinOccurrenceDebugName(req.JoinSourceOccurrence) &
                " | targetOcc=" & JoinOccurrenceDebugName(req.TargetOccurrence) &
                " | forkNutSeatOcc=" & JoinOccurrenceDebugName(req.JoinForkNutSeatOccurrence) &
                " | extraCount=" & extraCount.ToString())

        If req.JoinExtraThroughFaces Is Nothing Then Return

        For Each input As RoboJoinThroughFaceInput In req.JoinExtraThroughFaces
            If input Is Nothing Then Continue For
            JoinLog("JOIN ENTRY | THROUGH STACK EXTRA | pickIndex=" & input.PickIndex.ToString() &
                    " | role=" & input.Role &
                    " | occ=" & JoinOccurrenceDebugName(input.Occurrence) &
                    " | surfaceType=" & If(input.Face IsNot Nothing, input.Face.SurfaceType.ToString(), "NULL"))
        Next
    End Sub

    ''' <summary>
    ''' Checked by the standard collector after the target has been accepted; a True result would
    ''' turn a successful entry into a cancel.
    ''' </summary>
    Private Function IsJoinThroughDebugOnlyInputActive(ByVal req As RoboHoleOperationRequest) As Boolean
        ' Off: the collected through-stack picks go on to geometry.
        Return False
    End Function

    ''' <summary>
    ''' The depth reference is optional here. When the user skips it, the WKRET depth fields stay
    ''' Nothing, as CollectJoinModeInputs left them, and entry still succeeds.
    ''' </summary>
    Private Function CollectJoinModeInputsForWkret(ByVal req As RoboHoleOperationRequest) As Boolean
        Dim depthRefFace As FaceProxy = PickJoinWkretDepthReferenceFace(req.JoinSourceFace)

        ' Dla żądania użytkownika:
        ' WKRET jest traktowany jak aktualne połączenia, ale sama referencja głębokości
        ' nie przerywa wejścia w JoinMode.
        If depthRefFace Is Nothing Then
            JoinLog("JOIN ENTRY | WKRET | depth reference skipped (ESC / no second pick)")
            req.JoinSession = Nothing
            Return True
        End If

        ' Once a face is picked it must resolve to a part occurrence; otherwise entry fails,
        ' unlike the skipped case above.
        Dim depthRefOcc As ComponentOccurrence = depthRefFace.ContainingOccurrence
        If depthRefOcc Is Nothing Then
            MsgBox("WKRET: nie udało się ustalić occurrence dla referencji głębokości.",
                   MsgBoxStyle.Exclamation)
            Return False
        End If

        Dim depthRefDef As PartComponentDefinition = TryCast(depthRefOcc.Definition, PartComponentDefinition)
        If depthRefDef Is Nothing Then
            MsgBox("WKRET: referencja głębokości nie należy do PartComponentDefinition.",
                   MsgBoxStyle.Exclamation)
            Return False
        End If

        ' All three depth-reference fields are set together, and only after both checks have
        ' passed.
        req.WkretDepthReferenceFace = depthRefFace
        req.WkretDepthReferenceOccurrence = depthRefOcc
        req.WkretDepthReferenceDefinition = depthRefDef
        req.JoinSession = Nothing

        JoinLog("JOIN ENTRY | WKRET | depth reference captured | surfaceType=" &
                depthRefFace.SurfaceType.ToString() &
                " | occ=" & depthRefOcc.Name)

        Return True
    End Function


    ''' <summary>
    ''' Builds fastener requests from the planned target holes and the active join source session.
    ''' The ByRef output is set to Nothing first, so every False return leaves it Nothing. Only an
    ''' empty build result shows a message; the earlier failures are only logged.
    ''' </summary>
    Private Function ExecuteJoinModeFastenerPlanning(ByVal ctx As RoboHoleExecutionContext,
                                                     ByVal targetRequests As List(Of RoboJoinTargetHoleRequest),
                                                     ByRef fastenerRequests As List(Of RoboJoinFastenerRequest)) As Boolean
        fastenerRequests = Nothing

        If ctx Is Nothing Then
            JoinLog("ExecuteJoinModeFastenerPlanning | RETURN FALSE: ctx Is Nothing")
            Return False
        End If

        If targetRequests Is Nothing OrElse targetRequests.Count = 0 Then
            JoinLog("ExecuteJoinModeFastenerPlanning | RETURN FALSE: targetRequests empty")
            Return False
        End If

        ' The session cached on the context is used when it is present; otherwise it is resolved
        ' from the context, and both must give at least one hole.
        Dim sourceSession As List(Of SessionHole) = ctx.ActiveJoinSourceSession
        If sourceSession Is Nothing OrElse sourceSession.Count = 0 Then
            sourceSession = ResolveActiveJoinSourceSession(ctx)
        End If

        If sourceSession Is Nothing OrElse sourceSession.Count = 0 Then
            JoinLog("ExecuteJoinModeFastenerPlanning | RETURN FALSE: ActiveJoinSourceSession empty")
            Return False
        End If

        JoinLogSep("FASTENER PLANNING START")
        JoinLog("TargetRequests.Count = " & targetRequests.Count.ToString())
        JoinLog("ActiveJoinSourceSide = " & ctx.ActiveJoinSourceSide.ToString())
        JoinLog("ActiveJoinSourceSession.Count = " & sourceSession.Count.ToString())

        ' The requests are built and their summary is logged before the emptiness check, so a
        ' failed build still leaves a log trace.
        fastenerRequests = BuildJoinFastenerRequests(ctx, targetRequests, sourceSession)
        JoinLog(BuildJoinFastenerRequestSummary(fastenerRequests))

        If fastenerRequests Is Nothing OrElse fastenerRequests.Count = 0 Then
            MsgBox("JOIN MODE: nie udało się zbudować FastenerRequest.",
                   MsgBoxStyle.Exclamation,
                   "JOIN MODE")
            Return False
        End If

        JoinLog("ExecuteJoinModeFastenerPlanning | READY | count=" & fastenerRequests.Count.ToString())

        Return True
    End Function


    ''' <summary>
    ''' Maps the target hole intent to a fastener kind: a thread or clearance hole gives Screw, a
    ''' dowel hole gives Dowel, and any other intent or a null request gives Unknown.
    ''' </summary>
    Private Function ResolveJoinFastenerKind(ByVal targetReq As RoboJoinTargetHoleRequest) As RoboJoinFastenerKind
        If targetReq Is Nothing Then Return RoboJoinFastenerKind.Unknown

        Select Case targetReq.Intent
            Case RoboJoinTargetHoleIntent.ThreadOnTarget, RoboJoinTargetHoleIntent.ClearanceOnTarget
                Return RoboJoinFastenerKind.Screw

            Case RoboJoinTargetHoleIntent.DowelOnTarget
                Return RoboJoinFastenerKind.Dowel

            Case Else
                Return RoboJoinFastenerKind.Unknown
        End Select
    End Function


End Class
