Imports Inventor

''' <summary>
''' Nowy silnik etykiet tabeli konturu: etykiety krążą wokół swoich punktów (ten sam układ orbitalny
''' co dla tabel otworów, RoboStandardHoleTagOrbitLayoutEngine), a wynik jest porównywany z
''' układem wyjściowym. Gdy po przestawieniu nakładających się etykiet jest więcej niż przed, pozycje
''' wracają (RolledBack). AnalyzeOnly tylko liczy etykiety i nakładania, niczego nie przesuwa.
''' </summary>
Public Class RoboContourHoleTagLayoutEngine

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _view As DrawingView
    Private ReadOnly _table As HoleTable
    Private ReadOnly _analiza As AnalizaTabeliIRzutow

    Public Property VisualDebug As Boolean
    Public Property AnalyzeOnly As Boolean

    Public Sub New(inventorApp As Inventor.Application, view As DrawingView, table As HoleTable, analiza As AnalizaTabeliIRzutow)
        _inventor = inventorApp
        _view = view
        _table = table
        _analiza = analiza
    End Sub

    ''' <summary>
    ''' Runs in three stages. First it counts overlapping tag pairs as a baseline, then it lets the
    ''' orbit engine rearrange the table's tags, and finally it counts again and restores the saved
    ''' positions if the layout got worse. With AnalyzeOnly or no tags it returns right after the
    ''' baseline, with Success set and FinalCollisionCount equal to that count.
    ''' </summary>
    Public Function Execute() As RoboContourHoleTagLayoutResult
        Dim result As New RoboContourHoleTagLayoutResult()
        If _inventor Is Nothing OrElse _view Is Nothing OrElse _table Is Nothing Then
            result.Message = "Invalid engine state."
            Return result
        End If

        Dim tags As List(Of HoleTag) = PobierzEtykiety()
        result.TotalTags = tags.Count
        Dim przed As Integer = LiczNakladania(tags)

        If AnalyzeOnly OrElse tags.Count = 0 Then
            result.Success = True
            result.FinalCollisionCount = przed
            result.Message = If(tags.Count = 0, "No contour tags.", "Analysis only.")
            Return result
        End If

        ' Positions are captured in the same order as tags before the orbit engine runs, so the
        ' rollback loop can restore them pairwise by index.
        Dim pozycje = tags.Select(Function(t) t.Position).ToList()
        Dim orbit As New RoboStandardHoleTagOrbitLayoutEngine(_inventor, _view, _table) With {.VisualDebug = VisualDebug}
        Dim wynik As LorbetorStandardHoleTagOrbitLayoutResult = orbit.Execute()

        ' Counted over the same HoleTag objects, whose range boxes are read again after the orbit
        ' engine has run.
        Dim po As Integer = LiczNakladania(tags)
        ' Only a strict increase rolls back: 3 overlaps before and 3 after keeps the new layout,
        ' while 3 before and 4 after restores the old one and reports 3.
        If po > przed Then
            For i As Integer = 0 To tags.Count - 1
                ' A tag that refuses its old position keeps its new one, and the loop carries on
                ' with the rest.
                Try : tags(i).Position = pozycje(i) : Catch : End Try
            Next
            result.RolledBack = True
            po = przed
        End If

        result.Success = wynik IsNot Nothing AndAlso wynik.Success
        result.FinalCollisionCount = po
        ' Per-category counts are copied only for a kept layout. After a rollback, or without an
        ' orbit result, every read tag is reported as placed and the other counters keep their
        ' defaults.
        If wynik IsNot Nothing AndAlso Not result.RolledBack Then
            result.CleanTags = wynik.UnchangedTags + wynik.MovedTags
            result.FallbackTags = wynik.FallbackTags
            result.FailedTags = wynik.SkippedTags
            result.PlacedTags = result.CleanTags + result.FallbackTags
        Else
            result.PlacedTags = tags.Count
        End If
        result.Message = If(wynik Is Nothing, "", wynik.Message) & If(result.RolledBack, " | rolled back: " & po & " overlaps kept", "")

        RoboLog.LogLineToFileIf(RoboLog.ENABLE_HOLE_TAG_LAYOUT_LOG, "RoboContourHoleTagLayout_log.txt",
            "CONTOUR TAGS | view=" & _view.Name & " | tags=" & tags.Count & " | overlapsBefore=" & przed & " | overlapsAfter=" & po & " | rolledBack=" & result.RolledBack.ToString(), "ROBODRAW")
        Return result
    End Function

    ''' <summary>
    ''' Rows whose HoleTag cannot be read are skipped, so TotalTags can be lower than the row count.
    ''' </summary>
    Private Function PobierzEtykiety() As List(Of HoleTag)
        Dim tags As New List(Of HoleTag)
        For Each row As HoleTableRow In _table.HoleTableRows
            Try
                If row.HoleTag IsNot Nothing Then tags.Add(row.HoleTag)
            Catch
            End Try
        Next
        Return tags
    End Function

    ''' <summary>Pairs of tags whose range boxes overlap.</summary>
    Private Shared Function LiczNakladania(tags As List(Of HoleTag)) As Integer
        ' A box that cannot be read is kept as Nothing so indexes still line up with tags; any
        ' pair involving it is not counted.
        Dim boxes As New List(Of Box2d)
        For Each t In tags
            Try
                boxes.Add(t.RangeBox)
            Catch
                boxes.Add(Nothing)
            End Try
        Next

        Dim count As Integer = 0
        For i As Integer = 0 To boxes.Count - 1
            For j As Integer = i + 1 To boxes.Count - 1
                Dim a = boxes(i), b = boxes(j)
                If a Is Nothing OrElse b Is Nothing Then Continue For
                ' Strict comparisons mean boxes that only touch along an edge are not an overlap.
                ' Each unordered pair counts once, so three boxes all covering each other give 3.
                If a.MaxPoint.X > b.MinPoint.X AndAlso b.MaxPoint.X > a.MinPoint.X AndAlso a.MaxPoint.Y > b.MinPoint.Y AndAlso b.MaxPoint.Y > a.MinPoint.Y Then count += 1
            Next
        Next
        Return count
    End Function

End Class
