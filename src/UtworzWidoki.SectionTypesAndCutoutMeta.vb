Imports Inventor

Partial Public Class UtworzWidoki

    ''' <summary>Oś, wzdłuż której biegnie linia przekroju: X dla przekroju A, Y dla B.</summary>
    Public Enum SectionBuildAxis
        X
        Y
    End Enum

    ''' <summary>Instancje otworów widoczne w rzucie (klucz: typ otworu + punkt).</summary>
    Friend Class WidokJakoscOtworow
        Public ReadOnly Property InstancjeOtworow As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property LiczbaWidocznych As Integer
            Get
                Return InstancjeOtworow.Count
            End Get
        End Property
    End Class

    ''' <summary>Oznaczenie rzutu pomocniczego do dosunięcia po ułożeniu widoków.</summary>
    Friend Class AuxMarkerDoDosuniecia
        Public Property AuxName As String
        Public Property ParentView As DrawingView
        Public Property OrientationEdge As DrawingCurve
    End Class

    ''' <summary>
    ''' Dane wycięcia przy punkcie linii przekroju: jak linia ma je przeciąć. ONE_SIDE omija je z
    ''' jednej strony, FULL_DIAMETER przechodzi przez całą szerokość, SHORT_WINDOW tnie tylko krótkie
    ''' okno o długości ShortWindowLengthModel. Długości w cm modelu.
    ''' </summary>
    Public Class SectionCutoutMeta
        Public Const POLICY_ONE_SIDE As String = "ONE_SIDE"
        Public Const POLICY_FULL_DIAMETER As String = "FULL_DIAMETER"
        Public Const POLICY_SHORT_WINDOW As String = "SHORT_WINDOW"

        Public Property Feature As RoboCutoutDetector.RoboCutoutFeature3D
        Public Property FeatureKey As String
        Public Property IsInternalContour As Boolean
        Public Property LinePolicy As String = POLICY_ONE_SIDE
        Public Property ProtectionDiameterModel As Double
        Public Property ShortWindowLengthModel As Double
        Public Property HasOverridePointOnSheet As Boolean
        Public Property OverridePointOnSheetX As Double
        Public Property OverridePointOnSheetY As Double
    End Class

    ''' <summary>Klucze wykrytych wycięć, które mają jakikolwiek obraz w tym widoku.</summary>
    Private Function PobierzCutoutyWidoczneWWidoku(view As DrawingView) As HashSet(Of String)
        Return LorbetorCutoutViewCoverageHelper.PobierzKluczeCutoutowWidoczneWWidoku(view, DetectedCutouts, 7.0, True)
    End Function

    Private Function GetSectionCutoutMeta(intent As GeometryIntent) As SectionCutoutMeta
        Dim meta As SectionCutoutMeta = Nothing
        Dim key As String = BuildSectionIntentKey(intent)
        If key = "" OrElse SectionCutoutMetaByIntentKey Is Nothing Then Return Nothing
        SectionCutoutMetaByIntentKey.TryGetValue(key, meta)
        Return meta
    End Function

    Private Function IsShortWindowMeta(meta As SectionCutoutMeta) As Boolean
        Return meta IsNot Nothing AndAlso meta.ShortWindowLengthModel > 0.0 AndAlso
               String.Equals(meta.LinePolicy, SectionCutoutMeta.POLICY_SHORT_WINDOW, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function RequiresFullDiameterPass(meta As SectionCutoutMeta) As Boolean
        Return meta IsNot Nothing AndAlso String.Equals(meta.LinePolicy, SectionCutoutMeta.POLICY_FULL_DIAMETER, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function HasShortWindowIntent(sourceIntents As List(Of GeometryIntent)) As Boolean
        If sourceIntents Is Nothing Then Return False
        Return sourceIntents.Any(Function(i) IsShortWindowMeta(GetSectionCutoutMeta(i)))
    End Function

    ''' <summary>Half the short window on the sheet. Example: 2 cm at scale 0.5 gives 0.5.</summary>
    Private Function GetShortWindowRadiusOnSheet(meta As SectionCutoutMeta, scale As Double) As Double
        If meta Is Nothing Then Return 0.0
        Return meta.ShortWindowLengthModel * scale / 2.0
    End Function

    Private Function GetProtectedRadiusFromCutoutMeta(meta As SectionCutoutMeta, scale As Double) As Double
        If meta Is Nothing OrElse meta.ProtectionDiameterModel <= 0.0 Then Return 0.0
        Return meta.ProtectionDiameterModel * scale / 2.0
    End Function

    ''' <summary>
    ''' Half the protected feature diameter registered for the intent's point, on the sheet.
    ''' </summary>
    Private Function GetProtectedRadiusFromFeatureDiameter(intent As GeometryIntent, scale As Double) As Double
        Dim d As Double = 0.0
        Dim key As String = BuildSectionIntentKey(intent)
        If key = "" OrElse SectionProtectionDiameterByIntentKey Is Nothing OrElse Not SectionProtectionDiameterByIntentKey.TryGetValue(key, d) Then Return 0.0
        Return Math.Max(0.0, d) * scale / 2.0
    End Function

    ''' <summary>Half the range box height. Returns 0 when there is no geometry or evaluation fails.</summary>
    Private Function GetIntentRangeRadiusY(intent As GeometryIntent) As Double
        If intent Is Nothing OrElse intent.Geometry Is Nothing Then Return 0.0

        Try
            Dim rangeBox = intent.Geometry.Evaluator2D.RangeBox
            Return Math.Abs(rangeBox.MaxPoint.Y - rangeBox.MinPoint.Y) / 2.0
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Linia krótkiego okna: tylko przez okna wycięć (z marginesem marginSectionLine na końcach),
    ''' nie przez cały widok. Punkty jak w zwykłej ścieżce, prostopadłe odcinki.
    ''' </summary>
    Private Function BuildShortWindowSectionPolylineX(sourceIntents As List(Of GeometryIntent), baseView As DrawingView, tg As TransientGeometry,
                                                      tolerance As Double, marginSectionLine As Double) As List(Of Point2d)
        Dim pts = BuildProtectedSectionPointsX(sourceIntents, baseView, tg).OrderBy(Function(p) p.X).ThenBy(Function(p) p.Y).ToList()
        If pts.Count = 0 Then Return pts
        GeometriaHelper.RemoveDuplicatesFromPointsList(pts, tolerance)
        pts.Insert(0, tg.CreatePoint2d(pts(0).X - marginSectionLine, pts(0).Y))
        pts.Add(tg.CreatePoint2d(pts(pts.Count - 1).X + marginSectionLine, pts(pts.Count - 1).Y))
        Return EnsureOrthogonalSectionPolyline(SectionBuildAxis.X, pts, tg, tolerance)
    End Function

    Private Function BuildShortWindowSectionPolylineY(sourceIntents As List(Of GeometryIntent), baseView As DrawingView, tg As TransientGeometry,
                                                      tolerance As Double, marginSectionLine As Double) As List(Of Point2d)
        Dim pts = BuildProtectedSectionPointsY(sourceIntents, baseView, tg).OrderBy(Function(p) p.Y).ThenBy(Function(p) p.X).ToList()
        If pts.Count = 0 Then Return pts
        GeometriaHelper.RemoveDuplicatesFromPointsList(pts, tolerance)
        pts.Insert(0, tg.CreatePoint2d(pts(0).X, pts(0).Y - marginSectionLine))
        pts.Add(tg.CreatePoint2d(pts(pts.Count - 1).X, pts(pts.Count - 1).Y + marginSectionLine))
        Return EnsureOrthogonalSectionPolyline(SectionBuildAxis.Y, pts, tg, tolerance)
    End Function

    ''' <summary>Etykieta przekroju ("A-A", bez skali) wyśrodkowana nad widokiem, marginLabel nad górną krawędzią.</summary>
    Private Sub UstawEtykietePrzekroju(sectionView As DrawingView, tg As TransientGeometry, marginLabel As Double)
        If sectionView Is Nothing OrElse tg Is Nothing Then Return
        Try
            sectionView.ShowLabel = True
            PrzesunLabelNadWidokiem(sectionView, tg, sectionView.Center.X, marginLabel, 1.0, True)
        Catch ex As Exception
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("SECTION LABEL FAIL | " & sectionView.Name & " | " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gdy przekrój A nie pokazuje pełnej głębokości (gabarytu Z), jeden widok boczny musi zostać:
    ''' jeśli wszystkie istniejące są oznaczone do usunięcia, pierwszy w kolejności prawy, lewy,
    ''' dół, góra zostaje.
    ''' </summary>
    Private Sub ZastosujBezpiecznikWidokuBocznegoDlaGabarytuZ(wszystkieWidoki As List(Of String))
        If Not _wymaganyWidokBocznyDlaGabarytuZ OrElse wszystkieWidoki Is Nothing Then Return

        Dim boczne = {"WIDOK PRAWY", "WIDOK LEWY", "WIDOK DÓŁ", "WIDOK GÓRA"}.
            Where(Function(n) wszystkieWidoki.Contains(n)).ToList()
        If boczne.Count = 0 OrElse boczne.Any(Function(n) Not DoUsuniecia.Contains(n)) Then Return

        DoUsuniecia.Remove(boczne(0))
        If RoboLog.ENABLE_VIEW_DELETE_LOG Then
            LogViewDelete("Z SIDE GUARD KEEP | view=" & boczne(0) & " | sectionAHeight=" & Math.Round(_gabarytZNaPrzekrojuA, 4).ToString() & " | sideZ=" & Math.Round(_glebokoscWidokuGlownego, 4).ToString())
        End If
    End Sub

    ''' <summary>Ścieżka linii półprzekroju C wałka (punkty arkusza), pusta gdy C nie powstał.</summary>
    Public ReadOnly Property PolprzekrojWalkaCPath As List(Of Point2d)
        Get
            Return _polprzekrojWalkaCPath
        End Get
    End Property

    ''' <summary>
    ''' Osiowe otwory wałka pokazuje półprzekrój C zamiast widoku lewego: linia z widoku kołowego
    ''' schodzi z góry do osi i wychodzi w prawo (połowa przekrojona, połowa w widoku). C staje w
    ''' miejscu widoku lewego, który jest usuwany. False, gdy nie udało się go utworzyć.
    ''' </summary>
    Public Function TryZastapWidokLewyPolprzekrojemC(shaftView As DrawingView, centralIntent As GeometryIntent) As Boolean
        _polprzekrojWalkaCPath.Clear()
        _polprzekrojWalkaCActive = False
        _polprzekrojWalkaCBaseView = Nothing
        If shaftView Is Nothing OrElse centralIntent Is Nothing OrElse centralIntent.PointOnSheet Is Nothing Then Return False

        Dim tg As TransientGeometry = _inventor.TransientGeometry
        Dim c As Point2d = centralIntent.PointOnSheet
        Dim pionowy As Double = shaftView.Height / 2.0 + 0.9
        Dim poziomy As Double = shaftView.Width / 2.0 + 0.9
        Dim points As New List(Of Point2d) From {tg.CreatePoint2d(c.X, c.Y + pionowy), tg.CreatePoint2d(c.X, c.Y), tg.CreatePoint2d(c.X + poziomy, c.Y)}

        Dim sketch As DrawingSketch = CreateDimensionedHalfSectionSketchC(shaftView, points, pionowy, poziomy)
        If sketch Is Nothing Then Return False

        Dim leftView As DrawingView = ZnajdzWidokPoNazwie(_oSheet, "WIDOK LEWY")
        Dim position As Point2d = If(leftView IsNot Nothing, leftView.Position, tg.CreatePoint2d(shaftView.Position.X + shaftView.Width + 2.0, shaftView.Position.Y))

        Try
            Dim sectionView As SectionDrawingView = _oSheet.DrawingViews.AddSectionView(shaftView, sketch, position, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle, shaftView.ScaleString, True, , True, True)
            sectionView.Name = "C"
            CzekajNaAktualizacjeWidoku(sectionView, "półprzekrój C", 120)
            SectionSketches.Add(sketch)
            ListaPrzekrojow.Add(sectionView)
            sectionView.SetAutomatedCenterlineSettings()
            UstawEtykietePrzekroju(sectionView, tg, 2.7)

            If leftView IsNot Nothing Then
                leftView.Delete()
                If ListaWidokow IsNot Nothing Then ListaWidokow.RemoveAll(Function(n) String.Equals(n, "WIDOK LEWY", StringComparison.OrdinalIgnoreCase))
            End If
            If ListaWidokow IsNot Nothing AndAlso Not ListaWidokow.Contains("C") Then ListaWidokow.Add("C")

            _polprzekrojWalkaCPath.AddRange(points)
            _polprzekrojWalkaCActive = True
            _polprzekrojWalkaCBaseView = shaftView
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("HALF SECTION C OK | parent=" & shaftView.Name & " | replacedLeft=" & (leftView IsNot Nothing).ToString())
            Return True
        Catch ex As Exception
            Try : sketch.Delete() : Catch : End Try
            If RoboLog.ENABLE_VIEW_DELETE_LOG Then LogViewDelete("HALF SECTION C FAIL | " & ex.Message)
            Return False
        End Try
    End Function

End Class
