Imports Inventor

''' <summary>
''' Kopiuje bryły powierzchni źródłowych do części docelowej jako nieparametryczne cechy bazowe
''' powiązane ze źródłem: kopia podąża za zmianami bryły źródłowej. Cecha powstaje w edycji
''' wystąpienia docelowego w złożeniu.
''' </summary>
Public Class RoboAssociativeCopy

    Private ReadOnly _app As Inventor.Application

    Public Sub New(app As Inventor.Application)
        _app = app
    End Sub

    Private Sub Log(text As String)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_ASSOC_COPY_LOG, "robohole_copy_log.txt", "[ASSOC] " & text, "ROBOHOLE")
    End Sub

    ''' <summary>
    ''' One associative copy per source body, named namePrefix + number; the result maps each copy's
    ''' body name to the source faces on that body, and both registries get the copy. Copies are
    ''' hidden unless showCopies.
    ''' </summary>
    Public Function CopySurfaceBodiesList_Associative(sourceFaces As List(Of FaceProxy),
                                                      targetOcc As ComponentOccurrence,
                                                      namePrefix As String,
                                                      showCopies As Boolean,
                                                      bodiesByName As Dictionary(Of String, SurfaceBody),
                                                      featuresByBodyName As Dictionary(Of String, NonParametricBaseFeature)) As Dictionary(Of String, List(Of FaceProxy))
        Dim result As New Dictionary(Of String, List(Of FaceProxy))(StringComparer.OrdinalIgnoreCase)
        If sourceFaces Is Nothing OrElse sourceFaces.Count = 0 OrElse targetOcc Is Nothing Then Return result
        Dim targetDef = TryCast(targetOcc.Definition, PartComponentDefinition)
        If targetDef Is Nothing Then Return result

        Dim index = 0
        targetOcc.Edit()
        Try
            For Each group In RoboNonAssociativeCopy.GroupFacesByBody(sourceFaces)
                Try
                    Dim feature = RoboNonAssociativeCopy.AddBaseFeature(_app, targetDef, group.Key, isAssociative:=True)
                    index += 1
                    Dim name = namePrefix & index.ToString(Globalization.CultureInfo.InvariantCulture)
                    RoboNonAssociativeCopy.RegisterCopy(feature, name, showCopies, group.Value, result, bodiesByName, featuresByBodyName)
                    Log("COPY | body=" & name & " | faces=" & group.Value.Count.ToString())
                Catch ex As Exception
                    Log("COPY ERROR | " & ex.Message)
                End Try
            Next
        Finally
            targetOcc.ExitEdit(ExitTypeEnum.kExitToParent)
        End Try
        Return result
    End Function

End Class
