Imports Inventor

''' <summary>
''' Ustawianie kamery aktywnego widoku przed rysunkiem (MASS DRAW): widok na ścianę, oś wałka
''' poziomo, obroty, wyrównanie do graweru, otworu osiowego i obrysu. Kamera jest ortogonalna, więc
''' liczy się tylko kierunek patrzenia i wektor "w górę".
''' </summary>
Public Module RoboCameraHelper

    ' Odległość oka od celu (cm).
    Private Const ODLEGLOSC_OKA As Double = 100.0

    ''' <summary>
    ''' Patrzy prostopadle na górną ścianę rozwinięcia blachy.
    ''' </summary>
    Public Sub SetCameraToSheetMetalFlatPattern(app As Inventor.Application, smCompDef As SheetMetalComponentDefinition, Optional fitToView As Boolean = True)
        Dim topFace As Face = smCompDef.FlatPattern.TopFace
        Dim camera As Camera = app.ActiveView.Camera
        UstawKamere(app, camera, topFace.PointOnFace, GeometriaHelper.GetNormalVectorAtPoint(topFace, app.TransientGeometry))
        If fitToView Then
            camera.Fit()
            camera.Apply()
        End If
    End Sub

    ''' <summary>
    ''' Kamera aktywnego widoku patrzy na ścianę od strony jej normalnej; zwraca kamerę i tę normalną.
    ''' </summary>
    Public Sub SetCameraToFace(app As Inventor.Application, face As Face, ByRef camera As Camera, ByRef normalVector As Vector)
        camera = app.ActiveView.Camera
        normalVector = GeometriaHelper.GetNormalVectorAtPoint(face, app.TransientGeometry)
        UstawKamere(app, camera, face.PointOnFace, normalVector)
    End Sub

    ''' <summary>
    ''' Obraca kamerę wokół kierunku patrzenia tak, by oś leżała poziomo; cel przechodzi na środek
    ''' modelu. Oś równoległa do kierunku patrzenia niczego nie zmienia.
    ''' </summary>
    Public Sub EnsureAxisHorizontalInView(app As Inventor.Application, camera As Camera, axis As UnitVector, compDef As ComponentDefinition)
        Dim kierunek As Double() = KierunekPatrzenia(camera)
        Dim up As Double() = Wektorowy(kierunek, {axis.X, axis.Y, axis.Z})
        If Dlugosc(up) < 0.000001 Then Return

        Dim box As Box = compDef.RangeBox
        Dim srodek As Double() = {(box.MinPoint.X + box.MaxPoint.X) / 2, (box.MinPoint.Y + box.MaxPoint.Y) / 2, (box.MinPoint.Z + box.MaxPoint.Z) / 2}
        UstawKamereZ(app, camera, srodek, Skaluj(kierunek, -1), up)
    End Sub

    ''' <summary>
    ''' Obraca oko i wektor "w górę" wokół osi przechodzącej przez cel o kąt (radiany).
    ''' </summary>
    Public Sub RotateCameraAroundAxis(app As Inventor.Application, camera As Camera, angle As Double, axis As Vector)
        Dim os As Double() = Normalizuj({axis.X, axis.Y, axis.Z})
        Dim cel As Double() = {camera.Target.X, camera.Target.Y, camera.Target.Z}
        Dim oko As Double() = Odejmij({camera.Eye.X, camera.Eye.Y, camera.Eye.Z}, cel)
        Dim up As Double() = {camera.UpVector.X, camera.UpVector.Y, camera.UpVector.Z}
        UstawKamereZ(app, camera, cel, Obroc(oko, os, angle), Obroc(up, os, angle))
    End Sub

    ''' <summary>
    ''' Gdy korpus ma grawer zwrócony do kamery (normalna równoległa do normal), obraca widok tak,
    ''' by napis (kierunek jego największej rozpiętości) leżał poziomo. False bez takiego graweru.
    ''' </summary>
    Public Function TryAlignCameraToText(app As Inventor.Application, body As SurfaceBody, normal As UnitVector, camera As Camera, grawerDetector As GrawerDetector) As Boolean
        If body Is Nothing OrElse grawerDetector Is Nothing Then Return False
        grawerDetector.ScanBodyForTextFaces(body)

        Dim n As Double() = Normalizuj({normal.X, normal.Y, normal.Z})
        Dim punkty As New List(Of Double())
        For Each f As Face In body.Faces
            If Not grawerDetector.IsAnyTextFace(f) OrElse f.SurfaceType <> SurfaceTypeEnum.kPlaneSurface Then Continue For
            Dim fn = GeometriaHelper.GetNormalVectorAtPoint(f, app.TransientGeometry)
            If Math.Abs(Skalarny(Normalizuj({fn.X, fn.Y, fn.Z}), n)) < 0.99 Then Continue For
            For Each v As Vertex In f.Vertices
                punkty.Add({v.Point.X, v.Point.Y, v.Point.Z})
            Next
        Next
        If punkty.Count < 2 Then Return False

        Dim baza = BazaWidoku(camera)
        Dim p2 = Rzutuj(punkty, baza)
        ' Kierunek główny (największa wariancja) rzutu punktów = kierunek linii tekstu.
        Dim mx = p2.Average(Function(p) p(0)), my = p2.Average(Function(p) p(1))
        Dim sxx = p2.Sum(Function(p) (p(0) - mx) ^ 2), syy = p2.Sum(Function(p) (p(1) - my) ^ 2), sxy = p2.Sum(Function(p) (p(0) - mx) * (p(1) - my))
        Dim kat As Double = 0.5 * Math.Atan2(2 * sxy, sxx - syy)
        UstawPoziomo(app, camera, baza, kat)
        Return True
    End Function

    ''' <summary>
    ''' Widok wałka od czoła: obraca kamerę wokół osi tak, by otwór osiowy leżący poza osią wałka
    ''' (najdalszy od niej) był na dole. Otwór: walcowa ściana wklęsła, oś równoległa do osi wałka
    ''' (z dokładnością katTolerancjiDeg), odsunięta o więcej niż tolerancjaOsiCm, średnica co najmniej
    ''' minSrednicaMm. False bez takiego otworu.
    ''' </summary>
    Public Function TryAlignShaftAxialHoleToBottom(app As Inventor.Application, partDoc As PartDocument, camera As Camera, axis As UnitVector, axisPoint As Point,
                                                   tolerancjaOsiCm As Double, katTolerancjiDeg As Double, minSrednicaMm As Double) As Boolean
        Dim body As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(partDoc.ComponentDefinition)
        If body Is Nothing OrElse axis Is Nothing OrElse axisPoint Is Nothing Then Return False

        Dim a As Double() = Normalizuj({axis.X, axis.Y, axis.Z})
        Dim p0 As Double() = {axisPoint.X, axisPoint.Y, axisPoint.Z}
        Dim najlepszy As Double() = Nothing
        Dim najwiekszyOffset As Double = tolerancjaOsiCm
        For Each f As Face In body.Faces
            If f.SurfaceType <> SurfaceTypeEnum.kCylinderSurface Then Continue For
            Dim cyl As Cylinder = f.Geometry
            If cyl.Radius * 20 < minSrednicaMm Then Continue For
            Dim ca As Double() = Normalizuj({cyl.AxisVector.X, cyl.AxisVector.Y, cyl.AxisVector.Z})
            If Math.Abs(Skalarny(ca, a)) < Math.Cos(katTolerancjiDeg * Math.PI / 180) Then Continue For

            Dim offset = Prostopadla(Odejmij({cyl.BasePoint.X, cyl.BasePoint.Y, cyl.BasePoint.Z}, p0), a)
            If Dlugosc(offset) <= najwiekszyOffset Then Continue For

            ' Wklęsła (otwór): normalna ściany wskazuje do osi walca.
            Dim pf As Double() = {f.PointOnFace.X, f.PointOnFace.Y, f.PointOnFace.Z}
            Dim radial = Prostopadla(Odejmij(pf, {cyl.BasePoint.X, cyl.BasePoint.Y, cyl.BasePoint.Z}), ca)
            Dim fn = GeometriaHelper.GetNormalVectorAtPoint(f, app.TransientGeometry)
            If Skalarny({fn.X, fn.Y, fn.Z}, radial) >= 0 Then Continue For

            najwiekszyOffset = Dlugosc(offset)
            najlepszy = offset
        Next
        If najlepszy Is Nothing Then Return False

        Dim kierunek = KierunekPatrzenia(camera)
        Dim up = Prostopadla(Skaluj(najlepszy, -1), kierunek)
        If Dlugosc(up) < 0.000001 Then Return False
        UstawKamereZ(app, camera, {camera.Target.X, camera.Target.Y, camera.Target.Z}, Skaluj(kierunek, -1), up)
        Return True
    End Function

    ''' <summary>
    ''' Ściana płaska do orientacji rysunku: spośród ścian płaskich o polu co najmniej
    ''' minHoleCandidateRatio × największe pole wygrywa ta z największą liczbą otworów (pętli
    ''' wewnętrznych) i wycięć otwartych w jej stronę, przy remisie większa. Nothing bez ścian płaskich.
    ''' </summary>
    Public Function GetBestPlanarFaceForDrawingOrientation(faces As Faces, tg As TransientGeometry, minHoleCandidateRatio As Double,
                                                           Optional detectedCutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing) As Face
        Dim plaskie = faces.Cast(Of Face)().Where(Function(f) f.SurfaceType = SurfaceTypeEnum.kPlaneSurface).ToList()
        If plaskie.Count = 0 Then Return Nothing

        Dim maxPole As Double = plaskie.Max(Function(f) f.Evaluator.Area)
        Dim kandydaci = plaskie.Where(Function(f) f.Evaluator.Area >= minHoleCandidateRatio * maxPole)
        ' Z jest "w górę" (UstawKamere): z równych ścian ta zwrócona bardziej w górę, więc płyta z góry.
        Return kandydaci.OrderByDescending(Function(f) OcenaSciany(f, tg, detectedCutouts)).ThenByDescending(Function(f) f.Evaluator.Area).
            ThenByDescending(Function(f) GeometriaHelper.GetNormalVectorAtPoint(f, tg).Z).First()
    End Function

    Private Function OcenaSciany(f As Face, tg As TransientGeometry, cutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D)) As Integer
        Dim ocena As Integer = f.EdgeLoops.Cast(Of EdgeLoop)().Count(Function(l) Not l.IsOuterEdgeLoop)
        If cutouts Is Nothing Then Return ocena
        Dim fn = GeometriaHelper.GetNormalVectorAtPoint(f, tg)
        Dim n = Normalizuj({fn.X, fn.Y, fn.Z})
        ' Wycięcie na wylot otwiera się na obu ścianach: liczy się każde jego widzenie (też z AlternativeFeatures).
        For Each c In cutouts.SelectMany(Function(w) w.AlternativeFeatures.Prepend(w))
            If c.OpeningNormal IsNot Nothing AndAlso Skalarny(Normalizuj({c.OpeningNormal.X, c.OpeningNormal.Y, c.OpeningNormal.Z}), n) > 0.99 Then ocena += 1
        Next
        Return ocena
    End Function

    ''' <summary>
    ''' Obraca widok wokół kierunku patrzenia tak, by najmniejszy prostokąt opisany na rzucie
    ''' wierzchołków korpusu miał boki poziomo i pionowo, dłuższy bok poziomo.
    ''' </summary>
    Public Sub CorrectCameraByProjectedOutline(app As Inventor.Application, face As Face, body As SurfaceBody, tg As TransientGeometry, camera As Camera)
        Dim punkty As New List(Of Double())
        For Each v As Vertex In If(body IsNot Nothing, body.Vertices, face.Vertices)
            punkty.Add({v.Point.X, v.Point.Y, v.Point.Z})
        Next
        If punkty.Count < 3 Then Return

        Dim baza = BazaWidoku(camera)
        Dim otoczka = OtoczkaWypukla(Rzutuj(punkty, baza))
        If otoczka.Count < 3 Then Return

        ' Najmniejszy prostokąt ma bok na jednej z krawędzi otoczki.
        Dim najlepszyKat As Double = 0, najmniejszePole As Double = Double.MaxValue, szerszyPoziomo As Boolean = True
        For i As Integer = 0 To otoczka.Count - 1
            Dim a = otoczka(i), b = otoczka((i + 1) Mod otoczka.Count)
            Dim kat = Math.Atan2(b(1) - a(1), b(0) - a(0))
            Dim c = Math.Cos(-kat), s = Math.Sin(-kat)
            Dim xs = otoczka.Select(Function(p) p(0) * c - p(1) * s).ToList()
            Dim ys = otoczka.Select(Function(p) p(0) * s + p(1) * c).ToList()
            Dim w = xs.Max() - xs.Min(), h = ys.Max() - ys.Min()
            If w * h < najmniejszePole - 0.0000001 Then
                najmniejszePole = w * h
                najlepszyKat = kat
                szerszyPoziomo = w >= h
            End If
        Next
        UstawPoziomo(app, camera, baza, If(szerszyPoziomo, najlepszyKat, najlepszyKat + Math.PI / 2))
    End Sub

    ' ---- kamera ----

    ' Cel w punkcie, oko po stronie normalnej; "w górę" to rzut osi Z (albo Y dla widoku wzdłuż Z).
    Private Sub UstawKamere(app As Inventor.Application, camera As Camera, target As Point, normal As Vector)
        Dim n = Normalizuj({normal.X, normal.Y, normal.Z})
        Dim up = Prostopadla({0.0, 0.0, 1.0}, n)
        If Dlugosc(up) < 0.001 Then up = Prostopadla({0.0, 1.0, 0.0}, n)
        UstawKamereZ(app, camera, {target.X, target.Y, target.Z}, n, up)
    End Sub

    ' doOka: kierunek od celu do oka.
    Private Sub UstawKamereZ(app As Inventor.Application, camera As Camera, cel As Double(), doOka As Double(), up As Double())
        Dim tg = app.TransientGeometry
        Dim oko = Dodaj(cel, Skaluj(Normalizuj(doOka), ODLEGLOSC_OKA))
        Dim u = Normalizuj(up)
        camera.Target = tg.CreatePoint(cel(0), cel(1), cel(2))
        camera.Eye = tg.CreatePoint(oko(0), oko(1), oko(2))
        camera.UpVector = tg.CreateUnitVector(u(0), u(1), u(2))
        camera.Apply()
    End Sub

    ' Obrót widoku tak, by kierunek pod kątem kat (w bazie widoku) był poziomy; "w górę" zostaje po
    ' tej stronie, po której był.
    Private Sub UstawPoziomo(app As Inventor.Application, camera As Camera, baza As Double()(), kat As Double)
        Dim poziomo = Dodaj(Skaluj(baza(0), Math.Cos(kat)), Skaluj(baza(1), Math.Sin(kat)))
        Dim up = Wektorowy(baza(2), poziomo)
        If Skalarny(up, baza(1)) < 0 Then up = Skaluj(up, -1)
        UstawKamereZ(app, camera, {camera.Target.X, camera.Target.Y, camera.Target.Z}, Skaluj(baza(2), -1), up)
    End Sub

    Private Function KierunekPatrzenia(camera As Camera) As Double()
        Return Normalizuj({camera.Target.X - camera.Eye.X, camera.Target.Y - camera.Eye.Y, camera.Target.Z - camera.Eye.Z})
    End Function

    ' {w prawo, w górę, kierunek patrzenia}
    Private Function BazaWidoku(camera As Camera) As Double()()
        Dim kierunek = KierunekPatrzenia(camera)
        Dim up = Normalizuj(Prostopadla({camera.UpVector.X, camera.UpVector.Y, camera.UpVector.Z}, kierunek))
        Return {Wektorowy(kierunek, up), up, kierunek}
    End Function

    Private Function Rzutuj(punkty As List(Of Double()), baza As Double()()) As List(Of Double())
        Return punkty.Select(Function(p) New Double() {Skalarny(p, baza(0)), Skalarny(p, baza(1))}).ToList()
    End Function

    ' Otoczka wypukła 2D (łańcuch monotoniczny), przeciwnie do ruchu wskazówek.
    Private Function OtoczkaWypukla(punkty As List(Of Double())) As List(Of Double())
        Dim p = punkty.OrderBy(Function(q) q(0)).ThenBy(Function(q) q(1)).ToList()
        Dim cross = Function(o As Double(), a As Double(), b As Double()) (a(0) - o(0)) * (b(1) - o(1)) - (a(1) - o(1)) * (b(0) - o(0))
        Dim wynik As New List(Of Double())
        For Each przebieg In {p, Enumerable.Reverse(p).ToList()}
            Dim start = wynik.Count
            For Each q In przebieg
                While wynik.Count >= start + 2 AndAlso cross(wynik(wynik.Count - 2), wynik(wynik.Count - 1), q) <= 0.0000000001
                    wynik.RemoveAt(wynik.Count - 1)
                End While
                wynik.Add(q)
            Next
            wynik.RemoveAt(wynik.Count - 1)
        Next
        Return wynik
    End Function

    ' ---- wektory 3D jako Double() ----

    Private Function Dodaj(a As Double(), b As Double()) As Double()
        Return {a(0) + b(0), a(1) + b(1), a(2) + b(2)}
    End Function

    Private Function Odejmij(a As Double(), b As Double()) As Double()
        Return {a(0) - b(0), a(1) - b(1), a(2) - b(2)}
    End Function

    Private Function Skaluj(a As Double(), s As Double) As Double()
        Return {a(0) * s, a(1) * s, a(2) * s}
    End Function

    Private Function Skalarny(a As Double(), b As Double()) As Double
        Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
    End Function

    Private Function Wektorowy(a As Double(), b As Double()) As Double()
        Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
    End Function

    Private Function Dlugosc(a As Double()) As Double
        Return Math.Sqrt(Skalarny(a, a))
    End Function

    Private Function Normalizuj(a As Double()) As Double()
        Dim d = Dlugosc(a)
        If d = 0 Then Return a
        Return Skaluj(a, 1 / d)
    End Function

    ' Składowa wektora a prostopadła do kierunku jednostkowego n.
    Private Function Prostopadla(a As Double(), n As Double()) As Double()
        Return Odejmij(a, Skaluj(n, Skalarny(a, n)))
    End Function

    ' Obrót wektora v wokół osi jednostkowej k o kąt (wzór Rodriguesa).
    Private Function Obroc(v As Double(), k As Double(), kat As Double) As Double()
        Dim c = Math.Cos(kat), s = Math.Sin(kat)
        Return Dodaj(Dodaj(Skaluj(v, c), Skaluj(Wektorowy(k, v), s)), Skaluj(k, Skalarny(k, v) * (1 - c)))
    End Function
End Module
