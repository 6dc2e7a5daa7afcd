Imports System.Reflection
Imports EVTAVO
Imports Inventor

' ROBO DRAW's section choice (issue 7): Main's steps as MASS DRAW runs them make the part's views and
' its hole table (HoleTables.Add); the analysis (WykonajAnalize) hands the table to AnalizujRzuty, which
' plans section A through the table's rows for the view manager. The drawing is made as
' CzescOtworzRysunek makes it, without a template.
Public Class DrawingSectionChoiceTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-section-")
    End Sub


    Private Function PlanSections(part As PartDocument) As AnalizaTabeliIRzutow
        part.Activate()
        Dim drawing = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        Dim rule As New ThisRule_Draw(_app, Nothing, True)
        Dim state As New Dictionary(Of String, Object) From {{"oPartDoc", part}, {"screenFrozen", False}, {"cutoutsDetected", False}, {"oSheet", drawing.Sheets(1)},
            {"ustawieniaSymboli", SymbolSettings.PobierzUstawieniaSymboli(_app.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name)}}
        Steps(rule, state, "CzescPrzygotujKontur", "CzescWybierzKontur")
        state("widoki") = New UtworzWidoki(_app, drawing.Sheets(1), part) With {.DetectedCutouts = CType(state("cutoutFeatures"), List(Of RoboCutoutDetector.RoboCutoutFeature3D))}
        Steps(rule, state, "CzescTworzWidoki", "CzescAnalizujTabele")
        Return CType(state("analizatorTabel"), AnalizaTabeliIRzutow)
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
