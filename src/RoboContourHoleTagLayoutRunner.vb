' Picks, through a compile-time constant, which hole-tag layout path runs for one drawing view and
' hole table. The paths are the legacy UstawienieHoleTagKonturu drawer, the
' RoboContourHoleTagLayoutEngine, the engine with a legacy retry when it fails, or the legacy
' drawer followed by an analysis-only engine pass. Execute is the only public entry, and RunNew
' turns a thrown error or an unsuccessful result into False so the fallback mode can react.
Imports Inventor

''' <summary>
''' Runner rozdzielający stary i nowy silnik Hole Tagów konturowych.
''' </summary>
Public NotInheritable Class RoboContourHoleTagLayoutRunner

    ''' <summary>
    ''' Because MODE is Const, switching paths means editing this value and recompiling; as set,
    ''' only the NewEngine branch runs.
    ''' </summary>
    Public Const MODE As RoboContourHoleTagLayoutMode = RoboContourHoleTagLayoutMode.NewEngine

    Private Sub New()
    End Sub

    Public Shared Sub Execute(inventorApp As Inventor.Application,
                              view As Inventor.DrawingView,
                              table As Inventor.HoleTable,
                              analiza As AnalizaTabeliIRzutow,
                              Optional visualDebug As Boolean = False)

        ' Only these three are checked; analiza is passed on as given, even if Nothing.
        If inventorApp Is Nothing OrElse view Is Nothing OrElse table Is Nothing Then Exit Sub

        Select Case MODE

            Case RoboContourHoleTagLayoutMode.Legacy
                RunLegacy(inventorApp, view, table, analiza, visualDebug)

            Case RoboContourHoleTagLayoutMode.NewEngine
                ' The Boolean from RunNew is discarded here, so a failed run is not followed by
                ' the legacy drawer.
                RunNew(inventorApp, view, table, analiza, visualDebug)

            Case RoboContourHoleTagLayoutMode.NewEngineWithLegacyFallback
                Dim ok As Boolean = RunNew(inventorApp, view, table, analiza, visualDebug)
                If Not ok Then RunLegacy(inventorApp, view, table, analiza, visualDebug)

            Case RoboContourHoleTagLayoutMode.CompareOnly
                RunLegacy(inventorApp, view, table, analiza, visualDebug)

                ' The legacy drawer has already done the real layout; this engine pass has
                ' AnalyzeOnly set and its result is ignored.
                Dim engine As New RoboContourHoleTagLayoutEngine(inventorApp, view, table, analiza)
                engine.VisualDebug = visualDebug
                engine.AnalyzeOnly = True
                engine.Execute()

        End Select
    End Sub

    Private Shared Function RunNew(inventorApp As Inventor.Application,
                                   view As Inventor.DrawingView,
                                   table As Inventor.HoleTable,
                                   analiza As AnalizaTabeliIRzutow,
                                   visualDebug As Boolean) As Boolean
        Try

            Dim engine As New RoboContourHoleTagLayoutEngine(inventorApp, view, table, analiza)
            engine.VisualDebug = visualDebug
            engine.AnalyzeOnly = False
            Dim result As RoboContourHoleTagLayoutResult = engine.Execute()
            ' A Nothing result counts as failure, the same as Success being False.
            Return result IsNot Nothing AndAlso result.Success

        Catch
            ' Every exception is swallowed, so the caller cannot tell a thrown error from an
            ' unsuccessful result.
            Return False
        End Try
    End Function

    Private Shared Sub RunLegacy(inventorApp As Inventor.Application,
                                 view As Inventor.DrawingView,
                                 table As Inventor.HoleTable,
                                 analiza As AnalizaTabeliIRzutow,
                                 visualDebug As Boolean)
        Dim draw As New UstawienieHoleTagKonturu(inventorApp, view, table, analiza)
        draw.Wizualizacja = visualDebug
        draw.Execute()
    End Sub

End Class
