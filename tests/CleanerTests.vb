Imports EVTAVO
Imports Inventor

''' <summary>
''' ROBO CLEANER's pipeline beneath its window (the window itself cannot load under Mono), on a small
''' project of stand-in documents made here: Top.iam with a normal part (Plate, with its drawing), a
''' purchased part (Bolt), a reference part (Ref) and a sub-assembly (Sub, holding Washer). The
''' analysis runs on the project as laid out when the window opens; the renaming on the new project
''' folder as CopyFilesToSelectedFolder leaves it for KOPIUJ: normal files and their drawings staged
''' flat in TEMP, purchased and reference files in their folders, the new project's workspace active.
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

    ''' <summary>The project, analysed as the window does; staged: laid out as the copy step leaves it.</summary>
    Private Function MakeProject(staged As Boolean, topName As String, plateName As String, subName As String, washerName As String) As BudowanieDrzewaIJegoAnaliza
        Dim folder = If(staged, P(RoboFolders.TempName), _ws)
        Dim subFolder = If(staged, folder, Path.Combine(folder, "SUB"))
        Dim plate = SavePart(Path.Combine(folder, plateName), BOMStructureEnum.kNormalBOMStructure)
        Dim bolt = SavePart(If(staged, P(RoboFolders.PurchasedName, "Bolt.ipt"), P("Bolt.ipt")), BOMStructureEnum.kPurchasedBOMStructure)
        Dim ref = SavePart(If(staged, P(RoboFolders.ReferenceName, "Ref.ipt"), P("Ref.ipt")), BOMStructureEnum.kReferenceBOMStructure)
        Dim washer = SavePart(Path.Combine(subFolder, washerName), BOMStructureEnum.kNormalBOMStructure)
        Dim subAsm = SaveAssembly(Path.Combine(subFolder, subName), washer).FullFileName
        Directory.CreateDirectory(Path.Combine(folder, RoboFolders.DrawingsName))
        System.IO.File.WriteAllText(Path.Combine(folder, RoboFolders.DrawingsName, Path.ChangeExtension(plateName, ".idw")), "drawing")
        Dim top = SaveAssembly(Path.Combine(folder, topName), plate, bolt, ref, subAsm)
        Return New BudowanieDrzewaIJegoAnaliza(top, _app)
    End Function

    ''' <summary>The renamer as StartCopyProcess makes and runs it (oldCopyPath: the new project folder).</summary>
    Private Function Rename(builder As BudowanieDrzewaIJegoAnaliza, simple As Boolean, isNewProject As Boolean) As Dictionary(Of String, String)
        Dim renamer As New RenameFilesSmart(_app, builder.AllDocumentsSorted, builder.NormalParts, "", builder.AllAssemblyDocuments,
                                            builder.TopAssemblyPaths, builder.TreeRoot, "PRJ", simple)
        renamer.DetectUsedNamesForContinuation(docs:=builder.AllPartDocuments, asms1:=builder.AllAssemblyDocuments, isNewProject:=isNewProject)
        Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        renamer.ApplySmartRenaming(names, builder.AllDocumentsSorted, asmMap:=builder.ChildParentMap, oldCopyPath:=_ws, newName:="PRJ")
        Return names
    End Function

    <Fact>
    Public Sub ProjectPartsAreSortedIntoNormalPurchasedAndReferenceWithTheDrawingFound()
        Dim builder = MakeProject(False, "Top.iam", "Plate.ipt", "Sub.iam", "Washer.ipt")

        Assert.Equal({P("Plate.ipt"), P("SUB", "Sub.iam"), P("SUB", "Washer.ipt"), P("Top.iam")}, builder.NormalPartsDocuments.OrderBy(Function(x) x))
        Assert.Equal({P("Bolt.ipt")}, builder.PurchasedPartsDocuments)
        Assert.Equal({P("Ref.ipt")}, builder.ReferenceOnlyDocuments)
        Assert.Equal({P(RoboFolders.DrawingsName, "Plate.idw")}, builder.DrawingDocuments)
    End Sub

    <Fact>
    Public Sub NewProjectByLevelNamesNormalDocumentsAndTheirDrawingOutOfTemp()
        Dim builder = MakeProject(True, "Top.iam", "Plate.ipt", "Sub.iam", "Washer.ipt")

        Dim names = Rename(builder, simple:=False, isNewProject:=True)

        Assert.Equal(P("PRJ-00.00.iam"), names(P(RoboFolders.TempName, "Top.iam")))
        Assert.Equal(P("PRJ-00.01.ipt"), names(P(RoboFolders.TempName, "Plate.ipt")))
        Assert.Equal(P("PRJ-01.00.iam"), names(P(RoboFolders.TempName, "Sub.iam")))
        Assert.Equal(P("PRJ-01.01.ipt"), names(P(RoboFolders.TempName, "Washer.ipt")))
        Assert.Equal(P(RoboFolders.DrawingsName, "PRJ-00.01.idw"), names(P(RoboFolders.TempName, RoboFolders.DrawingsName, "Plate.idw")))
        Assert.Equal(5, names.Count)
    End Sub

    <Fact>
    Public Sub ContinuedSimpleProjectKeepsSchemeNamesAndSkipsTheirNumbers()
        Dim builder = MakeProject(True, "PRJ-A000.iam", "Plate.ipt", "PRJ-A001.iam", "Washer.ipt")
        SavePart(P("OLD", "PRJ-P001.ipt"), BOMStructureEnum.kNormalBOMStructure)
        builder.AllPartDocuments.Add(P("OLD", "PRJ-P001.ipt"))

        Dim names = Rename(builder, simple:=True, isNewProject:=False)

        Assert.Equal(P("PRJ-A000.iam"), names(P(RoboFolders.TempName, "PRJ-A000.iam")))
        Assert.Equal(P("PRJ-A001.iam"), names(P(RoboFolders.TempName, "PRJ-A001.iam")))
        Assert.Equal(P("PRJ-P002.ipt"), names(P(RoboFolders.TempName, "Plate.ipt")))
        Assert.Equal(P("PRJ-P003.ipt"), names(P(RoboFolders.TempName, "Washer.ipt")))
    End Sub

    <Fact>
    Public Sub ContinuedByLevelProjectSkipsUsedNumbersOfEitherPadding()
        Dim builder = MakeProject(True, "PRJ-00.00.iam", "Plate.ipt", "Sub.iam", "Washer.ipt")
        builder.AllPartDocuments.Add(SavePart(P("OLD", "PRJ-00.01.ipt"), BOMStructureEnum.kNormalBOMStructure))
        builder.AllAssemblyDocuments.Add(SaveAssembly(P("OLD", "PRJ-01.00.iam")).FullFileName)

        Dim names = Rename(builder, simple:=False, isNewProject:=False)

        Assert.Equal(P("PRJ-00.00.iam"), names(P(RoboFolders.TempName, "PRJ-00.00.iam")))
        Assert.Equal(P("PRJ-00.02.ipt"), names(P(RoboFolders.TempName, "Plate.ipt")))
        Assert.Equal(P("PRJ-02.00.iam"), names(P(RoboFolders.TempName, "Sub.iam")))
        Assert.Equal(P("PRJ-02.01.ipt"), names(P(RoboFolders.TempName, "Washer.ipt")))
    End Sub

    <Fact>
    Public Sub FileNameUsedInTwoFoldersIsAConflictGroup()
        Dim builder = MakeProject(False, "Top.iam", "Plate.ipt", "Sub.iam", "Plate.ipt")

        Dim group = Assert.Single(ConflictGroup.BuildGroups(builder.UniqueDocuments, builder.TreeRoot.FilePath))

        Assert.Equal("Plate.ipt", group.FileName)
        Assert.Equal({P("Plate.ipt"), P("SUB", "Plate.ipt")}, group.Options.Select(Function(o) o.FullPath).OrderBy(Function(x) x))
        Assert.True(group.Options.Single(Function(o) o.FullPath = P("Plate.ipt")).IsInMainFolder)
        Assert.False(group.IsResolved)
    End Sub
End Class
