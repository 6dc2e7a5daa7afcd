' Runs the export steps of a finished Inventor assembly build: PDFs and DXFs from drawing files, a
' copy of the DXFs into a sent folder, and STP files of the active document or its view
' representations. Each step creates its target folder under SelectedFolderPath and then does the
' Inventor work inside Task.Run. Progress goes to the labels through uiDispatcher.Invoke. After
' the PDFs are made, the run pauses and waits up to ten seconds for the user to answer through
' canContinueTcs. A missing answer, a negative answer or a cancellation ends the run with
' OperationCanceledException.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports System.Threading
Imports Inventor
Imports VB = Microsoft.VisualBasic

Partial Public Class ROBOEND
    Inherits System.Windows.Window
    Implements TeldenexWindow
    ''' <summary>
    ''' Methods below that take an activeDoc parameter hide this field inside their own bodies.
    ''' </summary>
    Private activeDoc As AssemblyDocument
    ''' <summary>
    ''' The buildStartTime parameters of the methods below hide this field in the same way.
    ''' </summary>
    Private buildStartTime As DateTime


#Region "Generowanie PDF Inventor"


    ' Wywoływana dla każdego dokumentu PDF
    Private Async Function GeneratePDFs(
    drawingDocuments As HashSet(Of String),
    buildStartTime As DateTime,
    token As CancellationToken) As Task

        ' The PDF folder must exist before the loop, because every export writes into it.
        Dim pdfpath As String = IO.Path.Combine(Me.SelectedFolderPath, RoboFolders.PdfName)
        If Not IO.Directory.Exists(pdfpath) Then IO.Directory.CreateDirectory(pdfpath)

        Dim total = drawingDocuments.Count
        Dim index = 0
        Dim processed As New List(Of String)

        Await Task.Run(Sub()
                           For Each filePath In drawingDocuments
                               ' index counts from 1, so the third drawing of ten shows "PDF: 3 z
                               ' 10: name".
                               index += 1
                               ' The copies are taken so that the lambda passed to Invoke reads
                               ' fixed values for this file.
                               Dim fileCopy = filePath
                               Dim i = index

                               uiDispatcher.Invoke(Sub() lblDetailProgress2.Text = $"PDF: {i} z {total}: {IO.Path.GetFileName(fileCopy)}")

                               ' Each drawing is opened in Inventor and handed to
                               ' _export.ExportPDF with the shared target folder.
                               _export.ExportPDF(InventorApp.Documents.Open(fileCopy), pdfpath)

                               processed.Add(fileCopy)

                               ' There is a one-second pause after every file, so ten drawings
                               ' take at least ten seconds.
                               Thread.Sleep(1000)
                           Next
                       End Sub, token)

        uiDispatcher.Invoke(Sub() lblDetailProgress2.Text = "Zakończono generowanie PDF.")

        ' Blokowanie interfejsu
        SetBusyState(False)
        SetWaitingForUserState(True)

        ' A new source is made on every call. RunContinuationsAsynchronously keeps the code that
        ' sets the answer from running the rest of this method inline.
        canContinueTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        ' The user's answer races a ten-second timer, and whichever finishes first wins.
        Dim completedTask = Await Task.WhenAny(canContinueTcs.Task, Task.Run(Sub() Thread.Sleep(10000)))

        Dim shouldContinue As Boolean = False
        ' The answer is read only when the user responded first. If the timer wins, shouldContinue
        ' stays False.
        If completedTask Is canContinueTcs.Task Then
            shouldContinue = Await canContinueTcs.Task
        End If
        SetWaitingForUserState(False)
        SetBusyState(True)

        ' A "no" answer, a timeout or a cancelled token all end the run here.
        If Not shouldContinue OrElse token.IsCancellationRequested Then
            Throw New OperationCanceledException(token)
        End If

        ' UsunNowo runs on the UI thread, and only after the user has confirmed that the run
        ' should continue.
        uiDispatcher.Invoke(Sub() UsunNowo())
    End Function
#End Region

