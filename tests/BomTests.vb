Imports System.Reflection
Imports EVTAVO
Imports Inventor

' ROBO BOM: its Main needs WPF (the spinner's colours), so its steps run as Main calls them.
Public Class BomTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("evtavo-bom-")
    End Sub

    ' Main's steps on the active assembly: the rebuild, then the BOM with its status into <workspace>\BOM.xls.
    Friend Shared Function RoboBom(app As Inventor.Application) As (Boolean, String)
        Dim rule As New ThisRule_BOM(app, Nothing)
        Dim asm = CType(app.ActiveDocument, AssemblyDocument)
        GetType(ThisRule_BOM).GetMethod("RebuildAssemblyBeforeBom", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(rule, {asm})
        Return rule.CreateBOMWithStatus(asm, app.DesignProjectManager.ActiveDesignProject.WorkspacePath, "BOM.xls")
    End Function

    Private Function Saved(type As DocumentTypeEnum, name As String, Optional bom As BOMStructureEnum = BOMStructureEnum.kNormalBOMStructure) As Document
        Dim doc = _app.Documents.Add(type)
        doc.PropertySets("Design Tracking Properties")("Part Number").Value = Path.GetFileNameWithoutExtension(name)
        CType(doc.ComponentDefinition, ComponentDefinition).BOMStructure = bom
        doc.SaveAs(Path.Combine(_ws, name), False)
        Return doc
    End Function

    Private Sub Place(asm As AssemblyDocument, doc As Document, count As Integer)
        For i = 1 To count
            asm.ComponentDefinition.Occurrences.Add(doc.FullFileName, _app.TransientGeometry.CreateMatrix())
        Next
    End Sub

    ' The parts-only list of ZESPOL: each part once with its count over the whole assembly (SUB placed twice),
    ' the purchased part too, the reference part and the subassembly itself left out; units "Szt.".
    <Fact>
    Public Sub BomXlsListsEachPartWithItsCountInTheAssembly()
        Dim plate = Saved(DocumentTypeEnum.kPartDocumentObject, "P-100.ipt"), bolt = Saved(DocumentTypeEnum.kPartDocumentObject, "P-200.ipt")
        Dim bought = Saved(DocumentTypeEnum.kPartDocumentObject, "K-1.ipt", BOMStructureEnum.kPurchasedBOMStructure)
        Dim reference = Saved(DocumentTypeEnum.kPartDocumentObject, "R-1.ipt", BOMStructureEnum.kReferenceBOMStructure)
        Dim subAsm = CType(Saved(DocumentTypeEnum.kAssemblyDocumentObject, "SUB.iam"), AssemblyDocument)
        Place(subAsm, plate, 1) : Place(subAsm, bolt, 3)
        subAsm.Save()
        Dim asm = CType(Saved(DocumentTypeEnum.kAssemblyDocumentObject, "ZESPOL.iam"), AssemblyDocument)
        Place(asm, plate, 2) : Place(asm, subAsm, 2) : Place(asm, bought, 1) : Place(asm, reference, 1)
        asm.Save()

        Assert.Equal((True, "BOM wygenerowany pomyślnie!"), RoboBom(_app))

        Dim xl As New Microsoft.Office.Interop.Excel.Application()
        Dim wb = xl.Workbooks.Open(Path.Combine(_ws, "BOM.xls"))
        Dim v = CType(CType(wb.Sheets("Arkusz1"), Microsoft.Office.Interop.Excel.Worksheet).UsedRange.Value2, Object(,))
        wb.Close(False)
        xl.Quit()
        Assert.Equal({"Numer części", "Ilość jednostkowa", "ILOŚĆ"}, {v(1, 2), v(1, 6), v(1, 7)})
        Dim rows = Enumerable.Range(2, v.GetLength(0) - 1).Select(Function(r) $"{v(r, 2)} {v(r, 6)} {v(r, 7)}")
        Assert.Equal({"K-1 Szt. 1", "P-100 Szt. 4", "P-200 Szt. 6"}, rows.OrderBy(Function(r) r))
    End Sub
End Class
