Imports Inventor
Imports System.IO

''' <summary>
''' Drzewo złożenia (AssemblyTreeNode) i jego analiza: dokumenty unikalne, części normalne, kupne i
''' odniesienia, rysunki (plik "&lt;nazwa modelu&gt;.idw" w przestrzeni roboczej projektu).
''' Konstruktor od razu buduje drzewo; Build buduje je od nowa z postępem i kontrolą folderu rysunków.
''' </summary>
Public Class BudowanieDrzewaIJegoAnaliza
    ''' <summary>
    ''' The host application, used only in ZnajdzRysunki to read the active project's workspace
    ''' path.
    ''' </summary>
    Private ReadOnly _app As Inventor.Application

    ''' <summary>
    ''' Set by Analizuj on every rebuild, so Build always works on the assembly last passed to the
    ''' constructor or BudujDrzewoZlozenia.
    ''' </summary>
    Public Property AssemblyDocument As AssemblyDocument
    ''' <summary>
    ''' Replaced with a new root node on every rebuild. The nodes' Children lists hold the tree, and
    ''' ZnajdzRysunki later sets their drawing flags.
    ''' </summary>
    Public Property TreeRoot As AssemblyTreeNode

    ''' <summary>Każdy model drzewa (i podzespołów kupnych) oraz znalezione rysunki.</summary>
    Public ReadOnly Property UniqueDocuments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds one chosen .idw per model name. Each drawing is also added to UniqueDocuments.
    ''' </summary>
    Public ReadOnly Property DrawingDocuments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Części i złożenia o strukturze BOM normalnej (lub nierozłącznej), razem z głównym złożeniem.</summary>
    Public ReadOnly Property NormalPartsDocuments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds occurrences whose effective BOM is purchased, parts and assemblies alike.
    ''' </summary>
    Public ReadOnly Property PurchasedPartsDocuments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Dokumenty wewnątrz złożeń kupnych (nie wchodzą do drzewa).</summary>
    Public ReadOnly Property SkippedPurchasedSubcomponents As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Dokumenty tylko jako odniesienie (BOM odniesienie, bazy części pochodnych), nie normalne ani kupne.</summary>
    Public ReadOnly Property ReferenceOnlyDocuments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds every non-assembly document met as a tree node, whatever its BOM. Bases of derived
    ''' parts are not added here.
    ''' </summary>
    Public ReadOnly Property AllPartDocuments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property AllAssemblyDocuments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Części (.ipt) spośród NormalPartsDocuments.</summary>
    Public ReadOnly Property NormalParts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Złożenia pierwszego poziomu pod głównym złożeniem.</summary>
    Public ReadOnly Property TopAssemblyPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Dokument → złożenia, które go bezpośrednio zawierają.</summary>
    Public ReadOnly Property ChildParentMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Nazwa modelu bez rozszerzenia → ścieżka jego rysunku.</summary>
    Public ReadOnly Property DrawingCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>UniqueDocuments alfabetycznie: najpierw modele, potem rysunki.</summary>
    Public ReadOnly Property AllDocumentsSorted As List(Of String)
        Get
            ' OrderBy on a Boolean puts False before True, so every non-.idw path comes first and
            ' the drawings come last.
            Return UniqueDocuments.OrderBy(Function(p) p.EndsWith(".idw", StringComparison.OrdinalIgnoreCase)) _
                                  .ThenBy(Function(p) p, StringComparer.OrdinalIgnoreCase).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Base documents of derived parts, collected by UtworzWezel during the walk and filtered into
    ''' ReferenceOnlyDocuments after it.
    ''' </summary>
    Private ReadOnly _bases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Documents whose effective BOM is reference, collected by DodajDokument and filtered the same
    ''' way after the walk.
    ''' </summary>
    Private ReadOnly _references As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The tree is built at once, with no progress or status callbacks and no drawings-folder
    ''' check.
    ''' </summary>
    Public Sub New(asmDoc As AssemblyDocument, app As Inventor.Application)
        _app = app
        BudujDrzewoZlozenia(asmDoc)
    End Sub

    ''' <summary>
    ''' Buduje od nowa drzewo i zbiory dla złożenia doc (staje się AssemblyDocument).
    ''' </summary>
    Public Sub BudujDrzewoZlozenia(doc As AssemblyDocument)
        ' The 0..100 range has no effect here because the progress callback is Nothing.
        Analizuj(doc, Nothing, False, Nothing, 0, 100, Nothing)
    End Sub

    ''' <summary>
    ''' Jak BudujDrzewoZlozenia dla AssemblyDocument, z postępem (progressStart..progressEnd) i
    ''' statusem. sprawdzFolderRysunkow: rysunek modelu normalnego leżący tylko poza folderem
    ''' rysunków trafia do rysunkiPozaFolderem (gdy podany).
    ''' </summary>
    Public Sub Build(reportProgress As Action(Of Integer), sprawdzFolderRysunkow As Boolean, rysunkiPozaFolderem As HashSet(Of String),
                     progressStart As Integer, progressEnd As Integer, reportStatus As Action(Of String))
        ' Rebuilds from the current AssemblyDocument, which the constructor has already set.
        Analizuj(AssemblyDocument, reportProgress, sprawdzFolderRysunkow, rysunkiPozaFolderem, progressStart, progressEnd, reportStatus)
    End Sub

    Private Sub Analizuj(doc As AssemblyDocument, reportProgress As Action(Of Integer), sprawdzFolderRysunkow As Boolean, rysunkiPozaFolderem As HashSet(Of String),
                         progressStart As Integer, progressEnd As Integer, reportStatus As Action(Of String))
        ' The sets are read-only properties, so they are cleared in place rather than replaced. A
        ' caller holding one of them sees the new contents after the rebuild.
        AssemblyDocument = doc
        For Each s In New HashSet(Of String)() {UniqueDocuments, DrawingDocuments, NormalPartsDocuments, PurchasedPartsDocuments, SkippedPurchasedSubcomponents,
                                                ReferenceOnlyDocuments, AllPartDocuments, AllAssemblyDocuments, NormalParts, TopAssemblyPaths, _bases, _references}
            s.Clear()
        Next
        ChildParentMap.Clear()
        DrawingCache.Clear()

        reportStatus?.Invoke("Budowanie drzewa złożenia...")
        reportProgress?.Invoke(progressStart)

        Dim rootPath As String = doc.FullFileName
        ' The root gets BOM code "N", level 0, empty parent path and occurrence name, and a
        ' PathFromRoot that starts with the assembly's file name without extension.
        TreeRoot = UtworzWezel(doc, rootPath, "N", 0, String.Empty, String.Empty, New List(Of String) From {Path.GetFileNameWithoutExtension(rootPath)})
        TreeRoot.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject
        ' Registering the root as a normal assembly puts it in NormalPartsDocuments and
        ' AllAssemblyDocuments.
        DodajDokument(rootPath, DocumentTypeEnum.kAssemblyDocumentObject, BOMStructureEnum.kNormalBOMStructure)
        ' The recursive walk starts with no inherited BOM, so first-level occurrences use their
        ' own effective structure.
        DodajWystapienia(TreeRoot, doc.ComponentDefinition.Occurrences, Nothing)

        ' Odniesienia (BOM i bazy części pochodnych) zostają tylko te, które nie są normalne ani kupne.
        For Each p In _references.Concat(_bases)
            ' This runs only after the whole walk, so a document that is reference in one place
            ' but normal or purchased anywhere else is left out.
            If Not NormalPartsDocuments.Contains(p) AndAlso Not PurchasedPartsDocuments.Contains(p) Then ReferenceOnlyDocuments.Add(p)
        Next
        For Each p In _bases
            ' Bases join UniqueDocuments so that ZnajdzRysunki also looks for their drawings.
            UniqueDocuments.Add(p)
        Next

        ' Reports the midpoint with integer division. For example, a start of 20 and an end of 60
        ' gives 20 + 40 \ 2 = 40.
        reportProgress?.Invoke(progressStart + (progressEnd - progressStart) \ 2)
        reportStatus?.Invoke("Wyszukiwanie rysunków...")
        ZnajdzRysunki(sprawdzFolderRysunkow, rysunkiPozaFolderem)
        reportProgress?.Invoke(progressEnd)
    End Sub

    ''' <summary>
    ''' inheritedBom: Nothing albo struktura złożenia-rodzica "odniesienie", która przechodzi na dzieci.
    ''' </summary>
    Private Sub DodajWystapienia(parent As AssemblyTreeNode, occurrences As Object, inheritedBom As BOMStructureEnum?)
        ' The parameter is late-bound, so Nothing is checked here rather than relying on the
        ' caller.
        If occurrences Is Nothing Then Return
        For Each occ As ComponentOccurrence In occurrences
            ' Suppressed occurrences and their whole subtrees stay out of the tree and out of
            ' every set.
            If occ.Suppressed Then Continue For
            Dim def As Object = occ.Definition
            ' Virtual components have no file, so they are skipped, as is a missing definition.
            If def Is Nothing OrElse TypeOf def Is VirtualComponentDefinition Then Continue For

            Dim childDoc As Document = def.Document
            Dim childPath As String = childDoc.FullFileName
            ' A document without a saved file name cannot be keyed by path and is skipped.
            If String.IsNullOrWhiteSpace(childPath) Then Continue For

            ' An inherited reference structure overrides the occurrence's own BOM, so everything
            ' under a reference assembly is marked "R".
            Dim bom As BOMStructureEnum = If(inheritedBom, EfektywnaStrukturaBom(occ))
            Dim docType As DocumentTypeEnum = childDoc.DocumentType
            ' PathFromRoot copies the parent's list and appends this occurrence name, for example
            ' [Main, Sub:1, Bolt:2]. Sibling nodes therefore share no list.
            Dim node = UtworzWezel(childDoc, childPath, KodBom(bom), parent.Level + 1, parent.FilePath, occ.Name,
                                   New List(Of String)(parent.PathFromRoot) From {occ.Name})
            node.DocumentType = docType
            parent.Children.Add(node)

            If Not ChildParentMap.ContainsKey(childPath) Then ChildParentMap(childPath) = New List(Of String)()
            ' The same child placed several times in one parent records that parent only once.
            If Not ChildParentMap(childPath).Contains(parent.FilePath, StringComparer.OrdinalIgnoreCase) Then ChildParentMap(childPath).Add(parent.FilePath)

            DodajDokument(childPath, docType, bom)
            ' Parts stop here. Only assemblies go on to top-level registration and recursion.
            If docType <> DocumentTypeEnum.kAssemblyDocumentObject Then Continue For
            ' A first-level assembly counts as top-level unless it is purchased or reference.
            ' Phantom assemblies are included.
            If parent Is TreeRoot AndAlso bom <> BOMStructureEnum.kPurchasedBOMStructure AndAlso bom <> BOMStructureEnum.kReferenceBOMStructure Then
                TopAssemblyPaths.Add(childPath)
            End If

            If bom = BOMStructureEnum.kPurchasedBOMStructure Then
                ' Złożenie kupne: jego składniki nie wchodzą do drzewa.
                For Each subDoc As Document In childDoc.AllReferencedDocuments
                    If String.IsNullOrWhiteSpace(subDoc.FullFileName) Then Continue For
                    ' Sub-documents of a purchased assembly get no nodes and no ChildParentMap
                    ' entries. They are still recorded so their drawings can be found.
                    SkippedPurchasedSubcomponents.Add(subDoc.FullFileName)
                    UniqueDocuments.Add(subDoc.FullFileName)
                Next
            Else
                ' A reference assembly passes "reference" to its children. Otherwise the inherited
                ' value, usually Nothing, is passed on, so children below a phantom or normal
                ' assembly use their own BOM.
                DodajWystapienia(node, def.Occurrences, If(bom = BOMStructureEnum.kReferenceBOMStructure, bom, inheritedBom))
            End If
        Next
    End Sub

    Private Function UtworzWezel(doc As Document, filePath As String, bomType As String, level As Integer, parentPath As String,
                                 occName As String, pathFromRoot As List(Of String)) As AssemblyTreeNode
        Dim node As New AssemblyTreeNode With {
            .FilePath = filePath,
            .FileNameFull = filePath,
            .FileLocation = Path.GetDirectoryName(filePath) & "\",
            .FinalName = Path.GetFileName(filePath),
            .BOMType = bomType,
            .Level = level,
            .ParentFilePath = parentPath,
            .OccName = occName,
            .PathFromRoot = pathFromRoot
        }
        ' If the property set or either property cannot be read, PartNumber and StockNumber keep
        ' their defaults and the node is still returned.
        Try
            Dim dtp = doc.PropertySets("Design Tracking Properties")
            node.PartNumber = CStr(dtp.Item("Part Number").Value)
            node.StockNumber = CStr(dtp.Item("Stock Number").Value)
        Catch
        End Try

        If doc.DocumentType = DocumentTypeEnum.kPartDocumentObject Then
            Try
                ' Every readable base path goes both onto the node and into _bases. An error stops
                ' the loop but keeps the paths added so far.
                For Each derived In doc.ComponentDefinition.ReferenceComponents.DerivedPartComponents
                    Dim basePath As String = derived.ReferencedDocumentDescriptor.FullDocumentName
                    If String.IsNullOrWhiteSpace(basePath) Then Continue For
                    node.DerivedPartPaths.Add(basePath)
                    _bases.Add(basePath)
                Next
            Catch
            End Try
            ' A part is marked derived when at least one base path was read, and both flags get
            ' the same value.
            node.IsDerivedPart = node.DerivedPartPaths.Count > 0
            node.HasDerivedParts = node.IsDerivedPart
        End If
        Return node
    End Function

    Private Sub DodajDokument(filePath As String, docType As DocumentTypeEnum, bom As BOMStructureEnum)
        UniqueDocuments.Add(filePath)
        ' Anything that is not an assembly counts as a part here.
        If docType = DocumentTypeEnum.kAssemblyDocumentObject Then AllAssemblyDocuments.Add(filePath) Else AllPartDocuments.Add(filePath)

        Select Case bom
            Case BOMStructureEnum.kPurchasedBOMStructure
                PurchasedPartsDocuments.Add(filePath)
            Case BOMStructureEnum.kReferenceBOMStructure
                _references.Add(filePath)
            ' Phantom documents join only UniqueDocuments and the type set, never a BOM set.
            Case BOMStructureEnum.kPhantomBOMStructure
            Case Else
                ' Normal, inseparable and any other structure land here.
                NormalPartsDocuments.Add(filePath)
                If docType <> DocumentTypeEnum.kAssemblyDocumentObject Then NormalParts.Add(filePath)
        End Select
    End Sub

    ''' <summary>
    ''' Rysunek modelu to "&lt;nazwa modelu&gt;.idw" w przestrzeni roboczej (bez folderów OldVersions);
    ''' pierwszeństwo ma plik w folderze rysunków.
    ''' </summary>
    Private Sub ZnajdzRysunki(sprawdzFolderRysunkow As Boolean, rysunkiPozaFolderem As HashSet(Of String))
        Dim workspace As String = Nothing
        Try
            ' If no active project or workspace can be read, the error is ignored and the
            ' assembly's own folder is used instead.
            workspace = _app.DesignProjectManager.ActiveDesignProject.WorkspacePath
        Catch
        End Try
        If String.IsNullOrWhiteSpace(workspace) Then workspace = Path.GetDirectoryName(AssemblyDocument.FullFileName)
        ' With no usable folder the method returns before OznaczRysunki, so no node is marked and
        ' DrawingCache stays empty.
        If String.IsNullOrWhiteSpace(workspace) OrElse Not Directory.Exists(workspace) Then Return

        ' The trailing separator makes the prefix test match only files inside that exact folder,
        ' not a sibling folder whose name merely starts the same way.
        Dim drawingsFolder As String = Path.GetFullPath(Path.Combine(workspace, RoboFolders.DrawingsName)).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
        Dim candidates As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each idw In Directory.EnumerateFiles(workspace, "*.idw", SearchOption.AllDirectories)
            ' Separators on both sides match only a whole OldVersions folder segment, at any
            ' depth.
            If idw.IndexOf(Path.DirectorySeparatorChar & "OldVersions" & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) >= 0 Then Continue For
            Dim key = Path.GetFileNameWithoutExtension(idw)
            If Not candidates.ContainsKey(key) Then candidates(key) = New List(Of String)()
            candidates(key).Add(idw)
        Next

        Dim found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The loop iterates over a snapshot because UniqueDocuments gains drawings inside the
        ' loop.
        For Each modelPath In UniqueDocuments.ToList()
            Dim key = Path.GetFileNameWithoutExtension(modelPath)
            ' Models with the same base name, such as A.ipt and A.iam, share one drawing. The
            ' first model met decides it.
            If found.ContainsKey(key) OrElse Not candidates.ContainsKey(key) Then Continue For
            Dim inFolder = candidates(key).FirstOrDefault(Function(p) Path.GetFullPath(p).StartsWith(drawingsFolder, StringComparison.OrdinalIgnoreCase))
            ' With no candidate in the drawings folder, the first file in enumeration order is
            ' used.
            Dim drawing As String = If(inFolder, candidates(key)(0))
            found(key) = drawing
            DrawingCache(key) = drawing
            DrawingDocuments.Add(drawing)
            UniqueDocuments.Add(drawing)
            ' Only drawings of normal models are reported as lying outside the drawings folder,
            ' and only when the check is on and a set was supplied.
            If inFolder Is Nothing AndAlso sprawdzFolderRysunkow AndAlso rysunkiPozaFolderem IsNot Nothing AndAlso NormalPartsDocuments.Contains(modelPath) Then
                rysunkiPozaFolderem.Add(drawing)
            End If
        Next

        OznaczRysunki(TreeRoot, found)
    End Sub

    Private Shared Sub OznaczRysunki(node As AssemblyTreeNode, found As Dictionary(Of String, String))
        Dim drawing As String = Nothing
        ' Matching uses the file name without extension, the same key as found, so every node of a
        ' model gets that model's drawing.
        If found.TryGetValue(Path.GetFileNameWithoutExtension(node.FilePath), drawing) Then
            node.HasDrawing = True
            node.DrawingPath = drawing
        End If
        For Each child In node.Children
            OznaczRysunki(child, found)
        Next
    End Sub

    ''' <summary>
    ''' Jawna struktura BOM wystąpienia wygrywa; Default/Varies bierze strukturę definicji.
    ''' </summary>
    Private Shared Function EfektywnaStrukturaBom(occ As ComponentOccurrence) As BOMStructureEnum
        Dim bom As BOMStructureEnum = occ.BOMStructure
        ' An explicit BOM on the occurrence wins. Default and both "varies" values fall back to
        ' the definition's own structure.
        If bom <> BOMStructureEnum.kDefaultBOMStructure AndAlso bom <> BOMStructureEnum.kVariesBOMStructure AndAlso bom <> BOMStructureEnum.kBOMStructureVaries Then Return bom
        Return CType(occ.Definition.BOMStructure, BOMStructureEnum)
    End Function

    ''' <summary>
    ''' Maps the structure to the one-letter code stored in AssemblyTreeNode.BOMType. Everything
    ''' other than purchased, reference and phantom, including inseparable, becomes "N".
    ''' </summary>
    Private Shared Function KodBom(bom As BOMStructureEnum) As String
        Select Case bom
            Case BOMStructureEnum.kPurchasedBOMStructure : Return "P"
            Case BOMStructureEnum.kReferenceBOMStructure : Return "R"
            Case BOMStructureEnum.kPhantomBOMStructure : Return "F"
            Case Else : Return "N"
        End Select
    End Function
End Class
