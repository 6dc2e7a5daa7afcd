' Builds dimensioned sketches for section lines on drawing views, picks starting positions for
' section views, adds shaded projected views scaled to fit a target box, and decides which views
' to delete. Sketch builders convert sheet points into a view sketch, connect and constrain the
' segments, and add two-point dimensions; on error they remove the sketch.
' KasujDublowaneWidokiRzuty only adds names to the shared DoUsuniecia set.
' FinalizujUsuwanieWidokow must run afterwards: it removes protected names from that set, deletes
' the remaining views and rebuilds ListaWidokow from the sheet. Logging happens only when
' ENABLE_VIEW_DELETE_LOG is set.
Imports System.Globalization

Partial Public Class UtworzWidoki

    Private Function CreateDimensionedSectionSketchAB(
    baseView As Inventor.DrawingView,
    sectionPoints As List(Of Inventor.Point2d),
    axis As SectionBuildAxis,
    sectionName As String
) As Inventor.DrawingSketch

        ' Without a base view there is nothing to attach a sketch to, so the caller gets Nothing
        ' and no fallback is tried.
        If baseView Is Nothing Then Return Nothing

        ' A null list or one with fewer than three points cannot form two segments, so it is
        ' passed unchanged to CreateSectionSketch.
        If sectionPoints Is Nothing OrElse sectionPoints.Count < 3 Then
            Return CreateSectionSketch(baseView, sectionPoints)
        End If

        Dim tg = _inventor.TransientGeometry
        Dim oSketch As Inventor.DrawingSketch = Nothing
        ' This flag tells the Catch block whether the sketch is still in edit mode and needs
        ' ExitEdit before it is deleted.
        Dim sketchEditStarted As Boolean = False

        Try
            oSketch = baseView.Sketches.Add()
            oSketch.Edit()
            sketchEditStarted = True

            ' 1. Punkty łamanej: arkusz -> szkic.
            Dim sketchPoints As New List(Of Inventor.Point2d)

            For Each pt As Inventor.Point2d In sectionPoints
                ' Section points come in sheet coordinates, but the sketch geometry needs sketch
                ' space, so each point is converted through this sketch.
                sketchPoints.Add(oSketch.SheetToSketchSpace(pt))
            Next

            ' 2. Obrys przekroju.
            Dim sectionLines As New List(Of Inventor.SketchLine)

            ' N points give N-1 segments. For example, four points give three lines: 0-1, 1-2 and
            ' 2-3.
            For i As Integer = 0 To sketchPoints.Count - 2
                Dim line = oSketch.SketchLines.AddByTwoPoints(sketchPoints(i), sketchPoints(i + 1))

                If sectionLines.Count > 0 Then
                    ' Merging the previous end point with the new start point joins the segments
                    ' into one connected polyline, so solving the sketch cannot pull the corners
                    ' apart.
                    sectionLines(sectionLines.Count - 1).EndSketchPoint.Merge(line.StartSketchPoint)
                End If

                sectionLines.Add(line)
            Next

            ' This guard makes sure both a first and a last line exist for the two dimensions
            ' below.
            If sectionLines.Count < 2 Then
                Throw New InvalidOperationException("Łamana przekroju ma mniej niż dwie linie.")
            End If

            ' 3. Więzy: każda linia odpowiednio pionowa/pozioma.
            For Each sectionLine As Inventor.SketchLine In sectionLines
                ' Direction is judged from the sketch-space deltas with a 0.000001 tolerance, so
                ' rounding left by the coordinate conversion still counts as axis-aligned.
                Dim dX = Math.Abs(sectionLine.EndSketchPoint.Geometry.X - sectionLine.StartSketchPoint.Geometry.X)
                Dim dY = Math.Abs(sectionLine.EndSketchPoint.Geometry.Y - sectionLine.StartSketchPoint.Geometry.Y)

                ' Vertical is tested first, so a zero-length segment gets a vertical constraint.
                ' For example, (2,1)->(2,5) gives dX=0 and a vertical constraint, while
                ' (0,3)->(4,3) gives dY=0 and a horizontal one.
                If dX <= 0.000001 Then
                    oSketch.GeometricConstraints.AddVertical(sectionLine, True)
                ElseIf dY <= 0.000001 Then
                    oSketch.GeometricConstraints.AddHorizontal(sectionLine, True)
                Else
                    Throw New InvalidOperationException("Generator przekroju przekazał odcinek skośny.")
                End If
            Next

            ' Only the inner lines are grounded, so the first and last lines stay free for their
            ' dimensions. With four lines, indexes 1 and 2 are grounded; with exactly two lines
            ' the loop runs 1 To 0 and grounds nothing.
            For i As Integer = 1 To sectionLines.Count - 2
                oSketch.GeometricConstraints.AddGround(sectionLines(i))
            Next

            ' 4. Wymiary tylko od strony rzutu:
            ' - linia startowa,
            ' - linia końcowa.
            Dim firstSectionLine As Inventor.SketchLine = sectionLines(0)
            ' The two dimensions go only on the end segments, on the side facing the projection.
            Dim lastSectionLine As Inventor.SketchLine = sectionLines(sectionLines.Count - 1)

            Dim firstDimension As Inventor.TwoPointDistanceDimConstraint
            Dim lastDimension As Inventor.TwoPointDistanceDimConstraint

            ' The axis decides the dimension direction and the text side. The text sits 0.5 sketch
            ' units beside the segment: below or left for the first line, above or right for the
            ' last.
            Select Case axis

                Case SectionBuildAxis.X
                    ' Przekrój A–B: wymiary poziome.

                    Dim firstDimensionPoint As Inventor.Point2d =
                        tg.CreatePoint2d(
                            (firstSectionLine.StartSketchPoint.Geometry.X + firstSectionLine.EndSketchPoint.Geometry.X) / 2.0,
                            firstSectionLine.StartSketchPoint.Geometry.Y - 0.5
                        )

                    ' For example, a first line from (0,0) to (3,0) gets its text at (1.5,-0.5).
                    ' The final False asks for a driving dimension rather than a driven one.
                    firstDimension = oSketch.DimensionConstraints.AddTwoPointDistance(
                        firstSectionLine.StartSketchPoint,
                        firstSectionLine.EndSketchPoint,
                        Inventor.DimensionOrientationEnum.kHorizontalDim,
                        firstDimensionPoint,
                        False
                    )

                    Dim lastDimensionPoint As Inventor.Point2d =
                        tg.CreatePoint2d(
                            (lastSectionLine.StartSketchPoint.Geometry.X + lastSectionLine.EndSketchPoint.Geometry.X) / 2.0,
                            lastSectionLine.StartSketchPoint.Geometry.Y + 0.5
                        )

                    lastDimension = oSketch.DimensionConstraints.AddTwoPointDistance(
                        lastSectionLine.StartSketchPoint,
                        lastSectionLine.EndSketchPoint,
                        Inventor.DimensionOrientationEnum.kHorizontalDim,
                        lastDimensionPoint,
                        False
                    )

                ' The Y case mirrors the X case, with vertical dimensions and text shifted along
                ' X. A last line from (5,2) to (5,6) gets its text at (5.5,4).
                Case SectionBuildAxis.Y
                    ' Przekrój C–F: wymiary pionowe.

                    Dim firstDimensionPoint As Inventor.Point2d =
                        tg.CreatePoint2d(
                            firstSectionLine.StartSketchPoint.Geometry.X - 0.5,
                            (firstSectionLine.StartSketchPoint.Geometry.Y + firstSectionLine.EndSketchPoint.Geometry.Y) / 2.0
                        )

                    firstDimension = oSketch.DimensionConstraints.AddTwoPointDistance(
                        firstSectionLine.StartSketchPoint,
                        firstSectionLine.EndSketchPoint,
                        Inventor.DimensionOrientationEnum.kVerticalDim,
                        firstDimensionPoint,
                        False
                    )

                    Dim lastDimensionPoint As Inventor.Point2d =
                        tg.CreatePoint2d(
                            lastSectionLine.StartSketchPoint.Geometry.X + 0.5,
                            (lastSectionLine.StartSketchPoint.Geometry.Y + lastSectionLine.EndSketchPoint.Geometry.Y) / 2.0
                        )

                    lastDimension = oSketch.DimensionConstraints.AddTwoPointDistance(
                        lastSectionLine.StartSketchPoint,
                        lastSectionLine.EndSketchPoint,
                        Inventor.DimensionOrientationEnum.kVerticalDim,
                        lastDimensionPoint,
                        False
                    )

                Case Else
                    ' Any other axis value is rejected here, which sends control to the Catch
                    ' block and its undimensioned fallback.
                    Throw New InvalidOperationException("Nieobsługiwana oś przekroju.")

            End Select

            ' The sketch is solved after all merges, constraints and dimensions exist, so the
            ' geometry matches them before edit mode closes.
            oSketch.Solve()

            If ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete(
                    "SECTION AB SKETCH DIMENSIONED | " &
                    "view=" & sectionName &
                    " | axis=" & axis.ToString() &
                    " | points=" & sketchPoints.Count.ToString() &
                    " | lines=" & sectionLines.Count.ToString() &
                    " | dimensions=2"
                )
            End If

            ' The flag is cleared as soon as edit mode is closed.
            oSketch.ExitEdit()
            sketchEditStarted = False

            Return oSketch

        Catch ex As Exception
            If ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete(
                    "SECTION AB SKETCH DIMENSIONED FAIL | " &
                    "view=" & sectionName &
                    " | axis=" & axis.ToString() &
                    " | error=" & ex.Message
                )
            End If

            ' Cleanup errors are swallowed on purpose, so a failed ExitEdit or Delete cannot stop
            ' the fallback sketch from being built.
            If sketchEditStarted Then
                Try
                    oSketch.ExitEdit()
                Catch
                End Try
            End If

            Try
                If oSketch IsNot Nothing Then
                    oSketch.Delete()
                End If
            Catch
            End Try

            ' Awaryjnie wracamy do starej wersji bez wymiarów.
            Return CreateSectionSketch(baseView, sectionPoints)

        End Try

    End Function

    ''' <summary>
    ''' Needs exactly three points, start, bend and end, forming one vertical leg and one horizontal
    ''' leg. The two leg lengths are then forced to the given values.
    ''' </summary>
    Private Function CreateDimensionedHalfSectionSketchC(baseView As Inventor.DrawingView, sectionPoints As List(Of Inventor.Point2d), wymiarPionowy As Double, wymiarPoziomy As Double) As Inventor.DrawingSketch
        If baseView Is Nothing Then Return Nothing
        ' Unlike the A–B builder, any other point count returns Nothing with no fallback sketch.
        If sectionPoints Is Nothing OrElse sectionPoints.Count <> 3 Then Return Nothing

        Dim oSketch As Inventor.DrawingSketch = baseView.Sketches.Add()
        Dim tg = _inventor.TransientGeometry

        oSketch.Edit()
        Try
            Dim startPoint = oSketch.SheetToSketchSpace(sectionPoints(0))
            Dim bendPoint = oSketch.SheetToSketchSpace(sectionPoints(1))
            Dim endPoint = oSketch.SheetToSketchSpace(sectionPoints(2))

            Dim line1 = oSketch.SketchLines.AddByTwoPoints(startPoint, bendPoint)
            Dim line2 = oSketch.SketchLines.AddByTwoPoints(bendPoint, endPoint)

            ' Merging the shared corner lets the two dimensions move the outer ends while the legs
            ' stay connected.
            line1.EndSketchPoint.Merge(line2.StartSketchPoint)
            oSketch.GeometricConstraints.AddVertical(line1, True)
            oSketch.GeometricConstraints.AddHorizontal(line2, True)
            ' Grounding the bend point fixes the corner, so setting a dimension value moves the
            ' free start or end point. For example, wymiarPionowy=3 puts the start point 3 units
            ' vertically from the bend.
            oSketch.GeometricConstraints.AddGround(line1.EndSketchPoint)

            Dim verticalPoint As Inventor.Point2d
            Dim horizontalPoint As Inventor.Point2d

            ' The vertical text goes 0.5 left of the first leg at its midpoint; the horizontal
            ' text goes 0.5 above the bend at the midpoint of the second leg.
            verticalPoint = tg.CreatePoint2d(startPoint.X - 0.5, (startPoint.Y + bendPoint.Y) / 2.0)
            horizontalPoint = tg.CreatePoint2d((bendPoint.X + endPoint.X) / 2.0, bendPoint.Y + 0.5)

            Dim dimVertical = oSketch.DimensionConstraints.AddTwoPointDistance(line1.StartSketchPoint, line1.EndSketchPoint, Inventor.DimensionOrientationEnum.kVerticalDim, verticalPoint, False)
            Dim dimHorizontal = oSketch.DimensionConstraints.AddTwoPointDistance(line2.StartSketchPoint, line2.EndSketchPoint, Inventor.DimensionOrientationEnum.kHorizontalDim, horizontalPoint, False)

            ' Assigning the parameter values of these driving dimensions resizes the legs to the
            ' requested lengths.
            dimVertical.Parameter.Value = wymiarPionowy
            dimHorizontal.Parameter.Value = wymiarPoziomy

            If ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete(
                    "SHAFT HALF SECTION C SKETCH DIMENSIONED | initialScale=" & baseView.Scale.ToString("0.####", CultureInfo.InvariantCulture) &
                    " | vertical=" & wymiarPionowy.ToString("0.####", CultureInfo.InvariantCulture) &
                    " | horizontal=" & wymiarPoziomy.ToString("0.####", CultureInfo.InvariantCulture) &
                    " | margin=" &
                    " | marginVertical=" & (wymiarPionowy - baseView.Height / 2.0).ToString("0.####", CultureInfo.InvariantCulture) &
                    " | marginHorizontal=" & (wymiarPoziomy - baseView.Width / 2.0).ToString("0.####", CultureInfo.InvariantCulture)
                )
            End If

        Catch ex As Exception
            ' On failure the sketch is taken out of edit mode and deleted, and Nothing is
            ' returned; the Finally block still runs after this.
            If ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("SHAFT HALF SECTION C DIMENSIONED SKETCH FAIL | err=" & ex.Message)
            End If

            Try
                oSketch.ExitEdit()
            Catch
            End Try
            Try
                oSketch.Delete()
            Catch
            End Try
            Return Nothing

        Finally
            ' The Finally block closes edit mode on the success path as well; its errors are
            ' ignored so they cannot replace the result.
            Try
                If oSketch IsNot Nothing Then
                    oSketch.ExitEdit()
                End If
            Catch
            End Try
        End Try

        Return oSketch
    End Function

    ''' <summary>
    ''' Places a new section view 8.0 sheet units beyond the base view's edge. With center (20,15)
    ''' and height 10, axis X gives (20, 15-5-8) = (20,2).
    ''' </summary>
    Private Function GetInitialSectionViewPosition(axis As SectionBuildAxis, baseView As Inventor.DrawingView, tg As Inventor.TransientGeometry) As Inventor.Point2d

        Select Case axis

            Case SectionBuildAxis.X
                ' A-B: przekrój pojawia się pod rzutem frontowym.
                Return tg.CreatePoint2d(
                baseView.Center.X,
                baseView.Center.Y - baseView.Height / 2.0 - 8.0
            )

            Case SectionBuildAxis.Y
                ' C-F: przekrój pojawia się na lewo od rzutu frontowego.
                Return tg.CreatePoint2d(
                baseView.Center.X - baseView.Width / 2.0 - 8.0,
                baseView.Center.Y
            )

        End Select

        ' Any axis other than X or Y falls through to the base view's own center.
        Return baseView.Center
    End Function
    ''' <summary>
    ''' Finds the named source view, adds a shaded projected view from it, rescales that view to fit
    ''' targetWidth by targetHeight, and centers its box on punktISO. If punktISO2 is given, a
    ''' second projected view is added from the first one.
    ''' </summary>
    Public Sub DodajWidokISO(nazwaWidoku As String, tg As Inventor.TransientGeometry, punktISO As Inventor.Point2d, Optional punktISO2 As Inventor.Point2d = Nothing, Optional sufiksNazwy As String = "", Optional targetWidth As Double = 4.0, Optional targetHeight As Double = 4.0, Optional maxScale As Double = -1)
        Dim widok As Inventor.DrawingView = Nothing
        ' The views are matched late-bound by exact name and the first match wins. If no view
        ' matches, the method returns without adding anything.
        For Each v As Object In _oSheet.DrawingViews
            If v.Name = nazwaWidoku Then
                widok = v
                Exit For
            End If
        Next
        If widok Is Nothing Then Exit Sub

        ' This point lies 10 units down and right of the source view's extent, which makes the
        ' projection diagonal; the final position is set later.
        Dim punktBase As Inventor.Point2d = tg.CreatePoint2d(
            widok.Position.X + widok.Width / 2 + 10,
            widok.Position.Y - widok.Height / 2 - 10
        )
        Dim widokISO As Inventor.DrawingView = _oSheet.DrawingViews.AddProjectedView(
            widok, punktBase,
            Inventor.DrawingViewStyleEnum.kShadedDrawingViewStyle)
        widokISO.Name = "WIDOK ISO" & If(String.IsNullOrEmpty(sufiksNazwy), "", " " & sufiksNazwy)

        ' Dividing the sheet size by the current scale gives the view's size at scale 1, which the
        ' fit below is based on.
        Dim isoWidth = widokISO.Width / widokISO.Scale
        Dim isoHeight = widokISO.Height / widokISO.Scale

        ' The smaller ratio keeps both sides inside the box. With an unscaled size of 8x4 and a
        ' 4x4 target, scaleX=0.5, scaleY=1 and newScale=0.5. A positive maxScale such as 0.25 caps
        ' it further; the default -1 means no cap.
        Dim scaleX As Double = targetWidth / isoWidth
        Dim scaleY As Double = targetHeight / isoHeight
        Dim newScale As Double = Math.Min(scaleX, scaleY)
        If maxScale > 0 Then newScale = Math.Min(newScale, maxScale)
        widokISO.Scale = newScale

        ' Position need not equal the center of the view's bounding box (Left+Width/2,
        ' Top-Height/2). The offset between them is added so the box center, not Position, lands
        ' on punktISO.
        Dim offsetX = widokISO.Position.X - (widokISO.Left + widokISO.Width / 2)
        Dim offsetY = widokISO.Position.Y - (widokISO.Top - widokISO.Height / 2)
        widokISO.Position = tg.CreatePoint2d(punktISO.X + offsetX, punktISO.Y + offsetY)

        ' New view names are appended to ListaWidokow, which FinalizujUsuwanieWidokow later
        ' rebuilds from the sheet.
        ListaWidokow.Add(widokISO.Name)

        If Not punktISO2 Is Nothing Then
            ' The second view is projected from the first iso view. It takes the first view's
            ' offsets for placement and is not rescaled here.
            Dim punktBase2 = tg.CreatePoint2d(widokISO.Position.X + widokISO.Width + 10, widokISO.Position.Y)
            Dim widokISO2 = _oSheet.DrawingViews.AddProjectedView(
            widokISO, punktBase2,
             Inventor.DrawingViewStyleEnum.kShadedDrawingViewStyle)
            widokISO2.Name = "WIDOK ISO 2" & If(String.IsNullOrEmpty(sufiksNazwy), "", " " & sufiksNazwy)
            widokISO2.Position = tg.CreatePoint2d(punktISO2.X + offsetX, punktISO2.Y + offsetY)
            ListaWidokow.Add(widokISO2.Name)
        End If
    End Sub

    ''' <summary>
    ''' Fits the iso view into grid cell C2, using that cell's column and row bounds for the target
    ''' box and the sheet scale as the upper limit.
    ''' </summary>
    Public Sub DodajWidokISOZgodnyZSiatka(nazwaWidoku As String, tg As Inventor.TransientGeometry, rozmiar As MenadzerRozmiaruArkusza, Optional sufiksNazwy As String = "ZGIETA")
        ' Without a C2 cell center the view is not added at all.
        If Not rozmiar.SrodkiKomorek.ContainsKey("C2") Then Return

        Dim centerPoint = rozmiar.SrodkiKomorek("C2")
        Dim xLeft = rozmiar.SkrajeKolumn(1)
        Dim xRight = rozmiar.SkrajeKolumn(2)
        Dim yTop = rozmiar.SkrajeWierszy(2)
        Dim yBottom = rozmiar.SkrajeWierszy(1)
        Dim scale = rozmiar.SkalaDouble

        ' 0.5 is taken off the span and the rest is cut to 95%. For example, a 10-unit-wide column
        ' gives (10-0.5)*0.95 = 9.025.
        Dim targetWidth = (xRight - xLeft - 0.5) * 0.95
        Dim targetHeight = (yBottom - yTop - 0.5) * 0.95

        DodajWidokISO(nazwaWidoku, tg, centerPoint, Nothing, sufiksNazwy, targetWidth, targetHeight, scale)
    End Sub

    ''' <summary>
    ''' Compares two views by their hole and cutout keys, and possibly by how many holes are
    ''' visible. At most one name is added to DoUsuniecia and nothing is deleted here. If
    ''' blokadaUsuwania is set, widokDoZachowania is never marked.
    ''' </summary>
    Public Sub KasujDublowaneWidokiRzuty(widok1 As Inventor.DrawingView, widok2 As Inventor.DrawingView, blokadaUsuwania As Boolean, widokDoZachowania As Inventor.DrawingView)

        ' If either view is missing there is nothing to compare.
        If widok1 Is Nothing OrElse widok2 Is Nothing Then Exit Sub

        Dim otworyRzut1 As HashSet(Of String) = PobierzOtworyZRzutu(widok1)
        Dim otworyRzut2 As HashSet(Of String) = PobierzOtworyZRzutu(widok2)
        Dim cutoutsRzut1 As HashSet(Of String) = PobierzCutoutyWidoczneWWidoku(widok1)
        Dim cutoutsRzut2 As HashSet(Of String) = PobierzCutoutyWidoczneWWidoku(widok2)

        ' Cutouts go into the same sets as holes with a "CUTOUT|" prefix, so they are counted as
        ' entries separate from hole keys with the same text.
        For Each c In cutoutsRzut1
            otworyRzut1.Add("CUTOUT|" & c)
        Next
        For Each c In cutoutsRzut2
            otworyRzut2.Add("CUTOUT|" & c)
        Next

        ' "NULL" is a placeholder used for the name checks and the log when there is no view to
        ' keep.
        Dim nazwaWidokDoZachowania As String = If(widokDoZachowania IsNot Nothing, widokDoZachowania.Name, "NULL")

        Dim wynik = PorownajOtwory(otworyRzut1, otworyRzut2)

        ' Only result 3 gets the visible-hole comparison; a clear winner there ends the method
        ' before the Select below runs.
        If wynik = 3 Then
            ' Najpierw sprawdzamy, czy jeden widok obejmuje więcej WIDOCZNYCH otworów.
            Dim jakosc1 = PobierzJakoscOtworowZRzutu(widok1)
            Dim jakosc2 = PobierzJakoscOtworowZRzutu(widok2)

            If ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete(
                    "DUP QUALITY | " &
                    widok1.Name & " visible=" & CStr(jakosc1.LiczbaWidocznych) &
                    " | " &
                    widok2.Name & " visible=" & CStr(jakosc2.LiczbaWidocznych)
                )
            End If

            ' The view with fewer visible holes is marked unless it is the blocked view. Exit Sub
            ' follows even when blocked, so the Select below cannot then mark the other view.
            If jakosc1.LiczbaWidocznych > jakosc2.LiczbaWidocznych Then
                If Not blokadaUsuwania OrElse widok2 IsNot widokDoZachowania Then
                    DoUsuniecia.Add(widok2.Name)

                    If ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("MARK DELETE DUP QUALITY | " & widok2.Name &
                                      " | keep=" & widok1.Name &
                                      " because more visible holes")
                    End If
                End If

                Exit Sub

            ElseIf jakosc2.LiczbaWidocznych > jakosc1.LiczbaWidocznych Then
                If Not blokadaUsuwania OrElse widok1 IsNot widokDoZachowania Then
                    DoUsuniecia.Add(widok1.Name)

                    If ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("MARK DELETE DUP QUALITY | " & widok1.Name &
                                      " | keep=" & widok2.Name &
                                      " because more visible holes")
                    End If
                End If

                Exit Sub

            Else
                ' Ta sama liczba widocznych otworów. Zostaje stare zachowanie,
                ' ale dopiero w remisie jakości, nie bezwarunkowo po nazwie.
                If ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("DUP QUALITY TIE | fallback to old preference")
                End If
            End If
        End If

        If ENABLE_VIEW_DELETE_LOG Then
            LogViewDelete(
                "DUP CHECK | " & widok1.Name & " vs " & widok2.Name &
                " | holes1=" & CStr(otworyRzut1.Count) &
                " [" & HoleSetToLog(otworyRzut1) & "]" &
                " | holes2=" & CStr(otworyRzut2.Count) &
                " [" & HoleSetToLog(otworyRzut2) & "]" &
                " | result=" & CStr(wynik) &
                " | block=" & blokadaUsuwania.ToString() &
                " | keep=" & nazwaWidokDoZachowania
            )
        End If

        ' Result 1 marks widok1, results 2 and 3 mark widok2, and any other value keeps both. In
        ' this Select the blocked view is matched by name, while the quality branch above matches
        ' it by reference.
        Select Case wynik
            Case 1
                If blokadaUsuwania AndAlso widok1.Name = nazwaWidokDoZachowania Then
                    If ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("KEEP DUP BLOCKED | " & widok1.Name)
                    End If
                Else
                    DoUsuniecia.Add(widok1.Name)
                    If ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("MARK DELETE DUP | " & widok1.Name)
                    End If
                End If

            Case 2, 3
                If blokadaUsuwania AndAlso widok2.Name = nazwaWidokDoZachowania Then
                    If ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("KEEP DUP BLOCKED | " & widok2.Name)

                    End If
                Else
                    DoUsuniecia.Add(widok2.Name)
                    If ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete("MARK DELETE DUP | " & widok2.Name)
                    End If
                End If

            Case Else
                If ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("DUP KEEP BOTH | " & widok1.Name & " / " & widok2.Name)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Deletes every view named in DoUsuniecia after applying several protection steps, then
    ''' rebuilds the ByRef ListaWidokow from what is left on the sheet. DoUsuniecia is edited in
    ''' place, so the caller sees the names that were spared.
    ''' </summary>
    Private Sub FinalizujUsuwanieWidokow(
        oSheet As Inventor.Sheet,
        ByRef ListaWidokow As List(Of String),
        DoUsuniecia As HashSet(Of String),
        minWidokow As Integer,
        Optional is3D As Boolean = False
    )
        ' === KONSTRUKCJA DANYCH ===
        Dim wszystkieWidoki As New List(Of String)
        ' This snapshot of all names is taken before any deletion and is used by the side-view
        ' checks and the remaining-view count.
        For Each dv As Inventor.DrawingView In oSheet.DrawingViews
            wszystkieWidoki.Add(dv.Name)
        Next

        ' rzuty0 holds the actual view objects to delete. It is rebuilt from the sheet whenever
        ' DoUsuniecia changes, so it never falls out of step with the set.
        Dim rzuty0 As List(Of Inventor.DrawingView) = oSheet.DrawingViews.Cast(Of Inventor.DrawingView) _
        .Where(Function(v) DoUsuniecia.Contains(v.Name)) _
        .ToList()
        Dim liczbaPozostalych As Integer

        ' Widoki nadrzędne widoków pomocniczych nie mogą zostać usunięte.
        For Each nazwaChroniona As String In _widokiChronionePrzezAux
            ' Views listed in _widokiChronionePrzezAux are taken out of the set before anything
            ' else runs.
            If DoUsuniecia.Contains(nazwaChroniona) Then
                DoUsuniecia.Remove(nazwaChroniona)
                If ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("AUX PARENT KEEP | " & nazwaChroniona)
                End If
            End If
        Next

        rzuty0 = oSheet.DrawingViews.Cast(Of Inventor.DrawingView) _
        .Where(Function(v) DoUsuniecia.Contains(v.Name)) _
        .ToList()

        ' === Ochrona widoków wymaganych przez RoboAuxiliaryViewAudit ===
        ' Jeśli audyt wymaga widoków pomocniczych, ich widoki nadrzędne nie mogą zostać usunięte.
        Try
            Dim drawingDocForAux As Inventor.DrawingDocument =
                TryCast(oSheet.Parent, Inventor.DrawingDocument)
            Dim partDocForAux As Inventor.PartDocument =
                TryCast(_oPartDoc, Inventor.PartDocument)

            ' The audit helper runs only when the sheet's parent is a drawing document, _oPartDoc
            ' is a part document, and there is still something to delete.
            If drawingDocForAux IsNot Nothing AndAlso
           partDocForAux IsNot Nothing AndAlso
           DoUsuniecia.Count > 0 Then

                Dim chronioneAux As Integer =
                RoboAuxiliaryViewAuditHelper.ChronWidokiWymaganePrzezAudyt(
                    _inventor,
                    drawingDocForAux,
                    partDocForAux,
                    DoUsuniecia,
                    7.0R,
                    1,
                    "WIDOK1",
                    12.0R,
                    DetectedCutouts
                )

                ' The candidate list is rebuilt only when the helper reports a positive count.
                If chronioneAux > 0 Then
                    If ENABLE_VIEW_DELETE_LOG Then
                        LogViewDelete(
                        "AUX GUARD PROTECTED | count=" & chronioneAux.ToString() &
                        " | deleteNow=" & NamesToLog(DoUsuniecia)
                    )
                    End If

                    ' Aktualizujemy listę widoków kandydujących do usunięcia,
                    ' żeby chronione widoki zostały w dokumencie.
                    rzuty0 = oSheet.DrawingViews.Cast(Of Inventor.DrawingView) _
                    .Where(Function(v) DoUsuniecia.Contains(v.Name)) _
                    .ToList()
                End If
            End If

        Catch ex As Exception
            If ENABLE_VIEW_DELETE_LOG Then
                LogViewDelete("AUX GUARD FAIL | " & ex.Message)
            End If
        End Try


        ' === FILTRY POMOCNICZE ===
        If is3D Then
            Dim widoki = {"WIDOK LEWY", "WIDOK PRAWY", "WIDOK GÓRA", "WIDOK DÓŁ"}
            ' This rule applies only when all four side views exist. The first one still marked
            ' for deletion, in the array's order, is kept. For example, if WIDOK LEWY is unmarked
            ' and WIDOK PRAWY is marked, WIDOK PRAWY survives.
            Dim czyWszystkieObecne = widoki.All(
            Function(nazwa) wszystkieWidoki.Contains(nazwa))

            If czyWszystkieObecne Then
                Dim widokDoZachowania = widoki.FirstOrDefault(
                Function(nazwa) DoUsuniecia.Contains(nazwa))

                If widokDoZachowania IsNot Nothing Then
                    DoUsuniecia.Remove(widokDoZachowania)
                    rzuty0 = rzuty0.Where(Function(v) v.Name <> widokDoZachowania).ToList()
                End If
            End If
        End If
        ' === KONIEC FILTRÓW POMOCNICZYCH ===

        ZastosujBezpiecznikWidokuBocznegoDlaGabarytuZ(wszystkieWidoki)

        ' === ZEBRANIE WIDOKÓW DO USUNIĘCIA ===
        rzuty0 = oSheet.DrawingViews.Cast(Of Inventor.DrawingView) _
        .Where(Function(v) DoUsuniecia.Contains(v.Name)) _
        .ToList()

        ' === USUWANIE WIDOKÓW ===
        liczbaPozostalych = wszystkieWidoki.Count - rzuty0.Count
        ' The count is the snapshot size minus the views found for deletion. If only one view
        ' would remain, WIDOK1 exists and WIDOK PRAWY is marked, WIDOK PRAWY is spared, making
        ' two.
        If liczbaPozostalych = 1 AndAlso wszystkieWidoki.Contains("WIDOK1") AndAlso DoUsuniecia.Contains("WIDOK PRAWY") Then
            DoUsuniecia.Remove("WIDOK PRAWY")
            rzuty0 = rzuty0.Where(Function(v) v.Name <> "WIDOK PRAWY").ToList()
            liczbaPozostalych += 1
        End If
        ' If fewer than minWidokow views would remain, nothing is deleted and ListaWidokow is left
        ' as it was. For example, 5 views with 4 marked and minWidokow=2 leaves 1, so this
        ' returns.
        If liczbaPozostalych < minWidokow Then Return

        If ENABLE_VIEW_DELETE_LOG Then
            LogViewDelete("FINAL DELETE LIST | " & NamesToLog(rzuty0.Select(Function(v) v.Name)))
        End If

        For Each dr In rzuty0
            ' Each deletion is tried on its own; a view that fails to delete is skipped and the
            ' loop goes on.
            Try
                If ENABLE_VIEW_DELETE_LOG Then
                    LogViewDelete("DELETE VIEW | " & dr.Name)
                End If

                dr.Delete()
            Catch
            End Try
        Next

        ' Synchronizacja listy po usunięciu
        ListaWidokow.Clear()
        ' ListaWidokow is rebuilt from the sheet itself, so it also reflects any deletion that
        ' failed.
        For Each dr As Inventor.DrawingView In oSheet.DrawingViews
            ListaWidokow.Add(dr.Name)
        Next

    End Sub

End Class
