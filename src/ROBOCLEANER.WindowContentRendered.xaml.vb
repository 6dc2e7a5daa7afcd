' When the window's content has rendered, the active Inventor assembly is prepared and its
' structure tree is shown. A startup handler shows a spinner and then runs a series of stages
' inside a wrapper: sandbox setup, a plane rule, a structure rebuild, tree building, and thumbnail
' generation or reading. Each stage reports its progress and status to the spinner. The results
' are kept in window fields for the tree view. A small adapter forwards progress values straight
' to a delegate.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ROBOCLEANER
    Inherits Window
    Implements TeldenexWindow

    ' Odwołanie do aplikacji Inventor

    ' Builder struktury zespołu

    ' Generator miniaturek
    Private thumbGen As ThumbnailGenerator

    ' Otwarty dokument w Inventor
    Private activeAssemblyDoc As Inventor.AssemblyDocument

    Private sciezkaFolderuGlownego As String


    Private Shared documentNewNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Friend WithEvents Btn_Folder As System.Windows.Controls.Button

    Private Async Sub Window1_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        ' Awaiting the delay yields to the dispatcher, so the window is painted before the spinner
        ' is attached to it.
        Await Task.Delay(100)
        Spinner.Start(hwndOknoGlowne, Me, Nothing, "Uruchamianie ROBOCLEANERA...")
        Spinner_ClearStage()
        Spinner_UpdateProgress(0)
        SetBusyState(True)
        Await ForceUiRefreshAsync()

        Dim minProgress As Integer = 0
        Dim maxProgress As Integer = If(My.Settings.GeneratingMiniature, 4, 3)

        Try

            RunWithCleanerWhiteBackgroundAndFrozenInventor(
        Sub()

            CreateAndActivateSandboxForActiveAssembly(
                    Sub(p) Spinner_UpdateProgress(p),
                    Sub(s) Spinner_UpdateStatus(s)
                )

            Dim PLANE_ON_OFF = New ThisRule_PLANE_ON_OFF(_inventor, False, True)
            PLANE_ON_OFF.Start()

            ' Each stage is given its own range of 0 to 100, so the spinner bar starts again for
            ' every stage instead of adding up across stages.
            RebuildAssemblyStructure(
                    activeAssemblyDoc,
                    Sub(p) Spinner_UpdateProgress(p),
                    Sub(s) Spinner_UpdateStatus(s),
                    0,
                    100
                )

            Dim builder As New BudowanieDrzewaIJegoAnaliza(activeAssemblyDoc, _inventor)

            ' The builder is stored on the window because its TreeRoot is read again after the
            ' wrapper returns.
            Me.builder = builder

            thumbGen = New ThumbnailGenerator(_inventor)

            RoboLog.ClearLogFile("ThumbnailGenerator_log.txt", "MINIATURY", RoboLog.ENABLE_THUMBNAIL_LOG)
            RoboLog.LogThumbnailSep("START", "ThumbnailGenerator_log.txt")
            RoboLog.LogThumbnail("Start generowania miniaturek", "ThumbnailGenerator_log.txt")

            ' This setting chooses between generating thumbnails and reading existing ones
            ' quickly. Both paths get the same unique documents and root file path.
            If My.Settings.GeneratingMiniature Then
                thumbGen.GenerateThumbnailsV2(
                    _inventor, builder.UniqueDocuments,
                    builder.TreeRoot.FilePath,
                    Sub(p) Spinner_UpdateProgress(p),
                    Sub(msg) Spinner_UpdateStatus(msg),
                    0,
                    100,
                    False)
            Else
                thumbGen.ReadThumbnailsFast(
                    _inventor, builder.UniqueDocuments,
                    builder.TreeRoot.FilePath,
                    Sub(p) Spinner_UpdateProgress(p),
                    Sub(msg) Spinner_UpdateStatus(msg),
                    0,
                    100,
                    False,
                    False)
            End If

        End Sub)

            ' The folder is taken from the root file path, so C:\a\b.iam gives C:\a. This line
            ' relies on builder having been assigned inside the wrapper.
            sciezkaFolderuGlownego = Path.GetDirectoryName(builder.TreeRoot.FilePath)
            Spinner_UpdateStatus("Wyświetlanie drzewa...")
            Spinner_UpdateProgress(100)
            Await ForceUiRefreshAsync()

            ' USTAW ŹRÓDŁO DRZEWA
            MyTreeView.ItemsSource = New ObservableCollection(Of AssemblyTreeNode) From {builder.TreeRoot}

            MyTreeView.Visibility = Visibility.Visible

            ' LEGENDA
            LEGENDA.Visibility = Visibility.Visible

            Grid_MyTextBlock.Visibility = Visibility.Visible

        Catch ex As Exception
            ' Any exception from the stages ends up here, so the tree is never shown and only the
            ' message reaches the user.
            ShowError("Błąd krytyczny:  " & ex.Message)
        Finally
            ' This block runs even after an error. Errors from the view update are swallowed so
            ' that the spinner and busy state are still reset.
            Try
                If _inventor.ActiveView IsNot Nothing Then
                    _inventor.ActiveView.Update()
                End If
            Catch
            End Try

            StopSpinnerSafely()
            SetBusyState(False)
        End Try
    End Sub

    ''' <summary>
    ''' Report calls the delegate at once on the reporting thread, unlike Progress(Of T), which
    ''' posts to a captured context. When the delegate is Nothing, a report does nothing.
    ''' </summary>
    Private Class ImmediateProgress
        Implements IProgress(Of Integer)

        Private ReadOnly _report As Action(Of Integer)

        Public Sub New(report As Action(Of Integer))
            _report = report
        End Sub

        Public Sub Report(value As Integer) Implements IProgress(Of Integer).Report
            If _report IsNot Nothing Then _report(value)
        End Sub
    End Class
End Class
