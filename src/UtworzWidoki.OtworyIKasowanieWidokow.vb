' Works on Inventor drawing views of a part: it collects hole identifiers from a view's drawing
' curves, compares two such sets, and adds to the shared DoUsuniecia list the names of sheet views
' that show no hole and no visible cutout. It also turns plans from RoboAuxiliaryViewAuditHelper
' into auxiliary views. For each plan it finds a straight source curve in the parent view, creates
' the view, and records it in _rzutyPomocnicze, _widokiChronionePrzezAux and
' _rodziceRzutowPomocniczych. Other helpers wait for a view update by polling while pumping UI
' events, place view labels, and report auxiliary view sizes at true scale.
Imports Inventor
Imports System.Globalization
Imports System.Reflection
Imports RoboCutoutDetector

Partial Public Class UtworzWidoki

    ''' <summary>
    ''' Returns an empty set when the view does not reference a part. Mirrored derived parts take a
    ''' separate path that reads circle centres straight from the segment geometry; every other part
    ''' hands each curve to GeometriaHelper.SprawdzCzyOtwor. Because the result is a set, identical
    ''' ids collapse into one entry.
    ''' </summary>
    Public Function PobierzOtworyZRzutu(oView As Inventor.DrawingView) As HashSet(Of String)
        Dim listaOtworow As New HashSet(Of String)()
        Dim oPartDoc As PartDocument = TryCast(oView.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
        If oPartDoc Is Nothing Then Return listaOtworow

        Dim oPartDef = oPartDoc.ComponentDefinition
        ' If reading the derived components fails, the flag stays False and the normal path runs.
        Dim isDerivedMirror As Boolean = False
        Try
            If oPartDef.ReferenceComponents.DerivedPartComponents.Count > 0 Then
                ' Inventor collections are 1-based, so this reads the first derived component, and
                ' only that one decides the mirror path.
                Dim oDerivedComp As DerivedPartComponent = CType(oPartDef.ReferenceComponents.DerivedPartComponents.Item(1), DerivedPartComponent)
                Dim oDerivedDef As DerivedPartUniformScaleDef = TryCast(oDerivedComp.Definition, DerivedPartUniformScaleDef)
                If oDerivedDef IsNot Nothing Then
                    isDerivedMirror = oDerivedDef.Mirror
                End If
            End If
        Catch
        End Try

        If isDerivedMirror Then
            Try
                ' Missing.Value fills the optional argument, so all curves of the view are
                ' enumerated.
                For Each oCurve In oView.DrawingCurves(Missing.Value)
                    For Each oSegment In oCurve.Segments
                        Try
                            Dim oGeomAny As Object = oSegment.Geometry
                            If TypeOf oGeomAny Is Circle2d Then
                                Dim oCircle As Circle2d = CType(oGeomAny, Circle2d)
                                Dim oCenter As Inventor.Point2d = oCircle.Center
                                ' Rounds each coordinate to two decimals, takes its absolute value
                                ' and formats it with the current culture. For example, centre
                                ' (-3.456, 1.2) gives "OTWOR_3.46_1.2", so circles at x and -x
                                ' produce the same id.
                                Dim holeId As String = String.Format("OTWOR_{0}_{1}", Math.Abs(Math.Round(oCenter.X, 2)), Math.Abs(Math.Round(oCenter.Y, 2)))
                                listaOtworow.Add(holeId)
                            End If
                        Catch
                        End Try
                    Next
                Next
            Catch
            End Try
            Return listaOtworow
        End If

        ' Unlike the mirror branch, this loop has no Try, so an exception from SprawdzCzyOtwor
        ' reaches the caller.
        For Each oCurve As DrawingCurve In oView.DrawingCurves(Missing.Value)
            Dim listaId = GeometriaHelper.SprawdzCzyOtwor(oCurve)
            For Each e In listaId
                ' Null and empty ids from the helper are dropped.
                If Not String.IsNullOrEmpty(e) Then listaOtworow.Add(e)
            Next
        Next
        Return listaOtworow
    End Function

    ''' <summary>
    ''' Return codes: 1 means the first set is null, empty, or a strict subset of the second; 2 is
    ''' the mirror case; 3 means the sets are equal; 0 means each set has an element the other
    ''' lacks. Two empty sets give 1 because the first check wins.
    ''' </summary>
    Public Function PorownajOtwory(listaWidok1 As HashSet(Of String), listaWidok2 As HashSet(Of String)) As Integer
        ' Sprawdzenie, czy przynajmniej jeden widok jest pusty (zerowy)
        If (listaWidok1 Is Nothing OrElse listaWidok1.Count = 0) Then
            Return 1
        ElseIf (listaWidok2 Is Nothing OrElse listaWidok2.Count = 0) Then
            Return 2
        End If

        ' Zmienne robocze, które będą modyfikowane
        Dim listaWidok1Kopiowanie As New HashSet(Of String)(listaWidok1)
        Dim listaWidok2Kopiowanie As New HashSet(Of String)(listaWidok2)

        ' Usuwanie wspólnych elementów bez modyfikacji oryginalnych list
        For Each item In listaWidok1
            ' Iterates the original first set and removes from the copies, so no set is changed
            ' while it is being enumerated.
            If listaWidok2Kopiowanie.Contains(item) Then
                listaWidok2Kopiowanie.Remove(item)
                listaWidok1Kopiowanie.Remove(item)
            End If
        Next

        ' Ocena wyniku
        If listaWidok1Kopiowanie.Count = 0 AndAlso listaWidok2Kopiowanie.Count = 0 Then
            ' Example: {A,B} against {B,A} leaves both copies empty, giving 3. {A,B} against
            ' {A,B,C} leaves {} and {C}, giving 1.
            Return 3
        ElseIf listaWidok1Kopiowanie.Count = 0 AndAlso listaWidok2Kopiowanie.Count > 0 Then
            Return 1
        ElseIf listaWidok2Kopiowanie.Count = 0 AndAlso listaWidok1Kopiowanie.Count > 0 Then
            Return 2
        End If

        ' Reached only when both remainders are non-empty. For example, {A,C} against {A,B} leaves
        ' {C} and {B}.
        Return 0
    End Function


    ''' <summary>
    ''' Deletes nothing itself; it only appends names to DoUsuniecia. "WIDOK1" and names in
    ''' widokiChronione are never judged. A view is kept when its intent list contains a hole or
    ''' when it has visible cutout keys. When zablokujUsuniecie is set, the "WIDOK PRAWY"/"WIDOK
    ''' LEWY" pair is handled together so that they are never both marked for lack of features.
    ''' </summary>
    Public Sub KasujNiepotrzebneWidoki(ByRef ListaWidokow As List(Of String), oSheet As Sheet, zablokujUsuniecie As Boolean, widokDoZachowania As DrawingView, widokiChronione As List(Of String))
        Dim oSheetViews As DrawingViews = oSheet.DrawingViews
        Dim lewyOtwory As Boolean = False
        Dim prawyOtwory As Boolean = False
        Dim lewyPominiety As Boolean = False
        Dim prawyPominiety As Boolean = False
        ' Checks the name list, not the sheet, so the final pair rule applies only when both names
        ' were passed in.
        Dim hasLeftRightPair As Boolean = ListaWidokow.Contains("WIDOK PRAWY") AndAlso ListaWidokow.Contains("WIDOK LEWY")
        ' When no view is given, the literal "NULL" is compared later; it matches neither side
        ' name, so neither side is exempt.
        Dim keepName As String = If(widokDoZachowania IsNot Nothing, widokDoZachowania.Name, "NULL")

        For Each nazwaWidoku In ListaWidokow.ToList()
            If nazwaWidoku = "WIDOK1" Then
                Continue For
            End If

            If widokiChronione.Contains(nazwaWidoku) Then
                Continue For
            End If

            ' Every sheet view with the matching name is evaluated, so duplicate names are each
            ' judged separately.
            For Each oView As DrawingView In oSheetViews
                If oView.Name <> nazwaWidoku Then Continue For

                Dim listaKrawedziWidok As New List(Of GeometryIntent)()
                ' The intent list is filled by the helper and then used only for the hole test and
                ' the count in the log.
                GeometriaHelper.CreateIntentList(oSheet, oView, listaKrawedziWidok, SectionSketches)

                Dim hasHole As Boolean = GeometriaHelper.CzyZawieraOtwor(listaKrawedziWidok)
                Dim cutoutKeys = PobierzCutoutyWidoczneWWidoku(oView)
                Dim hasFeature As Boolean = cutoutKeys.Count > 0
                Dim keep As Boolean = hasHole OrElse hasFeature

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("FEATURE CHECK | " & oView.Name & " | intents=" & listaKrawedziWidok.Count.ToString() & " | hole=" & hasHole.ToString() & " | cutout=" & hasFeature.ToString() & " | cutoutKeys=" & String.Join(",", cutoutKeys))
                End If

                ' These flags hold the latest result for each side and are read by the partner
                ' check below and after the loop.
                If oView.Name = "WIDOK PRAWY" Then prawyOtwory = keep
                If oView.Name = "WIDOK LEWY" Then lewyOtwory = keep

                If Not keep Then
                    If zablokujUsuniecie Then
                        ' Uses the opposite side's flag as set so far in the loop. A side spared
                        ' here is marked after the loop if its partner turns out to have features.
                        If oView.Name = "WIDOK PRAWY" AndAlso Not lewyOtwory Then
                            prawyPominiety = True
                            Continue For
                        End If
                        If oView.Name = "WIDOK LEWY" AndAlso Not prawyOtwory Then
                            lewyPominiety = True
                            Continue For
                        End If
                    End If

                    ' A failure to add the name is ignored, and the loop goes on with the next
                    ' view.
                    Try
                        DoUsuniecia.Add(nazwaWidoku)
                        If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("MARK DELETE NO FEATURE | " & nazwaWidoku)
                    Catch
                    End Try
                End If
            Next
        Next

        ' Settles the order dependency. For example, if the right view is judged first with no
        ' features while the left flag is still False, it is spared. If the left view later shows
        ' holes, the right view is added here.
        If zablokujUsuniecie Then
            Try
                If prawyPominiety AndAlso lewyOtwory Then DoUsuniecia.Add("WIDOK PRAWY")
                If lewyPominiety AndAlso prawyOtwory Then DoUsuniecia.Add("WIDOK LEWY")
            Catch
            End Try
        End If

        ' Neither side had features, so both may have been spared. The first side found in sheet
        ' order that is not widokDoZachowania is marked, and Exit For leaves the other one
        ' standing. For example, with keepName "WIDOK LEWY", the left view is passed over and the
        ' right view is marked.
        If zablokujUsuniecie AndAlso Not prawyOtwory AndAlso Not lewyOtwory Then
            If hasLeftRightPair Then
                For Each oView As DrawingView In oSheetViews
                    If widokiChronione.Contains(oView.Name) Then Continue For

                    If oView.Name = "WIDOK PRAWY" AndAlso keepName <> "WIDOK PRAWY" Then
                        Try
                            DoUsuniecia.Add("WIDOK PRAWY")
                        Catch
                        End Try
                        Exit For
                    End If
                    If oView.Name = "WIDOK LEWY" AndAlso keepName <> "WIDOK LEWY" Then
                        Try
                            DoUsuniecia.Add("WIDOK LEWY")
                        Catch
                        End Try
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Linear search; returns the first view whose name matches exactly, or Nothing when none does.
    ''' </summary>
    Private Function ZnajdzWidokPoNazwie(oSheet As Inventor.Sheet, nazwaWidoku As String) As Inventor.DrawingView
        For Each widok As Inventor.DrawingView In oSheet.DrawingViews
            If widok.Name = nazwaWidoku Then
                Return widok
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Places the label centred on x and top-aligned at offset/skala above the view's top edge. For
    ''' example, offset 0.5 with skala 2 puts it 0.25 above Top. With usunSkale, everything from the
    ''' first "(" in the label text is cut off, and the rest is trimmed.
    ''' </summary>
    Public Sub PrzesunLabelNadWidokiem(ByVal view As Inventor.DrawingView, ByVal tg As Inventor.TransientGeometry, ByVal x As Double, ByVal offset As Double, Optional ByVal skala As Double = 1.0, Optional usunSkale As Boolean = False)
        Dim offsetInModel As Double = offset / skala
        Dim newY As Double = view.Top + offsetInModel
        Dim pointNext As Inventor.Point2d = tg.CreatePoint2d(x, newY)
        If usunSkale AndAlso view.Label.FormattedText.Contains("(") Then
            Dim splitFormattedText As String = view.Label.FormattedText.Split("("c)(0).Trim()
            view.Label.FormattedText = splitFormattedText
        End If
        view.Label.HorizontalJustification = Inventor.HorizontalTextAlignmentEnum.kAlignTextCenter
        view.Label.VerticalJustification = Inventor.VerticalTextAlignmentEnum.kAlignTextUpper
        view.Label.Position = pointNext
    End Sub

    ''' <summary>
    ''' Polls IsUpdateComplete late-bound through CallByName, so any object exposing that property
    ''' can be passed. A failed property read is rethrown, wrapped with the description. When
    ''' timeoutSeconds of wall-clock time has passed, a TimeoutException is thrown; between polls it
    ''' pumps Inventor and WinForms events and sleeps 25 ms.
    ''' </summary>
    Private Sub CzekajNaAktualizacjeWidoku(view As Object, opis As String, Optional timeoutSeconds As Double = 120)
        If view Is Nothing Then
            Throw New ArgumentNullException("view", "Brak widoku do aktualizacji: " & opis)
        End If

        Dim waitStarted As DateTime = DateTime.Now

        Do
            Dim isComplete As Boolean = False

            Try
                isComplete = CBool(CallByName(view, "IsUpdateComplete", CallType.Get))
            Catch ex As Exception
                Throw New Exception("Nie udało się sprawdzić aktualizacji widoku: " & opis & vbCrLf & ex.Message, ex)
            End Try

            If isComplete Then
                Exit Do
            End If

            If (DateTime.Now - waitStarted).TotalSeconds >= timeoutSeconds Then
                Throw New TimeoutException("Przekroczono czas oczekiwania na aktualizację widoku: " & opis)
            End If

            ' Status bar and DoEvents failures are swallowed, so only a failed property read or
            ' the timeout can end the wait early.
            Try
                _inventor.StatusBarText = "Aktualizacja widoku: " & opis
            Catch
            End Try

            Try
                _inventor.UserInterfaceManager.DoEvents()
            Catch
            End Try

            Try
                System.Windows.Forms.Application.DoEvents()
            Catch
            End Try

            System.Threading.Thread.Sleep(25)
        Loop
    End Sub

    ''' <summary>
    ''' A null view gives an empty info object. A curve whose hole check throws is skipped, and a
    ''' failure while enumerating the curves returns the instances gathered so far.
    ''' </summary>
    Private Function PobierzJakoscOtworowZRzutu(ByVal oView As Inventor.DrawingView) As WidokJakoscOtworow
        Dim info As New WidokJakoscOtworow()
        If oView Is Nothing Then Return info

        Try
            For Each oCurve As Inventor.DrawingCurve In oView.DrawingCurves(Missing.Value)
                Dim listaId As HashSet(Of String) = Nothing
                Try
                    listaId = GeometriaHelper.SprawdzCzyOtwor(oCurve)
                Catch
                    listaId = Nothing
                End Try

                If listaId Is Nothing OrElse listaId.Count = 0 Then Continue For

                For Each kodId In listaId
                    If String.IsNullOrWhiteSpace(kodId) Then Continue For

                    ' Klucz instancji otworu: typ otworu + geometria punktu referencyjnego.
                    ' Dzięki temu 4 otwory WALEC_d8 nie zamykają się w jeden wpis "WALEC_d8",
                    ' a porównanie rzutów działa na liczbie istniejących instancji.
                    Dim instanceKey As String = PobierzKluczInstancjiOtworu(oCurve, kodId)
                    info.InstancjeOtworow.Add(instanceKey)
                Next
            Next
        Catch
        End Try

        Return info
    End Function

    ''' <summary>
    ''' Builds the key from the hole id plus the reference point scaled by 1000 and rounded by CLng,
    ''' which rounds half to even. For example, (1.23456, -0.5) gives "WALEC_d8|X1235|Y-500".
    ''' </summary>
    Private Function PobierzKluczInstancjiOtworu(ByVal oCurve As Inventor.DrawingCurve, ByVal holeId As String) As String
        Dim centerPoint As Inventor.Point2d = PobierzPunktReferencyjnyKrzywej(oCurve)
        If centerPoint Is Nothing Then
            ' With no reference point the bare id is returned, so equal ids at different places
            ' merge into one instance.
            Return holeId
        End If

        Dim posX As Long = CLng(centerPoint.X * 1000.0)
        Dim posY As Long = CLng(centerPoint.Y * 1000.0)

        Return holeId & "|X" & posX.ToString() & "|Y" & posY.ToString()
    End Function

    ''' <summary>
    ''' Tries CenterPoint first, then MidPoint, both late-bound. A missing property or a value that
    ''' is not a Point2d falls through to the next try, and Nothing is returned when neither yields
    ''' a point.
    ''' </summary>
    Private Function PobierzPunktReferencyjnyKrzywej(ByVal oCurve As Object) As Inventor.Point2d
        If oCurve Is Nothing Then Return Nothing

        Try
            Dim oCenter As Object = CallByName(oCurve, "CenterPoint", CallType.Get)
            Dim center2D As Inventor.Point2d = TryCast(oCenter, Inventor.Point2d)
            If center2D IsNot Nothing Then Return center2D
        Catch
        End Try

        Try
            Dim oMid As Object = CallByName(oCurve, "MidPoint", CallType.Get)
            Dim mid2D As Inventor.Point2d = TryCast(oMid, Inventor.Point2d)
            If mid2D IsNot Nothing Then Return mid2D
        Catch
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Returns, for each view in _rzutyPomocnicze, its name, its cell from
    ''' _komorkiRzutowPomocniczych (or "" when there is none) and its width and height divided by
    ''' the view scale. For example, width 10 at scale 0.5 gives 20.
    ''' </summary>
    Public Function PobierzGabarytyRzutowPomocniczychBezSkali() As List(Of System.Tuple(Of String, String, Double, Double))

        Dim wynik As New List(Of System.Tuple(Of String, String, Double, Double))

        Try
            For Each view As Inventor.DrawingView In _rzutyPomocnicze
                Try
                    If view Is Nothing Then Continue For

                    Dim komuraNaRysunku As String = ""

                    If _komorkiRzutowPomocniczych.ContainsKey(view.Name) Then
                        komuraNaRysunku = _komorkiRzutowPomocniczych(view.Name)
                    End If

                    Dim skalaWidoku As Double = 1.0
                    Try
                        skalaWidoku = view.Scale
                    Catch
                        skalaWidoku = 1.0
                    End Try

                    ' A scale that cannot be read, or is zero or negative, counts as 1 so the
                    ' division stays meaningful.
                    If skalaWidoku <= 0 Then skalaWidoku = 1.0

                    Dim szerokoscPrawdziwa As Double = view.Width / skalaWidoku
                    Dim wysokoscPrawdziwa As Double = view.Height / skalaWidoku

                    ' Views with no positive size are left out of the result, and any error on a
                    ' single view skips only that view.
                    If szerokoscPrawdziwa <= 0 OrElse wysokoscPrawdziwa <= 0 Then
                        Continue For
                    End If

                    wynik.Add(New System.Tuple(Of String, String, Double, Double)(view.Name,
                                                                                   komuraNaRysunku,
                                                                                   szerokoscPrawdziwa,
                                                                                   wysokoscPrawdziwa))
                Catch
                End Try
            Next
        Catch
        End Try

        Return wynik
    End Function

    ''' <summary>
    ''' Returns the field's dictionary itself, so changes made by callers are seen by this class.
    ''' </summary>
    Public ReadOnly Property KomorkiPrzeniesionychPrzekrojow As Dictionary(Of String, String)
        Get
            Return _komorkiPrzeniesionychPrzekrojow
        End Get
    End Property
    Public ReadOnly Property KomorkiRzutowPomocniczych As Dictionary(Of String, String)
        Get
            Return _komorkiRzutowPomocniczych
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of auxiliary views created. Plans are skipped when they are already
    ''' covered, when their parent cannot host an auxiliary view, when the parent name is blank, or
    ''' when no view with that name is on _oSheet. Any exception ends the loop early, and the count
    ''' reached so far is still returned.
    ''' </summary>
    Public Function PrzygotujRzutyPomocniczePrzedKasowaniem(ByVal drawDoc As Inventor.DrawingDocument, ByVal partDoc As Inventor.PartDocument, ByVal tg As Inventor.TransientGeometry, Optional ByVal angleToleranceDeg As Double = 7.0, Optional ByVal minHoleCount As Integer = 1) As Integer
        If drawDoc Is Nothing OrElse partDoc Is Nothing OrElse tg Is Nothing Then Return 0

        Dim createdCount As Integer = 0

        Try
            Dim auxPlans As List(Of RoboAuxiliaryViewAuditHelper.AuxViewPlan) =
                RoboAuxiliaryViewAuditHelper.PobierzPlanRzutowPomocniczych(
                    _inventor,
                    drawDoc,
                    partDoc,
                    Nothing,
                    "WIDOK1",
                    angleToleranceDeg,
                    12.0,
                    minHoleCount,
                    True,
                    Me.DetectedCutouts)

            For Each plan In auxPlans
                If plan Is Nothing Then Continue For
                If plan.IsAlreadyCovered Then Continue For
                If Not plan.ParentViewCanCreateAux Then Continue For
                If String.IsNullOrWhiteSpace(plan.ParentViewName) Then Continue For

                Dim parentView As Inventor.DrawingView = ZnajdzWidokPoNazwie(_oSheet, plan.ParentViewName)
                If parentView Is Nothing Then Continue For

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("AUX PREP TRY | parent=" & plan.ParentViewName & " | viewType=" & TypeName(parentView))
                End If

                ' 1) Najpierw standardowa ścieżka: SourceFace -> DrawingCurve rodzica.
                Dim sourceCurve As Inventor.DrawingCurve = Nothing
                If plan.SourceFace IsNot Nothing Then
                    sourceCurve = ZnajdzNajlepszaDrawingCurveDlaSciany(parentView, plan.SourceFace)
                End If

                If sourceCurve Is Nothing Then
                    If plan.SourceEdge IsNot Nothing Then
                        sourceCurve = ZnajdzDrawingCurveDlaKrawedziModelu(parentView, plan.SourceEdge)
                    End If
                End If

                If sourceCurve Is Nothing AndAlso TypeOf parentView Is Inventor.SectionDrawingView Then
                    sourceCurve = ZnajdzDrawingCurve2DWidokuDlaAux(parentView, plan.RequiredNormal, plan.FaceCenter, tg)
                End If

                If sourceCurve Is Nothing Then
                    If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("AUX PREP SKIP | brak krzywej dla SourceFace/SourceEdge | parent=" & plan.ParentViewName)
                    End If
                    Continue For
                End If

                ' The name index follows the created count, so skipped plans use up no numbers.
                Dim auxName As String = PobierzWolnaNazweAux(createdCount + 1)
                ' Uses OuterNormal when it is set and RequiredNormal otherwise.
                Dim outerNormal As Inventor.UnitVector = If(plan.OuterNormal, plan.RequiredNormal)
                Dim aux As Inventor.DrawingView = UtworzAuxPoStronieZewnetrznej(parentView, sourceCurve, outerNormal, plan.FaceCenter, auxName, angleToleranceDeg, tg)

                If aux Is Nothing Then
                    If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("AUX PREP SKIP | nie udalo sie dobrac strony zewnetrznej | parent=" & parentView.Name)
                    End If
                    Continue For
                End If

                PrzerwijWyrownanieWidoku(aux)

                ' Registration happens only after a successful creation. The parent name goes into
                ' the protected list, and the aux-to-parent map is keyed by aux name, so a
                ' repeated name overwrites its entry.
                _rzutyPomocnicze.Add(aux)
                _widokiChronionePrzezAux.Add(parentView.Name)
                _rodziceRzutowPomocniczych(aux.Name) = parentView.Name
                createdCount += 1

                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("AUX PREP OK | view=" & aux.Name & " | parent=" & parentView.Name & " | parent chroniony")
                End If
            Next

        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX PREP FAIL | " & ex.Message)
            End If
        End Try

        Return createdCount
    End Function

    ''' <summary>
    ''' Updates the sheet's parent when it is a drawing document, then pumps Inventor UI events five
    ''' times. A failure is logged only when view-delete logging is on, and is otherwise ignored.
    ''' </summary>
    Private Sub OdswiezRysunekPrzedKorektaAuxMarkerow()
        Try
            Dim drawDoc As Inventor.DrawingDocument = TryCast(_oSheet.Parent, Inventor.DrawingDocument)
            If drawDoc IsNot Nothing Then drawDoc.Update()

            For i As Integer = 1 To 5
                Try
                    _inventor.UserInterfaceManager.DoEvents()
                Catch
                End Try
            Next
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX MARK UPDATE BEFORE MOVE FAIL | " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the longest straight projected curve among the edges of the face's outer loops. Only
    ''' when none qualifies are all edges of the face tried. The start value -1 lets even a
    ''' zero-length curve be chosen.
    ''' </summary>
    Private Function ZnajdzNajlepszaDrawingCurveDlaSciany(ByVal parentView As Inventor.DrawingView, ByVal sourceFace As Inventor.Face) As Inventor.DrawingCurve
        If parentView Is Nothing OrElse sourceFace Is Nothing Then Return Nothing

        Dim bestCurve As Inventor.DrawingCurve = Nothing
        Dim bestLen As Double = -1.0

        Try
            For Each loop0 As Inventor.EdgeLoop In sourceFace.EdgeLoops
                Dim isOuter As Boolean = False
                Try
                    isOuter = loop0.IsOuterEdgeLoop
                Catch
                End Try
                If Not isOuter Then Continue For

                For Each sourceEdge As Inventor.Edge In loop0.Edges
                    SprawdzKrawedzJakoOrientacje(parentView, sourceEdge, bestCurve, bestLen)
                Next
            Next

            If bestCurve Is Nothing Then
                For Each sourceEdge As Inventor.Edge In sourceFace.Edges
                    SprawdzKrawedzJakoOrientacje(parentView, sourceEdge, bestCurve, bestLen)
                Next
            End If

            If bestCurve IsNot Nothing Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX EDGE FROM SOURCE FACE | parent=" & parentView.Name & " | len=" & Math.Round(bestLen, 3).ToString(CultureInfo.InvariantCulture))
            End If
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX EDGE FROM SOURCE FACE FAIL | " & ex.Message)
        End Try

        Return bestCurve
    End Function

    ''' <summary>
    ''' Updates bestCurve and bestLen by reference, so a curve wins only if it is strictly longer
    ''' than the best so far. Only model edges that are line segments are considered, and errors
    ''' skip the edge.
    ''' </summary>
    Private Sub SprawdzKrawedzJakoOrientacje(ByVal parentView As Inventor.DrawingView, ByVal edge As Inventor.Edge, ByRef bestCurve As Inventor.DrawingCurve, ByRef bestLen As Double)
        Try
            If edge Is Nothing Then Exit Sub
            If edge.GeometryType <> Inventor.CurveTypeEnum.kLineSegmentCurve Then Exit Sub

            Dim c As Inventor.DrawingCurve = ZnajdzDrawingCurveDlaKrawedziModelu(parentView, edge)
            If c Is Nothing Then Exit Sub

            Dim l As Double = DlugoscKrzywej2D(c)
            If l > bestLen Then
                bestLen = l
                bestCurve = c
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' One model edge can project to several drawing curves. The longest one whose projected type
    ''' is a 2D line segment is chosen, with length taken from DlugoscKrzywej2D. Any error gives
    ''' Nothing.
    ''' </summary>
    Private Function ZnajdzDrawingCurveDlaKrawedziModelu(ByVal parentView As Inventor.DrawingView, ByVal modelEdge As Inventor.Edge) As Inventor.DrawingCurve
        If parentView Is Nothing OrElse modelEdge Is Nothing Then Return Nothing

        Try
            Dim curves As Inventor.DrawingCurvesEnumerator = parentView.DrawingCurves(modelEdge)
            If curves Is Nothing OrElse curves.Count = 0 Then Return Nothing

            Dim best As Inventor.DrawingCurve = Nothing
            Dim bestLen As Double = -1.0
            For Each dc As Inventor.DrawingCurve In curves
                Try
                    If dc.ProjectedCurveType <> Inventor.Curve2dTypeEnum.kLineSegmentCurve2d Then Continue For
                    Dim l As Double = DlugoscKrzywej2D(dc)
                    If l > bestLen Then
                        bestLen = l
                        best = dc
                    End If
                Catch
                End Try
            Next

            If best IsNot Nothing Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX EDGE FROM PLAN | parent=" & parentView.Name & " | len=" & Math.Round(bestLen, 3).ToString(CultureInfo.InvariantCulture))
            End If
            Return best
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX EDGE FROM PLAN FAIL | " & ex.Message)
            Return Nothing
        End Try
    End Function


End Class
