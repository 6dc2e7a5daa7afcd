Imports Inventor

''' <summary>
''' Audyt rzutów pomocniczych: płaska ściana z otworami (okręgi w pętlach wewnętrznych) albo z
''' wycięciami, której normalna nie jest równoległa do kierunku żadnego widoku rysunku, wymaga
''' rzutu pomocniczego. Rzut robi się z widoku, który widzi tę ścianę "na krawędź" (normalna
''' prawie w płaszczyźnie widoku). Ściany o tej samej normalnej dają jeden plan.
''' </summary>
Friend Module RoboAuxiliaryViewAuditHelper

    ''' <summary>
    ''' Name of the audit log file, passed with LOG_FOLDER to RoboLog on every Log call.
    ''' </summary>
    Private Const LOG_FILE As String = "ROBO_AUX_VIEW_AUDIT_log.txt"
    Private Const LOG_FOLDER As String = "ROBODRAW"

    ''' <summary>
    ''' One plan per distinct face normal: the chosen face, its hole count, which views already show
    ''' it flat and which view could host a new auxiliary view.
    ''' </summary>
    Friend Class AuxViewPlan
        Public Property SourceFace As Face
        ''' <summary>Najdłuższa prosta krawędź pętli zewnętrznej ściany.</summary>
        Public Property SourceEdge As Edge
        ''' <summary>
        ''' Both normals are set to the same face normal when the plan is built.
        ''' </summary>
        Public Property RequiredNormal As UnitVector
        Public Property OuterNormal As UnitVector
        Public Property FaceCenter As Point
        Public Property HoleCount As Integer
        ''' <summary>
        ''' True when at least one view direction lies within the angle tolerance of the normal,
        ''' looking from either side.
        ''' </summary>
        Public Property IsAlreadyCovered As Boolean
        Public Property CoveringViewNames As New List(Of String)
        Public Property ParentViewName As String
        ''' <summary>
        ''' Set only when a parent exists, and true only if the face has a straight outer edge to
        ''' project along.
        ''' </summary>
        Public Property ParentViewCanCreateAux As Boolean
    End Class

    ''' <summary>
    ''' Plany rzutów dla ścian z co najmniej minHoleCount otworami/wycięciami. Widoki z ignoredViewNames
    ''' nie pokrywają ścian i nie są rodzicami. Rodzic widzi normalną ściany w swojej płaszczyźnie z
    ''' tolerancją parentPlaneToleranceDeg; widok głównyName ma pierwszeństwo. Bez includeCovered
    ''' zwracane są tylko ściany bez widoku.
    ''' </summary>
    Friend Function PobierzPlanRzutowPomocniczych(app As Inventor.Application, drawDoc As DrawingDocument, partDoc As PartDocument,
                                                  ignoredViewNames As ICollection(Of String), mainViewName As String,
                                                  angleToleranceDeg As Double, parentPlaneToleranceDeg As Double, minHoleCount As Integer,
                                                  includeCovered As Boolean,
                                                  Optional cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing) As List(Of AuxViewPlan)
        Dim result As New List(Of AuxViewPlan)
        ' Missing documents give an empty list rather than Nothing, so callers can iterate without
        ' checks.
        If drawDoc Is Nothing OrElse partDoc Is Nothing Then Return result

        ' Only the largest solid body is audited; faces of other bodies never produce plans.
        Dim body As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(CType(partDoc.ComponentDefinition, ComponentDefinition))
        If body Is Nothing Then Return result

        Dim views As New List(Of KeyValuePair(Of DrawingView, Double()))
        For Each oSheet As Sheet In drawDoc.Sheets
            For Each v As DrawingView In oSheet.DrawingViews
                If ignoredViewNames IsNot Nothing AndAlso ignoredViewNames.Contains(v.Name) Then Continue For
                Dim d = KierunekWidoku(v)
                ' Views whose camera cannot be read are left out, so they neither cover faces nor
                ' act as parents.
                If d IsNot Nothing Then views.Add(New KeyValuePair(Of DrawingView, Double())(v, d))
            Next
        Next

        ' Cosine threshold for "looking straight at the face": at 5 degrees it is about 0.9962, so
        ' |n·d| must reach that value.
        Dim cosCover As Double = Math.Cos(angleToleranceDeg * Math.PI / 180.0)
        ' Sine threshold for "seeing the face edge-on": at 12 degrees it is about 0.208, so |n·d|
        ' ≤ 0.208 means the normal lies within 12 degrees of the view plane.
        Dim sinParent As Double = Math.Sin(parentPlaneToleranceDeg * Math.PI / 180.0)

        For Each oFace As Face In body.Faces
            If oFace.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For
            Dim holes As Integer = LiczOtwory(oFace, cutouts)
            ' A minHoleCount of 0 or less still requires at least one hole.
            If holes < Math.Max(1, minHoleCount) Then Continue For

            Dim normal As UnitVector = oFace.Geometry.Normal
            Dim n = {normal.X, normal.Y, normal.Z}

            ' Faces with one normal (either sense) share one plan: the one with more holes stays.
            Dim same = result.FirstOrDefault(Function(p) Math.Abs(Iloczyn(n, {p.RequiredNormal.X, p.RequiredNormal.Y, p.RequiredNormal.Z})) >= cosCover)
            ' On a tie the earlier face keeps the plan; a face with strictly more holes replaces
            ' it and is appended at the end of the list.
            If same IsNot Nothing Then
                If same.HoleCount >= holes Then Continue For
                result.Remove(same)
            End If

            Dim plan As New AuxViewPlan With {
                .SourceFace = oFace, .SourceEdge = NajdluzszaProstaKrawedz(oFace), .RequiredNormal = normal,
                .OuterNormal = normal, .FaceCenter = oFace.PointOnFace, .HoleCount = holes}

            For Each kv In views
                ' The absolute value lets views from either side of the face count as covering.
                Dim dot As Double = Math.Abs(Iloczyn(n, kv.Value))
                If dot >= cosCover Then plan.CoveringViewNames.Add(kv.Key.Name)
            Next
            plan.IsAlreadyCovered = plan.CoveringViewNames.Count > 0

            Dim parents = views.Where(Function(kv) Math.Abs(Iloczyn(n, kv.Value)) <= sinParent).Select(Function(kv) kv.Key).ToList()
            ' Prefers the main view by case-insensitive name, otherwise the first edge-on view in
            ' sheet and view order.
            Dim parent As DrawingView = If(parents.FirstOrDefault(Function(v) String.Equals(v.Name, mainViewName, StringComparison.OrdinalIgnoreCase)), parents.FirstOrDefault())
            If parent IsNot Nothing Then
                plan.ParentViewName = parent.Name
                plan.ParentViewCanCreateAux = plan.SourceEdge IsNot Nothing
            End If

            result.Add(plan)
        Next

        ' Deduplication above ran over all faces, so the filter only drops whole plans after the
        ' best face per normal has been chosen.
        If Not includeCovered Then result = result.Where(Function(p) Not p.IsAlreadyCovered).ToList()
        For Each p In result
            Log("PLAN | holes=" & p.HoleCount & " | normal=(" & F(p.RequiredNormal.X) & "," & F(p.RequiredNormal.Y) & "," & F(p.RequiredNormal.Z) & ") | covered=" & String.Join(",", p.CoveringViewNames) & " | parent=" & If(p.ParentViewName, "-") & " | canCreate=" & p.ParentViewCanCreateAux.ToString())
        Next
        Return result
    End Function

    ''' <summary>
    ''' Z widoków przeznaczonych do usunięcia zdejmuje te, bez których ściana z otworami nie miałaby
    ''' już żadnego widoku (pierwszy z pokrywających zostaje). Zwraca liczbę ochronionych widoków.
    ''' </summary>
    Friend Function ChronWidokiWymaganePrzezAudyt(app As Inventor.Application, drawDoc As DrawingDocument, partDoc As PartDocument,
                                                  doUsuniecia As HashSet(Of String), angleToleranceDeg As Double, minHoleCount As Integer,
                                                  mainViewName As String, parentPlaneToleranceDeg As Double,
                                                  Optional cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing) As Integer
        ' A null or empty removal set returns 0 without running the audit.
        If doUsuniecia Is Nothing OrElse doUsuniecia.Count = 0 Then Return 0

        Dim protectedCount As Integer = 0
        ' No views are ignored here and covered plans are kept, because only covered faces can
        ' lose their views to removal.
        Dim plans = PobierzPlanRzutowPomocniczych(app, drawDoc, partDoc, Nothing, mainViewName, angleToleranceDeg, parentPlaneToleranceDeg, minHoleCount, True, cutouts)
        For Each plan In plans
            If Not plan.IsAlreadyCovered Then Continue For
            ' Skipped when at least one covering view survives the removal.
            If plan.CoveringViewNames.Any(Function(name) Not doUsuniecia.Contains(name)) Then Continue For

            ' The first covering view follows sheet and view order; with covering views A and B
            ' both marked, A is kept and B is still removed.
            Dim keep As String = plan.CoveringViewNames(0)
            doUsuniecia.Remove(keep)
            protectedCount += 1
            Log("PROTECT | view=" & keep & " | holes=" & plan.HoleCount)
        Next
        Return protectedCount
    End Function

    ''' <summary>Tylko odczyt: loguje ściany z otworami bez widoku i zwraca ich liczbę.</summary>
    Friend Function LogujBrakujaceRzutyScianZOtworami(app As Inventor.Application, drawDoc As DrawingDocument, partDoc As PartDocument,
                                                      angleToleranceDeg As Double, minHoleCount As Integer, includeCovered As Boolean,
                                                      Optional cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing) As Integer
        ' The main view name and the 12-degree parent tolerance affect only parent choice, not the
        ' count returned.
        Dim plans = PobierzPlanRzutowPomocniczych(app, drawDoc, partDoc, Nothing, "WIDOK1", angleToleranceDeg, 12.0, minHoleCount, includeCovered, cutouts)
        ' With includeCovered False every returned plan is uncovered, so this equals plans.Count.
        Dim missing As Integer = plans.Where(Function(p) Not p.IsAlreadyCovered).Count()
        Log("AUDIT | doc=" & partDoc.DisplayName & " | facesWithHoles=" & plans.Count & " | missingViews=" & missing)
        Return missing
    End Function

    ''' <summary>Otwory ściany: pętle wewnętrzne z jednego okręgu, plus wycięcia otwierające się na niej.</summary>
    Private Function LiczOtwory(face As Face, cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D)) As Integer
        Dim count As Integer = 0
        For Each oLoop As EdgeLoop In face.EdgeLoops
            ' Outer loops are the face boundary; only inner loops can be holes.
            If oLoop.IsOuterEdgeLoop Then Continue For
            Dim edges As New List(Of Edge)
            For Each e As Edge In oLoop.Edges
                edges.Add(e)
            Next
            ' A loop of one full circle or two arcs counts as one hole; a slot loop containing
            ' straight edges does not.
            If edges.Count >= 1 AndAlso edges.All(Function(e) e.GeometryType = CurveTypeEnum.kCircleCurve OrElse e.GeometryType = CurveTypeEnum.kCircularArcCurve) AndAlso edges.Count <= 2 Then count += 1
        Next
        If cutouts IsNot Nothing Then
            ' Cutouts are counted through the coverage helper, adding one per key it returns for
            ' this face.
            count += LorbetorCutoutViewCoverageHelper.PobierzKluczeCutoutowDlaSciany(face, cutouts).Count
        End If
        Return count
    End Function

    ''' <summary>
    ''' Longest straight edge on the outer loop, or Nothing when the boundary has no line segments.
    ''' </summary>
    Private Function NajdluzszaProstaKrawedz(face As Face) As Edge
        Dim best As Edge = Nothing
        ' Starting below zero lets any readable straight edge be chosen, even one of zero length.
        Dim bestLen As Double = -1
        For Each oLoop As EdgeLoop In face.EdgeLoops
            If Not oLoop.IsOuterEdgeLoop Then Continue For
            For Each e As Edge In oLoop.Edges
                If e.GeometryType <> CurveTypeEnum.kLineSegmentCurve Then Continue For
                Try
                    ' For a line segment the distance between its vertices is its length; edges
                    ' whose vertices cannot be read are skipped by the Catch.
                    Dim len As Double = e.StartVertex.Point.DistanceTo(e.StopVertex.Point)
                    If len > bestLen Then bestLen = len : best = e
                Catch
                End Try
            Next
        Next
        Return best
    End Function

    ''' <summary>Kierunek patrzenia widoku (oko → cel) jako wektor jednostkowy; Nothing gdy nie do odczytu.</summary>
    Private Function KierunekWidoku(view As DrawingView) As Double()
        Try
            Dim cam As Camera = view.Camera
            ' Direction from eye to target, normalized below so dot products with face normals are
            ' cosines.
            Dim d = {cam.Target.X - cam.Eye.X, cam.Target.Y - cam.Eye.Y, cam.Target.Z - cam.Eye.Z}
            Dim len As Double = Math.Sqrt(Iloczyn(d, d))
            ' A camera whose eye coincides with its target has no direction and is dropped by the
            ' caller.
            If len <= 0.000001 Then Return Nothing
            Return {d(0) / len, d(1) / len, d(2) / len}
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dot product of three-element vectors, used both for normal comparisons and for squared
    ''' length.
    ''' </summary>
    Private Function Iloczyn(a As Double(), b As Double()) As Double
        Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
    End Function

    Private Function F(v As Double) As String
        ' Invariant culture keeps a dot as decimal separator; -0.70710 prints as "-0.707" and 1 as
        ' "1".
        Return v.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub Log(text As String)
        ' Writes only when the audit log flag in RoboLog is enabled.
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_AUX_VIEW_AUDIT_LOG, LOG_FILE, text, LOG_FOLDER)
    End Sub

End Module
