' Assigns auxiliary drawing views to cells of a grid with columns A–D and numbered rows, then
' creates each auxiliary view on the side of its parent that faces the outside of the model face.
' The grid plan comes from a backtracking search. The search tries every free cell for each aux
' view and keeps the plan with the lowest weighted cost. That plan fills the cell map and the
' managed view list, and is then passed to the section-A placement. View creation builds a
' temporary aux view on each side of the orientation edge and scores it by how directly the camera
' looks at the outer normal. It keeps the better side and registers a marker for the later
' label-offset pass. Inventor calls are wrapped so that a failing view is skipped rather than
' ending the run.
Option Strict Off

Imports Inventor
Imports System.Globalization

Partial Public Class UtworzWidoki

    ' ==========================================================================
    ' --- ZMIENNE GLOBALNE DLA TEGO MODUŁU ---
    ' ==========================================================================
    ' Referencje do arkusza Inventora używane w wielu metodach klasy.
    ' Lista nazw aktualnie utworzonych lub zarządzanych widoków kontrolujących.
    ' Kolekcja rzutów pomocniczych po utworzeniu.
    ' Mapa nazwa widoku -> przypisana komórka rzutu pomocniczego.
    ' Mapa nazwa rzutu pomocniczego -> nazwa widoku rodzica.
    ' Mapa nazw przekrojów przeniesionych na rzut pomocniczy -> przypisana komórka auxa.


    '---------------------------------------------------------------------------------------
    ' PRZYDZIELANIE KOMÓREK DLA AUXÓW I PRZEKROJÓW A
    '
    ' Metoda sprawdza wszystkie możliwe przypisania auxów do wolnych komórek
    ' i wybiera plan o najniższym koszcie.
    '---------------------------------------------------------------------------------------
    Public Sub PrzydzielKomorkiRzutomPomocniczym()
        ' Both maps are cleared so that each call rebuilds its assignments from scratch and no
        ' cell from a previous run stays reserved.
        _komorkiRzutowPomocniczych.Clear()
        _komorkiPrzeniesionychPrzekrojow.Clear()
        ' The base occupancy is read before any aux name is added to ListaWidokow, so it reflects
        ' only the fixed standard views.
        Dim okupowaneBazowo As HashSet(Of String) = PobierzZajeteKomorkiStandardowe()
        If _rzutyPomocnicze.Count = 0 Then
            ' With no aux views, only the section placement runs, and it receives Nothing in place
            ' of a plan.
            PrzydzielPrzekrojADoLepszejKomorki(Nothing, okupowaneBazowo)
        Else
            Dim auxViews As New List(Of Inventor.DrawingView)()
            For Each viewAux As Inventor.DrawingView In _rzutyPomocnicze
                If Not viewAux Is Nothing Then auxViews.Add(viewAux)
            Next
            ' If every entry was Nothing, the method returns with both maps empty and the section
            ' placement is not run.
            If auxViews.Count = 0 Then Exit Sub
            ' The search visits every ordered choice of distinct free cells. With n free
            ' candidates and k views that is n!/(n-k)! complete plans, so the work grows quickly
            ' as k grows.
            Dim bestPlan As Dictionary(Of String, String) =
                ZnajdzNajbardziejKompaktowyPlanAux(auxViews, okupowaneBazowo)
            For Each aux As Inventor.DrawingView In auxViews
                ' Views missing from the plan get no cell. This happens when no complete plan
                ' existed, for example when there are more aux views than free candidate cells.
                If Not bestPlan.ContainsKey(aux.Name) Then Continue For
                Dim przydzielonaKomorka As String = bestPlan(aux.Name)
                _komorkiRzutowPomocniczych(aux.Name) = przydzielonaKomorka
                ' Adding the aux name marks it as a managed view. The Contains check keeps
                ' repeated runs from adding duplicates.
                If Not ListaWidokow.Contains(aux.Name) Then ListaWidokow.Add(aux.Name)
                Dim parentName As String = ""
                If _rodziceRzutowPomocniczych.ContainsKey(aux.Name) Then parentName = _rodziceRzutowPomocniczych(aux.Name)
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX CELL RESERVED | view=" & aux.Name & " | parent=" & If(String.IsNullOrWhiteSpace(parentName), "-", parentName) & " | cell=" & przydzielonaKomorka)
            Next
            ' The section placement receives the chosen aux plan together with the base occupancy.
            PrzydzielPrzekrojADoLepszejKomorki(bestPlan, okupowaneBazowo)
        End If
    End Sub

    ''' <summary>
    ''' Maps fixed standard view names to grid cells. For example, "WIDOK1" occupies C2 and "A"
    ''' occupies C4. The set ignores case, which matches the comparer used by the search.
    ''' </summary>
    Private Function PobierzZajeteKomorkiStandardowe() As HashSet(Of String)
        Dim zajete As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If ListaWidokow.Contains("B") Then zajete.Add("A2")
        If ListaWidokow.Contains("WIDOK LEWY") Then zajete.Add("B2")
        If ListaWidokow.Contains("WIDOK GÓRA") Then zajete.Add("C1")
        If ListaWidokow.Contains("WIDOK1") Then zajete.Add("C2")
        If ListaWidokow.Contains("WIDOK DÓŁ") Then zajete.Add("C3")
        If ListaWidokow.Contains("A") Then zajete.Add("C4")
        If ListaWidokow.Contains("WIDOK PRAWY") Then zajete.Add("D2")
        Return zajete
    End Function

    ''' <summary>
    ''' Seeds the search. bestScore starts at Double.MaxValue, so the first complete plan with a
    ''' finite score is taken. If no branch reaches a full assignment, the returned dictionary is
    ''' empty.
    ''' </summary>
    Private Function ZnajdzNajbardziejKompaktowyPlanAux(ByVal auxViews As List(Of Inventor.DrawingView),
ByVal occupiedBase As HashSet(Of String)) As Dictionary(Of String, String)
        Dim bestPlan As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim currentPlan As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' A copy is used so the search can add and remove cells without changing the caller's base
        ' set.
        Dim occupiedNow As New HashSet(Of String)(occupiedBase, StringComparer.OrdinalIgnoreCase)
        Dim bestScore As Double = Double.MaxValue
        Dim allCells As List(Of String) = WszystkieKomorkiAuxDoTestu()
        SzukajPlanuAux(0, auxViews, allCells, occupiedBase, occupiedNow, currentPlan, bestPlan,
    bestScore)
        Return bestPlan
    End Function

    ''' <summary>
    ''' Depth-first backtracking: depth index assigns one cell to auxViews(index). When index passes
    ''' the end, the current full assignment is scored.
    ''' </summary>
    Private Sub SzukajPlanuAux(ByVal index As Integer,
ByVal auxViews As List(Of Inventor.DrawingView),
ByVal allCells As List(Of String),
ByVal occupiedBase As HashSet(Of String),
ByVal occupiedNow As HashSet(Of String),
ByVal currentPlan As Dictionary(Of String, String),
ByVal bestPlan As Dictionary(Of String, String),
ByRef bestScore As Double)
        If index >= auxViews.Count Then
            Dim score As Double = PoliczKosztPlanuAux(occupiedBase, currentPlan)
            ' Strict less-than keeps the first plan found on a tie, so candidate order in
            ' WszystkieKomorkiAuxDoTestu decides ties.
            If score < bestScore Then
                bestScore = score
                ' currentPlan keeps changing during backtracking, so the best plan is stored as a
                ' copy, not a reference.
                bestPlan.Clear()
                For Each kvp As KeyValuePair(Of String, String) In currentPlan
                    bestPlan(kvp.Key) = kvp.Value
                Next
            End If
            Exit Sub
        End If
        Dim aux As Inventor.DrawingView = auxViews(index)
        ' A Nothing entry moves to the next depth without taking a cell.
        If aux Is Nothing Then
            SzukajPlanuAux(index + 1, auxViews, allCells, occupiedBase, occupiedNow, currentPlan,
    bestPlan, bestScore)
            Exit Sub
        End If
        ' If every candidate is occupied at this depth, nothing recurses and this branch produces
        ' no plan.
        For Each cell As String In allCells
            If occupiedNow.Contains(cell) Then Continue For
            currentPlan(aux.Name) = cell
            occupiedNow.Add(cell)
            SzukajPlanuAux(index + 1, auxViews, allCells, occupiedBase, occupiedNow, currentPlan,
    bestPlan, bestScore)
            ' The cell and the entry are undone after returning, so the next candidate at this
            ' depth sees the state from before this choice.
            occupiedNow.Remove(cell)
            currentPlan.Remove(aux.Name)
        Next
    End Sub

    ''' <summary>
    ''' Weighted cost of a full plan. Weights step down by orders of magnitude: row span, new rows,
    ''' column C use, bounding area, column span, distinct columns, new columns, column preference,
    ''' row preference. Example: base {C1,C2,C3}. B2 costs 3e6+6e5+3e4+1e4+3e3 = 3,673,000. C4 costs
    ''' 4e6+7e5+6e5+4e5+3e4+1e4+1e5+400 = 5,840,400. B1 ties B2, and B2 wins because it comes first.
    ''' </summary>
    Private Function PoliczKosztPlanuAux(ByVal occupiedBase As HashSet(Of String),
ByVal plan As Dictionary(Of String, String)) As Double
        Dim occupiedAll As New HashSet(Of String)(occupiedBase, StringComparer.OrdinalIgnoreCase)
        For Each kvp As KeyValuePair(Of String, String) In plan
            occupiedAll.Add(kvp.Value)
        Next
        Dim minCol As Integer = Integer.MaxValue
        Dim maxCol As Integer = Integer.MinValue
        Dim minRow As Integer = Integer.MaxValue
        Dim maxRow As Integer = Integer.MinValue
        Dim baseCols As New HashSet(Of Integer)()
        Dim baseRows As New HashSet(Of Integer)()
        Dim planCols As New HashSet(Of Integer)()
        Dim planRows As New HashSet(Of Integer)()
        ' Base columns and rows are collected separately so that plan cells can later be judged as
        ' opening a new column or row.
        For Each cell As String In occupiedBase
            Dim colIndex As Integer = IndeksKolumnyAux(cell)
            Dim rowIndex As Integer = NumerWierszaAux(cell)
            ' Keys that do not parse return -1 and are left out of every measure.
            If colIndex <= 0 OrElse rowIndex <= 0 Then Continue For
            baseCols.Add(colIndex)
            baseRows.Add(rowIndex)
        Next
        Dim emptyCount As Integer = 0
        Dim colPreference As Double = 0.0
        Dim rowPreference As Double = 0.0
        For Each kvp As KeyValuePair(Of String, String) In plan
            Dim colIndex As Integer = IndeksKolumnyAux(kvp.Value)
            Dim rowIndex As Integer = NumerWierszaAux(kvp.Value)
            If colIndex <= 0 OrElse rowIndex <= 0 Then Continue For
            planCols.Add(colIndex)
            planRows.Add(rowIndex)
            ' Column index 3 is C. emptyCount counts aux cells placed there and adds the 600000
            ' penalty per cell.
            If colIndex = 3 Then emptyCount += 1
            colPreference += PreferencjaKolumnyAux(colIndex)
            ' Rows already used by standard views add nothing here, so reusing them is preferred.
            rowPreference += PreferencjaWierszaAux(rowIndex, baseRows)
        Next
        For Each cell As String In occupiedAll
            Dim colIndex As Integer = IndeksKolumnyAux(cell)
            Dim rowIndex As Integer = NumerWierszaAux(cell)
            If colIndex <= 0 OrElse rowIndex <= 0 Then Continue For
            minCol = Math.Min(minCol, colIndex)
            maxCol = Math.Max(maxCol, colIndex)
            minRow = Math.Min(minRow, rowIndex)
            maxRow = Math.Max(maxRow, rowIndex)
        Next
        ' No valid cell at all yields MaxValue, which can never beat the initial bestScore under
        ' the strict comparison.
        If minCol = Integer.MaxValue Then Return Double.MaxValue
        Dim spanCols As Integer = maxCol - minCol + 1
        Dim spanRows As Integer = maxRow - minRow + 1
        Dim area As Integer = spanCols * spanRows

        Dim newCols As Integer = 0
        For Each colIndex As Integer In planCols
            If Not baseCols.Contains(colIndex) Then
                newCols += 1
            End If
        Next

        Dim newRows As Integer = 0
        For Each rowIndex As Integer In planRows
            If Not baseRows.Contains(rowIndex) Then
                newRows += 1
            End If
        Next

        ' Because each weight is multiplied by a count, a large lower term can in principle
        ' outweigh a higher one. The order is therefore strong but not strictly lexicographic.
        Dim score As Double = 0.0
        score += spanRows * 1000000.0
        score += newRows * 700000.0 ' kazda NOWA warstwa wierszy mocno kosztuje
        score += emptyCount * 600000.0 ' aux w kolumnie C mocno kosztuje
        score += area * 100000.0
        score += spanCols * 30000.0
        score += planCols.Count * 10000.0
        score += newCols * 3000.0
        score += colPreference * 100.0
        score += rowPreference * 10.0
        Return score
    End Function

    ''' <summary>
    ''' Ranks columns B, A, D, then C. Any other index costs 5000.
    ''' </summary>
    Private Function PreferencjaKolumnyAux(ByVal colIndex As Integer) As Double
        Select Case colIndex
            Case 2 : Return 0.0
            Case 1 : Return 10.0
            Case 4 : Return 30.0
            Case 3 : Return 1000.0 ' kolumna C najbardziej odpychana
            Case Else : Return 5000.0
        End Select
    End Function

    Private Function PreferencjaWierszaAux(ByVal rowIndex As Integer,
ByVal baseRows As HashSet(Of Integer)) As Double
        ' Nowa warstwa wierszy jest dużo droższa niż wykorzystanie już istniejących wierszy bazowych.
        If baseRows IsNot Nothing AndAlso baseRows.Contains(rowIndex) Then Return 0.0
        ' Used only for rows outside the base set: row 2 is cheapest, then 1, 3 and 4. Any other
        ' row costs 100.
        Select Case rowIndex
            Case 2 : Return 5.0
            Case 1 : Return 10.0
            Case 3 : Return 20.0
            Case 4 : Return 40.0
            Case Else : Return 100.0
        End Select
    End Function

    ''' <summary>
    ''' Fifteen candidates are listed and C2 is never offered. The list order fixes the search order
    ''' and therefore which plan wins a tie.
    ''' </summary>
    Private Function WszystkieKomorkiAuxDoTestu() As List(Of String)
        Return New List(Of String) From {
            "B2", "B1", "B3", "B4",
            "A2", "A1", "A3", "A4",
            "D2", "D1", "D3", "D4",
            "C3", "C4", "C1"
        }
    End Function

    ''' <summary>
    ''' Reads only the first character, without regard to case. For example, "d3" returns 4 and "E1"
    ''' returns -1.
    ''' </summary>
    Private Function IndeksKolumnyAux(ByVal cellKey As String) As Integer
        If String.IsNullOrWhiteSpace(cellKey) Then Return -1
        Select Case cellKey.Substring(0, 1).ToUpperInvariant()
            Case "A" : Return 1
            Case "B" : Return 2
            Case "C" : Return 3
            Case "D" : Return 4
            Case Else : Return -1
        End Select
    End Function
    ''' <summary>
    ''' Parses everything after the first character. For example, "B12" gives 12, while "B" or "Bx"
    ''' gives -1.
    ''' </summary>
    Private Function NumerWierszaAux(ByVal cellKey As String) As Integer
        If String.IsNullOrWhiteSpace(cellKey) OrElse cellKey.Length < 2 Then Return -1
        Dim rowValue As Integer = -1
        If Integer.TryParse(cellKey.Substring(1), rowValue) Then Return rowValue
        Return -1
    End Function

    ' ===========================
    ' ZASTOSOWANIE SKALI NA WIDOKI AUX, KTÓRE W ZASADZIE ZASTEPUJA WIDOKI
    ' A ICH SKALA MOZE BYC ROZNA
    ' ===========================
    Public Sub ZastosujSkaleRzutowPomocniczych(ByVal skala As String)
        ' A blank scale leaves every aux view unchanged. A failure on one view is swallowed, so
        ' the others still get the scale.
        If String.IsNullOrWhiteSpace(skala) Then Exit Sub
        For Each viewAux As Inventor.DrawingView In _rzutyPomocnicze
            Try
                viewAux.ScaleString = skala
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Depends on the cell map filled by PrzydzielKomorkiRzutomPomocniczym. Entries whose cell has
    ''' no centre, or whose view is not found on _oSheet by name, are skipped.
    ''' </summary>
    Private Sub PrzesunRzutyPomocniczeNaPozycje(ByVal srodkiKomorek As Dictionary(Of String, Inventor.Point2d))
        If srodkiKomorek Is Nothing Then Exit Sub
        For Each kvp As KeyValuePair(Of String, String) In _komorkiRzutowPomocniczych
            If Not srodkiKomorek.ContainsKey(kvp.Value) Then Continue For
            Dim viewAux As Inventor.DrawingView = ZnajdzWidokPoNazwie(_oSheet, kvp.Key)
            If viewAux Is Nothing Then Continue For
            Try
                viewAux.Position = srodkiKomorek(kvp.Value)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Counts upward from indexStart, raised to at least 1, until a name is unused. For example,
    ''' with AUX 1 and AUX 2 on the sheet and a start of 1, it returns "AUX 3".
    ''' </summary>
    Private Function PobierzWolnaNazweAux(ByVal indexStart As Integer) As String
        Dim idx As Integer = Math.Max(1, indexStart)
        Do
            Dim name As String = "AUX " & idx.ToString()
            If ZnajdzWidokPoNazwie(_oSheet, name) Is Nothing Then Return name
            idx += 1
        Loop
    End Function

    Private Sub PrzerwijWyrownanieWidoku(ByVal view As Inventor.DrawingView)
        If view Is Nothing Then Exit Sub
        Try
            ' The property is written only when it is currently True. Any error from Inventor is
            ' ignored.
            If view.Aligned Then view.Aligned = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the diagonal of the curve's 2D range box rather than its arc length. For a segment
    ''' from (0,0) to (3,4) the box diagonal is 5. Any error gives 0.
    ''' </summary>
    Private Function DlugoscKrzywej2D(ByVal curve As Inventor.DrawingCurve) As Double
        Try
            Dim box As Inventor.Box2d = curve.Evaluator2D.RangeBox
            Dim dx As Double = box.MaxPoint.X - box.MinPoint.X
            Dim dy As Double = box.MaxPoint.Y - box.MinPoint.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Picks two candidate positions, one from the outer-normal direction and one opposite it. It
    ''' test-builds a view at each and creates the real view at the better position. The real view
    ''' is re-scored, and if it falls below 0.2 it is deleted and Nothing is returned.
    ''' angleToleranceDeg is not read here.
    ''' </summary>
    Private Function UtworzAuxPoStronieZewnetrznej(ByVal parentView As Inventor.DrawingView,
ByVal orientationEdge As Inventor.DrawingCurve,
ByVal outerNormal As Inventor.UnitVector,
ByVal faceCenter As Inventor.Point,
ByVal auxName As String,
ByVal angleToleranceDeg As Double,
ByVal tg As Inventor.TransientGeometry) As Inventor.DrawingView
        If parentView Is Nothing OrElse orientationEdge Is Nothing OrElse outerNormal Is Nothing Then
            Return Nothing
        End If
        Dim pOuter As Inventor.Point2d = Nothing
        Dim pInner As Inventor.Point2d = Nothing
        ' In the fallback, both points lie on the perpendicular of the edge without knowing which
        ' side is outside. The side test alone then picks the side.
        If Not PobierzPunktyAuxWgNormalnejZewnetrznej(parentView, orientationEdge, faceCenter, outerNormal, tg, pOuter, pInner) Then
            ' Fallback: jak coś pójdzie nie tak z wektorami, robimy stary wariant po obu stronach.
            If Not PobierzDwaPunktyPoStronachKrawedzi(parentView, orientationEdge, tg, pOuter, pInner) Then
                Return Nothing
            End If
        End If
        ' Each test builds and deletes a full temporary view, so one aux costs three view builds.
        Dim scoreOuter As Double = TestujStroneAux(parentView, orientationEdge, pOuter, outerNormal, auxName & "_TMP_OUT")
        Dim scoreInner As Double = TestujStroneAux(parentView, orientationEdge, pInner, outerNormal, auxName & "_TMP_IN")
        If RoboLog.ENABLE_VIEW_DELETE_LOG Then
            LogViewDelete("AUX SIDE SCORE | " & auxName & " | outer=" & Math.Round(scoreOuter, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) &
" | inner=" & Math.Round(scoreInner, 3).ToString(System.Globalization.CultureInfo.InvariantCulture))
        End If
        ' The score is a cosine, so 0.2 rejects angles wider than about 78 degrees between the
        ' camera and the outer normal. The failure value -999999 is also rejected.
        If scoreOuter < 0.2 AndAlso scoreInner < 0.2 Then
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX SIDE NO VALID VIEW | " & auxName &
         " | outer=" & Math.Round(scoreOuter, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) &
         " | inner=" & Math.Round(scoreInner, 3).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
            Return Nothing
        End If
        ' On equal scores, the outer point is chosen.
        Dim chosenPoint As Inventor.Point2d = If(scoreOuter >= scoreInner, pOuter, pInner)
        Dim sideName As String = If(scoreOuter >= scoreInner, "outer", "inner")
        Try
            Dim auxView As Inventor.DrawingView =
            _oSheet.DrawingViews.AddAuxiliaryView(parentView,
               orientationEdge,
               chosenPoint,
               DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle,
               parentView.ScaleString,
               True,
               auxName)
            CzekajNaAktualizacjeWidoku(auxView, auxName, 120.0)
            ' The created view is re-scored because its camera may differ from what the test at
            ' the same point predicted.
            Dim finalScore As Double = ScoreWidokuDlaNormalnejZewnetrznej(auxView, outerNormal)
            If finalScore < 0.2 Then
                If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("AUX SIDE FINAL FAIL | view=" & auxName &
             " | side=" & sideName &
             " | score=" & Math.Round(finalScore, 3).ToString(System.Globalization.CultureInfo.InvariantCulture))
                End If
                Try : auxView.Delete() : Catch : End Try
                Return Nothing
            End If
            ' Only views that are kept get a marker, and DosunOznaczeniaRzutowPomocniczych later
            ' walks those markers.
            ZarejestrujOznaczenieAuxDoDosuniecia(auxName, parentView, orientationEdge)
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX SIDE KEEP | view=" & auxName &
         " | side=" & sideName &
         " | score=" & Math.Round(finalScore, 3).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
            Return auxView
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX SIDE FINAL FAIL | " & auxName & " | " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Sub ZarejestrujOznaczenieAuxDoDosuniecia(ByVal auxName As String,
                                 ByVal parentView As Inventor.DrawingView,
                                 ByVal orientationEdge As Inventor.DrawingCurve)
        Try
            ' Without a parent or edge there is nothing to offset against, so nothing is
            ' registered.
            If parentView Is Nothing OrElse orientationEdge Is Nothing Then Exit Sub
            _auxMarkeryDoDosuniecia.Add(New AuxMarkerDoDosuniecia() With {
        .AuxName = auxName,
        .ParentView = parentView,
        .OrientationEdge = orientationEdge
    })
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX MARK REGISTER | " & auxName & " | parent=" & parentView.Name)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the outer-normal score of a throwaway aux view placed at point, or -999999 if
    ''' creation fails. The Finally block tries to delete the view on both paths.
    ''' </summary>
    Private Function TestujStroneAux(ByVal parentView As Inventor.DrawingView,
      ByVal orientationEdge As Inventor.DrawingCurve,
      ByVal point As Inventor.Point2d,
      ByVal outerNormal As Inventor.UnitVector,
      ByVal tempName As String) As Double
        Dim tempAux As Inventor.DrawingView = Nothing
        Try
            tempAux = _oSheet.DrawingViews.AddAuxiliaryView(parentView,
                        orientationEdge,
                        point,
                        DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle,
                        parentView.ScaleString,
                        True,
                        tempName)
            CzekajNaAktualizacjeWidoku(tempAux, tempName, 120.0)
            Dim score As Double = ScoreWidokuDlaNormalnejZewnetrznej(tempAux, outerNormal)
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX SIDE TEST | view=" & tempName & " | score=" & Math.Round(score, 3).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
            Return score
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX SIDE TEST FAIL | " & tempName & " | " & ex.Message)
            Return -999999.0
        Finally
            Try
                If Not tempAux Is Nothing Then tempAux.Delete()
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Projects the face centre and the centre plus the unit normal into sheet space, and their
    ''' difference gives the normal's 2D direction. Points are set at the edge midpoint plus or
    ''' minus that direction times the offset. Example: a 20×12 view gives offset 28, so with
    ''' direction (1,0) and midpoint (50,30), outer is (78,30) and inner is (22,30).
    ''' </summary>
    Private Function PobierzPunktyAuxWgNormalnejZewnetrznej(ByVal parentView As Inventor.DrawingView,
ByVal orientationEdge As Inventor.DrawingCurve,
ByVal faceCenter As Inventor.Point,
ByVal outerNormal As Inventor.UnitVector,
ByVal tg As Inventor.TransientGeometry,
ByRef pOuter As Inventor.Point2d,
ByRef pInner As Inventor.Point2d) As Boolean
        Try
            If faceCenter Is Nothing OrElse outerNormal Is Nothing Then Return False
            Dim ev2d As Inventor.Curve2dEvaluator = orientationEdge.Evaluator2D
            Dim sMin As Double()
            Dim sMax As Double()
            ReDim sMin(1)
            ReDim sMax(1)
            ' Uses the midpoint between the curve's endpoints. For an arc that is the chord
            ' midpoint, not a point on the arc.
            ev2d.GetEndPoints(sMin, sMax)
            Dim midX As Double = (sMin(0) + sMax(0)) / 2.0
            Dim midY As Double = (sMin(1) + sMax(1)) / 2.0
            Dim faceSheetPt As Inventor.Point2d = parentView.ModelToSheetSpace(faceCenter)
            Dim outerPointModel As Inventor.Point =
        tg.CreatePoint(faceCenter.X + outerNormal.X,
               faceCenter.Y + outerNormal.Y,
               faceCenter.Z + outerNormal.Z)
            Dim outerSheetPt As Inventor.Point2d = parentView.ModelToSheetSpace(outerPointModel)
            Dim dirX As Double = outerSheetPt.X - faceSheetPt.X
            Dim dirY As Double = outerSheetPt.Y - faceSheetPt.Y
            Dim dirLen As Double = Math.Sqrt(dirX * dirX + dirY * dirY)
            ' A normal almost parallel to the parent's view direction projects to near-zero
            ' length. Returning False then switches the caller to the perpendicular fallback.
            If dirLen <= 0.000001 Then Return False
            dirX /= dirLen
            dirY /= dirLen
            Dim offset As Double = Math.Max(parentView.Width, parentView.Height) + 8.0
            pOuter = tg.CreatePoint2d(midX + dirX * offset, midY + dirY * offset)
            pInner = tg.CreatePoint2d(midX - dirX * offset, midY - dirY * offset)
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX SIDE VECTOR | parent=" & parentView.Name &
         " | vx=" & Math.Round(dirX, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) &
         " | vy=" & Math.Round(dirY, 3).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
            Return True
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("AUX SIDE VECTOR FAIL | " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' viewDir points from eye to target, so negating the dot product gives 1 when the camera sits
    ''' on the outer side looking straight at the face. It gives -1 from directly behind the face,
    ''' and -999999 when either vector is missing.
    ''' </summary>
    Private Function ScoreWidokuDlaNormalnejZewnetrznej(ByVal view As Inventor.DrawingView, ByVal outerNormal As Inventor.UnitVector) As Double
        Try
            Dim viewDir As Inventor.UnitVector = PobierzKierunekPatrzeniaWidokuLocal(view)
            If viewDir Is Nothing OrElse outerNormal Is Nothing Then Return -999999.0
            Return -viewDir.AsVector().DotProduct(outerNormal.AsVector())
        Catch
            Return -999999.0
        End Try
    End Function

    ''' <summary>
    ''' Rotates the edge direction by 90 degrees to (-dy, dx) and offsets both ways from the
    ''' midpoint. Example: edge (0,0)–(10,0) on a 20×12 view gives p1 (5,28) and p2 (5,-28).
    ''' Zero-length edges return False.
    ''' </summary>
    Private Function PobierzDwaPunktyPoStronachKrawedzi(ByVal parentView As Inventor.DrawingView,
ByVal orientationEdge As Inventor.DrawingCurve,
ByVal tg As Inventor.TransientGeometry,
ByRef p1 As Inventor.Point2d,
ByRef p2 As Inventor.Point2d) As Boolean
        Try
            Dim ev2d As Inventor.Curve2dEvaluator = orientationEdge.Evaluator2D
            Dim sMin As Double()
            Dim sMax As Double()
            ReDim sMin(1)
            ReDim sMax(1)
            ev2d.GetEndPoints(sMin, sMax)
            Dim midX As Double = (sMin(0) + sMax(0)) / 2.0
            Dim midY As Double = (sMin(1) + sMax(1)) / 2.0
            Dim dirX As Double = sMax(0) - sMin(0)
            Dim dirY As Double = sMax(1) - sMin(1)
            Dim dirLen As Double = Math.Sqrt(dirX * dirX + dirY * dirY)
            If dirLen <= 0.000001 Then Return False
            dirX /= dirLen
            dirY /= dirLen
            Dim nx As Double = -dirY
            Dim ny As Double = dirX
            Dim offset As Double = Math.Max(parentView.Width, parentView.Height) + 8.0
            p1 = tg.CreatePoint2d(midX + nx * offset, midY + ny * offset)
            p2 = tg.CreatePoint2d(midX - nx * offset, midY - ny * offset)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the unit vector from camera eye to target, or Nothing when the camera is missing,
    ''' the distance is under 1e-6, or an error occurs.
    ''' </summary>
    Private Function PobierzKierunekPatrzeniaWidokuLocal(ByVal view As Inventor.DrawingView) As Inventor.UnitVector
        Try
            Dim cam As Inventor.Camera = view.Camera
            If cam Is Nothing OrElse cam.Eye Is Nothing OrElse cam.Target Is Nothing Then Return Nothing
            Dim v As Inventor.Vector = cam.Eye.VectorTo(cam.Target)
            If v Is Nothing OrElse v.Length <= 0.000001 Then Return Nothing
            Return v.AsUnitVector()
        Catch
            Return Nothing
        End Try
    End Function

    ' Szybka diagnoza: krawędź DrawingCurve jest przydatna tylko wtedy, gdy za nią stoi SketchLine,
    ' bo dopiero z niej umiemy zsynchronizować formę/wymiar 3D do formy 2D.
    Private Function CzyDrawingCurveJestSketchLine(ByVal curve As DrawingCurve) As Boolean
        ' Any exception while resolving the sketch line is reported as False.
        Try
            If curve Is Nothing Then Return False
            Return Not PobierzSketchLineZDrawingCurve(curve) Is Nothing
        Catch
            Return False
        End Try
    End Function

    ' --- F4 do logu ---
    Private Function F4(ByVal value As Double) As String
        ' Rounds to four decimals with invariant culture and drops trailing zeros. For example,
        ' 1.50000 becomes "1.5" and 2.0 becomes "2".
        Return Math.Round(value, 4).ToString("0.####", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Applies the offset, 2.0 by default, to each registered marker in registration order. The Try
    ''' wraps the whole loop, so an exception stops the markers after it.
    ''' </summary>
    Private Sub DosunOznaczeniaRzutowPomocniczych(Optional ByVal offsetCm As Double = 2.0)
        Try
            For Each item As AuxMarkerDoDosuniecia In _auxMarkeryDoDosuniecia
                UstawDystansOznaczeniaAux(item.AuxName, item.ParentView, item.OrientationEdge, offsetCm)
            Next
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX MARK OFFSET ALL FAIL | " & ex.Message)
            End If
        End Try
    End Sub

End Class
