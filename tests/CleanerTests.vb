Imports EVTAVO
Imports Inventor

''' <summary>
''' ROBO CLEANER's analysis beneath its window (the window itself cannot load under Mono), on a small
''' project of stand-in documents made here: Top.iam with a normal part (Plate), a purchased part (Bolt),
''' a reference part (Ref) and a sub-assembly (Sub, holding Washer), analysed as laid out when the window
''' opens. The tree's sorting of parts is CommonTests' (the same analysis).
''' </summary>
Public Class CleanerTests
    Inherits StandInWorkspace

    Public Sub New()
        MyBase.New("CleanerTests_")
    End Sub

    Private Function P(ParamArray parts As String()) As String
        Return Path.Combine({_ws}.Concat(parts).ToArray())
    End Function

    Private Function SavePart(filePath As String, bom As BOMStructureEnum) As String
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        Dim part = CType(_app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        part.ComponentDefinition.BOMStructure = bom
        part.SaveAs(filePath, False)
        Return filePath
    End Function

    Private Function SaveAssembly(filePath As String, ParamArray children As String()) As AssemblyDocument
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        Dim asm = CType(_app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        For Each child In children
            asm.ComponentDefinition.Occurrences.Add(child, Nothing)
        Next
        asm.SaveAs(filePath, False)
        Return asm
    End Function

    ''' <summary>The project, analysed as the window does.</summary>
    Private Function MakeProject(topName As String, plateName As String, subName As String, washerName As String) As BudowanieDrzewaIJegoAnaliza
        Dim plate = SavePart(P(plateName), BOMStructureEnum.kNormalBOMStructure)
        Dim bolt = SavePart(P("Bolt.ipt"), BOMStructureEnum.kPurchasedBOMStructure)
        Dim ref = SavePart(P("Ref.ipt"), BOMStructureEnum.kReferenceBOMStructure)
        Dim washer = SavePart(P("SUB", washerName), BOMStructureEnum.kNormalBOMStructure)
        Dim subAsm = SaveAssembly(P("SUB", subName), washer).FullFileName
        Dim top = SaveAssembly(P(topName), plate, bolt, ref, subAsm)
        Return New BudowanieDrzewaIJegoAnaliza(top, _app)
    End Function

    <Fact>
    Public Sub FileNameUsedInTwoFoldersIsAConflictGroup()
        Dim builder = MakeProject("Top.iam", "Plate.ipt", "Sub.iam", "Plate.ipt")

        Dim group = Assert.Single(ConflictGroup.BuildGroups(builder.UniqueDocuments, builder.TreeRoot.FilePath))

        Assert.Equal("Plate.ipt", group.FileName)
        Assert.Equal({P("Plate.ipt"), P("SUB", "Plate.ipt")}, group.Options.Select(Function(o) o.FullPath).OrderBy(Function(x) x))
        Assert.True(group.Options.Single(Function(o) o.FullPath = P("Plate.ipt")).IsInMainFolder)
        Assert.False(group.IsResolved)
    End Sub
End Class
