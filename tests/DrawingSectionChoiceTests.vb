Imports EVTAVO
Imports Inventor

' ROBO DRAW's section choice: Main's steps as MASS DRAW runs them make the part's views and
' its hole table (HoleTables.Add); the analysis (WykonajAnalize) hands the table to AnalizujRzuty, which
' plans section A through the table's rows for the view manager.
Public Class DrawingSectionChoiceTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-section-")
    End Sub

    ' ROBO DRAW as MASS DRAW runs it, up to its table analysis.
    Private Function PlanSections(part As PartDocument) As AnalizaTabeliIRzutow
        Return CType(RoboDrawPart(_app, part, "CzescAnalizujTabele", True)("analizatorTabel"), AnalizaTabeliIRzutow)
    End Function

    ' A drilled hole in the table is cut by section A through its centre; a part with no holes gets
    ' no hole table and no section.
    <Fact>
    Public Sub HoleRowGetsSectionA_PartWithoutHolesGetsNone()
        Dim drilled = PlanSections(DrilledPlates.Plate(_app, _ws, "S1", 10, 6, 0.33, 2.5, 4))

        Assert.True(drilled.RzutAPotrzebny)
        Assert.False(drilled.RzutBPotrzebny)
        Assert.Contains("A", drilled.ListaWidokow)
        Dim hole = CType(drilled.TabelaOtworowZAnalizy.HoleTableRows(1), HoleTableRow).ReferencedHole
        Assert.Same(hole, Assert.Single(drilled.MenadzerWidokow.OtworyDoPrzekroju).Geometry)
        Assert.Empty(drilled.MenadzerWidokow.OtworyPozaZakresem)

        Dim plain = PlanSections(DrilledPlates.Plate(_app, _ws, "S2", 10, 6, 0.33))
        Assert.Null(plain.TabelaOtworowZAnalizy)
        Assert.False(plain.RzutAPotrzebny)
        Assert.DoesNotContain("A", plain.ListaWidokow)
        Assert.Empty(plain.MenadzerWidokow.OtworyDoPrzekroju)
    End Sub

End Class
