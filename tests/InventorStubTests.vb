Imports EVTAVO
Imports Inventor

' Documents of the Inventor stand-in, made as input, opened and saved through the add-in's own code.
Public Class InventorStubTests
    <Fact>
    Public Sub DocumentMadeAsInputIsChangedAndSavedThroughRoboApiSaveHelper()
        Dim dir = Path.Combine(Path.GetTempPath(), "evtavo-doc-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim partPath = Path.Combine(dir, "P1.ipt")
            Dim maker As New Application()
            Dim input = maker.Documents.Add(DocumentTypeEnum.kPartDocumentObject)
            input.PropertySets("Design Tracking Properties")("Part Number").Value = "P-001"
            input.SaveAs(partPath, False)
            input.Close()

            Dim app As New Application()
            Dim doc As Document = app.Documents.Open(partPath)
            doc.PropertySets("Inventor User Defined Properties").Add("Stal", "MATERIAL")
            RoboApiSaveHelper.Save(doc)
            ' The marker set is added once, however often the document is saved.
            RoboApiSaveHelper.Save(doc)
            Dim copyPath = Path.Combine(dir, "P1_copy.ipt")
            RoboApiSaveHelper.SaveAs(doc, copyPath, True)
            Assert.Equal(partPath, doc.FullFileName)
            Assert.False(doc.Dirty)

            Dim reread As Document = New Application().Documents.Open(copyPath)
            Assert.Equal("P-001", reread.PropertySets("Design Tracking Properties")("Part Number").Value)
            Assert.Equal("Stal", reread.PropertySets("Inventor User Defined Properties")("MATERIAL").Value)
            ' The marker is transient: it never reaches the file.
            Assert.False(reread.AttributeSets.NameIsUsed("ROBOAPI"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
