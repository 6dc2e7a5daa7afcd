Imports System.Reflection
Imports EVTAVO
Imports Inventor

' ROBO DRAW's section choice (issue 7): after the hole table is made, WykonajAnalize hands it to
' AnalizujRzuty, which plans section A through the table's rows for the view manager. Called here
' beneath WykonajAnalize, on a stand-in sheet and hole table.
Public Class DrawingSectionChoiceTests

    ''' <summary>A hole-table cell as the analysis reads it (its Text).</summary>
    Private Class Cell
        Public Property Text As String
    End Class

    Private Shared Function HoleTableWithRow(curve As DrawingCurve, opis As String, x As String, y As String) As HoleTable
        Dim cols As New List(Of HoleTableColumn)
        For Each p In {HolePropertyEnum.kDescriptionHoleProperty, HolePropertyEnum.kXDimHoleProperty, HolePropertyEnum.kYDimHoleProperty}
            Dim col As New HoleTableColumn()
            col.SetValue("PropertyType", p)
            cols.Add(col)
        Next
        Dim row As New HoleTableRow()
        For Each t In {opis, x, y}
            row.AddItem(New Cell With {.Text = t})
        Next
        row.ReferencedHole = curve
        Dim table As New HoleTable With {.HoleTableRows = New HoleTableRows()}
        table.SetValue("HoleTableColumns", New Func(Of Object(), Object)(Function(a) If(a.Length = 0, New StubCollection(cols), cols(CInt(a(0)) - 1))))
        table.HoleTableRows.AddItem(row)
        Return table
    End Function

    ''' <summary>Runs the section planning of one part as WykonajAnalize does, on its hole table (or none).</summary>
    Private Shared Function PlanSections(table As HoleTable) As AnalizaTabeliIRzutow
        Dim drawing As New DrawingDocument()
        Dim sheet = drawing.Sheets.Add()
        sheet.SetValue("CreateGeometryIntent", New Func(Of Object(), Object)(
            Function(args) New GeometryIntent() With {.Geometry = args(0), .PointOnSheet = DirectCast(args(0), DrawingCurve).CenterPoint}))
        Dim widoki As New UtworzWidoki(New Inventor.Application(), sheet, New PartDocument())
        widoki.ListaWidokow.AddRange({"WIDOK1", "WIDOK PRAWY"})
        Dim analiza As New AnalizaTabeliIRzutow(Nothing, widoki) With {.ListaWidokow = widoki.ListaWidokow, .TabelaOtworowZAnalizy = table}
        GetType(AnalizaTabeliIRzutow).GetMethod("AnalizujRzuty", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(analiza, {sheet, analiza.TabelaOtworowZAnalizy, Nothing})
        Return analiza
    End Function

    ' A drilled hole in the table is cut by section A through its centre; a part with no hole table
    ' gets no section.
    <Fact>
    Public Sub HoleRowGetsSectionA_PartWithoutHolesGetsNone()
        Dim hole As New DrawingCurve() With {.CenterPoint = New Point2d(12.5, 8.0)}
        Dim drilled = PlanSections(HoleTableWithRow(hole, "Ø6,6 WSKROŚ", "25", "10"))

        Assert.True(drilled.RzutAPotrzebny)
        Assert.False(drilled.RzutBPotrzebny)
        Assert.Equal({"WIDOK1", "WIDOK PRAWY", "A"}, drilled.ListaWidokow)
        Dim cut = Assert.Single(drilled.MenadzerWidokow.OtworyDoPrzekroju)
        Assert.Same(hole, cut.Geometry)
        Assert.Empty(drilled.MenadzerWidokow.OtworyPozaZakresem)

        Dim plain = PlanSections(Nothing)
        Assert.False(plain.RzutAPotrzebny)
        Assert.Equal({"WIDOK1", "WIDOK PRAWY"}, plain.ListaWidokow)
        Assert.Empty(plain.MenadzerWidokow.OtworyDoPrzekroju)
    End Sub

End Class
