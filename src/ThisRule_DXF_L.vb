' Gates LASER DXF export on a licensed feature and a user setting, and runs the export for the
' active drawing. Start checks, in order: export allowed, active document is a drawing, drawing
' saved, drawing contains only part views. It then builds the output folder under the active
' project's workspace and hands the drawing to ExportHelper. Each outcome is reported as a
' coloured message through a start/stop pair on the spinner: amber for skipped, red for errors,
' green for success.
Imports System.IO
Imports Inventor
Imports Color = System.Windows.Media.Color

Module RoboLaserAccess
    Public Function HasLicense() As Boolean
        Return LicenseCacheManager.IsFeatureActive("ROBOEXTRAS_DRAW")
    End Function

    ''' <summary>
    ''' Returns False quietly; EnsureCanExport checks the same two conditions but throws, testing
    ''' the license before the setting.
    ''' </summary>
    Public Function CanExport() As Boolean
        Return HasLicense() AndAlso My.Settings.ROBO_PDF_DXF_GENERUJ_LASER
    End Function

    Public Sub EnsureCanExport()
        If Not HasLicense() Then
            Throw New InvalidOperationException("Eksport LASER wymaga aktywnej licencji ROBO EXTRAS DRAW.")
        End If

        If Not My.Settings.ROBO_PDF_DXF_GENERUJ_LASER Then
            Throw New InvalidOperationException("Obsługa DXF LASER 1:1 jest wyłączona w ustawieniach.")
        End If
    End Sub

    ''' <summary>
    ''' True only when at least one view references a part and no view references anything else.
    ''' Views without a descriptor are skipped, and a Nothing referenced document counts as
    ''' "anything else". A drawing with no usable views, or any exception while walking the sheets,
    ''' gives False.
    ''' </summary>
    Public Function IsPartDrawing(drawing As DrawingDocument) As Boolean
        If drawing Is Nothing Then Return False

        Dim foundAnyPartView As Boolean = False

        Try
            For Each sheet As Sheet In drawing.Sheets
                For Each view As DrawingView In sheet.DrawingViews
                    Dim descriptor As DocumentDescriptor = view.ReferencedDocumentDescriptor
                    If descriptor Is Nothing Then Continue For

                    Dim referencedDoc As Document = descriptor.ReferencedDocument

                    If TypeOf referencedDoc Is PartDocument Then
                        foundAnyPartView = True
                    Else
                        Return False
                    End If
                Next
            Next
        Catch
            Return False
        End Try

        Return foundAnyPartView
    End Function
End Module

Public Class ThisRule_DXF_LASER
    Private ReadOnly _invApp As Application
    Private ReadOnly _exporterHelper As ExportHelper
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow

    Public Sub New(app As Application)
        _invApp = app
        _exporterHelper = New ExportHelper(_invApp)
    End Sub

    Public Sub Start()
        If Not CanExport() Then
            ' Every early exit starts and immediately stops the spinner, so the user still sees a
            ' coloured message.
            spinnerManager.StartForInventor(_invApp, "Eksport LASER niedostępny...")
            spinnerManager.StopForInventor(Color.FromRgb(255, 180, 0), "LASER wymaga licencji ROBO EXTRAS DRAW i włączenia w ustawieniach.")
            Return
        End If

        Dim drawingDoc As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        If drawingDoc Is Nothing Then
            spinnerManager.StartForInventor(_invApp, "Nieprawidłowy typ dokumentu...")
            spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Otwarty dokument nie jest rysunkiem")
            Return
        End If

        ' An unsaved drawing has no FullFileName, and the output base name is derived from it.
        If String.IsNullOrWhiteSpace(drawingDoc.FullFileName) Then
            spinnerManager.StartForInventor(_invApp, "Brak zapisanej ścieżki...")
            spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Najpierw zapisz rysunek")
            Return
        End If

        Try
            spinnerManager.StartForInventor(_invApp, "Generowanie DXF LASER 1:1...")

            If Not IsPartDrawing(drawingDoc) Then
                spinnerManager.StopForInventor(Color.FromRgb(255, 180, 0), "Pominięto LASER: wymagany rysunek wyłącznie części IPT.")
                Return
            End If

            ' Output goes to workspace\<DxfName>\LASER. CreateDirectory does nothing if the folder
            ' exists. A drawing saved as Plate.idw is exported with the base name "Plate_L".
            Dim workspacePath As String = _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
            Dim baseName As String = IO.Path.GetFileNameWithoutExtension(drawingDoc.FullFileName)

            Dim folder As String = IO.Path.Combine(workspacePath, RoboFolders.DxfName, "LASER")
            IO.Directory.CreateDirectory(folder)

            _exporterHelper.ExportDXF_Laser(drawingDoc, folder, baseName & "_L")

            spinnerManager.StopForInventor(Color.FromRgb(0, 180, 0), "Utworzono DXF LASER 1:1")

        Catch ex As Exception
            ' Any failure inside the Try, including the workspace lookup, is shown as a red
            ' message and not rethrown.
            spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Błąd eksportu LASER: " & ex.Message)
        End Try
    End Sub
End Class
