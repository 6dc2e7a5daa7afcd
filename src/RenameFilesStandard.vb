' Assigns a new temporary file path to each eligible document in an Inventor assembly tree and
' records it in a dictionary that the caller supplies, keyed by the original path. The constructor
' stores the caller's collections and makes sure a TEMP folder exists next to the active assembly.
' Either renaming method groups eligible nodes by depth and walks the levels from the root down,
' so a parent is named before its children. RenameFilesByLevel builds hierarchical numbers that
' embed the parent's new name, while RenameFilesByLevelSimple uses flat A/P counters. Paths
' already in the dictionary are skipped, and matching drawings get paths in a Rysunki subfolder.
Imports System.IO
Imports System.Windows.Forms
Imports Inventor
Public Class RenameFilesStandard
    ''' <summary>
    ''' Maps each original document path to its new TEMP path; both renaming methods add to this
    ''' caller-owned dictionary, and any key already present blocks renaming of that path.
    ''' </summary>
    Private documentNewNames As Dictionary(Of String, String)
    ''' <summary>
    ''' Paths that may be renamed; nodes outside this set get no name, but their children are still
    ''' visited.
    ''' </summary>
    Private normalPartsDocuments As HashSet(Of String)
    ''' <summary>
    ''' A node's drawing is renamed only when its DrawingPath is in this set and includeDrawings is
    ''' True.
    ''' </summary>
    Private drawingDocuments As HashSet(Of String)
    Private includeDrawings As Boolean
    ''' <summary>
    ''' Folder of the active assembly, or an empty string without one, in which case every TEMP path
    ''' below becomes relative.
    ''' </summary>
    Private rootDirectory As String

    'Konstruktor - obiekt tworzony w trybie gotowości
    Public Sub New(ByVal activeDoc As AssemblyDocument, ByVal documentNewNames As Dictionary(Of String, String), ByVal normalPartsDocuments As HashSet(Of String), ByVal drawingDocuments As HashSet(Of String), ByVal includeDrawings As Boolean)
        ' The constructor keeps references to the caller's collections, so names added later are
        ' visible to the caller.
        Me.documentNewNames = documentNewNames
        Me.normalPartsDocuments = normalPartsDocuments
        Me.drawingDocuments = drawingDocuments
        Me.includeDrawings = includeDrawings

        ' Pobieramy katalog główny
        Me.rootDirectory = If(activeDoc IsNot Nothing, System.IO.Path.GetDirectoryName(activeDoc.FullFileName), "")

        ' Upewniamy się, że katalog TEMP istnieje, aby był gotowy do zapisu plików
        Dim tempFolder As String = System.IO.Path.Combine(rootDirectory, "TEMP")
        ' Creating TEMP up front lets both renaming methods build paths under it without checking;
        ' with an empty root it is created relative to the working directory.
        If Not System.IO.Directory.Exists(tempFolder) Then
            System.IO.Directory.CreateDirectory(tempFolder)
        End If
    End Sub
    'Metoda zmiany nazw
    Public Sub RenameFilesByLevel(ByVal rootNode As AssemblyTreeNode, Optional ByVal prefix As String = "")

        ' Counters are keyed by "parentPart-level", so each parent starts its own sequence at 01;
        ' they exist only for this call.
        Dim assemblyCounters As New Dictionary(Of String, Integer)()
        Dim partsCounters As New Dictionary(Of String, Integer)()
        Dim nodesByLevel As New Dictionary(Of Integer, List(Of AssemblyTreeNode))()
        CollectNodesByLevel(rootNode, 0, nodesByLevel, normalPartsDocuments)

        ' Przetwarzamy poziomy od najwyższego (0) w górę
        For Each level As Integer In nodesByLevel.Keys.OrderBy(Function(l) l)
            ' Levels are taken in ascending order because GenerateFileNumber reads a parent's new
            ' name from documentNewNames, which must already be set.
            For Each node As AssemblyTreeNode In nodesByLevel(level)
                ' A document that appears several times in the tree keeps the name from its first
                ' occurrence, and no counter advances for the repeats.
                If documentNewNames.ContainsKey(node.FilePath) Then Continue For

                Dim baseName As String = GenerateFileNumber(node, assemblyCounters, partsCounters, prefix)
                Dim fileExtension As String = IO.Path.GetExtension(node.FilePath)
                Dim fileNameWithExtension As String = $"{baseName}{fileExtension}"
                ' Example: prefix "P", the first level-1 subassembly "Frame.iam" becomes
                ' TEMP\P-01.00.iam, keeping the original extension.
                Dim tempFilePath As String = IO.Path.Combine(rootDirectory, "TEMP", fileNameWithExtension)

                node.NewFileName = tempFilePath
                ' The name is stored both on the node and in the shared map, and the map entry is
                ' what later children read as their parent's name.
                documentNewNames(node.FilePath) = tempFilePath

                If includeDrawings AndAlso drawingDocuments.Contains(node.DrawingPath) Then
                    Dim tempDrawingsFolder As String = IO.Path.Combine(rootDirectory, "TEMP", "Rysunki")
                    If Not IO.Directory.Exists(tempDrawingsFolder) Then IO.Directory.CreateDirectory(tempDrawingsFolder)
                    ' The drawing takes the same base name but always gets the .idw extension.
                    Dim drawingFileName As String = $"{baseName}.idw"
                    Dim tempDrawingPath As String = IO.Path.Combine(tempDrawingsFolder, drawingFileName)
                    documentNewNames(node.DrawingPath) = tempDrawingPath
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the base name from the node's own Level property. With prefix "P": level 0 gives
    ''' "P-00.00", level-1 assemblies give "P-01.00", "P-02.00" and level-1 parts "P-0.01". A
    ''' level-2 assembly under "P-01.00" has ".00" removed from the parent name and becomes
    ''' "P-01-01.00", while a part there becomes "P-01.01".
    ''' </summary>
    Private Function GenerateFileNumber(
        ByVal node As AssemblyTreeNode,
        ByVal assemblyCounters As Dictionary(Of String, Integer),
        ByVal partsCounters As Dictionary(Of String, Integer),
        ByVal prefix As String) As String


        ' Stays empty for a negative Level, so such a node gets a name made of only its extension.
        Dim numberPart As String = ""
        Dim parentPart As String = ""
        Dim currentLevel As Integer = node.Level

        If currentLevel = 0 Then
            ' Pierwszy poziom (złożenie)
            parentPart = prefix
            numberPart = $"{prefix}-00.00"
        ElseIf currentLevel = 1 Then
            ' Poziom 1
            parentPart = prefix
            Dim levelKey As String = $"{parentPart}-{currentLevel}"
            If node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                If Not assemblyCounters.ContainsKey(levelKey) Then assemblyCounters(levelKey) = 1
                numberPart = $"{parentPart}-{assemblyCounters(levelKey):00}.00"
                assemblyCounters(levelKey) += 1
            Else
                If Not partsCounters.ContainsKey(levelKey) Then partsCounters(levelKey) = 1
                numberPart = $"{parentPart}-0.{partsCounters(levelKey):00}"
                partsCounters(levelKey) += 1
            End If

        ElseIf currentLevel > 1 Then
            ' Dla poziomów > 1, parentPart to nazwa nadrzędnego pliku
            If Not String.IsNullOrEmpty(node.ParentFilePath) AndAlso documentNewNames.ContainsKey(node.ParentFilePath) Then
                parentPart = IO.Path.GetFileNameWithoutExtension(documentNewNames(node.ParentFilePath))
                ' Removing ".00" keeps child numbers from growing the suffix, e.g. "P-01.00" gives
                ' the stem "P-01"; a parent named "P-0.01" is used unchanged.
                If parentPart.EndsWith(".00") Then
                    parentPart = parentPart.Substring(0, parentPart.Length - 3)
                End If
            Else
                ' Without a named parent, children fall back to the prefix and share its
                ' level-one counter.
                parentPart = prefix
            End If

            ' When the parent part is the prefix, the key is "prefix-1", the level-one key, so
            ' these children continue the level-one sequences; otherwise the key is
            ' "parent-level".
            Dim levelKey As String = $"{parentPart}-{If(parentPart = prefix, 1, currentLevel)}"

            If node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                ' Zespół
                If Not assemblyCounters.ContainsKey(levelKey) Then assemblyCounters(levelKey) = 1
                numberPart = $"{parentPart}-{assemblyCounters(levelKey):00}.00"
                assemblyCounters(levelKey) += 1
            Else
                ' Część
                If Not partsCounters.ContainsKey(levelKey) Then partsCounters(levelKey) = 1
                numberPart = $"{parentPart}.{partsCounters(levelKey):00}"
                partsCounters(levelKey) += 1
            End If

        End If

        Return numberPart
    End Function

    ''' <summary>
    ''' Walks the tree depth-first in pre-order, so each list holds nodes in traversal order, which
    ''' fixes the order in which counters are handed out. Depth is counted through every node,
    ''' including ones that are not collected.
    ''' </summary>
    Private Shared Sub CollectNodesByLevel(
        ByVal node As AssemblyTreeNode,
        ByVal level As Integer,
        ByVal nodesByLevel As Dictionary(Of Integer, List(Of AssemblyTreeNode)),
        ByVal normalPartsDocuments As HashSet(Of String))

        ' Dodajemy tylko dokumenty, które istnieją na dysku (czyli te z normalPartsDocuments)
        If Not String.IsNullOrEmpty(node.FilePath) AndAlso normalPartsDocuments.Contains(node.FilePath) Then
            ' A level gets a list only when it has at least one eligible node, so the level
            ' numbers can have gaps.
            If Not nodesByLevel.ContainsKey(level) Then
                nodesByLevel(level) = New List(Of AssemblyTreeNode)()
            End If
            nodesByLevel(level).Add(node)
        End If

        ' Rekurencyjnie przetwarzamy dzieci
        For Each child As AssemblyTreeNode In node.Children
            CollectNodesByLevel(child, level + 1, nodesByLevel, normalPartsDocuments)
        Next
    End Sub
    'MEtoda zmiany nazw w patternach
    Public Sub RenameFilesByLevelSimple(ByVal rootNode As AssemblyTreeNode, Optional ByVal prefix As String = "")

        ' Unlike the hierarchical variant, one assembly counter and one part counter run across
        ' the whole tree, not per parent.
        Dim assemblyCounter As Integer = 1
        Dim partsCounter As Integer = 1

        Dim nodesByLevel As New Dictionary(Of Integer, List(Of AssemblyTreeNode))()
        CollectNodesByLevel(rootNode, 0, nodesByLevel, normalPartsDocuments)

        ' Przetwarzamy poziomy od najwyższego (0) w górę
        For Each level As Integer In nodesByLevel.Keys.OrderBy(Function(l) l)
            For Each node As AssemblyTreeNode In nodesByLevel(level)
                If documentNewNames.ContainsKey(node.FilePath) Then Continue For

                Dim baseName As String
                ' --- POCZĄTEK NOWEJ LOGIKI NAZEWNICZEJ ---
                ' Jeżeli to jest GŁÓWNE złożenie (Level = 0), daj mu specjalną nazwę '
                If level = 0 Then
                    ' The root gets "A000" and does not advance the assembly counter, so the first
                    ' subassembly is "A001". The check uses the depth from CollectNodesByLevel,
                    ' not node.Level.
                    baseName = "A000"
                ElseIf node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    ' Inne podzespoły dostają oba bazowe numerki (Ax)
                    baseName = $"A{assemblyCounter:000}"
                    ' The format pads to three digits, so the 1000th assembly becomes "A1000".
                    assemblyCounter += 1
                Else
                    ' Części dostają bazowe numerki (Px)
                    baseName = $"P{partsCounter:000}"
                    partsCounter += 1
                End If
                ' --- KONIEC NOWEJ LOGIKI NAZEWNICZEJ ---

                Dim fileExtension As String = IO.Path.GetExtension(node.FilePath)
                ' Example: prefix "P" and the second part "Bolt.ipt" gives "P-P002.ipt" in TEMP.
                Dim fileNameWithExtension As String = $"{prefix}-{baseName}{fileExtension}"
                Dim tempFilePath As String = IO.Path.Combine(rootDirectory, "TEMP", fileNameWithExtension)

                node.NewFileName = tempFilePath
                documentNewNames(node.FilePath) = tempFilePath

                If includeDrawings AndAlso drawingDocuments.Contains(node.DrawingPath) Then
                    Dim tempDrawingsFolder As String = IO.Path.Combine(rootDirectory, "TEMP", "Rysunki")
                    If Not IO.Directory.Exists(tempDrawingsFolder) Then IO.Directory.CreateDirectory(tempDrawingsFolder)
                    ' Here the drawing name omits the prefix, e.g. "A001.idw", unlike the model
                    ' file.
                    Dim drawingFileName As String = $"{baseName}.idw"
                    Dim tempDrawingPath As String = IO.Path.Combine(tempDrawingsFolder, drawingFileName)
                    documentNewNames(node.DrawingPath) = tempDrawingPath
                End If
            Next
        Next
    End Sub


End Class
