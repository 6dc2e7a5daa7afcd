' Plans new file names for the documents of a copied Inventor assembly tree, either as flat Simple
' numbers (PRJ-A001, PRJ-P001) or as level-based numbers built from each parent's new name
' (PRJ-01.00, PRJ-01-02.00, PRJ-01.03). Each plan is an old-path to new-path dictionary entry and,
' outside preview, also the node's NewFileName, and a named model's drawing gets a matching .idw
' name in the drawings folder. For a continuation, DetectUsedNamesForContinuation or
' DetectUsedNames first records the base names that already fit the scheme, and the Cont
' generators skip those numbers; a new project renumbers every normal document. ApplySmartRenaming
' or the two Process methods walk the tree and call GenerateFileNumberUniversal with counter
' dictionaries built fresh for each run, plus parentPartCounters, a field cleared at each by-level
' run. A preview writes to a throwaway dictionary and lists the changes in Notepad.
Imports Inventor
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Path = System.IO.Path

Public Class RenameFilesSmart

    ''' <summary>
    ''' Maps old full path to planned new full path. Paths already present are skipped by both
    ''' walks. With the first constructor this is the caller's own dictionary, so non-preview runs
    ''' write straight into it.
    ''' </summary>
    Private documentNewNames As Dictionary(Of String, String)
    ''' <summary>
    ''' Only documents in this set are collected or named. The second constructor fills it, ignoring
    ''' case, with the parts, the assemblies and the root.
    ''' </summary>
    Private ReadOnly normalPartsDocuments As HashSet(Of String)
    ''' <summary>
    ''' Drawings eligible for a new name. Simple mode matches a node's drawing by full path;
    ''' by-level mode matches by file name alone.
    ''' </summary>
    Private ReadOnly drawingDocuments As HashSet(Of String)
    Private ReadOnly includeDrawings As Boolean
    ''' <summary>
    ''' Folder that receives every new name. ApplySmartRenaming replaces it with the copy folder
    ''' when one is given.
    ''' </summary>
    Private rootDirectory As String
    Private ReadOnly userPrefix As String
    ''' <summary>
    ''' Selects New or Cont numbering. DetectUsedNamesForContinuation overwrites it, and the second
    ''' constructor leaves it False until then.
    ''' </summary>
    Private isNewProject As Boolean
    ''' <summary>
    ''' Tree walked by ApplySmartRenaming; the first constructor leaves it Nothing.
    ''' </summary>
    Private ReadOnly rootNode As AssemblyTreeNode
    Private ReadOnly useSimpleNames As Boolean
    ''' <summary>
    ''' Lower-cased base names, without extension, of assemblies that keep their names. Every entry
    ''' holds 1, so the dictionary acts as a set that the Cont generators test with ContainsKey. It
    ''' is Nothing until a Detect method runs.
    ''' </summary>
    Private existingAssemblyCounters As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Same as existingAssemblyCounters, but for every document that is not an assembly.
    ''' </summary>
    Private existingPartCounters As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Next part number per parent base name, used only by New_ByLevel. It is cleared at the start
    ''' of each ProcessFilesByLevel, so a preview followed by a real run numbers alike.
    ''' </summary>
    Private ReadOnly parentPartCounters As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Log folder and file names used while RoboLog.ENABLE_ROBOCLEANER_LOG is on; each Detect
    ''' method clears both files before writing to them.
    ''' </summary>
    Private Const LOG_FOLDER_ROBOCLEANER As String = "ROBOCLEANER"
    Private Const LOG_FILE_USED_ASSY As String = "RenameFilesSmart_Used_Assy.txt"
    Private Const LOG_FILE_USED_PART As String = "RenameFilesSmart_Used_Part.txt"

    ''' <summary>
    ''' Keeps the caller's dictionaries and sets by reference instead of copying them. rootNode
    ''' stays Nothing and useSimpleNames stays False here, so ApplySmartRenaming would walk no tree;
    ''' the tree has to come through the rootNode parameter of the Process methods.
    ''' </summary>
    Public Sub New(activeDoc As AssemblyDocument,
                   documentNewNames As Dictionary(Of String, String),
                   normalPartsDocuments As HashSet(Of String),
                   drawingDocuments As HashSet(Of String),
                   includeDrawings As Boolean,
                   userPrefix As String,
                   isNewProject As Boolean)

        Me.documentNewNames = documentNewNames
        Me.normalPartsDocuments = normalPartsDocuments
        Me.drawingDocuments = drawingDocuments
        Me.includeDrawings = includeDrawings
        ' The active assembly's folder becomes the target folder for every planned name.
        Me.rootDirectory = System.IO.Path.GetDirectoryName(activeDoc.FullFileName)
        Me.isNewProject = isNewProject
        ' Trimmed once here. The Should methods test names against userPrefix plus a dash, while
        ' new numbers use the prefix passed to the Process methods, so both must match for a
        ' continuation to recognise names it made earlier.
        Me.userPrefix = userPrefix.Trim()
    End Sub

    ''' <summary>
    ''' ROBOCLEANER's form: names are planned on the tree of the copied project (rootNode), for its
    ''' normal documents, either Simple (useSimpleNames, the ENG scheme A001/P001) or by level (PL).
    ''' The named documents are the normal parts, the assemblies (allAssemblyDocuments; only those of
    ''' BOM type "N" in the tree get names) and the root. Drawings are the .idw files among
    ''' allDocumentsSorted. partsAngle and topAssemblyPaths take no part in the naming: the tree
    ''' already carries levels and types.
    ''' </summary>
    Public Sub New(app As Inventor.Application,
                   allDocumentsSorted As IEnumerable(Of String),
                   normalParts As IEnumerable(Of String),
                   partsAngle As String,
                   allAssemblyDocuments As IEnumerable(Of String),
                   topAssemblyPaths As IEnumerable(Of String),
                   rootNode As AssemblyTreeNode,
                   userPrefix As String,
                   useSimpleNames As Boolean)

        ' Case-insensitive, so paths that differ only in letter case share one entry.
        Me.documentNewNames = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The root and the assemblies join the parts so that the tree walks treat them as
        ' nameable; the BOMType check later still passes over nodes whose type is not "N".
        Me.normalPartsDocuments = New HashSet(Of String)(normalParts.Concat(allAssemblyDocuments).Concat({rootNode.FilePath}), StringComparer.OrdinalIgnoreCase)
        ' Drawing handling is switched on only when at least one .idw is among the documents.
        Me.drawingDocuments = New HashSet(Of String)(allDocumentsSorted.Where(Function(p) p.EndsWith(".idw", StringComparison.OrdinalIgnoreCase)), StringComparer.OrdinalIgnoreCase)
        Me.includeDrawings = Me.drawingDocuments.Count > 0
        Me.rootNode = rootNode
        ' The target folder defaults to the root assembly's folder until ApplySmartRenaming
        ' supplies the copy folder.
        Me.rootDirectory = System.IO.Path.GetDirectoryName(rootNode.FilePath)
        Me.userPrefix = userPrefix.Trim()
        Me.useSimpleNames = useSimpleNames
    End Sub

    ''' <summary>
    ''' Continuation records the names of the parts (docs) and assemblies (asms1) that keep them
    ''' under the chosen scheme, so new numbers skip them. A new project renames everything and
    ''' records none.
    ''' </summary>
    Public Sub DetectUsedNamesForContinuation(docs As IEnumerable(Of String), asms1 As IEnumerable(Of String), isNewProject As Boolean)
        ' Also switches the generators between New and Cont modes for later runs.
        Me.isNewProject = isNewProject
        ' Fresh empty sets on every call; a new project returns with them empty.
        existingAssemblyCounters = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        existingPartCounters = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If isNewProject Then Exit Sub

        ' A document keeps its name when the active scheme's Should method says no rename. For
        ' example, with prefix PRJ in Simple mode, PRJ-A004.iam is kept and the key prj-a004 is
        ' recorded.
        Dim keepsName As Func(Of String, Boolean) = Function(p) Not If(useSimpleNames, ShouldRenameSimple(p), ShouldRename(p))

        ' Assemblies and parts fill separate sets, so a part name never blocks an assembly number,
        ' or the reverse.
        For Each asmPath In asms1.Where(keepsName)
            existingAssemblyCounters(Path.GetFileNameWithoutExtension(asmPath).ToLowerInvariant()) = 1
        Next
        For Each partPath In docs.Where(keepsName)
            existingPartCounters(Path.GetFileNameWithoutExtension(partPath).ToLowerInvariant()) = 1
        Next

        ' Each log file is cleared and rewritten, so it shows only the latest detection.
        If RoboLog.ENABLE_ROBOCLEANER_LOG Then
            RoboLog.ClearLogFile(LOG_FILE_USED_ASSY, LOG_FOLDER_ROBOCLEANER, True)
            RoboLog.ClearLogFile(LOG_FILE_USED_PART, LOG_FOLDER_ROBOCLEANER, True)
            SaveDictionaryToRoboLog(existingAssemblyCounters, LOG_FILE_USED_ASSY, "Used Assembly Counters")
            SaveDictionaryToRoboLog(existingPartCounters, LOG_FILE_USED_PART, "Used Part Counters")
        End If
    End Sub

    ''' <summary>
    ''' Plans the new names of the copies in oldCopyPath, with newName as prefix, into usedNames
    ''' (old path → new path); paths already there keep their planned names. The tree gives the
    ''' order, so allDocumentsSorted and asmMap are not read here.
    ''' </summary>
    Public Sub ApplySmartRenaming(usedNames As Dictionary(Of String, String),
                                  allDocumentsSorted As IEnumerable(Of String),
                                  asmMap As IDictionary,
                                  oldCopyPath As String,
                                  newName As String)
        ' A blank copy path keeps the current root folder.
        If Not String.IsNullOrWhiteSpace(oldCopyPath) Then rootDirectory = oldCopyPath
        ' Planning writes straight into the caller's dictionary. Paths already in it are skipped
        ' by both walks, so earlier decisions stand.
        documentNewNames = usedNames

        ' Not a preview, so node.NewFileName is set on each named node.
        If useSimpleNames Then
            ProcessFilesSimple(rootNode, newName.Trim(), False)
        Else
            ProcessFilesByLevel(rootNode, newName.Trim(), False)
        End If
    End Sub

    ''' <summary>
    ''' Tree-based form of DetectUsedNamesForContinuation. It collects normal documents by depth and
    ''' records the lower-cased base name of each one that shouldRenameFunc says to keep, split by
    ''' document type. It neither changes isNewProject nor looks at BOMType.
    ''' </summary>
    Public Sub DetectUsedNames(rootNode As AssemblyTreeNode, shouldRenameFunc As Func(Of String, Boolean))
        existingAssemblyCounters = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        existingPartCounters = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        Dim processedDocs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim nodesByLevel As New Dictionary(Of Integer, List(Of AssemblyTreeNode))

        ' Krok 1: Zbierz wszystkie węzły po poziomach
        CollectNodesByLevel(rootNode, 0, nodesByLevel, normalPartsDocuments)

        ' Krok 2: Przetwarzaj po poziomach
        For Each level In nodesByLevel.Keys.OrderBy(Function(l) l)
            For Each node In nodesByLevel(level)
                ' A document reached through several parents is handled only once.
                If processedDocs.Contains(node.FilePath) Then Continue For
                ' Documents that will be renamed free their numbers, so only kept names are
                ' recorded.
                If shouldRenameFunc(node.FilePath) Then Continue For

                processedDocs.Add(node.FilePath)
                Dim currentName = Path.GetFileNameWithoutExtension(node.FilePath)
                Dim key = currentName.ToLowerInvariant()

                ' Anything that is not an assembly counts as a part.
                If node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    If Not existingAssemblyCounters.ContainsKey(key) Then
                        existingAssemblyCounters(key) = 1
                    End If
                Else
                    If Not existingPartCounters.ContainsKey(key) Then
                        existingPartCounters(key) = 1
                    End If
                End If
            Next
        Next

        If RoboLog.ENABLE_ROBOCLEANER_LOG Then

            RoboLog.ClearLogFile(LOG_FILE_USED_ASSY, LOG_FOLDER_ROBOCLEANER, True)
            RoboLog.ClearLogFile(LOG_FILE_USED_PART, LOG_FOLDER_ROBOCLEANER, True)
            SaveDictionaryToRoboLog(existingAssemblyCounters, LOG_FILE_USED_ASSY, "Used Assembly Counters")
            SaveDictionaryToRoboLog(existingPartCounters, LOG_FILE_USED_PART, "Used Part Counters")
        End If

    End Sub


    ''' <summary>
    ''' Plans hierarchical names. The root becomes prefix-00.00 and level-1 assemblies prefix-01.00,
    ''' prefix-02.00; their sub-assemblies become prefix-01-01.00, and parts become parentbase.01,
    ''' where parentbase is the parent's new name without its trailing .00. With isPreview the names
    ''' go to a throwaway dictionary, nodes stay untouched and the list opens in Notepad.
    ''' </summary>
    Public Sub ProcessFilesByLevel(rootNode As AssemblyTreeNode, prefix As String, isPreview As Boolean)
        Dim candidates As New List(Of Tuple(Of String, String))
        ' A preview uses a new dictionary, so it neither fills documentNewNames nor skips the
        ' paths already planned there.
        Dim docNewNames = If(isPreview, New Dictionary(Of String, String), documentNewNames)

        ' === INICJALIZACJA pustych słowników liczników ===
        Dim assemblyCounters As Dictionary(Of String, Integer)
        Dim partsCounters As Dictionary(Of String, Integer)

        If isNewProject Then
            assemblyCounters = New Dictionary(Of String, Integer)()
            partsCounters = New Dictionary(Of String, Integer)()
        Else
            ' Copies, not the recorded sets themselves, so counters added during the run never
            ' change what was recorded, and a second run starts from the same state.
            assemblyCounters = If(existingAssemblyCounters IsNot Nothing, New Dictionary(Of String, Integer)(existingAssemblyCounters), New Dictionary(Of String, Integer)())
            partsCounters = If(existingPartCounters IsNot Nothing, New Dictionary(Of String, Integer)(existingPartCounters), New Dictionary(Of String, Integer)())

        End If

        ' New_ByLevel part numbers per parent restart at 01 for every run.
        parentPartCounters.Clear()

        ' === GŁÓWNE PRZETWARZANIE ===
        ProcessStandardNodeDepthFirst(rootNode, prefix, isPreview, candidates, docNewNames, assemblyCounters, partsCounters)

        ' A preview ends by listing the planned changes; a real run shows nothing.
        If isPreview Then ShowInNotepad(candidates)
    End Sub

    ''' <summary>
    ''' Plans flat names: prefix-Annn for assemblies and prefix-Pnnn for every other document.
    ''' Normal documents are walked level by level from the root, so shallower documents get lower
    ''' numbers within each type. For a new project the root is numbered too; the assembly counter
    ''' starts at 0 and the part counter at 1, so a new tree with prefix PRJ gives root PRJ-A000,
    ''' then assemblies PRJ-A001, PRJ-A002 and parts PRJ-P001 onward.
    ''' </summary>
    Public Sub ProcessFilesSimple(rootNode As AssemblyTreeNode, prefix As String, isPreview As Boolean)
        Dim candidates As New List(Of Tuple(Of String, String))()
        Dim docNewNames = If(isPreview, New Dictionary(Of String, String), documentNewNames)

        ' === INICJALIZACJA SŁOWNIKÓW LICZNIKÓW (jak w ProcessFilesByLevel) ===
        Dim assemblyCounters As New Dictionary(Of String, Integer)
        Dim partsCounters As New Dictionary(Of String, Integer)

        If isNewProject Then
            assemblyCounters("simpleAsm") = 0
            partsCounters("simplePart") = 1
        Else
            ' A continuation starts from a "simpleAsm" or "simplePart" entry of the recorded sets
            ' when one exists, otherwise from 0 and 1; the Cont loop then skips every recorded
            ' name. The sets must already exist, so a Detect method has to run first.
            assemblyCounters("simpleAsm") = If(existingAssemblyCounters.ContainsKey("simpleAsm"), existingAssemblyCounters("simpleAsm"), 0)
            partsCounters("simplePart") = If(existingPartCounters.ContainsKey("simplePart"), existingPartCounters("simplePart"), 1)
        End If

        ' Używamy Dictionary jak w ByLevel
        Dim nodesByLevel As New Dictionary(Of Integer, List(Of AssemblyTreeNode))
        ' Depth here is recursion depth from the root and counts nodes outside
        ' normalPartsDocuments too, while the generators read node.Level.
        CollectNodesByLevel(rootNode, 0, nodesByLevel, normalPartsDocuments)

        For Each level In nodesByLevel.Keys.OrderBy(Function(l) l)
            For Each node In nodesByLevel(level)

                ' A document met again at another place in the tree, or already planned by the
                ' caller, keeps its first name.
                If docNewNames.ContainsKey(node.FilePath) Then Continue For
                ' Only BOM type "N" documents get names; others get no entry at all.
                If node.BOMType <> "N" Then Continue For

                Dim currentFileName = IO.Path.GetFileName(node.FilePath)
                Dim ext = IO.Path.GetExtension(currentFileName)
                Dim newFileName As String = ""
                Dim newFileNumber As String = ""
                Dim needRename As Boolean = True

                ' On a new project the root is numbered like any other assembly.
                If level = 0 AndAlso isNewProject Then
                    ' KRYTYCZNE: Przekazujemy słowniki liczników, prefix, docNewNames i modeName!
                    newFileNumber = GenerateFileNumberUniversal(node, assemblyCounters, partsCounters, prefix, docNewNames, isNewProject, "Simple")
                    newFileName = Path.Combine(rootDirectory, $"{prefix}-{newFileNumber}{ext}")

                ElseIf level = 0 AndAlso Not isNewProject Then
                    newFileName = Path.Combine(rootDirectory, currentFileName)
                    needRename = False

                Else
                    ' Names already in Simple form stay, but they are still recorded, so later
                    ' lookups and drawings find them.
                    If Not ShouldRenameSimple(node.FilePath) Then
                        newFileName = Path.Combine(rootDirectory, currentFileName)
                        needRename = False
                    Else
                        newFileNumber = GenerateFileNumberUniversal(node, assemblyCounters, partsCounters, prefix, docNewNames, isNewProject, "Simple")
                        Dim newFname = $"{prefix}-{newFileNumber}{ext}"
                        newFileName = Path.Combine(rootDirectory, newFname)
                    End If
                End If

                ' node.NewFileName keeps the full rootDirectory path, while the dictionary gets
                ' the path with the temp folder removed.
                If Not isPreview Then node.NewFileName = newFileName
                docNewNames(node.FilePath) = RemoveTempFolderFromPath(newFileName)

                If isPreview Then
                    ' A new project lists every node in preview, even unchanged ones; a
                    ' continuation lists only real changes.
                    If isNewProject Then
                        candidates.Add(Tuple.Create(node.FilePath, newFileName))
                    ElseIf needRename AndAlso currentFileName <> Path.GetFileName(newFileName) Then
                        candidates.Add(Tuple.Create(node.FilePath, newFileName))
                    End If
                End If

                ' Rysunek idw (jak poprzednio)
                If includeDrawings AndAlso Not String.IsNullOrEmpty(node.DrawingPath) AndAlso drawingDocuments.Contains(node.DrawingPath) Then
                    ' A drawing is renamed only when the node's drawing path is itself in
                    ' drawingDocuments. The drawings folder is created even during a preview.
                    Dim drawingsFolder = Path.Combine(rootDirectory, RoboFolders.DrawingsName)
                    If Not Directory.Exists(drawingsFolder) Then Directory.CreateDirectory(drawingsFolder)
                    Dim oldDrawingPath = node.DrawingPath
                    ' The drawing follows the model's new base name; for example, PRJ-A003.iam
                    ' gives PRJ-A003.idw in the drawings folder.
                    Dim newDrawingFileName = $"{Path.GetFileNameWithoutExtension(newFileName)}.idw"
                    Dim newDrawingFullPath = Path.Combine(drawingsFolder, newDrawingFileName)

                    ' A drawing shared by several models takes its name from the first model
                    ' reached.
                    If Not docNewNames.ContainsKey(oldDrawingPath) Then
                        docNewNames(oldDrawingPath) = RemoveTempFolderFromPath(newDrawingFullPath)
                        If isPreview AndAlso Path.GetFileName(oldDrawingPath) <> Path.GetFileName(newDrawingFullPath) Then
                            candidates.Add(Tuple.Create(oldDrawingPath, newDrawingFullPath))
                        End If
                    End If
                End If
            Next
        Next

        If isPreview Then ShowInNotepad(candidates)
    End Sub


    ''' <summary>
    ''' Removes every path segment equal to RoboFolders.TempName, so
    ''' C:\Job\&lt;temp&gt;\PRJ-P001.ipt maps to C:\Job\PRJ-P001.ipt. Separators on both sides mean
    ''' only whole folder names match, and String.Replace matches case-sensitively. A blank path is
    ''' returned unchanged.
    ''' </summary>
    Private Function RemoveTempFolderFromPath(path As String) As String
        If String.IsNullOrWhiteSpace(path) Then Return path

        Dim tempFolderPattern As String = IO.Path.DirectorySeparatorChar & RoboFolders.TempName & IO.Path.DirectorySeparatorChar
        Return path.Replace(tempFolderPattern, IO.Path.DirectorySeparatorChar.ToString())
    End Function


    ''' <summary>
    ''' Anything other than .ipt or .iam is always renamed. Models are kept only when their name
    ''' already fits the by-level pattern.
    ''' </summary>
    Public Function ShouldRename(filePath As String) As Boolean
        If Not filePath.ToLower().EndsWith(".ipt") AndAlso Not filePath.ToLower().EndsWith(".iam") Then
            Return True
        End If

        Return Not IsNameMatchingByLevelStandard(filePath)
    End Function


    Private Function IsNameMatchingByLevelStandard(filePath As String) As Boolean
        Dim currentName = Path.GetFileNameWithoutExtension(filePath)

        ' Nazwa musi zaczynać się od userPrefix + "-"
        If Not currentName.StartsWith(userPrefix & "-", StringComparison.OrdinalIgnoreCase) Then Return False

        ' Drops the prefix and the dash. For example, PRJ-01-02.03 with prefix PRJ leaves
        ' 01-02.03, which matches, while PRJ-01.3 and PRJ-01-2.03 do not.
        Dim namePart = currentName.Substring(userPrefix.Length + 1)

        ' Obsługuje formaty:
        ' 01.01, 01-02.01, 01-02-03.01, 99.99, 99-01.99, 1.01, 12-34.56 itd.
        Dim pattern = "^(\d{1,2})(-\d{2})*\.\d{2}$"
        ' The pattern allows one or two digits, then any number of -NN groups, then a dot and
        ' exactly two digits.
        Return Regex.IsMatch(namePart, pattern)
    End Function

    ''' <summary>
    ''' Returns False, meaning keep, only for prefix-A or prefix-P followed by exactly three digits,
    ''' with an optional -Vn or _Vn suffix. With prefix PRJ, PRJ-A001 and prj-p012_V3 are kept,
    ''' while PRJ-A0001, PRJ-X001 and any name without the prefix are renamed. The extension is not
    ''' checked.
    ''' </summary>
    Public Function ShouldRenameSimple(filePath As String) As Boolean

        Dim currentName = Path.GetFileNameWithoutExtension(filePath)

        ' Jeżeli nie ma prefixu - zdecydowanie przemianować!
        If Not currentName.StartsWith(userPrefix & "-", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim namePart = currentName.Substring(userPrefix.Length + 1)

        ' Obsługa prefixowanych nazw Simple:
        ' np. PRJ-A001, PRJ-P001, PRJ-A001-V02, PRJ-P001-V03
        Dim simpleMatch = Regex.Match(namePart, "^(?<type>[AP])(?<num>\d{3})(?<suffix>([-_])V\d+)?$", RegexOptions.IgnoreCase)
        If simpleMatch.Success Then
            Dim fileType = simpleMatch.Groups("type").Value.ToUpper()
            Dim fileNumber = Integer.Parse(simpleMatch.Groups("num").Value)
            Dim versionSuffix = simpleMatch.Groups("suffix").Value

            ' Pomijamy numery bez sufiksu oraz z sufiksem wersji (_V02/-V03)
            If String.IsNullOrEmpty(versionSuffix) OrElse
           Regex.IsMatch(versionSuffix, "^[-_]V\d+$", RegexOptions.IgnoreCase) Then
                ' Every match reaches this point with an empty or -Vn/_Vn suffix, since the outer
                ' pattern allows nothing else there.
                Return False
            End If
        End If


        ' We wszystkich pozostałych przypadkach - przemianować!
        Return True
    End Function

    ' ===================== POJEDYNCZA FUNKCJA GENEROWANIA LICZNIKÓW =====================
    ' Tryb: "New" (nowy projekt) lub "Cont" (kontynuacja projektu)
    ' ModeName: "Simple" lub "ByLevel" (tryb zmiany nazwy w RenameFilesSmart.vb)
    Private Function GenerateFileNumberUniversal(node As AssemblyTreeNode,
                                                 assemblyCounters As Dictionary(Of String, Integer),
                                                 partsCounters As Dictionary(Of String, Integer),
                                                 prefix As String,
                                                 docNewNames As Dictionary(Of String, String),
                                                 isNewProject As Boolean,
                                                 Optional modeName As String = "ByLevel") As String

        ' modeKey picks one of four branches. The Simple branches return only the number (A001),
        ' while the ByLevel branches return the full base name including the prefix, so their
        ' callers build file names differently.
        Dim modeKey As String = $"{If(isNewProject, "New", "Cont")}_{modeName}"
        ' The level comes from the node itself, not from the depth used by CollectNodesByLevel.
        Dim level As Integer = node.Level
        Dim isAssembly As Boolean = (node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject)


        Select Case modeKey
            Case "New_Simple"
                ' Nowy projekt SIMPLE
                ' PRZYKŁAD 1 -      A001  A002  A003
                '                       P001  P002  P003  P004

                If node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    ' The counter value is formatted to at least three digits and then advanced,
                    ' so consecutive calls give A000, A001 and so on.
                    Dim nextAssembly = assemblyCounters("simpleAsm")
                    Dim newFileNumberForTheAsm = $"A{nextAssembly:000}"
                    assemblyCounters("simpleAsm") = nextAssembly + 1
                    Return newFileNumberForTheAsm
                Else
                    Dim nextPart = partsCounters("simplePart")
                    Dim newFileNumberForThePart = $"P{nextPart:000}"
                    partsCounters("simplePart") = nextPart + 1
                    Return newFileNumberForThePart
                End If

            Case "Cont_Simple"

                ' KONTYNUACJA SIMPLE - PRZYKŁAD

                ' PRZYKŁAD A -                A001 (istnieje) A002 (istnieje) A003 (nowy)
                '                             P001 (istnieje) P002 (istnieje) P003 (nowy)

                ' Zwiększamy licznik, dopóki nazwa jest już używana

                If node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    ' A - zestawy (Assembly)
                    Dim nextAssembly = assemblyCounters("simpleAsm")
                    Dim newFileNumberForTheAsm As String
                    ' The loop tests each name after building it and advances past every try. With
                    ' prj-a001 and prj-a002 recorded and the counter at 1, it returns A003 and
                    ' leaves the counter at 4.
                    Do
                        newFileNumberForTheAsm = $"A{nextAssembly:000}"
                        nextAssembly += 1
                    Loop While existingAssemblyCounters.ContainsKey($"{prefix}-{newFileNumberForTheAsm}".ToLowerInvariant())

                    assemblyCounters("simpleAsm") = nextAssembly
                    Return newFileNumberForTheAsm
                Else
                    ' P - części (Parts)
                    Dim nextPart = partsCounters("simplePart")
                    Dim newFileNumberForThePart As String
                    ' Same skipping as for assemblies, against the recorded part names.
                    Do
                        newFileNumberForThePart = $"P{nextPart:000}"
                        nextPart += 1
                    Loop While existingPartCounters.ContainsKey($"{prefix}-{newFileNumberForThePart}".ToLowerInvariant())

                    partsCounters("simplePart") = nextPart
                    Return newFileNumberForThePart

                End If


            Case "New_ByLevel"
                ' NOWY PROJEKT BY LEVEL

                ' W odróżnieniu od projektów SIMPLE tu mamy faktycznie ZERO - czyli zerowy level
                ' ZEROWY LEVEL to zawsze JOBNUMBER-00.00

                If level = 0 Then
                    ' The root is always prefix-00.00 whatever its type.
                    Return $"{prefix}-00.00"
                End If

                ' Ustal prefix nadrzędny
                Dim parentPrefix As String

                ' Level-1 assemblies number directly under the job prefix, giving PRJ-01.00,
                ' PRJ-02.00.
                If level = 1 AndAlso node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    parentPrefix = prefix
                Else
                    ' Other nodes take the parent's planned name, which the depth-first walk has
                    ' already put in docNewNames. A trailing .00 is stripped, so parent PRJ-01.00
                    ' gives base PRJ-01 and root PRJ-00.00 gives PRJ-00. When no name is planned
                    ' for the parent, the job prefix is the base.
                    If Not String.IsNullOrEmpty(node.ParentFilePath) AndAlso docNewNames.ContainsKey(node.ParentFilePath) Then
                        parentPrefix = Path.GetFileNameWithoutExtension(docNewNames(node.ParentFilePath))
                        If parentPrefix.EndsWith(".00") Then
                            parentPrefix = parentPrefix.Substring(0, parentPrefix.Length - 3)
                        End If
                    Else
                        parentPrefix = prefix
                    End If
                End If

                ' Assembly counters are keyed by parent base, so each parent numbers its
                ' sub-assemblies from 01. Numbers above 99 print as three digits, which
                ' IsNameMatchingByLevelStandard does not accept.
                Dim levelKey = parentPrefix

                If node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    If Not assemblyCounters.ContainsKey(levelKey) Then assemblyCounters(levelKey) = 1
                    ' For example, the third sub-assembly of PRJ-01.00 becomes PRJ-01-03.00.
                    Dim newFileNumberForTheAsmByLevel = $"{parentPrefix}-{assemblyCounters(levelKey):00}.00"
                    assemblyCounters(levelKey) += 1
                    Return newFileNumberForTheAsmByLevel
                Else
                    ' Parts count per parent in parentPartCounters rather than partsCounters. Root
                    ' parts therefore become PRJ-00.01, PRJ-00.02, and parts of PRJ-01.00 become
                    ' PRJ-01.01.
                    If Not parentPartCounters.ContainsKey(parentPrefix) Then parentPartCounters(parentPrefix) = 1
                    Dim newFileNumberForThePartByLevel = $"{parentPrefix}.{parentPartCounters(parentPrefix):00}"
                    parentPartCounters(parentPrefix) += 1
                    Return newFileNumberForThePartByLevel
                End If


            Case "Cont_ByLevel"
                ' KONTYNUACJA BY LEVEL

                If level = 0 Then
                    ' The root is always prefix-00.00 whatever its type.
                    Return $"{prefix}-00.00"
                End If

                ' Ustal prefix nadrzędny
                Dim parentPrefix As String

                If level = 1 AndAlso node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    parentPrefix = prefix
                Else
                    ' Same base rule as in New_ByLevel, but here the parent may have kept its old
                    ' name. Only a trailing .00 is stripped, so a kept parent named OLD gives
                    ' parts OLD.01, OLD.02.
                    If Not String.IsNullOrEmpty(node.ParentFilePath) AndAlso docNewNames.ContainsKey(node.ParentFilePath) Then
                        parentPrefix = Path.GetFileNameWithoutExtension(docNewNames(node.ParentFilePath))
                        If parentPrefix.EndsWith(".00") Then parentPrefix = parentPrefix.Substring(0, parentPrefix.Length - 3)
                    Else
                        parentPrefix = prefix
                    End If
                End If

                Dim levelKey = parentPrefix

                ' Zwiększamy licznik, dopóki nazwa jest już używana

                If node.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                    ' Starts at 1 when the key is absent. The loop then skips recorded names: with
                    ' prj-01-01.00 recorded, the first new sub-assembly under PRJ-01 becomes
                    ' PRJ-01-02.00.
                    If Not assemblyCounters.ContainsKey(levelKey) Then assemblyCounters(levelKey) = 1
                    Dim newAssemblyFileNumber As String
                    Do
                        newAssemblyFileNumber = $"{parentPrefix}-{assemblyCounters(levelKey):00}.00"
                        assemblyCounters(levelKey) += 1
                    Loop While existingAssemblyCounters.ContainsKey(newAssemblyFileNumber.ToLowerInvariant())
                    Return newAssemblyFileNumber
                Else
                    ' In a continuation, parts count in partsCounters per parent base, starting at
                    ' 1 when the key is absent.
                    If Not partsCounters.ContainsKey(levelKey) Then partsCounters(levelKey) = 1

                    Dim partNumber As Integer
                    Dim exists As Boolean

                    Do
                        partNumber = partsCounters(levelKey)
                        Dim newFileNumberForThePart = $"{parentPrefix}.{partNumber:00}"
                        partsCounters(levelKey) = partNumber + 1

                        ' Level-1 parts are checked against both prefix-0.nn and prefix-00.nn, so
                        ' root-part names written with one zero also block their numbers. Deeper
                        ' parts are checked only by their exact name.
                        If level = 1 Then
                            ' Dla Level 1 sprawdzamy bez względu na "0." czy "00."
                            exists = PartKeyExistsWithAnyZeroPadding(prefix, partNumber, existingPartCounters)
                        Else
                            exists = existingPartCounters.ContainsKey(newFileNumberForThePart.ToLowerInvariant())
                        End If
                    Loop While exists

                    ' partNumber holds the last value tried, so this rebuilds the name that passed
                    ' the check.
                    Return $"{parentPrefix}.{partNumber:00}"

                End If
            Case Else
                ' Reached only for an unknown modeName, since isNewProject always gives New or
                ' Cont.
                Throw New InvalidOperationException($"Nieobsługiwany tryb generowania numeru: {modeKey}")
        End Select

    End Function

    ''' <summary>
    ''' Always uses the job prefix, not the parent base. With prefix PRJ and prj-0.03 recorded, part
    ''' number 3 counts as taken.
    ''' </summary>
    Private Function PartKeyExistsWithAnyZeroPadding(prefix As String, partNumber As Integer, existingPartCounters As Dictionary(Of String, Integer)) As Boolean
        Dim key1 = $"{prefix}-0.{partNumber:00}".ToLowerInvariant()   ' np. 99084-0.01
        Dim key2 = $"{prefix}-00.{partNumber:00}".ToLowerInvariant()  ' np. 99084-00.01

        Return existingPartCounters.ContainsKey(key1) OrElse existingPartCounters.ContainsKey(key2)
    End Function

    ''' <summary>
    ''' Adds each node whose path is in normalPartsDocuments to the list for its recursion depth, in
    ''' pre-order. It always descends into the children, so documents under a skipped node still get
    ''' their full depth. A document used at several places is added once per occurrence.
    ''' </summary>
    Private Shared Sub CollectNodesByLevel(node As AssemblyTreeNode,
                                       level As Integer,
                                       nodesByLevel As Dictionary(Of Integer, List(Of AssemblyTreeNode)),
                                       normalPartsDocuments As HashSet(Of String))

        If Not String.IsNullOrEmpty(node.FilePath) AndAlso normalPartsDocuments.Contains(node.FilePath) Then
            If Not nodesByLevel.ContainsKey(level) Then
                nodesByLevel(level) = New List(Of AssemblyTreeNode)()
            End If
            nodesByLevel(level).Add(node)
        End If


        For Each child In node.Children
            CollectNodesByLevel(child, level + 1, nodesByLevel, normalPartsDocuments)
        Next
    End Sub


    ''' <summary>
    ''' Writes the planned changes to rename_preview.txt in the temp folder, overwriting any earlier
    ''' preview, and opens the file in Notepad. With no changes, only a message box appears.
    ''' </summary>
    Private Sub ShowInNotepad(changes As List(Of Tuple(Of String, String)))


        If changes Is Nothing OrElse changes.Count = 0 Then
            MessageBox.Show(
            "Brak zmian – wszystkie pliki są zgodne z aktualnym schematem.",
            "PODGLĄD ZMIAN",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Return
        End If

        Dim tempFile = Path.Combine(Path.GetTempPath(), "rename_preview.txt")

        ' Określenie najdłuższej nazwy modelu (bez ścieżki)
        Dim nameColumnWidth As Integer = changes.Max(Function(c) Path.GetFileName(c.Item1).Length)

        ' Grupowanie tylko po nowej nazwie bez rozszerzenia
        Dim groups = changes.GroupBy(Function(c) IO.Path.GetFileNameWithoutExtension(c.Item2).ToLowerInvariant()).OrderBy(Function(g) g.Key)

        ' Rows are grouped by new base name, so a model and its drawing, which share that base,
        ' sit together, with the model first and the .idw indented below. Old names are padded to
        ' the longest old name plus four, which lines up the arrows.
        Using writer As New StreamWriter(tempFile)
            writer.WriteLine($"Zostaną zmienione nazwy dla {changes.Count} plików:" & vbCrLf)

            For Each group In groups

                Dim sorted = group.OrderBy(Function(c) If(Path.GetExtension(c.Item2).ToLowerInvariant() = ".idw", 1, 0))

                For Each c In sorted
                    Dim oldName = Path.GetFileName(c.Item1)
                    Dim newName = Path.GetFileName(c.Item2)
                    Dim ext = Path.GetExtension(c.Item2).ToLowerInvariant()

                    If ext = ".idw" Then
                        ' Dla rysunków tylko jeden padding
                        writer.WriteLine("   ↳ " & oldName.PadRight(nameColumnWidth + 4) & "→ " & newName)
                    Else
                        writer.WriteLine("• " & oldName.PadRight(nameColumnWidth + 4) & "→ " & newName)
                    End If
                Next
            Next
        End Using

        ' Process.Start launches Notepad without waiting, so the method returns while the file is
        ' still open.
        Process.Start("notepad.exe", tempFile)
    End Sub

    ''' <summary>
    ''' Appends a header, one key = value line per entry in key order, and then a blank line. Any
    ''' exception while logging is caught and dropped, so logging cannot stop the detection.
    ''' </summary>
    Private Sub SaveDictionaryToRoboLog(dict As Dictionary(Of String, Integer), fileName As String, Optional header As String = "")
        If Not RoboLog.ENABLE_ROBOCLEANER_LOG Then Exit Sub
        If dict Is Nothing Then Exit Sub

        Try
            If Not String.IsNullOrWhiteSpace(header) Then
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCLEANER_LOG, fileName, "=== " & header & " ===", LOG_FOLDER_ROBOCLEANER)
            End If

            For Each kvp In dict.OrderBy(Function(x) x.Key)
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCLEANER_LOG, fileName, $"{kvp.Key} = {kvp.Value}", LOG_FOLDER_ROBOCLEANER)
            Next

            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCLEANER_LOG, fileName, "", LOG_FOLDER_ROBOCLEANER)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pre-order walk: a node is named before its children, which lets GenerateFileNumberUniversal
    ''' build a child's number from the parent's entry in docNames. Children are visited even when
    ''' the node itself is skipped for set membership, BOM type or repetition.
    ''' </summary>
    Private Sub ProcessStandardNodeDepthFirst(node As AssemblyTreeNode,
                                               prefix As String,
                                               isPreview As Boolean,
                                               candidates As List(Of Tuple(Of String, String)),
                                               docNames As Dictionary(Of String, String),
                                               assemblyCounters As Dictionary(Of String, Integer),
                                               partsCounters As Dictionary(Of String, Integer))


        If node Is Nothing Then Exit Sub

        If Not String.IsNullOrEmpty(node.FilePath) AndAlso normalPartsDocuments.Contains(node.FilePath) Then
            ' Repeated occurrences keep their first name. Non-"N" nodes get no entry, so their
            ' children fall back to the job prefix as base unless the parent was named elsewhere.
            If Not docNames.ContainsKey(node.FilePath) AndAlso node.BOMType = "N" Then
                Dim currentFileName = Path.GetFileName(node.FilePath)
                Dim ext = Path.GetExtension(currentFileName)

                Dim newFileName As String
                Dim newFileNumber = ""
                ' A new project renames every named node. In a continuation this is recomputed
                ' below.
                Dim needRename = isNewProject

                If isNewProject Then
                    newFileNumber = GenerateFileNumberUniversal(node, assemblyCounters, partsCounters, prefix, docNames, isNewProject)
                    Dim newFname = $"{newFileNumber}{ext}"
                    newFileName = Path.Combine(rootDirectory, newFname)

                Else
                    ' A continuation never renames the root. Other documents are renamed only when
                    ' their current name misses the by-level pattern.
                    needRename = (node.Level <> 0) AndAlso ShouldRename(node.FilePath)

                    If needRename Then
                        newFileNumber = GenerateFileNumberUniversal(node, assemblyCounters, partsCounters, prefix, docNames, isNewProject)
                        Dim newFname = $"{newFileNumber}{ext}"
                        newFileName = Path.Combine(rootDirectory, newFname)

                    Else
                        newFileName = Path.Combine(rootDirectory, currentFileName)
                        ' A kept name serves as its own number, so the drawing below takes the
                        ' model's current base name.
                        newFileNumber = Path.GetFileNameWithoutExtension(currentFileName)

                    End If
                End If

                If Not isPreview Then node.NewFileName = newFileName
                docNames(node.FilePath) = RemoveTempFolderFromPath(newFileName)

                If isPreview Then
                    If isNewProject Then
                        candidates.Add(Tuple.Create(node.FilePath, newFileName))

                    ElseIf needRename AndAlso currentFileName <> Path.GetFileName(newFileName) Then
                        candidates.Add(Tuple.Create(node.FilePath, newFileName))

                    End If
                End If

                ' Here the drawing only has to share a file name with an entry of
                ' drawingDocuments, not its full path as in Simple mode. The drawings folder is
                ' created even during a preview.
                If includeDrawings AndAlso Not String.IsNullOrEmpty(node.DrawingPath) AndAlso drawingDocuments.Any(Function(p) Path.GetFileName(p).Equals(Path.GetFileName(node.DrawingPath), StringComparison.OrdinalIgnoreCase)) Then
                    Dim drawingsFolder = Path.Combine(rootDirectory, RoboFolders.DrawingsName)
                    If Not Directory.Exists(drawingsFolder) Then Directory.CreateDirectory(drawingsFolder)

                    Dim oldDrawingPath = node.DrawingPath
                    ' For example, model PRJ-01.03.ipt gives drawing PRJ-01.03.idw.
                    Dim newDrawingFileName = $"{newFileNumber}.idw"
                    Dim newDrawingFullPath = Path.Combine(drawingsFolder, newDrawingFileName)

                    If Not docNames.ContainsKey(oldDrawingPath) Then
                        docNames(oldDrawingPath) = RemoveTempFolderFromPath(newDrawingFullPath)

                        If isPreview AndAlso Path.GetFileName(oldDrawingPath) <> Path.GetFileName(newDrawingFullPath) Then
                            candidates.Add(Tuple.Create(oldDrawingPath, newDrawingFullPath))

                        End If

                    End If

                End If

            End If

        End If


        If node.Children IsNot Nothing Then
            ' At the root, every non-assembly child is handled before any assembly child, whatever
            ' the order in Children; deeper levels follow the tree's own order.
            If node.Level = 0 Then
                ' Level 0: Najpierw przetwórz wszystkie części (nie-złożenia)
                For Each child In node.Children.Where(Function(c) c IsNot Nothing AndAlso c.DocumentType <> DocumentTypeEnum.kAssemblyDocumentObject).ToList()
                    ProcessStandardNodeDepthFirst(child, prefix, isPreview, candidates, docNames, assemblyCounters, partsCounters)
                Next
                ' Następnie wszystkie złożenia
                For Each child In node.Children.Where(Function(c) c IsNot Nothing AndAlso c.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject).ToList()
                    ProcessStandardNodeDepthFirst(child, prefix, isPreview, candidates, docNames, assemblyCounters, partsCounters)
                Next

            Else
                For Each child In node.Children
                    ProcessStandardNodeDepthFirst(child, prefix, isPreview, candidates, docNames, assemblyCounters, partsCounters)
                Next

            End If
        End If


    End Sub


End Class
