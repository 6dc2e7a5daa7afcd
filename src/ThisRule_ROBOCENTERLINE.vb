' Applies one fixed set of automated centerline options to every view of a drawing and can save
' the drawing afterwards. Start first checks that the active document is a drawing, and always
' asks for a save. ApplyToDocument can also be called directly; it saves only when saveAfter is
' True. Application.SilentOperation is switched on for the run and restored to its previous value
' in Finally.
Imports Inventor

Public Class ThisRule_ROBOCENTERLINE

    Private ReadOnly _invApp As Application

    Public Sub New(app As Application)
        _invApp = app
    End Sub

    Public Sub Start()
        If _invApp Is Nothing Then Exit Sub

        Dim oDoc As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        If oDoc Is Nothing Then
            MsgBox("Otwarty dokument nie jest rysunkiem.", MsgBoxStyle.Critical, "ROBO CENTERLINE")
            Exit Sub
        End If

        ApplyToDocument(oDoc, saveAfter:=True)
    End Sub

    Public Sub ApplyToDocument(oDoc As DrawingDocument, Optional saveAfter As Boolean = False)
        If _invApp Is Nothing OrElse oDoc Is Nothing Then Exit Sub

        Dim oldSilent As Boolean = _invApp.SilentOperation

        Try
            _invApp.SilentOperation = True

            ' The settings object is taken from the drawing's own settings, configured once, and
            ' then pushed to each view.
            Dim ctSet As AutomatedCenterlineSettings = oDoc.DrawingSettings.AutomatedCenterlineSettings
            ConfigureSettings(ctSet)

            Dim sheet As Sheet
            For Each sheet In oDoc.Sheets
                Dim view As DrawingView
                For Each view In sheet.DrawingViews
                    ' Per-view failures are swallowed, so a view that rejects the settings does
                    ' not stop the remaining views and sheets.
                    Try
                        view.SetAutomatedCenterlineSettings(ctSet)
                    Catch
                        ' ignore: filtr/blokada pewnego typu widoku
                    End Try
                Next
            Next

            ' The save runs inside the Try, so SilentOperation is restored even if saving throws.
            If saveAfter Then
                RoboSaveProxy.SaveOnly(oDoc)
            End If

        Finally
            _invApp.SilentOperation = oldSilent
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is read back here: every option is overwritten with the fixed value below.
    ''' </summary>
    Private Sub ConfigureSettings(settings As AutomatedCenterlineSettings)
        If settings Is Nothing Then Exit Sub

        ' SAME USTAWIENIA JAK W ROBOCENTERLINE.BAS
        settings.ApplyToBends = False
        settings.ApplyToCircularPatterns = True
        settings.ApplyToCylinders = True
        settings.ApplyToFillets = False
        settings.ApplyToHoles = True
        settings.ApplyToPunches = False
        settings.ApplyToRectangularPatterns = False
        settings.ApplyToRevolutions = True
        settings.ApplyToSketches = False
        settings.ApplyToWorkFeatures = False

        ' projekcje osi
        settings.ProjectionNormalAxis = True
        settings.ProjectionParallelAxis = True
    End Sub
End Class
