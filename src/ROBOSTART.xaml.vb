Imports System.IO
Imports System.Windows

''' <summary>
''' ROBO START (wstążka bez dokumentu): zakłada nowy projekt – folder nazwany numerem projektu z
''' podfolderami RoboFolders, .ipj z lokalnym folderem roboczym (na wzór aktywnego projektu, jak
''' w ROBO CLEANER), aktywuje go i rejestruje folder roboczy tej instancji Inventora.
''' </summary>
Partial Public Class ROBOSTART
    Inherits Window

    Private ReadOnly _inventor As Inventor.Application

    Public Sub New(app As Inventor.Application)
        InitializeComponent()
        _inventor = app

        Dim ver = GetType(ROBOSTART).Assembly.GetName().Version
        If ver IsNot Nothing Then txtVersion.Text = $"WERSJA: {ver.Major}.{ver.Minor}.{ver.Build}"

        Dim workspace As String = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
        ' TrimEnd strips a trailing separator first; otherwise GetDirectoryName would return the
        ' workspace itself instead of its parent. "D:\P\Workspace\" gives "D:\P".
        If Not String.IsNullOrWhiteSpace(workspace) Then txtFolder.Text = Path.GetDirectoryName(workspace.TrimEnd(Path.DirectorySeparatorChar))
        txtFoldery.Text = "Podfoldery: " & String.Join(", ", ROBOSTARTProjekt.ProjectSubfolders())
    End Sub

    Private Sub btnFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnFolder.Click
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.Description = "Folder nowego projektu", .SelectedPath = txtFolder.Text}
            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then txtFolder.Text = dialog.SelectedPath
        End Using
    End Sub

    Private Sub btnUtworz_Click(sender As Object, e As RoutedEventArgs) Handles btnUtworz.Click
        Dim numer = txtNumer.Text.Trim()
        ' The number becomes both a folder name and the .ipj name, so characters invalid in file
        ' names are refused.
        If String.IsNullOrWhiteSpace(numer) OrElse numer.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            MessageBox.Show("Podaj numer projektu (bez znaków niedozwolonych w nazwie pliku).", "ROBO START", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        If Not Directory.Exists(txtFolder.Text) Then
            MessageBox.Show("Wybierz istniejący folder.", "ROBO START", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        Dim projectFolder = Path.Combine(txtFolder.Text, numer)
        ' An existing folder is refused, so an existing project is never overwritten.
        If Directory.Exists(projectFolder) Then
            MessageBox.Show("Folder projektu już istnieje:" & vbCrLf & projectFolder, "ROBO START", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If

        Try
            ' Any failure while creating or activating is reported in the status label and in a
            ' message box.
            Dim ipjPath = ROBOSTARTProjekt.UtworzProjekt(_inventor, projectFolder, numer)

            lblStatus.Text = "Utworzono i aktywowano projekt: " & ipjPath
        Catch ex As Exception
            lblStatus.Text = "Błąd: " & ex.Message
            MessageBox.Show("Nie udało się utworzyć projektu: " & ex.Message, "ROBO START", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class

''' <summary>
''' ROBO START's new project beneath its window: the project folder with its subfolders, the .ipj with
''' a local workspace after the active project's, activated and its workspace registered.
''' </summary>
Friend Module ROBOSTARTProjekt
    Friend Function ProjectSubfolders() As String()
        ' The input-data entry is nested, so InputData\Input3D is created as two levels.
        Return {RoboFolders.DrawingsName, RoboFolders.PdfName, RoboFolders.DxfName, RoboFolders.StpName, RoboFolders.MapName,
                Path.Combine(RoboFolders.InputDataName, RoboFolders.Input3DName), RoboFolders.PurchasedName, RoboFolders.ReferenceName}
    End Function

    Friend Function UtworzProjekt(app As Inventor.Application, projectFolder As String, numer As String) As String
        ' CreateDirectory also creates projectFolder itself and any missing parent folders.
        For Each subfolder In ProjectSubfolders()
            Directory.CreateDirectory(Path.Combine(projectFolder, subfolder))
        Next

        Dim ipjPath = Path.Combine(projectFolder, numer & ".ipj")
        ' The new .ipj is copied from the active project's file, so it must be read before
        ' activation switches projects.
        ProjectIpjCopy.CopyProjectIpjWithLocalWorkspace(app.DesignProjectManager.ActiveDesignProject.FullFileName, ipjPath)
        app.DesignProjectManager.DesignProjects.AddExisting(ipjPath).Activate(True)
        ' Runs after activation, so the newly created project is the active one when the workspace
        ' is registered.
        WorkspaceUsageManager.RegisterCurrentWorkspace(app)
        Return ipjPath
    End Function
End Module
