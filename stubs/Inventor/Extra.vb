' Stand-in for Autodesk Inventor's API: the geometry proxy an occurrence makes of its part's edge
' (ROBO INSERT re-proxies the pattern's edge into each copy), written from the add-in's calls.
Namespace Inventor

    Partial Public Class ComponentOccurrence
        ' The proxy comes back through result: an edge gets an EdgeProxy in this occurrence; anything
        ' else leaves result as it was.
        Public Overridable Sub CreateGeometryProxy(geometry As Object, ByRef result As Object)
            If TypeOf geometry Is Edge AndAlso Not TypeOf geometry Is EdgeProxy Then
                result = New EdgeProxy() With {.ContainingOccurrence = Me, .NativeObject = geometry}
            End If
        End Sub
    End Class

    ' A document's browser panes; the active one is the pane the user sees.
    Partial Public Class BrowserPanes
        Inherits StubCollection
        Public Property ActivePane As BrowserPane
    End Class

End Namespace
