' Adds ordinate dimensions and hole notes to the side views of an Inventor drawing sheet.
' WymiarowanieOtwNaRzutachBocznych scans each selected left, right, top or bottom view and picks a
' base point: the centre of the largest circle for shafts, otherwise extreme geometry points
' chosen per view. It then collects hole-centre intents, filters them through GeometriaHelper and
' creates a paired horizontal and vertical ordinate set, optionally recording the pair by view
' name. OpisywanieOtwNaRzutachBocznych configures a RoboHybridRightHoleNotePlacer and gives it
' UstawFormatOpisuOtworuBocznego as the note formatter. That formatter finds the hole feature
' behind a curve through the lookup functions below.
Imports Inventor
Imports System.Runtime.InteropServices

Module RoboSideHoleDimensionHelper

    ''' <summary>
    ''' Builds ordinate dimensions per view. The whole pass depends on the views' sheet geometry, so
    ''' it must run after the views are placed. A view gets dimensions only if enough points survive
    ''' filtering.
    ''' </summary>
    Friend Sub WymiarowanieOtwNaRzutachBocznych(ByVal inventorApp As Inventor.Application,
                                                ByVal oSheet As Inventor.Sheet,
                                                ByVal ListaWidokow As List(Of String),
                                                ByVal oSkala As Double,
                                                ByVal IsWalek As Boolean,
                                                ByVal tg As Inventor.TransientGeometry,
                                                Optional ByVal createdOrdinateSets As Dictionary(Of String, LorbetorSideOrdinateSetPair) = Nothing)

        Dim oTransGeom As Inventor.TransientObjects = inventorApp.TransientObjects

        ' The scale is capped at 1 so the margin never grows for enlarged views. For example,
        ' oSkala 2 gives 1 and a margin of 0.5, while oSkala 0.5 gives a margin of 0.25.
        Dim oSkalaKorjMaxSkala1 As Double = If(oSkala > 1, 1, oSkala)
        Dim marginOffset As Double = 0.5 * oSkalaKorjMaxSkala1

        Dim zbieranieWidokow As New List(Of Inventor.DrawingView)
        For Each view_zp As DrawingView In oSheet.DrawingViews
            If ListaWidokow.Contains(view_zp.Name) Then
                ' The condition keeps a view whose name is one of "WIDOK LEWY", "WIDOK PRAWY",
                ' "WIDOK DÓŁ" or "WIDOK GÓRA". The view must also appear in ListaWidokow.
                If Not (view_zp.Name <> "WIDOK LEWY" AndAlso view_zp.Name <> "WIDOK PRAWY" AndAlso view_zp.Name <> "WIDOK DÓŁ") OrElse (view_zp.Name = "WIDOK GÓRA") Then
                    zbieranieWidokow.Add(view_zp)
                End If
            End If
        Next

        For Each oView_tr As Inventor.DrawingView In zbieranieWidokow

            ' 1. INICJALIZACJA
            Dim oEdgeCollectionUser_w As Inventor.ObjectCollection = oTransGeom.CreateObjectCollection()
            Dim oEdgeCollectionUser_z As Inventor.ObjectCollection = oTransGeom.CreateObjectCollection()
            Dim ListGeomIntHolesEdge As List(Of Inventor.GeometryIntent)
            ListGeomIntHolesEdge = New List(Of Inventor.GeometryIntent)

            ' Czyścimy i pobieramy stare GeometryIntenty
            If ListGeomIntHolesEdge IsNot Nothing Then ListGeomIntHolesEdge.Clear()
                ' The view's intents come from GeometriaHelper.GetViewIntentsOnGeometry and
                ' replace the list created just above. A Nothing or empty result skips the
                ' extreme-point scan, so no base point is picked for that view.
                ListGeomIntHolesEdge = GeometriaHelper.GetViewIntentsOnGeometry(oView_tr)

                ' --- LOKALNE ZMIENNE NA ZNALEZIONE PUNKTY ---
                Dim foundXMinIntent As Inventor.GeometryIntent = Nothing
                Dim foundXMaxIntent As Inventor.GeometryIntent = Nothing
                Dim foundYMaxIntent As Inventor.GeometryIntent = Nothing
                Dim foundYMinIntent As Inventor.GeometryIntent = Nothing
                Dim maxWalekDiameter As Double = 0.0
                Dim centralnyWalekIntent As Inventor.GeometryIntent = Nothing

            ' --- PĘTLA SPRAWDZAJĄCA PUNKTY WSPÓLNE DLA WSZYSTKICH RZUTÓW ---
            If ListGeomIntHolesEdge IsNot Nothing AndAlso ListGeomIntHolesEdge.Count > 0 Then

                    ' --- Inicjalizacja Wartościami Granicznymi Widoku ---
                    Dim minX As Double = oView_tr.Left + oView_tr.Width
                    Dim maxX As Double = oView_tr.Left
                    Dim minY As Double = oView_tr.Top
                    Dim maxY As Double = oView_tr.Top - (oView_tr.Height)

                    ' Pętla sprawdzająca granice widoku
                    For Each gi_object As Inventor.GeometryIntent In ListGeomIntHolesEdge
                        ' Lewy
                        If gi_object.PointOnSheet.X < minX Then
                            minX = gi_object.PointOnSheet.X
                            foundXMinIntent = gi_object
                        End If
                        ' Prawy
                        If gi_object.PointOnSheet.X > maxX Then
                            maxX = gi_object.PointOnSheet.X
                            foundXMaxIntent = gi_object
                        End If
                        ' Najmniejsze Y
                        If gi_object.PointOnSheet.Y < minY Then
                            minY = gi_object.PointOnSheet.Y
                            foundYMinIntent = gi_object
                        End If
                        ' Największe Y
                        If gi_object.PointOnSheet.Y > maxY Then
                            maxY = gi_object.PointOnSheet.Y
                            foundYMaxIntent = gi_object
                        End If

                        ' <<< NOWA LOGIKA DLA WALKÓW >>>
                    If IsWalek Then
                        Dim drawingCurve As Inventor.DrawingCurve = TryCast(gi_object.Geometry, Inventor.DrawingCurve)
                        ' Sprawdzamy, czy krzywa to okrąg
                        If drawingCurve IsNot Nothing AndAlso drawingCurve.ProjectedCurveType = Inventor.Curve2dTypeEnum.kCircleCurve2d Then
                            Dim edge As Inventor.Edge = TryCast(drawingCurve.ModelGeometry, Inventor.Edge)
                            If edge IsNot Nothing Then
                                Dim circle As Inventor.Circle = TryCast(edge.Geometry, Inventor.Circle)
                                If circle IsNot Nothing Then
                                    ' For example, a model circle of radius 1.2 gives a diameter
                                    ' of 2.4. A later circle must be strictly larger to replace
                                    ' it, so on a tie the first circle found is kept.
                                    Dim currentDiameter As Double = 2 * circle.Radius
                                    ' Szukamy największej średnicy
                                    If currentDiameter > maxWalekDiameter Then
                                        ' Aktualizujemy maksymalną średnicę i przechowujemy GeometryIntent
                                        ' Używamy GeometryIntent związanego z krzywą rysunkową (DrawingCurve)
                                        maxWalekDiameter = currentDiameter
                                        ' The centre-point intent is created on the sheet from the
                                        ' drawing curve, so the ordinate sets can attach to the
                                        ' shaft axis.
                                        centralnyWalekIntent = oSheet.CreateGeometryIntent(drawingCurve, PointIntentEnum.kCenterPointIntent)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

                ' --- POPRAWKA NA INTENCJĘ HORIZONTALNĄ/WERTYKALNĄ ---
                Dim ByloPunktHorizontal As Inventor.GeometryIntent = Nothing
                Dim ByloPunktVertical As Inventor.GeometryIntent = Nothing

                ' When a shaft circle was found, both base points are its centre, so horizontal
                ' and vertical ordinates share one origin on the axis. A shaft with no circular
                ' edge falls through to the per-view choice below.
                If IsWalek AndAlso centralnyWalekIntent IsNot Nothing Then

                    ByloPunktHorizontal = centralnyWalekIntent
                    ByloPunktVertical = centralnyWalekIntent


                Else
                    ' --- LOGIKA DLA PŁYT/INNYCH ---

                    ' Oryginalne GeometryIntents (najlepsze do zaczepu linii)
                    Select Case oView_tr.Name
                    Case "WIDOK LEWY"
                        ByloPunktHorizontal = foundXMinIntent
                        ByloPunktVertical = foundYMinIntent
                    Case "WIDOK PRAWY"
                        ByloPunktHorizontal = foundXMaxIntent
                        ByloPunktVertical = foundYMinIntent
                    Case "WIDOK GÓRA"
                        ByloPunktHorizontal = foundXMinIntent
                        ByloPunktVertical = foundYMaxIntent
                    Case "WIDOK DÓŁ"
                        ByloPunktHorizontal = foundXMinIntent
                        ByloPunktVertical = foundYMinIntent
                End Select

                End If

                ' --- KONIEC POPRAWKI GEOMETRYINTENTS ---

                ' Zbieramy finalne obiekty geometryczne do wymiarowania bazowego
                If ByloPunktHorizontal IsNot Nothing Then
                    oEdgeCollectionUser_w.Add(ByloPunktHorizontal)
                End If

                If ByloPunktVertical IsNot Nothing Then
                    oEdgeCollectionUser_z.Add(ByloPunktVertical)
                End If

                ' === TOLERANCJA ===

                ' --- Otwory przelotowe i gwintowane (włączone) ---
                ' Zdefiniuj tolerancję (np. 0.001 cm)
                Dim tolerancja As Double = 0.001

                For Each loopcurve_ukl As Inventor.DrawingCurve In oView_tr.DrawingCurves()
                    If loopcurve_ukl.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d Then
                        ' SprawdzCzyOtwor returns the hole names linked to a circular curve.
                        ' Circles with no names, such as plain round edges, are ignored.
                        Dim holeNames = GeometriaHelper.SprawdzCzyOtwor(loopcurve_ukl)
                        If holeNames IsNot Nothing AndAlso holeNames.Count > 0 Then

                            For Each holeName_ In holeNames
                                If Not String.IsNullOrEmpty(holeName_) Then
                                    ' The same centre intent is added to both collections, so each
                                    ' accepted hole receives both an X and a Y ordinate.
                                    Dim loopGiHolesEdge As GeometryIntent = oSheet.CreateGeometryIntent(loopcurve_ukl, PointIntentEnum.kCenterPointIntent)
                                    ' Używamy funkcji pomocniczej
                                    If Not GeometriaHelper.CzyPunktJestDuplikatem(oEdgeCollectionUser_w, loopGiHolesEdge, tolerancja) Then
                                        ' Jeśli nie jest duplikatem, dodajemy go
                                        oEdgeCollectionUser_w.Add(loopGiHolesEdge)
                                        oEdgeCollectionUser_z.Add(loopGiHolesEdge)
                                    End If
                                    ' Exit For stops after the first non-empty name, so a curve
                                    ' adds at most one point however many hole names it carries.
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next

            ' --- FILTROWANIE FINALNE ---
            oEdgeCollectionUser_w = GeometriaHelper.FiltrujDlaHorizontal(oEdgeCollectionUser_w, oTransGeom)
            oEdgeCollectionUser_z = GeometriaHelper.FiltrujDlaVertical(oEdgeCollectionUser_z, oView_tr.Name, oTransGeom)

            ' --- Finalne ustalenie pozycji ⌶-wymiarów bazowych dla każdego widoku ---

            Dim placeHorizontal As Inventor.Point2d = tg.CreatePoint2d(oView_tr.Center.X, (oView_tr.Top) - oView_tr.Height - marginOffset)
            Dim placeVertical As Inventor.Point2d = tg.CreatePoint2d(oView_tr.Left - marginOffset, oView_tr.Center.Y)

            ' On the right view the vertical set moves to the view's right edge plus the margin,
            ' so it does not sit between the view and its neighbour.
            If oView_tr.Name = "WIDOK PRAWY" Then placeVertical = tg.CreatePoint2d(oView_tr.Left + oView_tr.Width + marginOffset, oView_tr.Center.Y)

            ' Each collection needs a base point plus at least one other point after filtering. If
            ' either falls short, neither set is created, so the sets always exist as a pair.
            If oEdgeCollectionUser_w.Count > 1 AndAlso oEdgeCollectionUser_z.Count > 1 Then

                ' --- ⌶-WYMIAROWANIE BAZOWE (Ordinate Dimension Set) ---
                ' DLA WSZYSTKICH POZOSTALYCH OTWOROW

                ' Wymiarowanie Horizontal (używa X, wymaga 3 argumentów: objects, point, type)
                Dim oOrdinateDimSet_Horizontal As Inventor.OrdinateDimensionSet = oSheet.DrawingDimensions.OrdinateDimensionSets.Add(oEdgeCollectionUser_w,
                                                                    placeHorizontal,
                                                                    DimensionTypeEnum.kHorizontalDimensionType)

                    ' Wymiarowanie Vertical (używa Y, wymaga 3 argumentów: objects, point, type)
                    Dim oOrdinateDimSet_Vertical As Inventor.OrdinateDimensionSet = oSheet.DrawingDimensions.OrdinateDimensionSets.Add(oEdgeCollectionUser_z,
                                                                    placeVertical,
                                            DimensionTypeEnum.kVerticalDimensionType)

                    ' Assigning by view name overwrites an earlier pair stored under the same
                    ' name.
                    If createdOrdinateSets IsNot Nothing Then
                        createdOrdinateSets(oView_tr.Name) = New LorbetorSideOrdinateSetPair With {
                        .HorizontalSet = oOrdinateDimSet_Horizontal,
                        .VerticalSet = oOrdinateDimSet_Vertical}
                    End If
                End If

        Next 'koniec petli po widokach
    End Sub

    ''' <summary>
    ''' Formats a side-view hole thread note. The leader and arrowhead settings apply to every note
    ''' that is not Nothing. The text format changes only for threaded blind holes: those with a
    ''' counterbore, countersink or spotface keep the default format, and the rest get a custom
    ''' string. Any exception is swallowed, leaving the properties already set in place.
    ''' </summary>
    Friend Sub UstawFormatOpisuOtworuBocznego(ByVal oThreadNote As Inventor.HoleThreadNote,
                                                     ByVal oEdge As Inventor.DrawingCurve)

        Try
            If oThreadNote Is Nothing Then
                Return
            End If

            oThreadNote.ArrowheadsInside = False
            oThreadNote.LeaderFromCenter = False
            oThreadNote.SingleDimensionLine = True

            ' The hole feature is resolved from the curve, not from the note. A curve with no
            ' resolvable hole leaves the note's format untouched.
            Dim holeFeature As Inventor.HoleFeature = PobierzNajlepszyHoleFeatureZKrzywej(oEdge)
            If CzyGwintowanyNieprzelotowy(holeFeature) Then
                If CzyOtworMaPoglebienie(holeFeature) Then
                    oThreadNote.UseDefaultFormat = True
                    oThreadNote.UsePartUnits = True
                    oThreadNote.HideValue = False
                Else
                    oThreadNote.UseDefaultFormat = False
                    oThreadNote.UsePartUnits = True
                    oThreadNote.HideValue = False
                    ' The custom text shows the thread designation, then an "x" in the AIGDT font,
                    ' then the thread depth with two decimals, all at 0.35 size.
                    oThreadNote.FormattedHoleThreadNote = _
                        "<StyleOverride Font='Calibri' FontSize='0.35' Italic='True'>" & _
                        "<HoleProperty HolePropertyID='kThreadDesignationHoleProperty'></HoleProperty> " & _
                        "</StyleOverride>" & _
                        "<StyleOverride Font='AIGDT' FontSize='0.35' Italic='True'>x</StyleOverride>" & _
                        "<StyleOverride Font='Calibri' FontSize='0.35' Italic='True'> " & _
                        "<HoleProperty HolePropertyID='kThreadDepthHoleProperty' Precision='2' AlternatePrecision='0'></HoleProperty>" & _
                        "</StyleOverride>"
                End If
            End If
        Catch
        End Try
     End Sub

    ''' <summary>
    ''' Returns True only for counterbore, countersink and spotface holes. It returns False for
    ''' Nothing, for any other hole type, or when reading HoleType throws.
    ''' </summary>
    Friend Function CzyOtworMaPoglebienie(ByVal hole As Inventor.HoleFeature) As Boolean
        If hole Is Nothing Then
            Return False
        End If

        Try
            Select Case hole.HoleType
                Case _
                    Inventor.HoleTypeEnum.kCounterBoreHole, _
                    Inventor.HoleTypeEnum.kCounterSinkHole, _
                    Inventor.HoleTypeEnum.kSpotFaceHole
                Return True
            End Select
            Return False
        Catch
            Return False
        End Try
     End Function

    ''' <summary>
    ''' Walks the faces of the model edge behind the curve and returns the first one whose creating
    ''' feature maps to a hole. It returns Nothing when the curve is not projected from a model
    ''' edge. Faces whose CreatedByFeature throws are skipped instead of aborting the search.
    ''' </summary>
    Friend Function PobierzHoleFeatureZKrzywej(ByVal curve As Inventor.DrawingCurve) As Inventor.HoleFeature
        If curve Is Nothing OrElse curve.ModelGeometry Is Nothing Then
            Return Nothing
        End If

        Dim edge As Inventor.Edge = TryCast(curve.ModelGeometry, Inventor.Edge)
        If edge Is Nothing Then
            Return Nothing
        End If

         For Each face As Inventor.Face In edge.Faces
            Dim feature As Inventor.PartFeature = Nothing
            Try
                feature = face.CreatedByFeature
            Catch
                Continue For
             End Try

            Dim holeFeature As Inventor.HoleFeature = PobierzHoleFeatureZFeature(feature)
            If holeFeature IsNot Nothing Then
                Return holeFeature
            End If
         Next

        Return Nothing
     End Function

    ''' <summary>
    ''' Combines the face-based lookup with a name match against the part's hole features. A
    ''' threaded blind hole found by name beats everything. Otherwise the face result is preferred,
    ''' then the first unsuppressed name match. For example, with names {Hole1, Hole2}, where Hole1
    ''' goes through and Hole2 is tapped blind, the result is Hole2 even if the face gave Hole1.
    ''' </summary>
    Friend Function PobierzNajlepszyHoleFeatureZKrzywej(ByVal curve As Inventor.DrawingCurve) As Inventor.HoleFeature
        If curve Is Nothing Then
            Return Nothing
        End If

         Dim holeFromFace As Inventor.HoleFeature = PobierzHoleFeatureZKrzywej(curve)

         Dim holeNames As HashSet(Of String) = Nothing
         Try
            holeNames = GeometriaHelper.SprawdzCzyOtwor(curve)
        Catch
            holeNames = Nothing
         End Try

        ' Without hole names there is nothing to match, so the face result is returned as is, even
        ' when it is Nothing.
        If holeNames Is Nothing OrElse holeNames.Count = 0 Then
            Return holeFromFace
         End If

         Dim drawingView As Inventor.DrawingView = Nothing
        Dim partDoc As Inventor.PartDocument = Nothing
        Try
            ' The part document is reached through the view that owns the curve. Assembly
            ' references fail the TryCast and fall back to the face result.
            drawingView = curve.Parent
            If drawingView IsNot Nothing Then
                partDoc = TryCast(drawingView.ReferencedDocumentDescriptor.ReferencedDocument, Inventor.PartDocument)
            End If
        Catch
            partDoc = Nothing
        End Try

        If partDoc Is Nothing Then
            Return holeFromFace
         End If

        Dim bestHole As Inventor.HoleFeature = Nothing
        Try
            For Each hf As Inventor.HoleFeature In partDoc.ComponentDefinition.Features.HoleFeatures
                Dim namePasuje As Boolean = False
                For Each nazwa As String In holeNames
                    ' Names are compared case-insensitively, so "hole1" matches a feature named
                    ' "Hole1".
                    If String.Equals(hf.Name, nazwa, StringComparison.OrdinalIgnoreCase) Then
                        namePasuje = True
                        Exit For
                    End If
                Next

                If Not namePasuje Then
                    Continue For
                End If

                If hf.Suppressed Then
                    Continue For
                End If

                ' Gdy mamy calosc nazw z krzywej (widok boczny obejmie dziury i przelotowe i zaslaniane),
                ' weź z tego zbioru pierwszy nieprzelotowy z gwintem.
                If CzyGwintowanyNieprzelotowy(hf) Then
                    ' The first matching threaded blind hole returns at once, in the part's
                    ' feature order, without waiting for the face result.
                    Return hf
                End If

                If bestHole Is Nothing Then
                    bestHole = hf
                End If
            Next
        Catch
        End Try

        If holeFromFace IsNot Nothing Then
            Return holeFromFace
        End If

        Return bestHole
     End Function

    ''' <summary>
    ''' Maps a part feature to a hole feature, either directly or through the first hole-typed
    ''' parent of a mirror, rectangular, circular or sketch-driven pattern. Other feature types, or
    ''' a mirror or pattern with no hole parent, give Nothing.
    ''' </summary>
    Private Function PobierzHoleFeatureZFeature(ByVal feature As Inventor.PartFeature) As Inventor.HoleFeature
         If feature Is Nothing Then
             Return Nothing
         End If

         Select Case feature.Type
             Case Inventor.ObjectTypeEnum.kHoleFeatureObject
                 Return CType(feature, Inventor.HoleFeature)
         Case Inventor.ObjectTypeEnum.kMirrorFeatureObject
            Dim mirrorFeature As Inventor.MirrorFeature = CType(feature, Inventor.MirrorFeature)
             For Each parentFeature As Inventor.PartFeature In mirrorFeature.ParentFeatures
                 If parentFeature.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
                     Return CType(parentFeature, Inventor.HoleFeature)
                 End If
             Next
        Case Inventor.ObjectTypeEnum.kRectangularPatternFeatureObject
            Dim patternFeature As Inventor.RectangularPatternFeature = CType(feature, Inventor.RectangularPatternFeature)
             For Each parentFeature As Inventor.PartFeature In patternFeature.ParentFeatures
                 If parentFeature.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
                     Return CType(parentFeature, Inventor.HoleFeature)
                 End If
             Next
        Case Inventor.ObjectTypeEnum.kCircularPatternFeatureObject
            Dim patternFeature As Inventor.CircularPatternFeature = CType(feature, Inventor.CircularPatternFeature)
             For Each parentFeature As Inventor.PartFeature In patternFeature.ParentFeatures
                 If parentFeature.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
                     Return CType(parentFeature, Inventor.HoleFeature)
                 End If
             Next
        Case Inventor.ObjectTypeEnum.kSketchDrivenPatternFeatureObject
            Dim patternFeature As Inventor.SketchDrivenPatternFeature = CType(feature, Inventor.SketchDrivenPatternFeature)
             ' Here ParentFeatures is accessed late-bound through CObj, unlike the other pattern
             ' cases.
             For Each parentFeature As Inventor.PartFeature In CObj(patternFeature).ParentFeatures
                 If parentFeature.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
                     Return CType(parentFeature, Inventor.HoleFeature)
                 End If
             Next
         End Select

         Return Nothing
     End Function

    ''' <summary>
    ''' Returns True only for a non-Nothing, unsuppressed hole that has TapInfo and an extent other
    ''' than through-all. For example, a tapped hole with a distance extent is True, while the same
    ''' hole set to through-all is False.
    ''' </summary>
    Friend Function CzyGwintowanyNieprzelotowy(ByVal hole As Inventor.HoleFeature) As Boolean
        If hole Is Nothing Then
            Return False
        End If
        If hole.Suppressed Then
            Return False
        End If
        If hole.TapInfo Is Nothing Then
            Return False
        End If
        Return hole.ExtentType <> Inventor.PartFeatureExtentEnum.kThroughAllExtent
     End Function

    ''' <summary>
    ''' Configures the note placer with fixed options and runs it on the sheet. It returns early
    ''' without placing anything when the application or sheet is Nothing.
    ''' </summary>
    Friend Sub OpisywanieOtwNaRzutachBocznych(ByVal inventorApp As Inventor.Application,
                                              ByVal oSheet As Inventor.Sheet,
                                              ByVal oSkala As Double,
                                              ByVal tg As Inventor.TransientGeometry)
        If inventorApp Is Nothing OrElse oSheet Is Nothing Then
            Return
        End If

        Dim enableTextLog As Boolean = False
        ' One local drives visual debugging and all four box-drawing flags, so switching it on
        ' enables every debug box type together.
        Dim enableVisualDebug As Boolean = False

        Dim options As RoboHybridRightHoleNotePlacer.Options = New RoboHybridRightHoleNotePlacer.Options() With {
            .EnableTextLog = enableTextLog,
            .LogLevel = RoboHybridRightHoleNotePlacer.LogLevelEnum.Trace,
            .EnableVisualDebug = enableVisualDebug,
            .DrawVirtualRejectedBoxes = enableVisualDebug,
            .DrawVirtualAcceptedBoxes = enableVisualDebug,
            .DrawRealRejectedBoxes = enableVisualDebug,
            .DrawRealAcceptedBoxes = enableVisualDebug,
            .CheckLeaderCollisions = True,
            .ViewClearanceCm = 0.03,
            .SideOffsetCm = 0.175,
            .LeaderAngleDeg = 48,
            .LeaderThicknessCm = 0.03,
            .SideMaxColumns = 8,
            .SideColumnStepMinCm = 0.75,
            .SideRowsEachDirection = 4,
            .SideHorizontalAttemptsPerRow = 4,
            .SideHorizontalStepFactor = 0.5,
            .SideRowStepFactor = 1.0,
            .SideRowGapCm = 0.1,
            .SideRowStepMinCm = 0.0,
            .TopBottomRowsEachSide = 3,
            .TopBottomRowGapCm = 0.1,
            .TopBottomHorizontalAttemptsPerRow = 6,
            .TopBottomHorizontalStepFactor = 0.5,
            .TopBottomRowStepFactor = 1.0,
            .TopBottomMinRowStepCm = 0.0,
            .TopBottomOffsetCm = 0.175,
            .TopBottomSameXToleranceCm = 0.5,
            .DefaultTextWidthCm = 1.2,
            .DefaultTextHeightCm = 0.45,
            .VirtualBoxPaddingCm = 0.0,
            .LocalBoxPaddingCm = 0.03,
            .MaxVirtualSlotsPerHole = 36,
            .RealCreateAttemptsPerSlot = 1,
            .RetryOnlyWrongSideRealRejects = True,
            .RealCreateJitterStepCm = 0.0,
            .MaxFitIterationsPerSlot = 1,
            .FitToleranceCm = 0.08,
            .FitSideToleranceCm = 0.35,
            .FitCenterYToleranceCm = 0.08,
            .UseHideValueWorkaround = False,
            .AddPointOffsetFromTargetMaxX = 0.0,
            .ForcePlaceIfNoCleanSlot = True,
            .FallbackWrongSidePenalty = 1000.0,
            .FallbackTextCollisionWeight = 100.0,
            .FallbackLeaderCollisionWeight = 50.0,
            .FallbackSlotOrderWeight = 0.01,
            .RejectBackwardsLeader = True,
            .BackwardsLeaderDotTolerance = -0.15
        }

        ' UstawFormatOpisuOtworuBocznego is passed by address, so every note the placer creates is
        ' formatted by it.
        Dim placer As RoboHybridRightHoleNotePlacer = New RoboHybridRightHoleNotePlacer(inventorApp, oSheet,
                                                                                        AddressOf UstawFormatOpisuOtworuBocznego,
                                                                                        options)
        ' RunOnSheetSideAndTopBottomViewsOnly does all the placement work, so the options must be
        ' complete before this call.
        placer.RunOnSheetSideAndTopBottomViewsOnly()
    End Sub

End Module
