Imports Inventor

''' <summary>
''' ROBO NATIVE on the active part: runs RoboNativeEngine once. With SkipPreviouslyConverted a
''' part whose last run converted everything (its document mark says SUCCESS) is left alone.
''' </summary>
Public Class RoboNativeRunner

    Private ReadOnly _app As Inventor.Application

    Public Property SkipPreviouslyConverted As Boolean

    Public Sub New(app As Inventor.Application)
        _app = app
    End Sub

    Public Function RunActive(Optional options As RoboNativeOptions = Nothing) As RoboNativeResult
        Dim doc = TryCast(_app.ActiveDocument, PartDocument)
        If doc Is Nothing Then Throw New InvalidOperationException("Aktywny dokument musi byc czescia (IPT).")

        If SkipPreviouslyConverted AndAlso RoboNativeEngine.ReadDocumentMarkStatus(doc) = "SUCCESS" Then
            Dim skipped As New RoboNativeResult() With {.Status = "NO_CHANGE"}
            _app.StatusBarText = "ROBONATIVE: dokument zostal juz przekonwertowany."
            Return skipped
        End If

        Dim result = New RoboNativeEngine(_app).Run(doc, options)
        ' An ERROR run converted nothing; its messages go to the caller.
        If result.Status = "ERROR" Then Throw New InvalidOperationException(String.Join(vbCrLf, result.Errors))
        Return result
    End Function

End Class
