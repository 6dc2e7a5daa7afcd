' Saves a PNG image of the active view. `Start` builds the path from the workspace, shows progress
' and reports the result. `SaveImage` lets callers choose the folder and file name instead. Both
' go through `SaveImageInternal`, which switches to the "Prezentacja" scheme with a one-color
' background, hides the 3D indicator, fits the camera and writes a 1300×800 bitmap, then puts the
' indicator, scheme and background back in a Finally block.
Imports Inventor
Imports System.IO
Imports System.Windows.Forms
Imports Color = System.Windows.Media.Color

Public Class ThisRule_IMAGE
    Private ReadOnly _invApp As Inventor.Application
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow()

    Public Sub New(ByVal app As Inventor.Application)
        _invApp = app
    End Sub

    Public Sub Start()


        ' Używamy ActiveEditDocument, aby poprawnie obsłużyć edycję w kontekście złożenia
        Dim doc = _invApp.ActiveEditDocument
        If doc Is Nothing Then Return
        ' For a document `Plate.ipt`, this yields `<workspace>\JPG\Plate_VIEW.png`;
        ' `SciezkaObrazu` also creates the JPG folder if it is missing.
        Dim full = SciezkaObrazu(doc)
        Dim file = IO.Path.GetFileName(full)

        ' `ok` is set only after the save returns, so the Finally block shows green on success and
        ' red on any exception.
        Dim ok As Boolean = False
        Dim err As String = Nothing

        Try
            spinnerManager.StartForInventor(_invApp, "Zapisywanie obrazu widoku aktywnego dokumentu...")
            spinnerManager.UpdateStatus("Przygotowywanie eksportu: " & file)
            SaveImageInternal(full)
            ok = True
        Catch ex As Exception
            err = ex.Message
        Finally
            If ok Then
                spinnerManager.StopForInventor(Color.FromRgb(0, 180, 0), "Obraz zapisany poprawnie:" & vbCrLf & full)
            Else
                spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Błąd podczas zapisu obrazu." & If(String.IsNullOrEmpty(err), "", vbCrLf & err))
                ' The message box appears only when an exception message was captured.
                If Not String.IsNullOrEmpty(err) Then
                    MessageBox.Show("Nie udało się zapisać obrazu:" & vbCrLf & err,
                                    "LORBETOR IMAGE - błąd", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End Try
    End Sub

    ' ----------------- facade używane przez dynamic forms ---------------
    Public Sub SaveImage(ByVal outputFolder As String, ByVal fileName As String)
        ' Creates the folder if it is missing; an existing file with the same name is deleted by
        ' the worker before saving.
        Directory.CreateDirectory(outputFolder)
        SaveImageInternal(IO.Path.Combine(outputFolder, fileName))
    End Sub

    Private Function SciezkaObrazu(doc As Document) As String
        Dim ws = _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Dim outDir = IO.Path.Combine(ws, "JPG")
        Directory.CreateDirectory(outDir)
        Dim file = IO.Path.GetFileNameWithoutExtension(doc.FullFileName) & "_VIEW.png"
        Return IO.Path.Combine(outDir, file)
    End Function

    ' ----------------- common worker ------------------------------------
    Private Sub SaveImageInternal(ByVal fullPath As String)
        Dim activeView As Inventor.View = _invApp.ActiveView
        ' The scheme name and background are read before anything changes so the Finally block can
        ' restore them.
        Dim previousScheme As String = _invApp.ActiveColorScheme.Name
        Dim previousBackground As BackgroundTypeEnum = _invApp.ColorSchemes.BackgroundType
        If IO.File.Exists(fullPath) Then IO.File.Delete(fullPath)

        ' The comparison is case-sensitive; when "Prezentacja" is already active, neither the
        ' scheme nor the background is touched.
        If previousScheme <> "Prezentacja" Then
            _invApp.ColorSchemes("Prezentacja").Activate()
            _invApp.ColorSchemes.BackgroundType = BackgroundTypeEnum.kOneColorBackgroundType
        End If

        Dim indicatorState As Boolean = _invApp.DisplayOptions.Show3DIndicator
        If indicatorState Then _invApp.DisplayOptions.Show3DIndicator = False

        Try
            With activeView.Camera
                ' The view is fitted and the camera applied before capture, so the saved image
                ' shows the whole model.
                .Fit() : .Apply()
                .SaveAsBitmap(fullPath, 1300, 800)
            End With
        Finally
            If indicatorState Then _invApp.DisplayOptions.Show3DIndicator = True

            ' Reactivates the previous scheme by name and resets the background, even when nothing
            ' was switched above.
            _invApp.ColorSchemes(previousScheme).Activate()
            _invApp.ColorSchemes.BackgroundType = previousBackground
        End Try
    End Sub
End Class
