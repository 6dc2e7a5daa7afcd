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

' Test parts' solids: the bodies become the part's imported base feature, as a STEP import leaves them.
Friend Module StandInParts
    Friend Sub Import(part As Inventor.PartDocument, ParamArray bodies As Object())
        Dim features = part.ComponentDefinition.Features.NonParametricBaseFeatures
        Dim definition = features.CreateDefinition()
        definition.BRepEntities = New Inventor.ObjectCollection(bodies)
        features.AddByDefinition(definition)
    End Sub
End Module
