Imports EVTAVO
Imports Inventor

' ROBO START's new project beneath its window (the window cannot load under Mono): btnUtworz_Click, with
' a project number and an existing folder, makes the project through ROBOSTARTProjekt.UtworzProjekt.
Public Class RoboStartTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("RoboStartTests_")
    End Sub

    ' Project P123 in the active project's folder: its subfolders, P123.ipj with its own folder as workspace,
    ' active in Inventor.
    <Fact>
    Public Sub NewProjectGetsItsFoldersAndItsIpjActive()
        Dim projectFolder = Path.Combine(_ws, "P123")
        Dim ipj = ROBOSTARTProjekt.UtworzProjekt(_app, projectFolder, "P123")

        Assert.Equal(Path.Combine(projectFolder, "P123.ipj"), ipj)
        Assert.All(ROBOSTARTProjekt.ProjectSubfolders(), Sub(f) Assert.True(Directory.Exists(Path.Combine(projectFolder, f)), f))
        Dim active = _app.DesignProjectManager.ActiveDesignProject
        Assert.Equal(ipj, active.FullFileName)
        Assert.Equal(projectFolder, active.WorkspacePath.TrimEnd(Path.DirectorySeparatorChar))
        WorkspaceUsageManager.Unregister()
    End Sub
End Class
