Imports EVTAVO
Imports Inventor

''' <summary>
''' ROBO CLEANER's pipeline beneath its window, on a small project made here: an assembly with a
''' normal part (with its drawing), a purchased part, a reference part and a sub-assembly.
''' </summary>
Public Class CleanerTests
    Implements IDisposable

    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "CleanerTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(root, True)
        Catch
        End Try
    End Sub

    Private Function MakeFile(ParamArray parts As String()) As String
        Dim p = Path.Combine({root}.Concat(parts).ToArray())
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        System.IO.File.WriteAllText(p, p)
        Return p
    End Function

    Private Shared Function Node(filePath As String, level As Integer, parent As AssemblyTreeNode, bomType As String) As AssemblyTreeNode
        Dim n As New AssemblyTreeNode With {
            .FilePath = filePath, .Level = level, .BOMType = bomType,
            .ParentFilePath = If(parent Is Nothing, "", parent.FilePath),
            .DocumentType = If(filePath.EndsWith(".iam"), DocumentTypeEnum.kAssemblyDocumentObject, DocumentTypeEnum.kPartDocumentObject)}
        If parent IsNot Nothing Then parent.Children.Add(n)
        Return n
    End Function

    ''' <summary>Top(Plate+drawing, Bolt purchased, Ref reference, Sub(Washer)); names given by the caller.</summary>
    Private Function MakeProject(topName As String, plateName As String, subName As String, washerName As String,
                                 ByRef normal As List(Of String), ByRef allDocs As List(Of String)) As AssemblyTreeNode
        Dim top = Node(MakeFile(topName), 0, Nothing, "N")
        Dim plate = Node(MakeFile(plateName), 1, top, "N")
        plate.DrawingPath = MakeFile("Rysunki", Path.ChangeExtension(plateName, ".idw"))
        plate.HasDrawing = True
        Node(MakeFile("Bolt.ipt"), 1, top, "P")
        Node(MakeFile("Ref.ipt"), 1, top, "R")
        Dim subAsm = Node(MakeFile(subName), 1, top, "N")
        Dim washer = Node(MakeFile(washerName), 2, subAsm, "N")
        normal = {top, plate, subAsm, washer}.Select(Function(n) n.FilePath).ToList()
        allDocs = normal.Concat({plate.DrawingPath, Path.Combine(root, "Bolt.ipt"), Path.Combine(root, "Ref.ipt")}).ToList()
        Return top
    End Function

    Private Function Renamer(top As AssemblyTreeNode, normal As List(Of String), allDocs As List(Of String), simple As Boolean) As RenameFilesSmart
        Return New RenameFilesSmart(Nothing, allDocs, normal.Where(Function(p) p.EndsWith(".ipt")), "",
                                    allDocs.Where(Function(p) p.EndsWith(".iam")), {top.FilePath}, top, "PRJ", simple)
    End Function

    <Fact>
    Public Sub NewProjectByLevelNamesNormalDocumentsAndTheirDrawingsOnly()
        Dim normal As List(Of String) = Nothing, allDocs As List(Of String) = Nothing
        Dim top = MakeProject("Top.iam", "Plate.ipt", "Sub.iam", "Washer.ipt", normal, allDocs)
        Dim renamer = Me.Renamer(top, normal, allDocs, False)
        Dim names As New Dictionary(Of String, String)

        renamer.DetectUsedNamesForContinuation(allDocs.Where(Function(p) p.EndsWith(".ipt")), allDocs.Where(Function(p) p.EndsWith(".iam")), True)
        renamer.ApplySmartRenaming(names, allDocs, New Dictionary(Of String, List(Of String)), root, "PRJ")

        Assert.Equal(Path.Combine(root, "PRJ-00.00.iam"), names(Path.Combine(root, "Top.iam")))
        Assert.Equal(Path.Combine(root, "PRJ-00.01.ipt"), names(Path.Combine(root, "Plate.ipt")))
        Assert.Equal(Path.Combine(root, "PRJ-01.00.iam"), names(Path.Combine(root, "Sub.iam")))
        Assert.Equal(Path.Combine(root, "PRJ-01.01.ipt"), names(Path.Combine(root, "Washer.ipt")))
        Assert.Equal(Path.Combine(root, RoboFolders.DrawingsName, "PRJ-00.01.idw"), names(Path.Combine(root, "Rysunki", "Plate.idw")))
        Assert.False(names.ContainsKey(Path.Combine(root, "Bolt.ipt")))
        Assert.False(names.ContainsKey(Path.Combine(root, "Ref.ipt")))
    End Sub

    <Fact>
    Public Sub ContinuedSimpleProjectKeepsSchemeNamesAndSkipsTheirNumbers()
        Dim normal As List(Of String) = Nothing, allDocs As List(Of String) = Nothing
        Dim top = MakeProject("PRJ-A000.iam", "Plate.ipt", "Sub.iam", "PRJ-P001.ipt", normal, allDocs)
        MakeFile("PRJ-A001.iam")
        Dim renamer = Me.Renamer(top, normal, allDocs, True)
        Dim names As New Dictionary(Of String, String)

        renamer.DetectUsedNamesForContinuation(allDocs.Where(Function(p) p.EndsWith(".ipt")),
                                               allDocs.Where(Function(p) p.EndsWith(".iam")).Concat({Path.Combine(root, "PRJ-A001.iam")}), False)
        renamer.ApplySmartRenaming(names, allDocs, New Dictionary(Of String, List(Of String)), root, "PRJ")

        Assert.Equal(Path.Combine(root, "PRJ-A000.iam"), names(Path.Combine(root, "PRJ-A000.iam")))
        Assert.Equal(Path.Combine(root, "PRJ-P001.ipt"), names(Path.Combine(root, "PRJ-P001.ipt")))
        Assert.Equal(Path.Combine(root, "PRJ-P002.ipt"), names(Path.Combine(root, "Plate.ipt")))
        Assert.Equal(Path.Combine(root, "PRJ-A002.iam"), names(Path.Combine(root, "Sub.iam")))
    End Sub

    <Fact>
    Public Sub FileNameUsedInTwoFoldersIsAConflictGroupAndStopsTheFlatCopy()
        Dim main = MakeFile("Top.iam")
        Dim mine = MakeFile("Plate.ipt")
        Dim other = MakeFile("OLD", "Plate.ipt")
        Dim lone = MakeFile("Bolt.ipt")

        Dim groups = ConflictGroup.BuildGroups({main, mine, other, lone}, main)

        Dim group = Assert.Single(groups)
        Assert.Equal("Plate.ipt", group.FileName)
        Assert.Equal({mine, other}, group.Options.Select(Function(o) o.FullPath).OrderBy(Function(p) p.Length))
        Assert.True(group.Options.Single(Function(o) o.FullPath = mine).IsInMainFolder)
        Assert.False(group.IsResolved)

        Assert.Throws(Of IOException)(Function() New FileCopier().CopyFiles({mine, other}, {main}, Path.Combine(root, "NEW")))
    End Sub

    <Fact>
    Public Sub FileCopierCopiesPartsAndAssembliesFlatIntoTheNewFolder()
        Dim main = MakeFile("Top.iam")
        Dim part = MakeFile("SUB", "Plate.ipt")
        Dim target = Path.Combine(root, "NEW")

        Dim map = New FileCopier().CopyFiles({part, part}, {main}, target)

        Assert.Equal(Path.Combine(target, "Plate.ipt"), map(part))
        Assert.Equal(Path.Combine(target, "Top.iam"), map(main))
        Assert.Equal(part, System.IO.File.ReadAllText(map(part)))
    End Sub
End Class
