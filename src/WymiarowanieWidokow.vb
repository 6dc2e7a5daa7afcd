' Adds dimensions and annotations to an Inventor drawing sheet for four kinds of part: flat sheet
' metal, bent sheet metal, ordinary parts and shafts. Each public entry point calls a fixed
' sequence of helpers: overall extents, then centerlines, sections and holes, radii, cutouts,
' chamfers and notes, in the order its part kind needs. All methods are shared and use the
' Inventor application stored by Inicjalizuj, so Inicjalizuj must run before any Wymiaruj method.
' Cutout data comes from the views manager (DetectedCutouts) rather than from fresh detection.
' Several steps are wrapped in empty Catch blocks, so a failure in one of them does not stop the
' steps that follow.
Imports Inventor

Public Class WymiarowanieWidokow

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Single application reference shared by every method and passed on to the helpers; it stays
    ''' Nothing until Inicjalizuj runs, and the private cutout and chamfer methods then exit without
    ''' doing anything.
    ''' </summary>
    Private Shared _inventor As Inventor.Application
    Public Shared EnableInventorArrangeDimensions As Boolean = True
    ''' <summary>
    ''' Feeds AddRadiusDimensions only for side-view cutouts; the main-view cutout pass always sets
    ''' AddRadiusDimensions to True, whatever this value is.
    ''' </summary>
    Private Shared ENABLE_CUTOUT_RADIUS_DIMENSIONS As Boolean = False

    ''' <summary>
    ''' Only stores the reference; it does not validate it, and a later call replaces the
    ''' application used by all subsequent dimensioning.
    ''' </summary>
    Public Shared Sub Inicjalizuj(inventorApp As Inventor.Application)
        _inventor = inventorApp
    End Sub

    ''' <summary>
    ''' Flat-pattern flow. The XY extents use a fixed scale of 1 instead of the sheet scale. Radii
    ''' and main-view cutouts come before the contour radii, and bend notes are added before the
    ''' bends themselves are dimensioned.
    ''' </summary>
    Public Shared Sub WymiarujBlachaRozwinieta(oSheet As Inventor.Sheet, oDrawingDoc As Inventor.DrawingDocument, menadzerWidokow As UtworzWidoki, tg As Inventor.TransientGeometry, Optional analiza As AnalizaTabeliIRzutow = Nothing)
        RoboOuterDimensionHelper.WymiarujGabarytXY(oSheet, "WIDOK1", 1, menadzerWidokow, tg)
        RoboOuterDimensionHelper.WymiarujGabarytZBlacha(_inventor, oDrawingDoc, "WIDOK BLACHA GRUBOSC", menadzerWidokow)

        RoboRadiusDimensionHelper.WymiarowaniePromieniBaseView(_inventor, oSheet)

        WymiarujWycieciaWidokuGlownego(oSheet, menadzerWidokow, analiza)
        ' Contour radii are used only when the analysis asks for a contour table and supplies at
        ' least three centermarks. Otherwise the outer outline is dimensioned without a table. For
        ' example, analiza = Nothing, or a table with two centermarks, both take the Else branch.
        Dim czyWymiarujKontur As Boolean = (analiza IsNot Nothing AndAlso analiza.TabelaKonturuPotrzebna AndAlso analiza.CentermarksKonturu IsNot Nothing AndAlso analiza.CentermarksKonturu.Count >= 3)
        If czyWymiarujKontur Then
            Try

                ' Errors here are swallowed, so a failed contour pass still lets the bend notes
                ' and bend dimensions run.
                RoboRadiusDimensionHelper.WymiarowaniePromieniKonturuNaWidoku(_inventor, oSheet, menadzerWidokow.WidokGlowny, analiza.CentermarksKonturu, 0.05)

            Catch
            End Try
        Else
            Try
                RoboRadiusDimensionHelper.WymiarowaniePromieniZewnetrznegoObrysuBezTabeli(_inventor, oSheet, menadzerWidokow.WidokGlowny, 0.03)
            Catch
            End Try
        End If

        LorbetorSheetMetalDimensionHelper.AddBendNotesToDrawing(oDrawingDoc)

        LorbetorSheetMetalDimensionHelper.WymiarujGieciaNaRozwinieciu(_inventor, oSheet, tg, menadzerWidokow)
    End Sub

    ''' <summary>
    ''' Bent-part flow: extents on the "BLACHA PO GIECIU" view at scale 1, thickness from the "WIDOK
    ''' BLACHA DÓŁ" view, then centerlines for the whole document. No hole, cutout or chamfer steps
    ''' run here.
    ''' </summary>
    Public Shared Sub WymiarujBlachaZgieta(oSheet As Inventor.Sheet, oDrawingDoc As Inventor.DrawingDocument, menadzerWidokow As UtworzWidoki, tg As Inventor.TransientGeometry)
        RoboOuterDimensionHelper.WymiarujGabarytXY(oSheet, "BLACHA PO GIECIU", 1, menadzerWidokow, tg)
        RoboOuterDimensionHelper.WymiarujGabarytZBlacha(_inventor, oDrawingDoc, "WIDOK BLACHA DÓŁ", menadzerWidokow)
        Dim centerLinesAdder = New ThisRule_ROBOCENTERLINE(_inventor)
        centerLinesAdder.ApplyToDocument(oDrawingDoc, False)
    End Sub

    ''' <summary>
    ''' Ordinary-part flow. Extents and centerlines come first, then sections, then side-view holes.
    ''' The side-view cutouts follow the holes so they can reuse the hole ordinate sets. Contour
    ''' radii, optional chamfers and thread-sleeve notes come last.
    ''' </summary>
    Public Shared Sub WymiarujZwyklaCzesc(oSheet As Sheet, oDrawingDoc As DrawingDocument, menadzerSiatki As MenadzerRozmiaruArkusza, menadzerWidokow As UtworzWidoki, tg As TransientGeometry, Optional wymiarujFazy As Boolean = True, Optional analiza As AnalizaTabeliIRzutow = Nothing)
        RoboOuterDimensionHelper.WymiarujGabarytXY(oSheet, "WIDOK1", menadzerSiatki.SkalaDouble, menadzerWidokow, tg)
        RoboOuterDimensionHelper.WymiarGabarytowyZ(_inventor, oSheet, menadzerSiatki.SkalaDouble, menadzerWidokow)
        Dim centerLinesAdder = New ThisRule_ROBOCENTERLINE(_inventor)
        centerLinesAdder.ApplyToDocument(oDrawingDoc, False)

        ' Per-view ordinate set pairs, keyed by view name. They are handed to the side-hole helper
        ' and later read by the cutout pass, so both steps can add to the same horizontal and
        ' vertical sets.
        Dim sideOrdinateSets As Dictionary(Of String, LorbetorSideOrdinateSetPair)

        ' Section dimensioning gets the hole table from the analysis when one exists. Any
        ' exception is ignored so the hole steps still run.
        Try
            Dim tabelaAnalizy As HoleTable = Nothing
            If analiza IsNot Nothing Then tabelaAnalizy = analiza.TabelaOtworowZAnalizy
            Dim sections = New WymiarowaniePrzekrojowNowe(oSheet, _inventor, menadzerWidokow, tabelaAnalizy)
            sections.UruchomWymiarowanie()
        Catch ex As Exception
        End Try

        ' The comparer is case-insensitive, so "widok lewy" and "WIDOK LEWY" resolve to the same
        ' pair when the cutout pass looks it up.
        sideOrdinateSets = New Dictionary(Of String, LorbetorSideOrdinateSetPair)(StringComparer.OrdinalIgnoreCase)

        RoboSideHoleDimensionHelper.WymiarowanieOtwNaRzutachBocznych(_inventor, oSheet, menadzerWidokow.ListaWidokow, menadzerSiatki.SkalaDouble, False, tg, sideOrdinateSets)
        RoboSideHoleDimensionHelper.OpisywanieOtwNaRzutachBocznych(_inventor, oSheet, menadzerSiatki.SkalaDouble, tg)

        RoboAuxHoleDimensionHelper.WymiarujIOpiszRzutyPomocnicze(_inventor, oSheet, menadzerSiatki.SkalaDouble, tg, Nothing)
        RoboRadiusDimensionHelper.WymiarowaniePromieniBaseView(_inventor, oSheet)
        ' Must run after WymiarowanieOtwNaRzutachBocznych, because it reads the ordinate sets that
        ' call may have placed in sideOrdinateSets.
        WymiarujWycieciaNaWidokachBocznych(oSheet, menadzerWidokow, sideOrdinateSets, analiza)
        ' Unlike the flat-pattern flow, an absent analysis skips both radius branches. There is
        ' also no minimum centermark count before the contour branch.
        If analiza IsNot Nothing Then
            If analiza.TabelaKonturuPotrzebna Then
                Try
                    RoboRadiusDimensionHelper.WymiarowaniePromieniKonturuNaWidoku(_inventor, oSheet, menadzerWidokow.WidokGlowny, analiza.CentermarksKonturu, 0.05)
                Catch
                End Try
            Else
                Try
                    RoboRadiusDimensionHelper.WymiarowaniePromieniZewnetrznegoObrysuBezTabeli(_inventor, oSheet, menadzerWidokow.WidokGlowny, 0.03)
                Catch
                End Try
            End If
        End If

        ' The main view is left out of chamfer dimensioning whenever a contour table is needed,
        ' the same condition that selects the contour-radius branch above.
        If wymiarujFazy Then
            Dim pominWidokGlownyFaz As Boolean = (analiza IsNot Nothing AndAlso analiza.TabelaKonturuPotrzebna)
            WymiarujFazyNaWidokachZwyklejCzesci(oSheet, menadzerWidokow, pominWidokGlownyFaz)
        End If

        LorbetorThreadSleeveInfoHelper.InformacjaOTulejachGwintowanych(oDrawingDoc)


    End Sub

    ''' <summary>
    ''' Shaft flow. analiza must not be Nothing, because WynikWalek is read straight away. Item2 of
    ''' WynikWalek names a view that is removed from the shaft view list, while Item3 and Item4 go
    ''' to the outer-contour helper.
    ''' </summary>
    Public Shared Sub WymiarujWalek(oSheet As Sheet, oDrawingDoc As DrawingDocument, menadzerWidokow As UtworzWidoki, analiza As AnalizaTabeliIRzutow, menadzerSiatki As MenadzerRozmiaruArkusza, tg As TransientGeometry)
        RoboOuterDimensionHelper.WymiarujZewnetrznyKontur(_inventor, analiza.WynikWalek.Item3, analiza.WynikWalek.Item4)
        ' If Item2 is Nothing, an empty name is passed to Remove instead of a view name.
        analiza.ListaWidokowWalek.Remove(If(analiza.WynikWalek.Item2 IsNot Nothing, analiza.WynikWalek.Item2.Name, ""))
        ' Intersect keeps only names the views manager also lists, in the order of
        ' ListaWidokowWalek, and drops duplicates. The first remaining entry becomes the base view
        ' for X extents and the profile.
        analiza.ListaWidokowWalek = analiza.ListaWidokowWalek.Intersect(menadzerWidokow.ListaWidokow).ToList()

        ' With no remaining shaft views, the profile, radius and chamfer steps are skipped, but
        ' sections, side holes, centerlines and sleeve notes still run.
        If analiza.ListaWidokowWalek.Count > 0 Then
            ' 1. Wymiarowanie gabarytu X (używa do tego JEDNEGO pierwszego widoku z listy)
            Dim firstDimView = analiza.ListaWidokowWalek(0)
            RoboOuterDimensionHelper.WymiarujGabarytXWalek(oSheet, firstDimView, menadzerSiatki.SkalaDouble, tg, menadzerWidokow)

            ' Przypisujemy firstdv do zmiennej pomocniczej
            Dim fdv As String = firstDimView
            ' 2. Wymiarowanie PROFILU WAŁKA i głównych średnic
            Dim bazowyWidokBoczny As Inventor.DrawingView = oSheet.DrawingViews.Cast(Of Inventor.DrawingView)().FirstOrDefault(Function(v) v.Name = fdv)

            ' Przekazujemy cały obiekt struct
            RoboShaftDimensionHelper.WymiarujProfilWalekBoczny(_inventor, oSheet, bazowyWidokBoczny, menadzerSiatki.SkalaDouble, True, True, True, analiza.WynikWalek.Item2)

            ' bazowyWidokBoczny is Nothing if no sheet view has the exact (case-sensitive) name,
            ' and it is passed on as it is.
            RoboRadiusDimensionHelper.WymiarowaniePromieniWalkaNaWidoku(_inventor, oSheet, bazowyWidokBoczny)

            RoboChamferDimensionHelper.WymiarowanieFazWalkaNaWidoku(_inventor, oSheet, bazowyWidokBoczny)

        End If

        Try
            Dim tabelaAnalizy As HoleTable = Nothing
            If analiza IsNot Nothing Then tabelaAnalizy = analiza.TabelaOtworowZAnalizy
            Dim sections = New WymiarowaniePrzekrojowNowe(oSheet, _inventor, menadzerWidokow, tabelaAnalizy)
            sections.UruchomWymiarowanie()
        Catch ex As Exception
        End Try
        ' Passes Nothing for the ordinate-set dictionary, so no sets are collected here. The shaft
        ' flow has no side-view cutout pass to share them with.
        RoboSideHoleDimensionHelper.WymiarowanieOtwNaRzutachBocznych(_inventor, oSheet, menadzerWidokow.ListaWidokow, menadzerSiatki.SkalaDouble, True, tg, Nothing)
        RoboSideHoleDimensionHelper.OpisywanieOtwNaRzutachBocznych(_inventor, oSheet, menadzerSiatki.SkalaDouble, tg)

        Dim fadd = New ThisRule_ROBOCENTERLINE(_inventor)
        fadd.ApplyToDocument(oDrawingDoc, False)
        LorbetorThreadSleeveInfoHelper.InformacjaOTulejachGwintowanych(oDrawingDoc)


    End Sub


    ''' <summary>
    ''' Dimensions detected cutouts on the side and main projected views of an ordinary part. For
    ''' each qualifying view, it keeps only the cutouts the coverage helper reports as visible,
    ''' reuses any ordinate sets left by the hole pass, and hands the rest to
    ''' RoboCutoutDimensionHelper. Any exception ends the whole loop and is only logged.
    ''' </summary>
    Private Shared Sub WymiarujWycieciaNaWidokachBocznych(oSheet As Sheet,
                                                      menadzerWidokow As UtworzWidoki,
                                                      existingSets As Dictionary(Of String, LorbetorSideOrdinateSetPair),
                                                      Optional analiza As AnalizaTabeliIRzutow = Nothing,
                                                      Optional clearDimensionLog As Boolean = True)
        Try
            If _inventor Is Nothing Then Exit Sub
            If oSheet Is Nothing Then Exit Sub
            If menadzerWidokow Is Nothing Then Exit Sub

            If clearDimensionLog Then
                Try
                    ' Clears the cutout log when clearDimensionLog is set. That is why the
                    ' per-view options below use ClearLog = False: clearing there would erase the
                    ' lines already written by this method.
                    RoboLog.ClearLogFile("ROBO_CUTOUT_DIMENSION_log.txt", "ROBODRAW", True)
                Catch
                End Try
            End If

            ' Separates "no cutout source given" from "source given but empty", so the log records
            ' which of the two caused the skip.
            If Not menadzerWidokow.DetectedCutoutsProvided Then
                If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                    LogCutoutDimensionCall("CUTOUT SIDE DIM SKIP | reason=cutout_source_not_provided")
                End If
                Exit Sub
            End If

            Dim cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = menadzerWidokow.DetectedCutouts

            If cutouts Is Nothing OrElse cutouts.Count = 0 Then
                If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                    LogCutoutDimensionCall("CUTOUT SIDE DIM SKIP | reason=provided_cutout_list_is_empty")
                End If
                Exit Sub
            End If

            If cutouts Is Nothing OrElse cutouts.Count = 0 Then
                If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                    LogCutoutDimensionCall("CUTOUT SIDE DIM SKIP | reason=no_cutouts")
                End If
                Exit Sub
            End If

            If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                LogCutoutDimensionCall("CUTOUT SIDE DIM START | detected=" & cutouts.Count.ToString())
            End If

            ' Walks every view on the sheet. A view is processed only if it passes the type and
            ' name check and, when the manager has a view list, its name is in that list
            ' (case-insensitive).
            For Each view As DrawingView In oSheet.DrawingViews
                If Not CzyWidokDoWymiarowaniaCutoutow(view) Then Continue For

                If menadzerWidokow.ListaWidokow IsNot Nothing Then
                    If Not menadzerWidokow.ListaWidokow.Any(Function(name) String.Equals(name, view.Name, StringComparison.OrdinalIgnoreCase)) Then Continue For
                End If

                ' Returns the stable keys of cutouts visible in this view.
                ' FiltrujCutoutyPoKluczach then turns those keys back into cutout objects.
                Dim visibleKeys As HashSet(Of String) = LorbetorCutoutViewCoverageHelper.PobierzKluczeCutoutowWidoczneWWidoku(view, cutouts, 7, True)

                If visibleKeys Is Nothing OrElse visibleKeys.Count = 0 Then
                    If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                        LogCutoutDimensionCall("CUTOUT SIDE VIEW SKIP | view=" & view.Name & " | reason=no_true_shape_cutouts")
                    End If
                    Continue For
                End If

                Dim cutoutsForThisView As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = FiltrujCutoutyPoKluczach(cutouts, visibleKeys)

                ' Keys can be returned without any matching cutout when the generated fallback
                ' keys differ. Such a view is then logged and skipped.
                If cutoutsForThisView.Count = 0 Then
                    If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                        LogCutoutDimensionCall("CUTOUT SIDE VIEW SKIP | view=" & view.Name & " | reason=keys_not_resolved")
                    End If
                    Continue For
                End If

                Dim oORDset As OrdinateDimensionSet = Nothing
                Dim oOrdVERTset As OrdinateDimensionSet = Nothing

                ' When the hole pass left no pair for this view, both sets stay Nothing, and
                ' CreateOrdinateSetsWhenMissing lets the helper create them.
                If existingSets IsNot Nothing AndAlso existingSets.ContainsKey(view.Name) Then
                    Dim pair As LorbetorSideOrdinateSetPair = existingSets(view.Name)
                    If pair IsNot Nothing Then
                        oORDset = pair.HorizontalSet
                        oOrdVERTset = pair.VerticalSet
                    End If
                End If
                If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                    LogCutoutDimensionCall("CUTOUT SIDE VIEW DIM | view=" & view.Name & " | cutouts=" & cutoutsForThisView.Count.ToString() & " | keyCount=" & visibleKeys.Count.ToString() & " | existingH=" & (oORDset IsNot Nothing).ToString() & " | existingV=" & (oOrdVERTset IsNot Nothing).ToString())
                End If

                ' The main-view skip of closed-cutout ordinates is requested only when the
                ' internal-contour setting is on and the analysis reports that an inner contour
                ' table is needed.
                Dim options As New RoboCutoutDimensionHelper.Options With {
            .ClearLog = False,
            .EnableLog = True,
            .CreateOrdinateSetsWhenMissing = True,
            .AutoResolveOriginWhenMissing = True,
            .UseRobodrawOriginPolicy = True,
            .AddRadiusDimensions = ENABLE_CUTOUT_RADIUS_DIMENSIONS,
            .DimensionClosedCutouts = My.Settings.RD_EnableInternalContourTable,
            .SkipClosedCutoutOrdinateOnMainView = (My.Settings.RD_EnableInternalContourTable AndAlso analiza IsNot Nothing AndAlso analiza.TabelaKonturuWewPotrzebna),
            .AddClosedCutoutRadiusDimensions = My.Settings.RD_EnableInternalContourTable,
            .MaxClosedCutoutRadiusDimensions = 8,
            .LogEveryMappedCurve = False,
            .EnableProjectedGeometryFallback = False
        }

                ' Each view gets its own filtered cutout list and options object. The section
                ' sketches from the manager are passed the same way as in the main-view pass.
                RoboCutoutDimensionHelper.WymiarujWycieciaNaWidoku(
            _inventor,
            oSheet,
            view,
            cutoutsForThisView,
            options,
            oORDset,
            oOrdVERTset,
            Nothing,
            menadzerWidokow.SectionSketches)
            Next

            If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                LogCutoutDimensionCall("CUTOUT SIDE DIM END")
            End If

        Catch ex As Exception
            If RoboLog.ENABLE_CUTOUT_DIMENSION_LOG Then
                LogCutoutDimensionCall("CUTOUT SIDE DIM FAIL | err=" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only non-section, non-detail views whose trimmed, upper-cased name is one of five
    ''' fixed names. For example, " widok lewy " becomes "WIDOK LEWY" and passes. Any exception
    ''' while reading the view counts as a rejection.
    ''' </summary>
    Private Shared Function CzyWidokDoWymiarowaniaCutoutow(view As DrawingView) As Boolean
        If view Is Nothing Then Return False

        Try
            If view.ViewType = DrawingViewTypeEnum.kSectionDrawingViewType OrElse
           view.ViewType = DrawingViewTypeEnum.kDetailDrawingViewType Then
                Return False
            End If
        Catch
            Return False
        End Try

        Dim viewName As String = ""

        Try
            viewName = view.Name.Trim().ToUpperInvariant()
        Catch
            Return False
        End Try

        If viewName = "WIDOK1" OrElse
       viewName = "WIDOK LEWY" OrElse
       viewName = "WIDOK PRAWY" OrElse
       viewName = "WIDOK GÓRA" OrElse
       viewName = "WIDOK DÓŁ" Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the cutouts whose key is in visibleKeys, in input order. A cutout with a blank
    ''' StableKey gets "CUTOUT_" plus its 1-based position. The counter advances before the Nothing
    ''' check, so a blank-key third item becomes "CUTOUT_3" even if an earlier item was Nothing. An
    ''' empty key set returns an empty list.
    ''' </summary>
    Private Shared Function FiltrujCutoutyPoKluczach(
    cutouts As IEnumerable(Of RoboCutoutDetector.RoboCutoutFeature3D),
    visibleKeys As HashSet(Of String)) As List(Of RoboCutoutDetector.RoboCutoutFeature3D)

        Dim result As New List(Of RoboCutoutDetector.RoboCutoutFeature3D)

        If cutouts Is Nothing OrElse visibleKeys Is Nothing OrElse visibleKeys.Count = 0 Then
            Return result
        End If

        Dim counter As Integer = 0

        For Each item In cutouts
            counter += 1

            If item Is Nothing Then Continue For

            Dim stableKey As String

            If String.IsNullOrWhiteSpace(item.StableKey) Then
                stableKey = "CUTOUT_" & counter.ToString()
            Else
                stableKey = item.StableKey
            End If

            If visibleKeys.Contains(stableKey) Then
                result.Add(item)
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Rechecks the logging flag and swallows any write error, so logging can never end a
    ''' dimensioning pass.
    ''' </summary>
    Private Shared Sub LogCutoutDimensionCall(text As String)
        Try
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DIMENSION_LOG, "ROBO_CUTOUT_DIMENSION_log.txt", text, "ROBODRAW")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Dimensions cutouts on the main view only. It needs the view's referenced document to be a
    ''' part, and it applies no view-name filter. Unlike the side views, it always adds radius
    ''' dimensions, clears the log through its options, and passes no existing ordinate sets.
    ''' </summary>
    Private Shared Sub WymiarujWycieciaWidokuGlownego(oSheet As Sheet, menadzerWidokow As UtworzWidoki, Optional analiza As AnalizaTabeliIRzutow = Nothing, Optional clearDetectorLog As Boolean = True)
        Try
            If _inventor Is Nothing OrElse oSheet Is Nothing OrElse menadzerWidokow Is Nothing OrElse menadzerWidokow.WidokGlowny Is Nothing Then Exit Sub

            Dim view As DrawingView = menadzerWidokow.WidokGlowny

            Dim part As PartDocument = Nothing
            Try
                part = TryCast(view.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
            Catch
                part = Nothing
            End Try

            If part Is Nothing Then
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DIMENSION_LOG, "ROBO_CUTOUT_DIMENSION_log.txt", "CUTOUT DIM CALL SKIP | reason=main_view_has_no_part_document", "ROBODRAW")
                Exit Sub
            End If

            If Not menadzerWidokow.DetectedCutoutsProvided Then
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DIMENSION_LOG, "ROBO_CUTOUT_DIMENSION_log.txt", "CUTOUT MAIN DIM SKIP | reason=cutout_source_not_provided", "ROBODRAW")
                Exit Sub
            End If

            Dim cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = menadzerWidokow.DetectedCutouts

            If cutouts Is Nothing OrElse cutouts.Count = 0 Then
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DIMENSION_LOG, "ROBO_CUTOUT_DIMENSION_log.txt", "CUTOUT MAIN DIM SKIP | reason=provided_cutout_list_is_empty | view=" & view.Name, "ROBODRAW")
                Exit Sub
            End If

            If cutouts Is Nothing OrElse cutouts.Count = 0 Then
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DIMENSION_LOG, "ROBO_CUTOUT_DIMENSION_log.txt", "CUTOUT DIM CALL SKIP | reason=no_cutouts_detected | view=" & view.Name, "ROBODRAW")
                Exit Sub
            End If

            Dim options = New RoboCutoutDimensionHelper.Options With {
                .ClearLog = True,
                .EnableLog = True,
                .CreateOrdinateSetsWhenMissing = True,
                .AutoResolveOriginWhenMissing = True,
                .UseRobodrawOriginPolicy = True,
                .AddRadiusDimensions = True,
                .DimensionClosedCutouts = My.Settings.RD_EnableInternalContourTable,
                .SkipClosedCutoutOrdinateOnMainView = (My.Settings.RD_EnableInternalContourTable AndAlso analiza IsNot Nothing AndAlso analiza.TabelaKonturuWewPotrzebna),
                .AddClosedCutoutRadiusDimensions = My.Settings.RD_EnableInternalContourTable,
                .MaxClosedCutoutRadiusDimensions = 8,
                .LogEveryMappedCurve = False,
                .EnableProjectedGeometryFallback = False
            }

            RoboCutoutDimensionHelper.WymiarujWycieciaNaWidoku(
            _inventor,
            oSheet,
            view,
            cutouts,
            options,
            Nothing,
            Nothing,
            Nothing,
            menadzerWidokow.SectionSketches
        )
        Catch ex As Exception
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DIMENSION_LOG, "ROBO_CUTOUT_DIMENSION_log.txt", "CUTOUT DIM CALL FAIL | " & ex.Message, "ROBODRAW")
        End Try
    End Sub

    ''' <summary>
    ''' Dimensions chamfers view by view. Left, right and section B share one key set, while top,
    ''' bottom and section A share another; each group is passed with its own label, and the main
    ''' view gets no set. The call order decides which view in a group is handled first with its
    ''' set.
    ''' </summary>
    Private Shared Sub WymiarujFazyNaWidokachZwyklejCzesci(oSheet As Sheet, menadzerWidokow As UtworzWidoki, Optional pominWidokGlowny As Boolean = False)
        Try
            If _inventor Is Nothing OrElse oSheet Is Nothing OrElse menadzerWidokow Is Nothing Then Exit Sub

            Dim globalDedupKeysLR As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim globalDedupKeysGD As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If Not pominWidokGlowny Then
                WymiarujFazyNaWidokuPoNazwie(oSheet, menadzerWidokow, "WIDOK1", Nothing, "")
            End If
            WymiarujFazyNaWidokuPoNazwie(oSheet, menadzerWidokow, "WIDOK LEWY", globalDedupKeysLR, "LEWY_PRAWY")
            WymiarujFazyNaWidokuPoNazwie(oSheet, menadzerWidokow, "WIDOK PRAWY", globalDedupKeysLR, "LEWY_PRAWY")
            WymiarujFazyNaPrzekrojuPoNazwie(oSheet, menadzerWidokow, "B", globalDedupKeysLR, "LEWY_PRAWY")
            WymiarujFazyNaWidokuPoNazwie(oSheet, menadzerWidokow, "WIDOK GÓRA", globalDedupKeysGD, "GORA_DOL")
            WymiarujFazyNaWidokuPoNazwie(oSheet, menadzerWidokow, "WIDOK DÓŁ", globalDedupKeysGD, "GORA_DOL")
            WymiarujFazyNaPrzekrojuPoNazwie(oSheet, menadzerWidokow, "A", globalDedupKeysGD, "GORA_DOL")

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Looks the view up by name (case-insensitive), checks its type and name, and checks that it
    ''' is in the manager's view list. If the manager or its list is Nothing, the list check is
    ''' skipped rather than stopping the call.
    ''' </summary>
    Private Shared Sub WymiarujFazyNaWidokuPoNazwie(oSheet As Sheet,
                                                    menadzerWidokow As UtworzWidoki,
                                                    viewName As String,
                                                    globalDedupKeys As HashSet(Of String),
                                                    globalDedupLabel As String)
        Try
            If _inventor Is Nothing OrElse oSheet Is Nothing Then Exit Sub
            If String.IsNullOrWhiteSpace(viewName) Then Exit Sub

            Dim view As DrawingView = oSheet.DrawingViews.Cast(Of DrawingView)().FirstOrDefault(Function(v) String.Equals(v.Name, viewName, StringComparison.OrdinalIgnoreCase))
            If view Is Nothing Then Exit Sub
            If Not CzyWidokDoWymiarowaniaFazZwyklejCzesci(view) Then Exit Sub
            If menadzerWidokow IsNot Nothing AndAlso menadzerWidokow.ListaWidokow IsNot Nothing AndAlso Not menadzerWidokow.ListaWidokow.Any(Function(name) String.Equals(name, view.Name, StringComparison.OrdinalIgnoreCase)) Then Exit Sub

            RoboChamferDimensionHelper.WymiarowanieFazNaWidoku(_inventor,
                                                              oSheet,
                                                              view,
                                                              "DODAJ FAZY | " & view.Name,
                                                              globalDedupKeys, globalDedupLabel)

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Section views are fetched through the manager and bypass the type and name check, because
    ''' that check rejects section views. A missing manager or section ends the call silently.
    ''' </summary>
    Private Shared Sub WymiarujFazyNaPrzekrojuPoNazwie(
      oSheet As Sheet,
      menadzerWidokow As UtworzWidoki,
      sectionName As String,
      globalDedupKeys As HashSet(Of String),
      globalDedupLabel As String)
        Try
            If _inventor Is Nothing OrElse oSheet Is Nothing OrElse menadzerWidokow Is Nothing Then Exit Sub
            If String.IsNullOrWhiteSpace(sectionName) Then Exit Sub
            Dim targetView As DrawingView = menadzerWidokow.PobierzPrzekrojPoNazwie(sectionName)
            If targetView Is Nothing Then Exit Sub

            RoboChamferDimensionHelper.WymiarowanieFazNaWidoku(_inventor, oSheet, targetView, "DODAJ FAZY PRZEKRÓJ " & sectionName, globalDedupKeys, globalDedupLabel)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same rule as CzyWidokDoWymiarowaniaCutoutow: five fixed names compared after
    ''' trimming and upper-casing, with section and detail views and any read error rejected.
    ''' </summary>
    Private Shared Function CzyWidokDoWymiarowaniaFazZwyklejCzesci(view As DrawingView) As Boolean
        If view Is Nothing Then Return False

        Try
            If view.ViewType = DrawingViewTypeEnum.kSectionDrawingViewType OrElse
               view.ViewType = DrawingViewTypeEnum.kDetailDrawingViewType Then
                Return False
            End If
        Catch
            Return False
        End Try

        Dim viewName As String = ""

        Try
            viewName = view.Name.Trim().ToUpperInvariant()
        Catch
            Return False
        End Try

        If viewName = "WIDOK1" OrElse
           viewName = "WIDOK LEWY" OrElse
           viewName = "WIDOK PRAWY" OrElse
           viewName = "WIDOK GÓRA" OrElse
           viewName = "WIDOK DÓŁ" Then
            Return True
        End If

        Return False
    End Function


End Class