#Region "Generowanie DXF Inventor"


    Private Async Function GenerateDXFs(
    drawingDocuments As HashSet(Of String),
    buildStartTime As DateTime,
    token As CancellationToken,
    Optional laserMode As Boolean = False) As Task

        ' In laser mode the shared result list is cleared first. It is cleared even when laser
        ' export is disabled and the method returns without exporting.
        If laserMode Then
            _generatedLaserDxfPaths.Clear()
            If Not IsLaserExportEnabled() Then Return
        End If

        ' Only sheet-metal filtering depends on the setting, and it applies only in laser mode.
        Dim onlySheetMetal As Boolean = laserMode AndAlso My.Settings.ROBOEND_LASER_TYLKO_BLACHY
        Dim dxfpath = IO.Path.Combine(Me.SelectedFolderPath, RoboFolders.DxfName)
        ' Laser output goes to the DXF\LASER subfolder, and ordinary output goes to DXF itself.
        Dim targetFolder = If(laserMode, IO.Path.Combine(dxfpath, "LASER"), dxfpath)
        Dim progressLabelPrefix = If(laserMode, "DXF LASER", "DXF")
        ' ExportDXF_WithIni writes into an existing folder, so DXF (and DXF\LASER) is made first.
        If Not IO.Directory.Exists(targetFolder) Then IO.Directory.CreateDirectory(targetFolder)

        Dim total = drawingDocuments.Count
        Dim index = 0
        Dim processed As New List(Of String)
        Dim exportedCount As Integer = 0
        Dim skippedCount As Integer = 0

        Await Task.Run(Sub()
                           For Each filePath As String In drawingDocuments
                               index += 1
                               Dim fileCopy = filePath
                               Dim i = index

                               uiDispatcher.Invoke(Sub() lblDetailProgress2.Text =
                                                   $"{progressLabelPrefix}: {i} z {total}: {IO.Path.GetFileName(fileCopy)}")

                               Dim openedDoc As DrawingDocument = InventorApp.Documents.Open(fileCopy)
                               ' TryGenerateLaserDxf decides for each drawing whether a laser DXF
                               ' is written. It adds the resulting paths to
                               ' _generatedLaserDxfPaths and returns False for a skipped drawing.
                               If onlySheetMetal Then
                                   If TryGenerateLaserDxf(openedDoc, targetFolder, _generatedLaserDxfPaths) Then
                                       exportedCount += 1
                                   Else
                                       skippedCount += 1
                                   End If
                               Else
                                   ' The full INI-driven export names its output after the drawing
                                   ' file name without its extension.
                                   _export.ExportDXF_WithIni(openedDoc, targetFolder, IO.Path.GetFileNameWithoutExtension(fileCopy))
                                   ' exportedCount is used only for the laser summary, so it is
                                   ' counted only in laser mode.
                                   If laserMode Then
                                       exportedCount += 1
                                   End If
                               End If

                               processed.Add(fileCopy)

                               Thread.Sleep(1000)
                           Next
                       End Sub, token)

        ' A summary is written only in laser mode, and in ordinary mode the label keeps the last
        ' per-file text. The checks run in order. For example, five drawings that were all skipped
        ' leave the list empty and exportedCount at 0 with skippedCount at 5, which gives "Brak
        ' blach". An empty input set, where index is 0, gives "Brak dokumentów".
        uiDispatcher.Invoke(Sub()
                                If laserMode Then
                                    If _generatedLaserDxfPaths.Count > 0 Then
                                        lblDetailProgress2.Text = $"Wygenerowano {_generatedLaserDxfPaths.Count} plików DXF LASER."
                                    ElseIf exportedCount > 0 Then
                                        lblDetailProgress2.Text = $"Wygenerowano {exportedCount} plików DXF LASER."
                                    ElseIf skippedCount > 0 Then
                                        lblDetailProgress2.Text = "Brak blach do eksportu DXF LASER."
                                    ElseIf index = 0 Then
                                        lblDetailProgress2.Text = "Brak dokumentów do eksportu DXF LASER."
                                    End If
                                End If
                            End Sub)

    End Function
#End Region

