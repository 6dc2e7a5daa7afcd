' Builds the export files of an Inventor assembly. It writes a STEP file for each design view
' representation whose name contains a keyword, a map picture for each drawing in the project's
' drawings folder, or one picture of the assembly when that folder has no drawings. Slow Inventor
' work runs inside Task.Run, and progress goes to lblDetailProgress4 through uiDispatcher. Where
' the code switches representations, it remembers the active one first and switches back
' afterwards. The module's helper opens each drawing, saves a fitted 1300×800 bitmap of it and
' closes it unless its path is in the set of files the user had open.
Imports System.Drawing.Imaging
Imports Inventor
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Threading
Imports System.Windows.Interop

Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports Newtonsoft.Json
Imports System.Runtime
Imports System.Security.Cryptography
Imports System.Threading.Tasks
Imports System.IO.Compression
Imports System.Windows.Threading

Partial Public Class ROBOEND
    Inherits System.Windows.Window

    Implements TeldenexWindow

    ''' <summary>
    ''' Activates each matching representation in turn on a background task and exports a STEP file
    ''' named after the assembly and the representation. One failing representation is recorded and
    ''' the loop moves on to the next. At the end the representation active at the start is
    ''' restored.
    ''' </summary>
    Private Async Function GenerateSTPForViewReps(ByVal activeDoc As AssemblyDocument,
                                            ByVal wyslaneFolder As String,
                                            ByVal keyword As String,
                                            Optional subfolderName As String = Nothing,
                                            Optional ByVal buildStartTime As Date = Nothing,
                                            Optional ByVal token As CancellationToken = Nothing) As Task

        Dim repMgr As RepresentationsManager = activeDoc.ComponentDefinition.RepresentationsManager
        Dim designViewReps As DesignViewRepresentations = repMgr.DesignViewRepresentations
        Dim repAktywny As DesignViewRepresentation = repMgr.ActiveDesignViewRepresentation
        Dim originalRepName As String = ""

        ' The active representation is found by reference. If its name can't be read, the value
        ' "[UNKNOWN]" is stored instead, and because that is not empty the restore step below
        ' still runs with it.
        For Each rep As DesignViewRepresentation In designViewReps
            If rep Is repAktywny Then
                Try
                    originalRepName = rep.Name
                Catch
                    originalRepName = "[UNKNOWN]"
                End Try
                Exit For
            End If
        Next

        Dim baseTargetFolder As String = wyslaneFolder
        ' For example, a subfolderName of "STP" puts the files in wyslaneFolder\STP; a null or
        ' empty one uses wyslaneFolder itself.
        If Not String.IsNullOrEmpty(subfolderName) Then
            baseTargetFolder = System.IO.Path.Combine(wyslaneFolder, subfolderName)
        End If

        If Not Directory.Exists(baseTargetFolder) Then
            Directory.CreateDirectory(baseTargetFolder)
        End If

        ' The match is a case-insensitive substring test, so the keyword "stp" matches
        ' "Widok_STP_1". An empty keyword gives index 0, so every representation matches.
        Dim validRepresentations As List(Of DesignViewRepresentation) = designViewReps.Cast(Of DesignViewRepresentation)().Where(Function(drep) drep.Name.IndexOf(keyword, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        Dim totalCount As Integer = validRepresentations.Count
        Dim exportedCount As Integer = 0
        Dim failedReps As New List(Of String)

        Dim baseName As String = System.IO.Path.GetFileNameWithoutExtension(activeDoc.FullFileName)
        Await Task.Run(Sub()
                           For Each rep In validRepresentations
                               token.ThrowIfCancellationRequested()
                               Dim repName As String = rep.Name
                               ' Each earlier representation either counted as exported or landed
                               ' in failedReps. So after 2 exports and 1 failure, the label shows
                               ' item 4.
                               Dim i = exportedCount + failedReps.Count + 1
                               uiDispatcher.Invoke(Sub() lblDetailProgress4.Text = $"STP {i} z {totalCount}: {repName}")
                               Try
                                   rep.Activate()
                                   activeDoc.Update2(True)
                                   ' Each character that is invalid in a file name becomes an
                                   ' underscore, so "Widok:A/B" gives the file baseName_Widok_A_B.
                                   Dim safeName = String.Concat(repName.Select(Function(c) If(System.IO.Path.GetInvalidFileNameChars().Contains(c), "_"c, c)))
                                   _export.ExportSTP(activeDoc, baseTargetFolder, baseName & "_" & safeName)
                                   exportedCount += 1
                               Catch ex As Exception
                                   ' Cancellation is not caught here: ThrowIfCancellationRequested
                                   ' escapes Task.Run and the Await. In that case the restore and
                                   ' the summary below are skipped.
                                   failedReps.Add(repName & ": " & ex.Message)
                               End Try
                           Next
                       End Sub, token)

        If Not String.IsNullOrEmpty(originalRepName) Then
            ActivateDesignViewRepresentation(activeDoc, originalRepName)
            activeDoc.Update2(True)
        End If

        ' Shows a summary such as "STP reprezentacji: 3 z 4", followed by one line per failure
        ' with its message.
        uiDispatcher.Invoke(Sub()
                                lblDetailProgress4.Text = $"STP reprezentacji: {exportedCount} z {totalCount}" &
                                    If(failedReps.Count > 0, vbCrLf & String.Join(vbCrLf, failedReps), "")
                            End Sub)

    End Function

    ''' <summary>
    ''' Chooses a branch by the number of .idw files at the top level of the drawings folder,
    ''' ignoring names that start with "~". With no drawings it saves one picture of the assembly.
    ''' Otherwise it saves one picture per drawing through ZapiszMapeRysunku.
    ''' </summary>
    Private Async Function GenerateMap(ByVal activeDoc As AssemblyDocument, ByVal wyslaneFolder As String, buildStartTime As Date, ByVal token As CancellationToken, otwarteUzytkownika As HashSet(Of String)) As Task

        uiDispatcher.Invoke(Sub()
                                lblDetailProgress4.Text = $"MAPA{vbCrLf}Możesz iść na kawę :)"
                            End Sub, DispatcherPriority.Background)

        Dim workspacePath As String = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Dim drawingsFolder As String = System.IO.Path.Combine(workspacePath, RoboFolders.DrawingsName)
        ' The map folder lives under wyslaneFolder when one is given, otherwise under the
        ' workspace. GenerateJPG picks the same place when isMapExport is True.
        Dim mapFolder As String = If(String.IsNullOrEmpty(wyslaneFolder), System.IO.Path.Combine(workspacePath, RoboFolders.MapName), System.IO.Path.Combine(wyslaneFolder, RoboFolders.MapName))
        Dim idwFiles As List(Of FileInfo) = New DirectoryInfo(drawingsFolder).GetFiles("*.idw", SearchOption.TopDirectoryOnly).Where(Function(f) Not f.Name.StartsWith("~")).ToList()
        Dim totalCount As Integer = idwFiles.Count
        Dim doneCount As Integer = 0
        Dim failedFiles As New List(Of String)

        If totalCount = 0 Then
            Dim repMgr As RepresentationsManager = activeDoc.ComponentDefinition.RepresentationsManager
            Dim designViewReps As DesignViewRepresentations = repMgr.DesignViewRepresentations
            ' The first representation whose upper-cased name contains "MAPA" is used. If there is
            ' none, the picture shows whatever representation is already active.
            Dim mapRep As DesignViewRepresentation = designViewReps.Cast(Of DesignViewRepresentation)().FirstOrDefault(Function(r) r.Name.ToUpper().Contains("MAPA"))
            Dim originalRepName As String = repMgr.ActiveDesignViewRepresentation.Name

            If mapRep IsNot Nothing Then
                mapRep.Activate()
                activeDoc.Update2(True)
            End If

            ' With isMapExport True, the picture is saved as baseName_MAPA.png in the same map
            ' folder.
            Await GenerateJPG(activeDoc, RoboFolders.MapName, wyslaneFolder, buildStartTime, token, True)

            ' Errors while restoring the representation are swallowed, so the export still
            ' finishes.
            Try
                ActivateDesignViewRepresentation(activeDoc, originalRepName)
                activeDoc.Update2(True)
            Catch
            End Try
        Else
            If Not Directory.Exists(mapFolder) Then
                Directory.CreateDirectory(mapFolder)
            End If

            Await Task.Run(Sub()
                               For Each idw In idwFiles
                                   token.ThrowIfCancellationRequested()
                                   Dim idwCopy = idw
                                   ' The position is derived from the done and failed counts, as
                                   ' in the STEP loop; idwCopy gives the dispatcher lambda its own
                                   ' reference.
                                   uiDispatcher.Invoke(Sub() lblDetailProgress4.Text = $"MAPA {doneCount + failedFiles.Count + 1} z {totalCount}: {idwCopy.Name}")
                                   Try
                                       ROBOENDMapa.ZapiszMapeRysunku(_inventor, idw, mapFolder, otwarteUzytkownika)
                                       doneCount += 1
                                   Catch ex As Exception
                                       failedFiles.Add(idw.Name & ": " & ex.Message)
                                   End Try
                               Next
                           End Sub, token)

            ' Every drawing either raises doneCount or adds a failure, so in practice the warning
            ' appears whenever any drawing failed. It lists each failure together with its
            ' message.
            If doneCount < totalCount OrElse failedFiles.Count > 0 Then
                Dim msg As String = String.Format("⚠️ Wygenerowano tylko {0} z {1} plików MAPA.", doneCount, totalCount)
                If failedFiles.Count > 0 Then
                    msg = msg & vbCrLf & "Problematyczne pliki:" & vbCrLf & String.Join(vbCrLf, failedFiles)
                End If
                System.Windows.MessageBox.Show(msg, "Niepełny eksport MAPA", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            End If
        End If

    End Function

    ''' <summary>
    ''' Saves a 1300×800 bitmap of the document's active view, with the camera fitted to the whole
    ''' model. The file is named baseName_VIEW.png, or baseName_MAPA.png for the map.
    ''' </summary>
    Private Async Function GenerateJPG(ByVal activeDoc As Document,
                                 ByVal folderName As String,
                                 ByVal wyslaneFolder As String,
                                 ByVal buildStartTime As Date,
                                 ByVal token As CancellationToken,
                                 Optional ByVal isMapExport As Boolean = False
                                 ) As Task

        Dim suffix As String = If(isMapExport, "MAPA", "VIEW")

        uiDispatcher.Invoke(Sub()
                                lblDetailProgress4.Text = $"{suffix}{vbCrLf}Możesz iść na kawę :)"
                            End Sub)

        Dim targetFolder As String
        ' If wyslaneFolder is given, map pictures go to wyslaneFolder\MapName and others to
        ' wyslaneFolder itself, and folderName is ignored. If it is empty, the picture goes to the
        ' workspace's folderName.
        If Not String.IsNullOrEmpty(wyslaneFolder) Then
            If isMapExport Then
                targetFolder = System.IO.Path.Combine(wyslaneFolder, RoboFolders.MapName)
            Else
                targetFolder = wyslaneFolder
            End If
        Else
            Dim workspacePath As String = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
            targetFolder = System.IO.Path.Combine(workspacePath, folderName)
        End If

        Dim baseName As String = System.IO.Path.GetFileNameWithoutExtension(activeDoc.FullFileName)
        Dim fileName As String = baseName & "_" & suffix & ".png"

        token.ThrowIfCancellationRequested()
        ' If the token is cancelled during this one-second wait, the delay throws and nothing is
        ' saved.
        Await Task.Delay(1000, token)

        Await Task.Run(Sub()
                           If Not Directory.Exists(targetFolder) Then Directory.CreateDirectory(targetFolder)
                           ' Activating the document makes ActiveView refer to it. Fit followed by
                           ' Apply frames the whole model before the bitmap is taken.
                           activeDoc.Activate()
                           With _inventor.ActiveView.Camera
                               .Fit() : .Apply()
                               .SaveAsBitmap(System.IO.Path.Combine(targetFolder, fileName), 1300, 800)
                           End With
                       End Sub, token)

    End Function


End Class

''' <summary>
''' ROBO END's map picture of one drawing, which GenerateMap takes for each drawing of the drawings
''' folder: the picture name_MAPA.png in the map folder.
''' </summary>
Friend Module ROBOENDMapa
    ' The files of the documents open now (when START is pressed: the user's).
    Friend Function OtwarteDokumenty(app As Inventor.Application) As HashSet(Of String)
        ' The comparer ignores case, so the Contains check in ZapiszMapeRysunku still matches a
        ' path that differs only in letter case.
        Return New HashSet(Of String)(app.Documents.Cast(Of Document)().Select(Function(d) d.FullFileName), StringComparer.OrdinalIgnoreCase)
    End Function

    Friend Sub ZapiszMapeRysunku(app As Inventor.Application, idw As FileInfo, mapFolder As String, otwarteUzytkownika As HashSet(Of String))
        ' A drawing the user had open when START was pressed stays open with its unsaved changes; any other,
        ' which the PDF and DXF steps left open, is closed.
        Dim drawing = app.Documents.Open(idw.FullName, True)
        drawing.Activate()
        With app.ActiveView.Camera
            .Fit() : .Apply()
            ' For example, "Rama.idw" gives "Rama_MAPA.png" in mapFolder.
            .SaveAsBitmap(System.IO.Path.Combine(mapFolder, System.IO.Path.GetFileNameWithoutExtension(idw.Name) & "_MAPA.png"), 1300, 800)
        End With
        ' Passing True to Close skips saving, so the drawing is closed without writing changes
        ' back to it.
        If Not otwarteUzytkownika.Contains(idw.FullName) Then drawing.Close(True)
    End Sub
End Module
