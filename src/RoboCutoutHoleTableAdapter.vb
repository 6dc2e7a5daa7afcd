' Turns slot, counterbored-slot and keyhole cutouts reported by a 3D detector into hole-table rows
' on an Inventor drawing sheet. BuildWIDOK1CutoutHolePoints projects each feature's two arc
' centers into the main view and measures them in model millimetres from a lower-left origin, with
' one description text per feature. CreateCentermarksForCutoutPoints then binds each point to a
' centermark it finds or creates. The bindings feed an existing table, a mixed table built
' together with the view's native holes, or a cutout-only table. Descriptions are then written
' into the description column, rows with equal descriptions are grouped, and hole tags are moved
' onto the arc edge. Rows and bindings are matched by shared centermark objects or by X/Y within a
' small millimetre tolerance.
Imports Inventor

Module RoboCutoutHoleTableAdapter

    ''' <summary>
    ''' Log file name and folder handed to RoboLog by SafeClearLog and Log. Whether anything is
    ''' written also depends on RoboLog.ENABLE_CUTOUT_TABLE_LOG and Options.EnableLog.
    ''' </summary>
    Private Const LOG_FILE As String = "ROBO_CUTOUT_HOLE_TABLE_ADAPTER_log.txt"
    Private Const LOG_FOLDER As String = "ROBODRAW"

    ''' <summary>
    ''' 0.001 cm (0.01 mm), in model or sheet centimetres. Two 3D points closer than this count as
    ''' one center. Sheet X values closer than this count as equal when points of one feature are
    ''' sorted, so the sort falls back to Y.
    ''' </summary>
    Private Const DEFAULT_POINT_TOL_CM As Double = 0.001

    ''' <summary>
    ''' Accepted band for the true-shape test: measured sheet distance divided by the expected one
    ''' (model distance × view scale). These are the defaults copied into Options.
    ''' </summary>
    Private Const TRUE_SHAPE_RATIO_MIN As Double = 0.95
    Private Const TRUE_SHAPE_RATIO_MAX As Double = 1.05
    ''' <summary>
    ''' Two diameters in centimetres match when they differ by at most 0.001 cm. Used to tie
    ''' detected arc edges and model parameters to the diameter shown in a description.
    ''' </summary>
    Private Const HOLE_DIAMETER_MATCH_TOL_CM As Double = 0.001
    ''' <summary>
    ''' Radius in millimetres within which a table row's parsed X/Y and a cutout point's Xmm/Ymm
    ''' count as the same position. Every row-matching, de-duplication and limit check in this
    ''' module uses it.
    ''' </summary>
    Private Const ROW_COORD_MATCH_TOL_MM As Double = 0.05
    ''' <summary>
    ''' Upper bound checked by ExceedsCutoutTablePointLimit, which counts native rows plus the
    ''' cutout points not already at a native row position.
    ''' </summary>
    Friend Const MAX_TABLE_POINTS_WITH_CUTOUTS As Integer = 130


    ''' <summary>
    ''' Settings shared by every entry point. Entry points other than BuildWIDOK1CutoutHolePoints
    ''' create their default with ClearLog = False, so only point building wipes the log file.
    ''' </summary>
    Friend Class Options
        Public Property ClearLog As Boolean = True
        Public Property EnableLog As Boolean = True

        ''' <summary>
        ''' When true, point building stops unless the view is named MainViewName (compared ignoring
        ''' case), and the true-shape test repeats the same check.
        ''' </summary>
        Public Property RequireMainViewName As Boolean = True
        Public Property MainViewName As String = "WIDOK1"

        Public Property RequireTrueShape As Boolean = True

        Public Property TrueShapeRatioMin As Double = TRUE_SHAPE_RATIO_MIN
        Public Property TrueShapeRatioMax As Double = TRUE_SHAPE_RATIO_MAX
        ''' <summary>
        ''' Margin added on every side of the view rectangle when the true-shape test checks that
        ''' both projected centers lie inside the view.
        ''' </summary>
        Public Property ViewBoxMarginCm As Double = 0.25

        ''' <summary>
        ''' Written in front of depth values in descriptions. ToInventorFormattedText only swaps "▽"
        ''' and "▼" for the drawing font glyph, so any other symbol reaches the table as plain text.
        ''' </summary>
        Public Property DepthSymbol As String = "▽"

        Public Property IncludeSlots As Boolean = True
        Public Property IncludeCounterboreSlots As Boolean = True
        Public Property IncludeKeyholes As Boolean = True

        ''' <summary>
        ''' Only MmCoord reads this, and MmCoord output appears only in log lines. It is clamped to
        ''' 0..6 there.
        ''' </summary>
        Public Property CoordinateDecimals As Integer = 3

        ''' <summary>
        ''' Lets CreateCentermarksForCutoutPoints draw a tiny helper sketch circle when no arc or
        ''' circle drawing curve has its center close enough to the point.
        ''' </summary>
        Public Property UseSketchCircleFallbackForCentermark As Boolean = True
        ''' <summary>
        ''' Radius of that helper circle in sheet centimetres. Values below 0.001 are raised to
        ''' 0.001 when the circle is drawn.
        ''' </summary>
        Public Property HelperCircleRadiusCm As Double = 0.01

        Public Property IncludeHoleFitsInOpis As Boolean = True
    End Class

    ''' <summary>
    ''' One hole-table row: one arc center of one cutout feature. It carries model, sheet and table
    ''' coordinates together with the shared description text.
    ''' </summary>
    Friend Class RoboCutoutHoleTablePoint
        ''' <summary>
        ''' Built as the feature key plus "|P" and a 1-based index, e.g. "K|P2", and rewritten after
        ''' the points of a feature are sorted.
        ''' </summary>
        Public Property StableKey As String
        Public Property FeatureKey As String
        Public Property FeatureKind As RoboCutoutDetector.RoboCutoutKind
        Public Property PointIndex As Integer
        ''' <summary>
        ''' Set to 1..n by SortTablePoints in the final table order. A value of 0 or less is treated
        ''' as "last" when tags are grouped.
        ''' </summary>
        Public Property SourceOrder As Integer
        Public Property ModelPoint As Point
        Public Property SheetPoint As Point2d

        ''' <summary>
        ''' The arc radius in model centimetres times the view scale. It is the distance from the
        ''' centermark at which the hole tag is placed. Zero means the radius was not resolved.
        ''' </summary>
        Public Property TagRadiusSheetCm As Double

        ''' <summary>
        ''' Position relative to the resolved origin, converted back to model millimetres. These
        ''' values are compared with the X/Y text that the hole table shows.
        ''' </summary>
        Public Property Xmm As Double
        Public Property Ymm As Double
        ''' <summary>
        ''' Multi-line description. Lines are joined with CRLF and turned into formatted-text breaks
        ''' when written to a cell.
        ''' </summary>
        Public Property Opis As String
    End Class

    ''' <summary>
    ''' Pairs a table point with the centermark that stands for it on the sheet. Every table
    ''' operation below works from these pairs.
    ''' </summary>
    Friend Class CutoutHoleTableCentermarkBinding
        Public Property Point As RoboCutoutHoleTablePoint
        Public Property Centermark As Centermark
    End Class

    ''' <summary>
    ''' Links a binding to the hole tag of its row, so tags with the same description can be sorted
    ''' and matched together.
    ''' </summary>
    Private Class CutoutTagBinding
        Public Property Binding As CutoutHoleTableCentermarkBinding
        Public Property Tag As HoleTag
    End Class

    ''' <summary>
    ''' Result of looking up the parameter that drives a diameter. The multipliers turn the
    ''' parameter value into a diameter: 2 for a sketch radius dimension, 1 otherwise.
    ''' </summary>
    Friend Class HoleFitResolution
        Public Property Suffix As String
        Public Property NominalDiameterCm As Double
        Public Property Source As String
        Public Property SourceParameter As Parameter
        Public Property DiameterMultiplier As Double = 1.0
        Public Property ToleranceMultiplier As Double = 1.0
    End Class

    ''' <summary>
    ''' Builds table points for every accepted cutout. Each feature goes through a kind filter, the
    ''' true-shape test and the two-center lookup. Each center is projected to the sheet and
    ''' converted to millimetres from the origin. The feature's points are sorted and renumbered,
    ''' and the whole list is then regrouped by SortTablePoints. Any failed precondition returns an
    ''' empty list, never Nothing.
    ''' </summary>
    Friend Function BuildWIDOK1CutoutHolePoints(
            app As Inventor.Application,
            sheet As Inventor.Sheet,
            mainView As Inventor.DrawingView,
            cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D),
            Optional originSheetPoint As Inventor.Point2d = Nothing,
            Optional opt As Options = Nothing) As List(Of RoboCutoutHoleTablePoint)

        ' The log is cleared only when logging is enabled globally. Options.EnableLog is not
        ' consulted here, and ClearLog defaults to true.
        If opt Is Nothing Then opt = New Options()
        If opt.ClearLog Then
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then SafeClearLog()
        End If

        Dim result As New List(Of RoboCutoutHoleTablePoint)()

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "------------------------------------------------------------ START")
        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT HOLE TABLE ADAPTER | view=" & SafeViewName(mainView))

        If app Is Nothing OrElse sheet Is Nothing OrElse mainView Is Nothing Then
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "ADAPTER STOP | reason=null_app_sheet_or_view")
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "------------------------------------------------------------ END")
            Return result
        End If

        If cutouts Is Nothing OrElse cutouts.Count = 0 Then
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "ADAPTER STOP | reason=no_cutouts")
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "------------------------------------------------------------ END")
            Return result
        End If

        ' The name check uses OrdinalIgnoreCase, so "widok1" passes for the default "WIDOK1".
        ' SafeViewName returns "" when the name cannot be read, which fails the check.
        If opt.RequireMainViewName AndAlso
           Not String.Equals(SafeViewName(mainView), opt.MainViewName, StringComparison.OrdinalIgnoreCase) Then

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "ADAPTER STOP | reason=not_main_view | expected=" & opt.MainViewName & " | actual=" & SafeViewName(mainView))
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "------------------------------------------------------------ END")
            Return result
        End If

        ' Without a caller-supplied origin, the lower-left extent of the view's curves is used.
        ' That fails only when the view has neither readable curves nor a readable box.
        If originSheetPoint Is Nothing Then
            originSheetPoint = ResolveWidok1LowerLeftOrigin(app, sheet, mainView, opt)
        End If

        If originSheetPoint Is Nothing Then
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "ADAPTER STOP | reason=cannot_resolve_origin")
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "------------------------------------------------------------ END")
            Return result
        End If

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "ORIGIN | sheet=" & P2(originSheetPoint) &
                " | viewScale=" & Fmt(mainView.Scale, 6))

        Dim skippedFeatures As Integer = 0

        For Each f3d In cutouts

            If f3d Is Nothing Then Continue For

            ' Features of kinds other than the three table kinds, or kinds switched off in
            ' Options, are dropped silently and are not counted in skippedFeatures.
            If Not IsTableCutoutKind(f3d, opt) Then Continue For

            ' The true-shape test rejects features whose center spacing is foreshortened on the
            ' sheet, i.e. features not seen face-on in this view.
            If opt.RequireTrueShape Then
                If Not IsCutoutOnMainViewAsTrueShape(mainView, f3d, opt) Then
                    skippedFeatures += 1
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TABLE SKIP | reason=not_on_WIDOK1_true_shape | kind=" & f3d.Kind.ToString() & " | key=" & SafeKey(f3d))
                    Continue For
                End If
            End If

            ' The centers are looked up a second time here. The true-shape test already did this,
            ' but it does not return them.
            Dim centers = ResolveTwoArcCentersForTable(f3d)

            If centers Is Nothing OrElse centers.Count <> 2 Then
                skippedFeatures += 1
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TABLE SKIP | reason=no_two_arc_centers | kind=" & f3d.Kind.ToString() & " | key=" & SafeKey(f3d))
                Continue For
            End If

            ' The description is built once per feature and shared by both of its points. This is
            ' what later lets GroupAndRenumberCutoutRowsByOpis gather the rows by equal text.
            Dim tekstOpisu As String = BuildCutoutHoleTableOpis(f3d, opt)
            Dim featureRows As New List(Of RoboCutoutHoleTablePoint)()

            For i As Integer = 0 To centers.Count - 1

                Dim p3 = centers(i)

                If p3 Is Nothing Then Continue For

                Dim sheetP2 As Point2d = Nothing
                Try
                    ' Any projection exception is turned into Nothing, so a single failing center
                    ' is skipped while the other center of the feature is still added.
                    sheetP2 = mainView.ModelToSheetSpace(p3)
                Catch
                    sheetP2 = Nothing
                End Try

                If sheetP2 Is Nothing Then
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TABLE POINT SKIP | reason=model_to_sheet_fail | kind=" & f3d.Kind.ToString() & " | key=" & SafeKey(f3d))
                    Continue For
                End If

                ' Sheet offset divided by view scale gives model centimetres, and ×10 gives
                ' millimetres. Example: sheet X 12.0 cm, origin 7.0 cm, scale 0.5 → 5.0 / 0.5 = 10
                ' cm → 100 mm.
                Dim xMm As Double = (sheetP2.X - originSheetPoint.X) / mainView.Scale * 10.0
                Dim yMm As Double = (sheetP2.Y - originSheetPoint.Y) / mainView.Scale * 10.0

                Dim pt As New RoboCutoutHoleTablePoint()
                pt.StableKey = SafeKey(f3d) & "|P" & (i + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
                pt.FeatureKey = SafeKey(f3d)
                pt.FeatureKind = f3d.Kind
                pt.PointIndex = i + 1
                pt.ModelPoint = p3
                pt.SheetPoint = sheetP2
                ' The radius is chosen by the unsorted index i: the first center takes Radius1 or
                ' Diameter1, the second takes Radius2 or Diameter2. Example: radius 0.4 cm at
                ' scale 0.5 → 0.2 cm on the sheet.
                pt.TagRadiusSheetCm = ResolveTablePointRadiusModelCm(f3d, i) * mainView.Scale

                pt.Xmm = xMm
                pt.Ymm = yMm
                pt.Opis = tekstOpisu

                featureRows.Add(pt)
            Next

            ' Points of one feature are ordered left to right by sheet X. When the X values are
            ' within DEFAULT_POINT_TOL_CM, they are ordered bottom to top by Y, so a vertical slot
            ' still has a stable first point.
            featureRows.Sort(Function(a, b)
                                If a Is Nothing OrElse a.SheetPoint Is Nothing Then Return 1
                                If b Is Nothing OrElse b.SheetPoint Is Nothing Then Return -1

                                Dim cx As Integer = a.SheetPoint.X.CompareTo(b.SheetPoint.X)
                                If Math.Abs(a.SheetPoint.X - b.SheetPoint.X) > DEFAULT_POINT_TOL_CM Then
                                    Return cx
                                End If

                                Return a.SheetPoint.Y.CompareTo(b.SheetPoint.Y)
                            End Function)

            ' After the sort, PointIndex and StableKey follow the sheet order, so P1 is the
            ' leftmost (or lowest) center of the feature.
            For idxRow As Integer = 0 To featureRows.Count - 1
                featureRows(idxRow).PointIndex = idxRow + 1
                featureRows(idxRow).StableKey = SafeKey(f3d) & "|P" & (idxRow + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
                result.Add(featureRows(idxRow))

                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TABLE POINT | kind=" & featureRows(idxRow).FeatureKind.ToString() &
                    " | p=" & featureRows(idxRow).PointIndex.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    " | X=" & MmCoord(featureRows(idxRow).Xmm, opt) &
                    " | Y=" & MmCoord(featureRows(idxRow).Ymm, opt) &
                    " | opis=" & featureRows(idxRow).Opis & " | key=" & featureRows(idxRow).StableKey)
            Next
        Next

        ' The list is regrouped so each feature's points stay together, and SourceOrder is
        ' assigned, before the caller gets the list.
        SortTablePoints(result)

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "SUMMARY | points=" & result.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " | features=" & CountDistinctFeatures(result).ToString(System.Globalization.CultureInfo.InvariantCulture) & " | skippedFeatures=" & skippedFeatures.ToString(System.Globalization.CultureInfo.InvariantCulture))
        LogSummaryByKind(result, opt)
        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "------------------------------------------------------------ END")

        Return result
    End Function


#Region "Reguły zakresu"

    ''' <summary>
    ''' Only Slot, CounterboreSlot and Keyhole can become table points. Each is switched by its own
    ''' Include flag, and any other kind returns false.
    ''' </summary>
    Private Function IsTableCutoutKind(
            f As RoboCutoutDetector.RoboCutoutFeature3D,
            opt As Options) As Boolean

        If f Is Nothing Then Return False

        Select Case f.Kind

            Case RoboCutoutDetector.RoboCutoutKind.Slot
                Return opt.IncludeSlots

            Case RoboCutoutDetector.RoboCutoutKind.CounterboreSlot
                Return opt.IncludeCounterboreSlots

            Case RoboCutoutDetector.RoboCutoutKind.Keyhole
                Return opt.IncludeKeyholes

            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Returns at most two distinct 3D arc centers. A list with fewer than two means the feature
    ''' cannot be tabled, and callers reject any count other than two.
    ''' </summary>
    Private Function ResolveTwoArcCentersForTable(
            f As RoboCutoutDetector.RoboCutoutFeature3D) As List(Of Point)

        Dim result As New List(Of Point)()

        If f Is Nothing Then Return result

        Dim source = f
        ' For a counterbored slot the through slot supplies the centers. The counterbore pocket
        ' shares its axis line and is not a separate row.
        If f.Kind = RoboCutoutDetector.RoboCutoutKind.CounterboreSlot AndAlso f.BaseFeature IsNot Nothing Then
            source = f.BaseFeature
        End If

        Try
            ' The detector's first two characteristic points are tried first. If they coincide
            ' within 0.001 cm, only one is kept and the method falls through.
            If source.CharacteristicPoints IsNot Nothing AndAlso source.CharacteristicPoints.Count >= 2 Then
                AddUniquePoint3d(result, source.CharacteristicPoints(0))
                AddUniquePoint3d(result, source.CharacteristicPoints(1))

                If result.Count = 2 Then Return result
            End If
        Catch
        End Try

        ' Fallback: arc or circle centers of the radius edges, added to whatever the first step
        ' kept, until two distinct centers exist. Exceptions in either step are swallowed, so the
        ' partial list is returned.
        Try
            If source.RadiusEdges IsNot Nothing Then
                For Each e In source.RadiusEdges
                    Dim c = GetEdgeArcCenter3d(e)
                    If c IsNot Nothing Then AddUniquePoint3d(result, c)
                    If result.Count = 2 Then Exit For
                Next
            End If
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Accepts a feature only when both centers project inside the view box (plus margin) and their
    ''' sheet distance matches model distance × scale within the ratio band.
    ''' </summary>
    Private Function IsCutoutOnMainViewAsTrueShape(
            view As DrawingView,
            f As RoboCutoutDetector.RoboCutoutFeature3D,
            opt As Options) As Boolean

        If view Is Nothing OrElse f Is Nothing Then Return False

        If opt.RequireMainViewName AndAlso
           Not String.Equals(SafeViewName(view), opt.MainViewName, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim centers = ResolveTwoArcCentersForTable(f)
        If centers Is Nothing OrElse centers.Count <> 2 Then Return False

        Dim sheetP1 As Point2d = Nothing
        Dim sheetP2 As Point2d = Nothing

        Try
            sheetP1 = view.ModelToSheetSpace(centers(0))
            sheetP2 = view.ModelToSheetSpace(centers(1))
        Catch
            Return False
        End Try

        If sheetP1 Is Nothing OrElse sheetP2 Is Nothing Then Return False

        ' A center may project onto the sheet yet lie outside this view's rectangle, for instance
        ' when the model point belongs to geometry the view does not show.
        If Not IsPointInsideViewBox(view, sheetP1, opt.ViewBoxMarginCm) Then Return False
        If Not IsPointInsideViewBox(view, sheetP2, opt.ViewBoxMarginCm) Then Return False

        Dim modelDist As Double = Distance3d(centers(0), centers(1))
        Dim sheetDist As Double = Distance2d(sheetP1, sheetP2)

        ' Coincident centers give no spacing to compare, so such features are rejected rather than
        ' divided by zero.
        If modelDist <= 0.000001 OrElse sheetDist <= 0.000001 Then Return False

        Dim expectedSheetDist As Double = modelDist * view.Scale
        If expectedSheetDist <= 0.000001 Then Return False

        ' Example: centers 4 cm apart in the model at scale 0.5 should be 2 cm apart on the sheet.
        ' Seen at an angle they measure 1.4 cm → ratio 0.7 < 0.95 → rejected.
        Dim ratio As Double = sheetDist / expectedSheetDist

        If ratio < opt.TrueShapeRatioMin OrElse ratio > opt.TrueShapeRatioMax Then
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Opis z oryginalnych wymiarów technologicznych"

    ''' <summary>
    ''' Builds the multi-line description per kind from detector sizes in centimetres, printed as
    ''' millimetres with a decimal comma. Any diameter may carry a fit or tolerance taken from its
    ''' driving parameter.
    ''' </summary>
    Private Function BuildCutoutHoleTableOpis(
        f As RoboCutoutDetector.RoboCutoutFeature3D,
        opt As Options) As String

        If f Is Nothing Then Return ""
        If opt Is Nothing Then opt = New Options()

        Select Case f.Kind

            Case RoboCutoutDetector.RoboCutoutKind.Slot

                ' Slot text is the width, then the center-to-center length. Example: width 0.8 cm,
                ' centers 2 cm apart → "FASOLKA Ø8x20".
                Dim dlug As Double = SlotCenterDistanceCm(f)
                Dim dGlowicyTekst As String = DiameterTextWithHoleFit(f, f.Width, opt)

                Dim prim As String = "FASOLKA" & " Ø" & dGlowicyTekst & "x" & MmTxt(dlug)

                ' A second line is added: "PRZELOT" for through slots, otherwise the depth symbol
                ' and depth, or nothing when depth is zero.
                If f.ThroughState = RoboCutoutDetector.RoboCutoutThroughState.Through Then
                    Return prim & vbCrLf & "PRZELOT"
                Else

                    If f.Depth > 0.0 Then
                        Return prim & vbCrLf & opt.DepthSymbol & MmTxt(f.Depth)
                    End If

                    Return prim

                End If

            Case RoboCutoutDetector.RoboCutoutKind.CounterboreSlot

                ' The combined feature's own sizes are used unless the separate base and
                ' counterbore features exist. In that case their widths, center distances and
                ' depth take over, and their edges supply the fits.
                Dim baseFeature = f
                Dim cboreFeature = f
                Dim szer As Double = f.Width
                Dim dlug As Double = SlotCenterDistanceCm(f)
                Dim dGlowicy As Double = f.CounterboreWidth
                ' Overall counterbore length minus its width gives the center distance. Example:
                ' length 3.0 cm, width 1.2 cm → 1.8 cm → "18". It is clamped at zero.
                Dim dlugGlowicy As Double = Math.Max(0.0, f.CounterboreLength - f.CounterboreWidth)

                Dim gGlebokosc As Double = f.CounterboreDepth

                ' The base feature's width and center distance replace the combined feature's
                ' values for the through line.
                If f.BaseFeature IsNot Nothing Then
                    baseFeature = f.BaseFeature
                    szer = f.BaseFeature.Width
                    dlug = SlotCenterDistanceCm(f.BaseFeature)
                End If

                If f.CounterboreFeature IsNot Nothing Then
                    cboreFeature = f.CounterboreFeature
                    dGlowicy = f.CounterboreFeature.Width
                    dlugGlowicy = SlotCenterDistanceCm(f.CounterboreFeature)
                    gGlebokosc = f.CounterboreFeature.Depth
                End If

                Dim dGlowicyTekst As String = DiameterTextWithHoleFit(cboreFeature, dGlowicy, opt)
                Dim szerTekst As String = DiameterTextWithHoleFit(baseFeature, szer, opt)

                ' The first line describes the counterbore (width × length plus depth), and the
                ' second describes the through slot.
                Dim cbore As String =
                    "FASOLKA" & " Ø" & dGlowicyTekst & "x" &
                    MmTxt(dlugGlowicy) &
                    " " & opt.DepthSymbol & MmTxt(gGlebokosc)

                Dim real As String =
                    "PRZELOT" & " Ø" & szerTekst & "x" &
                    MmTxt(dlug)

                Return cbore & vbCrLf & real

            Case RoboCutoutDetector.RoboCutoutKind.Keyhole

                ' The larger diameter is printed first, whatever order the detector stored them
                ' in. Example: diameters 0.5 and 1.0 cm, centers 1.5 cm apart → "KLUCZ Ø10/Ø5x15".
                Dim smallD As Double = Math.Min(f.Diameter1, f.Diameter2)
                Dim bigD As Double = Math.Max(f.Diameter1, f.Diameter2)
                Dim dlug As Double = SlotCenterDistanceCm(f)
                Dim bigText As String = DiameterTextWithHoleFit(f, bigD, opt)
                Dim smallText As String = DiameterTextWithHoleFit(f, smallD, opt)

                Return "KLUCZ" &
                       " Ø" & bigText &
                       "/Ø" & smallText &
                       "x" & MmTxt(dlug) &
                       vbCrLf &
                       "PRZELOT"

        End Select

        ' Kinds outside the three table kinds produce an empty description, which NormalizeOpisKey
        ' later turns into an empty key that is never grouped.
        Return ""
    End Function

    ''' <summary>
    ''' Distance between the two arc centers in centimetres. The first two characteristic points are
    ''' used when they are distinct; otherwise the overall length minus both radii; otherwise the
    ''' overall length minus the mean diameter. Returns 0 when nothing is positive.
    ''' </summary>
    Private Function SlotCenterDistanceCm(
            f As RoboCutoutDetector.RoboCutoutFeature3D) As Double

        If f Is Nothing Then Return 0.0

        Try
            If f.CharacteristicPoints IsNot Nothing AndAlso f.CharacteristicPoints.Count >= 2 Then
                Dim p0 = f.CharacteristicPoints(0)
                Dim p1 = f.CharacteristicPoints(1)
                If p0 IsNot Nothing AndAlso p1 IsNot Nothing Then
                    Dim dCenter As Double = Distance3d(p0, p1)
                    If dCenter > 0.0 Then Return dCenter
                End If
            End If
        Catch
        End Try

        ' Example: overall length 3.0 cm with radii 0.4 and 0.4 → 2.2 cm. With zero radii,
        ' diameters 0.8 and 0.8 give 3.0 − 0.8 = 2.2 as well.
        Dim d As Double = f.OverallLength - f.Radius1 - f.Radius2
        If d > 0.0 Then Return d

        d = f.OverallLength - ((f.Diameter1 + f.Diameter2) / 2.0)
        If d > 0.0 Then Return d

        Return 0.0
    End Function

#End Region

#Region "Geometria widoku / punkty szkicu"

    ''' <summary>
    ''' Origin for the X/Y columns is the lower-left corner of the bounding box of the view's
    ''' drawing curves. The view rectangle's lower-left corner is used when no curve yields a point.
    ''' </summary>
    Private Function ResolveWidok1LowerLeftOrigin(app As Application, sheet As Sheet, view As DrawingView, opt As Options) As Point2d
        If app Is Nothing OrElse sheet Is Nothing OrElse view Is Nothing Then Return Nothing

        Dim tg As TransientGeometry = app.TransientGeometry

        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim gotAny As Boolean = False

        Try
            For Each dc As DrawingCurve In view.DrawingCurves
                If dc Is Nothing Then Continue For

                ' Line segments give their end points. Arcs and circles add their center and the
                ' four axis-extreme points of the full circle, so round outlines push the minimum
                ' out to their true edge.
                Dim pts = SampleCurveExtentsPoints(dc)
                For Each p In pts
                    If p Is Nothing Then Continue For
                    If p.X < minX Then minX = p.X
                    If p.Y < minY Then minY = p.Y
                    gotAny = True
                Next
            Next
        Catch
        End Try

        ' The minima are kept even if the curve loop stopped on an exception part way, since the
        ' catch covers the whole loop.
        If gotAny Then
            Dim out = tg.CreatePoint2d(minX, minY)
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "ORIGIN AUTO | method=curve_extents_lower_left | p=" & P2(out))
            Return out
        End If

        Try
            ' The code treats Top as the upper edge of the view, so the lower-left corner is
            ' (Left, Top − Height).
            Dim out2 = tg.CreatePoint2d(view.Left, view.Top - view.Height)
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "ORIGIN AUTO | method=view_box_lower_left | p=" & P2(out2))
            Return out2
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns sample points for one drawing curve. Curve types other than line, arc and circle
    ''' return an empty list and do not move the origin.
    ''' </summary>
    Private Function SampleCurveExtentsPoints(dc As DrawingCurve) As List(Of Point2d)
        Dim result As New List(Of Point2d)()

        If dc Is Nothing Then Return result

        Try
            If CObj(dc).Geometry Is Nothing Then Return result

            If TypeOf CObj(dc).Geometry Is LineSegment2d Then
                Dim ln = CType(CObj(dc).Geometry, LineSegment2d)
                result.Add(ln.StartPoint)
                result.Add(ln.EndPoint)
                Return result
            End If

            If TypeOf CObj(dc).Geometry Is Arc2d Then
                Dim arc = CType(CObj(dc).Geometry, Arc2d)
                result.Add(arc.StartPoint)
                result.Add(arc.EndPoint)
                result.Add(arc.Center)
                ' The TransientGeometry is reached through the curve's parent chain. If that
                ' throws, the catch returns the start, end and center already added.
                result.AddRange(ArcOrCircleCardinalPoints(arc.Center, arc.Radius, dc.Parent.Parent.Parent.TransientGeometry))
                Return result
            End If

            If TypeOf CObj(dc).Geometry Is Circle2d Then
                Dim cir = CType(CObj(dc).Geometry, Circle2d)
                result.Add(cir.Center)
                result.AddRange(ArcOrCircleCardinalPoints(cir.Center, cir.Radius, dc.Parent.Parent.Parent.TransientGeometry))
                Return result
            End If
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Left, right, bottom and top points of the full circle. A non-positive radius or a missing
    ''' center or geometry factory gives an empty list.
    ''' </summary>
    Private Function ArcOrCircleCardinalPoints(
        center As Point2d,
        radius As Double,
        tg As TransientGeometry) As List(Of Point2d)

        Dim result As New List(Of Point2d)()

        If center Is Nothing OrElse radius <= 0.0 OrElse tg Is Nothing Then
            Return result
        End If

        result.Add(tg.CreatePoint2d(center.X - radius, center.Y))
        result.Add(tg.CreatePoint2d(center.X + radius, center.Y))
        result.Add(tg.CreatePoint2d(center.X, center.Y - radius))
        result.Add(tg.CreatePoint2d(center.X, center.Y + radius))

        Return result
    End Function

    ''' <summary>
    ''' Center of a 3D circle or arc edge. Any other edge geometry, or a read failure, gives
    ''' Nothing.
    ''' </summary>
    Private Function GetEdgeArcCenter3d(edge As Edge) As Point
        Try
            If edge Is Nothing OrElse edge.Geometry Is Nothing Then Return Nothing

            If TypeOf edge.Geometry Is Circle Then
                Return CType(edge.Geometry, Circle).Center
            End If

            If TypeOf edge.Geometry Is Arc3d Then
                Return CType(edge.Geometry, Arc3d).Center
            End If
        Catch
        End Try

        Return Nothing
    End Function

#End Region

#Region "Sortowanie / konwersja / helpery"

    ''' <summary>
    ''' Adds the point unless one already in the list lies within 0.001 cm. Null entries in the list
    ''' are skipped, and a null point is ignored.
    ''' </summary>
    Private Sub AddUniquePoint3d(
            list As List(Of Point),
            p As Point)

        If list Is Nothing OrElse p Is Nothing Then Return

        For Each x In list
            If x Is Nothing Then Continue For
            If Distance3d(x, p) <= DEFAULT_POINT_TOL_CM Then Return
        Next

        list.Add(p)
    End Sub

    ''' <summary>
    ''' Null inputs return Double.MaxValue, so every tolerance comparison on a missing point fails
    ''' instead of matching.
    ''' </summary>
    Private Function Distance3d(a As Point, b As Point) As Double
        If a Is Nothing OrElse b Is Nothing Then Return Double.MaxValue

        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y
        Dim dz As Double = a.Z - b.Z

        Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function

    Private Function Distance2d(a As Point2d, b As Point2d) As Double
        If a Is Nothing OrElse b Is Nothing Then Return Double.MaxValue

        Dim dx As Double = a.X - b.X
        Dim dy As Double = a.Y - b.Y

        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' The test is inclusive on all four edges, with the margin widening the box on every side.
    ''' </summary>
    Private Function IsPointInsideViewBox(
            view As DrawingView,
            p As Point2d,
            marginCm As Double) As Boolean

        If view Is Nothing OrElse p Is Nothing Then Return False

        Dim minX As Double = view.Left - marginCm
        Dim maxX As Double = view.Left + view.Width + marginCm
        Dim maxY As Double = view.Top + marginCm
        Dim minY As Double = view.Top - view.Height - marginCm

        Return p.X >= minX AndAlso p.X <= maxX AndAlso
               p.Y >= minY AndAlso p.Y <= maxY
    End Function


    ''' <summary>
    ''' Reorders rows in place: rows are gathered by feature key, sorted inside each feature by X
    ''' then Y, and the features are ordered by their smallest X, then smallest Y, then key.
    ''' SourceOrder then numbers the final order from 1. Null rows are dropped.
    ''' </summary>
    Private Sub SortTablePoints(rows As List(Of RoboCutoutHoleTablePoint))

        If rows Is Nothing OrElse rows.Count <= 1 Then Return

        Dim groups As New Dictionary(Of String, List(Of RoboCutoutHoleTablePoint))(StringComparer.OrdinalIgnoreCase)
        Dim groupOrder As New List(Of String)()

        For Each row In rows
            If row Is Nothing Then Continue For

            ' Keys compare ignoring case. A row without feature or stable key gets a fresh GUID,
            ' which puts it in a group of its own.
            Dim key = TablePointFeatureGroupKey(row)

            If Not groups.ContainsKey(key) Then
                groups.Add(key, New List(Of RoboCutoutHoleTablePoint)())
                groupOrder.Add(key)
            End If

            groups(key).Add(row)
        Next

        Dim groupsOut As New List(Of List(Of RoboCutoutHoleTablePoint))()

        For Each key In groupOrder
            Dim g = groups(key)
            g.Sort(AddressOf CompareTablePointsWithinFeature)
            groupsOut.Add(g)
        Next

        ' Example: feature A with points at X 40 and 60 and feature B at X 10 and 90 → B (min 10)
        ' comes first, and its points stay together as 10, 90, followed by A's 40, 60.
        groupsOut.Sort(AddressOf CompareTablePointFeatureGroups)

        rows.Clear()
        Dim nextSourceOrder As Integer = 0

        For Each g In groupsOut
            For Each row In g
                nextSourceOrder += 1
                row.SourceOrder = nextSourceOrder
                rows.Add(row)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Feature key first, then the row's own key, then a GUID, so the result is never blank.
    ''' </summary>
    Private Function TablePointFeatureGroupKey(row As RoboCutoutHoleTablePoint) As String
        If row Is Nothing Then Return ""
        If Not String.IsNullOrWhiteSpace(row.FeatureKey) Then Return row.FeatureKey
        If Not String.IsNullOrWhiteSpace(row.StableKey) Then Return row.StableKey
        Return Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>
    ''' Same rule as the per-feature sort in point building, but in table millimetres with a 0.0001
    ''' mm X tolerance. Null rows sort last.
    ''' </summary>
    Private Function CompareTablePointsWithinFeature(
        a As RoboCutoutHoleTablePoint,
        b As RoboCutoutHoleTablePoint) As Integer

        If a Is Nothing Then Return 1
        If b Is Nothing Then Return -1

        If Math.Abs(a.Xmm - b.Xmm) > 0.0001 Then
            Return a.Xmm.CompareTo(b.Xmm)
        End If

        Return a.Ymm.CompareTo(b.Ymm)
    End Function

    ''' <summary>
    ''' X and Y are compared with a 0.0001 mm tolerance before the case-insensitive key comparison
    ''' breaks ties.
    ''' </summary>
    Private Function CompareTablePointFeatureGroups(
        a As List(Of RoboCutoutHoleTablePoint),
        b As List(Of RoboCutoutHoleTablePoint)) As Integer

        Dim ax As Double = FeatureGroupMinX(a)
        Dim bx As Double = FeatureGroupMinX(b)

        If Math.Abs(ax - bx) > 0.0001 Then
            Return ax.CompareTo(bx)
        End If

        Dim ay As Double = FeatureGroupMinY(a)
        Dim by As Double = FeatureGroupMinY(b)

        If Math.Abs(ay - by) > 0.0001 Then
            Return ay.CompareTo(by)
        End If

        Return StringComparer.OrdinalIgnoreCase.Compare(FeatureGroupFirstKey(a), FeatureGroupFirstKey(b))
    End Function

    ''' <summary>
    ''' An empty group, or one holding only nulls, reports 0, which sorts it with groups near the
    ''' origin.
    ''' </summary>
    Private Function FeatureGroupMinX(group As List(Of RoboCutoutHoleTablePoint)) As Double
        If group Is Nothing OrElse group.Count = 0 Then Return 0.0

        Dim value As Double = Double.MaxValue

        For Each row In group
            If row Is Nothing Then Continue For
            value = Math.Min(value, row.Xmm)
        Next

        If value = Double.MaxValue Then Return 0.0

        Return value
    End Function

    Private Function FeatureGroupMinY(group As List(Of RoboCutoutHoleTablePoint)) As Double
        If group Is Nothing OrElse group.Count = 0 Then Return 0.0

        Dim value As Double = Double.MaxValue

        For Each row In group
            If row Is Nothing Then Continue For
            value = Math.Min(value, row.Ymm)
        Next

        If value = Double.MaxValue Then Return 0.0

        Return value
    End Function

    Private Function FeatureGroupFirstKey(group As List(Of RoboCutoutHoleTablePoint)) As String
        If group Is Nothing OrElse group.Count = 0 Then Return ""

        For Each row In group
            If row Is Nothing Then Continue For
            Return TablePointFeatureGroupKey(row)
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Rows with blank feature keys are not counted. For the summary log only.
    ''' </summary>
    Private Function CountDistinctFeatures(rows As List(Of RoboCutoutHoleTablePoint)) As Integer
        If rows Is Nothing Then Return 0

        Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each row In rows
            If row Is Nothing Then Continue For
            If String.IsNullOrWhiteSpace(row.FeatureKey) Then Continue For
            keys.Add(row.FeatureKey)
        Next

        Return keys.Count
    End Function

    ''' <summary>
    ''' Logs point counts per cutout kind, for diagnostics only.
    ''' </summary>
    Private Sub LogSummaryByKind(rows As List(Of RoboCutoutHoleTablePoint), opt As Options)
        If rows Is Nothing Then Return

        Dim counts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        For Each row In rows
            If row Is Nothing Then Continue For
            Dim k As String = row.FeatureKind.ToString()
            If Not counts.ContainsKey(k) Then counts.Add(k, 0)
            counts(k) += 1
        Next

        For Each kv In counts
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "SUMMARY KIND | " & kv.Key & " points=" & kv.Value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub
#End Region

#Region "Helpery zapisu i bezpiecznego logowania"

    ''' <summary>
    ''' Centimetres to a millimetre string with a decimal comma. Values within 0.0001 of a whole
    ''' number print with no decimals, otherwise up to three. Example: 0.8 cm → "8", 0.8553 cm →
    ''' "8,553".
    ''' </summary>
    Private Function MmTxt(cm As Double) As String
        Dim mm As Double = cm * 10.0
        Dim s As String

        If Math.Abs(mm - Math.Round(mm)) < 0.0001 Then
            s = Math.Round(mm).ToString("0", System.Globalization.CultureInfo.InvariantCulture)
        Else
            s = mm.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
        End If

        Return s.Replace(".", ",")
    End Function

    ''' <summary>
    ''' Prints millimetres with up to CoordinateDecimals optional digits, clamped to 0..6. Example:
    ''' 12.34567 with 3 → "12,346". Without options, 3 is used.
    ''' </summary>
    Private Function MmCoord(mm As Double, opt As Options) As String
        Dim decimals As Integer = 3
        If opt IsNot Nothing Then decimals = Math.Max(0, Math.Min(6, opt.CoordinateDecimals))

        Dim pattern As String = "0"
        If decimals > 0 Then pattern &= "." & New String("#"c, decimals)

        Return mm.ToString(pattern, System.Globalization.CultureInfo.InvariantCulture).Replace(".", ",")
    End Function

    ''' <summary>
    ''' Pattern "0.##…" with as many optional digits as requested. Zero or negative decimals print a
    ''' rounded integer. The output uses a decimal comma.
    ''' </summary>
    Friend Function Fmt(v As Double, Optional decimals As Integer = 3) As String
        Dim pattern As String = "0"
        If decimals > 0 Then pattern &= "." & New String("#"c, decimals)

        Return v.ToString(pattern, System.Globalization.CultureInfo.InvariantCulture).Replace(".", ",")
    End Function

    Private Function P2(p As Point2d) As String
        If p Is Nothing Then Return "(null)"
        Return "(" & Fmt(p.X, 4) & "," & Fmt(p.Y, 4) & ")"
    End Function

    Private Function SafeViewName(view As DrawingView) As String
        Try
            If view Is Nothing Then Return ""
            Return view.Name
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A feature with a blank StableKey falls back to its kind name. Such features therefore share
    ''' one key, and with it one group and one outward-direction pairing.
    ''' </summary>
    Private Function SafeKey(f As RoboCutoutDetector.RoboCutoutFeature3D) As String
        Try
            If f Is Nothing Then Return ""
            If String.IsNullOrWhiteSpace(f.StableKey) Then Return f.Kind.ToString()
            Return f.StableKey
        Catch
            Return ""
        End Try
    End Function
#End Region

#Region "Centermarki wg punktów otrzymanych z detektora 3D"
    ''' <summary>
    ''' Builds one tag-orbit override per usable binding: the centermark as referenced hole, its
    ''' sheet position as center, the point's tag radius, and the outward direction when a sibling
    ''' point exists. Source is tagged as "CUTOUT|key|Pn".
    ''' </summary>
    Friend Function BuildStandardOrbitGeometryOverrides(
            bindings As List(Of CutoutHoleTableCentermarkBinding)) As List(Of LorbetorStandardHoleTagOrbitGeometryOverride)

        Dim result As New List(Of LorbetorStandardHoleTagOrbitGeometryOverride)()

        If bindings Is Nothing Then Return result

        For Each b In bindings
            If b Is Nothing OrElse b.Centermark Is Nothing OrElse b.Point Is Nothing Then Continue For
            ' Radii at or below 0.0001 cm mean the radius was not resolved, so no override is
            ' produced for that point.
            If b.Point.TagRadiusSheetCm <= 0.0001 Then Continue For

            Dim centerSheet As Point2d = Nothing

            Try
                ' The centermark position is copied, so later moves of the centermark do not
                ' change the stored center. The point's own sheet position is used only when
                ' reading the centermark fails.
                centerSheet = b.Centermark.Position.Copy()
            Catch
                centerSheet = Nothing
            End Try

            If centerSheet Is Nothing AndAlso b.Point.SheetPoint IsNot Nothing Then
                centerSheet = b.Point.SheetPoint.Copy()
            End If

            If centerSheet Is Nothing Then Continue For

            Dim dirX As Double = 0.0
            Dim dirY As Double = 0.0
            ' When there is no sibling point, or the siblings coincide, HasPreferredDirection is
            ' false and the direction stays (0, 0).
            Dim hasDir As Boolean = TryGetCutoutOutwardDirection(b, bindings, dirX, dirY)

            result.Add(New LorbetorStandardHoleTagOrbitGeometryOverride With {
                .ReferencedHole = b.Centermark,
                .Center = centerSheet,
                .Radius = b.Point.TagRadiusSheetCm,
                .HasPreferredDirection = hasDir,
                .PreferredDirectionX = dirX,
                .PreferredDirectionY = dirY,
                .Source = "CUTOUT|" & b.Point.FeatureKey & "|P" & b.Point.PointIndex.ToString(System.Globalization.CultureInfo.InvariantCulture)
            })
        Next

        Return result
    End Function
    ''' <summary>
    ''' For each point with a sheet position, reuses a centermark within 0.002 cm. Otherwise it adds
    ''' one on the nearest arc or circle center within 0.003 cm, or on a helper sketch circle.
    ''' Points that end without a centermark are logged and left out of the result.
    ''' </summary>
    Friend Function CreateCentermarksForCutoutPoints(
            app As Application,
            sheet As Sheet,
            view As DrawingView,
            points As List(Of RoboCutoutHoleTablePoint),
            Optional opt As Options = Nothing) As List(Of CutoutHoleTableCentermarkBinding)

        If opt Is Nothing Then opt = New Options() With {.ClearLog = False}

        Dim result As New List(Of CutoutHoleTableCentermarkBinding)()

        If app Is Nothing OrElse sheet Is Nothing OrElse view Is Nothing Then Return result
        If points Is Nothing OrElse points.Count = 0 Then Return result

        ' Arc and circle centers of the view are read once into a cache. Each point then scans
        ' that list instead of querying every drawing curve again.
        Dim arcCenters As New List(Of Tuple(Of DrawingCurve, Double, Double))()

        For Each dc As DrawingCurve In view.DrawingCurves
            Try
                If dc Is Nothing OrElse Not IsArcOrCircleDrawingCurve(dc) Then Continue For

                Dim c = GetDrawingCurveCenter(dc)
                If c Is Nothing Then Continue For

                arcCenters.Add(Tuple.Create(dc, c.X, c.Y))
            Catch ex As Exception
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CENTER CACHE ITEM FAIL | err=" & RoboCutoutDetector.OneLine(ex.Message))
            End Try
        Next

        For Each p In points
            If p Is Nothing OrElse p.SheetPoint Is Nothing Then Continue For

            ' An existing centermark within 0.002 cm is reused, so running this twice does not
            ' stack centermarks on the same point.
            Dim existing = FindExistingCentermarkNear(sheet, p.SheetPoint, 0.002)
            Dim centerI As GeometryIntent = Nothing

            If existing Is Nothing Then
                centerI = FindArcCenterIntentNearSheetPoint(sheet, view, p.SheetPoint, opt, arcCenters)

                ' The helper circle is tried only when no cached curve center is close enough and
                ' the option allows it.
                If centerI Is Nothing AndAlso opt.UseSketchCircleFallbackForCentermark Then
                    centerI = CreateHelperSketchCircleCenterIntent(app, sheet, p.SheetPoint, opt)
                End If

                If centerI IsNot Nothing Then
                    Try
                        existing = sheet.Centermarks.Add(
                            centerI,
                            True,
                            True)
                    Catch ex As Exception
                        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT CM ADD FAIL | reason=centermarks_add_failed | X=" & MmCoord(p.Xmm, opt) & " | Y=" & MmCoord(p.Ymm, opt) & " | err=" & RoboCutoutDetector.OneLine(ex.Message))
                    End Try
                End If
            End If

            If existing Is Nothing Then
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT CM SKIP | reason=no_center_intent | X=" & MmCoord(p.Xmm, opt) & " | Y=" & MmCoord(p.Ymm, opt) & " | opis=" & RoboCutoutDetector.OneLine(p.Opis))
                Continue For
            End If

            result.Add(New CutoutHoleTableCentermarkBinding() With {
                .Point = p,
                .Centermark = existing
            })

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT CM OK | X=" & MmCoord(p.Xmm, opt) & " | Y=" & MmCoord(p.Ymm, opt) & " | pos=" & P2(existing.Position) & " | opis=" & RoboCutoutDetector.OneLine(p.Opis))
        Next

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT CM SUMMARY | requested=" & points.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | createdOrFound=" & result.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))

        Return result
    End Function
    ''' <summary>
    ''' Creates a new uniquely named drawing sketch holding a construction circle centered on the
    ''' point. It returns the circle's center intent, so a centermark can be added where no drawing
    ''' curve exists. Each successful call leaves one extra sketch on the sheet.
    ''' </summary>
    Friend Function CreateHelperSketchCircleCenterIntent(
            app As Application,
            sheet As Sheet,
            p As Point2d,
            opt As Options) As GeometryIntent

        If app Is Nothing OrElse sheet Is Nothing OrElse p Is Nothing Then Return Nothing

        Dim helperSketch As DrawingSketch = Nothing
        Dim helperCircle As SketchCircle = Nothing

        Try
            helperSketch = sheet.Sketches.Add()
            helperSketch.Name = "ROBO_CUTOUT_TABLE_HELPER_" & Guid.NewGuid().ToString("N")

            ' The circle can only be added while the sketch is in edit mode, and the intent is
            ' created after ExitEdit.
            helperSketch.Edit()

            helperCircle = helperSketch.SketchCircles.AddByCenterRadius(
                p,
                Math.Max(0.001, opt.HelperCircleRadiusCm))

            Try
                ' A failure to mark the circle as construction is ignored. The intent still works
                ' for a visible circle.
                helperCircle.Construction = True
            Catch
            End Try

            helperSketch.ExitEdit()

            Dim out = sheet.CreateGeometryIntent(helperCircle, PointIntentEnum.kCenterPointIntent)

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "HELPER CENTER INTENT OK | p=" & P2(p))
            Return out

        Catch ex As Exception
            ' On failure the sketch is taken out of edit mode before Nothing is returned, so the
            ' sheet is not left inside sketch editing.
            Try
                If helperSketch IsNot Nothing Then helperSketch.ExitEdit()
            Catch
            End Try

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "HELPER CENTER INTENT FAIL | p=" & P2(p) & " | err=" & RoboCutoutDetector.OneLine(ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds cutout rows to a table that already exists. A binding within 0.05 mm of a row's parsed
    ''' X/Y reuses that row; otherwise a row is added for its centermark. Descriptions are then
    ''' applied, grouped and applied again. Returns the number of bindings added or reused.
    ''' </summary>
    Friend Function AddCutoutRowsToExistingHoleTable(
            app As Application,
            tabela As HoleTable,
            bindings As List(Of CutoutHoleTableCentermarkBinding),
            Optional opt As Options = Nothing) As Integer

        If opt Is Nothing Then opt = New Options() With {.ClearLog = False}

        If tabela Is Nothing OrElse bindings Is Nothing OrElse bindings.Count = 0 Then Return 0

        Dim added As Integer = 0
        Dim reused As Integer = 0
        Dim existingRows As New List(Of Tuple(Of HoleTableRow, Double, Double))()

        ' Rows whose X/Y cells cannot be parsed are left out of the snapshot and can never be
        ' reused.
        For Each row As HoleTableRow In tabela.HoleTableRows
            Dim rx As Double = 0.0
            Dim ry As Double = 0.0
            If TryGetHoleTableRowCoordinatesMm(row, rx, ry) Then existingRows.Add(Tuple.Create(row, rx, ry))
        Next

        For Each b In bindings
            If b Is Nothing OrElse b.Centermark Is Nothing OrElse b.Point Is Nothing Then Continue For

            Dim match As HoleTableRow = Nothing

            ' The first row within tolerance wins, not the nearest one.
            For Each entry In existingRows
                Dim dx As Double = entry.Item2 - b.Point.Xmm
                Dim dy As Double = entry.Item3 - b.Point.Ymm
                If Math.Sqrt(dx * dx + dy * dy) <= ROW_COORD_MATCH_TOL_MM Then
                    match = entry.Item1
                    Exit For
                End If
            Next

            If match IsNot Nothing Then
                SetOpisCell(tabela, match, b.Point.Opis)
                reused += 1
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT ROW REUSE | X=" & MmCoord(b.Point.Xmm, opt) & " | Y=" & MmCoord(b.Point.Ymm, opt) & " | opis=" & RoboCutoutDetector.OneLine(b.Point.Opis))
            Else
                Try
                    Dim sw As Stopwatch = Stopwatch.StartNew()
                    Dim newRow As HoleTableRow = tabela.HoleTableRows.Add(b.Centermark)
                    sw.Stop()

                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT ROW ADD API | ms=" & sw.ElapsedMilliseconds.ToString(System.Globalization.CultureInfo.InvariantCulture) & " | X=" & MmCoord(b.Point.Xmm, opt) & " | Y=" & MmCoord(b.Point.Ymm, opt))

                    If newRow IsNot Nothing Then
                        SetOpisCell(tabela, newRow, b.Point.Opis)
                        added += 1

                        Dim nx As Double = 0.0
                        Dim ny As Double = 0.0
                        ' Each new row's coordinates are added to the snapshot, so a later binding
                        ' at the same position reuses it instead of adding a duplicate.
                        If TryGetHoleTableRowCoordinatesMm(newRow, nx, ny) Then existingRows.Add(Tuple.Create(newRow, nx, ny))

                        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT ROW ADD | X=" & MmCoord(b.Point.Xmm, opt) & " | Y=" & MmCoord(b.Point.Ymm, opt) & " | opis=" & RoboCutoutDetector.OneLine(b.Point.Opis))
                    End If
                Catch ex As Exception
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT ROW ADD FAIL | X=" & MmCoord(b.Point.Xmm, opt) & " | Y=" & MmCoord(b.Point.Ymm, opt) & " | err=" & RoboCutoutDetector.OneLine(ex.Message))
                End Try
            End If
        Next

        ' Descriptions are written before grouping, because grouping reads them. They are written
        ' again afterwards, so the final cells hold the cutout text whatever MatchCustomHoles and
        ' the changed table settings leave there.
        ApplyCutoutDescriptionsToHoleTable(tabela, bindings, opt)
        GroupAndRenumberCutoutRowsByOpis(tabela, bindings, opt)
        ApplyCutoutDescriptionsToHoleTable(tabela, bindings, opt)

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT ROW SUMMARY | added=" & added.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | reusedNative=" & reused.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | handled=" & (added + reused).ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " / " & bindings.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))

        Return added + reused
    End Function

    ''' <summary>
    ''' Reports whether native rows plus new cutout positions would exceed
    ''' MAX_TABLE_POINTS_WITH_CUTOUTS. Native rows come from a temporary probe table that is always
    ''' deleted in Finally. countedPoints holds the count reached when the method returns.
    ''' </summary>
    Friend Function ExceedsCutoutTablePointLimit(
            app As Application,
            sheet As Sheet,
            view As DrawingView,
            placementPoint As Point2d,
            includeNativeHoles As Boolean,
            points As List(Of RoboCutoutHoleTablePoint),
            ByRef countedPoints As Integer) As Boolean

        countedPoints = 0

        If points Is Nothing OrElse points.Count = 0 Then Return False

        Dim coords As New List(Of Tuple(Of Double, Double))()

        If includeNativeHoles Then
            Dim probe As HoleTable = Nothing

            Try
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(Nothing, "CUTOUT TABLE LIMIT NATIVE START")

                ' The probe is a normal hole table for the view, placed at the requested point,
                ' and is built only to read its native rows.
                probe = sheet.HoleTables.Add(view, placementPoint)

                ' Merging is turned off so each hole gets its own row. The row count then matches
                ' the number of positions.
                If probe.RowMergeType <> RowMergeTypeEnum.kNoRowMerge Then probe.RowMergeType = RowMergeTypeEnum.kNoRowMerge

                countedPoints = probe.HoleTableRows.Count
                If countedPoints > MAX_TABLE_POINTS_WITH_CUTOUTS Then Return True

                For Each row As HoleTableRow In probe.HoleTableRows
                    Dim rx As Double = 0.0
                    Dim ry As Double = 0.0

                    ' An unreadable row aborts the check with an exception. The probe is still
                    ' deleted by the Finally block before the exception leaves.
                    If Not TryGetHoleTableRowCoordinatesMm(row, rx, ry) Then
                        Throw New InvalidOperationException("Nie mozna sprawdzic limitu tabeli: brak X/Y.")
                    End If

                    coords.Add(Tuple.Create(rx, ry))
                Next
            Finally
                If probe IsNot Nothing Then
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(Nothing, "CUTOUT TABLE LIMIT PROBE DELETE START")
                    probe.Delete()
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(Nothing, "CUTOUT TABLE LIMIT PROBE DELETE END")
                End If
            End Try
        End If

        ' A cutout point within 0.05 mm of an already counted position adds nothing. Example: 128
        ' native rows plus 4 new points → 132 > 130 → true on the third new point.
        For Each p In points
            If p Is Nothing OrElse p.SheetPoint Is Nothing Then Continue For

            Dim alreadyCounted As Boolean = False

            For Each c In coords
                Dim dx As Double = c.Item1 - p.Xmm
                Dim dy As Double = c.Item2 - p.Ymm
                If Math.Sqrt(dx * dx + dy * dy) <= ROW_COORD_MATCH_TOL_MM Then
                    alreadyCounted = True
                    Exit For
                End If
            Next

            If alreadyCounted Then Continue For

            coords.Add(Tuple.Create(p.Xmm, p.Ymm))
            countedPoints += 1

            If countedPoints > MAX_TABLE_POINTS_WITH_CUTOUTS Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Builds one table holding the view's native holes and the cutout centermarks. A probe table
    ''' supplies the native referenced entities, style and layer; AddSelected creates the final
    ''' table from the combined selection. Post-processing, cutout descriptions and grouping follow,
    ''' and the merge type is restored last. Any failure deletes the final table and rethrows.
    ''' </summary>
    Friend Function CreateMixedHoleTableBatch(
            app As Application,
            sheet As Sheet,
            view As DrawingView,
            bindings As List(Of CutoutHoleTableCentermarkBinding),
            placementPoint As Point2d,
            Optional opt As Options = Nothing) As HoleTable

        If opt Is Nothing Then opt = New Options() With {.ClearLog = False}

        If app Is Nothing OrElse sheet Is Nothing OrElse view Is Nothing OrElse placementPoint Is Nothing Then
            Throw New ArgumentException("Brak danych do utworzenia tabeli mieszanej.")
        End If

        If bindings Is Nothing OrElse bindings.Count = 0 Then
            Throw New ArgumentException("Brak punktow fasolek do tabeli mieszanej.")
        End If

        Dim probeTable As HoleTable = Nothing
        Dim finalTable As HoleTable = Nothing
        ' Names the step in progress, so a failure log shows where the build stopped.
        Dim phase As String = "PREPARE"
        Dim totalWatch As Stopwatch = Stopwatch.StartNew()

        Try
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH START | bindings=" & bindings.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))

            ' The X/Y columns need an origin indicator on the view. Without one the method refuses
            ' to build the table.
            If Not view.HasOriginIndicator Then
                Throw New InvalidOperationException("Widok nie ma ustawionego poczatku wspolrzednych.")
            End If

            phase = "NATIVE TABLE"
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH NATIVE START")

            ' The probe is a temporary native table, used only to learn which curves or
            ' centermarks the native rows reference and what style and layer to copy.
            probeTable = sheet.HoleTables.Add(view, placementPoint)

            ' The merge type is saved here and restored on the final table at the end. The probe
            ' and the final table run without merging, so selection and row counts stay
            ' one-to-one.
            Dim originalMergeType As RowMergeTypeEnum = probeTable.RowMergeType
            If probeTable.RowMergeType <> RowMergeTypeEnum.kNoRowMerge Then probeTable.RowMergeType = RowMergeTypeEnum.kNoRowMerge

            Dim selection As ObjectCollection = app.TransientObjects.CreateObjectCollection()
            Dim selectedCoords As New List(Of Tuple(Of Double, Double))()
            Dim nativeCount As Integer = 0
            Dim cutoutAdded As Integer = 0
            Dim cutoutReused As Integer = 0

            For Each row As HoleTableRow In probeTable.HoleTableRows
                Dim referenced As Object = row.ReferencedHole

                ' Only drawing curves and centermarks can go into the AddSelected collection. A
                ' native row referencing anything else aborts the build.
                If Not TypeOf referenced Is DrawingCurve AndAlso Not TypeOf referenced Is Centermark Then
                    Throw New InvalidOperationException("Natywny wiersz nie udostepnia DrawingCurve ani Centermark.")
                End If

                Dim rx As Double = 0.0
                Dim ry As Double = 0.0

                If Not TryGetHoleTableRowCoordinatesMm(row, rx, ry) Then
                    Throw New InvalidOperationException("Nie mozna odczytac X/Y natywnego wiersza.")
                End If

                selection.Add(referenced)
                selectedCoords.Add(Tuple.Create(rx, ry))
                nativeCount += 1
            Next

            ' A cutout centermark within 0.05 mm of a native row, or of a cutout already selected,
            ' is skipped, so one position never gets two rows.
            For Each b In bindings
                If b Is Nothing OrElse b.Centermark Is Nothing OrElse b.Point Is Nothing Then
                    Throw New InvalidOperationException("Niekompletne powiazanie punktu fasolki z centermarkiem.")
                End If

                Dim alreadySelected As Boolean = False

                For Each c In selectedCoords
                    Dim dx As Double = c.Item1 - b.Point.Xmm
                    Dim dy As Double = c.Item2 - b.Point.Ymm
                    If Math.Sqrt(dx * dx + dy * dy) <= ROW_COORD_MATCH_TOL_MM Then
                        alreadySelected = True
                        Exit For
                    End If
                Next

                If alreadySelected Then
                    cutoutReused += 1
                Else
                    selection.Add(b.Centermark)
                    selectedCoords.Add(Tuple.Create(b.Point.Xmm, b.Point.Ymm))
                    cutoutAdded += 1
                End If
            Next

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH INPUT | native=" & nativeCount.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " | cutoutAdded=" & cutoutAdded.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " | cutoutReused=" & cutoutReused.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " | selected=" & selection.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))

            phase = "ADDSELECTED"
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH ADDSELECTED START")

            Dim addWatch As Stopwatch = Stopwatch.StartNew()
            ' The probe's style and layer are passed, so the final table looks like a native table
            ' for this view.
            finalTable = sheet.HoleTables.AddSelected(selection, placementPoint, probeTable.Style, probeTable.Layer)
            addWatch.Stop()

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH ADDSELECTED END | ms=" & addWatch.ElapsedMilliseconds.ToString(System.Globalization.CultureInfo.InvariantCulture))

            If finalTable Is Nothing Then
                Throw New InvalidOperationException("AddSelected nie zwrocil tabeli.")
            End If

            phase = "VERIFY"
            If finalTable.RowMergeType <> RowMergeTypeEnum.kNoRowMerge Then finalTable.RowMergeType = RowMergeTypeEnum.kNoRowMerge

            Dim rowCount As Integer = finalTable.HoleTableRows.Count
            ' One row per selected entity is required. A mismatch means some entity was dropped or
            ' merged, and the build is abandoned.
            If rowCount <> selection.Count Then
                Throw New InvalidOperationException("Niezgodna liczba wierszy: selected=" & selection.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                    ", rows=" & rowCount.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If

            phase = "REMOVE PROBE"
            ' The probe is deleted and set to Nothing before post-processing, so the Finally block
            ' does not try to delete it a second time.
            probeTable.Delete()
            probeTable = Nothing

            phase = "NATIVE POST"
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH NATIVE POST START")
            ' The helper post-processes the finished table before cutout descriptions are applied,
            ' so the cutout text written afterwards is not overwritten by that pass.
            LorbetorHoleTableHelper.ObrobTabeleOtworow(app, finalTable, True, True)

            phase = "CUTOUT OPIS"
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH OPIS START")
            ApplyCutoutDescriptionsToHoleTable(finalTable, bindings, opt)

            phase = "GROUP"
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH GROUP START")
            GroupAndRenumberCutoutRowsByOpis(finalTable, bindings, opt)

            phase = "FINAL OPIS"
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH FINAL OPIS START")
            ApplyCutoutDescriptionsToHoleTable(finalTable, bindings, opt)

            phase = "RESTORE MERGE"
            ' Only set when it differs, restoring the probe's original merge setting.
            If finalTable.RowMergeType <> originalMergeType Then finalTable.RowMergeType = originalMergeType

            totalWatch.Stop()

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH END | selected=" & selection.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " | totalMs=" & totalWatch.ElapsedMilliseconds.ToString(System.Globalization.CultureInfo.InvariantCulture))

            Return finalTable

        Catch ex As Exception
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH FAIL | phase=" & phase & " | err=" & RoboCutoutDetector.OneLine(ex.Message))

            ' Cleanup failures are logged, not thrown, so the original exception is the one
            ' rethrown.
            If finalTable IsNot Nothing Then
                Try
                    finalTable.Delete()
                Catch cleanupEx As Exception
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH CLEANUP FAIL | table=final | err=" & RoboCutoutDetector.OneLine(cleanupEx.Message))
                End Try
            End If

            Throw

        Finally
            ' Runs on both success and failure. After a successful build the probe is already
            ' Nothing here.
            If probeTable IsNot Nothing Then
                Try
                    probeTable.Delete()
                Catch cleanupEx As Exception
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT BATCH CLEANUP FAIL | table=probe | err=" & RoboCutoutDetector.OneLine(cleanupEx.Message))
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a table from the cutout centermarks alone, then applies descriptions and grouping
    ''' once. Any API failure returns Nothing after logging rather than throwing.
    ''' </summary>
    Friend Function CreateCutoutOnlyHoleTable(
            app As Application,
            sheet As Sheet,
            bindings As List(Of CutoutHoleTableCentermarkBinding),
            placementPoint As Point2d,
            bindingRow As TemplateBindingRow,
            Optional opt As Options = Nothing) As HoleTable

        If opt Is Nothing Then opt = New Options() With {.ClearLog = False}

        If app Is Nothing OrElse sheet Is Nothing OrElse placementPoint Is Nothing Then Return Nothing
        If bindings Is Nothing OrElse bindings.Count = 0 Then Return Nothing

        Dim doc As DrawingDocument = TryCast(sheet.Parent, DrawingDocument)
        If doc Is Nothing Then Return Nothing

        Dim selection As ObjectCollection = app.TransientObjects.CreateObjectCollection()

        For Each b In bindings
            If b IsNot Nothing AndAlso b.Centermark IsNot Nothing Then selection.Add(b.Centermark)
        Next

        If selection.Count = 0 Then Return Nothing

        Try
            ' With no style or layer given, AddSelected uses its own defaults.
            Dim table As HoleTable = sheet.HoleTables.AddSelected(selection, placementPoint)

            If table IsNot Nothing Then
                ApplyCutoutDescriptionsToHoleTable(table, bindings, opt)
                GroupAndRenumberCutoutRowsByOpis(table, bindings, opt)
            End If

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT ONLY TABLE OK | rows=" & If(table IsNot Nothing, table.HoleTableRows.Count, 0).ToString(System.Globalization.CultureInfo.InvariantCulture))

            Return table
        Catch ex As Exception
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT ONLY TABLE FAIL | err=" & RoboCutoutDetector.OneLine(ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes each cutout's description into the row FindBindingForRow matches to it. Rows without
    ''' a binding, such as native holes, keep their text.
    ''' </summary>
    Friend Sub ApplyCutoutDescriptionsToHoleTable(
            tabela As HoleTable,
            bindings As List(Of CutoutHoleTableCentermarkBinding),
            Optional opt As Options = Nothing)

        If opt Is Nothing Then opt = New Options() With {.ClearLog = False}

        If tabela Is Nothing OrElse bindings Is Nothing OrElse bindings.Count = 0 Then Return

        Dim fixedRows As Integer = 0

        For Each row As HoleTableRow In tabela.HoleTableRows
            ' A failure on one row is swallowed, so the remaining rows are still written.
            Try
                Dim b = FindBindingForRow(row, bindings)
                If b Is Nothing OrElse b.Point Is Nothing Then Continue For

                SetOpisCell(tabela, row, b.Point.Opis)
                fixedRows += 1
            Catch
            End Try
        Next

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT OPIS APPLY | fixedRows=" & fixedRows.ToString(System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Gathers rows by normalized description and matches tags of groups with two or more rows as
    ''' one custom hole type. Every cutout tag is then moved to the arc edge on the side away from
    ''' its sibling center, with the leader hidden.
    ''' </summary>
    Private Sub GroupAndRenumberCutoutRowsByOpis(
            tabela As HoleTable,
            bindings As List(Of CutoutHoleTableCentermarkBinding),
            Optional opt As Options = Nothing)

        If opt Is Nothing Then opt = New Options() With {.ClearLog = False}

        If tabela Is Nothing OrElse bindings Is Nothing OrElse bindings.Count = 0 Then Return

        ' The Application is needed for object collections and transient points. Without it the
        ' method does nothing.
        Dim app As Application = TryCast(tabela.Application, Application)
        If app Is Nothing Then Return

        Dim groups As New Dictionary(Of String, List(Of CutoutTagBinding))(StringComparer.OrdinalIgnoreCase)
        Dim groupOrder As New List(Of String)()

        ' Rows without a hole tag or a binding, and rows whose description is blank, take no part
        ' in grouping.
        For Each row As HoleTableRow In tabela.HoleTableRows
            Dim b = FindBindingForRow(row, bindings)
            If b Is Nothing OrElse b.Point Is Nothing OrElse row.HoleTag Is Nothing Then Continue For

            Dim key As String = NormalizeOpisKey(b.Point.Opis)
            If String.IsNullOrWhiteSpace(key) Then Continue For

            If Not groups.ContainsKey(key) Then
                groups.Add(key, New List(Of CutoutTagBinding)())
                groupOrder.Add(key)
            End If

            groups(key).Add(New CutoutTagBinding() With {
                .Binding = b,
                .Tag = row.HoleTag
            })
        Next

        If groups.Count = 0 Then Return

        Try
            ' The table is switched to grouped hole types without sequential numbering or position
            ' arrangement, which MatchCustomHoles relies on to give equal cutouts one tag. A
            ' failure here is logged and grouping is still tried.
            tabela.SequentialNumbering = False
            tabela.GroupHoleTypes = True
            tabela.ArrangeByPosition = False
            tabela.PreserveTagging = False
            tabela.ReformatOnCustomHoleMatch = True
        Catch ex As Exception
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG CONFIG FAIL | err=" & RoboCutoutDetector.OneLine(ex.Message))
        End Try

        For Each key In groupOrder
            Dim items = groups(key)
            ' A description used by a single row needs no matching, so groups of one are skipped.
            If items Is Nothing OrElse items.Count < 2 Then Continue For

            ' Tags are passed in SourceOrder, the left-to-right order from SortTablePoints, then
            ' by X and Y.
            items.Sort(AddressOf CompareCutoutTagBindingsBySourceOrder)

            Dim tags As ObjectCollection = app.TransientObjects.CreateObjectCollection()

            For Each item In items
                If item IsNot Nothing AndAlso item.Tag IsNot Nothing Then tags.Add(item.Tag)
            Next

            If tags.Count < 2 Then Continue For

            Try
                tabela.MatchCustomHoles(tags)
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG GROUP OK | count=" & tags.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " | opis=" & RoboCutoutDetector.OneLine(key))
            Catch ex As Exception
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG GROUP FAIL | count=" & tags.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " | opis=" & RoboCutoutDetector.OneLine(key) & " | err=" & RoboCutoutDetector.OneLine(ex.Message))
            End Try
        Next

        Dim moved As Integer = 0
        Dim skipped As Integer = 0
        Dim failed As Integer = 0
        Dim rowNo As Integer = 0

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG POSITION START | rows=" & tabela.HoleTableRows.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " | bindings=" & bindings.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))

        ' The second pass runs over every row, native ones included. Rows without a tag, binding,
        ' point, centermark or radius are counted as skipped.
        For Each row As HoleTableRow In tabela.HoleTableRows
            rowNo += 1

            Dim rowText As String = rowNo.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Dim referencedType As String = "<null>"

            Try
                Dim referenced As Object = row.ReferencedHole
                If referenced IsNot Nothing Then referencedType = referenced.GetType().FullName
            Catch ex As Exception
                referencedType = "<read-fail: " & RoboCutoutDetector.OneLine(ex.Message) & ">"
            End Try

            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW BEGIN | row=" & rowText & " | referencedType=" & referencedType)

            If row.HoleTag Is Nothing Then
                skipped += 1
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW SKIP | row=" & rowText & " | reason=no_hole_tag")
                Continue For
            End If

            Dim b = FindBindingForRow(row, bindings)

            If b Is Nothing Then
                skipped += 1
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW SKIP | row=" & rowText & " | tag=" & RoboCutoutDetector.OneLine(row.HoleTag.Text) & " | reason=no_binding")
                Continue For
            End If

            If b.Point Is Nothing Then
                skipped += 1
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW SKIP | row=" & rowText & " | reason=no_binding_point")
                Continue For
            End If

            If b.Centermark Is Nothing Then
                skipped += 1
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW SKIP | row=" & rowText & " | tag=" & RoboCutoutDetector.OneLine(row.HoleTag.Text) & " | reason=no_centermark")
                Continue For
            End If

            Try
                Dim attachedType As String = "<null>"

                Try
                    Dim attached As Object = b.Centermark.AttachedEntity
                    If attached IsNot Nothing Then attachedType = attached.GetType().FullName
                Catch ex As Exception
                    attachedType = "<read-fail: " & RoboCutoutDetector.OneLine(ex.Message) & ">"
                End Try

                ' The tag is placed relative to the centermark's current position, not the point's
                ' stored sheet position.
                Dim center As Point2d = b.Centermark.Position
                Dim oldPosition As Point2d = row.HoleTag.Position.Copy()

                ' The point's stored radius is preferred. Otherwise the radius is read from the
                ' entity the centermark is attached to.
                Dim radius As Double = 0.0
                If b.Point IsNot Nothing Then radius = b.Point.TagRadiusSheetCm
                If radius <= 0.0 Then radius = GetCentermarkAttachedRadius(b.Centermark)

                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG INPUT | row=" & rowText &
                    " | tag=" & RoboCutoutDetector.OneLine(row.HoleTag.Text) &
                    " | attachedType=" & attachedType &
                    " | radius=" & radius.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) &
                    " | center=" & P2(center) &
                    " | oldPosition=" & P2(oldPosition) &
                    " | showLeader=" & row.HoleTag.ShowLeader.ToString())

                If radius <= 0.0 Then
                    skipped += 1
                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW SKIP | row=" & rowText & " | reason=radius_not_resolved | attachedType=" & attachedType)
                    Continue For
                End If

                Dim currentDistance As Double = oldPosition.DistanceTo(center)
                Dim dirX As Double = 0.0
                Dim dirY As Double = 0.0

                ' Without a sibling, the direction is the tag's current offset from the center,
                ' normalized.
                If Not TryGetCutoutOutwardDirection(b, bindings, dirX, dirY) Then
                    dirX = oldPosition.X - center.X
                    dirY = oldPosition.Y - center.Y

                    If currentDistance <= 0.000001 Then
                        ' When the tag sits on the center, P1 goes left and other points go right.
                        dirX = If(b.Point.PointIndex = 1, -1.0, 1.0)
                        dirY = 0.0
                        currentDistance = 1.0
                    Else
                        dirX /= currentDistance
                        dirY /= currentDistance
                    End If

                    If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG DIRECTION FALLBACK | row=" & rowText)
                End If

                ' Example: center (10, 5), sibling at (12, 5), radius 0.2 → direction (−1, 0) →
                ' tag at (9.8, 5).
                Dim newPosition As Point2d = app.TransientGeometry.CreatePoint2d(center.X + dirX * radius, center.Y + dirY * radius)

                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG CALCULATED | row=" & rowText &
                    " | currentDistance=" & currentDistance.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) &
                    " | targetDistance=" & radius.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) &
                    " | newPosition=" & P2(newPosition))

                ' The leader is hidden before the move and again after it. The second call keeps
                ' it off if setting the position switched it back on.
                row.HoleTag.ShowLeader = False

                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG LEADER OFF | row=" & rowText & " | showLeaderReadback=" & row.HoleTag.ShowLeader.ToString())

                row.HoleTag.Position = newPosition

                ' The position is read back only for the log, to compare the requested distance
                ' with the one the tag actually took.
                Dim readback As Point2d = row.HoleTag.Position.Copy()
                Dim readbackDistance As Double = readback.DistanceTo(center)

                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG POSITION SET | row=" & rowText &
                    " | requested=" & P2(newPosition) &
                    " | readback=" & P2(readback) &
                    " | readbackDistance=" & readbackDistance.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture))

                row.HoleTag.ShowLeader = False
                moved += 1

                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW OK | row=" & rowText & " | finalPosition=" & P2(row.HoleTag.Position) & " | finalShowLeader=" & row.HoleTag.ShowLeader.ToString())

            Catch ex As Exception
                failed += 1
                If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG ROW FAIL | row=" & rowText & " | err=" & RoboCutoutDetector.OneLine(ex.Message))
            End Try
        Next

        If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CUTOUT TAG POSITION SUMMARY | moved=" & moved.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | skipped=" & skipped.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " | failed=" & failed.ToString(System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Orders tag bindings by SourceOrder. Equal orders, including unset ones, fall back to X with
    ''' a 0.0001 mm tolerance and then Y.
    ''' </summary>
    Private Function CompareCutoutTagBindingsBySourceOrder(
            a As CutoutTagBinding,
            b As CutoutTagBinding) As Integer

        Dim orderA As Integer = CutoutTagSourceOrder(a)
        Dim orderB As Integer = CutoutTagSourceOrder(b)

        If orderA <> orderB Then Return orderA.CompareTo(orderB)

        Dim ax As Double = CutoutTagX(a)
        Dim bx As Double = CutoutTagX(b)

        If Math.Abs(ax - bx) > 0.0001 Then Return ax.CompareTo(bx)

        Return CutoutTagY(a).CompareTo(CutoutTagY(b))
    End Function

    ''' <summary>
    ''' Null entries and points with SourceOrder 0 or less sort after every numbered point.
    ''' </summary>
    Private Function CutoutTagSourceOrder(item As CutoutTagBinding) As Integer
        If item Is Nothing OrElse item.Binding Is Nothing OrElse item.Binding.Point Is Nothing Then Return Integer.MaxValue
        If item.Binding.Point.SourceOrder > 0 Then Return item.Binding.Point.SourceOrder
        Return Integer.MaxValue
    End Function

    Private Function CutoutTagX(item As CutoutTagBinding) As Double
        If item Is Nothing OrElse item.Binding Is Nothing OrElse item.Binding.Point Is Nothing Then Return 0.0
        Return item.Binding.Point.Xmm
    End Function

    Private Function CutoutTagY(item As CutoutTagBinding) As Double
        If item Is Nothing OrElse item.Binding Is Nothing OrElse item.Binding.Point Is Nothing Then Return 0.0
        Return item.Binding.Point.Ymm
    End Function

    ''' <summary>
    ''' Radius in sheet centimetres of the entity a centermark is attached to. It is read from the
    ''' drawing curve's late-bound Radius property, then from its 2D arc or circle geometry, then
    ''' from a sketch circle. Returns 0 when none yields a value.
    ''' </summary>
    Private Function GetCentermarkAttachedRadius(cm As Centermark) As Double
        If cm Is Nothing Then Return 0.0

        Dim attached As Object = Nothing

        Try
            attached = cm.AttachedEntity
        Catch
            Return 0.0
        End Try

        Dim dc As DrawingCurve = TryCast(attached, DrawingCurve)

        If dc IsNot Nothing Then
            Try
                ' Read by late binding, so a curve without such a property just throws into the
                ' catch and the geometry route is tried.
                Dim radiusValue As Object = CallByName(dc, "Radius", CallType.Get)
                If radiusValue IsNot Nothing Then
                    Dim radius As Double = CDbl(radiusValue)
                    If radius > 0.0 Then Return radius
                End If
            Catch
            End Try

            Try
                If TypeOf CObj(dc).Geometry Is Arc2d Then
                    Return CType(CObj(dc).Geometry, Arc2d).Radius
                End If

                If TypeOf CObj(dc).Geometry Is Circle2d Then
                    Return CType(CObj(dc).Geometry, Circle2d).Radius
                End If
            Catch
            End Try
        End If

        Dim sc As SketchCircle = TryCast(attached, SketchCircle)

        If sc IsNot Nothing Then
            Try
                Return sc.Radius
            Catch
            End Try
        End If

        Return 0.0
    End Function

    ''' <summary>
    ''' Unit vector from a sibling point of the same feature (exact, case-sensitive key match)
    ''' toward this point. For a slot it points away from the other center. Returns false when no
    ''' sibling is found at a distinct position.
    ''' </summary>
    Private Function TryGetCutoutOutwardDirection(
            binding As CutoutHoleTableCentermarkBinding,
            bindings As List(Of CutoutHoleTableCentermarkBinding),
            ByRef dx As Double,
            ByRef dy As Double) As Boolean

        dx = 0.0
        dy = 0.0

        If binding Is Nothing OrElse binding.Point Is Nothing OrElse binding.Point.SheetPoint Is Nothing OrElse bindings Is Nothing Then Return False

        For Each other In bindings
            If other Is Nothing OrElse other.Point Is Nothing OrElse other.Point.SheetPoint Is Nothing Then Continue For
            If Object.ReferenceEquals(binding, other) Then Continue For
            ' Only the first sibling at a distinct position is used. Feature keys must match
            ' exactly here, unlike the case-insensitive grouping elsewhere.
            If Not String.Equals(binding.Point.FeatureKey, other.Point.FeatureKey, StringComparison.Ordinal) Then Continue For

            dx = binding.Point.SheetPoint.X - other.Point.SheetPoint.X
            dy = binding.Point.SheetPoint.Y - other.Point.SheetPoint.Y

            Dim length As Double = Math.Sqrt(dx * dx + dy * dy)
            If length <= 0.000001 Then Continue For

            dx = dx / length
            dy = dy / length
            Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Line endings are unified to LF, outer whitespace is trimmed and letters are upper-cased, so
    ''' descriptions differing only in these points land in one group.
    ''' </summary>
    Private Function NormalizeOpisKey(opis As String) As String
        If String.IsNullOrWhiteSpace(opis) Then Return ""
        Return opis.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Finds the binding for a table row in three ways. First the row's centermark is compared by
    ''' reference, then by centermark position within 0.003 cm; finally the row's parsed X/Y is
    ''' matched to the nearest point within 0.05 mm. Rows referencing drawing curves go straight to
    ''' the X/Y match.
    ''' </summary>
    Private Function FindBindingForRow(
            row As HoleTableRow,
            bindings As List(Of CutoutHoleTableCentermarkBinding)) As CutoutHoleTableCentermarkBinding

        If row Is Nothing OrElse bindings Is Nothing Then Return Nothing

        Dim referenced As Object = Nothing

        Try
            referenced = row.ReferencedHole
        Catch
            referenced = Nothing
        End Try

        Dim cm As Centermark = TryCast(referenced, Centermark)

        If cm IsNot Nothing Then
            For Each b In bindings
                If b Is Nothing OrElse b.Centermark Is Nothing Then Continue For
                ' A reference match is tried first because the same centermark object should come
                ' back from the table. The position test covers a different wrapper of the same
                ' centermark.
                If Object.ReferenceEquals(cm, b.Centermark) Then Return b
            Next

            Dim pos As Point2d = Nothing

            Try
                pos = cm.Position
            Catch
                pos = Nothing
            End Try

            If pos IsNot Nothing Then
                For Each b In bindings
                    If b Is Nothing OrElse b.Centermark Is Nothing Then Continue For
                    If Distance2d(pos, b.Centermark.Position) <= 0.003 Then Return b
                Next
            End If
        End If

        Dim rx As Double = 0.0
        Dim ry As Double = 0.0

        ' Rows whose X/Y cells cannot be parsed cannot be matched by position and get no binding.
        If Not TryGetHoleTableRowCoordinatesMm(row, rx, ry) Then Return Nothing

        Dim best As CutoutHoleTableCentermarkBinding = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each b In bindings
            If b Is Nothing OrElse b.Point Is Nothing Then Continue For

            Dim dx As Double = rx - b.Point.Xmm
            Dim dy As Double = ry - b.Point.Ymm
            Dim dist As Double = Math.Sqrt(dx * dx + dy * dy)

            If dist <= ROW_COORD_MATCH_TOL_MM AndAlso dist < bestDist Then
                bestDist = dist
                best = b
            End If
        Next

        Return best
    End Function

    Private Function FindExistingRowForBinding(
            tabela As HoleTable,
            binding As CutoutHoleTableCentermarkBinding) As HoleTableRow

        If tabela Is Nothing OrElse binding Is Nothing OrElse binding.Point Is Nothing Then Return Nothing

        For Each row As HoleTableRow In tabela.HoleTableRows
            Dim rx As Double = 0.0
            Dim ry As Double = 0.0

            If Not TryGetHoleTableRowCoordinatesMm(row, rx, ry) Then Continue For

            Dim dx As Double = rx - binding.Point.Xmm
            Dim dy As Double = ry - binding.Point.Ymm
            Dim dist As Double = Math.Sqrt(dx * dx + dy * dy)

            If dist <= ROW_COORD_MATCH_TOL_MM Then Return row
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the row's X and Y cells and parses them as millimetres. It fails when the parent
    ''' table, either column, or either cell text cannot be read or parsed.
    ''' </summary>
    Private Function TryGetHoleTableRowCoordinatesMm(
            row As HoleTableRow,
            ByRef xmm As Double,
            ByRef ymm As Double) As Boolean

        xmm = 0.0
        ymm = 0.0

        If row Is Nothing Then Return False

        Dim table As HoleTable = Nothing

        Try
            table = row.Parent
        Catch
            table = Nothing
        End Try

        If table Is Nothing Then Return False

        Dim xCol As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(table, HolePropertyEnum.kXDimHoleProperty)
        Dim yCol As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(table, HolePropertyEnum.kYDimHoleProperty)

        ' Column indexes from the helper are treated as valid only when positive, so 0 or a
        ' negative value means the column is absent.
        If xCol <= 0 OrElse yCol <= 0 Then Return False

        Dim xText As String = ""
        Dim yText As String = ""

        Try
            xText = row(xCol).Text
            yText = row(yCol).Text
        Catch
            Return False
        End Try

        Return TryParseHoleTableMillimeters(xText, xmm) AndAlso TryParseHoleTableMillimeters(yText, ymm)
    End Function

    ''' <summary>
    ''' Strips non-breaking and ordinary spaces and "mm", then parses with pl-PL rules and falls
    ''' back to invariant rules. Example: "12,5 mm" → 12.5 via pl-PL, and "12.5" fails pl-PL but
    ''' parses invariantly.
    ''' </summary>
    Private Function TryParseHoleTableMillimeters(value As String, ByRef result As Double) As Boolean
        result = 0.0

        If String.IsNullOrWhiteSpace(value) Then Return False

        Dim cleaned As String = value.Replace(ChrW(160), " ").Replace(" ", "").ToLowerInvariant().Replace("mm", "").Trim()

        ' NumberStyles.Float permits no group separators, so a dot is never read as thousands and
        ' drops through to the invariant parse.
        If Double.TryParse(cleaned, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.GetCultureInfo("pl-PL"), result) Then
            Return True
        End If

        Return Double.TryParse(cleaned, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, result)
    End Function

    ''' <summary>
    ''' Writes the description into the description column when the table has one. Formatted text is
    ''' tried first, so line breaks and the depth glyph render; plain text is the fallback.
    ''' </summary>
    Private Sub SetOpisCell(tabela As HoleTable, row As HoleTableRow, opis As String)
        If tabela Is Nothing OrElse row Is Nothing Then Return

        Dim col As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(tabela, HolePropertyEnum.kDescriptionHoleProperty)
        If col <= 0 Then Return

        Try
            row(col).FormattedText = ToInventorFormattedText(opis)
        Catch
            Try
                row(col).Text = opis
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Converts a description to Inventor formatted text. Characters are escaped first, then the
    ''' depth triangles become an AIGDT-font "x" override and line ends become Br tags. Escaping
    ''' runs before the tags are inserted, so the tags themselves are not escaped.
    ''' </summary>
    Private Function ToInventorFormattedText(value As String) As String
        If value Is Nothing Then Return ""

        Dim s As String = EscapeXml(value)
        Dim depthOverride As String = "<StyleOverride Font='AIGDT' Italic='True'>x</StyleOverride>"

        s = s.Replace("▽", depthOverride)
        s = s.Replace("▼", depthOverride)
        ' CRLF is replaced before lone CR and LF, so a Windows line end yields one break, not two.
        s = s.Replace(vbCrLf, "<Br/>")
        s = s.Replace(vbCr, "<Br/>")
        s = s.Replace(vbLf, "<Br/>")

        Return s
    End Function

    ''' <summary>
    ''' Returns the first centermark on the sheet within the tolerance of the point, not the nearest
    ''' one. Centermarks that throw on read are skipped.
    ''' </summary>
    Private Function FindExistingCentermarkNear(
            sheet As Sheet,
            p As Point2d,
            toleranceCm As Double) As Centermark

        If sheet Is Nothing OrElse p Is Nothing Then Return Nothing

        For Each cm As Centermark In sheet.Centermarks
            Try
                If cm Is Nothing OrElse cm.Position Is Nothing Then Continue For

                If Distance2d(cm.Position, p) <= toleranceCm Then
                    Return cm
                End If
            Catch
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Picks the cached arc or circle curve whose center is nearest the point within 0.003 cm, and
    ''' returns a center-point intent on it. Returns Nothing when none is near or the intent cannot
    ''' be created.
    ''' </summary>
    Private Function FindArcCenterIntentNearSheetPoint(
            sheet As Sheet,
            view As DrawingView,
            p As Point2d,
            opt As Options,
            arcCenters As List(Of Tuple(Of DrawingCurve, Double, Double))) As GeometryIntent

        If sheet Is Nothing OrElse view Is Nothing OrElse p Is Nothing Then Return Nothing

        Dim best As DrawingCurve = Nothing
        Dim bestDist As Double = Double.MaxValue
        Dim tolCm As Double = 0.003

        Try
            Dim px As Double = p.X
            Dim py As Double = p.Y

            For Each entry In arcCenters
                Dim dx As Double = entry.Item2 - px
                Dim dy As Double = entry.Item3 - py
                Dim dd As Double = Math.Sqrt(dx * dx + dy * dy)
                If dd > tolCm Then Continue For
                If dd < bestDist Then
                    bestDist = dd
                    best = entry.Item1
                End If
            Next
        Catch ex As Exception
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CENTER INTENT SEARCH FAIL | err=" & RoboCutoutDetector.OneLine(ex.Message))
        End Try

        If best Is Nothing Then Return Nothing

        Try
            Return sheet.CreateGeometryIntent(best, PointIntentEnum.kCenterPointIntent)
        Catch ex As Exception
            If RoboLog.ENABLE_CUTOUT_TABLE_LOG Then Log(opt, "CENTER INTENT CREATE FAIL | err=" & RoboCutoutDetector.OneLine(ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The projected curve type is checked first. When that property cannot be read, the late-bound
    ''' 2D geometry type is checked instead.
    ''' </summary>
    Private Function IsArcOrCircleDrawingCurve(dc As DrawingCurve) As Boolean
        If dc Is Nothing Then Return False

        Try
            Dim t = dc.ProjectedCurveType

            Select Case t
                Case Curve2dTypeEnum.kCircleCurve2d, Curve2dTypeEnum.kCircularArcCurve2d
                    Return True
            End Select
        Catch
        End Try

        Try
            If CObj(dc).Geometry IsNot Nothing Then
                If TypeOf CObj(dc).Geometry Is Arc2d Then Return True
                If TypeOf CObj(dc).Geometry Is Circle2d Then Return True
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The late-bound CenterPoint property is tried first, then the center of the 2D circle or arc
    ''' geometry.
    ''' </summary>
    Private Function GetDrawingCurveCenter(dc As DrawingCurve) As Point2d
        If dc Is Nothing Then Return Nothing

        Try
            Dim c = CallByName(dc, "CenterPoint", CallType.Get)
            If TypeOf c Is Point2d Then Return CType(c, Point2d)
        Catch
        End Try

        Try
            If CObj(dc).Geometry Is Nothing Then Return Nothing

            If TypeOf CObj(dc).Geometry Is Circle2d Then
                Return CType(CObj(dc).Geometry, Circle2d).Center
            End If

            If TypeOf CObj(dc).Geometry Is Arc2d Then
                Return CType(CObj(dc).Geometry, Arc2d).Center
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Escapes the five XML-special characters, so a description containing them does not break the
    ''' formatted-text markup built around it.
    ''' </summary>
    Private Function EscapeXml(value As String) As String
        If value Is Nothing Then Return ""

        ' "&" is replaced first so the ampersands added by the later entities are not escaped
        ' again. Otherwise "<" would end up as "&amp;lt;".
        Return value _
            .Replace("&", "&amp;") _
            .Replace("<", "&lt;") _
            .Replace(">", "&gt;") _
            .Replace("""", "&quot;") _
            .Replace("'", "&apos;")
    End Function

    Private Sub SafeClearLog()
        Try
            RoboLog.ClearLogFile(LOG_FILE, LOG_FOLDER, RoboLog.ENABLE_CUTOUT_TABLE_LOG)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Options with EnableLog off suppress the line. A Nothing options object logs, which is how
    ''' the limit check writes its lines. Write failures are swallowed.
    ''' </summary>
    Private Sub Log(opt As Options, text As String)
        If opt IsNot Nothing AndAlso Not opt.EnableLog Then Return

        Try
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_TABLE_LOG, LOG_FILE, text, LOG_FOLDER)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Model-space arc radius for a table point: index 0 uses Radius1 or Diameter1/2, index 1 uses
    ''' Radius2 or Diameter2/2, with half the width as fallback. A counterbored slot reads its base
    ''' slot.
    ''' </summary>
    Private Function ResolveTablePointRadiusModelCm(
        f As RoboCutoutDetector.RoboCutoutFeature3D,
        pointIndex As Integer) As Double

        If f Is Nothing Then Return 0.0

        Dim source = f

        If f.Kind = RoboCutoutDetector.RoboCutoutKind.CounterboreSlot AndAlso f.BaseFeature IsNot Nothing Then
            source = f.BaseFeature
        End If

        If pointIndex = 0 Then
            If source.Radius1 > 0.0 Then Return source.Radius1
            If source.Diameter1 > 0.0 Then Return source.Diameter1 / 2.0
        ElseIf pointIndex = 1 Then
            If source.Radius2 > 0.0 Then Return source.Radius2
            If source.Diameter2 > 0.0 Then Return source.Diameter2 / 2.0
        End If

        If source.Width > 0.0 Then Return source.Width / 2.0

        Return 0.0
    End Function

    ''' <summary>
    ''' Diameter text for a description: the plain millimetre value, unless fits are enabled and a
    ''' single driving parameter with a non-default tolerance is found. In that case the parameter's
    ''' tolerance formatting is used.
    ''' </summary>
    Private Function DiameterTextWithHoleFit(
        f As RoboCutoutDetector.RoboCutoutFeature3D,
        fallbackDiameterCm As Double,
        opt As Options) As String

        Dim fallbackText As String = MmTxt(fallbackDiameterCm)

        If opt Is Nothing OrElse Not opt.IncludeHoleFitsInOpis Then
            Return fallbackText
        End If

        Dim resolution = ResolveHoleFitForDiameter(f, fallbackDiameterCm, opt)

        If resolution Is Nothing OrElse resolution.SourceParameter Is Nothing Then
            Return fallbackText
        End If

        Return FormatDiameterParameterTolerance(
            resolution.SourceParameter,
            resolution.DiameterMultiplier,
            resolution.ToleranceMultiplier,
            fallbackDiameterCm)
    End Function

    ''' <summary>
    ''' Formats a parameter's nominal value times the multiplier, with its tolerance shown in the
    ''' style its tolerance type asks for. A non-positive nominal falls back to the detected
    ''' diameter, and read failures return the bare nominal.
    ''' </summary>
    Private Function FormatDiameterParameterTolerance(
        parameter As Parameter,
        diameterMultiplier As Double,
        toleranceMultiplier As Double,
        fallbackDiameterCm As Double) As String

        If parameter Is Nothing Then
            Return MmTxt(fallbackDiameterCm)
        End If

        Dim nominalCm As Double = SafeParameterNominalValue(parameter) * diameterMultiplier
        If nominalCm <= 0.0 Then nominalCm = fallbackDiameterCm

        Dim nominalText As String = MmTxt(nominalCm)

        Dim tol As Tolerance = Nothing
        Try
            tol = parameter.Tolerance
        Catch
            tol = Nothing
        End Try

        If tol Is Nothing Then
            Return nominalText
        End If

        Try
            Select Case tol.ToleranceType
                Case ToleranceTypeEnum.kDefaultTolerance
                    Return nominalText

                ' Example: Upper 0.001 cm → "8 ±0,01".
                Case ToleranceTypeEnum.kSymmetricTolerance
                    Dim plusMinus = ToleranceAbsoluteText(tol.Upper, toleranceMultiplier)
                    Return nominalText & " ±" & plusMinus

                ' Example: Upper +0.002 and Lower −0.001 cm → "8 +0,02/-0,01".
                Case ToleranceTypeEnum.kDeviationTolerance
                    Return nominalText & " " & ToleranceSignedText(tol.Upper, toleranceMultiplier) & "/" & ToleranceSignedText(tol.Lower, toleranceMultiplier)

                Case ToleranceTypeEnum.kLimitsStackedTolerance,
                     ToleranceTypeEnum.kLimitsLinearTolerance

                    ' Limit styles print the upper and lower sizes instead of the nominal.
                    ' Example: nominal 0.8 cm, Upper 0.0015, Lower 0 → "8,015/8".
                    Dim upperCm As Double = nominalCm + (tol.Upper * toleranceMultiplier)
                    Dim lowerCm As Double = nominalCm + (tol.Lower * toleranceMultiplier)
                    Return MmTxt(upperCm) & "/" & MmTxt(lowerCm)

                ' The fit name is appended with no space, e.g. "8H7". Without a readable fit name
                ' only the nominal is printed.
                Case ToleranceTypeEnum.kLimitsFitsShowSizeTolerance
                    Dim holeFit As String = ReadFitName(tol)

                    If String.IsNullOrWhiteSpace(holeFit) Then
                        Return nominalText
                    End If

                    Return nominalText & holeFit

                ' The fit is followed by its deviations in parentheses. Example: "8H7 (+0,015/0)".
                Case ToleranceTypeEnum.kLimitsFitsShowTolerance
                    Dim shaftFit As String = ReadFitName(tol)
                    Dim shaftVariation As String =
                        ToleranceSignedText(tol.Upper, toleranceMultiplier) &
                        "/" &
                        ToleranceSignedText(tol.Lower, toleranceMultiplier)

                    If String.IsNullOrWhiteSpace(shaftFit) Then
                        Return nominalText & " (" & shaftVariation & ")"
                    End If

                    Return nominalText & shaftFit & " (" & shaftVariation & ")"

                Case ToleranceTypeEnum.kLimitsFitsStackedTolerance,
                     ToleranceTypeEnum.kLimitsFitsLinearTolerance

                    Dim fitName As String = ReadFitName(tol)
                    Dim upperCm As Double = nominalCm + (tol.Upper * toleranceMultiplier)
                    Dim lowerCm As Double = nominalCm + (tol.Lower * toleranceMultiplier)

                    Return MmTxt(upperCm) & "/" & MmTxt(lowerCm) &
                           If(String.IsNullOrWhiteSpace(fitName), "", " " & fitName)

                Case ToleranceTypeEnum.kMaxTolerance
                    Return nominalText & " MAX"

                Case ToleranceTypeEnum.kMinTolerance
                    Return nominalText & " MIN"

                ' Basic dimensions are boxed in square brackets, and reference ones are shown in
                ' parentheses.
                Case ToleranceTypeEnum.kBasicTolerance
                    Return "[" & nominalText & "]"

                Case ToleranceTypeEnum.kReferenceTolerance
                    Return "(" & nominalText & ")"

                Case Else
                    Return nominalText
            End Select

        Catch
            Return nominalText
        End Try
    End Function

    ''' <summary>
    ''' The hole fit name is preferred, then the shaft fit name. Either is trimmed, and "" is
    ''' returned when both are blank or unreadable.
    ''' </summary>
    Private Function ReadFitName(tolerance As Tolerance) As String
        If tolerance Is Nothing Then Return ""

        Try
            Dim holeFit As String = tolerance.HoleTolerance
            If Not String.IsNullOrWhiteSpace(holeFit) Then Return holeFit.Trim()
        Catch
        End Try

        Try
            Dim shaftFit As String = tolerance.ShaftTolerance
            If Not String.IsNullOrWhiteSpace(shaftFit) Then Return shaftFit.Trim()
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Deviation in millimetres with an explicit sign and up to four decimals. Example: 0.0025 cm →
    ''' "+0,025". Values under 1e-7 mm print as "0".
    ''' </summary>
    Private Function ToleranceSignedText(variationCm As Double, toleranceMultiplier As Double) As String
        Dim mmValue As Double = variationCm * toleranceMultiplier * 10.0

        If Math.Abs(mmValue) < 0.0000001 Then Return "0"

        Dim absText As String = Math.Abs(mmValue).ToString("0.####", System.Globalization.CultureInfo.InvariantCulture).Replace(".", ",")

        If mmValue > 0.0 Then
            Return "+" & absText
        End If

        Return "-" & absText
    End Function

    ''' <summary>
    ''' Unsigned millimetre magnitude for the ± form, with up to four decimals and a decimal comma.
    ''' </summary>
    Private Function ToleranceAbsoluteText(variationCm As Double, toleranceMultiplier As Double) As String
        Return Math.Abs(variationCm * toleranceMultiplier * 10.0).ToString("0.####", System.Globalization.CultureInfo.InvariantCulture).Replace(".", ",")
    End Function
    ''' <summary>
    ''' Finds the parameter behind a detected diameter. Every radius edge of the feature with a
    ''' matching diameter is checked, and a resolved parameter with a non-default tolerance becomes
    ''' a candidate. If two candidates differ in formatted text or nominal diameter, none is
    ''' returned and the description shows the plain size.
    ''' </summary>
    Friend Function ResolveHoleFitForDiameter(
            f As RoboCutoutDetector.RoboCutoutFeature3D,
            targetDiameterCm As Double,
            opt As Options) As HoleFitResolution

        If f Is Nothing OrElse targetDiameterCm <= 0.0 OrElse f.RadiusEdges Is Nothing Then Return Nothing

        Dim resolved As HoleFitResolution = Nothing
        Dim resolvedNorm As String = ""
        Dim conflict As Boolean = False

        For Each e In f.RadiusEdges
            If e Is Nothing Then Continue For

            Dim d As Double = GetCircularEdgeDiameterCm(e)
            ' Example: an edge arc of radius 0.4 cm has diameter 0.8, which matches a target of
            ' 0.8 within 0.001 cm.
            If d <= 0.0 OrElse Not DiametersMatch(d, targetDiameterCm) Then Continue For

            Dim cand = TryResolveFitFromEdge(e, targetDiameterCm)

            If cand Is Nothing OrElse cand.SourceParameter Is Nothing Then Continue For
            ' Parameters with default tolerance are not candidates, so untoleranced edges never
            ' cause a conflict.
            If Not HasNonDefaultTolerance(cand.SourceParameter) Then Continue For

            Dim nominalD As Double = SafeParameterNominalValue(cand.SourceParameter) * cand.DiameterMultiplier
            If nominalD <= 0.0 Then nominalD = targetDiameterCm
            cand.NominalDiameterCm = nominalD

            Dim normText As String = FormatDiameterParameterTolerance(
            cand.SourceParameter,
            cand.DiameterMultiplier,
            cand.ToleranceMultiplier,
            targetDiameterCm)

            If resolved Is Nothing Then
                resolved = cand
                resolvedNorm = normText
            Else
                ' Candidates that format the same text and nominal are treated as one. Example:
                ' both ends of a slot dimensioned "8H7" agree.
                If Not String.Equals(resolvedNorm, normText, StringComparison.OrdinalIgnoreCase) OrElse
                   Not DiametersMatch(resolved.NominalDiameterCm, nominalD) Then

                    conflict = True
                    Exit For
                End If
            End If
        Next

        If conflict Then
            Log(opt, "CUTOUT TOLERANCE SKIP | reason=conflicting_tolerances | kind=" & f.Kind.ToString() & " | diameter=" & MmTxt(targetDiameterCm))
            Return Nothing
        End If

        If resolved Is Nothing Then Return Nothing

        Log(opt, "CUTOUT TOLERANCE FOUND | kind=" & f.Kind.ToString() &
                 " | detectedDiameter=" & MmTxt(targetDiameterCm) &
                 " | nominalDiameter=" & MmTxt(resolved.NominalDiameterCm) &
                 " | formatted=" & resolvedNorm &
                 " | source=" & resolved.Source)

        Return resolved
    End Function


    ''' <summary>
    ''' A hole feature's matching diameter parameter is tried first, used only with a non-default
    ''' tolerance. The sketch-arc dimensions behind the edge's faces are the fallback.
    ''' </summary>
    Friend Function TryResolveFitFromEdge(edge As Edge, targetDiameterCm As Double) As HoleFitResolution
        If edge Is Nothing Then Return Nothing

        Dim hole As HoleFeature = TryResolveHoleFeatureFromEdge(edge)

        If hole IsNot Nothing Then
            Dim p As Parameter = FindMatchingHoleDiameterParameter(hole, targetDiameterCm)

            If p IsNot Nothing Then
                Dim suffix As String = ReadHoleFitSuffix(p)

                If HasNonDefaultTolerance(p) Then
                    Return New HoleFitResolution With {
                        .Suffix = suffix,
                        .NominalDiameterCm = SafeParameterNominalValue(p),
                        .Source = "HoleFeature",
                        .SourceParameter = p,
                        .DiameterMultiplier = 1.0,
                        .ToleranceMultiplier = 1.0
                    }
                End If
            End If
        End If

        Return TryResolveSketchArcFitFromEdge(edge, targetDiameterCm)
    End Function

    ''' <summary>
    ''' The edge's own faces are tried first, then the faces of the edge returned by
    ''' GetSourceEdge(True).
    ''' </summary>
    Private Function TryResolveSketchArcFitFromEdge(
            edge As Edge,
            targetDiameterCm As Double) As HoleFitResolution

        If edge Is Nothing Then Return Nothing

        Dim directFit = TryResolveSketchArcFitFromEdgeFaces(edge, targetDiameterCm)
        If directFit IsNot Nothing Then Return directFit

        Try
            Dim sourceEdge = edge.GetSourceEdge(True)
            If sourceEdge IsNot Nothing Then
                directFit = TryResolveSketchArcFitFromEdgeFaces(sourceEdge, targetDiameterCm)
                If directFit IsNot Nothing Then Return directFit
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Function TryResolveSketchArcFitFromEdgeFaces(
            edge As Edge,
            targetDiameterCm As Double) As HoleFitResolution

        If edge Is Nothing Then Return Nothing

        Try
            For Each face As Face In edge.Faces
                Dim res = TryResolveSketchArcFitFromFace(face, targetDiameterCm)
                If res IsNot Nothing Then Return res
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The face's sketch arc is tried first, then the sketch arc of the face returned by
    ''' GetSourceFace(True).
    ''' </summary>
    Friend Function TryResolveSketchArcFitFromFace(
            face As Face,
            targetDiameterCm As Double) As HoleFitResolution

        If face Is Nothing Then Return Nothing

        Dim arc = TryGetCreatedSketchArc(face)
        If arc IsNot Nothing Then
            Dim res = TryResolveSketchArcFit(arc, targetDiameterCm)
            If res IsNot Nothing Then Return res
        End If

        Try
            Dim sourceFace = face.GetSourceFace(True)
            If sourceFace IsNot Nothing Then
                arc = TryGetCreatedSketchArc(sourceFace)
                If arc IsNot Nothing Then Return TryResolveSketchArcFit(arc, targetDiameterCm)
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the late-bound "_CreatedFromCurve" property and keeps it only when it is a SketchArc.
    ''' Anything else, or a read failure, gives Nothing.
    ''' </summary>
    Private Function TryGetCreatedSketchArc(face As Face) As SketchArc
        If face Is Nothing Then Return Nothing

        Try
            Return TryCast(CallByName(face, "_CreatedFromCurve", CallType.Get), SketchArc)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Direct radius or diameter dimensions on the arc are tried first. Then the arcs on each side
    ''' of every equal-radius constraint are tried, so an arc sized only through equality still
    ''' finds its dimension. Only one such step is followed.
    ''' </summary>
    Private Function TryResolveSketchArcFit(
            arc As SketchArc,
            targetDiameterCm As Double) As HoleFitResolution

        If arc Is Nothing Then Return Nothing

        Dim directFit = TryResolveDirectSketchArcFit(arc, targetDiameterCm)
        If directFit IsNot Nothing Then Return directFit

        Try
            For Each constraint In arc.Constraints
                Dim equalRadiusConstraint = TryCast(constraint, EqualRadiusConstraint)
                If equalRadiusConstraint Is Nothing Then Continue For

                Dim arc1 = TryCast(equalRadiusConstraint.EntityOne, SketchArc)
                Dim arc2 = TryCast(equalRadiusConstraint.EntityTwo, SketchArc)

                If arc1 IsNot Nothing Then
                    Dim fit1 = TryResolveDirectSketchArcFit(arc1, targetDiameterCm)
                    If fit1 IsNot Nothing Then Return fit1
                End If

                If arc2 IsNot Nothing Then
                    Dim fit2 = TryResolveDirectSketchArcFit(arc2, targetDiameterCm)
                    If fit2 IsNot Nothing Then Return fit2
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    Private Function TryResolveDirectSketchArcFit(
            arc As SketchArc,
            targetDiameterCm As Double) As HoleFitResolution

        If arc Is Nothing Then Return Nothing

        Try
            For Each constraint In arc.Constraints

                Dim radiusConstraint = TryCast(constraint, RadiusDimConstraint)
                If radiusConstraint IsNot Nothing Then
                    ' A radius dimension is doubled to compare it with the diameter. Its tolerance
                    ' is used as is, with multiplier 1.
                    Dim fitRad = BuildSketchParameterFit(
                radiusConstraint.Parameter,
                2.0,
                1.0,
                targetDiameterCm,
                "SketchArcRadius")

                    If fitRad IsNot Nothing Then Return fitRad
                End If

                Dim diameterConstraint = TryCast(constraint, DiameterDimConstraint)
                If diameterConstraint IsNot Nothing Then
                    Dim fitDia = BuildSketchParameterFit(
                diameterConstraint.Parameter,
                1.0,
                1.0,
                targetDiameterCm,
                "SketchArcDiameter")

                    If fitDia IsNot Nothing Then Return fitDia
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps a sketch parameter as a fit result only when its tolerance is non-default and its
    ''' value times the multiplier matches the target diameter.
    ''' </summary>
    Private Function BuildSketchParameterFit(
        parameter As Parameter,
        diameterMultiplier As Double,
        toleranceMultiplier As Double,
        targetDiameterCm As Double,
        source As String) As HoleFitResolution

        If parameter Is Nothing Then Return Nothing

        Dim suffix As String = ReadHoleFitSuffix(parameter)
        If Not HasNonDefaultTolerance(parameter) Then Return Nothing

        If Not SketchParameterMatchesDiameter(parameter, diameterMultiplier, targetDiameterCm) Then
            Return Nothing
        End If

        Dim nominalD As Double = SafeParameterNominalValue(parameter) * diameterMultiplier
        If nominalD <= 0.0 Then nominalD = targetDiameterCm

        Return New HoleFitResolution With {
            .Suffix = suffix,
            .NominalDiameterCm = nominalD,
            .Source = source,
            .SourceParameter = parameter,
            .DiameterMultiplier = diameterMultiplier,
            .ToleranceMultiplier = toleranceMultiplier
        }
    End Function

    ''' <summary>
    ''' ModelValue is compared first, then Value, each times the multiplier. Either one matching
    ''' within 0.001 cm is enough.
    ''' </summary>
    Private Function SketchParameterMatchesDiameter(
        parameter As Parameter,
        diameterMultiplier As Double,
        targetDiameterCm As Double) As Boolean

        If parameter Is Nothing Then Return False

        Try
            If DiametersMatch(CDbl(parameter.ModelValue) * diameterMultiplier, targetDiameterCm) Then
                Return True
            End If
        Catch
        End Try

        Try
            If DiametersMatch(CDbl(parameter.Value) * diameterMultiplier, targetDiameterCm) Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Twice the radius of a 3D circle or arc edge. Other geometry, or a read failure, gives 0,
    ''' which callers skip.
    ''' </summary>
    Private Function GetCircularEdgeDiameterCm(edge As Edge) As Double
        Try
            If edge Is Nothing OrElse edge.Geometry Is Nothing Then Return 0.0

            If TypeOf edge.Geometry Is Circle Then
                Return 2.0 * CType(edge.Geometry, Circle).Radius
            End If

            If TypeOf edge.Geometry Is Arc3d Then
                Return 2.0 * CType(edge.Geometry, Arc3d).Radius
            End If
        Catch
        End Try

        Return 0.0
    End Function

    ''' <summary>
    ''' Collects the hole's plain, counterbore, countersink and spot-face diameters that match the
    ''' target. The first match with a non-default tolerance is returned, otherwise the first match.
    ''' </summary>
    Private Function FindMatchingHoleDiameterParameter(
            hole As HoleFeature,
            targetDiameterCm As Double) As Parameter

        If hole Is Nothing Then Return Nothing

        Dim params As New List(Of Parameter)()

        Try
            If hole.HoleDiameter IsNot Nothing Then params.Add(hole.HoleDiameter)
        Catch
        End Try

        Try
            If hole.CBoreDiameter IsNot Nothing Then params.Add(hole.CBoreDiameter)
        Catch
        End Try

        Try
            If hole.CSinkDiameter IsNot Nothing Then params.Add(hole.CSinkDiameter)
        Catch
        End Try

        Try
            If hole.SpotFaceDiameter IsNot Nothing Then params.Add(hole.SpotFaceDiameter)
        Catch
        End Try

        Dim firstMatch As Parameter = Nothing

        For Each p In params
            If p Is Nothing Then Continue For
            If Not ParameterMatchesDiameter(p, targetDiameterCm) Then Continue For

            If firstMatch Is Nothing Then firstMatch = p

            If HasNonDefaultTolerance(p) Then Return p
        Next

        Return firstMatch
    End Function

    ''' <summary>
    ''' Unreadable tolerances count as default, so such parameters are never used for a fit.
    ''' </summary>
    Private Function HasNonDefaultTolerance(parameter As Parameter) As Boolean
        Try
            Return parameter IsNot Nothing AndAlso
                   parameter.Tolerance IsNot Nothing AndAlso
                   parameter.Tolerance.ToleranceType <> ToleranceTypeEnum.kDefaultTolerance
        Catch
            Return False
        End Try
    End Function

    Private Function ParameterMatchesDiameter(parameter As Parameter, targetDiameterCm As Double) As Boolean
        If parameter Is Nothing Then Return False

        Try
            If DiametersMatch(CDbl(parameter.ModelValue), targetDiameterCm) Then Return True
        Catch
        End Try

        Try
            If DiametersMatch(CDbl(parameter.Value), targetDiameterCm) Then Return True
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Value is the parameter's nominal here. Unreadable values give 0, which callers replace with
    ''' the detected diameter.
    ''' </summary>
    Private Function SafeParameterNominalValue(parameter As Parameter) As Double
        Try
            If parameter Is Nothing Then Return 0.0
            Return CDbl(parameter.Value)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Hole fit name for the four fit tolerance types only. Any other type, or a read failure,
    ''' gives "".
    ''' </summary>
    Private Function ReadHoleFitSuffix(parameter As Parameter) As String
        Try
            If parameter Is Nothing OrElse parameter.Tolerance Is Nothing Then Return ""

            Dim tol As Tolerance = parameter.Tolerance

            Select Case tol.ToleranceType
                Case ToleranceTypeEnum.kLimitsFitsStackedTolerance,
                     ToleranceTypeEnum.kLimitsFitsLinearTolerance,
                     ToleranceTypeEnum.kLimitsFitsShowTolerance,
                     ToleranceTypeEnum.kLimitsFitsShowSizeTolerance

                    Dim s As String = tol.HoleTolerance
                    If s Is Nothing Then Return ""
                    Return s.Trim()
            End Select
        Catch
        End Try

        Return ""
    End Function

    Private Function DiametersMatch(a As Double, b As Double) As Boolean
        Return Math.Abs(a - b) <= HOLE_DIAMETER_MATCH_TOL_CM
    End Function

    ''' <summary>
    ''' The edge's own faces are tried first, then those of the edge returned by
    ''' GetSourceEdge(True).
    ''' </summary>
    Private Function TryResolveHoleFeatureFromEdge(edge As Edge) As HoleFeature
        If edge Is Nothing Then Return Nothing

        Dim hole As HoleFeature = TryResolveHoleFeatureFromEdgeFaces(edge)
        If hole IsNot Nothing Then Return hole

        Try
            Dim sourceEdge As Edge = edge.GetSourceEdge(True)
            If sourceEdge IsNot Nothing Then
                hole = TryResolveHoleFeatureFromEdgeFaces(sourceEdge)
                If hole IsNot Nothing Then Return hole
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Function TryResolveHoleFeatureFromEdgeFaces(edge As Edge) As HoleFeature
        If edge Is Nothing Then Return Nothing

        Try
            For Each face As Face In edge.Faces
                Dim hole As HoleFeature = TryResolveHoleFeatureFromFace(face)
                If hole IsNot Nothing Then Return hole
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The feature that created the face is tried first, then the feature that created the face
    ''' returned by GetSourceFace(True).
    ''' </summary>
    Private Function TryResolveHoleFeatureFromFace(face As Face) As HoleFeature
        If face Is Nothing Then Return Nothing

        Try
            Dim pf As PartFeature = face.CreatedByFeature
            Dim hole As HoleFeature = TryResolveHoleFeatureFromPartFeature(pf)
            If hole IsNot Nothing Then Return hole
        Catch
        End Try

        Try
            Dim sourceFace As Face = face.GetSourceFace(True)
            If sourceFace IsNot Nothing Then
                Dim sourcePartFeature As PartFeature = sourceFace.CreatedByFeature
                Dim hole As HoleFeature = TryResolveHoleFeatureFromPartFeature(sourcePartFeature)
                If hole IsNot Nothing Then Return hole
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' A hole feature is returned as is. Mirror, rectangular, circular and sketch-driven patterns
    ''' are followed into their parent features, depth first, and the first hole found wins. Other
    ''' feature types give Nothing.
    ''' </summary>
    Private Function TryResolveHoleFeatureFromPartFeature(
            feature As PartFeature,
            Optional depth As Integer = 0) As HoleFeature

        If feature Is Nothing Then Return Nothing
        ' Nesting deeper than eight levels of mirrors or patterns stops the search with Nothing.
        If depth > 8 Then Return Nothing

        Try
            Select Case feature.Type

                Case ObjectTypeEnum.kHoleFeatureObject
                    Return TryCast(feature, HoleFeature)

                Case ObjectTypeEnum.kMirrorFeatureObject
                    Dim mirror = TryCast(feature, MirrorFeature)
                    If mirror Is Nothing Then Return Nothing

                    For Each parentFeature As PartFeature In mirror.ParentFeatures
                        Dim hole As HoleFeature = TryResolveHoleFeatureFromPartFeature(parentFeature, depth + 1)
                        If hole IsNot Nothing Then Return hole
                    Next

                Case ObjectTypeEnum.kRectangularPatternFeatureObject
                    Dim pattern = TryCast(feature, RectangularPatternFeature)
                    If pattern Is Nothing Then Return Nothing

                    For Each parentFeature As PartFeature In pattern.ParentFeatures
                        Dim hole As HoleFeature = TryResolveHoleFeatureFromPartFeature(parentFeature, depth + 1)
                        If hole IsNot Nothing Then Return hole
                    Next

                Case ObjectTypeEnum.kCircularPatternFeatureObject
                    Dim pattern = TryCast(feature, CircularPatternFeature)
                    If pattern Is Nothing Then Return Nothing

                    For Each parentFeature As PartFeature In pattern.ParentFeatures
                        Dim hole As HoleFeature = TryResolveHoleFeatureFromPartFeature(parentFeature, depth + 1)
                        If hole IsNot Nothing Then Return hole
                    Next

                Case ObjectTypeEnum.kSketchDrivenPatternFeatureObject
                    Dim pattern = TryCast(feature, SketchDrivenPatternFeature)
                    If pattern Is Nothing Then Return Nothing

                    For Each parentFeature As PartFeature In CObj(pattern).ParentFeatures
                        Dim hole As HoleFeature = TryResolveHoleFeatureFromPartFeature(parentFeature, depth + 1)
                        If hole IsNot Nothing Then Return hole
                    Next

            End Select
        Catch
        End Try

        Return Nothing
    End Function

#End Region

End Module
