' Decides whether the active drawing's title block and project symbol match the settings for the
' active material library, then either repairs the drawing or hands off to ThisRule_ROBOCOPYIDW.
' Start reads the library name, loads SymbolSettings for it, and runs a two-stage decision. The
' first stage looks at the "NORNENOR_NR_PROJEKTU" symbol and the library name. The second looks at
' the sheet's title block and PD symbol. Every success path goes through FinalizeSuccess, which
' purges unused definitions and saves. The repair helpers swallow their own exceptions, so a
' failed repair still reaches the save step.
Option Strict On
Option Explicit On
Imports Inventor
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Collections.Generic
Public Class ThisRule_ROBOTITLEBLOCK

    Private ReadOnly _invApp As Inventor.Application
    ''' <summary>
    ''' Passed on to ThisRule_ROBOCOPYIDW, and after a successful save it makes FinalizeSuccess
    ''' close the drawing.
    ''' </summary>
    Private ReadOnly _isAutomaticMode As Boolean

    Public Sub New(app As Inventor.Application, Optional isAutomaticMode As Boolean = False)
        _invApp = app
        _isAutomaticMode = isAutomaticMode
    End Sub

    ''' <summary>
    ''' Works only on the active sheet of the active drawing. Each branch ends in exactly one of
    ''' three outcomes: a message and exit, a handoff to RunCopyIdw, or FinalizeSuccess.
    ''' </summary>
    Public Sub Start()
        Dim idwDoc = TryCast(_invApp.ActiveDocument, Inventor.DrawingDocument)
        If idwDoc Is Nothing Then
            MsgBox("Brak aktywnego dokumentu rysunku.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' If no project or material library can be read, the name stays empty. The settings lookup
        ' below then runs with an empty key.
        Dim currentMatLib As String = ""
        Try
            currentMatLib = _invApp.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name
        Catch
            currentMatLib = ""
        End Try

        Dim ustawienia As SymbolSettings = Nothing
        ' A lookup that throws is treated like a missing entry, so both cases end in the same
        ' message.
        Try
            ustawienia = SymbolSettings.PobierzUstawieniaSymboli(currentMatLib)
        Catch
            ustawienia = Nothing
        End Try

        If ustawienia Is Nothing Then
            MsgBox("Brak ustawień dla bieżącej biblioteki materiałów (" & currentMatLib & ")." & vbCrLf &
                   "Uzupełnij ustawienia addina (TemplateBindingList).", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Concatenating with "" turns a Nothing value into an empty string before Trim. A value of
        ' "   " therefore becomes "" and stops the rule at the check below.
        Dim expectedTB As String = (ustawienia.ExpectedTitleBlockName & "").Trim()

        If String.IsNullOrWhiteSpace(expectedTB) Then
            MsgBox("ROBOTITLEBLOCK nie może działać, bo w ustawieniach brakuje nazwy docelowej tabelki (TitleBlock)." & vbCrLf & vbCrLf &
                   "Wejdź w: Ustawienia addina → TemplateBindingList → ⚙ Style → wybierz TitleBlock." & vbCrLf &
                   "Dopiero wtedy narzędzie może porównywać i podejmować decyzje (OK / podmień / ROBOCOPYIDW).", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim sheet = idwDoc.ActiveSheet
        Dim typModelu As TypSymbolu = OkreslTypModelu(idwDoc)

        ' Matches on the symbol instance name, case-insensitively, and only on the active sheet.
        Dim projNumSym As Boolean =
            sheet.SketchedSymbols.Cast(Of SketchedSymbol)() _
                .Any(Function(s) String.Equals(s.Name, "NORNENOR_NR_PROJEKTU", StringComparison.OrdinalIgnoreCase))

        Dim isNornenor As Boolean =
            String.Equals(currentMatLib, "NORNENOR", StringComparison.OrdinalIgnoreCase)

        ' macierz:
        ' A) nrP=T, NORNENOR=T: OK -> SAVE (bez tabelki)
        ' B) nrP=T, NORNENOR=F: ROBOCOPYIDW
        ' C) nrP=F, NORNENOR=T: ROBOCOPYIDW
        ' D) nrP=F, NORNENOR=F: sprawdzenie tabelki i symbolu PD

        If projNumSym AndAlso isNornenor Then
            ' Case A: a drawing already carrying the project-number symbol under the NORNENOR
            ' library is saved as is, with no title block or PD check.
            FinalizeSuccess(idwDoc)
            Exit Sub
        End If

        If (Not projNumSym) AndAlso isNornenor Then
            ' Cases B and C, where only one of the two conditions holds, both go to ROBOCOPYIDW.
            RunCopyIdw()
            Exit Sub
        End If

        If projNumSym AndAlso (Not isNornenor) Then
            RunCopyIdw()
            Exit Sub
        End If

        ' 1) jeśli jest tabelka -> sprawdź
        Dim hasTB As Boolean = (sheet.TitleBlock IsNot Nothing)

        ' A sheet without a title block gets an empty name, so tbPoprawna and tbDomyslna are both
        ' False for it.
        Dim curTbName As String =
            If(hasTB, (sheet.TitleBlock.Name & "").Trim(), "")

        ' Case-insensitive comparison: with expectedTB "ABC" and a title block named "abc ", the
        ' name is trimmed to "abc" and counts as correct.
        Dim tbPoprawna As Boolean =
            curTbName.Equals(expectedTB, StringComparison.OrdinalIgnoreCase)

        Dim tbDomyslna As Boolean =
            curTbName.Equals("TABELKA", StringComparison.OrdinalIgnoreCase)

        ' 2) sprawdź symbol PD
        Dim expectedPD As String = GetExpectedPDSymbolName(ustawienia, typModelu)

        ' If no PD name is configured for this model type, this is False without looking at the
        ' sheet. The drawing then goes through EnsureSymbolsByType, which returns at once on an
        ' empty name, and is saved without a PD symbol.
        Dim pdPoprawny As Boolean =
    (Not String.IsNullOrWhiteSpace(expectedPD)) AndAlso
    sheet.SketchedSymbols.Cast(Of SketchedSymbol)() _
         .Any(Function(s)
                  Return String.Equals((s.Name & "").Trim(),
                                       expectedPD,
                                       StringComparison.OrdinalIgnoreCase)
              End Function)

        ' Macierz decyzji

        Select Case True

            ' An empty sheet gets the expected title block and PD symbol, and is then saved.
            Case Not hasTB
                EnsureTbAndPd(idwDoc, sheet, ustawienia, expectedTB, expectedPD)
                FinalizeSuccess(idwDoc)
                Exit Sub

            ' A foreign title block, meaning neither the expected one nor "TABELKA", is not
            ' repaired here; the drawing goes to ROBOCOPYIDW instead.
            Case hasTB AndAlso Not tbPoprawna AndAlso Not tbDomyslna
                RunCopyIdw()
                Exit Sub

            Case hasTB AndAlso Not tbPoprawna AndAlso tbDomyslna
                ' The "TABELKA" block is removed first, because EnsureExpectedTitleBlockOnSheet
                ' keeps any title block already on the sheet. Leaving it would stop the expected
                ' one from being inserted.
                Try : sheet.TitleBlock.Delete() : Catch : End Try
                EnsureTbAndPd(idwDoc, sheet, ustawienia, expectedTB, expectedPD)
                FinalizeSuccess(idwDoc)
                Exit Sub

            Case hasTB AndAlso tbPoprawna AndAlso pdPoprawny
                FinalizeSuccess(idwDoc)
                Exit Sub

            ' The title block is right, so only the PD symbol is refreshed.
            Case hasTB AndAlso tbPoprawna AndAlso Not pdPoprawny
                EnsureSymbolsByType(idwDoc, ustawienia, expectedPD)
                FinalizeSuccess(idwDoc)
                Exit Sub

            Case Else
                ' wszystko inne -> ROBOCOPYIDW
                RunCopyIdw()
                Exit Select

        End Select

    End Sub

    ''' <summary>
    ''' Returns False without placing symbols when the title block could not be placed, and also on
    ''' any exception. The callers in Start save the drawing whatever the result.
    ''' </summary>
    Private Function EnsureTbAndPd(doc As Inventor.DrawingDocument,
                                  sheet As Inventor.Sheet,
                                  ustawienia As SymbolSettings,
                                  expectedTB As String,
                                  expectedPDName As String,
                                  Optional scale As Double = 1.0) As Boolean

        Try
            Dim ok As Boolean = EnsureExpectedTitleBlockOnSheet(doc, sheet, expectedTB, (ustawienia.Szablon & "").Trim())
            If Not ok Then Return False

            EnsureSymbolsByType(doc, ustawienia, expectedPDName, scale)

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A new instance is created on each call with the same application and mode flag, so the other
    ''' rule makes its own decisions about the same active drawing.
    ''' </summary>
    Private Sub RunCopyIdw()
        Dim copyIdw As New ThisRule_ROBOCOPYIDW(_invApp, _isAutomaticMode)
        copyIdw.Start()
    End Sub

    ''' <summary>
    ''' A failed purge is ignored so that saving still happens. A failed save is reported, and the
    ''' drawing is then not closed.
    ''' </summary>
    Private Sub FinalizeSuccess(doc As Inventor.DrawingDocument)
        Try
            ' No keep lists are passed, so every definition not in use on some sheet is a
            ' candidate for deletion.
            PurgeUnusedDefinitions(doc)
        Catch
        End Try

        Try
            ' Both settings lists are normalised to semicolon separators before they are passed
            ' on, e.g. "A,B;C" becomes "A;B;C".
            RoboSaveProxy.ExecuteSave(_invApp, _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath, Global.EVTAVO.RoboFolders.DrawingsName, Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"), Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))

            ' The drawing is re-read from ActiveDocument rather than taken from the parameter, so
            ' the close applies to whatever document is active after the save.
            If _isAutomaticMode Then
                Dim idwDoc = TryCast(_invApp.ActiveDocument, Inventor.DrawingDocument)
                If idwDoc IsNot Nothing Then
                    Try
                        idwDoc.Close(True)
                    Catch
                    End Try
                End If
            End If
        Catch ex As Exception
            MsgBox("Nie udało się zapisać rysunku: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ' --- HELPERY ---

    Private Function GetExpectedPDSymbolName(ustawienia As SymbolSettings, typ As TypSymbolu) As String
        ' Picks the assembly, sheet-metal or default PD symbol name for the model type. A missing
        ' value gives "", and an exception while reading settings also gives "".
        Try
            Select Case typ
                Case TypSymbolu.Assy
                    Return (ustawienia.SymbolPD_ASSY & "").Trim()
                Case TypSymbolu.Sheet
                    Return (ustawienia.SymbolPD_SHEET & "").Trim()
                Case Else
                    Return (ustawienia.SymbolPD & "").Trim()
            End Select
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Classifies the drawing by the document referenced from the first view of the first sheet.
    ''' Assemblies give Assy, and parts that RoboSheetMetalHelper reports as having real bends give
    ''' Sheet. Anything else gives part, including no sheets, no views and an unreadable reference.
    ''' </summary>
    Private Function OkreslTypModelu(doc As Inventor.DrawingDocument) As TypSymbolu
        If doc.Sheets.Count = 0 OrElse doc.Sheets(1).DrawingViews.Count = 0 Then Return TypSymbolu.part
        Dim partDef As Inventor.Document = Nothing
        Try
            partDef = TryCast(doc.Sheets(1).DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument, Inventor.Document)
        Catch
            partDef = Nothing
        End Try
        If partDef Is Nothing Then Return TypSymbolu.part

        Select Case partDef.DocumentType
            Case DocumentTypeEnum.kAssemblyDocumentObject
                Return TypSymbolu.Assy
            Case DocumentTypeEnum.kPartDocumentObject
                Dim pDoc = TryCast(partDef, Inventor.PartDocument)
                ' A part that fails the bend check falls out of the Select and is classed as part.
                If RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(pDoc) Then Return TypSymbolu.Sheet
        End Select
        Return TypSymbolu.part
    End Function

    ' --- TITLE BLOCK (wersja rozszerzona: próbuje doimportować definicję) ---
    Private Function EnsureExpectedTitleBlockOnSheet(doc As Inventor.DrawingDocument,
                                                     sheet As Inventor.Sheet,
                                                     expectedTB As String,
                                                     templateName As String) As Boolean
        ' Returns True if the sheet already has any title block, whatever its name. Otherwise it
        ' tries to import the definition and add it, and returns whether a title block ended up on
        ' the sheet.
        Try
            If doc Is Nothing OrElse sheet Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(expectedTB) Then Return False

            If sheet.TitleBlock IsNot Nothing Then
                Return True
            End If

            ' 1) Jeśli definicja nie istnieje w bieżącym doc, spróbuj dograć ją z szablonu
            If Not HasTitleBlockDefinition(doc, expectedTB) Then
                ' The import may fail silently, so the second HasTitleBlockDefinition check
                ' decides whether insertion is possible.
                TryImportTitleBlockDefinitionFromTemplate(doc, expectedTB, templateName)
            End If

            ' 2) Jeśli definicja jest, to wstaw ją na bieżący sheet
            If HasTitleBlockDefinition(doc, expectedTB) Then
                Dim def As Inventor.TitleBlockDefinition = doc.TitleBlockDefinitions(expectedTB)
                sheet.AddTitleBlock(def)
                Return (sheet.TitleBlock IsNot Nothing)
            End If

            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The lookup is by name through the definitions indexer. An unknown name makes the indexer
    ''' throw, and that throw is reported as False.
    ''' </summary>
    Private Function HasTitleBlockDefinition(doc As Inventor.DrawingDocument, defName As String) As Boolean
        Try
            If doc Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(defName) Then Return False

            Dim def = doc.TitleBlockDefinitions(defName)
            Return (def IsNot Nothing)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the named title block definition from the template drawing into the target. It does
    ''' nothing when the definition already exists, when an input is empty, or when the template
    ''' file is not found. Every failure is silent.
    ''' </summary>
    Private Sub TryImportTitleBlockDefinitionFromTemplate(targetDoc As Inventor.DrawingDocument,
                                                          expectedTB As String,
                                                          templateName As String)
        Try
            If targetDoc Is Nothing Then Exit Sub
            If String.IsNullOrWhiteSpace(expectedTB) Then Exit Sub
            If String.IsNullOrWhiteSpace(templateName) Then Exit Sub

            If HasTitleBlockDefinition(targetDoc, expectedTB) Then Exit Sub

            ' Katalog szablonów Inventor
            Dim tplDir As String = ""
            Try
                tplDir = _invApp.FileOptions.TemplatesPath & ""
            Catch
                tplDir = ""
            End Try
            If String.IsNullOrWhiteSpace(tplDir) Then Exit Sub

            Dim tpl As String
            ' A rooted template name is used as is. A relative one such as "Norma.idw" is resolved
            ' against Inventor's templates folder.
            If System.IO.Path.IsPathRooted(templateName) Then
                tpl = templateName
            Else
                tpl = System.IO.Path.Combine(tplDir, templateName)
            End If

            If Not System.IO.File.Exists(tpl) Then Exit Sub

            Dim srcDoc As Inventor.DrawingDocument = Nothing
            Try
                ' The template is opened as a separate document. The Finally block below closes it
                ' even when the definition is missing or the copy throws.
                srcDoc = TryCast(_invApp.Documents.Open(tpl, True), Inventor.DrawingDocument)
                If srcDoc Is Nothing Then Exit Sub

                Dim srcTb As Inventor.TitleBlockDefinition = Nothing
                Try
                    srcTb = srcDoc.TitleBlockDefinitions(expectedTB)
                Catch
                    srcTb = Nothing
                End Try

                If srcTb Is Nothing Then Exit Sub

                Try
                    ' The copy lands in targetDoc's TitleBlockDefinitions. The caller finds it
                    ' there by name instead of using the returned object.
                    Dim newTb As Inventor.TitleBlockDefinition = srcTb.CopyTo(targetDoc)
                Catch
                End Try

            Finally
                Try
                    If srcDoc IsNot Nothing Then srcDoc.Close(True)
                Catch
                End Try
            End Try
        Catch
        End Try
    End Sub

    ' --- SYMBOLE ---
    Private Sub EnsureSymbolsByType(doc As Inventor.DrawingDocument,
                                   ustawienia As SymbolSettings,
                                   expectedPDName As String,
                                   Optional scale As Double = 1.0)
        ' The model type is derived again from the document rather than taken from Start. The work
        ' is handed to SymbolSettings.OdswiezKonkretnySymbolDlaRogu under the "PD" key, with the
        ' given scale.
        Try
            If doc Is Nothing OrElse ustawienia Is Nothing Then Exit Sub
            If String.IsNullOrWhiteSpace(expectedPDName) Then Exit Sub

            Dim typ As TypSymbolu = OkreslTypModelu(doc)
            ustawienia.OdswiezKonkretnySymbolDlaRogu(
                doc, _invApp.TransientGeometry,
                "PD", typ, expectedPDName,
                scale
            )
        Catch
        End Try
    End Sub

    ' ========= PURGE: po sukcesie usuwamy definicje nieużywane =========
    Private Sub PurgeUnusedDefinitions(doc As Inventor.DrawingDocument,
                                      Optional keepTitleBlocks As IEnumerable(Of String) = Nothing,
                                      Optional keepSketchedSymbols As IEnumerable(Of String) = Nothing)
        ' Deletes title block and sketched symbol definitions whose names are in use on no sheet
        ' and are not in the optional keep lists. Names are compared trimmed and
        ' case-insensitively.
        If doc Is Nothing Then Exit Sub

        Dim keepTB As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim keepSK As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If keepTitleBlocks IsNot Nothing Then
            For Each n In keepTitleBlocks
                If Not String.IsNullOrWhiteSpace(n) Then keepTB.Add(n.Trim())
            Next
        End If

        If keepSketchedSymbols IsNot Nothing Then
            For Each n In keepSketchedSymbols
                If Not String.IsNullOrWhiteSpace(n) Then keepSK.Add(n.Trim())
            Next
        End If

        Dim usedTB As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim usedSK As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' 1) Zbierz użyte definicje
        Try
            ' Names are gathered across all sheets, not just the active one. A definition in use
            ' anywhere in the document is therefore kept.
            For Each sh As Inventor.Sheet In doc.Sheets
                Try
                    If sh.TitleBlock IsNot Nothing AndAlso sh.TitleBlock.Definition IsNot Nothing Then
                        Dim n As String = (sh.TitleBlock.Definition.Name & "").Trim()
                        If n <> "" Then usedTB.Add(n)
                    End If
                Catch
                End Try

                Try
                    For Each s As Inventor.SketchedSymbol In sh.SketchedSymbols
                        If s Is Nothing OrElse s.Definition Is Nothing Then Continue For
                        Dim n As String = (s.Definition.Name & "").Trim()
                        If n <> "" Then usedSK.Add(n)
                    Next
                Catch
                End Try
            Next
        Catch
            ' If the sheets cannot be enumerated at all, nothing is deleted, because the set of
            ' used names would be incomplete.
            Exit Sub
        End Try

        ' 2) Usuń nieużywane TitleBlockDefinitions
        Try
            Dim tbCount As Integer = doc.TitleBlockDefinitions.Count
            ' Iterates backwards over the 1-based indices, so deleting item i does not shift the
            ' indices still to be visited.
            For i As Integer = tbCount To 1 Step -1
                Dim d As Inventor.TitleBlockDefinition = Nothing
                Try
                    d = doc.TitleBlockDefinitions(i)
                Catch
                    Continue For
                End Try
                If d Is Nothing Then Continue For

                Dim n As String = (d.Name & "").Trim()
                If n = "" Then Continue For

                If usedTB.Contains(n) Then Continue For
                If keepTB.Contains(n) Then Continue For

                Try : d.Delete() : Catch : End Try
            Next
        Catch
        End Try

        ' 3) Usuń nieużywane SketchedSymbolDefinitions
        Try
            Dim skCount As Integer = doc.SketchedSymbolDefinitions.Count
            ' Same backward walk as for title blocks. Unnamed or unreadable definitions are
            ' skipped, and a failed Delete leaves the definition in place.
            For i As Integer = skCount To 1 Step -1
                Dim d As Inventor.SketchedSymbolDefinition = Nothing
                Try
                    d = doc.SketchedSymbolDefinitions(i)
                Catch
                    Continue For
                End Try
                If d Is Nothing Then Continue For

                Dim n As String = (d.Name & "").Trim()
                If n = "" Then Continue For

                If usedSK.Contains(n) Then Continue For
                If keepSK.Contains(n) Then Continue For

                Try : d.Delete() : Catch : End Try
            Next
        Catch
        End Try
    End Sub

End Class
