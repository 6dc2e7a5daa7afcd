Imports Inventor

''' <summary>
''' Wykrywa ściany grawerów (napisy, logo) na korpusie: ściany utworzone przez Emboss albo przez
''' wyciągnięcie profilu szkicu z polem tekstowym. Ostatnio utworzony detektor jest dostępny jako
''' Current, z którego korzysta KonturProcessor przy wyborze ściany konturu.
''' </summary>
Public Class GrawerDetector

    Public Shared Property Current As GrawerDetector

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _textFaceKeys As New HashSet(Of Long)

    Public Sub New(app As Inventor.Application)
        _inventor = app
        Current = Me
    End Sub

    ''' <summary>
    ''' Zapamiętuje ściany grawerów korpusu; poprzedni wynik skanowania jest zastępowany.
    ''' </summary>
    Public Sub ScanBodyForTextFaces(body As SurfaceBody)
        _textFaceKeys.Clear()
        If body Is Nothing Then Exit Sub

        For Each oFace As Face In body.Faces
            Try
                If CzyScianaGraweru(oFace) Then _textFaceKeys.Add(CLng(oFace.TransientKey))
            Catch
            End Try
        Next

        RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_GRAWER_LOG, "ROBO_GRAWER_log.txt", "GRAWER SCAN | faces=" & body.Faces.Count & " | textFaces=" & _textFaceKeys.Count, "ROBODRAW")
    End Sub

    Public Function IsAnyTextFace(face As Face) As Boolean
        If face Is Nothing OrElse _textFaceKeys.Count = 0 Then Return False
        Return _textFaceKeys.Contains(CLng(face.TransientKey))
    End Function

    Private Shared Function CzyScianaGraweru(face As Face) As Boolean
        Dim feature As Object = face.CreatedByFeature
        If feature Is Nothing Then Return False
        If feature.Type = ObjectTypeEnum.kEmbossFeatureObject Then Return True

        ' Wyciągnięcie (lub wycięcie) profilu ze szkicu zawierającego tekst też jest grawerem.
        Try
            Dim sketch As Object = feature.Definition.Profile.Parent
            Return sketch IsNot Nothing AndAlso sketch.TextBoxes.Count > 0
        Catch
            Return False
        End Try
    End Function

End Class
