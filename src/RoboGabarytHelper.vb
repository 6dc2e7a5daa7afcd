' Builds a hidden bounding-box body named GABARYT in a part as a non-parametric base feature. The
' version dispatcher first tries the oriented minimum range box, read by late binding, when the
' application reports 2021 or newer. It falls back to a box aligned with a given shaft axis on
' older versions or when that attempt fails. Both builders delete earlier GABARYT features first.
' They then make a block from the origin to the three sizes, move it into place with a
' coordinate-system matrix and pass it to AddGabarytFeature. Most errors are swallowed and
' reported as False or Nothing.
Imports Inventor

Module RoboGabarytHelper

    ''' <summary>
    ''' UsunGabaryt deletes by this exact name, so features created under a different name would no
    ''' longer be removed.
    ''' </summary>
    Private Const GabarytFeatureName As String = "GABARYT"

    ''' <summary>
    ''' Usuwa wszystkie nieparametryczne feature'y o nazwie GABARYT.
    ''' </summary>
    Public Sub UsunGabaryt(oPartDoc As PartDocument)
        If oPartDoc Is Nothing Then Exit Sub
        Try
            For Each feature As NonParametricBaseFeature In oPartDoc.ComponentDefinition.Features.NonParametricBaseFeatures
                ' The inner Try lets one feature that fails to read or delete leave the remaining
                ' features still processed.
                Try
                    If feature.Name = GabarytFeatureName Then
                        feature.Delete(False, False, False)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pobiera Inventor native OrientedMinimumRangeBox z bryły przez late-bound call.
    ''' Obsługuje starsze wersje API, w których property natywnie nie istnieje.
    ''' </summary>
    Public Function TryGetOrientedMinimumRangeBox(body As SurfaceBody, ByRef minBox As OrientedBox) As Boolean
        minBox = Nothing
        If body Is Nothing Then Return False
        Try
            ' Read by name at run time so the code does not need the property at compile time. A
            ' missing member or any other error throws and ends in False.
            Dim v As Object = CallByName(body, "OrientedMinimumRangeBox", CallType.Get)
            ' TryCast turns a value of any other type into Nothing, which also yields False.
            minBox = TryCast(v, OrientedBox)
            Return minBox IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tworzy gabaryt zgodnie z wersją Inventora.
    '''
    ''' Logika:
    ''' - Inventor 2021+:
    '''     1. próbuje stworzyć gabaryt na podstawie OrientedMinimumRangeBox
    '''     2. jeżeli to się nie uda, używa fallbacka bezpiecznego geometrycznie
    ''' - Starsze wersje:
    '''     używa fallbacka preOBB
    ''' </summary>
    Public Function TryCreateGabarytDlaWalkaWedlugWersji(
        inventorApp As Inventor.Application,
        body As SurfaceBody,
        axis As UnitVector,
        oPartDoc As PartDocument,
        ByRef gabarytFeature As NonParametricBaseFeature) As Boolean

        gabarytFeature = Nothing

        If inventorApp Is Nothing OrElse body Is Nothing Then Return False
        If oPartDoc Is Nothing Then Return False
        If axis Is Nothing Then Return False

        ' Both branches end in the shaft-axis fallback; the only version difference is the extra
        ' oriented-box attempt.
        If RoboInventorVersion.Is2021OrNewer(inventorApp) Then
            If TryCreateGabarytZOMRB2021Plus(inventorApp, body, oPartDoc, gabarytFeature) Then
                Return True
            End If

            Return TryCreatePseudoGabarytForShaft(inventorApp, body, axis, oPartDoc, gabarytFeature)
        End If

        Return TryCreatePseudoGabarytForShaft(inventorApp, body, axis, oPartDoc, gabarytFeature)
    End Function

    ''' <summary>
    ''' Próbuje stworzyć gabaryt używając Inventor OrientedMinimumRangeBox.
    ''' </summary>
    Public Function TryCreateGabarytZOMRB2021Plus(
        inventorApp As Application,
        body As SurfaceBody,
        oPartDoc As PartDocument,
        ByRef gabarytFeature As NonParametricBaseFeature) As Boolean

        gabarytFeature = Nothing

        If inventorApp Is Nothing OrElse body Is Nothing Then Return False
        If oPartDoc Is Nothing Then Return False
        ' Repeated here because this function is public and can be called without the dispatcher.
        If Not RoboInventorVersion.Is2021OrNewer(inventorApp) Then Return False

        Dim minBox As OrientedBox = Nothing
        If Not TryGetOrientedMinimumRangeBox(body, minBox) OrElse minBox Is Nothing Then Return False

        Try
            Dim origin As Point = Nothing
            Dim uAxis As Vector = Nothing
            Dim vAxis As Vector = Nothing
            Dim wAxis As Vector = Nothing

            ' Fills the origin and the three edge vectors through ByRef arguments; the lengths of
            ' those vectors become the box sizes.
            minBox.GetOrientedBoxData(origin, uAxis, vAxis, wAxis)

            If uAxis Is Nothing OrElse vAxis Is Nothing OrElse wAxis Is Nothing Then Return False

            ' Old GABARYT features are removed before the new one is built, so a failure in
            ' CreateBoxVisual leaves the part without any.
            UsunGabaryt(oPartDoc)

            ' Sizes come from the uAxis, vAxis and wAxis lengths, while CreateBoxVisual takes the
            ' placement from minBox's CornerPoint and Direction vectors.
            gabarytFeature = CreateBoxVisual(
                inventorApp,
                uAxis.Length,
                vAxis.Length,
                wAxis.Length,
                minBox,
                oPartDoc)

            Return gabarytFeature IsNot Nothing

        Catch
            gabarytFeature = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tworzy gabaryt jako box na podstawie Inventor OrientedBox.
    ''' </summary>
    Public Function CreateBoxVisual(
        inventorApp As Inventor.Application,
        dir1 As Double,
        dir2 As Double,
        dir3 As Double,
        minBox As OrientedBox,
        oPartDoc As PartDocument) As NonParametricBaseFeature

        If inventorApp Is Nothing OrElse minBox Is Nothing OrElse oPartDoc Is Nothing Then Return Nothing

        Dim tb As TransientBRep = inventorApp.TransientBRep
        Dim tg As TransientGeometry = inventorApp.TransientGeometry

        ' Extending an empty box by two points gives componentwise min and max, so the block spans
        ' the origin to (dir1, dir2, dir3) in local coordinates.
        Dim box As Box = tg.CreateBox()
        box.Extend(tg.CreatePoint(0, 0, 0))
        box.Extend(tg.CreatePoint(dir1, dir2, dir3))

        Dim boxSurface As SurfaceBody = tb.CreateSolidBlock(box)

        Dim matrix As Matrix = tg.CreateMatrix()
        ' Maps local X, Y and Z onto the normalized directions with the origin at the corner
        ' point. Because the directions are unit length, the block keeps the sizes given.
        matrix.SetCoordinateSystem(
            minBox.CornerPoint,
            minBox.DirectionOne.AsUnitVector().AsVector(),
            minBox.DirectionTwo.AsUnitVector().AsVector(),
            minBox.DirectionThree.AsUnitVector().AsVector()
        )

        ' The transform is applied to the transient body itself before it is added to the part.
        tb.Transform(boxSurface, matrix)

        Return AddGabarytFeature(inventorApp, oPartDoc, boxSurface)
    End Function
    ''' <summary>
    ''' Tworzy gabaryt jako box na podstawie punktu narożnika i kierunków osi.
    ''' </summary>
    Public Function CreateBoxVisualFromBasis(
        inventorApp As Application,
        dir1 As Double,
        dir2 As Double,
        dir3 As Double,
        corner As Point,
        ax1 As Vector,
        ax2 As Vector,
        ax3 As Vector,
        oPartDoc As PartDocument) As NonParametricBaseFeature

        ' Same construction as CreateBoxVisual, but the corner and axes come from the caller
        ' instead of an OrientedBox.
        If inventorApp Is Nothing OrElse corner Is Nothing OrElse
           ax1 Is Nothing OrElse ax2 Is Nothing OrElse ax3 Is Nothing Then Return Nothing

        If oPartDoc Is Nothing Then Return Nothing

        Dim tb As TransientBRep = inventorApp.TransientBRep
        Dim tg As TransientGeometry = inventorApp.TransientGeometry

        Dim box As Box = tg.CreateBox()
        box.Extend(tg.CreatePoint(0, 0, 0))
        box.Extend(tg.CreatePoint(dir1, dir2, dir3))

        Dim boxSurface As SurfaceBody = tb.CreateSolidBlock(box)

        Dim matrix As Matrix = tg.CreateMatrix()
        matrix.SetCoordinateSystem(
            corner,
            ax1.AsUnitVector().AsVector(),
            ax2.AsUnitVector().AsVector(),
            ax3.AsUnitVector().AsVector()
        )

        tb.Transform(boxSurface, matrix)

        Return AddGabarytFeature(inventorApp, oPartDoc, boxSurface)
    End Function

    ''' <summary>
    ''' Pseudo-gabaryt dla wałka: baza ortogonalna do osi wałka.
    ''' </summary>
    Public Function TryCreatePseudoGabarytForShaft(
    inventorApp As Application,
    body As SurfaceBody,
    axis As UnitVector,
    oPartDoc As PartDocument,
    ByRef gabarytFeature As NonParametricBaseFeature) As Boolean

        gabarytFeature = Nothing

        If inventorApp Is Nothing OrElse body Is Nothing OrElse axis Is Nothing Then Return False
        If oPartDoc Is Nothing Then Return False

        Dim tg As TransientGeometry = inventorApp.TransientGeometry

        Try
            Dim axisVector As Vector = axis.AsVector()

            ' A zero axis cannot give a frame, so the function returns before any division by zero
            ' in Normalize.
            If axisVector.Length = 0 Then Return False

            axisVector.Normalize()

            Dim referenceVector As Vector = tg.CreateVector(1, 0, 0)

            ' Uses world X as the helper direction unless the axis is within about 18 degrees of
            ' it (|cos| > 0.95), then Y, which keeps the cross product well conditioned. Example:
            ' for axis (1,0,0) the dot product is 1, so Y is chosen, localY = X × Y = (0,0,1) and
            ' localZ = X × localY = (0,-1,0).
            If Math.Abs(axisVector.DotProduct(referenceVector)) > 0.95 Then
                referenceVector = tg.CreateVector(0, 1, 0)
            End If

            Dim localY As Vector = axisVector.CrossProduct(referenceVector)

            ' Second fallback to world Z in case the chosen helper is still parallel to the axis.
            If localY.Length = 0 Then
                referenceVector = tg.CreateVector(0, 0, 1)
                localY = axisVector.CrossProduct(referenceVector)

                If localY.Length = 0 Then Return False
            End If

            localY.Normalize()

            ' Both inputs are unit length and perpendicular, so this is already a unit vector, and
            ' axis, localY and localZ form a right-handed orthonormal frame.
            Dim localZ As Vector = axisVector.CrossProduct(localY)

            If localZ.Length = 0 Then Return False

            localZ.Normalize()

            ' The world axis-aligned range box is projected instead of the body, so the result
            ' encloses that box and can be larger than the body itself.
            Dim rangeBox As Box = body.RangeBox

            If rangeBox Is Nothing Then Return False

            Dim minPoint As Point = rangeBox.MinPoint
            Dim maxPoint As Point = rangeBox.MaxPoint

            Dim corners As New List(Of Point) From {
            tg.CreatePoint(minPoint.X, minPoint.Y, minPoint.Z),
            tg.CreatePoint(maxPoint.X, minPoint.Y, minPoint.Z),
            tg.CreatePoint(minPoint.X, maxPoint.Y, minPoint.Z),
            tg.CreatePoint(maxPoint.X, maxPoint.Y, minPoint.Z),
            tg.CreatePoint(minPoint.X, minPoint.Y, maxPoint.Z),
            tg.CreatePoint(maxPoint.X, minPoint.Y, maxPoint.Z),
            tg.CreatePoint(minPoint.X, maxPoint.Y, maxPoint.Z),
            tg.CreatePoint(maxPoint.X, maxPoint.Y, maxPoint.Z)
        }

            Dim minA As Double = Double.PositiveInfinity
            Dim maxA As Double = Double.NegativeInfinity
            Dim minY As Double = Double.PositiveInfinity
            Dim maxY As Double = Double.NegativeInfinity
            Dim minZ As Double = Double.PositiveInfinity
            Dim maxZ As Double = Double.NegativeInfinity

            ' Projecting all eight corners onto the frame gives the box's extent along each local
            ' axis, because a box's extremes along any direction lie at its corners.
            For Each p As Point In corners

                Dim p0 As Vector = tg.CreateVector(p.X, p.Y, p.Z)

                Dim a As Double = p0.DotProduct(axisVector)
                Dim b As Double = p0.DotProduct(localY)
                Dim c As Double = p0.DotProduct(localZ)

                If a < minA Then minA = a
                If a > maxA Then maxA = a

                If b < minY Then minY = b
                If b > maxY Then maxY = b

                If c < minZ Then minZ = c
                If c > maxZ Then maxZ = c

            Next

            ' The 0.0001 minimum keeps a flat extent from producing a zero-thickness block.
            Dim sizeLongitudinal As Double = Math.Max(maxA - minA, 0.0001)
            Dim sizeY As Double = Math.Max(maxY - minY, 0.0001)
            Dim sizeZ As Double = Math.Max(maxZ - minZ, 0.0001)

            ' Converts the local minimum (minA, minY, minZ) back to world coordinates. Example:
            ' axis (1,0,0) with range box (0,0,0)-(10,2,3) gives a = 0..10, b = 0..3 and c =
            ' -2..0. The corner is then (0,-1,0)·(-2) = (0,2,0), with sizes 10, 3 and 2.
            Dim corner As Point = tg.CreatePoint(
            axisVector.X * minA + localY.X * minY + localZ.X * minZ,
            axisVector.Y * minA + localY.Y * minY + localZ.Y * minZ,
            axisVector.Z * minA + localY.Z * minY + localZ.Z * minZ
        )

            UsunGabaryt(oPartDoc)

            gabarytFeature = CreateBoxVisualFromBasis(
            inventorApp,
            sizeLongitudinal,
            sizeY,
            sizeZ,
            corner,
            axisVector,
            localY,
            localZ,
            oPartDoc)

            Return gabarytFeature IsNot Nothing

        Catch
            gabarytFeature = Nothing
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Dodaje gabaryt jako Non-Parametric Base Feature.
    ''' </summary>
    Private Function AddGabarytFeature(inventorApp As Inventor.Application, oPartDoc As PartDocument, boxSurface As SurfaceBody) As Inventor.NonParametricBaseFeature
        If inventorApp Is Nothing OrElse oPartDoc Is Nothing OrElse boxSurface Is Nothing Then Return Nothing

        ' Builds a definition, fills it with the single transient body and adds it to the part's
        ' non-parametric base features.
        Dim nonParametricFeatures As Inventor.NonParametricBaseFeatures = oPartDoc.ComponentDefinition.Features.NonParametricBaseFeatures
        Dim nonParametricBaseFeatureDefinition As NonParametricBaseFeatureDefinition = nonParametricFeatures.CreateDefinition()

        Dim gabarytCol As ObjectCollection = inventorApp.TransientObjects.CreateObjectCollection()
        gabarytCol.Add(boxSurface)
        nonParametricBaseFeatureDefinition.BRepEntities = gabarytCol

        ' The output type is set to the surface kind instead of solid.
        nonParametricBaseFeatureDefinition.OutputType = BaseFeatureOutputTypeEnum.kSurfaceType
        Dim gabarytFeature As NonParametricBaseFeature = nonParametricFeatures.AddByDefinition(nonParametricBaseFeatureDefinition)
        ' Names the feature so a later UsunGabaryt call finds and replaces it.
        gabarytFeature.Name = GabarytFeatureName

        ' Hides the feature's bodies so the box exists in the part without being shown.
        For Each body As SurfaceBody In gabarytFeature.SurfaceBodies
            body.Visible = False
        Next

        Return gabarytFeature
    End Function

End Module
