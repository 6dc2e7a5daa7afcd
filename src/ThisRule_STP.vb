' Exports the active part or assembly to a STEP file in a folder under the active project's
' workspace and reports the outcome through one shared spinner. Start checks the document first
' and rejects a missing document or any type other than part or assembly. It then starts the
' spinner, pauses briefly while pumping messages, and calls EksportujStep. Every branch that
' starts the spinner also stops it, with a red or green colour and a final message.
Imports Inventor
Imports System.IO
Imports System.Threading

Public Class ThisRule_STP
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _exportHelper As ExportHelper

    ' --- Nowa wspólna instancja spinnera ---
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow

    Public Sub New(app As Inventor.Application)
        _inventor = app
        _exportHelper = New ExportHelper(_inventor)
    End Sub

    Public Sub Start()
        Dim invApp As Inventor.Application = _inventor
        Dim doc As Inventor.Document = invApp.ActiveDocument

        ' With no document, the spinner is started only so that StopForInventor can show the red
        ' message.
        If doc Is Nothing Then
            ' startujemy na chwile, żeby pokazać użytkownikowi
            spinnerManager.StartForInventor(_inventor, "Brak aktywnego dokumentu...")
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Brak aktywnego dokumentu")
            Exit Sub
        End If

        ' Drawings and every other document type are rejected here.
        If doc.DocumentType <> DocumentTypeEnum.kAssemblyDocumentObject AndAlso
       doc.DocumentType <> DocumentTypeEnum.kPartDocumentObject Then
            spinnerManager.StartForInventor(_inventor, "Nieprawidłowy dokument...")
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Tylko dla części lub złożeń")
            Exit Sub
        End If

        spinnerManager.StartForInventor(_inventor, "Generowanie pliku STEP...")
        ' The short pause lets the spinner appear on screen before the blocking export begins.
        DoSpinnerFriendlyDelay(300)

        ' Any exception from the export is caught and shown in red, and Start does not rethrow it.
        Try
            EksportujStep(doc)
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0), "Zakończono pomyślnie")
        Catch ex As Exception
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd eksportu STEP: " & ex.Message)
        End Try
    End Sub

    Private Sub EksportujStep(doc As Inventor.Document)
        ' Kontynuacja logiki exportu (folder w przestrzeni roboczej projektu)
        Dim wsPath As String = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
        ' The output folder is the workspace path joined with RoboFolders.StpName and is created
        ' if it is missing; the output file takes the document's file name without its extension.
        Dim outFolder As String = System.IO.Path.Combine(wsPath, RoboFolders.StpName)
        If Not Directory.Exists(outFolder) Then Directory.CreateDirectory(outFolder)
        _exportHelper.ExportSTP(doc, outFolder, System.IO.Path.GetFileNameWithoutExtension(doc.FullFileName))
    End Sub

    ''' <summary>
    ''' Pauza, w trakcie której spinner na Inventor Status Bar się kręci (udaje pracę)
    ''' </summary>
    Private Sub DoSpinnerFriendlyDelay(ms As Integer)
        ' The loop pumps the message queue about every 10 ms until the time has passed, so 300 ms
        ' gives roughly 30 passes while the interface stays responsive.
        Dim sw As New Stopwatch()
        sw.Start()
        While sw.ElapsedMilliseconds < ms
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

End Class
