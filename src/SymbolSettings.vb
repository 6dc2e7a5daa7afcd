' Holds the corner-symbol configuration for one drawing template and applies it to the active
' sheet of an Inventor drawing. PobierzUstawieniaSymboli resolves a binding row from a
' material-library string and splits its pipe-separated corner columns into symbol names and sizes
' for three drawing types. The insert, move, refresh and rescale methods then read those
' properties through GetSymbolName and GetSymbolInfo, keyed by a corner tag and a TypSymbolu
' value. Corners are taken from the sheet border's range box: LD at (minX, minY), LG at (minX,
' maxY), PD at (maxX, minY) and PG at (maxX, maxY). ZmierzZakresy fills ZakresySymboli and the
' frame and title-block info properties as runtime state that RysujZakresySymboliNaSzkicu can
' draw. PrzygotujSymbolRoboForm runs the full sequence for one corner: clear and re-insert, shrink
' to fit, then shift the note symbol.
Imports Inventor

Public Class SymbolSettings
    ' ====== Klamra wartości z `TemplateBindingTable` ======
    Public Property Biblioteka As String
    ''' <summary>
    ''' Template name from Col3 of the binding row; the expected title block name on the next line
    ''' comes from Col2, and Biblioteka from Col8. All three are trimmed and never Nothing after
    ''' FromTemplateBindingRow. Biblioteka is the library passed to AddFromLibrary when a definition
    ''' is missing from the document.
    ''' </summary>
    Public Property Szablon As String
    Public Property ExpectedTitleBlockName As String

    ' ---- Część ----
    Public Property SymbolPD As String
    ''' <summary>
    ''' Unsuffixed names come from the first '|' segment of each corner column and serve
    ''' TypSymbolu.part. OczyszczNazwe cuts off any trailing size suffix. An absent segment yields
    ''' an empty string, which the insert and refresh paths treat as no symbol for that corner.
    ''' </summary>
    Public Property SymbolLD As String
    Public Property SymbolLG As String
    Public Property SymbolPG As String

    ''' <summary>
    ''' Sizes are parsed from the same segments by ParsujInfo and divided by 10. A segment without a
    ''' size still yields a SymbolInfo object. Without a positive width and height, however, it is
    ''' ignored by ZmierzZakresy, by the clearing zone and by both rescale methods.
    ''' </summary>
    Public Property SymbolInfoPD As SymbolInfo
    Public Property SymbolInfoLD As SymbolInfo
    Public Property SymbolInfoLG As SymbolInfo
    Public Property SymbolInfoPG As SymbolInfo

    ' ---- Złożenie ----
    Public Property SymbolPD_ASSY As String
    ''' <summary>
    ''' Second '|' segment of each corner column, read for TypSymbolu.Assy.
    ''' </summary>
    Public Property SymbolLD_ASSY As String
    Public Property SymbolLG_ASSY As String
    Public Property SymbolPG_ASSY As String

    ''' <summary>
    ''' Sizes from the second segments, used for assembly drawings.
    ''' </summary>
    Public Property SymbolInfoPD_ASSY As SymbolInfo
    Public Property SymbolInfoLD_ASSY As SymbolInfo
    Public Property SymbolInfoLG_ASSY As SymbolInfo
    Public Property SymbolInfoPG_ASSY As SymbolInfo

    ' ---- Arkusz ----
    Public Property SymbolPD_SHEET As String
    ''' <summary>
    ''' Third '|' segment of each corner column, read for TypSymbolu.Sheet.
    ''' </summary>
    Public Property SymbolLD_SHEET As String
    Public Property SymbolLG_SHEET As String
    Public Property SymbolPG_SHEET As String

    ''' <summary>
    ''' Sizes from the third segments, used for sheet drawings.
    ''' </summary>
    Public Property SymbolInfoPD_SHEET As SymbolInfo
    Public Property SymbolInfoLD_SHEET As SymbolInfo
    Public Property SymbolInfoLG_SHEET As SymbolInfo
    Public Property SymbolInfoPG_SHEET As SymbolInfo

    ' ---- Meta-symbole: tabela i ramka ----
    Public Property SymbolInfoTabela As SymbolInfo
    ''' <summary>
    ''' These frame and title block infos are not read from the table. ZmierzZakresy sets them from
    ''' measured boxes through UtworzInfoZBox, so they stay Nothing until it has run.
    ''' </summary>
    Public Property SymbolInfoRamkaTop As SymbolInfo
    Public Property SymbolInfoRamkaBottom As SymbolInfo
    Public Property SymbolInfoRamkaLeft As SymbolInfo
    Public Property SymbolInfoRamkaRight As SymbolInfo

    ' ====== Dane runtime (nie z tabeli) ======
    Public Property ZakresySymboli As New Dictionary(Of String, Box2d)
    ''' <summary>
    ''' Border and title block range boxes captured by the last ZmierzZakresy call.
    ''' </summary>
    Public Property ZakresRamki As Box2d
    Public Property ZakresTabeli As Box2d


    ''' <summary>
    ''' Places each configured corner symbol at its border corner at scale 1. Corners whose name is
    ''' empty are skipped. WstawSymbolZBiblioteki returns when an instance of that name is already
    ''' on the sheet, so a second call adds nothing and leaves existing instances where they are.
    ''' </summary>
    Public Sub WstawSymbole(doc As DrawingDocument, tg As TransientGeometry, typ As TypSymbolu)
        If doc Is Nothing OrElse tg Is Nothing Then Return

        Dim sheet = doc.ActiveSheet
        ' Without a border there are no corners to place against, so the method does nothing.
        If sheet Is Nothing OrElse sheet.Border Is Nothing Then Return

        Dim box = sheet.Border.RangeBox

        Dim points As New Dictionary(Of String, Point2d)
        points("LD") = tg.CreatePoint2d(box.MinPoint.X, box.MinPoint.Y)
        points("LG") = tg.CreatePoint2d(box.MinPoint.X, box.MaxPoint.Y)
        points("PD") = tg.CreatePoint2d(box.MaxPoint.X, box.MinPoint.Y)
        points("PG") = tg.CreatePoint2d(box.MaxPoint.X, box.MaxPoint.Y)

        ' GetSymbolName matches these tags case-sensitively, so they must stay upper case.
        For Each tag In {"LD", "LG", "PD", "PG"}
            Dim symbolName As String = GetSymbolName(tag, typ)

            If String.IsNullOrWhiteSpace(symbolName) Then
                Continue For
            End If

            WstawSymbolZBiblioteki(doc, Biblioteka, symbolName, points(tag), 1.0)
        Next
    End Sub


    ''' <summary>
    ''' Moves instances already on the sheet to the current border corners, without inserting or
    ''' deleting anything.
    ''' </summary>
    Public Sub PrzesunSymboleDoNowychRogow(sheet As Sheet, tg As TransientGeometry, typ As TypSymbolu)
        If sheet Is Nothing OrElse tg Is Nothing Then Return
        If sheet.Border Is Nothing Then Return

        Dim sheetBox = sheet.Border.RangeBox

        Dim points As New Dictionary(Of String, Point2d)(StringComparer.OrdinalIgnoreCase)
        points("LD") = tg.CreatePoint2d(sheetBox.MinPoint.X, sheetBox.MinPoint.Y)
        points("LG") = tg.CreatePoint2d(sheetBox.MinPoint.X, sheetBox.MaxPoint.Y)
        points("PD") = tg.CreatePoint2d(sheetBox.MaxPoint.X, sheetBox.MinPoint.Y)
        points("PG") = tg.CreatePoint2d(sheetBox.MaxPoint.X, sheetBox.MaxPoint.Y)

        ' Maps each trimmed symbol name, case-insensitively, to the first tag that uses it. If LD
        ' and PD share a name, every instance of that name goes to the LD corner.
        Dim pointsBySymbolName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each tag As String In {"LD", "LG", "PD", "PG"}
            Dim symbolName As String = GetSymbolName(tag, typ)
            If String.IsNullOrWhiteSpace(symbolName) Then Continue For

            Dim normalizedSymbolName As String = symbolName.Trim()
            If Not pointsBySymbolName.ContainsKey(normalizedSymbolName) Then
                pointsBySymbolName.Add(normalizedSymbolName, tag)
            End If
        Next

        ' No configured names for this typ means there is nothing to move.
        If pointsBySymbolName.Count = 0 Then Return

        ' Every instance whose definition name matches is moved, so two instances of one name end
        ' up on the same point. Each one gets its own new Point2d rather than sharing the one
        ' stored in the dictionary.
        For Each symbol As SketchedSymbol In sheet.SketchedSymbols
            Dim symbolName As String = symbol?.Definition?.Name
            If String.IsNullOrWhiteSpace(symbolName) Then Continue For

            Dim targetTag As String = Nothing
            If Not pointsBySymbolName.TryGetValue(symbolName.Trim(), targetTag) Then
                Continue For
            End If

            Dim targetPoint = points(targetTag)
            symbol.Position = tg.CreatePoint2d(targetPoint.X, targetPoint.Y)
        Next
    End Sub


    ''' <summary>
    ''' Builds settings from a material-library string. A missing binding is reported both by a
    ''' message box and by InvalidOperationException, so callers never receive Nothing from here.
    ''' </summary>
    Public Shared Function PobierzUstawieniaSymboli(
        matLibs As String
    ) As SymbolSettings

        Dim binding = TemplateBindingResolver.ResolveByMaterialLibrary(matLibs)
        If binding Is Nothing Then
            MsgBox(String.Format(Strings.ErrorNoSymbolSettings, matLibs), MsgBoxStyle.Critical, Strings.MsgError)
            Throw New InvalidOperationException(String.Format(Strings.ErrorNoSymbolSettings, matLibs))
        End If

        Return FromTemplateBindingRow(binding)
    End Function

    ' ====== Transformacja z TemplateBindingRow ======
    Private Shared Function FromTemplateBindingRow(row As TemplateBindingRow) As SymbolSettings
        ' Column layout: Col2 is the title block name, Col3 the template, Col4 to Col7 the PD, LD,
        ' LG and PG corners, and Col8 the library. Each corner column holds up to three '|'
        ' segments, for part, assembly and sheet drawings. For example, Col4 'A x50x20|B' sets
        ' SymbolPD to 'A' with a 5 by 2 info, SymbolPD_ASSY to 'B' with an unsized info, and
        ' SymbolPD_SHEET to an empty string.
        If row Is Nothing Then Return Nothing

        Dim pdRaw As String() = SafeSplit(row.Col4)
        Dim ldRaw As String() = SafeSplit(row.Col5)
        Dim lgRaw As String() = SafeSplit(row.Col6)
        Dim pgRaw As String() = SafeSplit(row.Col7)

        Return New SymbolSettings With {
            .Biblioteka = If(row.Col8, "").Trim(),
            .Szablon = If(row.Col3, "").Trim(),
            .ExpectedTitleBlockName = If(row.Col2, "").Trim(),
            .SymbolPD = GetSymbolNamePart(pdRaw, 0),
            .SymbolLD = GetSymbolNamePart(ldRaw, 0),
            .SymbolLG = GetSymbolNamePart(lgRaw, 0),
            .SymbolPG = GetSymbolNamePart(pgRaw, 0),
            .SymbolInfoPD = GetSymbolInfoPart(pdRaw, 0),
            .SymbolInfoLD = GetSymbolInfoPart(ldRaw, 0),
            .SymbolInfoLG = GetSymbolInfoPart(lgRaw, 0),
            .SymbolInfoPG = GetSymbolInfoPart(pgRaw, 0),
            .SymbolPD_ASSY = GetSymbolNamePart(pdRaw, 1),
            .SymbolLD_ASSY = GetSymbolNamePart(ldRaw, 1),
            .SymbolLG_ASSY = GetSymbolNamePart(lgRaw, 1),
            .SymbolPG_ASSY = GetSymbolNamePart(pgRaw, 1),
            .SymbolInfoPD_ASSY = GetSymbolInfoPart(pdRaw, 1),
            .SymbolInfoLD_ASSY = GetSymbolInfoPart(ldRaw, 1),
            .SymbolInfoLG_ASSY = GetSymbolInfoPart(lgRaw, 1),
            .SymbolInfoPG_ASSY = GetSymbolInfoPart(pgRaw, 1),
            .SymbolPD_SHEET = GetSymbolNamePart(pdRaw, 2),
            .SymbolLD_SHEET = GetSymbolNamePart(ldRaw, 2),
            .SymbolLG_SHEET = GetSymbolNamePart(lgRaw, 2),
            .SymbolPG_SHEET = GetSymbolNamePart(pgRaw, 2),
            .SymbolInfoPD_SHEET = GetSymbolInfoPart(pdRaw, 2),
            .SymbolInfoLD_SHEET = GetSymbolInfoPart(ldRaw, 2),
            .SymbolInfoLG_SHEET = GetSymbolInfoPart(lgRaw, 2),
            .SymbolInfoPG_SHEET = GetSymbolInfoPart(pgRaw, 2)
        }
    End Function

    ' Rozdzielanie kolumn zawierających część/złożenie/arkusz
    Private Shared Function SafeSplit(raw As String) As String()
        ' Null or blank input returns an empty array, so every index lookup in GetPart falls
        ' outside it and yields an empty string.
        raw = If(raw, "").Trim()
        If String.IsNullOrWhiteSpace(raw) Then Return {}
        Return raw.Split("|"c)
    End Function

    Private Shared Function GetPart(parts As String(), index As Integer) As String
        If parts Is Nothing Then Return ""
        ' Out-of-range indexes return an empty string instead of throwing, which lets columns with
        ' fewer than three segments work.
        If index < 0 OrElse index >= parts.Length Then Return ""
        Return If(parts(index), "").Trim()
    End Function

    Private Shared Function GetSymbolNamePart(parts As String(), index As Integer) As String
        Dim raw As String = GetPart(parts, index)
        If String.IsNullOrWhiteSpace(raw) Then Return ""
        Return OczyszczNazwe(raw)
    End Function

    ''' <summary>
    ''' Returns a fresh SymbolInfo for an empty segment rather than Nothing, so the parsed info
    ''' properties are never Nothing after FromTemplateBindingRow.
    ''' </summary>
    Private Shared Function GetSymbolInfoPart(parts As String(), index As Integer) As SymbolInfo
        Dim raw As String = GetPart(parts, index)
        If String.IsNullOrWhiteSpace(raw) Then Return New SymbolInfo()
        Return ParsujInfo(raw)
    End Function

    ' ====== Wyszukiwanie istniejącego symbolu po nazwie ======
    Public Function ZnajdzSymbol(doc As DrawingDocument, nazwa As String) As Tuple(Of Point2d, Double)
        ' Returns the position and scale of the first instance whose definition name equals nazwa
        ' under =, or Nothing when none matches.
        For Each sym As SketchedSymbol In doc.ActiveSheet.SketchedSymbols
            If sym.Definition IsNot Nothing AndAlso sym.Definition.Name = nazwa Then
                Return Tuple.Create(sym.Position, sym.Scale)
            End If
        Next
        Return Nothing ' Jeśli nie znaleziono symbolu
    End Function

    ' ====== Przesuwanie lub skalowanie istniejącego symbolu ======
    Public Sub PrzesunISkalujSymbol(doc As DrawingDocument, nazwa As String, nowaPozycja As Point2d, nowaSkala As Double)
        ' Only the first matching instance is changed; further instances of the same name keep
        ' their position and scale.
        For Each sym As SketchedSymbol In doc.ActiveSheet.SketchedSymbols
            If sym.Definition IsNot Nothing AndAlso sym.Definition.Name = nazwa Then
                sym.Position = nowaPozycja
                sym.Scale = nowaSkala
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works like OdswiezSymbolDlaRogu but takes the name from the caller. The clearing zone is
    ''' still sized from the table's SymbolInfo for this tag and typ. If that info has no positive
    ''' size, nothing is cleared, yet the named symbol is still refreshed at the corner.
    ''' </summary>
    Public Sub OdswiezKonkretnySymbolDlaRogu(
    doc As DrawingDocument,
    tg As TransientGeometry,
    tag As String,
    typ As TypSymbolu,
    symbolName As String,
    Optional scale As Double = 1.0)

        If doc Is Nothing OrElse tg Is Nothing Then Return

        ' Upper-casing lets callers pass 'ld' or ' Ld '.
        tag = If(tag, "").Trim().ToUpperInvariant()
        symbolName = If(symbolName, "").Trim()

        If String.IsNullOrWhiteSpace(symbolName) Then Return

        Dim targetPoint As Point2d = PobierzPunktRogu(doc.ActiveSheet, tg, tag)
        If targetPoint Is Nothing Then Return

        ' Usuwa wszystko w strefie rogu kontrolki, nie tylko symbole z zadanej typlisty.
        UsunSymboleZWyliczonegoObszaruRogu(doc, tg, tag, typ, 10.0)
        OdświeżSymbolZBibliotekiUniversal(doc, Biblioteka, symbolName, targetPoint, scale)
    End Sub

    ' ====== Dodatkowe informacje o symbolach (wszystko w jednym słowniku) ======
    Public Sub ZmierzZakresy(doc As DrawingDocument, tg As TransientGeometry, typ As TypSymbolu)
        ' Clearing first drops keys such as hole-table entries left from a previous measurement.
        ZakresySymboli.Clear()

        ' 1. Zakresy arkusza
        ZakresRamki = doc.ActiveSheet.Border.RangeBox
        ' ZakresRamki must be set before the corner points below, which are built from it.
        ZakresTabeli = doc.ActiveSheet.TitleBlock.RangeBox
        Dim rozmiarArkuszaX = doc.ActiveSheet.Width
        Dim rozmiarArkuszaY = doc.ActiveSheet.Height

        ' 2. Lokalizacja symboli
        Dim punktyStartowe As New Dictionary(Of String, Point2d) From {
            {"LD", tg.CreatePoint2d(ZakresRamki.MinPoint.X, ZakresRamki.MinPoint.Y)},
            {"LG", tg.CreatePoint2d(ZakresRamki.MinPoint.X, ZakresRamki.MaxPoint.Y)},
            {"PD", tg.CreatePoint2d(ZakresRamki.MaxPoint.X, ZakresRamki.MinPoint.Y)},
            {"PG", tg.CreatePoint2d(ZakresRamki.MaxPoint.X, ZakresRamki.MaxPoint.Y)}
        }

        ' 3. ZakresySymboli
        Dim symbole As New Dictionary(Of String, SymbolInfo) From {
            {"LD", GetSymbolInfo("LD", typ)},
            {"LG", GetSymbolInfo("LG", typ)},
            {"PD", GetSymbolInfo("PD", typ)},
            {"PG", GetSymbolInfo("PG", typ)}
        }

        ' Each sized corner becomes a box of the symbol's size laid inward from its corner, so the
        ' box stays inside the border. For LD at (1, 1) with a 5 by 2 info, the centre is (3.5, 2)
        ' and the box runs from (1, 1) to (6, 3). Corners without a positive size get no key.
        For Each kvp In symbole
            Dim nazwa = kvp.Key
            Dim info = kvp.Value

            If info Is Nothing OrElse info.Szerokosc <= 0 OrElse info.Wysokosc <= 0 Then Continue For

            Dim start = punktyStartowe(nazwa)

            Dim offsetX = info.Szerokosc / 2
            Dim offsetY = info.Wysokosc / 2

            Dim srodekPunkt As Point2d = Nothing

            Select Case nazwa
                Case "LD" : srodekPunkt = tg.CreatePoint2d(start.X + offsetX, start.Y + offsetY)
                Case "LG" : srodekPunkt = tg.CreatePoint2d(start.X + offsetX, start.Y - offsetY)
                Case "PD" : srodekPunkt = tg.CreatePoint2d(start.X - offsetX, start.Y + offsetY)
                Case "PG" : srodekPunkt = tg.CreatePoint2d(start.X - offsetX, start.Y - offsetY)
            End Select

            Dim zakres = tg.CreateBox2d()
            zakres.MinPoint = tg.CreatePoint2d(srodekPunkt.X - offsetX, srodekPunkt.Y - offsetY)
            zakres.MaxPoint = tg.CreatePoint2d(srodekPunkt.X + offsetX, srodekPunkt.Y + offsetY)

            ZakresySymboli(nazwa) = zakres
        Next

        ' 4. Dodaj do słownika zakresów: tabela, ramka (4 boki) i zestawienia
        ZakresySymboli("TABELA") = ZakresTabeli
        ' The four strips fill the space between the sheet edge and the border, with the sheet
        ' taken from origin (0, 0) to Width and Height. Top and bottom span the full sheet width,
        ' while left and right only span the border's height, so the strips do not overlap at the
        ' sheet corners.
        ZakresySymboli("RAMKA_TOP") = tg.CreateBox2d()
        ZakresySymboli("RAMKA_TOP").MinPoint = tg.CreatePoint2d(0, ZakresRamki.MaxPoint.Y)
        ZakresySymboli("RAMKA_TOP").MaxPoint = tg.CreatePoint2d(rozmiarArkuszaX, rozmiarArkuszaY)

        ZakresySymboli("RAMKA_BOTTOM") = tg.CreateBox2d()
        ZakresySymboli("RAMKA_BOTTOM").MinPoint = tg.CreatePoint2d(0, 0)
        ZakresySymboli("RAMKA_BOTTOM").MaxPoint = tg.CreatePoint2d(rozmiarArkuszaX, ZakresRamki.MinPoint.Y)

        ZakresySymboli("RAMKA_LEFT") = tg.CreateBox2d()
        ZakresySymboli("RAMKA_LEFT").MinPoint = tg.CreatePoint2d(0, ZakresRamki.MinPoint.Y)
        ZakresySymboli("RAMKA_LEFT").MaxPoint = tg.CreatePoint2d(ZakresRamki.MinPoint.X, ZakresRamki.MaxPoint.Y)

        ZakresySymboli("RAMKA_RIGHT") = tg.CreateBox2d()
        ZakresySymboli("RAMKA_RIGHT").MinPoint = tg.CreatePoint2d(ZakresRamki.MaxPoint.X, ZakresRamki.MinPoint.Y)
        ZakresySymboli("RAMKA_RIGHT").MaxPoint = tg.CreatePoint2d(rozmiarArkuszaX, ZakresRamki.MaxPoint.Y)

        ' Metaobiekty: tabela i ramka
        SymbolInfoTabela = UtworzInfoZBox("TABELA", ZakresTabeli)
        ' Width and height here come straight from box extents, already in sheet units, unlike the
        ' table sizes, which are divided by 10.
        SymbolInfoRamkaTop = UtworzInfoZBox("RAMKA_TOP", ZakresySymboli("RAMKA_TOP"))
        SymbolInfoRamkaBottom = UtworzInfoZBox("RAMKA_BOTTOM", ZakresySymboli("RAMKA_BOTTOM"))
        SymbolInfoRamkaLeft = UtworzInfoZBox("RAMKA_LEFT", ZakresySymboli("RAMKA_LEFT"))
        SymbolInfoRamkaRight = UtworzInfoZBox("RAMKA_RIGHT", ZakresySymboli("RAMKA_RIGHT"))

        ' Assembly drawings record only the first parts list, under one key. Every other typ
        ' records every hole table, under keys numbered from 1.
        If typ = TypSymbolu.Assy Then
            For Each lista As PartsList In doc.ActiveSheet.PartsLists
                ZakresySymboli("ZESTAWIENIE_CZESCI") = lista.RangeBox
                Exit For
            Next
        Else
            Dim licznik = 1
            For Each tabela As HoleTable In doc.ActiveSheet.HoleTables
                ZakresySymboli("TABELA_OTWOROW_" & licznik) = tabela.RangeBox
                licznik += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws every box in zakresy as a rectangle in one new sheet sketch, so each call adds another
    ''' sketch rather than replacing an earlier one. The edit session is opened before the lines are
    ''' added and closed afterwards.
    ''' </summary>
    Public Sub RysujZakresySymboliNaSzkicu(
        doc As DrawingDocument,
        zakresy As Dictionary(Of String, Box2d)
    )
        Dim sheet = doc.ActiveSheet
        Dim sketch = sheet.Sketches.Add()
        sketch.Edit()

        ' Kolor czerwony dla widoczności
        Dim kolor = doc.Parent.TransientObjects.CreateColor(255, 0, 0)

        For Each zakres In zakresy.Values
            Dim p1 = zakres.MinPoint
            Dim p2 = zakres.MaxPoint
            sketch.SketchLines.AddAsTwoPointRectangle(p1, p2)
        Next
        sketch.ExitEdit()
    End Sub

    ''' <summary>
    ''' Inserts one instance of a named symbol, reusing a definition already in the document before
    ''' importing from the library. If the name is already placed on the sheet, it returns without
    ''' applying position or scale. Callers that need the new placement must therefore delete the
    ''' instances first, as OdświeżSymbolZBibliotekiUniversal does.
    ''' </summary>
    Public Sub WstawSymbolZBiblioteki(
    doc As DrawingDocument,
    biblioteka As String,
    symbol As String,
    position As Point2d,
    scale As Double
)
        Dim sheet = doc.ActiveSheet

        ' Próbujemy znaleźć symbol już zdefiniowany w dokumencie
        Dim definicja As SketchedSymbolDefinition = Nothing
        ' Definition lookup compares names with =, unlike the case-insensitive match used when
        ' deleting definitions.
        For Each def As SketchedSymbolDefinition In doc.SketchedSymbolDefinitions
            If def.Name = symbol Then
                definicja = def
                Exit For
            End If
        Next

        ' Jeśli nie znaleziono w dokumencie – dodajemy z biblioteki
        If definicja Is Nothing Then
            ' An import failure is shown to the user and ends the method with nothing placed; the
            ' exception does not reach the caller.
            Try
                definicja = doc.SketchedSymbolDefinitions.AddFromLibrary(biblioteka, symbol, True)
            Catch ex As Exception
                MsgBox($"Nie można zaimportować symbolu '{symbol}' z biblioteki '{biblioteka}': {ex.Message}", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
        End If

        ' Sprawdzamy, czy już jest wstawiony
        For Each sym As SketchedSymbol In sheet.SketchedSymbols
            If sym.Definition.Name = symbol Then
                ' Symbol już istnieje na arkuszu – nie dodawaj drugi raz
                Exit Sub
            End If
        Next

        ' Dodajemy nową instancję symbolu
        sheet.SketchedSymbols.Add(definicja, position, 0.0, scale)
    End Sub


    ''' <summary>
    ''' Returns an empty string for any tag other than the four upper-case ones, or for an unmatched
    ''' typ, and callers read that as no symbol. For example, ('PD', Assy) gives SymbolPD_ASSY.
    ''' </summary>
    Private Function GetSymbolName(tag As String, typ As TypSymbolu) As String
        Select Case typ
            Case TypSymbolu.part
                Select Case tag
                    Case "LD" : Return SymbolLD
                    Case "LG" : Return SymbolLG
                    Case "PD" : Return SymbolPD
                    Case "PG" : Return SymbolPG
                End Select
            Case TypSymbolu.Assy
                Select Case tag
                    Case "LD" : Return SymbolLD_ASSY
                    Case "LG" : Return SymbolLG_ASSY
                    Case "PD" : Return SymbolPD_ASSY
                    Case "PG" : Return SymbolPG_ASSY
                End Select
            Case TypSymbolu.Sheet
                Select Case tag
                    Case "LD" : Return SymbolLD_SHEET
                    Case "LG" : Return SymbolLG_SHEET
                    Case "PD" : Return SymbolPD_SHEET
                    Case "PG" : Return SymbolPG_SHEET
                End Select
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Mirrors GetSymbolName, returning Nothing for an unmatched tag or typ.
    ''' </summary>
    Private Function GetSymbolInfo(tag As String, typ As TypSymbolu) As SymbolInfo
        Select Case typ
            Case TypSymbolu.part
                Select Case tag
                    Case "LD" : Return SymbolInfoLD
                    Case "LG" : Return SymbolInfoLG
                    Case "PD" : Return SymbolInfoPD
                    Case "PG" : Return SymbolInfoPG
                End Select
            Case TypSymbolu.Assy
                Select Case tag
                    Case "LD" : Return SymbolInfoLD_ASSY
                    Case "LG" : Return SymbolInfoLG_ASSY
                    Case "PD" : Return SymbolInfoPD_ASSY
                    Case "PG" : Return SymbolInfoPG_ASSY
                End Select
            Case TypSymbolu.Sheet
                Select Case tag
                    Case "LD" : Return SymbolInfoLD_SHEET
                    Case "LG" : Return SymbolInfoLG_SHEET
                    Case "PD" : Return SymbolInfoPD_SHEET
                    Case "PG" : Return SymbolInfoPG_SHEET
                End Select
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Cuts the name before "x&lt;digits&gt;x&lt;digits&gt;", where sizes may use a comma or dot and
    ''' spaces after each x. "A x50x20" and "A x50.5x20" both give "A".
    ''' </summary>
    Private Shared Function OczyszczNazwe(raw As String) As String
        ' The lazy group stops at the first position followed by the size pattern or by the end of
        ' the string. Only lower-case x is recognised, so 'A X50X20' comes back unchanged, and a
        ' bare name such as 'A' matches to the end and is returned whole.
        Dim m = System.Text.RegularExpressions.Regex.Match(raw.Trim(), "^(.*?)(?=x\s*\d+(?:[.,]?\d*)?x\s*\d+|$)")
        Return If(m.Success, m.Value.Trim(), raw.Trim())
    End Function

    Private Shared Function ParsujInfo(raw As String) As SymbolInfo
        Dim info As New SymbolInfo()
        ' Group 1 takes the name lazily, and the optional size group must then reach the end of
        ' the string for the anchor to hold. 'A x50x20' therefore gives name 'A', width 5.0 and
        ' height 2.0. Any text after the second number prevents the split and leaves the whole
        ' string as the name.
        Dim pattern = "^(.*?)(?:x\s*(\d+(?:[.,]?\d*)?)x\s*(\d+(?:[.,]?\d*)?))?$"
        Dim m = System.Text.RegularExpressions.Regex.Match(raw.Trim(), pattern)

        If m.Success Then
            info.Nazwa = m.Groups(1).Value.Trim()
            If m.Groups(2).Success Then
                Dim w As Double
                ' Commas become dots before parsing with the invariant culture, so '50,5' and
                ' '50.5' both parse as 50.5, stored as 5.05. A failed parse leaves the width at
                ' SymbolInfo's default.
                If Double.TryParse(m.Groups(2).Value.Replace(",", "."), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, w) Then
                    info.Szerokosc = w / 10.0
                End If
            End If
            If m.Groups(3).Success Then
                Dim h As Double
                If Double.TryParse(m.Groups(3).Value.Replace(",", "."), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, h) Then
                    info.Wysokosc = h / 10.0
                End If
            End If
        Else
            info.Nazwa = raw.Trim()
        End If

        Return info
    End Function

    ''' <summary>
    ''' Builds an info from a measured box, with width and height taken as max minus min on each
    ''' axis.
    ''' </summary>
    Private Function UtworzInfoZBox(nazwa As String, box As Box2d) As SymbolInfo
        Return New SymbolInfo With {
        .Nazwa = nazwa,
        .Szerokosc = box.MaxPoint.X - box.MinPoint.X,
        .Wysokosc = box.MaxPoint.Y - box.MinPoint.Y
    }
    End Function

    ''' <summary>
    ''' The public wrappers normalise the tag so callers can pass any case or surrounding spaces.
    ''' Nothing becomes an empty tag, which leads to an empty name or a Nothing info.
    ''' </summary>
    Public Function PobierzNazweSymbolu(tag As String, typ As TypSymbolu) As String
        tag = If(tag, "").Trim().ToUpperInvariant()
        Return GetSymbolName(tag, typ)
    End Function

    Public Function PobierzInfoSymboluPublic(tag As String, typ As TypSymbolu) As SymbolInfo
        tag = If(tag, "").Trim().ToUpperInvariant()
        Return GetSymbolInfo(tag, typ)
    End Function

    ''' <summary>
    ''' Uses the same corner mapping as WstawSymbole. An unknown tag, or a sheet without a border,
    ''' returns Nothing, and both refresh methods then stop before deleting anything.
    ''' </summary>
    Public Function PobierzPunktRogu(
        sheet As Sheet,
        tg As TransientGeometry,
        tag As String
    ) As Point2d

        If sheet Is Nothing OrElse tg Is Nothing Then Return Nothing
        If sheet.Border Is Nothing Then Return Nothing

        Dim sheetBox = sheet.Border.RangeBox

        Select Case (If(tag, "").Trim().ToUpperInvariant())
            Case "LD"
                Return tg.CreatePoint2d(sheetBox.MinPoint.X, sheetBox.MinPoint.Y)
            Case "LG"
                Return tg.CreatePoint2d(sheetBox.MinPoint.X, sheetBox.MaxPoint.Y)
            Case "PD"
                Return tg.CreatePoint2d(sheetBox.MaxPoint.X, sheetBox.MinPoint.Y)
            Case "PG"
                Return tg.CreatePoint2d(sheetBox.MaxPoint.X, sheetBox.MaxPoint.Y)
            Case Else
                Return Nothing
        End Select
    End Function


    ''' <summary>
    ''' Refreshes the table's symbol for one corner. It first clears the corner zone, then deletes
    ''' the remaining instances and definitions of that name and inserts a fresh one at the border
    ''' corner at the given scale. The zone step is what removes symbols of other names, since the
    ''' refresh itself removes only one name.
    ''' </summary>
    Public Sub OdswiezSymbolDlaRogu(
    doc As DrawingDocument,
    tg As TransientGeometry,
    tag As String,
    typ As TypSymbolu,
    Optional scale As Double = 1.0)

        If doc Is Nothing OrElse tg Is Nothing Then Return

        Dim symbolName As String = PobierzNazweSymbolu(tag, typ)
        ' A corner with no configured name for this typ is left untouched.
        If String.IsNullOrWhiteSpace(symbolName) Then Return

        Dim targetPoint As Point2d = PobierzPunktRogu(doc.ActiveSheet, tg, tag)
        If targetPoint Is Nothing Then Return

        ' Ważne:
        ' usuwa wszystko w strefie rogu kontrolki,
        ' nie tylko symbole z tej samej typlisty.
        UsunSymboleZWyliczonegoObszaruRogu(doc, tg, tag, typ, 10.0)
        OdświeżSymbolZBibliotekiUniversal(doc, Biblioteka, symbolName, targetPoint, scale)
    End Sub

    ''' <summary>
    ''' Acts only when the LD symbol for typ is named 'UWAGA: 1'. It rescales that symbol with
    ''' PrzeskalujSymbol, counts how many of UWAGA6, UWAGA7 and UWAGA8 are non-blank user-defined
    ''' properties, and lifts the first matching instance by the offset for that count times its
    ''' scale. The shift is relative to the current position, so a second call moves it again.
    ''' PrzygotujSymbolRoboForm therefore re-inserts the symbol at the corner first.
    ''' </summary>
    Public Sub PrzesunSymbolUwagaUniversal(
    doc As DrawingDocument,
    tg As TransientGeometry,
    tag As String,
    typ As TypSymbolu)

        If doc Is Nothing OrElse tg Is Nothing Then Return

        Dim sheet = doc.ActiveSheet
        If sheet Is Nothing Then Return

        tag = If(tag, "").Trim().ToUpperInvariant()

        Dim symbolName As String = PobierzNazweSymbolu(tag, typ)
        If String.IsNullOrWhiteSpace(symbolName) Then Return

        ' Przesuwa tylko symbol uwagi UWAGA: 1
        If Not String.Equals(symbolName.Trim(), "UWAGA: 1", StringComparison.OrdinalIgnoreCase) Then Exit Sub

        ' Obsługujemy wyłącznie LD
        If Not String.Equals(tag, "LD", StringComparison.OrdinalIgnoreCase) Then Exit Sub

        ' Najpierw wyrównujemy skalę symbolu do obszaru przypisanego w TE
        PrzeskalujSymbol(doc, tag, typ)

        ' Offsets per number of filled note properties. With two filled and scale 0.8, the symbol
        ' moves up by 1.9 × 0.8 = 1.52.
        Dim przesuniecia As New Dictionary(Of Integer, Double) From {
            {1, 1.0},
            {2, 1.9},
            {3, 2.8}
        }

        Dim propsSet = doc.PropertySets("Inventor User Defined Properties")

        ' LICZYMY TYLKO TE WŁAŚCIWOŚCI,
        ' KTÓRE REALNIE ISTNIEJĄ W TE
        Dim liczbaWpisow As Integer = 0

        ' A property counts only when its value is non-blank. With none filled, the symbol keeps
        ' its position, though it has already been rescaled.
        If Not String.IsNullOrWhiteSpace(PropertyHelper.PobierzPropertyBezpiecznie(propsSet, "UWAGA6", "")) Then liczbaWpisow += 1
        If Not String.IsNullOrWhiteSpace(PropertyHelper.PobierzPropertyBezpiecznie(propsSet, "UWAGA7", "")) Then liczbaWpisow += 1
        If Not String.IsNullOrWhiteSpace(PropertyHelper.PobierzPropertyBezpiecznie(propsSet, "UWAGA8", "")) Then liczbaWpisow += 1

        If liczbaWpisow = 0 Then Exit Sub

        If Not przesuniecia.ContainsKey(liczbaWpisow) Then Exit Sub

        Dim delta As Double = przesuniecia(liczbaWpisow)

        ' Only the first instance whose name matches, ignoring case, is moved.
        For Each symbol As SketchedSymbol In sheet.SketchedSymbols
            If symbol.Definition IsNot Nothing AndAlso
           String.Equals(symbol.Definition.Name, symbolName, StringComparison.OrdinalIgnoreCase) Then

                ' Symbol uwagi przesuwamy w górę o wartość zależną
                ' od liczby wierszy uwag × jego skala.
                symbol.Position = tg.CreatePoint2d(
                symbol.Position.X,
                symbol.Position.Y + (delta * symbol.Scale)
            )
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Full preparation of one corner, defaulting to LD when tag is Nothing. For most names the
    ''' shrink-to-fit step applies and the note move does nothing. For 'UWAGA: 1' it is the reverse:
    ''' PrzeskalujSymbolDoObszaruUniversal skips that name, while PrzesunSymbolUwagaUniversal
    ''' handles only it, applying the full fit factor before shifting.
    ''' </summary>
    Public Sub PrzygotujSymbolRoboForm(doc As DrawingDocument,
                                   tg As TransientGeometry,
                                   typ As TypSymbolu,
                                   tag As String)

        If doc Is Nothing OrElse tg Is Nothing Then Return

        tag = If(tag, "LD").Trim().ToUpperInvariant()

        ' Usuwa wszystkie symbole znajdujące się w obszarze zdefiniowanym przez TE
        ' i dodaje nową instancję symbolu.
        OdswiezSymbolDlaRogu(doc, tg, tag, typ, 1.0)

        ' Skalowanie istniejącego symbolu,
        ' dopasowanie jego skali do obszaru zdefiniowanego przez TE.
        PrzeskalujSymbolDoObszaruUniversal(doc, tag, typ)

        ' Przesunięcie istniejącego symbolu o liczbę wierszy uwag opisanych w TE.
        PrzesunSymbolUwagaUniversal(doc, tg, tag, typ)
    End Sub

    ''' <summary>
    ''' Forces a fresh copy of the symbol. Instances are removed first so the definitions are no
    ''' longer placed when they are deleted. Deletion errors are ignored, and a definition that
    ''' survives is found again by name in WstawSymbolZBiblioteki and reused instead of being
    ''' re-imported.
    ''' </summary>
    Public Sub OdświeżSymbolZBibliotekiUniversal(
    doc As DrawingDocument,
    biblioteka As String,
    symbol As String,
    position As Point2d,
    scale As Double)

        If doc Is Nothing Then Return

        ' 1. Usuń wszystkie instancje tego symbolu o tej nazwie
        UsunSymbolePoNazwie(doc, symbol)

        ' 2. Usuń wszystkie definicje o tej nazwie
        Dim usunieteDef As New List(Of SketchedSymbolDefinition)

        ' Definitions match case-insensitively here, while UsunSymbolePoNazwie and
        ' WstawSymbolZBiblioteki compare names with =.
        For Each def As SketchedSymbolDefinition In doc.SketchedSymbolDefinitions
            If String.Equals(def.Name, symbol, StringComparison.OrdinalIgnoreCase) Then
                usunieteDef.Add(def)
            End If
        Next

        ' Deleting from a separate list avoids changing the definitions collection while it is
        ' being enumerated.
        For Each def In usunieteDef
            Try
                def.Delete()
            Catch
            End Try
        Next

        ' 3. Dodaj ponownie
        WstawSymbolZBiblioteki(doc, biblioteka, symbol, position, scale)
    End Sub

    ''' <summary>
    ''' Collects matching instances first and deletes them afterwards, so the collection is not
    ''' changed during enumeration. Individual deletion failures are swallowed, so the rest are
    ''' still removed.
    ''' </summary>
    Public Sub UsunSymbolePoNazwie(doc As DrawingDocument, nazwa As String)
        Dim sheet = doc.ActiveSheet
        Dim doUsuniecia As New List(Of SketchedSymbol)

        For Each symbol As SketchedSymbol In sheet.SketchedSymbols
            If symbol.Definition IsNot Nothing AndAlso symbol.Definition.Name = nazwa Then
                doUsuniecia.Add(symbol)
            End If
        Next

        For Each symbol In doUsuniecia
            Try
                symbol.Delete()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds the zone from the sheet edge up to the border corner plus the symbol size and a
    ''' margin, so it also covers the gap outside the border. With a 42 by 29.7 sheet, a border of
    ''' (1, 1)-(41, 28.7), a 5 by 2 info and the default margin of 10 (giving 1.0), LD yields (0,
    ''' 0)-(7, 4) and PG yields (35, 25.7)-(42, 29.7).
    ''' </summary>
    Public Function PobierzObszarCzyszczeniaRogu(
    doc As DrawingDocument,
    tg As TransientGeometry,
    tag As String,
    typ As TypSymbolu,
    Optional marginesMm As Double = 10.0
) As Box2d

        If doc Is Nothing OrElse tg Is Nothing Then Return Nothing

        Dim sheet As Sheet = doc.ActiveSheet
        If sheet Is Nothing OrElse sheet.Border Is Nothing Then Return Nothing

        Dim info As SymbolInfo = PobierzInfoSymboluPublic(tag, typ)
        If info Is Nothing Then Return Nothing
        ' Without a positive size there is no zone, and the caller clears nothing.
        If info.Szerokosc <= 0 OrElse info.Wysokosc <= 0 Then Return Nothing

        ' UWAGA:
        ' Inventor SketchedSymbol.Position jest punktem odniesienia,
        ' a nie geometrycznym lewym dolnym rogiem.
        ' Dlatego nie bazujemy na Position, tylko na realnych granicach ramki.

        Dim b As Box2d = sheet.Border.RangeBox

        Dim szerokoscArkuszaCm As Double = sheet.Width
        Dim wysokoscArkuszaCm As Double = sheet.Height

        Dim margin As Double = marginesMm / 10.0

        ' These are the gaps between the sheet edges, measured from origin (0, 0), and the border.
        Dim odlegloscOdLewejCm As Double = b.MinPoint.X
        Dim odlegloscOdDolnejCm As Double = b.MinPoint.Y

        Dim odlegloscOdPrawejCm As Double = szerokoscArkuszaCm - b.MaxPoint.X
        Dim odlegloscOdGornejCm As Double = wysokoscArkuszaCm - b.MaxPoint.Y

        Dim result As Box2d = tg.CreateBox2d()

        Select Case (If(tag, "").Trim().ToUpperInvariant())
            Case "LD"
                result.MinPoint = tg.CreatePoint2d(
                0.0,
                0.0
            )
                result.MaxPoint = tg.CreatePoint2d(
                odlegloscOdLewejCm + info.Szerokosc + margin,
                odlegloscOdDolnejCm + info.Wysokosc + margin
            )

            Case "LG"
                result.MinPoint = tg.CreatePoint2d(
                0.0,
                wysokoscArkuszaCm - (odlegloscOdGornejCm + info.Wysokosc + margin)
            )
                result.MaxPoint = tg.CreatePoint2d(
                odlegloscOdLewejCm + info.Szerokosc + margin,
                wysokoscArkuszaCm
            )

            Case "PD"
                result.MinPoint = tg.CreatePoint2d(
                szerokoscArkuszaCm - (odlegloscOdPrawejCm + info.Szerokosc + margin),
                0.0
            )
                result.MaxPoint = tg.CreatePoint2d(
                szerokoscArkuszaCm,
                odlegloscOdDolnejCm + info.Wysokosc + margin
            )

            Case "PG"
                result.MinPoint = tg.CreatePoint2d(
                szerokoscArkuszaCm - (odlegloscOdPrawejCm + info.Szerokosc + margin),
                wysokoscArkuszaCm - (odlegloscOdGornejCm + info.Wysokosc + margin)
            )
                result.MaxPoint = tg.CreatePoint2d(
                szerokoscArkuszaCm,
                wysokoscArkuszaCm
            )

            Case Else
                Return Nothing
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Deletes every sketched symbol, whatever its name, whose insertion point lies inside the
    ''' computed zone, bounds included. Only Position is tested, so a symbol whose body reaches into
    ''' the zone while its point lies outside it stays.
    ''' </summary>
    Public Sub UsunSymboleZWyliczonegoObszaruRogu(
    doc As DrawingDocument,
    tg As TransientGeometry,
    tag As String,
    typ As TypSymbolu,
    Optional marginesMm As Double = 10.0
)

        If doc Is Nothing OrElse tg Is Nothing Then Exit Sub

        Dim sheet As Sheet = doc.ActiveSheet
        If sheet Is Nothing Then Exit Sub

        Dim target As Box2d = PobierzObszarCzyszczeniaRogu(
        doc,
        tg,
        tag,
        typ,
        marginesMm
    )

        If target Is Nothing Then Exit Sub

        Dim doUsuniecia As New List(Of SketchedSymbol)

        For Each symbol As SketchedSymbol In sheet.SketchedSymbols
            If symbol Is Nothing Then Continue For

            Dim x As Double = symbol.Position.X
            Dim y As Double = symbol.Position.Y

            If x >= target.MinPoint.X AndAlso
           x <= target.MaxPoint.X AndAlso
           y >= target.MinPoint.Y AndAlso
           y <= target.MaxPoint.Y Then

                doUsuniecia.Add(symbol)
            End If
        Next

        ' Deletion runs after the scan so the sheet's collection is not changed mid-loop, and a
        ' failing delete does not stop the others.
        For Each symbol In doUsuniecia
            Try
                symbol.Delete()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sets the first instance of the corner's symbol to the scale that fits its measured text into
    ''' the table size, whether that enlarges or shrinks it. Names match case-sensitively here.
    ''' </summary>
    Public Sub PrzeskalujSymbol(
    doc As DrawingDocument,
    tag As String,
    typ As TypSymbolu)

        If doc Is Nothing Then Return

        Dim sheet As Sheet = doc.ActiveSheet
        If sheet Is Nothing Then Return

        tag = If(tag, "").Trim().ToUpperInvariant()
        If tag <> "LD" AndAlso tag <> "LG" AndAlso tag <> "PD" AndAlso tag <> "PG" Then
            Exit Sub
        End If

        Dim symbolName As String = GetSymbolName(tag, typ)
        Dim info As SymbolInfo = GetSymbolInfo(tag, typ)

        If String.IsNullOrWhiteSpace(symbolName) OrElse info Is Nothing Then Exit Sub
        If info.Szerokosc <= 0 OrElse info.Wysokosc <= 0 Then Exit Sub

        For Each sym As SketchedSymbol In sheet.SketchedSymbols
            If sym Is Nothing OrElse sym.Definition Is Nothing Then Continue For
            If Not String.Equals(sym.Definition.Name, symbolName, StringComparison.Ordinal) Then Continue For

            ' The text boxes are read from the definition sketch, so the extents are unscaled and
            ' the ratio below is an absolute scale, not a change relative to the current one.
            Dim symbolSketch As DrawingSketch = sym.Definition.Sketch
            If symbolSketch Is Nothing Then Exit Sub

            ' Obliczamy realny zakres WYŁĄCZNIE tekstów widocznych.
            ' Pomijamy:
            '   - puste wartości właściwości
            '   - TWARDOSC (PropertyID=13)
            '   - OBROBKA (PropertyID=11)
            Dim minX As Double = Double.MaxValue
            Dim minY As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue
            Dim maxY As Double = Double.MinValue
            Dim foundText As Boolean = False

            For Each txt As Inventor.TextBox In symbolSketch.TextBoxes
                Try
                    If txt Is Nothing Then Continue For

                    ' GetResultText is evaluated for this instance, so property-driven text that
                    ' resolves to blank here does not widen the box.
                    Dim resultText As String = sym.GetResultText(txt)
                    If String.IsNullOrWhiteSpace(resultText) Then Continue For

                    Dim formattedText As String = If(txt.FormattedText, "")
                    ' The check searches the raw formatted text for these exact property tags.
                    If formattedText.Contains("PropertyID='13'>TWARDOSC</Property>") OrElse
                   formattedText.Contains("PropertyID='11'>OBROBKA</Property>") Then
                        Continue For
                    End If

                    ' Origin is treated as the top-left of the text, which extends right by the
                    ' fitted width and down by the fitted height.
                    Dim x As Double = txt.Origin.X
                    Dim y As Double = txt.Origin.Y
                    Dim w As Double = txt.FittedTextWidth
                    Dim h As Double = txt.FittedTextHeight

                    ' NaN or infinite metrics are skipped so they cannot spoil the running minimum
                    ' and maximum.
                    If Double.IsNaN(x) OrElse Double.IsNaN(y) OrElse Double.IsNaN(w) OrElse Double.IsNaN(h) Then Continue For
                    If Double.IsInfinity(x) OrElse Double.IsInfinity(y) OrElse Double.IsInfinity(w) OrElse Double.IsInfinity(h) Then Continue For

                    minX = Math.Min(minX, x)
                    minY = Math.Min(minY, y - h)
                    maxX = Math.Max(maxX, x + w)
                    maxY = Math.Max(maxY, y)
                    foundText = True

                Catch
                    Continue For
                End Try
            Next

            ' No measurable text means the scale is left unchanged.
            If Not foundText OrElse minX = Double.MaxValue Then Exit Sub

            Dim widthSketchCm As Double = maxX - minX
            Dim heightSketchCm As Double = maxY - minY

            If widthSketchCm <= 0 OrElse heightSketchCm <= 0 Then Exit Sub
            If Double.IsNaN(widthSketchCm) OrElse Double.IsNaN(heightSketchCm) Then Exit Sub
            If Double.IsInfinity(widthSketchCm) OrElse Double.IsInfinity(heightSketchCm) Then Exit Sub

            Dim targetWidthCm As Double = info.Szerokosc
            Dim targetHeightCm As Double = info.Wysokosc

            If targetWidthCm <= 0 OrElse targetHeightCm <= 0 Then Exit Sub

            ' Taking the smaller ratio keeps both sides within the target. Text spanning 4 by 1
            ' with a 5 by 2 target gives min(1.25, 2) = 1.25.
            Dim scaleFactor As Double = Math.Min(targetWidthCm / widthSketchCm, targetHeightCm / heightSketchCm)

            If Double.IsNaN(scaleFactor) OrElse Double.IsInfinity(scaleFactor) OrElse scaleFactor <= 0 Then Return

            ' The factor is limited to the range 0.05 to 20.
            scaleFactor = Math.Max(0.05, Math.Min(20.0, scaleFactor))

            ' ZAWSZE przypisujemy pełny wyliczony współczynnik.
            sym.Scale = scaleFactor

            ' Only the first matching instance is rescaled.
            Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Shrink-only variant. A symbol whose current scaled text already fits, or whose fit factor is
    ''' not below its current scale, is left alone. Names match case-insensitively, and all
    ''' non-blank texts count, including the two property tags that PrzeskalujSymbol skips.
    ''' </summary>
    Public Sub PrzeskalujSymbolDoObszaruUniversal(
    doc As DrawingDocument,
    tag As String,
    typ As TypSymbolu)

        If doc Is Nothing Then Return

        Dim sheet As Sheet = doc.ActiveSheet
        If sheet Is Nothing Then Return

        tag = If(tag, "").Trim().ToUpperInvariant()
        If tag <> "LD" AndAlso tag <> "LG" AndAlso tag <> "PD" AndAlso tag <> "PG" Then
            Exit Sub
        End If

        ' UWAGA:
        ' symbolName używamy do znajdowania konkretnego symbolu na arkuszu
        Dim symbolName As String = PobierzNazweSymbolu(tag, typ)
        Dim info As SymbolInfo = PobierzInfoSymboluPublic(tag, typ)

        If String.IsNullOrWhiteSpace(symbolName) OrElse info Is Nothing Then Exit Sub
        If info.Szerokosc <= 0 OrElse info.Wysokosc <= 0 Then Exit Sub

        ' symbol uwagi nie bierze udziału w wyliczaniu skali kontrolki
        If String.Equals(symbolName.Trim(), "UWAGA: 1", StringComparison.OrdinalIgnoreCase) Then Exit Sub

        For Each sym As SketchedSymbol In sheet.SketchedSymbols
            If sym Is Nothing OrElse sym.Definition Is Nothing Then Continue For
            If Not String.Equals(sym.Definition.Name, symbolName, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim bounds As Tuple(Of Double, Double) = ObliczZakresTekstowSymbolu(sym)
            If bounds Is Nothing Then Exit Sub

            Dim widthSketchCm As Double = bounds.Item1
            Dim heightSketchCm As Double = bounds.Item2

            If widthSketchCm <= 0 OrElse heightSketchCm <= 0 Then Exit Sub
            If Double.IsNaN(widthSketchCm) OrElse Double.IsNaN(heightSketchCm) Then Exit Sub
            If Double.IsInfinity(widthSketchCm) OrElse Double.IsInfinity(heightSketchCm) Then Exit Sub

            Dim targetWidthCm As Double = info.Szerokosc
            Dim targetHeightCm As Double = info.Wysokosc

            If targetWidthCm <= 0 OrElse targetHeightCm <= 0 Then Exit Sub

            ' Bieżący rozmiar treści przy obecnej skali
            Dim contentWidth As Double = widthSketchCm * sym.Scale
            ' Content size at the present scale. With text of 8 by 1 at scale 1 and a 5 by 2
            ' target, 8 exceeds 5, so min(0.625, 2) = 0.625 is computed and applied.
            Dim contentHeight As Double = heightSketchCm * sym.Scale

            ' Jeśli bieżący skalowany tekst już mieści się w obszarze - zostaw skalę
            If contentWidth <= targetWidthCm AndAlso contentHeight <= targetHeightCm Then Exit Sub

            Dim scaleFactor As Double = Math.Min(targetWidthCm / widthSketchCm, targetHeightCm / heightSketchCm)

            If Double.IsNaN(scaleFactor) OrElse Double.IsInfinity(scaleFactor) OrElse scaleFactor <= 0 Then Exit Sub

            scaleFactor = Math.Max(0.05, Math.Min(20.0, scaleFactor))

            ' Jeżeli już ma dobrą lub mniejszą skalę od docelowej - nie ruszamy
            If scaleFactor >= sym.Scale Then Exit Sub

            ' Reached only when the clamped factor is below the current scale, so this line can
            ' only shrink the symbol.
            sym.Scale = scaleFactor

            Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Runs the shrink step for each corner; an exception at one corner is swallowed so the others
    ''' still run.
    ''' </summary>
    Public Sub PrzeskalujWszystkieSymboleUniversal(
    doc As DrawingDocument,
    typ As TypSymbolu)

        If doc Is Nothing Then Return

        For Each tag In {"LD", "LG", "PD", "PG"}
            Try
                PrzeskalujSymbolDoObszaruUniversal(doc, tag, typ)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the unscaled width and height of the instance's non-blank texts in definition sketch
    ''' units. It returns Nothing when no text can be measured or the box has no area.
    ''' </summary>
    Private Function ObliczZakresTekstowSymbolu(
    symbol As SketchedSymbol
) As Tuple(Of Double, Double)

        If symbol Is Nothing OrElse symbol.Definition Is Nothing Then Return Nothing

        Dim symbolSketch As DrawingSketch = symbol.Definition.Sketch
        If symbolSketch Is Nothing Then Return Nothing

        Dim minX As Double = Double.MaxValue
        Dim minY As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim maxY As Double = Double.MinValue
        Dim foundText As Boolean = False

        ' Each text box is measured in its own Try, so a box that throws is skipped without losing
        ' the others.
        For Each txt As Inventor.TextBox In symbolSketch.TextBoxes
            Try
                If txt Is Nothing Then Continue For

                Dim resultText As String = symbol.GetResultText(txt)
                If String.IsNullOrWhiteSpace(resultText) Then Continue For

                Dim x As Double = txt.Origin.X
                Dim y As Double = txt.Origin.Y
                Dim w As Double = txt.FittedTextWidth
                Dim h As Double = txt.FittedTextHeight

                If Double.IsNaN(x) OrElse Double.IsNaN(y) OrElse Double.IsNaN(w) OrElse Double.IsNaN(h) Then Continue For
                If Double.IsInfinity(x) OrElse Double.IsInfinity(y) OrElse Double.IsInfinity(w) OrElse Double.IsInfinity(h) Then Continue For

                ' Uses the same bounding rule as PrzeskalujSymbol: Origin is the top-left corner
                ' and the box grows right and down.
                minX = Math.Min(minX, x)
                minY = Math.Min(minY, y - h)
                maxX = Math.Max(maxX, x + w)
                maxY = Math.Max(maxY, y)
                foundText = True

            Catch
                Continue For
            End Try
        Next

        If Not foundText OrElse minX = Double.MaxValue Then Return Nothing

        Dim widthSketchCm As Double = maxX - minX
        Dim heightSketchCm As Double = maxY - minY

        If widthSketchCm <= 0 OrElse heightSketchCm <= 0 Then Return Nothing

        Return Tuple.Create(widthSketchCm, heightSketchCm)
    End Function
End Class
