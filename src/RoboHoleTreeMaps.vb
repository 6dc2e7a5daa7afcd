''' <summary>
''' Flattens an analysed assembly tree into lookup tables keyed by normalised file path or by node
''' key, all compared ignoring case. RoboHoleTreeMapsBuilder.Build checks that the analyzer already
''' has a tree, walks it depth-first through TraverseNode and fills one RoboHoleTreeMaps in place.
''' Each node with both its own path and a parent path also yields one RoboHoleOccurrenceRecord,
''' which is filed under its component and under its parent assembly. Assembly-to-component links
''' are first gathered in sets and turned into sorted lists at the end, and record lists are sorted
''' by LocalPathKey.
''' </summary>
Public Class RoboHoleTreeMaps
    ''' <summary>
    ''' Normalised path of the analyzer's top assembly, or empty when reading its file name throws.
    ''' </summary>
    Public Property TopAssemblyPath As String = String.Empty

    ' ============================================================
    '  FAIL-SAFE dictionaries (OrdinalIgnoreCase wszędzie)
    ' ============================================================

    Public Property FilePathToNodesMap As New Dictionary(Of String, List(Of AssemblyTreeNode))(StringComparer.OrdinalIgnoreCase)
    Public Property AssemblyFilePathToNodesMap As New Dictionary(Of String, List(Of AssemblyTreeNode))(StringComparer.OrdinalIgnoreCase)
    Public Property PartFilePathToNodesMap As New Dictionary(Of String, List(Of AssemblyTreeNode))(StringComparer.OrdinalIgnoreCase)
    Public Property NodeKeyToNodeMap As New Dictionary(Of String, AssemblyTreeNode)(StringComparer.OrdinalIgnoreCase)

    Public Property ComponentToAssembliesMap As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Parent assembly path to its distinct direct component paths, sorted ignoring case; filled
    ''' only after the traversal ends.
    ''' </summary>
    Public Property AssemblyToComponentsMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The same record objects are shared with AssemblyToOccurrenceRecordsMap, grouped here by
    ''' component path and there by parent assembly path.
    ''' </summary>
    Public Property ComponentToOccurrenceRecordsMap As New Dictionary(Of String, List(Of RoboHoleOccurrenceRecord))(StringComparer.OrdinalIgnoreCase)
    Public Property AssemblyToOccurrenceRecordsMap As New Dictionary(Of String, List(Of RoboHoleOccurrenceRecord))(StringComparer.OrdinalIgnoreCase)
End Class

''' <summary>
''' Snapshot of one placement: its keys and tree data, plus whether its normalised path is in the
''' analyzer's normal, purchased and reference-only document sets.
''' </summary>
Public Class RoboHoleOccurrenceRecord
    Public Property NodeKey As String = String.Empty
    Public Property FilePath As String = String.Empty
    Public Property ParentAssemblyFilePath As String = String.Empty
    Public Property LocalPathKey As String = String.Empty
    Public Property OccName As String = String.Empty
    Public Property Level As Integer
    Public Property DocumentType As Inventor.DocumentTypeEnum
    Public Property BOMType As String = String.Empty
    Public Property IsDerivedPart As Boolean
    Public Property ExistsInNormalPartsSet As Boolean
    Public Property ExistsInPurchasedPartsSet As Boolean
    Public Property ExistsInReferenceOnlySet As Boolean
End Class

