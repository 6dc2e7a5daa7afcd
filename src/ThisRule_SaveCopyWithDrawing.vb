' Saves a copy of an assembly component under a new numbered file name, points the occurrence at
' that copy, and, unless the component's BOM structure is purchased or reference, sets the copy's
' part and stock numbers and clones its drawing with the model reference moved to the copy. Start
' is the interactive entry: it takes the occurrence from its argument or from a single selection,
' saves the component if it is dirty, then reports the outcome through the spinner.
' Start_Automatic shows no UI and returns the copy path or Nothing. Both go through DoCopyReplace,
' which reads PlacementStamp and TargetWorkspacePath, so set these before calling either entry
' point.
Option Strict Off
Imports Inventor

Public Class ThisRule_SaveCopyWithDrawing
    Private ReadOnly _invApp As Inventor.Application
    ''' <summary>
    ''' A single instance is reused; every early exit in Start calls StartForInventor and then
    ''' StopForInventor at once, so the message shows as a finished red status.
    ''' </summary>
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow
    ''' <summary>
    ''' When set, a trailing "_" plus this stamp is removed from the original base name before the
    ''' copy suffix is added, e.g. "Plate_ABC" with stamp "ABC" gives copies named "Plate_Kopia1",
    ''' not "Plate_ABC_Kopia1".
    ''' </summary>
    Public Property PlacementStamp As String = Nothing
    ''' <summary>
    ''' First choice for the copy folder, used only if the directory exists; otherwise
    ''' ResolveCopyWorkspacePath falls back further.
    ''' </summary>
    Public Property TargetWorkspacePath As String = Nothing
    Public Sub New(app As Inventor.Application)
        _invApp = app
    End Sub

    ''' <summary>
    ''' With no argument the occurrence must come from the active assembly's selection set, and that
    ''' set must hold exactly one ComponentOccurrence.
    ''' </summary>
    Public Sub Start(Optional targetOcc As ComponentOccurrence = Nothing)
        Dim occ As ComponentOccurrence = targetOcc

        If occ Is Nothing Then
            Dim asm As AssemblyDocument = TryCast(_invApp.ActiveDocument, AssemblyDocument)
            If asm Is Nothing Then
                spinnerManager.StartForInventor(_invApp, "Bieżący dokument nie jest złożeniem.")
                spinnerManager.StopForInventor(
                    System.Windows.Media.Color.FromRgb(200, 0, 0),
                    "Nie jest złożeniem"
                )
                Return
            End If

            Dim ss = _invApp.ActiveDocument.SelectSet
            If ss Is Nothing OrElse ss.Count <> 1 Then
                spinnerManager.StartForInventor(_invApp, "Wybierz komponent...")
                spinnerManager.StopForInventor(
                    System.Windows.Media.Color.FromRgb(200, 0, 0),
                    "Zaznacz jeden komponent"
                )
                Return
            End If

            ' SelectSet is indexed from 1, so this reads the only selected item.
            occ = TryCast(ss(1), ComponentOccurrence)
            If occ Is Nothing Then
                spinnerManager.StartForInventor(_invApp, "Nieprawidłowy wybór...")
                spinnerManager.StopForInventor(
                    System.Windows.Media.Color.FromRgb(200, 0, 0),
                    "Zaznaczono niewłaściwy obiekt"
                )
                Return
            End If
        End If

        ' 🔹 AUTOZAPIS
        Try
            ' File.Copy in DoCopyReplace copies the file as it is on disk, so unsaved in-memory
            ' edits would be missing from the copy without this save.
            Dim compDoc As Inventor.Document = occ.Definition.Document
            If compDoc IsNot Nothing AndAlso compDoc.Dirty Then
                compDoc.Save2(True)
            End If
        Catch ex As Exception
            spinnerManager.StartForInventor(_invApp, "Błąd zapisu pliku.")
            spinnerManager.StopForInventor(
                System.Windows.Media.Color.FromRgb(200, 0, 0),
                "Nie udało się zapisać komponentu: " & ex.Message
            )
            Return
        End Try

        ' 🔹 KONTYNUACJA
        spinnerManager.StartForInventor(_invApp, "Kopiowanie komponentu...")

        Try
            ' showUI True means DoCopyReplace may already have shown a message box before Nothing
            ' comes back, so the user can see both that box and the red status.
            Dim result As String = DoCopyReplace(occ, True)
            If result IsNot Nothing Then
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0), "Zakończono pomyślnie")
            Else
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Nie udało się skopiować")
            End If
        Catch ex As Exception
            spinnerManager.StopForInventor(
                System.Windows.Media.Color.FromRgb(200, 0, 0),
                "Błąd: " & ex.Message
            )
        End Try
    End Sub
    ''' <summary>
    ''' Skips selection checks, autosave and all message boxes; copySuffixBase goes through
    ''' NormalizeCopySuffixBase, so Nothing gives the default suffix.
    ''' </summary>
    Public Function Start_Automatic(targetOcc As ComponentOccurrence, Optional copySuffixBase As String = Nothing) As String
        If targetOcc Is Nothing Then Return Nothing
        Return DoCopyReplace(targetOcc, False, copySuffixBase)
    End Function

    Private Function DoCopyReplace(occ As ComponentOccurrence,
                                   showUI As Boolean,
                                   Optional copySuffixBase As String = Nothing) As String

        Dim ownerAsm As AssemblyDocument = GetOwnerAssembly(occ)
        If ownerAsm Is Nothing Then
            If showUI Then MsgBox("Nie można ustalić dokumentu złożenia właściciela.", vbCritical)
            Return Nothing
        End If

        ' The BOM structure is read before Replace. For purchased or reference components only the
        ' file copy and the replace are done; properties and drawings are left alone.
        Dim bom As BOMStructureEnum = GetEffectiveBomStructure(occ)
        Dim isPurchasedOrReference As Boolean = Me.IsPurchasedOrReference(bom)

        Dim tr As Inventor.Transaction = Nothing

        Try
            ' The owner assembly is activated first so the transaction opens on it, and the
            ' replace is grouped under one undo step.
            ownerAsm.Activate()
            tr = _invApp.TransactionManager.StartTransaction(ownerAsm, "Zapisz i zamień komponent z rysunkiem")

            Dim originalFile = occ.Definition.Document.FullFileName
            Dim workspacePath As String = ResolveCopyWorkspacePath(ownerAsm, originalFile)
            If String.IsNullOrWhiteSpace(workspacePath) OrElse Not System.IO.Directory.Exists(workspacePath) Then
                If showUI Then MsgBox("Nie można ustalić folderu roboczego dla kopii.", vbCritical)
                Return Nothing
            End If

            Dim originalBaseName As String = System.IO.Path.GetFileNameWithoutExtension(originalFile)
            Dim ext As String = System.IO.Path.GetExtension(originalFile)
            ' Example: "C:\W\Plate_ABC.ipt", stamp "ABC", no suffix argument gives
            ' cleanOriginalBase "Plate", suffixBase "Kopia" and copyBaseName "Plate_Kopia".
            Dim cleanOriginalBase As String = StripExactStamp(originalBaseName, PlacementStamp)
            Dim suffixBase As String = NormalizeCopySuffixBase(copySuffixBase)
            Dim copyBaseName As String = cleanOriginalBase & "_" & suffixBase

            ' Counts up from 1 until the name is free: if Plate_Kopia1.ipt and Plate_Kopia2.ipt
            ' exist, copyPath ends as Plate_Kopia3.ipt.
            Dim n As Integer = 1
            Dim copyPath As String
            Do
                copyPath = System.IO.Path.Combine(workspacePath, $"{copyBaseName}{n}{ext}")
                n += 1
            Loop While System.IO.File.Exists(copyPath)

            System.IO.File.Copy(originalFile, copyPath, True)
            ' Passing False replaces only this occurrence, not the other occurrences of the same
            ' file.
            occ.Replace(copyPath, False)

            ' This name, e.g. "Plate_Kopia3", is reused for Part Number, Stock Number, the drawing
            ' file name and the drawing's NAZWA property.
            Dim copyBaseNoExt As String = System.IO.Path.GetFileNameWithoutExtension(copyPath)

            If Not isPurchasedOrReference Then
                ' Opened without a window. The adaptive flag is cleared only for part documents;
                ' the empty Catch lets assemblies and failures pass on to the property update.
                Dim doc = _invApp.Documents.Open(copyPath, False)
                Try
                    Dim pd = TryCast(doc, PartDocument)
                    If pd IsNot Nothing Then
                        pd.ModelingSettings.AdaptivelyUsedInAssembly = False
                    End If
                Catch
                End Try
                Dim props = doc.PropertySets("Design Tracking Properties")
                props.Item("Part Number").Value = copyBaseNoExt
                props.Item("Stock Number").Value = copyBaseNoExt
                doc.Save()
                ' The document was just saved, so True closes it without saving again.
                doc.Close(True)
            End If

            If Not isPurchasedOrReference Then
                ' The search uses the original base name, stamp included, because the original
                ' drawing is named after the original model file.
                Dim originalDrawingPath As String = FindDrawingReferencingModel(originalFile, workspacePath, originalBaseName)

                If Not String.IsNullOrWhiteSpace(originalDrawingPath) AndAlso System.IO.File.Exists(originalDrawingPath) Then
                    ' The copied drawing always goes into the drawings subfolder of the workspace,
                    ' wherever the original drawing was found.
                    Dim drawingWorkspacePath As String = System.IO.Path.Combine(workspacePath, RoboFolders.DrawingsName)
                    If Not System.IO.Directory.Exists(drawingWorkspacePath) Then
                        System.IO.Directory.CreateDirectory(drawingWorkspacePath)
                    End If
                    Dim copyDrawingPath As String = System.IO.Path.Combine(drawingWorkspacePath, copyBaseNoExt & ".idw")
                    ' Recorded so the cleanup below deletes only a file this run created; a file
                    ' already at that path is overwritten by the copy and then kept.
                    Dim copyDrawingExistedBefore As Boolean = System.IO.File.Exists(copyDrawingPath)

                    System.IO.File.Copy(originalDrawingPath, copyDrawingPath, True)

                    Dim copyDrawDoc As DrawingDocument = Nothing
                    Dim drawingUpdated As Boolean = False

                    Try
                        copyDrawDoc = CType(_invApp.Documents.Open(copyDrawingPath, False), DrawingDocument)

                        ' True only when at least one reference in the copied drawing pointed at
                        ' the original model path and was repointed.
                        drawingUpdated = ReplaceDrawingReference(copyDrawDoc, originalFile, copyPath)

                        If drawingUpdated Then
                            Dim drawingProps = copyDrawDoc.PropertySets("Inventor User Defined Properties")
                            PropertyHelper.UstawPropertyBezpiecznie(drawingProps, "NAZWA", copyBaseNoExt)
                            RoboSaveProxy.SaveOnly(copyDrawDoc)
                        End If

                    Finally
                        If copyDrawDoc IsNot Nothing Then
                            Try
                                copyDrawDoc.Close(drawingUpdated)
                            Catch
                            End Try
                        End If
                    End Try

                    ' A copied drawing that could not be repointed would still show the original
                    ' model, so it is removed.
                    If Not drawingUpdated Then
                        Try
                            If Not copyDrawingExistedBefore AndAlso System.IO.File.Exists(copyDrawingPath) Then
                                System.IO.File.Delete(copyDrawingPath)
                            End If
                        Catch
                        End Try
                    End If
                End If
            End If

            ' Commits the transaction only after the model and drawing steps have finished.
            tr.End()

            Return copyPath

        Catch ex As Exception
            ' Files written by File.Copy are outside the Inventor transaction, so Abort does not
            ' remove them.
            If tr IsNot Nothing Then tr.Abort()
            If showUI Then MsgBox("Wystąpił błąd: " & ex.Message, vbCritical)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Tries, in order: TargetWorkspacePath, the active project's workspace, the owner assembly's
    ''' folder and the original file's folder, and returns "" if all fail. Only the first two are
    ''' checked for existence here; DoCopyReplace checks the result again.
    ''' </summary>
    Private Function ResolveCopyWorkspacePath(ownerAsm As AssemblyDocument, originalPath As String) As String
        If Not String.IsNullOrWhiteSpace(TargetWorkspacePath) AndAlso _
           IO.Directory.Exists(TargetWorkspacePath) Then
            Return IO.Path.GetFullPath(TargetWorkspacePath)
        End If

        Try
            ' Exceptions from the project manager are swallowed so the fallback chain can
            ' continue.
            Dim activeWorkspacePath As String = _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
            If Not String.IsNullOrWhiteSpace(activeWorkspacePath) AndAlso IO.Directory.Exists(activeWorkspacePath) Then
                Return IO.Path.GetFullPath(activeWorkspacePath)
            End If
        Catch
        End Try

        Try
            If ownerAsm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ownerAsm.FullFileName) Then
                Return IO.Path.GetDirectoryName(ownerAsm.FullFileName)
            End If
        Catch
        End Try

        Try
            If Not String.IsNullOrWhiteSpace(originalPath) Then
                Return IO.Path.GetDirectoryName(originalPath)
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Only files named exactly modelBaseName + ".idw" anywhere under the workspace are candidates;
    ''' the first one that really references modelPath wins, otherwise "".
    ''' </summary>
    Private Function FindDrawingReferencingModel(modelPath As String,
                                                 workspacePath As String,
                                                 modelBaseName As String) As String
        If String.IsNullOrWhiteSpace(modelPath) Then Return ""
        If String.IsNullOrWhiteSpace(workspacePath) Then Return ""

        Dim candidates As New List(Of String)()
        Dim expectedDrawingName As String = modelBaseName & ".idw"

        AddDrawingCandidatesByName(candidates, workspacePath, expectedDrawingName)

        For Each drawingPath As String In candidates
            If DrawingReferencesModel(drawingPath, modelPath) Then
                Return drawingPath
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Walks occurrence, then ComponentOccurrences, then AssemblyComponentDefinition, then its
    ''' document. If any link is missing or throws, the active document is used when it is an
    ''' assembly.
    ''' </summary>
    Private Function GetOwnerAssembly(occ As ComponentOccurrence) As AssemblyDocument
        Try
            Dim parentOccs As ComponentOccurrences = TryCast(occ.Parent, ComponentOccurrences)
            If parentOccs IsNot Nothing Then
                Dim asmDef As AssemblyComponentDefinition = TryCast(parentOccs.Parent, AssemblyComponentDefinition)
                If asmDef IsNot Nothing Then
                    Return TryCast(asmDef.Document, AssemblyDocument)
                End If
            End If
        Catch
        End Try

        Return TryCast(_invApp.ActiveDocument, AssemblyDocument)
    End Function

    ''' <summary>
    ''' Case-insensitive and the underscore is required: "Plate_abc" with stamp "ABC" gives "Plate",
    ''' but "PlateABC" is returned unchanged.
    ''' </summary>
    Private Shared Function StripExactStamp(baseName As String, stamp As String) As String
        If String.IsNullOrEmpty(stamp) Then Return baseName
        Dim suffix As String = "_" & stamp
        If baseName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
            Return baseName.Substring(0, baseName.Length - suffix.Length)
        End If
        Return baseName
    End Function

    ''' <summary>
    ''' Uses the occurrence's own BOM structure unless it is default or varies, then the
    ''' definition's, read late-bound (allowed by Option Strict Off). If both fail it returns
    ''' default, which IsPurchasedOrReference treats as false, so the component gets full
    ''' processing.
    ''' </summary>
    Private Function GetEffectiveBomStructure(occ As ComponentOccurrence) As BOMStructureEnum
        If occ Is Nothing Then Return BOMStructureEnum.kDefaultBOMStructure

        Try
            Dim bom As BOMStructureEnum = occ.BOMStructure
            If bom <> BOMStructureEnum.kDefaultBOMStructure AndAlso _
               bom <> BOMStructureEnum.kVariesBOMStructure Then
                Return bom
            End If
        Catch
        End Try

        Try
            Dim def As Object = occ.Definition
            Return CType(CallByName(def, "BOMStructure", CallType.Get), BOMStructureEnum)
        Catch
        End Try

        Return BOMStructureEnum.kDefaultBOMStructure
    End Function

    Private Shared Function IsPurchasedOrReference(bom As BOMStructureEnum) As Boolean
        Return (bom = BOMStructureEnum.kPurchasedBOMStructure OrElse
                bom = BOMStructureEnum.kReferenceBOMStructure)
    End Function

    ''' <summary>
    ''' Recursive search; an exception during enumeration stops it silently and keeps the candidates
    ''' found so far.
    ''' </summary>
    Private Sub AddDrawingCandidatesByName(candidates As List(Of String),
                                           rootFolder As String,
                                           drawingFileName As String)
        If candidates Is Nothing Then Return
        If String.IsNullOrWhiteSpace(rootFolder) Then Return
        If String.IsNullOrWhiteSpace(drawingFileName) Then Return
        If Not IO.Directory.Exists(rootFolder) Then Return

        Try
            For Each path As String In IO.Directory.EnumerateFiles(rootFolder, drawingFileName, IO.SearchOption.AllDirectories)
                AddCandidateIfMissing(candidates, path)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive linear check, so the same path in different letter case is added once.
    ''' </summary>
    Private Shared Sub AddCandidateIfMissing(candidates As List(Of String), path As String)
        If String.IsNullOrWhiteSpace(path) Then Return

        For Each existing As String In candidates
            If existing.Equals(path, StringComparison.OrdinalIgnoreCase) Then Return
        Next

        candidates.Add(path)
    End Sub

    ''' <summary>
    ''' Reuses a drawing that is already open; otherwise opens it without a window and closes it in
    ''' Finally only in that case, so drawings the user has open stay open.
    ''' </summary>
    Private Function DrawingReferencesModel(drawingPath As String, modelPath As String) As Boolean
        If String.IsNullOrWhiteSpace(drawingPath) Then Return False
        If String.IsNullOrWhiteSpace(modelPath) Then Return False
        If Not IO.File.Exists(drawingPath) Then Return False

        Dim drawingDoc As DrawingDocument = Nothing
        Dim openedHere As Boolean = False

        Try
            drawingDoc = TryCast(GetOpenDocumentByFullPath(drawingPath), DrawingDocument)

            If drawingDoc Is Nothing Then
                drawingDoc = TryCast(_invApp.Documents.Open(drawingPath, False), DrawingDocument)
                openedHere = True
            End If

            If drawingDoc Is Nothing Then Return False

            ' Descriptors are indexed from 1. A path that cannot be read becomes "", which
            ' SamePath never matches.
            Dim refDescs As FileDescriptorsEnumerator = drawingDoc.File.ReferencedFileDescriptors
            For i As Integer = 1 To refDescs.Count
                Dim fd As FileDescriptor = refDescs(i)

                Dim refPath As String = ""
                Try
                    refPath = fd.FullFileName
                Catch
                    refPath = ""
                End Try

                If SamePath(refPath, modelPath) Then
                    Return True
                End If
            Next

        Catch
            Return False
        Finally
            If openedHere AndAlso drawingDoc IsNot Nothing Then
                Try
                    drawingDoc.Close(False)
                Catch
                End Try
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Repoints every descriptor matching the old path; a failed ReplaceReference is ignored.
    ''' Returns True if at least one replacement succeeded.
    ''' </summary>
    Private Function ReplaceDrawingReference(drawingDoc As DrawingDocument,
                                             oldModelPath As String,
                                             newModelPath As String) As Boolean
        If drawingDoc Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(oldModelPath) Then Return False
        If String.IsNullOrWhiteSpace(newModelPath) Then Return False

        Dim replacedAny As Boolean = False
        Dim refDescs As FileDescriptorsEnumerator = drawingDoc.File.ReferencedFileDescriptors

        For i As Integer = 1 To refDescs.Count
            Dim fd As FileDescriptor = refDescs(i)

            Dim refPath As String = ""
            Try
                refPath = fd.FullFileName
            Catch
                refPath = ""
            End Try

            If SamePath(refPath, oldModelPath) Then
                Try
                    fd.ReplaceReference(newModelPath)
                    replacedAny = True
                Catch
                End Try
            End If
        Next

        Return replacedAny
    End Function

    Friend Function GetOpenDocumentByFullPath(fullPath As String) As Document
        If String.IsNullOrWhiteSpace(fullPath) Then Return Nothing

        Try
            For Each doc As Document In _invApp.Documents
                Try
                    If Not String.IsNullOrWhiteSpace(doc.FullFileName) AndAlso
                       SamePath(doc.FullFileName, fullPath) Then
                        Return doc
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Compares full paths without trailing separators, ignoring case, e.g. "C:\W\a.ipt" and
    ''' "c:/w/A.IPT" match. Blank input gives False; if GetFullPath throws, the raw strings are
    ''' compared, ignoring case.
    ''' </summary>
    Friend Shared Function SamePath(path1 As String, path2 As String) As Boolean
        If String.IsNullOrWhiteSpace(path1) OrElse String.IsNullOrWhiteSpace(path2) Then Return False

        Try
            Return IO.Path.GetFullPath(path1).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) _
                .Equals(IO.Path.GetFullPath(path2).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar),
                        StringComparison.OrdinalIgnoreCase)
        Catch
            Return path1.Equals(path2, StringComparison.OrdinalIgnoreCase)
        End Try
    End Function
    ''' <summary>
    ''' Example: "  __Wariant " is trimmed to "__Wariant" and its leading underscores removed,
    ''' giving "Wariant". "___" ends empty and becomes "Kopia". "A/B" becomes "A_B" because invalid
    ''' file-name characters are replaced.
    ''' </summary>
    Private Shared Function NormalizeCopySuffixBase(copySuffixBase As String) As String
        Dim suffixBase As String = If(copySuffixBase, "").Trim()

        If String.IsNullOrWhiteSpace(suffixBase) Then
            suffixBase = "Kopia"
        End If

        While suffixBase.StartsWith("_")
            suffixBase = suffixBase.Substring(1)
        End While

        suffixBase = suffixBase.Trim()

        If String.IsNullOrWhiteSpace(suffixBase) Then
            suffixBase = "Kopia"
        End If

        For Each invalidChar As Char In System.IO.Path.GetInvalidFileNameChars()
            suffixBase = suffixBase.Replace(invalidChar, "_"c)
        Next

        Return suffixBase
    End Function
End Class
