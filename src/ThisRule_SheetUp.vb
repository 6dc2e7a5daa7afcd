' Enlarges the active drawing sheet by one standard size (A4 to A3 to A2 to A1 to A0) and puts its
' contents back in the same relative places. ZwiekszArkuszAutomatycznie measures hole tables and
' parts lists against the frame's top-left corner, and non-ISO views against the frame centre,
' using a ParametryArkusza built before the resize. After resizing it builds a second
' ParametryArkusza, moves and rescales the symbols, then reapplies the stored offsets against the
' new geometry. The two parameter objects must be built on either side of the resize, or the
' offsets would be reapplied to the old frame.
Imports Inventor

Public Class ThisRule_SheetUp
    Private ReadOnly _inventor As Application
    Private ReadOnly myButton As MyButton

    Sub New(ThisApplication As Application, myButton As MyButton)
        _inventor = ThisApplication
        Me.myButton = myButton
    End Sub

    Public Sub Main()
        Dim oDrawDoc As DrawingDocument
        oDrawDoc = TryCast(_inventor.ActiveDocument, DrawingDocument)
        If oDrawDoc Is Nothing Then
            MsgBox("To polecenie działa tylko w dokumentach rysunkowych.")
            Exit Sub
        End If

        ' A False result covers an already-A0 or non-standard sheet, and also a document with no
        ' active sheet.
        If Not ZwiekszArkuszAutomatycznie(oDrawDoc) Then
            MsgBox("Nie można już bardziej zwiększyć rozmiaru arkusza.")
        End If
    End Sub

    Public Function ZwiekszArkuszAutomatycznie(doc As DrawingDocument) As Boolean
        If doc Is Nothing Then Return False

        Dim materialLibraryName As String = _inventor.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name
        Dim tg As TransientGeometry = _inventor.TransientGeometry
        Dim arkusz As Sheet = doc.ActiveSheet

        If arkusz Is Nothing Then Return False
        ' The referenced document comes from the first view; with no views it is Nothing, and
        ' WykryjTypSymbolu then treats the drawing as a plain part.
        Dim referencedDoc As Document = PobierzReferencedDocument(arkusz)

        ' Ustal typ symbola (jak w innych miejscach)
        Dim wykrytyTyp As TypSymbolu = WykryjTypSymbolu(referencedDoc)
        Dim ustawieniaSymboli As SymbolSettings = SymbolSettings.PobierzUstawieniaSymboli(materialLibraryName)

        ' Only the frame corner, frame extent and ISO positions are read here, so the trailing
        ' numeric arguments are passed as zeros.
        Dim param As New ParametryArkusza(arkusz, tg, ustawieniaSymboli, wykrytyTyp, 0, 0, 0, 0, 0)

        ' Offsets must be captured before the resize, because afterwards only the new frame
        ' geometry can be computed.
        Dim offsetyTabel As Dictionary(Of HoleTable, Vector2d) = ZapamietajPozycjeTabelWzgledemTopLeft(arkusz, tg, param)
        Dim offsetyPartsLists As Dictionary(Of PartsList, Vector2d) = ZapamietajPozycjePartsListWzgledemTopLeft(arkusz, tg, param)
        Dim offsetyWidokow As Dictionary(Of DrawingView, Vector2d) = ZapamietajPozycjeWidokowWzgledemSrodka(arkusz, tg, param)


        ' When the size cannot grow, the stored offsets are simply discarded and nothing on the
        ' sheet has moved yet.
        If Not ZwiekszRozmiarArkusza(arkusz) Then
            Return False
        End If

        ' This is recomputed after the resize so that LeftTopCorner and ZakresRamki describe the
        ' larger frame.
        Dim paramPo As New ParametryArkusza(arkusz, tg, ustawieniaSymboli, wykrytyTyp, 0, 0, 0, 0, 0)

        Dim menadzerWidokow As New UtworzWidoki(_inventor, arkusz, referencedDoc)
        ustawieniaSymboli.PrzesunSymboleDoNowychRogow(arkusz, tg, wykrytyTyp)
        ' Failures while rescaling symbols, or while moving the "LD" note symbol, are swallowed so
        ' that the tables and views are still restored.
        Try
            ustawieniaSymboli.PrzeskalujWszystkieSymboleUniversal(doc, wykrytyTyp)
        Catch
        End Try
        Try
            ustawieniaSymboli.PrzesunSymbolUwagaUniversal(doc, tg, "LD", wykrytyTyp)
        Catch
        End Try

        ' For example, a table stored at offset (2, -3) lands at (x+2, y-3) from the new corner
        ' (x, y), so it keeps its distance from the top-left corner.
        PrzywrocPozycjeTabelWzgledemTopLeft(arkusz, tg, paramPo, offsetyTabel)
        PrzywrocPozycjePartsListWzgledemTopLeft(arkusz, tg, paramPo, offsetyPartsLists)
        PrzywrocPozycjeWidokowWzgledemSrodka(arkusz, tg, paramPo, offsetyWidokow)

        ' Assemblies leave their ISO views where they were, because ISO views are excluded from
        ' the stored view offsets.
        If wykrytyTyp <> TypSymbolu.Assy Then
            UstawPozycjeWidokowISO(arkusz, tg, paramPo, menadzerWidokow, wykrytyTyp)
        End If

        doc.Update2(True)
        Return True
    End Function

    'Zwiekszenie rozmairu arkusza
    Private Function ZwiekszRozmiarArkusza(sheet As Sheet) As Boolean
        ' The size is matched by its enum name, and each step also renames the sheet; an A0 sheet
        ' or any custom size returns False unchanged.
        Dim rozmiarAktualny As String = sheet.Size.ToString()

        Select Case rozmiarAktualny
            Case "kA4DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA3DrawingSheetSize
                sheet.Name = "A3 POZIOMO"
            Case "kA3DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA2DrawingSheetSize
                sheet.Name = "A2 POZIOMO"
            Case "kA2DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA1DrawingSheetSize
                sheet.Name = "A1 POZIOMO"
            Case "kA1DrawingSheetSize"
                sheet.Size = DrawingSheetSizeEnum.kA0DrawingSheetSize
                sheet.Name = "A0 POZIOMO"
            Case "kA0DrawingSheetSize"
                Return False
            Case Else
                Return False
        End Select

        ' Ustawienie propertiesa w arkuszu
        Dim userDefinedProperties = sheet.Parent.PropertySets.Item("Inventor User Defined Properties")
        ' FORMAT in the drawing's user-defined properties gets at most the first 10 characters of
        ' the sheet name; "A3 POZIOMO" is exactly 10 characters, so these names are stored whole.
        PropertyHelper.UstawPropertyBezpiecznie(userDefinedProperties, "FORMAT", If(sheet.Name.Length > 10, sheet.Name.Substring(0, 10), sheet.Name))

        sheet.Update()
        Return True
    End Function


    'Pozycje tabel
    Public Function ZapamietajPozycjeTabelWzgledemTopLeft(sheet As Sheet, tg As TransientGeometry, param As ParametryArkusza) As Dictionary(Of HoleTable, Vector2d)
        Dim dict = New Dictionary(Of HoleTable, Vector2d)()
        For Each ht As HoleTable In sheet.HoleTables
            ' Each offset is the table position minus the old top-left corner, keyed by the table
            ' object itself.
            Dim offset As Vector2d = tg.CreateVector2d(ht.Position.X - param.LeftTopCorner.X, ht.Position.Y - param.LeftTopCorner.Y)
            dict(ht) = offset
        Next
        Return dict
    End Function

    Public Sub PrzywrocPozycjeTabelWzgledemTopLeft(sheet As Sheet, tg As TransientGeometry, param As ParametryArkusza, offsety As Dictionary(Of HoleTable, Vector2d))
        For Each ht As HoleTable In sheet.HoleTables
            ' Tables that have no stored offset are left where they are.
            If offsety.ContainsKey(ht) Then
                Dim offset = offsety(ht)
                Dim newPoint As Point2d = tg.CreatePoint2d(param.LeftTopCorner.X + offset.X, param.LeftTopCorner.Y + offset.Y)
                ht.Position = newPoint
            End If
        Next
    End Sub


    'Pozycje widoków
    Public Function ZapamietajPozycjeWidokowWzgledemSrodka(sheet As Sheet, tg As TransientGeometry, param As ParametryArkusza) As Dictionary(Of DrawingView, Vector2d)
        Dim dict As New Dictionary(Of DrawingView, Vector2d)
        ' The centre is the midpoint of the frame extent; for example, a frame from (0,0) to
        ' (42,29.7) gives a centre of (21,14.85).
        Dim center As Point2d = tg.CreatePoint2d(
    (param.ZakresRamki.MinPoint.X + param.ZakresRamki.MaxPoint.X) / 2.0,
    (param.ZakresRamki.MinPoint.Y + param.ZakresRamki.MaxPoint.Y) / 2.0
)

        For Each view As DrawingView In sheet.DrawingViews
            ' Any view whose upper-cased name contains "ISO" is skipped, because
            ' UstawPozycjeWidokowISO places those views.
            If view.Name.ToUpper().Contains("ISO") Then
                Continue For
            End If
            Dim pos As Point2d = view.Position
            Dim offset As Vector2d = tg.CreateVector2d(pos.X - center.X, pos.Y - center.Y)
            dict(view) = offset
        Next
        Return dict
    End Function
    ' PARTS LISTS
    Public Function ZapamietajPozycjePartsListWzgledemTopLeft(sheet As Sheet, tg As TransientGeometry, param As ParametryArkusza) As Dictionary(Of PartsList, Vector2d)
        Dim dict = New Dictionary(Of PartsList, Vector2d)()
        For Each plist As PartsList In sheet.PartsLists
            ' Parts lists are measured from the top-left corner in the same way as hole tables.
            Dim offset As Vector2d = tg.CreateVector2d(plist.Position.X - param.LeftTopCorner.X, plist.Position.Y - param.LeftTopCorner.Y)
            dict(plist) = offset
        Next
        Return dict
    End Function

    Public Sub PrzywrocPozycjePartsListWzgledemTopLeft(sheet As Sheet, tg As TransientGeometry, param As ParametryArkusza, offsety As Dictionary(Of PartsList, Vector2d))
        For Each plist As PartsList In sheet.PartsLists
            If offsety.ContainsKey(plist) Then
                Dim offset = offsety(plist)
                plist.Position = tg.CreatePoint2d(param.LeftTopCorner.X + offset.X, param.LeftTopCorner.Y + offset.Y)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The centre is recomputed from the new frame, so an offset of (-5,3) about a new centre of
    ''' (29.7,21) places the view at (24.7,24).
    ''' </summary>
    Public Sub PrzywrocPozycjeWidokowWzgledemSrodka(sheet As Sheet, tg As TransientGeometry, param As ParametryArkusza, offsets As Dictionary(Of DrawingView, Vector2d))
        Dim center As Point2d = tg.CreatePoint2d(
    (param.ZakresRamki.MinPoint.X + param.ZakresRamki.MaxPoint.X) / 2.0,
    (param.ZakresRamki.MinPoint.Y + param.ZakresRamki.MaxPoint.Y) / 2.0
)
        For Each view As DrawingView In sheet.DrawingViews
            If view.Name.ToUpper().Contains("ISO") Then
                Continue For
            End If
            If offsets.ContainsKey(view) Then
                Dim offs = offsets(view)
                view.Position = tg.CreatePoint2d(center.X + offs.X, center.Y + offs.Y)
            End If
        Next
    End Sub

    Public Sub UstawPozycjeWidokowISO(sheet As Sheet, tg As TransientGeometry, param As ParametryArkusza, menadzerWidokow As UtworzWidoki, symbolType As TypSymbolu)
        If sheet Is Nothing OrElse tg Is Nothing Then Return
        If param Is Nothing Then Return

        ' For sheet metal, the plain "WIDOK ISO" and "WIDOK ISO 2" views are removed, while the
        ' flat-pattern and bent ISO views are moved only when their positions are set. Deletion
        ' waits until the loop ends so the views collection is not changed during enumeration, and
        ' delete errors are ignored.
        If symbolType = TypSymbolu.Sheet Then
            Dim toDelete As New List(Of DrawingView)()
            For Each view As DrawingView In sheet.DrawingViews
                ' Names are upper-cased with the invariant culture, so all of these matches ignore
                ' case.
                Dim viewName As String = If(view.Name, String.Empty).ToUpperInvariant()
                If viewName = "WIDOK ISO" OrElse viewName = "WIDOK ISO 2" Then
                    toDelete.Add(view)
                ElseIf viewName.Contains("WIDOK ISO") AndAlso viewName.Contains("ROZWINIECIE") Then
                    If param.PozycjaWidokuISOBlachaRozwiniecie IsNot Nothing Then view.Position = param.PozycjaWidokuISOBlachaRozwiniecie
                ElseIf viewName.Contains("WIDOK ISO") AndAlso viewName.Contains("ZGIETA") Then
                    If param.PozycjaWidokuISOBlachaZagieta IsNot Nothing Then view.Position = param.PozycjaWidokuISOBlachaZagieta
                End If
            Next
            For Each view As DrawingView In toDelete
                Try
                    view.Delete()
                Catch
                End Try
            Next
            Return
        End If

        ' wyszukanie widoków ISO (dla Part tworzymy/dostawiamy 1-2 widoki ISO)
        Dim widokISO2 As DrawingView = Nothing
        Dim widokISO As DrawingView = Nothing
        ' If several views share one of these names, the last one found is kept.
        For Each view As DrawingView In sheet.DrawingViews
            Dim viewName As String = If(view.Name, String.Empty).ToUpperInvariant()
            If viewName = "WIDOK ISO" Then widokISO = view
            If viewName = "WIDOK ISO 2" Then widokISO2 = view
        Next

        ' When a second ISO position exists but there is no "WIDOK ISO 2" view, any existing
        ' "WIDOK ISO" is deleted and DodajWidokISO builds the views again at both positions and
        ' the target size.
        If param.PozycjaWidokuISO2 IsNot Nothing AndAlso widokISO2 Is Nothing Then
            If widokISO IsNot Nothing Then widokISO.Delete()

            menadzerWidokow.DodajWidokISO("WIDOK1", tg,
                       param.PozycjaWidokuISO,
                       param.PozycjaWidokuISO2,
                        "",
                       param.TargetWidthISO,
                       param.TargetHeightISO,
                       -1.0)
        Else
            ' Otherwise the existing views are moved, and "WIDOK ISO 2" is deleted when there is
            ' no second position; deletion again waits until after the loop.
            Dim doUsuniecia As New List(Of DrawingView)()
            For Each view As DrawingView In sheet.DrawingViews
                Dim viewName As String = If(view.Name, String.Empty).ToUpperInvariant()
                If viewName = "WIDOK ISO" Then view.Position = param.PozycjaWidokuISO
                If viewName = "WIDOK ISO 2" Then
                    If param.PozycjaWidokuISO2 IsNot Nothing Then
                        view.Position = param.PozycjaWidokuISO2
                    Else
                        doUsuniecia.Add(view)
                    End If
                End If
            Next
            For Each view As DrawingView In doUsuniecia
                view.Delete()
            Next
        End If
    End Sub

    'Pobieranie referenced document
    Public Function PobierzReferencedDocument(sheet As Sheet) As Document
        If sheet.DrawingViews.Count = 0 Then
            Return Nothing
        End If

        ' The views collection is 1-based, so only the first view's model is used to judge the
        ' whole sheet.
        Dim descr As DocumentDescriptor = sheet.DrawingViews(1).ReferencedDocumentDescriptor
        If descr Is Nothing Then Return Nothing
        Return descr.ReferencedDocument
    End Function

    ' Funkcja rozpoznająca typ symbolu
    Public Function WykryjTypSymbolu(oPartDoc As Document) As TypSymbolu
        ' A missing document counts as a part. A part counts as sheet metal only when
        ' RoboSheetMetalHelper finds real bends, an assembly counts as Assy, and any other type
        ' counts as a part.
        If oPartDoc Is Nothing Then
            Return TypSymbolu.part
        End If

        Select Case oPartDoc.DocumentType
            Case DocumentTypeEnum.kPartDocumentObject
                Dim oPart As PartDocument = TryCast(oPartDoc, PartDocument)
                If RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(oPart) Then
                    Return TypSymbolu.Sheet
                Else
                    Return TypSymbolu.part
                End If

            Case DocumentTypeEnum.kAssemblyDocumentObject
                Return TypSymbolu.Assy

            Case Else
                Return TypSymbolu.part
        End Select
    End Function

End Class
