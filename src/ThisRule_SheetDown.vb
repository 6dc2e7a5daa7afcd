' Reduces the active drawing sheet by one ISO size, A0 to A1 down to A3 to A4, and keeps its
' layout. Hole table and parts list positions are recorded relative to the top-left corner and
' view positions relative to the sheet centre, all with ThisRule_SheetUp helpers. The sheet is
' then resized, symbols are moved and rescaled, and the recorded positions are restored against
' parameters read from the new sheet. An A4 or non-standard sheet stops with a message before
' anything is changed.
Imports Inventor

Public Class ThisRule_SheetDown

    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _button As MyButton

    Public Sub New(ThisApplication As Inventor.Application, button As MyButton)
        _inventor = ThisApplication
        Me._button = button

    End Sub

    ''' <summary>
    ''' Positions must be captured with Current_settings before the resize and restored with
    ''' New_settings after it; otherwise the offsets would be measured against the wrong sheet size.
    ''' </summary>
    Public Sub Main()

        Dim objThisRule_SheetUp As New ThisRule_SheetUp(_inventor, _button)
        Dim drawDoc As DrawingDocument = TryCast(_inventor.ActiveDocument, DrawingDocument)
        If drawDoc Is Nothing Then
            MsgBox("To polecenie działa tylko w dokumentach rysunkowych.")
            Exit Sub
        End If
        ' The active project's material library name picks which symbol settings are loaded.
        Dim activeProjectFile = _inventor.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name
        Dim tg = _inventor.TransientGeometry
        Dim sheet As Sheet = drawDoc.ActiveSheet
        Dim parentDoc As Inventor.Document =
    objThisRule_SheetUp.PobierzReferencedDocument(sheet)

        ' The symbol type comes from the model the sheet references; type Assy skips the ISO view
        ' placement at the end.
        Dim typeToolFormats As TypSymbolu = objThisRule_SheetUp.WykryjTypSymbolu(parentDoc)
        Dim ustawieniaSymboli As SymbolSettings = SymbolSettings.PobierzUstawieniaSymboli(activeProjectFile)
        Dim Current_settings As New ParametryArkusza(sheet, tg, ustawieniaSymboli, typeToolFormats, 0, 0, 0, 0, 0)

        Dim holeTableIniPosDict As Dictionary(Of HoleTable, Vector2d) =
objThisRule_SheetUp.ZapamietajPozycjeTabelWzgledemTopLeft(sheet, tg, Current_settings)
        Dim PartsListPosDict As Dictionary(Of Inventor.PartsList, Vector2d) =
objThisRule_SheetUp.ZapamietajPozycjePartsListWzgledemTopLeft(sheet, tg, Current_settings)

        Dim viewCenterDict As Dictionary(Of DrawingView, Vector2d) =
    objThisRule_SheetUp.ZapamietajPozycjeWidokowWzgledemSrodka(
        sheet, tg, Current_settings)

        ' nowy arkusz -> zmniejszenie jednego size
        Dim status As Boolean = ZmniejszRozmiarArkusza(sheet)
        ' False means the size was not changed, so nothing has been moved and the rule stops.
        If status = False Then
            MsgBox("Nie można już bardziej zmniejszyć rozmiaru arkusza.")
            Exit Sub
        End If
        ' Read after the resize, so it carries the new sheet's dimensions for every restore call.
        Dim New_settings As New ParametryArkusza(sheet, tg, ustawieniaSymboli, typeToolFormats, 0, 0, 0, 0, 0)
        Dim objUtworzWidoki As New UtworzWidoki(_inventor, sheet, parentDoc)


        ' przesunięcie symboli do nowych: 
        ustawieniaSymboli.PrzesunSymboleDoNowychRogow(sheet, tg, typeToolFormats)
        '' reskała
        Try
            ' Errors from rescaling and from moving the note symbol are swallowed so that table,
            ' parts list and view positions are still restored.
            ustawieniaSymboli.PrzeskalujWszystkieSymboleUniversal(drawDoc, typeToolFormats)
        Catch
        End Try

        'UWAGI
        Try
            ustawieniaSymboli.PrzesunSymbolUwagaUniversal(drawDoc, tg, "LD", typeToolFormats)
        Catch
        End Try

        '' nowe położenie
        ' właściwe pozycje:
        objThisRule_SheetUp.PrzywrocPozycjeTabelWzgledemTopLeft(sheet, tg, New_settings, holeTableIniPosDict)
        objThisRule_SheetUp.PrzywrocPozycjePartsListWzgledemTopLeft(sheet, tg, New_settings, PartsListPosDict)
        objThisRule_SheetUp.PrzywrocPozycjeWidokowWzgledemSrodka(sheet, tg, New_settings, viewCenterDict)
        If typeToolFormats <> TypSymbolu.Assy Then
            objThisRule_SheetUp.UstawPozycjeWidokowISO(sheet, tg, New_settings, objUtworzWidoki, typeToolFormats)

        End If


        If status = False Then
            MsgBox("Nie można już bardziej zwiększyć rozmiaru arkusza.")
        End If

    End Sub

    ''' <summary>
    ''' Matches on the enum's name string and renames the sheet to "Ax POZIOMO"; A4 or any other
    ''' size returns False with the sheet untouched. Example: an A2 sheet becomes A3 and is named
    ''' "A3 POZIOMO".
    ''' </summary>
    Private Function ZmniejszRozmiarArkusza(sheet As Sheet) As Boolean
        Select Case sheet.Size.ToString

            Case "kA0DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA1DrawingSheetSize
                sheet.Name = "A1 POZIOMO"
            Case "kA1DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA2DrawingSheetSize
                sheet.Name = "A2 POZIOMO"
            Case "kA2DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA3DrawingSheetSize
                sheet.Name = "A3 POZIOMO"
            Case "kA3DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA4DrawingSheetSize
                sheet.Name = "A4 POZIOMO"
            Case "kA4DrawingSheetSize"
                Return False
            Case Else
                Return False
        End Select
        ' ustawianie formatu w PONZIOMO i WZDŁUŻ X
        Dim propSet: propSet = sheet.Parent.PropertySets.Item("Inventor User Defined Properties")

        ' Aktualizacja parametru w PropertySet
        PropertyHelper.UstawPropertyBezpiecznie(propSet, "FORMAT", If(sheet.Name.Length > 10, sheet.Name.Substring(0, 10), sheet.Name))

        ' Updates the sheet after the size and name change, before the caller moves symbols and
        ' views.
        sheet.Update()
        Return True
    End Function
End Class
