Imports EVTAVO
Imports Inventor

''' <summary>
''' ROBO CLEANER's pipeline beneath its window, on a small project of stand-in documents made here:
''' Top.iam with a normal part (Plate, with its drawing), a purchased part (Bolt), a reference part
''' (Ref) and a sub-assembly (Sub, holding Washer).
''' </summary>
Public Class CleanerTests
    Implements IDisposable

    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "CleanerTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly app As New Inventor.Application()

    Public Sub New()
        Directory.CreateDirectory(root)
        app.DesignProjectManager.ActiveDesignProject.WorkspacePath = root
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(root, True)
        Catch
        End Try
    End Sub

    Private Function P(ParamArray parts As String()) As String
        Return Path.Combine({root}.Concat(parts).ToArray())
    End Function

    Private Function SavePart(filePath As String, bom As BOMStructureEnum) As String
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        Dim part = CType(app.Documents.Add(DocumentTypeEnum.kPartDocumentObject), PartDocument)
        part.ComponentDefinition.BOMStructure = bom
        part.SaveAs(filePath, False)
        Return filePath
    End Function

    Private Function SaveAssembly(filePath As String, ParamArray children As String()) As AssemblyDocument
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        Dim asm = CType(app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject), AssemblyDocument)
        For Each child In children
            asm.ComponentDefinition.Occurrences.Add(child, Nothing)
        Next
        asm.SaveAs(filePath, False)
        Return asm
    End Function

    ''' <summary>The project, analysed as ROBOCLEANER's window does when it opens.</summary>
    Private Function MakeProject(topName As String, plateName As String, subName As String, washerName As String) As BudowanieDrzewaIJegoAnaliza
        Dim plate = SavePart(P(plateName), BOMStructureEnum.kNormalBOMStructure)
        Dim bolt = SavePart(P("Bolt.ipt"), BOMStructureEnum.kPurchasedBOMStructure)
        Dim ref = SavePart(P("Ref.ipt"), BOMStructureEnum.kReferenceBOMStructure)
        Dim washer = SavePart(P("SUB", washerName), BOMStructureEnum.kNormalBOMStructure)
        Dim subAsm = SaveAssembly(P("SUB", subName), washer).FullFileName
        Directory.CreateDirectory(P(RoboFolders.DrawingsName))
        System.IO.File.WriteAllText(P(RoboFolders.DrawingsName, Path.ChangeExtension(plateName, ".idw")), "drawing")
        Dim top = SaveAssembly(P(topName), plate, bolt, ref, subAsm)
        Return New BudowanieDrzewaIJegoAnaliza(top, app)
    End Function

    ''' <summary>The renamer as StartCopyProcess makes and runs it (rootDirectory: the copy's folder).</summary>
    Private Function Rename(builder As BudowanieDrzewaIJegoAnaliza, simple As Boolean, isNewProject As Boolean) As Dictionary(Of String, String)
        Dim renamer As New RenameFilesSmart(app, builder.AllDocumentsSorted, builder.NormalParts, "", builder.AllAssemblyDocuments,
                                            builder.TopAssemblyPaths, builder.TreeRoot, "PRJ", simple)
        renamer.DetectUsedNamesForContinuation(docs:=builder.AllPartDocuments, asms1:=builder.AllAssemblyDocuments, isNewProject:=isNewProject)
        Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        renamer.ApplySmartRenaming(names, builder.AllDocumentsSorted, asmMap:=builder.ChildParentMap, oldCopyPath:=root, newName:="PRJ")
        Return names
    End Function

    <Fact>
    Public Sub ProjectPartsAreSortedIntoNormalPurchasedAndReferenceWithTheDrawingFound()
        Dim builder = MakeProject("Top.iam", "Plate.ipt", "Sub.iam", "Washer.ipt")

        Assert.Equal({P("Plate.ipt"), P("SUB", "Sub.iam"), P("SUB", "Washer.ipt"), P("Top.iam")}, builder.NormalPartsDocuments.OrderBy(Function(x) x))
        Assert.Equal({P("Bolt.ipt")}, builder.PurchasedPartsDocuments)
        Assert.Equal({P("Ref.ipt")}, builder.ReferenceOnlyDocuments)
        Assert.Equal({P(RoboFolders.DrawingsName, "Plate.idw")}, builder.DrawingDocuments)
    End Sub

    <Fact>
    Public Sub NewProjectByLevelNamesNormalDocumentsAndTheirDrawingOnly()
        Dim builder = MakeProject("Top.iam", "Plate.ipt", "Sub.iam", "Washer.ipt")

        Dim names = Rename(builder, simple:=False, isNewProject:=True)

        Assert.Equal(P("PRJ-00.00.iam"), names(P("Top.iam")))
        Assert.Equal(P("PRJ-00.01.ipt"), names(P("Plate.ipt")))
        Assert.Equal(P("PRJ-01.00.iam"), names(P("SUB", "Sub.iam")))
        Assert.Equal(P("PRJ-01.01.ipt"), names(P("SUB", "Washer.ipt")))
        Assert.Equal(P(RoboFolders.DrawingsName, "PRJ-00.01.idw"), names(P(RoboFolders.DrawingsName, "Plate.idw")))
        Assert.False(names.ContainsKey(P("Bolt.ipt")))
        Assert.False(names.ContainsKey(P("Ref.ipt")))
    End Sub

    <Fact>
    Public Sub ContinuedSimpleProjectKeepsSchemeNamesAndSkipsTheirNumbers()
        Dim builder = MakeProject("PRJ-A000.iam", "Plate.ipt", "PRJ-A001.iam", "Washer.ipt")
        SavePart(P("OLD", "PRJ-P001.ipt"), BOMStructureEnum.kNormalBOMStructure)
        builder.AllPartDocuments.Add(P("OLD", "PRJ-P001.ipt"))

        Dim names = Rename(builder, simple:=True, isNewProject:=False)

        Assert.Equal(P("PRJ-A000.iam"), names(P("PRJ-A000.iam")))
        Assert.Equal(P("PRJ-A001.iam"), names(P("SUB", "PRJ-A001.iam")))
        Assert.Equal(P("PRJ-P002.ipt"), names(P("Plate.ipt")))
        Assert.Equal(P("PRJ-P003.ipt"), names(P("SUB", "Washer.ipt")))
    End Sub

    <Fact>
    Public Sub ContinuedByLevelProjectSkipsUsedNumbersOfEitherPadding()
        Dim builder = MakeProject("PRJ-00.00.iam", "Plate.ipt", "Sub.iam", "Washer.ipt")
        builder.AllPartDocuments.Add(SavePart(P("OLD", "PRJ-00.01.ipt"), BOMStructureEnum.kNormalBOMStructure))
        builder.AllAssemblyDocuments.Add(SaveAssembly(P("OLD", "PRJ-01.00.iam")).FullFileName)

        Dim names = Rename(builder, simple:=False, isNewProject:=False)

        Assert.Equal(P("PRJ-00.00.iam"), names(P("PRJ-00.00.iam")))
        Assert.Equal(P("PRJ-00.02.ipt"), names(P("Plate.ipt")))
        Assert.Equal(P("PRJ-02.00.iam"), names(P("SUB", "Sub.iam")))
        Assert.Equal(P("PRJ-02.01.ipt"), names(P("SUB", "Washer.ipt")))
    End Sub

    <Fact>
    Public Sub FileNameUsedInTwoFoldersIsAConflictGroupAndStopsTheFlatCopy()
        Dim builder = MakeProject("Top.iam", "Plate.ipt", "Sub.iam", "Plate.ipt")

        Dim group = Assert.Single(ConflictGroup.BuildGroups(builder.UniqueDocuments, builder.TreeRoot.FilePath))

        Assert.Equal("Plate.ipt", group.FileName)
        Assert.Equal({P("Plate.ipt"), P("SUB", "Plate.ipt")}, group.Options.Select(Function(o) o.FullPath).OrderBy(Function(x) x))
        Assert.True(group.Options.Single(Function(o) o.FullPath = P("Plate.ipt")).IsInMainFolder)
        Assert.False(group.IsResolved)
        Assert.Throws(Of IOException)(Function() New FileCopier().CopyFiles(builder.AllPartDocuments, builder.AllAssemblyDocuments, P("NEW")))
    End Sub

    <Fact>
    Public Sub FileCopierCopiesPartsAndAssembliesFlatIntoTheNewFolder()
        Dim builder = MakeProject("Top.iam", "Plate.ipt", "Sub.iam", "Washer.ipt")

        Dim map = New FileCopier().CopyFiles(builder.AllPartDocuments, builder.AllAssemblyDocuments, P("NEW"))

        Assert.Equal(P("NEW", "Washer.ipt"), map(P("SUB", "Washer.ipt")))
        Assert.Equal(P("NEW", "Top.iam"), map(P("Top.iam")))
        Assert.Equal(6, Directory.GetFiles(P("NEW")).Length)
    End Sub
End Class
