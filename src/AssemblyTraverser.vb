' Collects hole descriptions from every visible, unsuppressed leaf part occurrence of an assembly.
' ScanPart runs once per part definition, keyed by full document name and cached. It keeps concave
' cylindrical faces that pass size and evidence filters, and tags them with thread and hole-type
' data from hole features, thread features, face thread infos or a minor-diameter match. For each
' occurrence, ToAssemblySpace moves these part-space cylinders into assembly space through the
' occurrence matrix or a geometry proxy. GroupIntoHoles then uses union-find to merge coaxial,
' touching faces into one HoleInfo per group. Inventor lengths are in centimetres and are scaled
' by 10 into the millimetre CylGeom values.
Imports Inventor

''' <summary>
''' Zbiera otwory ze wszystkich widocznych części złożenia.
'''
''' Geometrię ścian i informacje z cech liczymy RAZ na definicję części
''' (<c>PartDef.Document.FullDocumentName</c>, cache). Następnie każde wystąpienie
''' przenosimy do przestrzeni złożenia (macierz wystąpienia albo <c>CreateGeometryProxy</c>)
''' i grupujemy ściany współosiowe (np. otwór + pogłębienie) w jeden otwór.
''' </summary>
Public NotInheritable Class AssemblyTraverser

    ' ── Progi (mm; geometria Inventora w cm → ×10) ──
    Private Const SameAxisSinTol As Double = 0.002
    ''' <summary>
    ''' Together with SameAxisSinTol (a unitless bound on the sine of the angle between axes), this
    ''' is the largest distance from one face's axis midpoint to the other face's axis line at which
    ''' two faces still count as coaxial. It is also the threshold for the proxy/matrix diagnostic.
    ''' </summary>
    Private Const SameAxisLateralTolMm As Double = 0.01
    ''' <summary>
    ''' Largest gap along the axis between two coaxial face extents that SameHole still joins.
    ''' IsTubeBore also uses it as its looser lateral tolerance.
    ''' </summary>
    Private Const ContiguityTolMm As Double = 0.05
    ''' <summary>
    ''' Compared against 2 × RadiusMm after all thread detection for the face has run.
    ''' </summary>
    Private Const MinHoleDiameterMm As Double = 1.0
    ''' <summary>
    ''' Stays in centimetres because it is compared directly with Cylinder.Radius. 0.00001 cm is
    ''' 0.0001 mm.
    ''' </summary>
    Private Const RadiusEqTolCm As Double = 0.00001
    ''' <summary>
    ''' These bounds feed only the geometric counterbore guess in ResolveGroupType. A ratio of radii
    ''' equals the ratio of diameters, so a 6.6 mm bore with an 11 mm recess gives about 1.67, which
    ''' is inside the range.
    ''' </summary>
    Private Const CounterboreRatioMin As Double = 1.3
    Private Const CounterboreRatioMax As Double = 2.1
    Private Const CounterboreMaxBoreMm As Double = 40.0

    ''' <summary>Ściana cylindryczna opisana osią (mm) i zakresem wzdłuż osi.</summary>
    Private NotInheritable Class CylGeom
        ''' <summary>
        ''' In PartGeom this is in part space. The CylGeom objects returned by FromMatrix or
        ''' FromProxy hold assembly-space values.
        ''' </summary>
        Public P As Vector3         ' punkt osi (mm)
        ''' <summary>
        ''' Always normalized by MakeGeom or FromMatrix, so dot products with it are true lengths in
        ''' mm.
        ''' </summary>
        Public D As Vector3         ' kierunek
        Public RadiusMm As Double
        ''' <summary>
        ''' Signed distances along D measured from P, so they only make sense together with this P
        ''' and D.
        ''' </summary>
        Public TMin As Double       ' parametr wzdłuż osi (mm)
        Public TMax As Double
        ''' <summary>
        ''' Points back to the face's metadata. ScanPart sets it after MakeGeom. Convex faces keep
        ''' Nothing, which is harmless because they are only read by IsTubeBore.
        ''' </summary>
        Public Src As NativeHoleFace
        Public ReadOnly Property Mid() As Vector3
            Get
                ' With P=(0,0,0), D=(0,0,1), TMin=2 and TMax=10, Mid is (0,0,6). The lateral
                ' coaxiality checks measure from this point.
                Return P + D * (0.5 * (TMin + TMax))
            End Get
        End Property
        Public ReadOnly Property Length() As Double
            Get
                ' IsTubeBore uses this for its 50% coverage rule.
                Return TMax - TMin
            End Get
        End Property
    End Class

    ''' <summary>Ściana cylindryczna w lokalnej przestrzeni części + metadane (cecha, gwint).
    ''' PartGeom trzymamy obok <see cref="Face"/> dla mapowania na dowolne wystąpienie.</summary>
    Private NotInheritable Class NativeHoleFace
        ''' <summary>
        ''' Part-space face. It is the input to CreateGeometryProxy, and it is what HoleInfo.Faces
        ''' receives.
        ''' </summary>
        Public Face As Face
        ''' <summary>
        ''' Raw Inventor radius in cm. ApplyFeature compares it with parent-feature faces.
        ''' </summary>
        Public RadiusCm As Double
        ''' <summary>
        ''' The first source to set Tapped keeps its Thread and ThreadSource, because later sources
        ''' only fill empty strings.
        ''' </summary>
        Public Tapped As Boolean
        Public Thread As String = String.Empty
        Public ThreadSource As String = String.Empty
        ''' <summary>
        ''' Set only from a HoleFeature through MapHoleType. It stays Unknown for faces that came
        ''' from any other feature.
        ''' </summary>
        Public GeoType As HoleGeometryType = HoleGeometryType.Unknown
        Public FeatureName As String = String.Empty
        ''' <summary>
        ''' Set whenever ApplyFeature reaches a matching HoleFeature. It keeps a face whose
        ''' concavity is unknown, and it exempts the face from the full-circle evidence check and
        ''' the tube-bore filter.
        ''' </summary>
        Public FromHoleFeature As Boolean
        Public PartGeom As CylGeom
    End Class

    Private ReadOnly _app As Inventor.Application
    ''' <summary>
    ''' Used only by FromMatrix to build points and vectors it can transform.
    ''' </summary>
    Private ReadOnly _tg As TransientGeometry
    ' Cache wyników skanowania per definicja części.
    Private ReadOnly _partCache As New Dictionary(Of String, List(Of NativeHoleFace))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Collect and the helpers it calls only append to this list. Nothing in this class clears it,
    ''' so entries build up over repeated Collect calls.
    ''' </summary>
    Public ReadOnly Property Warnings As New List(Of String)

    Public Sub New(app As Inventor.Application)
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        _app = app
        ' The TransientGeometry object is captured once, here.
        _tg = app.TransientGeometry
    End Sub

    ''' <summary>Ile DEFINICJI części przeskanowano (po cache) — do logów/diagnostyki.</summary>
    Public ReadOnly Property PartDefinitionsScanned() As Integer
        Get
            ' Definitions without a readable document name are never cached, so they are rescanned
            ' for each occurrence and not counted here.
            Return _partCache.Count
        End Get
    End Property

    ''' <summary>Zbiera otwory ze wszystkich widocznych części złożenia.</summary>
    Public Function Collect(asmDoc As AssemblyDocument) As List(Of HoleInfo)
        If asmDoc Is Nothing Then Throw New ArgumentNullException(NameOf(asmDoc))

        Dim result As New List(Of HoleInfo)()
        ' AllLeafOccurrences reaches parts inside nested subassemblies, so each leaf is processed
        ' with its own path and transform.
        Dim leaves = asmDoc.ComponentDefinition.Occurrences.AllLeafOccurrences

        For Each occ As ComponentOccurrence In leaves
            ' Stays "?" until the path is resolved, so warnings raised earlier carry '?' as the
            ' component label.
            Dim occLabel = "?"
            Try
                If Not occ.Visible OrElse occ.Suppressed Then Continue For

                Dim partDef = TryCast(occ.Definition, PartComponentDefinition)
                ' Leaves whose definition is not a part definition are skipped.
                If partDef Is Nothing Then Continue For

                ' 1) Geometria + cechy — RAZ na definicję części (cache), potem przeniesienie.
                Dim nativeHoles = GetPartHoles(partDef)
                ' Returning early here avoids computing the path and transform for parts that have
                ' no holes.
                If nativeHoles.Count = 0 Then Continue For

                occLabel = OccurrenceUtil.Path(occ)
                Dim geoms = ToAssemblySpace(occ, occLabel, nativeHoles)

                ' 2) Grupy otworów (oś współosiowa + nakładające się) → jedno HoleInfo.
                Dim isLibrary = FastenerFilter.IsFastener(occ)
                ' A failure reading IsContentMember leaves isLibrary as FastenerFilter decided.
                Try
                    isLibrary = isLibrary OrElse partDef.IsContentMember
                Catch
                End Try
                Dim topKey = OccurrenceUtil.TopLevelName(occ)

                ' Grouping runs per occurrence, so faces from different occurrences are never
                ' merged into one hole.
                For Each group As HoleInfo In GroupIntoHoles(geoms)
                    group.Occurrence = occ
                    ' The key and the path both receive the same occurrence label.
                    group.OccurrenceKey = occLabel
                    group.OccurrencePath = occLabel
                    group.TopLevelKey = topKey
                    group.IsLibraryPart = isLibrary
                    result.Add(group)
                Next

            Catch ex As Exception
                ' A failure here is logged and the loop moves on to the next leaf. HoleInfo groups
                ' already added to result for this occurrence are kept.
                Warnings.Add($"Komponent '{occLabel}' pominięty: {ex.Message}")
            End Try
        Next

        Return result
    End Function

    ' ══════════════════════════════════════════════════════════════════════
    '  Per-definicja (z cache): ściany części + cechy + gwinty — RAZ.
    ' ══════════════════════════════════════════════════════════════════════

    Private Function GetPartHoles(partDef As PartComponentDefinition) As List(Of NativeHoleFace)
        ' On a cache hit, every occurrence of the definition gets the same list instance.
        ' ToAssemblySpace only reads from it.
        Dim defKey = DefinitionKey(partDef)
        Dim cached As List(Of NativeHoleFace) = Nothing
        If defKey IsNot Nothing AndAlso _partCache.TryGetValue(defKey, cached) Then Return cached

        ' The "?" appears only in warning text when no key exists.
        Dim built = ScanPart(partDef, If(defKey, "?"))
        ' Without a key the scan result is not stored, so the next occurrence scans the part
        ' again.
        If defKey IsNot Nothing Then _partCache(defKey) = built
        Return built
    End Function

    Private Shared Function DefinitionKey(partDef As PartComponentDefinition) As String
        ' The cache is case-insensitive, so paths that differ only in letter case share one entry.
        ' A non-string value yields Nothing.
        Dim doc = Com.LateGet(partDef, "Document")
        Return TryCast(Com.LateGet(doc, "FullDocumentName"), String)
    End Function

    ''' <summary>
    ''' The steps run in order. The threaded-face map is built first, then every cylindrical face of
    ''' every body is classified, and finally the tube-bore filter runs against the convex faces
    ''' gathered from all bodies.
    ''' </summary>
    Private Function ScanPart(partDef As PartComponentDefinition, defKey As String) As List(Of NativeHoleFace)
        Dim partHoles As New List(Of NativeHoleFace)()

        ' 1) Mapa ścian objętych cechami gwintu.
        Dim threadedFaces = CollectThreadedFaces(partDef)

        ' 2) Ściany wklęsłe (kandydaci na otwory) + ściany wypukłe (do filtra przegrody).
        Dim convex As New List(Of CylGeom)()
        ' Holds the candidates until the convex list is complete, because the tube-bore filter
        ' needs every convex face first.
        Dim holes As New List(Of NativeHoleFace)()
        For Each sb As SurfaceBody In partDef.SurfaceBodies
            For Each face As Face In sb.Faces
                Try
                    If face.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For
                    Dim cyl = TryCast(face.Geometry, Cylinder)
                    If cyl Is Nothing Then Continue For

                    ' Src is passed as Nothing here. For hole candidates it is linked a few lines
                    ' below.
                    Dim gn = MakeGeom(face, Nothing)
                    If gn Is Nothing Then Continue For

                    ' Nothing means undetermined. Such faces keep going so that thread data can
                    ' still be collected and a hole feature can keep them.
                    Dim concave = IsConcave(face, cyl)
                    If concave.HasValue AndAlso Not concave.Value Then
                        ' WYPUKŁA: zapamiętaj do filtra przegrody; otworów nie buduj.
                        convex.Add(gn)
                        Continue For
                    End If

                    Dim nh As New NativeHoleFace() With {.Face = face, .RadiusCm = cyl.Radius, .PartGeom = gn}
                    gn.Src = nh
                    ' Feature metadata is read first, so a hole feature's tap data takes
                    ' precedence over the thread-feature map and the face thread infos.
                    ResolveFeatureMeta(face, cyl.Radius, nh)

                    ' a) Precyzyjne źródło: CECHA GWINTU na tej ścianie.
                    Dim tf As String = Nothing
                    ' SafeKey returns Integer.MinValue on failure. That key never matches, because
                    ' CollectThreadedFaces does not store it.
                    If threadedFaces.TryGetValue(SafeKey(face), tf) Then
                        nh.Tapped = True
                        If String.IsNullOrEmpty(nh.Thread) Then nh.Thread = tf
                        If String.IsNullOrEmpty(nh.ThreadSource) Then nh.ThreadSource = "cecha Gwint"
                    End If

                    ' b) Gwint zadany bezpośrednio na ścianie (ThreadInfos).
                    If Not nh.Tapped OrElse String.IsNullOrEmpty(nh.Thread) Then
                        ' Also runs when a face is tapped but still has no designation, so a face
                        ' thread info can fill in the missing text.
                        ReadFaceThreadInfos(face, nh)
                    End If

                    ' c) Ostatnie źródło (niska pewność): średnica odpowiada średnicy rdzenia
                    '    gwintu; nie dotyczy pogłębień pod łeb.
                    Dim matched As String = Nothing
                    ' Diameter is passed in mm. This source also applies to faces later dropped
                    ' for size or unknown concavity.
                    If Not nh.Tapped AndAlso Not IsHeadRecess(nh.GeoType) AndAlso
                       ThreadTable.TryMatchMinorDiameter(gn.RadiusMm * 2.0, matched) Then
                        nh.Tapped = True
                        nh.Thread = matched
                        nh.ThreadSource = "wg średnicy"
                    End If

                    ' Ściana o nieokreślonej wklęsłości zostaje tylko z cechą otworu.
                    If concave Is Nothing AndAlso Not nh.FromHoleFeature Then Continue For

                    ' FILTRY: otwory < 1 mm do raportu nie wchodzą — ale informację o
                    ' gwincie z nich już zebraliśmy powyżej (Tapped).
                    If gn.RadiusMm * 2.0 < MinHoleDiameterMm Then Continue For
                    ' DOWÓD OTWORU: jawna cecha Otwór, stwierdzony gwint albo pełny okrąg krawędzi.
                    If Not nh.FromHoleFeature AndAlso Not nh.Tapped AndAlso Not HasFullCircleEdge(face) Then Continue For

                    ' A face reaches this point only if its diameter is at least 1 mm and it has
                    ' hole-feature, thread or full-circle evidence.
                    holes.Add(nh)

                Catch ex As Exception
                    ' Only this face is dropped. The scan continues with the remaining faces.
                    Warnings.Add($"Ściana w '{defKey}' pominięta: {ex.Message}")
                End Try
            Next
        Next

        ' 3) FILTR PRZEGRODY: czysta ściana wklęsła (bez cechy otworu i bez gwintu)
        '    współosiowa z większą ścianą WYPUKŁĄ, która pokrywa ją w co najmniej połowie
        '    długości — to ścianka rury/przegrody, NIE otwór.
        For Each nh In holes
            ' Only faces with no feature and no thread evidence can be removed as a tube wall.
            If Not nh.FromHoleFeature AndAlso Not nh.Tapped AndAlso IsTubeBore(nh.PartGeom, convex) Then
                ' pominięte — ścianka rury, nie otwór
            Else
                partHoles.Add(nh)
            End If
        Next
        ' This list becomes the cache entry for the definition.
        Return partHoles
    End Function

    ''' <summary>Gwint zadany na samej ścianie (<c>Face.ThreadInfos</c>).</summary>
    Private Shared Sub ReadFaceThreadInfos(face As Face, nh As NativeHoleFace)
        ' Errors are swallowed. Tapped and ThreadSource may already be set when reading the
        ' designation fails, which leaves Thread empty.
        Try
            Dim infos As ObjectCollection = face.ThreadInfos
            If infos Is Nothing OrElse infos.Count = 0 Then Return
            ' An earlier source's ThreadSource label is kept.
            If Not nh.Tapped Then
                nh.Tapped = True
                nh.ThreadSource = "gwint na ścianie"
            End If
            If String.IsNullOrEmpty(nh.Thread) Then
                ' COM collections are 1-based. Only the first thread info is read.
                Dim ti As Object = infos(1)
                ' ThreadDesignation is preferred, and NominalSize is the fallback when it is
                ' empty.
                Dim s As String = TryCast(Com.LateGet(ti, "ThreadDesignation"), String)
                If String.IsNullOrEmpty(s) Then s = TryCast(Com.LateGet(ti, "NominalSize"), String)
                nh.Thread = If(s, String.Empty)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Pogłębienie pod łeb (walcowe, stożkowe, nakiełek).</summary>
    Private Shared Function IsHeadRecess(t As HoleGeometryType) As Boolean
        Select Case t
            Case HoleGeometryType.Counterbore, HoleGeometryType.Countersink
                Return True
        End Select
        ' Drilled, Plain and Unknown all return False.
        Return t = HoleGeometryType.Spotface
    End Function

    ''' <summary>
    ''' Czy ściana cylindryczna jest wklęsła (normalna skierowana do osi). Nothing, gdy nie
    ''' da się tego ustalić.
    ''' </summary>
    Private Shared Function IsConcave(face As Face, cyl As Cylinder) As Boolean?
        ' Takes a point on the face, removes the axial part of its offset from the axis to get the
        ' radial direction, and compares that with the surface normal. With the axis along z
        ' through the origin, point (5,0,0) and normal (-1,0,0), the dot product is -5, so the
        ' face is concave.
        Try
            Dim p As Inventor.Point = face.PointOnFace
            Dim pt As Double() = New Double() {p.X, p.Y, p.Z}
            Dim n(2) As Double
            ' Fills n in place with the normal at pt.
            face.Evaluator.GetNormalAtPoint(pt, n)
            Dim bp As Inventor.Point = cyl.BasePoint
            Dim ax As UnitVector = cyl.AxisVector
            Dim axis As New Vector3(ax.X, ax.Y, ax.Z)
            Dim v As Vector3 = New Vector3(p.X, p.Y, p.Z) - New Vector3(bp.X, bp.Y, bp.Z)
            ' Projection onto the plane perpendicular to the axis.
            Dim radial As Vector3 = v - axis * v.Dot(axis)
            Dim dot As Double = radial.Dot(New Vector3(n(0), n(1), n(2)))
            ' A zero dot product leaves the orientation undecided, so the result is Nothing.
            If Math.Abs(dot) < 0.000000000001 Then Return Nothing
            Return dot < 0.0
        Catch
            ' Any failure in the evaluator also gives Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>Czy ściana ma krawędź będącą pełnym okręgiem (<c>kCircleCurve</c>).</summary>
    Private Shared Function HasFullCircleEdge(face As Face) As Boolean
        ' Only full circles count. Arc edges of partial cylinders do not. A failing edge is
        ' skipped, and a failure while enumerating edges returns False.
        Try
            For Each e As Edge In face.Edges
                Try
                    If e.GeometryType = CurveTypeEnum.kCircleCurve Then Return True
                Catch
                End Try
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Czysta ściana wklęsła współosiowa z większą ścianą WYPUKŁĄ, która pokrywa ją w co
    ''' najmniej połowie długości — ścianka rury/przegrody. Porównanie OSIOWE (odległość
    ''' środka od osi), nie tylko kątowe.
    ''' </summary>
    Private Shared Function IsTubeBore(hole As CylGeom, convex As List(Of CylGeom)) As Boolean
        ' The convex face must be larger by more than SameAxisLateralTolMm, nearly parallel, and
        ' laterally within ContiguityTolMm. For example, if the hole spans t 0..20 and the convex
        ' face projects to 5..30, the overlap is min(20,30) − max(0,5) = 15, which is at least 10,
        ' so the result is True.
        For Each c In convex
            If c.RadiusMm <= hole.RadiusMm + SameAxisLateralTolMm Then Continue For
            If Geo.SinAngle(c.D, hole.D) > SameAxisSinTol Then Continue For
            ' Ta sama linia (boczna ~0)?
            If Geo.DistancePointToLine(hole.Mid, c.P, c.D) > ContiguityTolMm Then Continue For
            ' The convex face's end points are projected onto the hole's axis parameter. Taking
            ' the min and max of u1 and u2 handles axes that point in opposite directions.
            Dim u1 = (c.P + c.D * c.TMin - hole.P).Dot(hole.D)
            Dim u2 = (c.P + c.D * c.TMax - hole.P).Dot(hole.D)
            Dim ovLen = Math.Min(hole.TMax, Math.Max(u1, u2)) - Math.Max(hole.TMin, Math.Min(u1, u2))
            ' Pokrycie co najmniej 50% długości ściany wklęsłej.
            If ovLen >= 0.5 * hole.Length Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Informacja o GWINCIE i rodzaju otworu z cechy, która utworzyła ścianę
    ''' (<c>face.CreatedByFeature</c>); <c>topName</c> = nazwa tej cechy.
    ''' </summary>
    Private Shared Sub ResolveFeatureMeta(face As Face, radiusCm As Double, nh As NativeHoleFace)
        Dim feat As Object = Nothing
        ' A throwing CreatedByFeature is treated the same as having no creating feature.
        Try : feat = face.CreatedByFeature : Catch : End Try
        If feat Is Nothing Then Return
        Dim topName = FeatureName(feat)
        ' ApplyFeature may later extend this with " ← " and the name of the hole feature found
        ' among the parents.
        nh.FeatureName = topName
        ' With direct=True the top-level feature is trusted without the radius check.
        ApplyFeature(feat, radiusCm, nh, 0, True, topName)
    End Sub

    Private Shared Function ApplyFeature(feat As Object, radiusCm As Double, nh As NativeHoleFace, depth As Integer, direct As Boolean, topName As String) As Boolean
        ' Recursion stops past depth 6, so at most seven levels of parents are visited.
        If feat Is Nothing OrElse depth > 6 Then Return False
        ' CECHA OTWORU: gwint i rodzaj otworu z TYPU CECHY.
        Dim hf = TryCast(feat, HoleFeature)
        If hf IsNot Nothing Then
            ' For a parent feature, the match is accepted only if that feature has a cylinder of
            ' this exact radius. This keeps a differently sized parent hole from tagging the face.
            If Not direct AndAlso Not HasCylinderOfRadius(Com.LateGet(hf, "Faces"), radiusCm) Then Return False
            nh.FromHoleFeature = True
            Dim isTap As Boolean = False
            ' If Tapped cannot be read, the hole is treated as untapped.
            Try : isTap = hf.Tapped : Catch : End Try
            If isTap Then
                nh.Tapped = True
                If String.IsNullOrEmpty(nh.Thread) Then nh.Thread = ReadTapDesignation(hf)
                If String.IsNullOrEmpty(nh.ThreadSource) Then nh.ThreadSource = "cecha Otwór"
            End If
            Dim geo As HoleGeometryType = MapHoleType(hf)
            ' Unknown never overwrites. When several parents match, the last one with a known type
            ' wins.
            If geo <> HoleGeometryType.Unknown Then nh.GeoType = geo
            ' This yields text such as "Pattern ← Hole".
            If Not direct Then nh.FeatureName = topName & " ← " & FeatureName(hf)
            Return True
        End If
        ' CECHA GWINTU.
        Dim tf = TryCast(feat, ThreadFeature)
        If tf IsNot Nothing Then
            ' Same radius check as for hole features, applied to the thread feature's threaded
            ' faces.
            If Not direct AndAlso Not HasCylinderOfRadius(Com.LateGet(tf, "ThreadedFace"), radiusCm) Then Return False
            nh.Tapped = True
            If String.IsNullOrEmpty(nh.Thread) Then nh.Thread = ReadThreadFeatureDesignation(tf)
            If String.IsNullOrEmpty(nh.ThreadSource) Then nh.ThreadSource = "cecha Gwint"
            Return True
        End If
        ' Cecha pośrednia (np. szyk) — przeszukaj cechy nadrzędne, weryfikując promień.
        Dim parents As Object = Com.LateGet(feat, "ParentFeatures")
        ' If the feature itself has no ParentFeatures, the parents are looked for on its
        ' Definition.
        If parents Is Nothing Then parents = Com.LateGet(Com.LateGet(feat, "Definition"), "ParentFeatures")
        Dim coll = TryCast(parents, System.Collections.IEnumerable)
        ' A String is IEnumerable of characters, so it is excluded before iterating.
        If coll Is Nothing OrElse TypeOf parents Is String Then Return False
        Dim found As Boolean = False
        For Each parent As Object In coll
            ' Every parent is visited rather than stopping at the first match, so several matches
            ' can each update nh.
            If ApplyFeature(parent, radiusCm, nh, depth + 1, False, topName) Then found = True
        Next
        Return found
    End Function

    ''' <summary>Mapa kluczy transient ścian GWINTOWANYCH (cecha Gwint) → oznaczenie gwintu.</summary>
    Private Shared Function CollectThreadedFaces(partDef As PartComponentDefinition) As Dictionary(Of Integer, String)
        ' Maps each threaded face's TransientKey to its designation. Suppressed thread features
        ' are skipped. If one face appears in two thread features, the later one wins. Any failure
        ' returns whatever was gathered so far.
        Dim map As New Dictionary(Of Integer, String)()
        Try
            Dim feats = TryCast(Com.LateGet(partDef.Features, "ThreadFeatures"), IEnumerable)
            If feats Is Nothing Then Return map

            For Each f As Object In feats
                Dim tf = TryCast(f, ThreadFeature)
                If tf Is Nothing Then Continue For
                Try
                    If tf.Suppressed Then Continue For
                    Dim des As String = ReadThreadFeatureDesignation(tf)
                    Dim faces = TryCast(Com.LateGet(tf, "ThreadedFace"), Faces)
                    If faces IsNot Nothing Then
                        For Each fc As Face In faces
                            Dim k = SafeKey(fc)
                            If k <> Integer.MinValue Then map(k) = des
                        Next
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
        Return map
    End Function

    ''' <summary>Czy którakolwiek ściana cylindryczna z kolekcji ma podany promień.</summary>
    Private Shared Function HasCylinderOfRadius(facesObj As Object, radiusCm As Double) As Boolean
        ' Returns False when the object is not a Faces collection. A single face that fails is
        ' skipped.
        Dim faces = TryCast(facesObj, Inventor.Faces)
        If faces Is Nothing Then Return False
        For Each f As Face In faces
            Try
                If f.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For
                Dim c = TryCast(f.Geometry, Cylinder)
                If c IsNot Nothing AndAlso Math.Abs(c.Radius - radiusCm) < RadiusEqTolCm Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

    ''' <summary>Rodzaj otworu z cechy.</summary>
    Private Shared Function MapHoleType(hf As HoleFeature) As HoleGeometryType
        ' Hole types not listed here, and any read failure, give Unknown.
        Try
            Select Case hf.HoleType
                Case HoleTypeEnum.kCounterBoreHole : Return HoleGeometryType.Counterbore
                Case HoleTypeEnum.kCounterSinkHole : Return HoleGeometryType.Countersink
                Case HoleTypeEnum.kSpotFaceHole : Return HoleGeometryType.Spotface
                Case HoleTypeEnum.kDrilledHole : Return HoleGeometryType.Drilled
            End Select
        Catch
        End Try
        Return HoleGeometryType.Unknown
    End Function

    ''' <summary>
    ''' Returns an empty string when neither ThreadDesignation nor NominalSize on TapInfo is a
    ''' non-empty string.
    ''' </summary>
    Private Shared Function ReadTapDesignation(hf As HoleFeature) As String
        Dim ti As Object = Com.LateGet(hf, "TapInfo")
        Dim s As String = TryCast(Com.LateGet(ti, "ThreadDesignation"), String)
        If String.IsNullOrEmpty(s) Then s = TryCast(Com.LateGet(ti, "NominalSize"), String)
        Return If(s, String.Empty)
    End Function

    ''' <summary>
    ''' Same fallback as ReadTapDesignation, but reading the thread feature's ThreadInfo.
    ''' </summary>
    Private Shared Function ReadThreadFeatureDesignation(tf As ThreadFeature) As String
        Dim ti As Object = Com.LateGet(tf, "ThreadInfo")
        Dim s As String = TryCast(Com.LateGet(ti, "ThreadDesignation"), String)
        If String.IsNullOrEmpty(s) Then s = TryCast(Com.LateGet(ti, "NominalSize"), String)
        Return If(s, String.Empty)
    End Function

    Private Shared Function FeatureName(feat As Object) As String
        Return If(TryCast(Com.LateGet(feat, "Name"), String), String.Empty)
    End Function

    Private Shared Function SafeKey(f As Face) As Integer
        ' Integer.MinValue is the sentinel value for an unreadable key.
        Try : Return f.TransientKey : Catch : Return Integer.MinValue : End Try
    End Function

    ''' <summary>Geometria cylindra ściany (cm → mm) z zakresem wzdłuż osi.</summary>
    Private Shared Function MakeGeom(face As Face, src As NativeHoleFace) As CylGeom
        ' Builds the axis and extent in mm. With base (0,0,0) cm, axis z and circle edges at z=0
        ' and z=1.5 cm, the result is TMin=0 and TMax=15 mm, and a radius of 0.3 cm becomes 3 mm.
        Dim cyl = TryCast(face.Geometry, Cylinder)
        If cyl Is Nothing Then Return Nothing

        Dim base As Inventor.Point = cyl.BasePoint
        Dim ax As UnitVector = cyl.AxisVector
        Dim P As New Vector3(base.X * 10.0, base.Y * 10.0, base.Z * 10.0)
        Dim D As Vector3 = (New Vector3(ax.X, ax.Y, ax.Z)).Normalized()

        ' These start at the extremes so that the first accumulated point sets both bounds.
        Dim tMin As Double = Double.MaxValue
        Dim tMax As Double = Double.MinValue
        Dim any As Boolean = False

        ' Zakres wzdłuż osi z krawędzi ściany: środki okręgów i łuków, dla pozostałych
        ' krawędzi — wierzchołki początkowy i końcowy.
        Try
            For Each e As Edge In face.Edges
                Try
                    Select Case e.GeometryType
                        Case CurveTypeEnum.kCircleCurve
                            Accumulate(DirectCast(e.Geometry, Circle).Center, P, D, tMin, tMax, any)
                        Case CurveTypeEnum.kCircularArcCurve
                            Accumulate(DirectCast(e.Geometry, Arc3d).Center, P, D, tMin, tMax, any)
                        Case Else
                            ' Edges without vertices pass Nothing, and Accumulate ignores it.
                            Accumulate(e.StartVertex?.Point, P, D, tMin, tMax, any)
                            Accumulate(e.StopVertex?.Point, P, D, tMin, tMax, any)
                    End Select
                Catch
                End Try
            Next
        Catch
        End Try

        ' Fallback: gdy krawędzie nic nie dały — zakres z prostopadłościanu otaczającego ścianę.
        If Not any Then
            ' Projects all eight box corners onto the axis. Because the box is axis-aligned, this
            ' extent can be wider than the face itself.
            Try
                Dim bx = face.Evaluator.RangeBox
                Dim mn = bx.MinPoint, mx = bx.MaxPoint
                For Each bxx As Double In New Double() {mn.X, mx.X}
                    For Each byy As Double In New Double() {mn.Y, mx.Y}
                        For Each bzz As Double In New Double() {mn.Z, mx.Z}
                            Dim tt = (New Vector3(bxx * 10.0, byy * 10.0, bzz * 10.0) - P).Dot(D)
                            tMin = Math.Min(tMin, tt) : tMax = Math.Max(tMax, tt) : any = True
                        Next
                    Next
                Next
            Catch
            End Try
        End If

        ' With no extent the caller drops the face. In ToAssemblySpace this surfaces as a warning.
        If Not any Then Return Nothing
        Return New CylGeom() With {.P = P, .D = D, .RadiusMm = cyl.Radius * 10.0, .TMin = tMin, .TMax = tMax, .Src = src}
    End Function

    Private Shared Sub Accumulate(pt As Inventor.Point, axisPoint As Vector3, axisDir As Vector3, ByRef tMin As Double, ByRef tMax As Double, ByRef any As Boolean)
        If pt Is Nothing Then Return
        ' The point is converted from cm to mm and projected onto the axis relative to axisPoint.
        Dim t = (New Vector3(pt.X * 10.0, pt.Y * 10.0, pt.Z * 10.0) - axisPoint).Dot(axisDir)
        If t < tMin Then tMin = t
        If t > tMax Then tMax = t
        any = True
    End Sub

    ''' <summary>
    ''' Przenosi ściany jednego wystąpienia do przestrzeni złożenia. Dla wystąpień
    ''' zagnieżdżonych (z rodzicem) pierwotnym źródłem jest <c>CreateGeometryProxy</c>, a macierz
    ''' wystąpienia zapasem; dla wystąpień bezpośrednich — odwrotnie.
    ''' </summary>
    Private Function ToAssemblySpace(occ As ComponentOccurrence, key As String,
                                     nativeHoles As List(Of NativeHoleFace)) As List(Of CylGeom)
        Dim result As New List(Of CylGeom)()
        Dim m As Matrix = Nothing
        ' If the transform cannot be read, m stays Nothing and only the proxy path remains.
        Try : m = occ.Transformation : Catch : End Try

        Dim hasParent As Boolean = False
        Try : hasParent = occ.ParentOccurrence IsNot Nothing : Catch : End Try

        ' Limits the diagnostic to one comparison per call, which means per occurrence.
        Dim proxyDiagDone As Boolean = False
        For Each nh In nativeHoles
            Dim g As CylGeom = Nothing

            If hasParent Then
                ' Zagnieżdżone: najpierw proxy.
                g = FromProxy(occ, nh)
                ' DIAGNOSTYKA: jednorazowo, gdy proxy i macierz różnią się — pokazuje rozbieżność.
                If g IsNot Nothing AndAlso Not proxyDiagDone AndAlso m IsNot Nothing Then
                    proxyDiagDone = True
                    Dim m2 = FromMatrix(nh, m)
                    If m2 IsNot Nothing Then
                        ' This is the lateral offset between the matrix result's midpoint and the
                        ' proxy's axis.
                        Dim d As Double = Geo.DistancePointToLine(m2.Mid, g.P, g.D)
                        If d > SameAxisLateralTolMm Then
                            Warnings.Add($"Diagnostyka: '{key}' — proxy i macierz różnią się o {d:0.###} mm (użyto proxy).")
                        End If
                    End If
                End If
                ' The matrix is used only when the proxy yields no geometry.
                If g Is Nothing AndAlso m IsNot Nothing Then g = FromMatrix(nh, m)
            Else
                ' Bezpośrednie: najpierw macierz wystąpienia.
                If m IsNot Nothing Then g = FromMatrix(nh, m)
                ' The proxy is the fallback for direct occurrences whose matrix path failed.
                If g Is Nothing Then g = FromProxy(occ, nh)
            End If

            If g IsNot Nothing Then
                result.Add(g)
            Else
                Warnings.Add($"Ściana otworu w '{key}' bez geometrii w złożeniu — pominięta.")
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Converts P back to cm, transforms it, and returns to mm. The direction vector ignores the
    ''' translation part. TMin and TMax are copied unchanged, because they are measured from P along
    ''' D, and both are transformed together.
    ''' </summary>
    Private Function FromMatrix(nh As NativeHoleFace, m As Matrix) As CylGeom
        Try
            Dim s = nh.PartGeom
            Dim pt As Inventor.Point = _tg.CreatePoint(s.P.X / 10.0, s.P.Y / 10.0, s.P.Z / 10.0)
            pt.TransformBy(m)
            Dim dv As Inventor.Vector = _tg.CreateVector(s.D.X, s.D.Y, s.D.Z)
            dv.TransformBy(m)
            Return New CylGeom() With {.P = New Vector3(pt.X * 10.0, pt.Y * 10.0, pt.Z * 10.0),
                                       .D = (New Vector3(dv.X, dv.Y, dv.Z)).Normalized(),
                                       .RadiusMm = s.RadiusMm, .TMin = s.TMin, .TMax = s.TMax, .Src = nh}
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The geometry is rebuilt from the proxy face, so the extent is re-derived from that face's
    ''' own edges.
    ''' </summary>
    Private Shared Function FromProxy(occ As ComponentOccurrence, nh As NativeHoleFace) As CylGeom
        Try
            Dim pObj As Object = Nothing
            occ.CreateGeometryProxy(DirectCast(nh.Face, Object), pObj)
            Dim pf = TryCast(pObj, Face)
            Return If(pf Is Nothing, Nothing, MakeGeom(pf, nh))
        Catch
            Return Nothing
        End Try
    End Function

    ' ══════════════════════════════════════════════════════════════════════
    '  Grupowanie ścian (oś współosiowa + ciągły zakres) w otwory
    '  i rodzaj otworu.
    ' ══════════════════════════════════════════════════════════════════════

    Private Shared Function FindRoot(parent As Integer(), x As Integer) As Integer
        ' Union-find root lookup with path compression. The first loop finds the root, and the
        ' second repoints every node on the path directly to it.
        Dim r = x
        Do While parent(r) <> r
            r = parent(r)
        Loop
        While parent(x) <> r
            Dim nx = parent(x) : parent(x) = r : x = nx
        End While
        Return r
    End Function

    Private Shared Function GroupIntoHoles(faces As List(Of CylGeom)) As List(Of HoleInfo)
        Dim n = faces.Count
        ' Each face starts as its own set.
        Dim parent = Enumerable.Range(0, n).ToArray()
        ' All pairs are compared. Joins are transitive, so faces A and C end up together through B
        ' even if A and C do not touch.
        For i = 0 To n - 1
            For j = i + 1 To n - 1
                If SameHole(faces(i), faces(j)) Then
                    Dim ri = FindRoot(parent, i), rj = FindRoot(parent, j)
                    If ri <> rj Then parent(ri) = rj
                End If
            Next
        Next

        Dim holes As New List(Of HoleInfo)()
        ' Grouping by root gives one HoleInfo per connected set.
        For Each grp In Enumerable.Range(0, n).GroupBy(Function(i) FindRoot(parent, i))
            Dim members As List(Of CylGeom) = grp.Select(Function(i) faces(i)).ToList()
            ' OrderBy is stable, so ties in radius go to the earlier face.
            Dim rep = members.OrderBy(Function(g) g.RadiusMm).First()   ' reprezentant osi = ściana o najmniejszej średnicy

            ' The extents of all members are projected onto the representative's axis. A bore at
            ' 0..20 with a recess at 20..26 gives axMin=0 and axMax=26.
            Dim axMin As Double = Double.MaxValue, axMax As Double = Double.MinValue
            For Each g In members
                For Each tt As Double In New Double() {g.TMin, g.TMax}
                    Dim s = (g.P + g.D * tt - rep.P).Dot(rep.D)
                    axMin = Math.Min(axMin, s) : axMax = Math.Max(axMax, s)
                Next
            Next

            Dim tapped = members.Any(Function(g) g.Src.Tapped)
            ' Takes the first non-empty designation in member order, whether or not that member
            ' was marked tapped.
            Dim thread = If(members.Select(Function(g) g.Src.Thread).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s)), String.Empty)
            ' Only members that are tapped can supply the source label.
            Dim tsource = If(members.Where(Function(g) g.Src.Tapped).Select(Function(g) g.Src.ThreadSource).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s)), String.Empty)
            ' Nazwa cechy: z reprezentanta, a gdy pusta — pierwsza niepusta w grupie.
            Dim featName = If(Not String.IsNullOrEmpty(rep.Src.FeatureName), rep.Src.FeatureName,
                             If(members.Select(Function(g) g.Src.FeatureName).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s)),
                                "Otwór (geometria)"))

            ' DiameterMm comes from the smallest radius, which is the through bore of a stepped
            ' hole.
            Dim nh As New HoleInfo() With {.AxisPoint = rep.P, .AxisDir = rep.D,
                                           .AxisMinMm = axMin, .AxisMaxMm = axMax,
                                           .DiameterMm = rep.RadiusMm * 2.0,
                                           .IsTapped = tapped, .ThreadDesignation = thread,
                                           .ThreadSource = tsource,
                                           .GeometryType = ResolveGroupType(members, tapped),
                                           .FeatureName = featName}
            ' These are the part-space faces, not the assembly proxies.
            For Each g In members : nh.Faces.Add(g.Src.Face) : Next
            holes.Add(nh)
        Next
        Return holes
    End Function

    ''' <summary>
    ''' Checks the angle, the lateral offset in both directions, and then the overlap along a's
    ''' axis. A negative overlap is a gap. If a spans 0..10 and b projects to 10.03..15, the overlap
    ''' is −0.03, and a gap of 0.03 is within 0.05, so they join.
    ''' </summary>
    Private Shared Function SameHole(a As CylGeom, b As CylGeom) As Boolean
        If Geo.SinAngle(a.D, b.D) > SameAxisSinTol Then Return False
        If Geo.DistancePointToLine(b.Mid, a.P, a.D) > SameAxisLateralTolMm Then Return False
        If Geo.DistancePointToLine(a.Mid, b.P, b.D) > SameAxisLateralTolMm Then Return False
        Dim u1 = (b.P + b.D * b.TMin - a.P).Dot(a.D)
        Dim u2 = (b.P + b.D * b.TMax - a.P).Dot(a.D)
        Dim overlap = Math.Min(a.TMax, Math.Max(u1, u2)) - Math.Max(a.TMin, Math.Min(u1, u2))
        Return (-overlap) <= ContiguityTolMm
    End Function

    ''' <summary>
    ''' Types from features take priority in the order Counterbore, Countersink, Spotface. Only
    ''' after that does the geometry heuristic run.
    ''' </summary>
    Private Shared Function ResolveGroupType(members As List(Of CylGeom), tapped As Boolean) As HoleGeometryType
        Dim types = members.Select(Function(g) g.Src.GeoType).ToList()
        If types.Contains(HoleGeometryType.Counterbore) Then Return HoleGeometryType.Counterbore
        If types.Contains(HoleGeometryType.Countersink) Then Return HoleGeometryType.Countersink
        If types.Contains(HoleGeometryType.Spotface) Then Return HoleGeometryType.Spotface

        ' Heurystyka z GEOMETRII: niegwintowany otwór stopniowany o stosunku średnic
        ' 1.3..2.1 i średnicy otworu ≤ 40 mm traktujemy jak pogłębiany walcowo.
        If Not tapped Then
            ' mn is at least 0.5 mm, because faces under 1 mm diameter were already dropped.
            Dim mn = members.Min(Function(g) g.RadiusMm)
            Dim mx = members.Max(Function(g) g.RadiusMm)
            Dim ratio = mx / mn
            ' The radii must differ by more than 0.02 mm. Radii of 3.3 and 5.5 give a ratio of
            ' 1.67 and a bore of 6.6 mm, so the group becomes a Counterbore.
            If (mx - mn) > 0.02 AndAlso ratio >= CounterboreRatioMin AndAlso ratio <= CounterboreRatioMax AndAlso (mn * 2.0) <= CounterboreMaxBoreMm Then
                Return HoleGeometryType.Counterbore
            End If
        End If
        ' Drilled requires at least one member from a drilled hole feature. Everything else
        ' becomes Plain.
        Return If(types.Contains(HoleGeometryType.Drilled), HoleGeometryType.Drilled, HoleGeometryType.Plain)
    End Function

End Class
