' Shows or hides the auxiliary geometry of Inventor documents: work planes, axes, points,
' sketches, user coordinate systems, work surfaces and 3D sketches. Start works on the active edit
' document and all its referenced documents, and reports progress and a coloured summary through
' the spinner. The StartForDocument overloads work on a given document and never show spinner
' messages. Every path hands each document to ToggleFeatures, which counts processed and skipped
' documents in one ToggleStats instance per run. Work planes, and work surfaces and 3D sketches in
' a part context, follow the show flag; the other kinds are only ever hidden.
Imports Inventor
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Media

Public Class ThisRule_PLANE_ON_OFF

    Private ReadOnly _inventor As Application
    ''' <summary>
    ''' True makes work planes visible, and in a part context also work surfaces and 3D sketches;
    ''' False hides them. Axes, points, sketches and UCS are hidden whichever value is set.
    ''' </summary>
    Private ReadOnly _showFeatures As Boolean
    ''' <summary>
    ''' When True, SpinnerStart and SpinnerStop return at once, so no progress or summary is shown.
    ''' </summary>
    Private ReadOnly _automaticMode As Boolean
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow()

    Public Sub New(app As Application, showFeatures As Boolean, Optional automaticMode As Boolean = False)
        _inventor = app
        _showFeatures = showFeatures
        _automaticMode = automaticMode
    End Sub

    Private Sub SpinnerStart(message As String)
        If _automaticMode Then Exit Sub
        spinnerManager.StartForInventor(_inventor, message)
    End Sub

    Private Sub SpinnerStop(color As System.Windows.Media.Color, message As String)
        If _automaticMode Then Exit Sub
        spinnerManager.StopForInventor(color, message)
    End Sub

    ' =========================
    ' Statystyki zbiorcze
    ' =========================
    Private Class ToggleStats
        ''' <summary>
        ''' These two counters decide both the summary text and its colour in Start.
        ''' </summary>
        Public DocsProcessed As Integer = 0
        Public DocsSkipped As Integer = 0

        ''' <summary>
        ''' Each counter is raised only for objects whose visibility actually changed, so a second
        ''' run with the same flag adds nothing.
        ''' </summary>
        Public WorkPlanesToggled As Integer = 0
        Public WorkAxesHidden As Integer = 0
        Public WorkPointsHidden As Integer = 0
        Public SketchesHidden As Integer = 0
        Public UCSHidden As Integer = 0

        ' Part extras
        Public WorkSurfacesToggled As Integer = 0
        Public Sketches3DToggled As Integer = 0
    End Class

    Public Sub Start()
        Try
            Dim activeDoc As Document = _inventor.ActiveEditDocument
            If activeDoc Is Nothing Then
                ' The error is shown through the same start/stop pair as a normal run, with a red
                ' colour.
                SpinnerStart("Brak aktywnego dokumentu…")
                SpinnerStop(System.Windows.Media.Color.FromRgb(200, 0, 0), "Brak aktywnego dokumentu (ActiveEditDocument).")
                Exit Sub
            End If

            SpinnerStart(If(_showFeatures, "Włączanie płaszczyzn/elementów pomocniczych…", "Wyłączanie płaszczyzn/elementów pomocniczych…"))

            Dim stats As ToggleStats = ToggleActiveAndReferences(activeDoc)

            ' Podsumowanie + status koloru
            Dim mainMsg As String = If(_showFeatures, "włączono", "wyłączono")
            Dim msg As String = $"OK: {mainMsg} elementy pomocnicze." & vbCrLf &
                            $"Przetworzono dok.: {stats.DocsProcessed}"
            If stats.DocsSkipped > 0 Then msg &= $" | Pominięto: {stats.DocsSkipped}"

            ' Red means nothing was processed, amber means at least one document was skipped, and
            ' green means everything was processed. Example: the active document plus three
            ' referenced documents, one without a component definition, gives 3 processed and 1
            ' skipped, so the amber message ends with " | Pominięto: 1".
            If stats.DocsProcessed = 0 Then
                SpinnerStop(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie przetworzono żadnego dokumentu.")
            ElseIf stats.DocsSkipped > 0 Then
                SpinnerStop(System.Windows.Media.Color.FromRgb(255, 180, 0), msg)
            Else
                SpinnerStop(System.Windows.Media.Color.FromRgb(0, 180, 0), msg)
            End If

        Catch ex As Exception
            ' Any exception in the run lands here, and its message is appended to the red status.
            SpinnerStart("Błąd krytyczny…")
            SpinnerStop(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd krytyczny: " & ex.Message)
        End Try
    End Sub

    Private Function ToggleActiveAndReferences(activeDoc As Document) As ToggleStats
        ' Whether this is a part context is decided once, from the active document, and applied to
        ' every referenced document. A part referenced from an assembly therefore gets only hiding
        ' for its work surfaces and 3D sketches.
        Dim isPartContext As Boolean = (activeDoc.DocumentType = DocumentTypeEnum.kPartDocumentObject)

        Dim stats As New ToggleStats()

        ' aktywny
        ToggleFeatures(activeDoc, isPartContext, stats)

        ' referencje
        For Each oRefDoc As Document In activeDoc.AllReferencedDocuments
            ' AllReferencedDocuments is flattened across all levels, so no recursion is needed
            ' here.
            ToggleFeatures(oRefDoc, isPartContext, stats)
        Next

        ' Update runs once, after every document has been changed, and only on the active
        ' document.
        activeDoc.Update()
        Return stats
    End Function

    ''' <summary>
    ''' This is the single-document entry. When hiding, it first clears the document-wide
    ''' ObjectVisibility flags and then toggles individual objects.
    ''' </summary>
    Public Sub StartForDocument(doc As Inventor.Document)


        If doc Is Nothing Then Exit Sub

        ' Only the hide direction touches ObjectVisibility; showing leaves those document-wide
        ' flags as they are.
        If Not _showFeatures Then
            ApplyObjectVisibilityOff(doc)
        End If

        Dim stats As New ToggleStats()
        Dim isPartContext As Boolean = (doc.DocumentType = DocumentTypeEnum.kPartDocumentObject)

        ToggleFeatures(doc, isPartContext, stats)

        ' Errors from Update are swallowed, so the caller never sees them after visibility has
        ' already changed.
        Try : doc.Update() : Catch : End Try
    End Sub

    ''' <summary>
    ''' With includeReferences True, this overload walks the whole reference tree depth-first. It
    ''' never touches ObjectVisibility.
    ''' </summary>
    Public Sub StartForDocument(doc As Inventor.Document, Optional includeReferences As Boolean = False)
        If doc Is Nothing Then Exit Sub
        Dim stats As New ToggleStats()
        Dim isPartContext As Boolean = (doc.DocumentType = DocumentTypeEnum.kPartDocumentObject)

        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If includeReferences Then
            ' wersja "jak wcześniej" – rekurencyjnie najpierw refy, potem root
            CleanDocumentTree(doc, isPartContext, stats, visited)
        Else
            ' tylko root – bazowa logika
            ToggleFeatures(doc, isPartContext, stats)
        End If

        Try : doc.Update() : Catch : End Try
    End Sub

    ''' <summary>
    ''' This is a post-order walk: children are toggled before their parent. The visited set stops a
    ''' file reached through several parents from being toggled twice.
    ''' </summary>
    Private Sub CleanDocumentTree(doc As Inventor.Document, isPartContext As Boolean, ByRef stats As ToggleStats, visited As HashSet(Of String))
        If doc Is Nothing Then Exit Sub

        ' klucz – ścieżka pliku; fallback na DisplayName, jeśli brak pliku
        Dim key As String = ""
        Try
            key = doc.FullFileName
        Catch
            key = doc.DisplayName
        End Try
        ' A blank FullFileName does not fall back to DisplayName, because DisplayName is used only
        ' when reading the path throws. Instead it gets a fresh GUID, so two unsaved documents
        ' with blank paths are never treated as already visited.
        If String.IsNullOrWhiteSpace(key) Then key = Guid.NewGuid().ToString()

        If visited.Contains(key) Then Exit Sub
        visited.Add(key)

        ' 1) najpierw WSZYSTKIE referencje (rekurencyjnie)
        Try
            ' A failure while enumerating references is swallowed, so the current document is
            ' still toggled below.
            For Each childDoc As Inventor.Document In doc.AllReferencedDocuments
                CleanDocumentTree(childDoc, isPartContext, stats, visited)
            Next
        Catch
        End Try

        ' 2) potem bieżący dokument
        ToggleFeatures(doc, isPartContext, stats)
    End Sub

    Private Sub ApplyObjectVisibilityOff(doc As Inventor.Document)
        If doc Is Nothing Then Exit Sub
        Try
            Dim ov As Object = Nothing
            ' ObjectVisibility is read late-bound. A document without that property yields
            ' Nothing, and the method then returns without changes.
            Try : ov = CallByName(doc, "ObjectVisibility", CallType.Get) : Catch : ov = Nothing : End Try
            If ov Is Nothing Then Exit Sub

            ' Each flag is set by name and skipped if absent, so overlapping names such as
            ' UserCoordinateSystems and UCS can both be listed; whichever exists is set.
            SetObjectVisibilityFlag(ov, "AllWorkFeatures", False)
            SetObjectVisibilityFlag(ov, "WorkPlanes", False)
            SetObjectVisibilityFlag(ov, "WorkAxes", False)
            SetObjectVisibilityFlag(ov, "WorkPoints", False)
            SetObjectVisibilityFlag(ov, "Sketches", False)
            SetObjectVisibilityFlag(ov, "Sketches3D", False)
            SetObjectVisibilityFlag(ov, "ConstructionSurfaces", False)
            SetObjectVisibilityFlag(ov, "WorkSurfaces", False)
            SetObjectVisibilityFlag(ov, "UserCoordinateSystems", False)
            SetObjectVisibilityFlag(ov, "UCS", False)
            SetObjectVisibilityFlag(ov, "WeldmentSymbols", False)
        Catch
            ' no-op
        End Try
    End Sub

    Private Sub SetObjectVisibilityFlag(ov As Object, propertyName As String, value As Boolean)
        Try
            ' A property that is missing or cannot be set throws here, and that flag is left
            ' unchanged.
            CallByName(ov, propertyName, CallType.Set, value)
        Catch
            ' ignoruj brak właściwości
        End Try
    End Sub

    Private Sub ToggleFeatures(doc As Document, isPart As Boolean, ByRef stats As ToggleStats)
        Try
            ' A document without a component definition of this type is counted as skipped, and
            ' nothing in it changes.
            Dim compDef As ComponentDefinition = TryCast(doc.ComponentDefinition, ComponentDefinition)
            If compDef Is Nothing Then
                stats.DocsSkipped += 1
                Exit Sub
            End If

            ' The document is counted before any toggling. A document that throws later in the
            ' loops is therefore counted as both processed and skipped, and objects already
            ' changed stay changed.
            stats.DocsProcessed += 1

            ' Work Planes
            For Each oPlane In compDef.WorkPlanes
                ' Visibility is written only when it differs from the target.
                If oPlane.Visible <> _showFeatures Then
                    oPlane.Visible = _showFeatures
                    stats.WorkPlanesToggled += 1
                End If
            Next

            ' Work Axes – tylko wyłączanie
            For Each oAxis In compDef.WorkAxes
                If oAxis.Visible Then
                    oAxis.Visible = False
                    stats.WorkAxesHidden += 1
                End If
            Next

            ' Work Points – tylko wyłączanie
            For Each oPoint In compDef.WorkPoints
                If oPoint.Visible Then
                    oPoint.Visible = False
                    stats.WorkPointsHidden += 1
                End If
            Next

            ' Sketches – tylko wyłączanie
            For Each oSketch In compDef.Sketches
                If oSketch.Visible Then
                    oSketch.Visible = False
                    stats.SketchesHidden += 1
                End If
            Next

            ' UCS – tylko wyłączanie
            For Each oUCS In compDef.UserCoordinateSystems
                If oUCS.Visible Then
                    oUCS.Visible = False
                    stats.UCSHidden += 1
                End If
            Next

            ' === Obiekty typowe dla Parta ===
            If isPart AndAlso TypeOf compDef Is PartComponentDefinition Then
                ' In a part context, work surfaces and 3D sketches follow _showFeatures just like
                ' work planes.
                Dim partDef As PartComponentDefinition = CType(compDef, PartComponentDefinition)

                ' Work Surfaces
                For Each surf In partDef.WorkSurfaces
                    If surf.Visible <> _showFeatures Then
                        surf.Visible = _showFeatures
                        stats.WorkSurfacesToggled += 1
                    End If
                Next

                ' 3D Sketches
                For Each sk3d In partDef.Sketches3D
                    If sk3d.Visible <> _showFeatures Then
                        sk3d.Visible = _showFeatures
                        stats.Sketches3DToggled += 1
                    End If
                Next
            ElseIf Not isPart AndAlso TypeOf compDef Is PartComponentDefinition Then
                ' Outside a part context, a part definition reached through references only has
                ' these hidden, even when showing. A non-part definition gets neither branch.
                Dim partDef As PartComponentDefinition = CType(compDef, PartComponentDefinition)

                ' Work Surfaces – tylko wyłączanie
                For Each surf In partDef.WorkSurfaces
                    If surf.Visible Then
                        surf.Visible = False
                        stats.WorkSurfacesToggled += 1
                    End If
                Next

                ' 3D Sketches – tylko wyłączanie
                For Each sk3d In partDef.Sketches3D
                    If sk3d.Visible Then
                        sk3d.Visible = False
                        stats.Sketches3DToggled += 1
                    End If
                Next
            End If

        Catch
            stats.DocsSkipped += 1
        End Try
    End Sub
End Class
