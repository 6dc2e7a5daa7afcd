Imports System.IO

' A test class's own workspace folder, made for each test, set as the stand-in Inventor's workspace
' and deleted afterwards.
Public MustInherit Class StandInWorkspace
    Implements IDisposable

    Protected ReadOnly _ws As String
    Protected ReadOnly _app As New Inventor.Application()

    Protected Sub New(folderPrefix As String)
        _ws = Path.Combine(Path.GetTempPath(), folderPrefix & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(_ws)
        _app.DesignProjectManager.ActiveDesignProject.WorkspacePath = _ws
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(_ws, True) : Catch : End Try
    End Sub
End Class
