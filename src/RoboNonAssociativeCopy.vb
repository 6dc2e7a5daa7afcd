Imports Inventor

''' <summary>
''' Kopiuje bryły powierzchni źródłowych (z innych wystąpień złożenia) do części docelowej jako
''' nieparametryczne cechy bazowe, bez powiązania ze źródłem. ROBO HOLE rzutuje z nich otwory na
''' szkic części docelowej.
''' </summary>
Public Class RoboNonAssociativeCopy

    Private ReadOnly _app As Inventor.Application

    Public Sub New(app As Inventor.Application)
        _app = app
    End Sub

    Private Sub Log(text As String)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_NONASSOC_COPY_LOG, "robohole_copy_log.txt", "[NONASSOC] " & text, "ROBOHOLE")
    End Sub

    ''' <summary>
    ''' One copy per source body: the body is copied in assembly space, moved into the target part's
    ''' space and added hidden to the target part. The result maps each copy's body name
    ''' (namePrefix + number) to the source faces on that body; both registries get the copy too.
    ''' </summary>
    Public Function CopySurfaceBodiesList(sourceFaces As List(Of FaceProxy),
                                          targetOcc As ComponentOccurrence,
                                          namePrefix As String,
                                          bodiesByName As Dictionary(Of String, SurfaceBody),
                                          featuresByBodyName As Dictionary(Of String, NonParametricBaseFeature)) As Dictionary(Of String, List(Of FaceProxy))
        Dim result As New Dictionary(Of String, List(Of FaceProxy))(StringComparer.OrdinalIgnoreCase)
        If sourceFaces Is Nothing OrElse sourceFaces.Count = 0 OrElse targetOcc Is Nothing Then Return result
        Dim targetDef = TryCast(targetOcc.Definition, PartComponentDefinition)
        If targetDef Is Nothing Then Return result

        Dim toTarget As Matrix = targetOcc.Transformation.Copy()
        toTarget.Invert()
        Dim index = 0
        For Each group In GroupFacesByBody(sourceFaces)
            Try
                Dim copy As SurfaceBody = _app.TransientBRep.Copy(group.Key)
                _app.TransientBRep.Transform(copy, toTarget)
                Dim feature = AddBaseFeature(_app, targetDef, copy)
                index += 1
                Dim name = namePrefix & index.ToString(Globalization.CultureInfo.InvariantCulture)
                RegisterCopy(feature, name, False, group.Value, result, bodiesByName, featuresByBodyName)
                Log("COPY | body=" & name & " | faces=" & group.Value.Count.ToString())
            Catch ex As Exception
                Log("COPY ERROR | " & ex.Message)
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' The source faces grouped by the body they lie on, in the order first met.
    ''' </summary>
    Friend Shared Function GroupFacesByBody(sourceFaces As List(Of FaceProxy)) As List(Of KeyValuePair(Of SurfaceBody, List(Of FaceProxy)))
        Dim groups As New List(Of KeyValuePair(Of SurfaceBody, List(Of FaceProxy)))()
        For Each face In sourceFaces
            If face Is Nothing Then Continue For
            Dim body As SurfaceBody = face.SurfaceBody
            Dim found = groups.FindIndex(Function(g) g.Key Is body)
            If found < 0 Then
                groups.Add(New KeyValuePair(Of SurfaceBody, List(Of FaceProxy))(body, New List(Of FaceProxy) From {face}))
            Else
                groups(found).Value.Add(face)
            End If
        Next
        Return groups
    End Function

    ''' <summary>
    ''' A surface base feature of the body in the target part; an associative one follows its
    ''' source body (RoboAssociativeCopy).
    ''' </summary>
    Friend Shared Function AddBaseFeature(app As Inventor.Application, targetDef As PartComponentDefinition, body As Object,
                                          Optional isAssociative As Boolean = False) As NonParametricBaseFeature
        Dim features As NonParametricBaseFeatures = targetDef.Features.NonParametricBaseFeatures
        Dim definition As NonParametricBaseFeatureDefinition = features.CreateDefinition()
        Dim entities As ObjectCollection = app.TransientObjects.CreateObjectCollection()
        entities.Add(body)
        definition.BRepEntities = entities
        definition.OutputType = BaseFeatureOutputTypeEnum.kSurfaceType
        If isAssociative Then definition.IsAssociative = True
        Return features.AddByDefinition(definition)
    End Function

    ''' <summary>
    ''' Names the copy's body, shows or hides it, and enters it in the result (name → source faces)
    ''' and in both registries when given.
    ''' </summary>
    Friend Shared Sub RegisterCopy(feature As NonParametricBaseFeature, name As String, visible As Boolean, faces As List(Of FaceProxy),
                                   result As Dictionary(Of String, List(Of FaceProxy)),
                                   bodiesByName As Dictionary(Of String, SurfaceBody),
                                   featuresByBodyName As Dictionary(Of String, NonParametricBaseFeature))
        Dim copiedBody As SurfaceBody = feature.SurfaceBodies(1)
        copiedBody.Name = name
        copiedBody.Visible = visible
        result(name) = faces
        If bodiesByName IsNot Nothing Then bodiesByName(name) = copiedBody
        If featuresByBodyName IsNot Nothing Then featuresByBodyName(name) = feature
    End Sub

End Class