#Region "Kopiowanie plików DXF do folderu wysłane"

    ''' <summary>
    ''' Copies the .dxf files from the selected DXF folder into a DXF subfolder of wyslaneFolder.
    ''' </summary>
    Private Async Function CopyDxf(wyslaneFolder As String, buildStartTime As DateTime, token As CancellationToken) As Task
        Dim dxfpath = IO.Path.Combine(Me.SelectedFolderPath, RoboFolders.DxfName)
        Dim dxfWyslanedPath = IO.Path.Combine(wyslaneFolder, RoboFolders.DxfName)
        Try


            uiDispatcher.Invoke(Sub() lblDetailProgress4.Text = $"Pliki DXF {vbCrLf}Możesz iść na kawę :)")
            If Not IO.Directory.Exists(dxfWyslanedPath) Then
                IO.Directory.CreateDirectory(dxfWyslanedPath)
            End If

            ' This flag is read on the calling thread before the background copy starts, and it is
            ' passed on to CopySomeFiles.
            Dim sendLaserDxf As Boolean = ShouldGenerateLaserDxf()
            Await Task.Run(Sub()

                               ' Kopiowanie standardowych konstrukcji robocich
                               CopySomeFiles(dxfpath, dxfWyslanedPath, "*.dxf", token, sendLaserDxf)

                           End Sub, token)

            Await Task.Delay(500)

        Catch ex As Exception
            MessageBox.Show("Błąd podczas kopiowania plików DXF: " & ex.Message, "Błąd", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Function

#End Region

#Region "Generowanie pliku STP Bieżące"

    ''' <summary>
    ''' Writes one STP file, named after the active document, into the selected STP folder.
    ''' </summary>
    Private Async Function GenerateSTPCurrent(activeDoc As Document, buildStartTime As DateTime, token As CancellationToken) As Task
        Dim StpWyslanePath = IO.Path.Combine(Me.SelectedFolderPath, RoboFolders.StpName)


        If Not IO.Directory.Exists(StpWyslanePath) Then
            IO.Directory.CreateDirectory(StpWyslanePath)
        End If

        Dim fileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(activeDoc.FullFileName)
        uiDispatcher.Invoke(Sub() lblDetailProgress4.Text = $"STP{vbCrLf}Możesz iść na kawę :)")


        Await Task.Run(Sub()

                           ' Generowanie pliku STP
                           Thread.Sleep(2000)

                           Dim stpFilePath As String = IO.Path.Combine(StpWyslanePath, fileNameWithoutExtension & ".stp")

                           ' SetGemoButton is called with 54 and then with 24 before publishing,
                           ' and the same order is repeated in the _OTWARTE variant.
                           SetGemoButton(54)
                           SetGemoButton(24)
                           PublishAsSTPtoFile(stpFilePath)

                           Thread.Sleep(1000)

                       End Sub, token)


    End Function

    ''' <summary>
    ''' Works the same way as GenerateSTPCurrent, but adds the _OTWARTE suffix to the name, so
    ''' "Rama.iam" becomes "Rama_OTWARTE.stp".
    ''' </summary>
    Private Async Function GenerateSTPCurrentOTWARTE(activeDoc As Document, buildStartTime As DateTime, token As CancellationToken) As Task
        Dim StpWyslanePath = IO.Path.Combine(Me.SelectedFolderPath, RoboFolders.StpName)


        If Not IO.Directory.Exists(StpWyslanePath) Then
            IO.Directory.CreateDirectory(StpWyslanePath)
        End If

        Dim fileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(activeDoc.FullFileName) & "_OTWARTE"
        uiDispatcher.Invoke(Sub() lblDetailProgress4.Text = $"{fileNameWithoutExtension} STP{vbCrLf}Możesz iść na kawę :)")

        Await Task.Run(Sub()

                           ' Generowanie pliku STP
                           Thread.Sleep(2000)

                           Dim stpFilePath As String = IO.Path.Combine(StpWyslanePath, fileNameWithoutExtension & ".stp")

                           SetGemoButton(54)
                           SetGemoButton(24)
                           PublishAsSTPtoFile(stpFilePath)

                           Thread.Sleep(1000)

                       End Sub, token)


    End Function
#End Region

#Region "Generowanie pliku STP Wszystkie reprezentacje widoku"
    ''' <summary>
    ''' Makes sure the STP folder exists, then passes the export of matching view representations to
    ''' GenerateSTPForViewReps with Nothing as its fourth argument.
    ''' </summary>
    Private Async Function GenerateSTPFromViewRepsToSTPFolder(activeDoc As AssemblyDocument, keyword As String, buildStartTime As DateTime, token As CancellationToken) As Task

        Dim stpWyslanePath = IO.Path.Combine(Me.SelectedFolderPath, RoboFolders.StpName)
        If Not IO.Directory.Exists(stpWyslanePath) Then
            IO.Directory.CreateDirectory(stpWyslanePath)
        End If

        Await GenerateSTPForViewReps(activeDoc, stpWyslanePath, keyword, Nothing, buildStartTime, token)

    End Function

#End Region


End Class
