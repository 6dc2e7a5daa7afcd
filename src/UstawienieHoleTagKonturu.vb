' Repositions hole-table tags on an Inventor drawing view so that the tags and their leaders stop
' overlapping the view's geometry and the annotations around it. The constructor builds one list
' of axis-aligned obstacle boxes in sheet coordinates. The sources are the view's curves and, from
' the same sheet, dimensions, notes, view labels, sketch text boxes, centerlines, centermarks and
' section-line ends. Execute then runs four steps in a fixed order: collect tag and leader boxes,
' optionally draw debug sketches, search for a free spot for each tag, and write the chosen
' positions back. Tags are handled in sorted order, and earlier tags' boxes (shifted when moved)
' act as obstacles for later ones, so the result depends on that order. No tag is moved until the
' last step; the search works on its own box copies.
Imports Inventor
Public Class UstawienieHoleTagKonturu
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _view As Inventor.DrawingView
    Private ReadOnly _tabela As Inventor.HoleTable
    ''' <summary>
    ''' Built once in the constructor and never updated when tags move; each tag's obstacle list
    ''' starts as a copy of it, with tag and leader boxes added.
    ''' </summary>
    Private ReadOnly _allObstacles As List(Of Box2d)
    ''' <summary>
    ''' Must not be Nothing when the constructor runs, because obstacle collection reads its
    ''' CentermarksKonturu and MenadzerWidokow.SectionSketches.
    ''' </summary>
    Private ReadOnly _analiza As AnalizaTabeliIRzutow
    ''' <summary>
    ''' When True, Execute adds extra sketches to the drawing: green tag boxes, blue leader boxes,
    ''' red obstacle boxes, and an orange sketch of every candidate box the search tries.
    ''' </summary>
    Public Property Wizualizacja As Boolean = True

    Public Sub New(inventorApp As Inventor.Application, view As Inventor.DrawingView, tabela As Inventor.HoleTable, analiza As AnalizaTabeliIRzutow)
        _inventor = inventorApp
        _view = view
        _tabela = tabela
        _analiza = analiza
        ' Runs here, so the obstacle set reflects the sheet at construction time. _inventor and
        ' _analiza must already be assigned, because the collection uses both.
        _allObstacles = ZbierzWszystkiePrzeszkody(_view)
    End Sub

    ''' <summary>
    ''' The order matters. ResolveTagCollisions only stores targets in NowaPozycja and
    ''' ApplyNewPositions commits them. The debug drawing comes first, so it shows the unmoved
    ''' boxes.
    ''' </summary>
    Public Sub Execute()
        Dim tagsData As List(Of HoleTagData) = PrepareHoleTagData()
        DrawInitialObstacles(tagsData)
        ResolveTagCollisions(tagsData)
        ApplyNewPositions(tagsData)
    End Sub

    ''' <summary>
    ''' Creates one HoleTagData for each table row that has a tag, caching the tag's current range
    ''' box and a bounding box of its leader. Rows without a tag are skipped.
    ''' </summary>
    Private Function PrepareHoleTagData() As List(Of HoleTagData)
        Dim tagsData As New List(Of HoleTagData)()
        For Each row As Inventor.HoleTableRow In _tabela.HoleTableRows
            If row.HoleTag IsNot Nothing Then
                Dim data As New HoleTagData()
                data.Tag = row.HoleTag
                data.TagBox = row.HoleTag.RangeBox
                data.LeaderBox = If(row.HoleTag.Leader IsNot Nothing, StworzRangeBoxDlaLidera(row.HoleTag.Leader), Nothing)
                tagsData.Add(data)
            End If
        Next
        ' When both texts parse as integers they compare numerically, so "2" comes before "10";
        ' any other pair compares as text. This order decides which tags are placed first and so
        ' which tags become obstacles for later ones.
        tagsData.Sort(Function(a, b)
                          Dim a0, b0 As Integer
                          If Integer.TryParse(a.Tag.Text, a0) AndAlso Integer.TryParse(b.Tag.Text, b0) Then
                              Return a0.CompareTo(b0)
                          Else
                              Return a.Tag.Text.CompareTo(b.Tag.Text)
                          End If
                      End Function)
        Return tagsData
    End Function

    ''' <summary>
    ''' Does nothing unless Wizualizacja is set. Each of the three calls below adds its own sketch
    ''' to the active sheet.
    ''' </summary>
    Private Sub DrawInitialObstacles(tagsData As List(Of HoleTagData))
        If Not Wizualizacja Then Exit Sub
        ' The view's parent is the sheet, and the sheet's parent is the drawing document;
        ' DirectCast throws if the object is not a DrawingDocument.
        Dim docZaloz As Inventor.DrawingDocument = DirectCast(_view.Parent.Parent, Inventor.DrawingDocument)
        Dim sketchColor As Inventor.Color = _inventor.TransientObjects.CreateColor(255, 0, 0, 1.0)
        Dim leaderBoxColor As Inventor.Color = _inventor.TransientObjects.CreateColor(0, 0, 255, 1.0)
        Dim giveBoxColor As Inventor.Color = _inventor.TransientObjects.CreateColor(0, 255, 0, 1.0)

        ' zbiorcze listy obiektów Box2d
        Dim tagBoxes As New List(Of Inventor.Box2d)()
        Dim leaderBoxes As New List(Of Inventor.Box2d)()
        For Each data As HoleTagData In tagsData
            If data.TagBox IsNot Nothing Then
                tagBoxes.Add(data.TagBox)
            End If
            If data.LeaderBox IsNot Nothing Then
                leaderBoxes.Add(data.LeaderBox)
            End If
        Next
        ' Rysujemy szkice. 
        ' Szkic A
        RysujBoxyNaSzkicu(docZaloz, tagBoxes, giveBoxColor)
        ' Szkic B 
        RysujBoxyNaSzkicu(docZaloz, leaderBoxes, leaderBoxColor)
        Dim list As New List(Of Inventor.Box2d)
        For Each box As Inventor.Box2d In _allObstacles
            ' Every obstacle is copied with 0.0001 added on each side, so (1,1)-(2,2) becomes
            ' (0.9999,0.9999)-(2.0001,2.0001). A Nothing entry stays Nothing, and the per-box Try
            ' in RysujBoxyNaSzkicu skips it.
            list.Add(PowiekszBox(box, 0.0001))
        Next
        RysujBoxyNaSzkicu(docZaloz, list, sketchColor)
    End Sub

    ''' <summary>
    ''' Tags are visited in sorted order and a fresh obstacle list is built for each one. A tag is
    ''' moved only if its box overlaps an obstacle or its leader root lies within 0.1 of a base
    ''' obstacle. The chosen shift is applied to that tag's cached boxes, so later tags see where it
    ''' will end up.
    ''' </summary>
    Private Sub ResolveTagCollisions(tagsData As List(Of HoleTagData))
        Dim sketchDebug As Inventor.DrawingSketch = Nothing
        If Wizualizacja Then
            ' The debug sketch stays in edit mode for the whole loop, so ZnajdzNajlepszaPozycje
            ' can add candidate rectangles to it.
            sketchDebug = _view.Parent.Sketches.Add()
            sketchDebug.Edit()
        End If

        For i As Integer = 0 To tagsData.Count - 1
            Dim currentTagData As HoleTagData = tagsData(i)
            ' Pobierz aktualne przeszkody
            Dim aktualnePrzeszkody As List(Of Inventor.Box2d) = New List(Of Inventor.Box2d)()
            ' Copies the list, so nothing added for this tag ever reaches _allObstacles.
            aktualnePrzeszkody.AddRange(_allObstacles)

            ' Wykluczamy wszystkie box'y tag-ów aż do bieżącego, bo one mogą kolidować z bieżącym Tagiem.
            For j As Integer = 0 To i - 1
                ' Earlier tags are already resolved, so their TagBox is the shifted box if they
                ' were moved. The boxes of later tags are not obstacles in this list.
                aktualnePrzeszkody.Add(tagsData(j).TagBox)
                ' Dodaj też leader poprzedniego tagu, jeśli istnieje
                If tagsData(j).LeaderBox IsNot Nothing Then
                    aktualnePrzeszkody.Add(tagsData(j).LeaderBox)
                End If
            Next
            ' Wykluczamy wszystkie box'y leader-ów, bo inaczej przy minimalnym przesunięciu leader bieżącego tagu
            ' moglibyśmy zagubić leader danego tagu lub leader danego tagu mógłby zagubić leader innego tagu,
            For j As Integer = 0 To tagsData.Count - 1
                If j = i Then Continue For
                If tagsData(j).LeaderBox IsNot Nothing Then
                    aktualnePrzeszkody.Add(tagsData(j).LeaderBox)
                End If
            Next

            ' do analizy przesunięcia liderow/TAGow , mamy prawo uwzględnić tylko box TAGa, nie uwzględniamy box-ów leaderów, bo
            ' przy wielu nakładających się liderach nieuwzględnianie box-y leader-ów sprawia, że potem leaderów do stworzenia mamy
            ' za daleko pozycjonowane. Uwzględniane one są wymagane, na etapie rozstrzygania czy dany tag lub jego leader koliduje.
            ' Upraszczając algorytm.
            Dim listaTylkoTagow As New List(Of Inventor.Box2d)
            ' Holds every other tag's cached box, shifted for earlier tags that moved and original
            ' for later ones. The search uses it only to test the leader path.
            For kk As Integer = 0 To tagsData.Count - 1
                If kk = i Then Continue For
                If tagsData(kk).TagBox IsNot Nothing Then
                    listaTylkoTagow.Add(tagsData(kk).TagBox)
                End If
            Next


            ' Na nowo pobieramy pozycje, by mieć pewność, że uwzględniamy wszystkie wprowadzone zmiany
            If currentTagData.Tag.Leader Is Nothing OrElse Not currentTagData.Tag.Leader.HasRootNode Then Continue For
            Dim rootPoint As Inventor.Point2d = currentTagData.Tag.Leader.RootNode.Position
            ' No position changes before ApplyNewPositions, so the live range box still describes
            ' the tag where it was originally.
            Dim boxTag As Inventor.Box2d = currentTagData.Tag.RangeBox
            ' Sprawdzamy kolizję taga oraz to, czy root point leadera nie leży w przeszkodzie
            If MaKolizje(boxTag, aktualnePrzeszkody) OrElse RootNodeWKolidzie(rootPoint, _allObstacles, tolerance:=0.1) Then
                Dim nowaPozycja As Inventor.Point2d = ZnajdzNajlepszaPozycje(currentTagData.Tag, aktualnePrzeszkody, sketchDebug, listaTylkoTagow)
                ' When the search returns Nothing, the tag keeps its place and its cached boxes
                ' are left unchanged.
                If nowaPozycja IsNot Nothing Then
                    currentTagData.NowaPozycja = nowaPozycja
                    ' The shift is the new position minus the current one, so a move from (10,5)
                    ' to (12.5,5) gives (2.5,0).
                    Dim shiftVector As Inventor.Point2d = _inventor.TransientGeometry.CreatePoint2d(
                nowaPozycja.X - currentTagData.Tag.Position.X,
                nowaPozycja.Y - currentTagData.Tag.Position.Y
            )
                    ' Later iterations rebuild their lists from tagsData, so they see this move
                    ' through the updated TagBox and LeaderBox.
                    Dim shiftedBoxTag As Inventor.Box2d = PrzesunBox(currentTagData.TagBox, shiftVector)
                    currentTagData.TagBox = shiftedBoxTag 'Przekazujemy na dalej do weryfikacji, zmianę pozycji Tag-a. Robimy ten boxTag jako przeszkode na rzecz pozostałych leaderów, nie jedynie na rzecz leadera bieżącego tagu.
                    aktualnePrzeszkody.Add(shiftedBoxTag)
                    ' Jeżeli leader istnieje, przesuwamy go analogicznie
                    If currentTagData.LeaderBox IsNot Nothing Then
                        ' The cached leader box is translated by the same vector as the tag box.
                        Dim shiftedLeaderBox As Inventor.Box2d = PrzesunBox(currentTagData.LeaderBox, shiftVector)
                        currentTagData.LeaderBox = shiftedLeaderBox
                        aktualnePrzeszkody.Add(shiftedLeaderBox) ' dodaj do przeszkód wykluczających
                    End If
                End If
            End If


        Next
        ' The debug sketch is kept and coloured only if the search drew at least one line, point
        ' or arc into it; otherwise it is deleted. The colour is set outside edit mode, followed
        ' by an extra Edit/ExitEdit pair, the same sequence RysujBoxyNaSzkicu uses.
        If Wizualizacja AndAlso sketchDebug IsNot Nothing Then
            ' Sprawdź czy sketch rzeczywiście ma jakieś geometrie
            If sketchDebug.SketchLines.Count > 0 OrElse
       sketchDebug.SketchPoints.Count > 0 OrElse
       sketchDebug.SketchArcs.Count > 0 Then
                ' Zakończ edycję szkicu
                sketchDebug.ExitEdit()

                ' Ustaw kolor
                sketchDebug.Color = _inventor.TransientObjects.CreateColor(255, 128, 0, 1.0)

                ' Odśwież szkic
                sketchDebug.Edit()
                sketchDebug.ExitEdit()
            Else
                ' Usuń pusty sketch
                sketchDebug.ExitEdit()
                sketchDebug.Delete()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only tags with a stored NowaPozycja are moved. Each moved tag that has a leader gets its
    ''' leader hidden and shown again right after the move.
    ''' </summary>
    Private Sub ApplyNewPositions(tagsData As List(Of HoleTagData))
        For Each data As HoleTagData In tagsData
            If data.NowaPozycja IsNot Nothing Then
                data.Tag.Position = data.NowaPozycja
                If data.Tag.Leader IsNot Nothing Then
                    data.Tag.ShowLeader = False
                    data.Tag.ShowLeader = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws each box as a two-point rectangle on a new sketch on the document's active sheet. A
    ''' box that fails, such as a Nothing entry, is skipped silently. Errors while setting the
    ''' colour are ignored too, so the sketch may keep its default colour.
    ''' </summary>
    Private Sub RysujBoxyNaSzkicu(doc As Inventor.DrawingDocument, lista As List(Of Inventor.Box2d), kolor As Inventor.Color)
        Dim arkusz As Inventor.Sheet = doc.ActiveSheet
        Dim szkic As Inventor.DrawingSketch = arkusz.Sketches.Add()
        szkic.Edit()
        For Each box As Inventor.Box2d In lista
            Try
                szkic.SketchLines.AddAsTwoPointRectangle(box.MinPoint, box.MaxPoint)

            Catch
            End Try
        Next
        szkic.ExitEdit()
        Try
            szkic.Color = kolor
            szkic.Edit()
            szkic.ExitEdit()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new box grown by padding on every side, leaving the input untouched; a Nothing box
    ''' gives Nothing.
    ''' </summary>
    Private Function PowiekszBox(box As Box2d, padding As Double) As Box2d
        If box Is Nothing Then Return Nothing
        Dim outputBox As Inventor.Box2d = _inventor.TransientGeometry.CreateBox2d()
        Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry
        Dim minPoint As Point2d = tg.CreatePoint2d(box.MinPoint.X - padding, box.MinPoint.Y - padding)
        Dim maxPoint As Point2d = tg.CreatePoint2d(box.MaxPoint.X + padding, box.MaxPoint.Y + padding)
        outputBox.MinPoint = minPoint
        outputBox.MaxPoint = maxPoint
        Return outputBox
    End Function

    ''' <summary>
    ''' Returns True at the first obstacle that overlaps. An empty list, a Nothing box or a Nothing
    ''' obstacle never counts as a collision.
    ''' </summary>
    Private Function MaKolizje(box As Inventor.Box2d, przeszkody As List(Of Inventor.Box2d)) As Boolean
        If box Is Nothing Then Return False

        For Each przeszkoda In przeszkody
            If SprawdzKolizje(box, przeszkoda) Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Weryfikuje, czy root point leadera nie wpadł do przeszkody
    Private Function RootNodeWKolidzie(root As Inventor.Point2d,
                                   obstacles As List(Of Inventor.Box2d),
                                   tolerance As Double) As Boolean
        ' Bounds include the edges and are widened by tolerance. With tolerance 0.1, a root at
        ' x=2.05 hits a box that ends at x=2.0; with tolerance 0, a root exactly on an edge still
        ' hits.
        For Each box In obstacles
            If root.X >= box.MinPoint.X - tolerance AndAlso
           root.X <= box.MaxPoint.X + tolerance AndAlso
           root.Y >= box.MinPoint.Y - tolerance AndAlso
           root.Y <= box.MaxPoint.Y + tolerance Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Strict overlap test for axis-aligned boxes: boxes that share only an edge or a corner do not
    ''' collide. For example, (0,0)-(1,1) and (1,0)-(2,1) give False because box1.MaxPoint.X equals
    ''' box2.MinPoint.X.
    ''' </summary>
    Private Function SprawdzKolizje(box1 As Inventor.Box2d, box2 As Inventor.Box2d) As Boolean
        If box1 Is Nothing OrElse box2 Is Nothing Then Return False
        If box1.MaxPoint.X <= box2.MinPoint.X Then Return False
        If box1.MinPoint.X >= box2.MaxPoint.X Then Return False
        If box1.MaxPoint.Y <= box2.MinPoint.Y Then Return False
        If box1.MinPoint.Y >= box2.MaxPoint.Y Then Return False

        Return True
    End Function

    ' ---------------------------------------------------------------
    ' Szukanie pozycji taga: kolejne przesunięcia wzdłuż X (oryginał i odbicie)
    ' ---------------------------------------------------------------
    Private Function ZnajdzNajlepszaPozycje(tag As Inventor.HoleTag,
                                        przeszkody As List(Of Inventor.Box2d),
                                        Optional debugSketch As Inventor.DrawingSketch = Nothing,
                                        Optional tylkoTagi As List(Of Inventor.Box2d) = Nothing) As Inventor.Point2d

        ' The search needs a leader with a root node and a second node at a different spot. Any
        ' tag without these gets Nothing, so it is not moved.
        If tag Is Nothing OrElse tag.Leader Is Nothing Then
            Return Nothing
        End If
        If Not tag.Leader.HasRootNode Then
            Return Nothing
        End If
        If tag.Leader.AllNodes.Count < 2 Then
            Return Nothing
        End If

        Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry
        ' Positions are read late-bound and copied into new Point2d objects, and the comparisons
        ' below use these copies.
        Dim rootPosRaw As Object = tag.Leader.RootNode.Position
        Dim rootPoint As Inventor.Point2d = tg.CreatePoint2d(rootPosRaw.X, rootPosRaw.Y)
        Dim referenceNodePoint As Inventor.Point2d = Nothing
        ' The reference node is the first node in AllNodes whose position differs from the root at
        ' zero tolerance. If every node sits on the root, there is no reference and the search
        ' gives up.
        For Each node As Inventor.LeaderNode In tag.Leader.AllNodes
            Dim nodePosRaw As Object = node.Position
            Dim nodePoint As Inventor.Point2d = tg.CreatePoint2d(nodePosRaw.X, nodePosRaw.Y)
            If Not nodePoint.IsEqualTo(rootPoint, 0.0) Then
                referenceNodePoint = nodePoint
                Exit For
            End If
        Next
        If referenceNodePoint Is Nothing Then
            Return Nothing
        End If

        Dim box As Inventor.Box2d = tag.RangeBox
        Dim offsetX As Double = tag.Position.X - (box.MinPoint.X + box.MaxPoint.X) / 2
        Dim offsetY As Double = tag.Position.Y - (box.MinPoint.Y + box.MaxPoint.Y) / 2
        ' width is used only to move mirrored candidates further left by the tag's full width.
        Dim width As Double = box.MaxPoint.X - box.MinPoint.X
        Dim height As Double = box.MaxPoint.Y - box.MinPoint.Y
        ' leaderOffsetX is the horizontal distance from the reference node to the tag position.
        ' Candidates scale it by wsp, which runs 1, 1.5, 2, 2.5, 3, 3.5.
        Dim leaderOffsetX As Double = tag.Position.X - referenceNodePoint.X
        Dim leaderOffsetY As Double = tag.Position.Y - referenceNodePoint.Y
        Dim przesuniecie As Double = 0.5
        Dim maxSteps As Integer = 5

        Dim stepMinus1Original As Inventor.Point2d = Nothing

        ' Steps 0 to 5 give six factors with two candidates each, so at most twelve positions are
        ' tried, nearest first.
        For step_ As Integer = 0 To maxSteps
            Dim wsp As Double = 1.0 + przesuniecie * step_
            ' Both candidates keep the root node's Y, so the tag only moves horizontally about the
            ' reference node. Example: reference X=10 and tag X=13 give leaderOffsetX=3; at step 1
            ' (wsp 1.5) the original is X=14.5 and the mirror is X=5.5.
            Dim kandydaci As List(Of Tuple(Of Inventor.Point2d, String)) = New List(Of Tuple(Of Inventor.Point2d, String))() From {
            Tuple.Create(tg.CreatePoint2d(referenceNodePoint.X + leaderOffsetX * wsp,
                                          tag.Leader.RootNode.Position.Y), "original"),
            Tuple.Create(tg.CreatePoint2d(referenceNodePoint.X - leaderOffsetX * wsp,
                                          tag.Leader.RootNode.Position.Y), "mirrorX")
        }

            For Each kandydatPair As Tuple(Of Inventor.Point2d, String) In kandydaci
                Dim kandydat As Inventor.Point2d = kandydatPair.Item1
                Dim mirrorType As String = kandydatPair.Item2
                Dim leaderX As Double = kandydat.X
                ' Continuing the example with width 2, the mirror's tested X becomes 3.5. The
                ' collision box is built from this adjusted point, while a successful search
                ' returns the unadjusted kandydat.
                If mirrorType = "mirrorX" Or mirrorType = "mirrorXY" Then
                    leaderX -= width
                End If

                Dim candidatePoint As Inventor.Point2d = tg.CreatePoint2d(leaderX, kandydat.Y)
                ' Moves the whole original range box so that the tag position would sit at
                ' candidatePoint; the box keeps its size.
                Dim shiftVector As Inventor.Point2d = tg.CreatePoint2d(
                candidatePoint.X - tag.Position.X,
                candidatePoint.Y - tag.Position.Y
            )
                Dim newBox As Inventor.Box2d = PrzesunBox(box, shiftVector)
                Dim rootCollision As Boolean = False

                ' The root never moves, so the zero-tolerance root test is made only once, on the
                ' first original candidate; rootCollision stays False for every other candidate.
                If step_ = 0 AndAlso mirrorType = "original" Then
                    rootCollision = RootNodeWKolidzie(rootPoint, _allObstacles, tolerance:=0.0)
                End If

                ' Every candidate tried is drawn when a debug sketch exists, including rejected
                ' ones; drawing errors are ignored.
                If debugSketch IsNot Nothing Then
                    Try
                        debugSketch.SketchLines.AddAsTwoPointRectangle(newBox.MinPoint, newBox.MaxPoint)
                    Catch
                    End Try
                End If

                ' An obstacle-free candidate must also have a clear leader path. The box spanning
                ' the reference node, the root and the candidate point must not overlap any box in
                ' tylkoTagi.
                If Not MaKolizje(newBox, przeszkody) AndAlso Not rootCollision Then
                    Dim minX As Double = Math.Min(Math.Min(referenceNodePoint.X, rootPoint.X), candidatePoint.X)
                    Dim maxX As Double = Math.Max(Math.Max(referenceNodePoint.X, rootPoint.X), candidatePoint.X)
                    Dim minY As Double = Math.Min(Math.Min(referenceNodePoint.Y, rootPoint.Y), candidatePoint.Y)
                    Dim maxY As Double = Math.Max(Math.Max(referenceNodePoint.Y, rootPoint.Y), candidatePoint.Y)

                    Dim leaderSegmentBox As Inventor.Box2d = tg.CreateBox2d()
                    leaderSegmentBox.MinPoint = tg.CreatePoint2d(minX, minY)
                    leaderSegmentBox.MaxPoint = tg.CreatePoint2d(maxX, maxY)
                    Dim odLeaderaTagJestBlisko As Boolean = False
                    If tylkoTagi IsNot Nothing Then
                        For Each tagBox As Inventor.Box2d In tylkoTagi
                            If SprawdzKolizje(leaderSegmentBox, tagBox) Then
                                odLeaderaTagJestBlisko = True
                                Exit For
                            End If
                        Next
                    End If
                    ' A clear path returns at once, so an earlier step wins, and within a step the
                    ' original side wins. Otherwise the first obstacle-free candidate is kept as a
                    ' fallback.
                    If Not odLeaderaTagJestBlisko Then
                        Return kandydat
                    Else
                        If stepMinus1Original Is Nothing Then
                            stepMinus1Original = kandydat
                        End If
                    End If

                End If
            Next
        Next

        ' The fallback is free of obstacles but has another tag near its leader path. Nothing
        ' means every candidate collided.
        If stepMinus1Original IsNot Nothing Then
            Return stepMinus1Original
        End If

        Return Nothing
    End Function


    ' ---------------------------------------------------------------
    ' Pomocnicza metoda: Przesuwa dany Box2d o wektor shiftVector 
    ' i zwraca przesunięty Box2d.
    ' ---------------------------------------------------------------
    Private Function PrzesunBox(originalBox As Inventor.Box2d, shiftVector As Inventor.Point2d) As Inventor.Box2d
        ' Returns a new box translated by shiftVector; for example, (1,1)-(3,2) shifted by
        ' (0.5,-1) gives (1.5,0)-(3.5,1). Either input being Nothing gives Nothing.
        If originalBox Is Nothing OrElse shiftVector Is Nothing Then
            Return Nothing
        End If

        Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry

        Dim newMin As Inventor.Point2d = tg.CreatePoint2d(originalBox.MinPoint.X + shiftVector.X,
                                                          originalBox.MinPoint.Y + shiftVector.Y)
        Dim newMax As Inventor.Point2d = tg.CreatePoint2d(originalBox.MaxPoint.X + shiftVector.X,
                                                          originalBox.MaxPoint.Y + shiftVector.Y)

        Dim shiftedBox As Inventor.Box2d = tg.CreateBox2d()
        shiftedBox.MinPoint = newMin
        shiftedBox.MaxPoint = newMax
        Return shiftedBox
    End Function

    ''' <summary>
    ''' Every view curve is taken, but most sheet annotations are kept only if their box overlaps
    ''' the view rectangle grown by a 2.0 margin. Curves and diagonal lines are split into small
    ''' segment boxes, so the space inside a circle or beside a slanted edge is not blocked as a
    ''' whole.
    ''' </summary>
    Private Function ZbierzWszystkiePrzeszkody(view As Inventor.DrawingView) As List(Of Inventor.Box2d)
        Dim przeszkody As New List(Of Inventor.Box2d)()
        Dim sheet As Inventor.Sheet = view.Parent
        Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry

        ' ViewPort - Obszar widoku
        Dim viewPortMargin As Double = 2.0
        ' Top is the upper edge and Y grows upward, so the bottom edge is Top - Height. For
        ' example, Left 10, Top 20, Width 8 and Height 6 give x from 8 to 20 and y from 12 to 22.
        Dim viewLeft As Double = view.Left - viewPortMargin
        Dim viewRight As Double = view.Left + view.Width + viewPortMargin
        Dim viewTop As Double = view.Top + viewPortMargin
        Dim viewBottom As Double = view.Top - view.Height - viewPortMargin

        ' Definiujemy tolerancję dla porównania wsp.
        Dim toleerancja As Double = 0.001

        ' Krzywe widoku 
        For Each _curve As Inventor.DrawingCurve In view.DrawingCurves
            ' View curves contribute obstacles without the view-rectangle filter applied to
            ' annotations below.
            Dim curveEval As Inventor.Curve2dEvaluator = _curve.Evaluator2D
            Dim curveType As Inventor.CurveTypeEnum = _curve.CurveType

            Select Case curveType
                Case Inventor.CurveTypeEnum.kCircleCurve2d,
                     Inventor.CurveTypeEnum.kCircularArcCurve2d,
                     Inventor.CurveTypeEnum.kEllipseFullCurve2d,
                     Inventor.CurveTypeEnum.kEllipticalArcCurve2d,
                     Inventor.CurveTypeEnum.kBSplineCurve2d

                    ' Dla tych typów krzywych generujemy próbki 
                    ' i tworzymy Box dla każdego odcinka pomiędzy próbką[i, i+1].
                    Dim samples As New List(Of Inventor.Point2d)()
                    Try
                        Dim minParam As Double, maxParam As Double
                        curveEval.GetParamExtents(minParam, maxParam)
                        ' Sixteen equal parameter steps give 17 samples and 16 chord boxes. A
                        ' quarter circle of radius 1 thus becomes boxes no wider than about 0.1,
                        ' instead of one 1-by-1 box.
                        Dim steps As Integer = 16
                        For i As Integer = 0 To steps
                            Dim param As Double = minParam + (maxParam - minParam) * i / steps
                            Dim parr(1) As Double
                            curveEval.GetPointAtParam(New Double() {param}, parr)
                            samples.Add(tg.CreatePoint2d(parr(0), parr(1)))
                        Next
                    Catch
                        ' Gdyby coś poszło nie tak, na wszelki – używamy starego RangeBox
                        Dim rng = curveEval.RangeBox
                        samples.Add(tg.CreatePoint2d(rng.MinPoint.X, rng.MinPoint.Y))
                        samples.Add(tg.CreatePoint2d(rng.MaxPoint.X, rng.MaxPoint.Y))
                    End Try

                    ' Each consecutive pair of samples yields the bounding box of the chord
                    ' between them.
                    For i As Integer = 0 To samples.Count - 2
                        Dim p1 = samples(i)
                        Dim p2 = samples(i + 1)
                        Dim segBox As Inventor.Box2d = tg.CreateBox2d()
                        segBox.MinPoint = tg.CreatePoint2d(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y))
                        segBox.MaxPoint = tg.CreatePoint2d(Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y))
                        przeszkody.Add(segBox)
                    Next

                Case Inventor.CurveTypeEnum.kLineCurve2d,
                     Inventor.CurveTypeEnum.kLineSegmentCurve2d
                    ' Linie: poziome i pionowe jako jeden box, ukośne dzielone na segmenty
                    Dim lineMinParam As Double, lineMaxParam As Double
                    curveEval.GetParamExtents(lineMinParam, lineMaxParam)

                    Dim arrMin(1) As Double
                    Dim arrMax(1) As Double
                    curveEval.GetPointAtParam(New Double() {lineMinParam}, arrMin)
                    curveEval.GetPointAtParam(New Double() {lineMaxParam}, arrMax)

                    Dim start As Inventor.Point2d = tg.CreatePoint2d(arrMin(0), arrMin(1))
                    Dim [end] As Inventor.Point2d = tg.CreatePoint2d(arrMax(0), arrMax(1))
                    ' Within 0.001 a line counts as vertical or horizontal and is kept as its own
                    ' flat range box.
                    Dim isVerticalLine As Boolean = Math.Abs(start.X - [end].X) < toleerancja
                    Dim isHorizontalLine As Boolean = Math.Abs(start.Y - [end].Y) < toleerancja

                    If isVerticalLine OrElse isHorizontalLine Then
                        przeszkody.Add(curveEval.RangeBox)
                    Else
                        Dim lineSamples As New List(Of Inventor.Point2d)()
                        ' A diagonal line is cut into 10 equal pieces; for example, (0,0)-(10,5)
                        ' gives ten boxes, each 1 wide and 0.5 high, along the diagonal.
                        Dim numSegments As Integer = 10
                        For i As Integer = 0 To numSegments
                            Dim fraction As Double = CDbl(i) / CDbl(numSegments)
                            Dim x As Double = start.X + (([end].X - start.X) * fraction)
                            Dim y As Double = start.Y + (([end].Y - start.Y) * fraction)
                            lineSamples.Add(tg.CreatePoint2d(x, y))
                        Next
                        For i As Integer = 0 To lineSamples.Count - 2
                            Dim p1 As Inventor.Point2d = lineSamples(i)
                            Dim p2 As Inventor.Point2d = lineSamples(i + 1)
                            Dim segmentBox As Inventor.Box2d = tg.CreateBox2d()
                            segmentBox.MinPoint = tg.CreatePoint2d(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y))
                            segmentBox.MaxPoint = tg.CreatePoint2d(Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y))
                            przeszkody.Add(segmentBox)
                        Next
                    End If

                ' Any other curve type contributes its whole range box, and errors are ignored.
                Case Else
                    ' Domyślny przypadek dla in. krzywych
                    Try
                        If curveEval.RangeBox IsNot Nothing Then
                            przeszkody.Add(curveEval.RangeBox)
                        End If
                    Catch
                    End Try
            End Select
        Next

        ' A single Try covers the dimensions and all note kinds, so an exception in any note loop
        ' stops collection of the note kinds after it. Each dimension has its own inner Try
        ' blocks.
        Try

            '‣ DrawingDimensions: dimension line / leader + tekst
            For Each dim0 As Inventor.DrawingDimension In sheet.DrawingDimensions
                Try
                    ' dimension line
                    Dim dimL = dim0.DimensionLine
                    ' The dimension line and the dimension text are tested and added as separate
                    ' boxes, each filtered by the grown view rectangle.
                    If dimL IsNot Nothing Then
                        Dim eval = dimL.Evaluator
                        If eval IsNot Nothing AndAlso eval.RangeBox IsNot Nothing Then
                            Dim box = eval.RangeBox
                            If IntersectsBoxWithView(box, viewLeft, viewRight, viewTop, viewBottom) Then
                                przeszkody.Add(box)
                            End If
                        End If
                    End If
                Catch
                End Try
                ' przeszkoda tekstowa wymiaru
                Try
                    Dim txt = dim0.Text
                    If txt?.RangeBox IsNot Nothing Then
                        Dim box = txt.RangeBox
                        If IntersectsBoxWithView(box, viewLeft, viewRight, viewTop, viewBottom) Then
                            przeszkody.Add(box)
                        End If
                    End If
                Catch
                End Try
            Next

            ' -- 2) DrawingNotes: wszystkie rodzaje adnotacji 
            Dim dn As Inventor.DrawingNotes = sheet.DrawingNotes

            ' GeneralNotes
            For Each note As Inventor.GeneralNote In dn.GeneralNotes
                ' Each note kind below uses the same rule: a non-empty range box that overlaps the
                ' grown view rectangle becomes an obstacle.
                If Not note.RangeBox Is Nothing Then
                    If IntersectsBoxWithView(note.RangeBox, viewLeft, viewRight, viewTop, viewBottom) Then
                        przeszkody.Add(note.RangeBox)
                    End If
                End If
            Next

            ' LeaderNotes
            For Each note As Inventor.LeaderNote In dn.LeaderNotes
                If Not note.RangeBox Is Nothing Then
                    If IntersectsBoxWithView(note.RangeBox, viewLeft, viewRight, viewTop, viewBottom) Then
                        przeszkody.Add(note.RangeBox)
                    End If
                End If
            Next

            ' BendNotes
            For Each note As Inventor.BendNote In dn.BendNotes
                If Not note.RangeBox Is Nothing Then
                    If IntersectsBoxWithView(note.RangeBox, viewLeft, viewRight, viewTop, viewBottom) Then
                        przeszkody.Add(note.RangeBox)
                    End If
                End If
            Next

            ' ChamferNotes
            For Each note As Inventor.ChamferNote In dn.ChamferNotes
                If Not note.RangeBox Is Nothing Then
                    If IntersectsBoxWithView(note.RangeBox, viewLeft, viewRight, viewTop, viewBottom) Then
                        przeszkody.Add(note.RangeBox)
                    End If
                End If
            Next

            ' PunchNotes
            For Each note As Inventor.PunchNote In dn.PunchNotes
                If Not note.RangeBox Is Nothing Then
                    If IntersectsBoxWithView(note.RangeBox, viewLeft, viewRight, viewTop, viewBottom) Then
                        przeszkody.Add(note.RangeBox)
                    End If
                End If
            Next

        Catch
        End Try

        ' Etykiety widoków
        Try
            ' Labels of every view on the sheet are considered, not just this view's, as long as
            ' the label is shown and overlaps the grown rectangle.
            For Each viewDraw As Inventor.DrawingView In sheet.DrawingViews
                If viewDraw.ShowLabel AndAlso viewDraw.Label IsNot Nothing Then
                    ' Pobieramy Range Box dla etykiety widoku
                    Dim viewLabel As Inventor.DrawingViewLabel = viewDraw.Label
                    If Not viewLabel.RangeBox Is Nothing Then
                        Dim box As Inventor.Box2d = viewLabel.RangeBox
                        If IntersectsBoxWithView(box, viewLeft, viewRight, viewTop, viewBottom) Then
                            przeszkody.Add(box)
                        End If
                    End If
                End If
            Next
        Catch
        End Try

        ' Teksty ze szkiców arkusza
        ' Pobieramy wszystkie obiekty typu Sketch z obecnego arkusza
        Try

            ' Text boxes from every sketch on the sheet count when they overlap the grown view
            ' rectangle.
            For Each _sketch As Inventor.DrawingSketch In sheet.Sketches
                ' -- Pobieramy ewng. istniejące TextBoxes dla każdego Sketch-a --
                For Each dt As Inventor.TextBox In _sketch.TextBoxes
                    If dt?.RangeBox IsNot Nothing Then
                        Dim box = dt.RangeBox
                        If IntersectsBoxWithView(box, viewLeft, viewRight, viewTop, viewBottom) Then
                            przeszkody.Add(box)
                        End If
                    End If
                Next
            Next
        Catch
        End Try

        ' A visible centerline becomes the bounding box of its start and end points, so a diagonal
        ' centerline blocks its whole rectangle. This loop has no Try, so an exception here
        ' reaches the constructor.
        For Each arc As Inventor.Centerline In sheet.Centerlines
            If arc.Visible Then
                Dim SPoint As Inventor.Point2d = arc.StartPoint
                Dim EPoint As Inventor.Point2d = arc.EndPoint
                If Not SPoint Is Nothing AndAlso Not EPoint Is Nothing Then
                    Dim linieCenterlinieBox As Inventor.Box2d = tg.CreateBox2d()
                    linieCenterlinieBox.MinPoint = tg.CreatePoint2d(Math.Min(SPoint.X, EPoint.X), Math.Min(SPoint.Y, EPoint.Y))
                    linieCenterlinieBox.MaxPoint = tg.CreatePoint2d(Math.Max(SPoint.X, EPoint.X), Math.Max(SPoint.Y, EPoint.Y))

                    If IntersectsBoxWithView(linieCenterlinieBox, viewLeft, viewRight, viewTop, viewBottom) Then
                        przeszkody.Add(linieCenterlinieBox)
                    End If
                End If
            End If
        Next

        ' Zbieramy C-marks, ale nie uwzględniamy tych, co są na Konturze (wykluczone w analizie.)
        For Each cmark As Inventor.Centermark In sheet.Centermarks
            ' Centermarks listed in _analiza.CentermarksKonturu are skipped, and so are hidden
            ' ones.
            If _analiza.CentermarksKonturu IsNot Nothing AndAlso _analiza.CentermarksKonturu.Contains(cmark) Then
                Continue For
            Else
                If Not cmark.Visible Then
                    Continue For
                End If

                ' Up to four extension points are gathered. Each pair that is vertical or
                ' horizontal within 0.001 yields a flat box, and diagonal pairs are ignored. For
                ' the four arm ends of a cross, this gives exactly two boxes.
                Dim extensionPoints As New List(Of Inventor.Point2d)

                ' Sprawdzamy i dodajemy dostępne extended punkty
                If cmark.ExtensionPointOne IsNot Nothing Then
                    extensionPoints.Add(cmark.ExtensionPointOne)
                End If

                If cmark.ExtensionPointTwo IsNot Nothing Then
                    extensionPoints.Add(cmark.ExtensionPointTwo)
                End If

                If cmark.ExtensionPointThree IsNot Nothing Then
                    extensionPoints.Add(cmark.ExtensionPointThree)
                End If

                If cmark.ExtensionPointFour IsNot Nothing Then
                    extensionPoints.Add(cmark.ExtensionPointFour)
                End If

                ' Szukamy par punktów tworzących poziome lub pionowe segmenty
                For i As Integer = 0 To extensionPoints.Count - 2
                    For j As Integer = i + 1 To extensionPoints.Count - 1
                        Dim point1 As Inventor.Point2d = extensionPoints(i)
                        Dim point2 As Inventor.Point2d = extensionPoints(j)

                        Dim isVerticalLine As Boolean = Math.Abs(point1.X - point2.X) < toleerancja
                        Dim isHorizontalLine As Boolean = Math.Abs(point1.Y - point2.Y) < toleerancja


                        If isVerticalLine OrElse isHorizontalLine Then
                            Dim centerlineSegmentBox As Inventor.Box2d = tg.CreateBox2d()
                            centerlineSegmentBox.MinPoint = tg.CreatePoint2d(Math.Min(point1.X, point2.X), Math.Min(point1.Y, point2.Y))
                            centerlineSegmentBox.MaxPoint = tg.CreatePoint2d(Math.Max(point1.X, point2.X), Math.Max(point1.Y, point2.Y))

                            If IntersectsBoxWithView(centerlineSegmentBox, viewLeft, viewRight, viewTop, viewBottom) Then
                                przeszkody.Add(centerlineSegmentBox)
                            End If
                        End If
                    Next
                Next
            End If
        Next

        ' The first section sketch is treated as a horizontal cut and the second as a vertical
        ' one; any further sketches are ignored. Their end boxes are added without the
        ' view-rectangle filter.
        Dim sekcje = _analiza.MenadzerWidokow.SectionSketches

        If sekcje.Count > 0 Then
            AddSectionBoxesSimple(sekcje(0), isHorizontal:=True, obstacles:=przeszkody, tg:=tg,
                                      arrowLen:=0.7, arrowThk:=1.1, labelW:=0.7, labelH:=0.9, gap:=0.6)
        End If
        If sekcje.Count > 1 Then
            AddSectionBoxesSimple(sekcje(1), isHorizontal:=False, obstacles:=przeszkody, tg:=tg,
                                      arrowLen:=0.7, arrowThk:=1.1, labelW:=0.7, labelH:=0.9, gap:=0.6)
        End If

        Return przeszkody
    End Function

    ''' <summary>
    ''' Bounding box of the parent's Position and every leader node, used only when a root node
    ''' exists. For example, a parent at (5,5) with nodes (2,1) and (3,4) gives (2,1)-(5,5). The
    ''' count check fails only when the leader has no nodes.
    ''' </summary>
    Private Function StworzRangeBoxDlaLidera(leader As Inventor.Leader) As Inventor.Box2d
        If leader Is Nothing OrElse Not leader.HasRootNode Then Return Nothing

        Dim tg As Inventor.TransientGeometry = _inventor.TransientGeometry

        ' Lista punktów: pozycja rodzica + wszystkie nody
        Dim punkty As New List(Of Inventor.Point2d)()
        punkty.Add(leader.Parent.Position)

        For Each node In leader.AllNodes
            punkty.Add(node.Position)
        Next

        ' Obsługa przypadku, gdy punktów jest za mało
        If punkty.Count < 2 Then
            Return Nothing
        End If

        ' Podstaw min i max na pierwszym punkcie
        Dim minX = punkty(0).X
        Dim minY = punkty(0).Y
        Dim maxX = punkty(0).X
        Dim maxY = punkty(0).Y

        ' Iteruj po reszcie punktów
        For i As Integer = 1 To punkty.Count - 1
            minX = Math.Min(minX, punkty(i).X)
            minY = Math.Min(minY, punkty(i).Y)
            maxX = Math.Max(maxX, punkty(i).X)
            maxY = Math.Max(maxY, punkty(i).Y)
        Next

        Dim leaderBox As Inventor.Box2d = tg.CreateBox2d()
        leaderBox.MinPoint = tg.CreatePoint2d(minX, minY)
        leaderBox.MaxPoint = tg.CreatePoint2d(maxX, maxY)
        Return leaderBox
    End Function

    ''' <summary>
    ''' Unlike SprawdzKolizje, this test uses strict comparisons, so a box that only touches the
    ''' rectangle's edge counts as overlapping. A Nothing box throws.
    ''' </summary>
    Private Function IntersectsBoxWithView(box As Inventor.Box2d, viewLeft As Double, viewRight As Double, viewTop As Double, viewBottom As Double) As Boolean
        If box.MaxPoint.X < viewLeft OrElse box.MinPoint.X > viewRight OrElse
       box.MaxPoint.Y < viewBottom OrElse box.MinPoint.Y > viewTop Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds an arrow box and a label box at each end of the section line, four boxes in all. For a
    ''' horizontal cut they sit above the ends and extend inward; for a vertical cut they sit to the
    ''' right. For a horizontal cut starting at (0,0) with the defaults, the arrow box is
    ''' (0,0)-(0.7,1.1) and the label box is (0,1.1)-(0.7,2.0).
    ''' </summary>
    Private Sub AddSectionBoxesSimple(
    sk As DrawingSketch,
    isHorizontal As Boolean,
    obstacles As List(Of Inventor.Box2d),
    tg As Inventor.TransientGeometry,
    Optional arrowLen As Double = 0.7,
    Optional arrowThk As Double = 1.1,
    Optional labelW As Double = 0.7,
    Optional labelH As Double = 0.9,
    Optional gap As Double = 0.6)

        If sk Is Nothing Then Exit Sub
        Dim A As Inventor.Point2d = Nothing, B As Inventor.Point2d = Nothing
        GetEnds(sk, isHorizontal, A, B)     ' wsp. końców szkicu
        If A Is Nothing OrElse B Is Nothing Then Exit Sub

        ' Sorts each coordinate pair into min and max, so the downward boxes at the top end of a
        ' vertical cut still form valid boxes.
        Dim addBox =
        Sub(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            Dim box As Inventor.Box2d = tg.CreateBox2d()
            box.MinPoint = tg.CreatePoint2d(Math.Min(x1, x2), Math.Min(y1, y2))
            box.MaxPoint = tg.CreatePoint2d(Math.Max(x1, x2), Math.Max(y1, y2))
            obstacles.Add(box)
        End Sub

        ' Początek linii przekroju: strzałka i etykieta
        If isHorizontal Then
            addBox(A.X, A.Y, A.X + arrowLen, A.Y + arrowThk)
            addBox(A.X, A.Y + arrowThk, A.X + labelW, A.Y + arrowThk + labelH)
        Else
            addBox(A.X, A.Y, A.X + arrowThk, A.Y + arrowLen)
            addBox(A.X + arrowThk, A.Y, A.X + arrowThk + labelH, A.Y + labelW)
        End If

        ' Koniec linii przekroju: strzałka i etykieta
        If isHorizontal Then
            addBox(B.X - arrowLen, B.Y, B.X, B.Y + arrowThk)
            addBox(B.X - labelW, B.Y + arrowThk, B.X, B.Y + arrowThk + labelH)
        Else
            addBox(B.X, B.Y, B.X + arrowThk, B.Y - arrowLen)
            addBox(B.X + arrowThk, B.Y, B.X + arrowThk + labelH, B.Y - labelW)
        End If
    End Sub

    ''' <summary>
    ''' Collects the start and end points of every sketch line and converts them to sheet space when
    ''' the sketch belongs to a view. It returns the extreme points: smallest and largest X for a
    ''' horizontal cut, smallest and largest Y otherwise. A sketch without lines gives Nothing for
    ''' both.
    ''' </summary>
    Private Sub GetEnds(sk As DrawingSketch,
                    isHorizontal As Boolean,
                    ByRef pA As Inventor.Point2d,
                    ByRef pB As Inventor.Point2d)

        Dim allPts As New List(Of Inventor.Point2d)
        For Each ln As Inventor.SketchLine In sk.SketchLines
            allPts.Add(ln.StartSketchPoint.Geometry)
            allPts.Add(ln.EndSketchPoint.Geometry)
        Next
        If allPts.Count = 0 Then pA = Nothing : pB = Nothing : Exit Sub

        ' -------------------------------------------------------------
        ' Punkty w SheetSpace
        ' -------------------------------------------------------------
        Dim pointsSS As New List(Of Inventor.Point2d)

        If TypeOf sk.Parent Is Inventor.DrawingView Then
            Dim vw = DirectCast(sk.Parent, DrawingView)
            For Each p In allPts
                pointsSS.Add(vw.DrawingViewToSheetSpace(p))
            Next
        Else
            pointsSS = allPts                 ' już w SheetSpace
        End If

        If isHorizontal Then
            ' OrderBy is stable, so among points tied on the coordinate the earliest collected one
            ' is chosen.
            pA = pointsSS.OrderBy(Function(p) p.X).First()
            pB = pointsSS.OrderByDescending(Function(p) p.X).First()
        Else
            pA = pointsSS.OrderBy(Function(p) p.Y).First()
            pB = pointsSS.OrderByDescending(Function(p) p.Y).First()
        End If
    End Sub


End Class
