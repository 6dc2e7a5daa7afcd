' Writes the notes from a dialog into the active drawing's user-defined properties and refreshes
' the copied model properties. It then places a corner symbol that matches the kind of model shown
' in the first view. Start loads the symbol settings, shows ROBO_FORM_OKNO filled from the
' drawing, and on confirmation calls ZastosujFormularz. That method sets the notes, updates the
' drawing, detects a TypSymbolu and checks that a symbol is configured for the corner tag before
' placing it. The drawing is saved either way.
Imports Inventor

Public Class ThisRule_ROBOFORM

    Private ReadOnly _invApp As Inventor.Application
    Public Sub New(app As Inventor.Application)
        _invApp = app
    End Sub

    Private symbolBylNowoDodany As Boolean = False

    Public Sub Start()

        ' Settings are looked up by the active project's material library name, before the
        ' document-type check.
        Dim ActiveMaterialLibrary As String = _invApp.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name

        ' ⬇Wczytaj ustawienia Robo Smart Settings
        Dim ustawienia = SymbolSettings.PobierzUstawieniaSymboli(ActiveMaterialLibrary)

        Dim oTG As TransientGeometry = _invApp.TransientGeometry
        Dim oDrawDoc As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)

        If oDrawDoc Is Nothing Then
            MsgBox("Otwarty dokument nie jest rysunkiem. Operacja zostanie przerwana.", vbCritical, "Nieprawidłowy Typ Dokumentu")
            ' For a non-drawing, the message is followed by the file close command, so the active
            ' document is closed.
            _invApp.CommandManager.ControlDefinitions.Item("AppFileCloseCmd").Execute()
            Exit Sub
        End If

        Dim formularz As New ROBO_FORM_OKNO()

        ' Wczytaj dane przed wyświetleniem okna
        formularz.UstawListy()
        formularz.ZaladujZDokumentu(oDrawDoc)

        ' Pokaż okno
        Dim wynik = formularz.ShowDialog()

        ' ShowDialog returns a nullable Boolean. Nothing and False both mean cancel, and nothing
        ' is written.
        If Not (wynik.HasValue AndAlso wynik.Value) Then Exit Sub ' Użytkownik anulował

        ' Pobierz dane z formularza
        ZastosujFormularz(oDrawDoc, ustawienia, oTG, formularz.Uwaga6, formularz.Uwaga7, formularz.Uwaga8, formularz.RogUwag)
    End Sub

    Private Sub ZastosujFormularz(oDrawDoc As DrawingDocument, ustawienia As SymbolSettings, oTG As TransientGeometry,
                                  u6 As String, u7 As String, u8 As String, rogUwag As String)
        ' Obsługa właściwości użytkownika
        Dim oPropSet As PropertySet = oDrawDoc.PropertySets.Item("Inventor User Defined Properties")
        ' Zastosowanie uwag zgodnie z wymaganiami
        If String.IsNullOrWhiteSpace(u6) AndAlso String.IsNullOrWhiteSpace(u7) Then
            ' Note u8 moves up to the first free slot and takes that slot's number as its prefix.
            ' With u6 and u7 blank and u8 "Gratować", UWAGA6 gets "6.Gratować" and UWAGA7 and
            ' UWAGA8 get a single space. Blank slots are written as " ", never as empty text.
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA6", If(Not String.IsNullOrWhiteSpace(u8), "6." & u8, " "))
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA7", " ")
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA8", " ")
        ElseIf Not String.IsNullOrWhiteSpace(u6) AndAlso String.IsNullOrWhiteSpace(u7) Then
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA6", u6)
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA7", If(Not String.IsNullOrWhiteSpace(u8), "7." & u8, " "))
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA8", " ")
        Else
            ' This branch is reached whenever u7 is filled, even with u6 blank. Both are written
            ' as given, and u8 goes to UWAGA8.
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA6", u6)
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA7", u7)
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA8", If(Not String.IsNullOrWhiteSpace(u8), "8." & u8, " "))
        End If

        ' Zapis właściwości globalnych
        PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "UWAGA_ROG", rogUwag)

        ' Po dodaniu właściwości użytkownika, zaktualizuj dokument
        _invApp.ActiveDocument.Update()

        ' === Zaktualizuj dane modelu ===
        AktualizujDaneModelu()

        ' ===== ROBO SHEETMETAL =====
        Dim oSheet As Inventor.Sheet = oDrawDoc.ActiveSheet
        ' The symbol type comes only from the first view's model.
        Dim oPartDoc As Inventor.Document = PobierzReferencedDocument(oSheet)
        Dim oTypSymbolu As TypSymbolu = WykryjTypSymbolu(oPartDoc)
        ' ---- KONFIGURACJA SYMBOLU ROGU ----
        Dim tagRogu = rogUwag
        ' The check already warned the user, so the drawing is saved without a symbol.
        If Not SprawdzKonfiguracjeSymboluRogu(ustawienia, oTypSymbolu, tagRogu) Then
            RoboSaveProxy.SaveOnly(oDrawDoc)
            Exit Sub
        End If

        ' ⬇ Utwórz symbol postępowania z obróbki
        ustawienia.PrzygotujSymbolRoboForm(oDrawDoc, oTG, oTypSymbolu, tagRogu)

        RoboSaveProxy.SaveOnly(oDrawDoc)
    End Sub

    Private Sub AktualizujDaneModelu()
        Dim UPI As ControlDefinition = _invApp.CommandManager.ControlDefinitions("UpdateCopiedModeliPropertiesCmd")
        ' Execute2(True) runs the command synchronously, so it finishes before the symbol steps.
        UPI.Execute2(True)
    End Sub
    Private Function PobierzReferencedDocument(sheet As Inventor.Sheet) As Document
        Try
            If sheet Is Nothing Then Return Nothing
            If sheet.DrawingViews.Count = 0 Then Return Nothing
            ' DrawingViews is 1-based. No sheet, no views, no descriptor or any exception gives
            ' Nothing.
            Dim desc As DocumentDescriptor = sheet.DrawingViews(1).ReferencedDocumentDescriptor
            If desc Is Nothing Then Return Nothing
            Return desc.ReferencedDocument
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Nothing, and any document that is neither a part nor an assembly, counts as part. A part
    ''' becomes Sheet only when RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia returns True.
    ''' </summary>
    Private Function WykryjTypSymbolu(oPartDoc As Inventor.Document) As TypSymbolu

        If oPartDoc Is Nothing Then Return TypSymbolu.part

        Select Case oPartDoc.DocumentType

            Case DocumentTypeEnum.kPartDocumentObject
                Dim part As PartDocument = TryCast(oPartDoc, PartDocument)

                If RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(part) = True Then
                    Return TypSymbolu.Sheet
                End If

                Return TypSymbolu.part

            Case DocumentTypeEnum.kAssemblyDocumentObject
                Return TypSymbolu.Assy

            Case Else
                Return TypSymbolu.part

        End Select

    End Function
    ''' <summary>
    ''' Works like the corner check below with the tag fixed to "LD". It returns True when a symbol
    ''' name exists, otherwise it warns and returns False.
    ''' </summary>
    Private Function SprawdzKonfiguracjeSymboluLD(ustawienia As SymbolSettings, typ As TypSymbolu) As Boolean
        If ustawienia Is Nothing Then Return False
        Dim tag = "LD"
        Dim nazwa = ustawienia.PobierzNazweSymbolu(tag, typ)

        If Not String.IsNullOrWhiteSpace(nazwa) Then Return True

        Dim typStr As String = ""
        Select Case typ
            Case TypSymbolu.part : typStr = "części"
            Case TypSymbolu.Assy : typStr = "zespołu"
            Case TypSymbolu.Sheet : typStr = "blachy"
            Case Else : typStr = "rysunku"
        End Select

        MsgBox($"Brak skonfigurowanego symbolu LD dla typu {typStr}.{vbCrLf}{vbCrLf}" &
               $"Uzupełnij nazwę symbolu w ustawieniach ROBO SMART SETTINGS sekcja 10, a wtedy symbol będzie mógł zostać wstawiony na rysunek.",
               MsgBoxStyle.Exclamation, "Brak konfiguracji symbolu LD")
        Return False
    End Function

    Private Function SprawdzKonfiguracjeSymboluRogu(ustawienia As SymbolSettings, typ As TypSymbolu, tag As String) As Boolean
        If ustawienia Is Nothing Then Return False

        ' A Nothing tag means "LD". Any other tag is trimmed and upper-cased, so " pg " looks up
        ' "PG". The parameter is ByVal, so the caller's tag keeps its original form.
        tag = If(tag, "LD").Trim().ToUpperInvariant()

        Dim nazwa = ustawienia.PobierzNazweSymbolu(tag, typ)
        If Not String.IsNullOrWhiteSpace(nazwa) Then Return True

        Dim typStr As String = ""
        Select Case typ
            Case TypSymbolu.part : typStr = "części"
            Case TypSymbolu.Assy : typStr = "zespołu"
            Case TypSymbolu.Sheet : typStr = "blachy"
            Case Else : typStr = "rysunku"
        End Select

        Dim rogStr = PobierzOpisRogu(tag)
        MsgBox($"Brak skonfigurowanego symbolu dla rogu {rogStr} i typu {typStr}.{vbCrLf}{vbCrLf}" &
           $"Uzupełnij nazwę symbolu w ustawieniach ROBO SMART SETTINGS sekcja 10, a wtedy symbol będzie mógł zostać wstawiony na rysunek.",
           MsgBoxStyle.Exclamation, $"Brak konfiguracji symbolu {tag}")
        Return False
    End Function

    ''' <summary>
    ''' Any unknown tag is returned unchanged and untrimmed, and Nothing stays Nothing.
    ''' </summary>
    Private Function PobierzOpisRogu(tag As String) As String
        Select Case If(tag, "").Trim().ToUpperInvariant()
            Case "LD" : Return "lewy dół (LD)"
            Case "LG" : Return "lewa góra (LG)"
            Case "PG" : Return "prawa góra (PG)"
            Case "PD" : Return "prawy dół (PD)"
            Case Else : Return tag
        End Select
    End Function
End Class