Public NotInheritable Class RoboHoleTreeMapsBuilder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws when the analyzer or its TreeRoot is missing, so analyzer.Build() must run first;
    ''' each call returns a new maps object.
    ''' </summary>
    Public Shared Function Build(analyzer As BudowanieDrzewaIJegoAnaliza) As RoboHoleTreeMaps
        If analyzer Is Nothing Then Throw New ArgumentNullException(NameOf(analyzer))
        If analyzer.TreeRoot Is Nothing Then
            Throw New InvalidOperationException("Analyzer.TreeRoot jest Nothing. Najpierw analyzer.Build().")
        End If

        Dim maps As New RoboHoleTreeMaps()

        ' A failure reading the top assembly's file name leaves TopAssemblyPath empty instead of
        ' stopping the build.
        Try
            maps.TopAssemblyPath = NormalizePath(analyzer.AssemblyDocument.FullFileName)
        Catch
            maps.TopAssemblyPath = ""
        End Try

        ' Tymczasowa mapa setów ASM -> COMP, żeby na końcu zamienić na deterministyczne List(Of String)
        Dim asmToCompsSet As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        TraverseNode(analyzer, analyzer.TreeRoot, maps, asmToCompsSet)

        ' Finalizacja Assembly->Components
        For Each kv In asmToCompsSet
            ' Turning each set into a sorted list makes the order repeatable, e.g. {B.ipt, a.ipt}
            ' becomes [a.ipt, B.ipt] because the comparison ignores case.
            Dim lst = kv.Value.ToList()
            lst.Sort(StringComparer.OrdinalIgnoreCase)
            maps.AssemblyToComponentsMap(kv.Key) = lst
        Next

        ' Domyślne sortowanie occurrence rec:
        For Each lst In maps.ComponentToOccurrenceRecordsMap.Values
            ' Records with equal LocalPathKey keep no guaranteed relative order, since List.Sort
            ' is not stable.
            lst.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(a.LocalPathKey, b.LocalPathKey))
        Next

        For Each lst In maps.AssemblyToOccurrenceRecordsMap.Values
            lst.Sort(Function(a, b) StringComparer.OrdinalIgnoreCase.Compare(a.LocalPathKey, b.LocalPathKey))
        Next

        Return maps
    End Function

    ' ============================================================
    '  Rekurencyjny przebieg drzewa
    ' ============================================================

    Private Shared Sub TraverseNode(analyzer As BudowanieDrzewaIJegoAnaliza,
                                    node As AssemblyTreeNode,
                                    maps As RoboHoleTreeMaps,
                                    assemblyToComponentsSet As Dictionary(Of String, HashSet(Of String)))
        ' Visits each node before its children and passes the same maps down, so every level
        ' writes into shared collections; Nothing nodes and children are skipped.
        If node Is Nothing Then Exit Sub

        Dim filePath As String = NormalizePath(node.FilePath)
        ' The key joins local path and file path, so two placements of one file at different local
        ' paths get different keys.
        Dim nodeKey As String = BuildStableNodeKey(node)

        ' NodeKey -> Node
        If Not maps.NodeKeyToNodeMap.ContainsKey(nodeKey) Then
            ' Only the first node for a key is kept; a later node with the same key still reaches
            ' the path maps below.
            maps.NodeKeyToNodeMap(nodeKey) = node
        End If

        ' FilePath -> Nodes (fail-safe: jeśli path pusty, pomijamy)
        If Not String.IsNullOrWhiteSpace(filePath) Then
            ' A node whose path normalises to empty gets a NodeKey entry but no path map entry.
            AddToListDict(maps.FilePathToNodesMap, filePath, node)

            ' Only assembly and part nodes are split out; any other type appears only in
            ' FilePathToNodesMap.
            Select Case node.DocumentType
                Case Inventor.DocumentTypeEnum.kAssemblyDocumentObject
                    AddToListDict(maps.AssemblyFilePathToNodesMap, filePath, node)
                Case Inventor.DocumentTypeEnum.kPartDocumentObject
                    AddToListDict(maps.PartFilePathToNodesMap, filePath, node)
            End Select
        End If

        ' ===== legalny occurrence-record: node ma parenta i ścieżki są niepuste =====
        Dim parentPath As String = NormalizePath(node.ParentFilePath)

        ' A node missing either its own or its parent path adds no record and no
        ' component-assembly link.
        If Not String.IsNullOrWhiteSpace(filePath) AndAlso Not String.IsNullOrWhiteSpace(parentPath) Then
            ' The three set flags look up the normalised path, so they depend on the analyzer's
            ' sets holding paths in that same form.
            Dim rec As New RoboHoleOccurrenceRecord() With {
                .NodeKey = nodeKey,
                .FilePath = filePath,
                .ParentAssemblyFilePath = parentPath,
                .LocalPathKey = SafeLocalPathKey(node),
                .OccName = If(node.OccName, ""),
                .Level = node.Level,
                .DocumentType = node.DocumentType,
                .BOMType = If(node.BOMType, ""),
                .IsDerivedPart = node.IsDerivedPart,
                .ExistsInNormalPartsSet = analyzer.NormalPartsDocuments.Contains(filePath),
                .ExistsInPurchasedPartsSet = analyzer.PurchasedPartsDocuments.Contains(filePath),
                .ExistsInReferenceOnlySet = analyzer.ReferenceOnlyDocuments.Contains(filePath)
            }

            ' a) ComponentToOccurrences
            AddToListDict(maps.ComponentToOccurrenceRecordsMap, filePath, rec)

            ' b) AssemblyToOccurrences
            AddToListDict(maps.AssemblyToOccurrenceRecordsMap, parentPath, rec)

            ' c) ComponentToAssemblies (zapis tylko gdy parentPath nie pusty)
            AddToHashSetDict(maps.ComponentToAssembliesMap, filePath, parentPath)

            ' d) dla mapy AssemblyToComponents: ASM=parentPath, COMP=filePath
            AddToHashSetDict(assemblyToComponentsSet, parentPath, filePath)
        End If

        If node.Children IsNot Nothing Then
            For Each ch In node.Children
                TraverseNode(analyzer, ch, maps, assemblyToComponentsSet)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A derived part with local path L and file P gives "L|DERIVED|P", any other node "L|FILE|P";
    ''' a blank local path becomes "&lt;ROOT&gt;".
    ''' </summary>
    Private Shared Function BuildStableNodeKey(node As AssemblyTreeNode) As String
        If node Is Nothing Then Return "<null-node>"

        Dim localPath As String = SafeLocalPathKey(node)
        Dim filePath As String = NormalizePath(node.FilePath)

        If String.IsNullOrWhiteSpace(localPath) Then localPath = "<ROOT>"

        If node.IsDerivedPart Then
            Return localPath & "|DERIVED|" & filePath
        End If

        Return localPath & "|FILE|" & filePath
    End Function

    ''' <summary>
    ''' Yields an empty string when LocalPathKey is Nothing or reading it throws, so callers never
    ''' get Nothing.
    ''' </summary>
    Private Shared Function SafeLocalPathKey(node As AssemblyTreeNode) As String
        If node Is Nothing Then Return ""
        Try
            Return If(node.LocalPathKey, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' GetFullPath resolves a relative path against the current directory; if it throws on an
    ''' invalid path, the trimmed input is returned unchanged.
    ''' </summary>
    Private Shared Function NormalizePath(p As String) As String
        If String.IsNullOrWhiteSpace(p) Then Return ""
        Try
            Return IO.Path.GetFullPath(p).Trim()
        Catch
            Return p.Trim()
        End Try
    End Function

    ' ============================================================
    '  Fail-safe dictionary helpers
    ' ============================================================

    Private Shared Sub AddToListDict(Of T)(dict As Dictionary(Of String, List(Of T)),
                                          key As String,
                                          value As T)
        ' Blank keys are silently dropped; the list is created on first use and every value is
        ' appended, duplicates included.
        If String.IsNullOrWhiteSpace(key) Then Exit Sub

        Dim lst As List(Of T) = Nothing
        If Not dict.TryGetValue(key, lst) Then
            lst = New List(Of T)()
            dict.Add(key, lst)
        End If
        lst.Add(value)
    End Sub

    Private Shared Sub AddToHashSetDict(dict As Dictionary(Of String, HashSet(Of String)),
                                       key As String,
                                       value As String)
        ' Blank keys or values are ignored, and new sets ignore case, so paths that differ only in
        ' case count once.
        If String.IsNullOrWhiteSpace(key) OrElse String.IsNullOrWhiteSpace(value) Then Exit Sub

        Dim hs As HashSet(Of String) = Nothing
        If Not dict.TryGetValue(key, hs) Then
            hs = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            dict.Add(key, hs)
        End If
        hs.Add(value)
    End Sub

End Class
