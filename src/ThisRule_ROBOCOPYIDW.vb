' Copies the active Inventor drawing into a new drawing made from a configured template, then
' rebuilds its hole and contour tables, symbols and notes, and saves it. Start sets up silent
' mode, a spinner (interactive use only) and a delayed rule-running mode on an add-in's automation
' object, and undoes all three in its Finally block, while KopiujRysunek does the copy itself.
' Points from the source hole table are read through a CSV export before the source closes. They
' are compared with the table the creation helper builds on the target, and rows are added only
' for points the new table lacks, by matching them to centre marks. Origin indicators are moved
' before any table is made, because the added rows are located relative to each view's origin.
Imports Inventor
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.IO
Imports System.Windows.Media
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography

Public Class ThisRule_ROBOCOPYIDW

    ''' <summary>
    ''' Every step of the copy goes through this application object, which also owns
    ''' SilentOperation, the flag Start switches on and back off.
    ''' </summary>
    Private ReadOnly _invApp As Inventor.Application
    ''' <summary>
    ''' When True, no spinner is shown and Start closes the new drawing in its Finally block; when
    ''' False, the new drawing stays open for the user.
    ''' </summary>
    Private ReadOnly _isAutomaticMode As Boolean
    ''' <summary>
    ''' Created with the instance so that StartForInventor and StopForInventor in one run act on the
    ''' same spinner.
    ''' </summary>
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow()

    ''' <summary>
    ''' Folder and file for the hole-dictionary comparison log; ZapiszSlownikiDoPliku clears the
    ''' file each time, so it holds only the latest source and target pair.
    ''' </summary>
    Private Const LOG_FOLDER_ROBOCOPYIDW As String = "ROBOCOPYIDW"
    Private Const LOG_FILE_HOLE_DICT As String = "PorownanieSlownikowOtworow.txt"


    ''' <summary>
    ''' isAutomaticMode defaults to False, which means interactive use with a spinner and the result
    ''' left open.
    ''' </summary>
    Public Sub New(app As Inventor.Application, Optional isAutomaticMode As Boolean = False)
        _invApp = app
        _isAutomaticMode = isAutomaticMode
    End Sub

    ''' <summary>
    ''' Runs one copy of the active drawing in this order: silent mode, spinner, symbol settings,
    ''' delayed rule mode, then KopiujRysunek inside Try. An error from the copy is reported only
    ''' through the spinner and is not rethrown, so in automatic mode a failed copy is silent.
    ''' </summary>
    Public Sub Start()

        ' This is set back to False in the Finally block at the end of the method, or before the
        ' early return when the active document is not a drawing.
        _invApp.SilentOperation = True


        ' In automatic mode no spinner is started, and every StopForInventor call below is skipped
        ' under the same condition.
        If Not _isAutomaticMode Then
            spinnerManager.StartForInventor(_invApp, "Kopiowanie rysunku do nowego szablonu …")
        End If

        ' Shared transient-geometry factory, passed down so that all Point2d values in the copy
        ' come from one source.
        Dim tg               As TransientGeometry = _invApp.TransientGeometry
        ' Settings are looked up by the active project's material library name; this runs before
        ' the drawing check, so an active design project is required even when the early return
        ' follows.
        Dim workspacePath As String = _invApp.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name

        ' #############################################################################################
        '        ' 1. Definiowanie zmiennych
        ' #############################################################################################
        Dim oDoc             As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        ' This returns before the Try block when the active document is not a drawing, so silent
        ' mode is switched off here as the Finally block would.
        If oDoc Is Nothing Then
            ' A red spinner stop marks the wrong context, but only for interactive runs.
            If Not _isAutomaticMode Then
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błędny kontekst – to nie jest rysunek.")
            End If
            _invApp.SilentOperation = False
            Return
        End If

        ' Only the active sheet is read: its size, orientation, tables and views are what get
        ' copied.
        Dim oSheet           As Sheet = oDoc.ActiveSheet
        Dim oTitleBlock      As TitleBlock = oSheet.TitleBlock
        ' These settings supply the template name, symbol sizes and positions that KopiujRysunek
        ' and its helpers read later.
        Dim ustawieniaSymboli As SymbolSettings = SymbolSettings.PobierzUstawieniaSymboli(workspacePath)


        ' # WŁĄCZENIE OPÓŹNIONEGO TRYBU URUCHAMIANIA REGUŁ iLOGICA
        Dim oAddIn   As ApplicationAddIn = _invApp.ApplicationAddIns.ItemById("{3bdd8d79-2179-4b11-8a5a-257b1c0263ac}")
        ' The add-in is activated before its automation object is read, since the object is taken
        ' from the running add-in.
        oAddIn.Activate()

        ' Declared outside the Try so the Finally block can close it; KopiujRysunek fills it
        ' ByRef, so it is set even if a later step of the copy throws.
        Dim oTargetDoc As DrawingDocument = Nothing

        ' The automation object is held as Object, so both mode calls are late-bound and any
        ' failure surfaces at run time, where the Try blocks report it in a message box.
        Dim automation As Object = oAddIn.automation
        ' Without an automation object the delayed mode is neither entered here nor exited in
        ' Finally.
        If automation IsNot Nothing Then
            Try
                ' Rules stay delayed for the whole copy and are released in the Finally block,
                ' whether or not the copy succeeds.
                automation.EnterDelayedRuleRunningMode()
            Catch ex As Exception
                MsgBox("Błąd podczas aktywacji trybu opóźnionych reguł iLogic: " & ex.Message, vbExclamation)
            End Try
        End If


        Try

            ' oTargetDoc is assigned inside this call once the template drawing has been opened.
            KopiujRysunek(oDoc, oSheet, tg, ustawieniaSymboli, oTargetDoc)


            If Not _isAutomaticMode Then
                ' A green stop marks success; it is reached only if KopiujRysunek, including the
                ' final save, returned without throwing.
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0), "Kopiowanie IDW zakończone.")
            End If


        Catch ex As Exception

            If Not _isAutomaticMode Then
                ' The exception text is shown to the user; in automatic mode the error is
                ' swallowed with no trace.
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd: " & ex.Message)
            End If

        Finally

            If automation IsNot Nothing Then
                Try
                    ' Runs on success and failure alike, so delayed rule mode never outlives this
                    ' method when it was entered.
                    automation.ExitDelayedRuleRunningMode(False)
                Catch ex As Exception
                    MsgBox("Błąd podczas wyjścia z trybu opóźnionych reguł iLogic: " & ex.Message, vbExclamation)
                End Try
            End If
            ' Zamkniecie dokumentu
            If _isAutomaticMode Then
                Try
                    ' Close(True) skips saving, because the save already ran at the end of
                    ' KopiujRysunek. If the copy failed before the template opened, oTargetDoc is
                    ' Nothing and the empty Catch absorbs the resulting error.
                    oTargetDoc.Close(True)
                Catch
                End Try
            End If
            '       ' 9. Włączanie wyłączonego widoku
            _invApp.SilentOperation = False

        End Try
    End Sub

    ' The copy itself, from the source sheet's tables to the saved target (Start runs it between its spinner calls).
    Private Sub KopiujRysunek(oDoc As DrawingDocument, oSheet As Sheet, tg As TransientGeometry, ustawieniaSymboli As SymbolSettings,
                              ByRef oTargetDoc As DrawingDocument)
        ' ###############################################################################################
        ' # ZACZECIE A4,A3,A2
        ' ###############################################################################################

        Dim oSheetSize         As DrawingSheetSizeEnum = oSheet.Size
        ' Size and orientation are copied into locals because KorektaOrientacji changes them
        ' ByRef, and the source sheet must stay as it is.
        Dim oSheetOrientation  As PageOrientationTypeEnum = oSheet.Orientation
        ' The source border box is passed on to the hole-table helper for placing the new table.
        Dim sheetBorder        As Box2d = oSheet.Border.RangeBox

        ' Stays Nothing when there is no hole table; UzupelnijTabeleOtworow then exits at once.
        Dim slownikSourcePunktyOtworow As Dictionary(Of Point2d, String) = Nothing

        ' Znajdź widok na arkuszu 
        Dim oSourceView As DrawingView = Nothing
        ' Position of the source hole table on its sheet, passed to the helper that creates the
        ' target table.
        Dim punktOdniesieniaModlu As Point2d = Nothing
        Dim tabelaOtworow As HoleTable = Nothing
        Dim tabelaKonturu As HoleTable = Nothing
        Dim nazwaSourceView As String = Nothing
        ' 7.1
        Dim znalezioneTabele = ZnajdzTabeleOtworowIKonturu(oSheet)
        ' Item1 is the last non-"KONTUR" hole table and Item2 the contour table; either may be
        ' Nothing.
        tabelaOtworow = znalezioneTabele.Item1
        tabelaKonturu = znalezioneTabele.Item2

        ' The hole table's view wins as the source view; the contour table's view is used only
        ' when there is no hole table. With neither, nazwaSourceView stays Nothing and oTargetView
        ' below will be Nothing.
        If tabelaOtworow IsNot Nothing Then
            ' Tabela jest na arkuszu oSourceSheet
            Dim originPt = tabelaOtworow.Position
            ' A new point is built from the position's X and Y, so the value does not depend on
            ' the source object after the source closes.
            punktOdniesieniaModlu = tg.CreatePoint2d(originPt.X, originPt.Y)
            ' Pobierz punkty i opisy 

            oSourceView = tabelaOtworow.ParentView
            nazwaSourceView = oSourceView.Name
            ' Read now, because the source drawing is closed before the target tables are built.
            slownikSourcePunktyOtworow = PobierzPunktyZTabeli(tabelaOtworow, tg)

        ElseIf tabelaKonturu IsNot Nothing Then
            oSourceView = tabelaKonturu.ParentView
            nazwaSourceView = oSourceView.Name

        End If
        ' Looked up on the source before it closes; its position is used near the end to decide
        ' whether the note symbol is moved.
        Dim szablonUwaga = ustawieniaSymboli.ZnajdzSymbol(oDoc, "UWAGA: 1")

        ' Tworzenie nowego arkuszu z szablonu o pobranej nazwie
        oTargetDoc = OtworzNowySzablonZeSciezkiZUstawien(ustawieniaSymboli)

        ' ####################################################################################
        ' # 5 Tworzenie arkuszy
        ' ####################################################################################

        Dim oNowySheet   As Sheet = oTargetDoc.Sheets(1)
        ' Portrait sheets become one size larger in landscape, for example A4 portrait becomes A3
        ' landscape and the result is True; landscape input is unchanged and the result is False.
        Dim CzyPrzekrecacSymbole = KorektaOrientacji(oSheetSize, oSheetOrientation)
        ' The target sheet takes the corrected size and orientation, so the pasted views land on a
        ' sheet that may be wider than the source.
        UstawArkusz(oNowySheet, oSheetSize, oSheetOrientation)

        ' Kopiujemy widoki ze źródłowego rysunku
        oDoc.Activate()
        ' The view names are kept for the analysis step, which receives them after the source is
        ' closed.
        Dim wszystkieWidokiNazwy = ZaznaczWszystkieWidoki(oDoc)
        _invApp.CommandManager.ControlDefinitions("AppCopyCmd").Execute()
        ' Clearing the selection leaves the source as it was before it is closed.
        oDoc.SelectSet.Clear()


        ' Paste goes into the active document, so the target is activated first.
        oTargetDoc.Activate()
        ' Named only after UstawArkusz, so the name reflects the corrected size, for example "A3
        ' POZIOMO".
        NazwijArkuszPoRozmiarze(oNowySheet)
        ' The view is fitted to the whole sheet before pasting.
        _invApp.ActiveView.Fit(True)

        _invApp.CommandManager.ControlDefinitions("AppPasteCmd").Execute()


        ' ***********************************************************
        ' * STWORZENIE UAGI NA PODSTAWIE PROPERTISOW "UWAGA6"...
        ' ***********************************************************

        OdczytIZapisUwag(oDoc, oTargetDoc)




        '      # Zamykamy SOURCE
        oDoc.Close(True)

        ' Pobierz model z arkusza do obliczeń długości tabeli kontuy, chcemy bez zamykania upewnić się że jest właściwy.
        Dim oDocModel As Document = PobierzModelZArkusza(oNowySheet)

        ' Decided from the first view of the target's first sheet: assembly, sheet metal with
        ' bends, or part.
        Dim TypModelu    As TypSymbolu = OkreslTypModelu(oTargetDoc)

        ' Only reoriented sheets get their views shifted sideways, since the pasted layout came
        ' from a narrower portrait sheet.
        If CzyPrzekrecacSymbole Then WycentrujWidokiWX(oNowySheet, tg)
        ' Relies on the pasted views keeping their source names; with no source view name this
        ' returns Nothing.
        Dim oTargetView As DrawingView = ZnajdzWidokPoNazwie(oNowySheet, nazwaSourceView)

        ' oDocModel is the model referenced by the first pasted view, or Nothing when the sheet
        ' has no views.
        Dim oTabeleModelu    As New UtworzWidoki(_invApp, oNowySheet, oDocModel)

        Dim oWidokBazowySheet As Inventor.DrawingView = ZnajdzWidokBazowy(oNowySheet)
        ' An empty string stands in when no base view was found, so later use of the name does not
        ' hit Nothing.
        Dim bazowyWidokName As String = If(oWidokBazowySheet?.Name, "")

        ' ----------------------- Analiza tabeli i rzutów -----------------------

        Dim oAnalizaWidokow As New AnalizaTabeliIRzutow(_invApp, oTabeleModelu, Nothing)
        ' The analysis runs on the target sheet using the base view, the source view names and a
        ' height taken from the assembly symbol settings.
        oAnalizaWidokow.WykonajAnalize(oNowySheet, ustawieniaSymboli.SymbolInfoLG_ASSY.Wysokosc, oWidokBazowySheet, wszystkieWidokiNazwy, Nothing, False)
        ' The analysis's hole table only measured the sheet; the table COPY IDW positions is made below.
        If oAnalizaWidokow.TabelaOtworowZAnalizy IsNot Nothing Then oAnalizaWidokow.TabelaOtworowZAnalizy.Delete()

        ' The table widths measured by the analysis feed the sheet parameters, which supply the
        ' parts-list position and the contour-table insertion point used below.
        Dim oParametryArkusza As New ParametryArkusza(oNowySheet, tg, ustawieniaSymboli, TypModelu, oAnalizaWidokow.SzerokoscTabeli, oAnalizaWidokow.SzerokoscTabeliKonturu, oAnalizaWidokow.SzerokoscTabeliKonturu, 0, 0)

        ' The creation helper shares the analysis object, so it works from the same measurements.
        Dim UtworzTabeleDlaWidoku As New TworzenieTabel(_invApp, oAnalizaWidokow)

        ' This must run before the tables are created: the rows that UzupelnijTabeleOtworow adds
        ' are matched against points measured from each view's origin indicator.
        AktualizujOriginIndicatorNaWidokach(oNowySheet, oAnalizaWidokow)

        Dim targetTabelaKonturu As Inventor.HoleTable = Nothing
        Dim punktWstawieniaKonturuTarget As Point2d = Nothing
        ' Stwórz nowe tabele na podstawie oraz wstaw parts listy itd.

        Select Case TypModelu
            ' For assemblies only symbols and a parts list are made; hole and contour tables are
            ' not rebuilt even if the source had them.
            Case TypSymbolu.Assy
                ustawieniaSymboli.WstawSymbole(oTargetDoc, _invApp.TransientGeometry, TypModelu)
                UtworzTabeleDlaWidoku.TworzenieListyCzesci(oTargetDoc, True, oParametryArkusza.PozycjaPartsList)
            Case TypSymbolu.Sheet 'nowy case
                ustawieniaSymboli.WstawSymbole(oTargetDoc, _invApp.TransientGeometry, TypModelu)

                ' The helper creates the target hole table, and the missing source points are then
                ' added to it as rows.
                If tabelaOtworow IsNot Nothing Then
                    targetTabelaKonturu = UtworzTabeleDlaWidoku.UtworzTabeleOtworowZUwzglRodzajuPrzesuniecia(oNowySheet, oTargetView, punktOdniesieniaModlu, sheetBorder, oParametryArkusza, ustawieniaSymboli, CzyPrzekrecacSymbole)
                    UzupelnijTabeleOtworow(targetTabelaKonturu, slownikSourcePunktyOtworow, oTargetView, tg, oNowySheet)
                End If

                ' The contour table goes below the new hole table; for example, an insertion point
                ' at Y 20 with a hole table 6 high gives Y 14, and with no hole table the Y is
                ' used unchanged.
                If tabelaKonturu IsNot Nothing Then
                    Dim wysokoscTabeli As Double = 0
                    If targetTabelaKonturu IsNot Nothing Then
                        Dim rangeBox As Box2d = targetTabelaKonturu.RangeBox
                        wysokoscTabeli = rangeBox.MaxPoint.Y - rangeBox.MinPoint.Y
                    End If
                    Dim nowaPozycjaKontur As Point2d = _invApp.TransientGeometry.CreatePoint2d(
                                       oParametryArkusza.PunktWstawieniaTabeliKonturu.X,
                                       oParametryArkusza.PunktWstawieniaTabeliKonturu.Y - wysokoscTabeli)

                    UtworzTabeleDlaWidoku.DodajTabeleKonturuDlaKopiowanegoRysunku(oNowySheet, oTargetView, nowaPozycjaKontur)
                End If


            ' Parts follow the same table steps as sheet metal, differing only in the TypModelu
            ' passed to the symbol helpers.
            Case Else 'part
            ' Reszta bez zmian
                ustawieniaSymboli.WstawSymbole(oTargetDoc, _invApp.TransientGeometry, TypModelu)
                If tabelaOtworow IsNot Nothing Then
                    targetTabelaKonturu = UtworzTabeleDlaWidoku.UtworzTabeleOtworowZUwzglRodzajuPrzesuniecia(oNowySheet, oTargetView, punktOdniesieniaModlu, sheetBorder, oParametryArkusza, ustawieniaSymboli, CzyPrzekrecacSymbole)
                    UzupelnijTabeleOtworow(targetTabelaKonturu, slownikSourcePunktyOtworow, oTargetView, tg, oNowySheet)
                End If

                If tabelaKonturu IsNot Nothing Then

                    Dim wysokoscTabeli As Double = 0
                    If targetTabelaKonturu IsNot Nothing Then
                        Dim rangeBox As Box2d = targetTabelaKonturu.RangeBox
                        wysokoscTabeli = rangeBox.MaxPoint.Y - rangeBox.MinPoint.Y
                    End If
                    Dim nowaPozycjaKontur As Point2d = _invApp.TransientGeometry.CreatePoint2d(
                                       oParametryArkusza.PunktWstawieniaTabeliKonturu.X,
                                       oParametryArkusza.PunktWstawieniaTabeliKonturu.Y - wysokoscTabeli)

                    UtworzTabeleDlaWidoku.DodajTabeleKonturuDlaKopiowanegoRysunku(oNowySheet, oTargetView, nowaPozycjaKontur)
                End If
        End Select

        Try
            ' Failures in rescaling or moving symbols are ignored, so the save at the end still
            ' runs.
            ustawieniaSymboli.PrzeskalujWszystkieSymboleUniversal(oTargetDoc, TypModelu)
        Catch
        End Try
        Try
            ustawieniaSymboli.PrzesunSymbolUwagaUniversal(oTargetDoc, tg, "LD", TypModelu)
        Catch
        End Try


        ' The note symbol is repositioned only when the sheet was not reoriented.
        If Not CzyPrzekrecacSymbole Then
            If Not szablonUwaga Is Nothing Then ' Uwaga na częsci
                ' A note found within 0 to 10 on both axes is left where it is; any other position
                ' moves it 5 down, for example from (120, 30) to (120, 25), with the lookup's
                ' second item passed through unchanged.
                If Not ((szablonUwaga.Item1.X >= 0 AndAlso szablonUwaga.Item1.X <= 10) AndAlso (szablonUwaga.Item1.Y >= 0) AndAlso (szablonUwaga.Item1.Y <= 10)) Then
                    Try
                        Dim UwagaNaczesci As Point2d = tg.CreatePoint2d(szablonUwaga.Item1.X, szablonUwaga.Item1.Y - 5)
                        ustawieniaSymboli.PrzesunISkalujSymbol(oTargetDoc, "UWAGA: 1", UwagaNaczesci, szablonUwaga.Item2)
                    Catch
                    End Try
                End If
            End If
        End If

        ' 7.10
        AktualizujDaneModelu()
        ' Drawing styles are updated after all tables and symbols exist, just before the save.
        UaktualnijStyleRysunkow.Wykonaj(_invApp, oTargetDoc)

        ' Both settings lists are normalised so that commas and semicolons alike become
        ' semicolons, for example "A,B;C" becomes "A;B;C".
        RoboSaveProxy.ExecuteSave(_invApp, _
                      _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath, _
                      RoboFolders.DrawingsName, _
                      Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"), _
                      Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))
    End Sub

    ' ###############################################################################################
    ' # ZACZECIE A4,A3,A2
    ' ###############################################################################################

    Private Function ZaznaczWszystkieWidoki(oDoc As DrawingDocument) As List(Of String)
        ' Selects every view on the active sheet for the copy command and returns their names in
        ' sheet order.
        Dim wszystkieWidokiNazwy As New List(Of String)()
        ' The selection is cleared first so that only views end up in it.
        oDoc.SelectSet.Clear()

        For Each view As DrawingView In oDoc.ActiveSheet.DrawingViews
            oDoc.SelectSet.Select(view)
            wszystkieWidokiNazwy.Add(view.Name)
        Next

        Return wszystkieWidokiNazwy
    End Function


    ''' <summary>
    ''' Opens a new drawing from the settings' template file inside the application's templates
    ''' folder and makes it the active document.
    ''' </summary>
    Private Function OtworzNowySzablonZeSciezkiZUstawien(
            ustawienia As SymbolSettings) As DrawingDocument

        Dim templatesPath As String = _invApp.FileOptions.TemplatesPath
        Dim pelnaSciezka As String = System.IO.Path.Combine(templatesPath, ustawienia.Szablon)

        ' The final True creates the document visible, which the paste and view fitting in
        ' KopiujRysunek work on.
        Dim newTarget As DrawingDocument = _invApp.Documents.Add(
                                               DocumentTypeEnum.kDrawingDocumentObject,
                                               pelnaSciezka,
                                               True)

        newTarget.Activate()

        Return newTarget
    End Function

    ' Ten bład powstał gdy uderzam w arkusze wisiej. Trzeba koniecznie pozmieniać rozdzielczosc, poniewaz nie ma innej mozliwości stworzenia tych arkuszy
    Private Function KorektaOrientacji(ByRef size As DrawingSheetSizeEnum,
                                  ByRef orient As PageOrientationTypeEnum) As Boolean

        ' Any portrait sheet grows one size and turns landscape; A0 has no larger size, so it only
        ' changes orientation, and the True result tells the caller the layout was changed.
        If orient = PageOrientationTypeEnum.kPortraitPageOrientation Then
            ' cofnij rozmiar o 1 
            Select Case size
                Case DrawingSheetSizeEnum.kA4DrawingSheetSize : size = DrawingSheetSizeEnum.kA3DrawingSheetSize
                Case DrawingSheetSizeEnum.kA3DrawingSheetSize : size = DrawingSheetSizeEnum.kA2DrawingSheetSize
                Case DrawingSheetSizeEnum.kA2DrawingSheetSize : size = DrawingSheetSizeEnum.kA1DrawingSheetSize
                Case DrawingSheetSizeEnum.kA1DrawingSheetSize : size = DrawingSheetSizeEnum.kA0DrawingSheetSize
                    ' A0 zostawiamy bez zmiany
            End Select
            orient = PageOrientationTypeEnum.kLandscapePageOrientation
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Shifts all views sideways by the same amount, so their relative layout is kept while the
    ''' first view's centre moves to the sheet's middle. For example, a sheet 42 wide with the first
    ''' view at X 15 gives a delta of 6 for every view. Y values are not changed, and a sheet with
    ''' no views is left alone.
    ''' </summary>
    Private Sub WycentrujWidokiWX(sheet As Sheet, tg As TransientGeometry)
        If sheet.DrawingViews.Count = 0 Then Exit Sub

        Dim targetCenterX As Double = sheet.Width / 2
        Dim widokPrzesunietyWjedno = sheet.DrawingViews(1)
        Dim xDelta As Double = targetCenterX - widokPrzesunietyWjedno.Center.X

        For Each v As DrawingView In sheet.DrawingViews
            Dim c = v.Center
            v.Center = tg.CreatePoint2d(c.X + xDelta, c.Y)
        Next
    End Sub

    ' rysunek_kopiuj
    ' funkcje

    ' ========== 1.1 metoda UstawArkusz ==========
    Private Sub UstawArkusz(oSheet As Sheet, size As DrawingSheetSizeEnum,
                            orient As PageOrientationTypeEnum)
        ' Size is set before orientation, the same order in which KorektaOrientacji produced them.
        oSheet.Size = size
        oSheet.Orientation = orient
    End Sub

    ' ========== 1.2 mała procedura NazwijArkuszPoRozmiarze ==========
    Private Sub NazwijArkuszPoRozmiarze(oSheet As Sheet)
        ' Names the sheet from its size and orientation; sizes other than A0 to A4 leave the
        ' existing name untouched.
        Dim rozmiar As DrawingSheetSizeEnum = oSheet.Size
        Dim orient As PageOrientationTypeEnum = oSheet.Orientation
        Dim nazwa As String = ""
        If rozmiar = DrawingSheetSizeEnum.kA4DrawingSheetSize Then
            nazwa = If(orient = PageOrientationTypeEnum.kPortraitPageOrientation, "A4 PIONOWO", "A4 POZIOMO")
        ElseIf rozmiar = DrawingSheetSizeEnum.kA3DrawingSheetSize Then
            nazwa = If(orient = PageOrientationTypeEnum.kPortraitPageOrientation, "A3 PIONOWO", "A3 POZIOMO")
        ElseIf rozmiar = DrawingSheetSizeEnum.kA2DrawingSheetSize Then
            nazwa = If(orient = PageOrientationTypeEnum.kPortraitPageOrientation, "A2 PIONOWO", "A2 POZIOMO")
        ElseIf rozmiar = DrawingSheetSizeEnum.kA1DrawingSheetSize Then
            nazwa = If(orient = PageOrientationTypeEnum.kPortraitPageOrientation, "A1 PIONOWO", "A1 POZIOMO")
        ElseIf rozmiar = DrawingSheetSizeEnum.kA0DrawingSheetSize Then
            nazwa = If(orient = PageOrientationTypeEnum.kPortraitPageOrientation, "A0 PIONOWO", "A0 POZIOMO")
        End If
        If nazwa <> "" Then oSheet.Name = nazwa
    End Sub

    ''' <summary>
    ''' Runs a command looked up by name with Execute2(True), so it finishes before the styles
    ''' update and the save that follow.
    ''' </summary>
    Private Sub AktualizujDaneModelu()

        Dim ctrlDef As ControlDefinition = _invApp.CommandManager.ControlDefinitions("UpdateCopiedModeliPropertiesCmd")
        ctrlDef.Execute2(True)
    End Sub

    ''' <summary>
    ''' Returns the model referenced by the first view on the sheet, or Nothing when the sheet has
    ''' no views.
    ''' </summary>
    Function PobierzModelZArkusza(
                             arkusz As Sheet) As Document

        If (arkusz.DrawingViews.Count > 0) Then

            Return arkusz.DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument

        Else
            Return Nothing
        End If


    End Function
    'TO JEST SKOPIOWANE Z SCREENERA############################
    Private Function OkreslTypModelu(doc As DrawingDocument) As TypSymbolu
        ' Defensive checks
        If doc.Sheets.Count = 0 OrElse doc.Sheets(1).DrawingViews.Count = 0 Then
            ' brak widoku → traktuj jak części
            Return TypSymbolu.part
        End If

        '#####################################################################################
        ' 4. Pobierz referencyjny dokument Inventor
        '#####################################################################################
        Dim inventorRefDoc As Document = Nothing
        ' Any error reading the referenced document is treated like a missing model, so the result
        ' falls back to part.
        Try
            inventorRefDoc = TryCast(doc.Sheets(1).DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument, Document)
        Catch
            inventorRefDoc = Nothing
        End Try
        If inventorRefDoc Is Nothing Then
            ' brak modelu → części
            Return TypSymbolu.part
        End If

        ' ' ==== 4.4 Ustalenie typu symbolu (assy / part) ====
        Select Case inventorRefDoc.DocumentType
            Case DocumentTypeEnum.kAssemblyDocumentObject
                Return TypSymbolu.Assy
            Case DocumentTypeEnum.kPartDocumentObject
                Dim partDoc As PartDocument = TryCast(inventorRefDoc, PartDocument)
                ' A sheet-metal part counts as Sheet only when the helper finds real bends;
                ' otherwise it is handled as a plain part.
                If RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(partDoc) Then
                    Return TypSymbolu.Sheet
                Else
                    Return TypSymbolu.part ' Nie Blachówka
                End If
        End Select
        Return TypSymbolu.part ' Nie znam

    End Function

    ''' <summary>
    ''' Adds a row to the target hole table for each source point the table does not already list,
    ''' copying the source description into it. The source dictionary is changed in place: matched
    ''' points are removed first.
    ''' </summary>
    Private Sub UzupelnijTabeleOtworow(targetTabela As HoleTable, slownikZrodlowy As Dictionary(Of Point2d, String), targetView As DrawingView, tg As TransientGeometry, sheet As Sheet)
        If targetTabela Is Nothing OrElse slownikZrodlowy Is Nothing Then Exit Sub

        ' 1) Porównaj słowniki i usuń wyróżnicowe otwory
        PorownajZrodloweZTabela(slownikZrodlowy, targetTabela, tg)
        ' When every source point already has a row, nothing is added and the origin is not
        ' computed.
        If slownikZrodlowy.Count = 0 Then Exit Sub

        ' 2) Oblicz punkt 0,0 modelowy na arkuszu
        Dim originPt = targetView.OriginIndicator.Intent.PointOnSheet
        ' The view's model origin on the sheet is the indicator's intent point plus its relative
        ' offset scaled to the sheet. For example, intent (20, 10), relative (-4, -2) and scale
        ' 0.5 give (18, 9).
        Dim originX As Double = originPt.X + targetView.OriginIndicator.RelativeX * targetView.Scale
        Dim originY As Double = originPt.Y + targetView.OriginIndicator.RelativeY * targetView.Scale

        ' nowy punkt na rysunku
        Dim punktOdniesieniaArkusza As Point2d = tg.CreatePoint2d(originX, originY)

        ' 3) Dodaj brakujące wiersze → dla każdego punktu: Add(CenterMark) + opis
        For Each pair In slownikZrodlowy
            Dim pt = pair.Key
            Dim opis = pair.Value
            ' Szukamy Centermark na arkuszu, przeliczając współrzędne 0,0 modelu
            Dim cm As Centermark = ZnajdzCenterMarkDlaPunktu(sheet, punktOdniesieniaArkusza, pt, targetView.Scale)
            ' Points with no matching centre mark are skipped without a row or a message.
            If cm IsNot Nothing Then
                Try

                    Dim newRow As HoleTableRow = targetTabela.HoleTableRows.Add(cm)
                    ' The description column is found by property type, so its position in the new
                    ' table does not matter; if it is missing the row keeps its default text.
                    Dim opisColIdx As Integer = LorbetorHoleTableHelper.PobierzIndeksKolumny(targetTabela, HolePropertyEnum.kDescriptionHoleProperty)
                    If opisColIdx > 0 Then
                        Try
                            ' CBORE, CSNK and DEEP in the source text become AIGDT glyph overrides
                            ' before the text is written.
                            newRow(opisColIdx).FormattedText = ZamienSymboleOpisoweNaAIGDT(opis)
                        Catch
                        End Try
                    End If
                Catch
                End Try
            End If
        Next
    End Sub

    ' ***********************************************************
    ' * NOWA WERSJA BEZ PRZESKALOWYWANIA
    ' ***********************************************************

    Public Function PobierzPunktyZTabeli(tabela As HoleTable, tg As TransientGeometry) As Dictionary(Of Point2d, String)
        ' Reads the table's points by exporting it to CSV, keyed by X and Y in centimetres with
        ' the description as value; duplicate keys keep the first description. Columns are moved
        ' to a fixed order for the export and restored afterwards.
        Dim slownik As New Dictionary(Of Point2d, String)()
        ' Zmiana łączenia cyfr na pl-PL CSV obsługuje separator dziesiętny przecinek, a java ".". Więc należy zmienić to dla tabeli otworów, jeżeli na javie rozwiąże się problem to należy tą modyfikację zabrać
        Dim polishCulture As New CultureInfo("pl-PL")

        ' -- 1) Zbierz kolumny do posortowania
        Dim colsToSort As New List(Of Inventor.HoleTableColumn)
        ' The original column order is saved here so it can be restored once the export has been
        ' read.
        For Each c In tabela.HoleTableColumns
            colsToSort.Add(c)
        Next

        Dim colTag As Inventor.HoleTableColumn = Nothing
        Dim colX As Inventor.HoleTableColumn = Nothing
        Dim colY As Inventor.HoleTableColumn = Nothing
        Dim colOpis As Inventor.HoleTableColumn = Nothing

        For Each col In tabela.HoleTableColumns
            Dim pt = col.PropertyType

            Select Case pt
                Case HolePropertyEnum.kHoleTagHoleProperty
                    colTag = col
                Case HolePropertyEnum.kXDimHoleProperty
                    colX = col
                Case HolePropertyEnum.kYDimHoleProperty
                    colY = col
                Case HolePropertyEnum.kDescriptionHoleProperty
                    colOpis = col
            End Select
        Next


        ' -- 3) Usuń sortowanie kolumn i dodaj w odpowiedniej kolejności
        If colOpis IsNot Nothing Then colOpis.Reposition(1, True)
        If colY IsNot Nothing Then colY.Reposition(1, True)
        If colX IsNot Nothing Then colX.Reposition(1, True)
        If colTag IsNot Nothing Then colTag.Reposition(1, True)

        ' A fixed temp file name is used, so each export overwrites the last one.
        Dim tempCsvPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tmp_holes.csv")
        Dim expOpt As Inventor.NameValueMap = tabela.Application. _
                  TransientObjects.CreateNameValueMap()
        expOpt.Add("IncludeTitle", True)

        ' 3. Eksportuj tabelę do CSV:
        tabela.Export(tempCsvPath, Inventor.FileFormatEnum.kCSVFileFormat, expOpt)

        ' . Wczytaj plik CSV i przetwórz wiersze
        Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(tempCsvPath, System.Text.Encoding.Default)
            parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            ' Fields are comma-separated and may be quoted, which keeps decimal commas inside
            ' quoted values from splitting a field.
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True

            ' Indeksy kolumn
            Dim xIdx As Integer = 1
            Dim yIdx As Integer = 2
            Dim descIdx As Integer = 3
            Dim isHeader As Boolean = True

            While Not parser.EndOfData
                Dim fields As String() = parser.ReadFields()
                ' Rows with fewer than three fields are skipped; the first row with at least three
                ' is treated as the column header and skipped as well.
                If fields.Length < 3 Then Continue While
                If isHeader Then
                    isHeader = False
                Else
                    Try
                        ' Konwersja mm na cm (dzielimy przez 10)
                        ' parsowanie z separatorem dziesiętnym "pl-PL"
                        Dim xCm As Double = Double.Parse(fields(xIdx), polishCulture) / 10.0
                        Dim yCm As Double = Double.Parse(fields(yIdx), polishCulture) / 10.0
                        ' The description is taken only when column 3 exists in the row; otherwise
                        ' it is empty.
                        Dim desc As String = If(descIdx >= 0 AndAlso descIdx < fields.Length, fields(descIdx).Trim(), "")

                        ' Usuwamy fragment "\A<liczba>"
                        desc = System.Text.RegularExpressions.Regex.Replace(desc, "\\A\d+;?", "")
                        Dim pt2d = tg.CreatePoint2d(xCm, yCm)

                        ' 0,0 tabeli otworów jest fałszywe, nie jest ona tym samym punktem co 0,0 modelu
                        ' Przesunięcie punktów otworów względem 0,0 arkusza nie ma tutaj znaczenia, potem jest użwany tylko
                        ' punkt odniesienia arkusza "punktOdniesieniaArkusza" nie "origin otworów" 

                        If Not slownik.ContainsKey(pt2d) Then slownik.Add(pt2d, desc)
                    Catch ex As Exception
                    End Try
                End If
            End While
        End Using
        ' Usunięcie tymczasowego pliku CSV
        Try
            ' A failed delete is ignored, and the next export overwrites the file anyway.
            System.IO.File.Delete(tempCsvPath)
        Catch
        End Try


        ' Each saved column is moved to position 1 from last to first, so the first column ends at
        ' the front and the original order comes back.
        Dim i As Integer = colsToSort.Count
        Do While i >= 1
            colsToSort(i - 1).Reposition(1, True)
            i -= 1
        Loop

        Return slownik
    End Function

    ''' <summary>
    ''' Reads X, Y and description straight from the table cells into a dictionary keyed in
    ''' centimetres. If any of the three columns is missing it shows a message and returns an empty
    ''' dictionary, in which case no source points are removed later.
    ''' </summary>
    Public Function PobierzPunktyZTabeliBezCSV(tabela As HoleTable, tg As TransientGeometry) As Dictionary(Of Point2d, String)
        Dim slownik As New Dictionary(Of Point2d, String)()

        '  Indeksy kolumn
        Dim colIndexX As Integer = -1
        Dim colIndexY As Integer = -1
        Dim colIndexOpis As Integer = -1

        For colNumber As Integer = 1 To tabela.HoleTableColumns.Count
            Dim col As Inventor.HoleTableColumn = tabela.HoleTableColumns(colNumber)
            Select Case col.PropertyType
                Case HolePropertyEnum.kXDimHoleProperty
                    colIndexX = colNumber
                Case HolePropertyEnum.kYDimHoleProperty
                    colIndexY = colNumber
                Case HolePropertyEnum.kDescriptionHoleProperty
                    colIndexOpis = colNumber
            End Select
        Next

        If colIndexX = -1 Or colIndexY = -1 Or colIndexOpis = -1 Then
            MsgBox("Brakuje jednej z wymaganych kolumn (X, Y, Opis)")
            Return slownik
        End If

        '  wiersze: odczyt X, Y i Opis
        For Each Row As Inventor.HoleTableRow In tabela.HoleTableRows
            Try
                ' Cell text is parsed with the current culture and divided by 10, the same
                ' millimetre-to-centimetre step as the CSV reader; rows that fail to parse are
                ' skipped.
                Dim xCm As Double = Double.Parse(Row(colIndexX).Text) / 10.0
                Dim yCm As Double = Double.Parse(Row(colIndexY).Text) / 10.0
                Dim Opis As String = Row(colIndexOpis).Text.Trim()
                Dim punkt = tg.CreatePoint2d(xCm, yCm)
                ' np. zmiana jednostek z mm do cm

                If Not slownik.ContainsKey(punkt) Then
                    slownik.Add(punkt, Opis)
                End If

            Catch ex As Exception
            End Try
        Next
        Return slownik
    End Function

    ''' <summary>
    ''' Removes from sourceDict every source point that a target point matches within 0.01 on both
    ''' axes, so only the points still missing from the target table remain.
    ''' </summary>
    Private Sub PorownajZrodloweZTabela(
                              sourceDict As Dictionary(Of Point2d, String),
                              targetTabela As HoleTable,
                              tg As TransientGeometry)

        ' The target table is read from its cells, whereas the source was read through CSV.
        Dim targetDict = PobierzPunktyZTabeliBezCSV(targetTabela, tg)

        ' The log is written before any removal, so it shows both full dictionaries.
        ZapiszSlownikiDoPliku(sourceDict, targetDict)

        ' zawiera punkty, które są wspólne (zostaną usunięte ze źródłowego słownika source)
        Dim punktyDoUsuniecia As New List(Of Point2d)

        ' Porównujemy punkt TARGET z punktem SOURCE z tolerancją 0,01 cm.
        For Each pTarget As Point2d In targetDict.Keys
            Dim pasujacyPunktZrodlowy As Point2d = Nothing
            ' Szukamy w słowniku sourceDict punktu, który spełnia warunki:
            For Each pSource As Point2d In sourceDict.Keys
                ' The tolerance is 0.01 cm, that is 0.1 mm; for example, source (4.005, 2) matches
                ' target (4, 2), but (4.02, 2) does not.
                If Math.Abs(pSource.X - pTarget.X) < 0.01 AndAlso
                   Math.Abs(pSource.Y - pTarget.Y) < 0.01 Then

                    pasujacyPunktZrodlowy = pSource
                    ' Only the first matching source point is taken for each target point.
                    Exit For
                End If
            Next
            If pasujacyPunktZrodlowy IsNot Nothing Then
                '  dodnaj go do listy punkty do usunięcia.
                punktyDoUsuniecia.Add(pasujacyPunktZrodlowy)

            End If
        Next

        ' Usuwamy wszystkie punkty, które wystąpiły w punktyDoUsuniecia ze słownika sourceDict,
        ' dzięki temu sourceDict zostaje tylko z tymi punktami, którymi trzeba uzupełnić tabelę.
        For Each punkt As Point2d In punktyDoUsuniecia
            ' Removing a point already removed for an earlier target point just returns False, so
            ' duplicate list entries do no harm.
            sourceDict.Remove(punkt)
        Next
    End Sub

    ' zapisywanie punktów do pliku logu
    Private Sub ZapiszSlownikiDoPliku(sourceDict As Dictionary(Of Point2d, String),targetDict As Dictionary(Of Point2d, String))
        ' With logging switched off, nothing is written, not even the cleared file.
        If Not RoboLog.ENABLE_ROBOCOPYIDW_LOG Then Exit Sub ' Nie rób analizy jeżeli log jest wyłączony

        Try

            'Czyszczenie pliku
            RoboLog.ClearLogFile(LOG_FILE_HOLE_DICT, LOG_FOLDER_ROBOCOPYIDW, True)
            ' The file is cleared, then the source points are written, then a blank line and the
            ' target points, each sorted by X and then Y with four decimals.
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCOPYIDW_LOG, LOG_FILE_HOLE_DICT, "SOURCE DICTIONARY:", LOG_FOLDER_ROBOCOPYIDW)

            If Not sourceDict Is Nothing Then
                '  W KAŻDEJ PĘTLI LINQ x.Key.X to JEST PROPERTIS KeyValuePair (ma tylko dwa (Key i Value), nie musi być również nazwany tak samo
                For Each kvp In sourceDict.OrderBy(Function(x) x.Key.X).ThenBy(Function(x) x.Key.Y)
                    RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCOPYIDW_LOG, LOG_FILE_HOLE_DICT, $"({kvp.Key.X:F4}, {kvp.Key.Y:F4}) => {kvp.Value}", LOG_FOLDER_ROBOCOPYIDW)
                Next
            End If
            ' linia przerwy przed TARGET w pliku tekstowym
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCOPYIDW_LOG, LOG_FILE_HOLE_DICT, "", LOG_FOLDER_ROBOCOPYIDW)
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCOPYIDW_LOG, LOG_FILE_HOLE_DICT, "TARGET DICTIONARY:", LOG_FOLDER_ROBOCOPYIDW)

            If Not targetDict Is Nothing Then
                'Sortowanie słownika względem współrzędnych otworów
                For Each kvp In targetDict.OrderBy(Function(x) x.Key.X).ThenBy(Function(x) x.Key.Y)
                    RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBOCOPYIDW_LOG, LOG_FILE_HOLE_DICT, $"({kvp.Key.X:F4}, {kvp.Key.Y:F4}) => {kvp.Value}", LOG_FOLDER_ROBOCOPYIDW)
                Next
            End If


        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Finds the first centre mark attached to an entity whose offset from the origin, divided by
    ''' the view scale, lies within 0.01 of the wanted model point. For example, with origin (10, 5)
    ''' and scale 0.5, a mark at (12, 6) gives (4, 2) and matches the source point (4, 2). It
    ''' returns Nothing when no mark matches.
    ''' </summary>
    Private Function ZnajdzCenterMarkDlaPunktu(sheet As Sheet, originPt As Point2d, szukany As Point2d, scale As Double) As Centermark
        For Each cm As Centermark In sheet.Centermarks
            Try
                ' Centre marks without an attached entity cannot be given a table row, so they are
                ' not considered.
                If cm IsNot Nothing AndAlso cm.AttachedEntity IsNot Nothing Then
                    Dim relX As Double = (cm.Position.X - originPt.X) / scale
                    Dim relY As Double = (cm.Position.Y - originPt.Y) / scale
                    If Math.Abs(relX - szukany.X) < 0.01 AndAlso Math.Abs(relY - szukany.Y) < 0.01 Then
                        Return cm
                    End If
                End If
            Catch ex As Exception
                ' A mark whose properties throw is skipped, and the search goes on with the next
                ' one.
                Debug.WriteLine($"Pominięto uszkodzony Centermark: {ex.Message}")
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces CBORE, CSNK and DEEP in any letter case with AIGDT-font overrides of v, w and x.
    ''' For example, "Ø6 cbore Ø10" keeps Ø6 and Ø10 and wraps a v in the override; other text is
    ''' not changed.
    ''' </summary>
    Private Function ZamienSymboleOpisoweNaAIGDT(opis As String) As String
        ' Dla symboli CBore, CounterSink i Deep/Depth zamieniam oryginalne litery
        ' na znaki czcionki AIGDT przy użyciu StyleOverride.
        '
        ' Uwaga:
        ' - "v" – symbol CBore, 
        ' - "w" – symbol CounterSink, 
        ' - "x" – symbol Deep/Depth.

        Dim wynik As String = opis

        ' 1. CBORE → zamieniamy na <StyleOverride Font='AIGDT'>v</StyleOverride>
        wynik = Regex.Replace(wynik, "(?i)CBORE", "<StyleOverride Font='AIGDT'>v</StyleOverride>")

        ' 2. CSNK → zamieniamy na <StyleOverride Font='AIGDT'>w</StyleOverride>
        wynik = Regex.Replace(wynik, "(?i)CSNK", "<StyleOverride Font='AIGDT'>w</StyleOverride>")

        ' 3. DEEP → zamieniamy na <StyleOverride Font='AIGDT'>x</StyleOverride>
        wynik = Regex.Replace(wynik, "(?i)DEEP", "<StyleOverride Font='AIGDT'>x</StyleOverride>")

        Return wynik
    End Function


    ''' <summary>
    ''' Picks the base view among views that have no parent: the one named "WIDOK1" in any letter
    ''' case first, otherwise the one with the most child views. Ties go to the first in sheet order
    ''' because of the strict greater-than test, and Nothing is returned when every view has a
    ''' parent.
    ''' </summary>
    Private Function ZnajdzWidokBazowy(sheet As Inventor.Sheet) As Inventor.DrawingView
        ' 1. Zbierz wszystkie widoki bez ParentView
        Dim baseViews As New List(Of Inventor.DrawingView)()
        For Each v As Inventor.DrawingView In sheet.DrawingViews
            If v.ParentView Is Nothing Then
                baseViews.Add(v)
            End If
        Next

        ' widok bazowy o nazwie "WIDOK1"
        For Each viewRef As Inventor.DrawingView In baseViews
            If viewRef.Name.Equals("WIDOK1", StringComparison.OrdinalIgnoreCase) Then
                Return viewRef
            End If
        Next

        ' Drugi przebieg pętlą - jeżeli nie znaleziony widok bazowy "WIDOK1"
        Dim maxChildren As Integer = -1
        Dim candidate As Inventor.DrawingView = Nothing
        For Each viewRef As Inventor.DrawingView In baseViews
            Dim childCount As Integer = 0
            For Each other In sheet.DrawingViews
                If other.ParentView Is viewRef Then childCount += 1
            Next
            If childCount > maxChildren Then
                maxChildren = childCount
                candidate = viewRef
            End If
        Next
        Return candidate
    End Function

    ''' <summary>
    ''' Finds a view by name, ignoring letter case; a name that is Nothing or empty gives Nothing
    ''' without searching.
    ''' </summary>
    Private Function ZnajdzWidokPoNazwie(oNowySheet As Sheet, nazwaWidoku As String) As DrawingView
        ' Jeśli nazwa jest pusta lub Nothing, zwracamy Nothing
        If String.IsNullOrEmpty(nazwaWidoku) Then Return Nothing

        For Each view As DrawingView In oNowySheet.DrawingViews
            If view.Name.Equals(nazwaWidoku, StringComparison.OrdinalIgnoreCase) Then
                Return view
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Holds a sheet's view names, its first view as the main view and an empty list of section
    ''' sketches.
    ''' </summary>
    Public Class DummyMenadzerWidokow
        Public Property ListaWidokow As List(Of String)
        Public Property WidokGlowny As Inventor.DrawingView
        Public Property SectionSketches As List(Of Inventor.DrawingSketch)

        Public Sub New(sheet As Inventor.Sheet)
            ' Utwórz sztuczną strukturę na podstawie sheet
            ListaWidokow = sheet.DrawingViews.Cast(Of Inventor.DrawingView)().Select(Function(v) v.Name).ToList()
            ' With no views on the sheet the main view is Nothing.
            WidokGlowny = If(sheet.DrawingViews.Count > 0, sheet.DrawingViews(1), Nothing)
            SectionSketches = New List(Of Inventor.DrawingSketch)() ' Można dodać gdyby zaszła potrzeba
        End Sub

    End Class

    ' Zwraca tabelę otworów oraz tabelę konturu (tytuł "KONTUR") z arkusza
    Private Function ZnajdzTabeleOtworowIKonturu(sheet As Sheet) As (HoleTable, HoleTable)
        ' Sorts the sheet's hole tables by title: a title of "KONTUR", ignoring case and
        ' surrounding spaces, marks the contour table, and any other table is taken as the hole
        ' table. When several tables match, the last one wins.
        Dim tabelaOtworow As HoleTable = Nothing
        Dim tabelaKonturu As HoleTable = Nothing

        For Each oTabela As HoleTable In sheet.HoleTables
            If oTabela.Title?.Trim().ToUpper() = "KONTUR" Then
                tabelaKonturu = oTabela
            Else
                tabelaOtworow = oTabela ' Powinna być tylko jedna tabela otworów.
            End If
        Next

        Return (tabelaOtworow, tabelaKonturu)
    End Function

    ''' <summary>
    ''' Repositions the origin indicator on each view that has one. If neither the hole table nor
    ''' the contour table is needed, the indicators are deleted. A view that is only a round outline
    ''' gets its origin at the circle's centre; any other view gets its origin at its lower-left
    ''' corner.
    ''' </summary>
    Private Sub AktualizujOriginIndicatorNaWidokach(
                            sheet As Sheet,
                            analiza As AnalizaTabeliIRzutow)

        For Each view As Inventor.DrawingView In sheet.DrawingViews
            If Not view.HasOriginIndicator Then Continue For

            'Szybka sciezka — usuwamy wskaźniki, gdy żadna tabela nie jest potrzebna
            If Not analiza.TabelaPotrzebna AndAlso Not analiza.TabelaKonturuPotrzebna Then
                ' Deletion goes through a late-bound call, and a failed delete is ignored.
                Try : CObj(view.OriginIndicator).Delete() : Catch : End Try
                Continue For
            End If

            'Sprawdzamy, czy na widoku występuje widoczna walcowa krawędź
            Dim result = IsWidokWalek(view)
            If result.Item1 Then
                ' Przesuwamy origin indicator do środka okręgu
                view.OriginIndicator.Intent = result.Item2
                view.OriginIndicator.RelativeX = 0.0
                view.OriginIndicator.RelativeY = 0.0
            Else
                ' Nie ma walca, liczymy pozycję lewego dolnego rogu
                Dim newPointOnSheet As Point2d = _invApp.TransientGeometry.CreatePoint2d(view.Left, view.Top - view.Height)
                Dim oldPointOnSheet As Point2d = view.OriginIndicator.Intent.PointOnSheet
                Dim vec As Vector2d = oldPointOnSheet.VectorTo(newPointOnSheet)
                ' Przelicz na układ względny względem widoku
                view.OriginIndicator.RelativeX = vec.X / view.Scale
                view.OriginIndicator.RelativeY = vec.Y / view.Scale
            End If
        Next


    End Sub


    ''' <summary>
    ''' Sprawdza, czy dany widok (DrawingView) zawiera wyłącznie widoczny otwór walcowy i móże za jego środek przyjąc 0,0
    ''' Zwraca #1 True jeżeli widok się kwalifikuje oraz #2 wsółrzędne środka tego otworu
    ''' </summary>
    Public Function IsWidokWalek(view As Inventor.DrawingView) As Tuple(Of Boolean, Inventor.GeometryIntent)
        ' Decides whether a view shows only a round outline. It keeps the largest circle or arc of
        ' radius at most 15 that lies on an outer edge loop, and collects points from all other
        ' curves. The view qualifies only if each collected point lies within that radius plus 0.1
        ' of its centre; the result is True with a centre-point intent, or False with Nothing.
        Dim sheet As Inventor.Sheet = view.Parent
        Dim tg As Inventor.TransientGeometry = _invApp.TransientGeometry

        ' Najpierw liczymy bounding box wszystkich krawędzi widoku
        Dim epsilon As Double = 0.1 ' tolerancja
        Dim center As Inventor.Point2d = Nothing
        Dim maxDist As Double = 0.0
        Dim found As Boolean = False
        Dim allPoints As New List(Of Inventor.Point2d)()
        Dim centerIntent As Inventor.GeometryIntent = Nothing

        For Each dc As Inventor.DrawingCurve In view.DrawingCurves()

            ' Czy krawędź jest pełnym okręgiem/łukiem
            Dim edgeArc As Inventor.Edge = TryCast(dc.ModelGeometry, Inventor.Edge)
            ' Curves with no model edge behind them are ignored entirely: they add no points and
            ' cannot be the circle.
            If edgeArc Is Nothing Then Continue For  ' nie mamy krzywej jako Edge

            ' Pobranie evaluatora 2D (aby uzyskać punkty)
            Dim evalDC As Inventor.Curve2dEvaluator = dc.Evaluator2D

            ' 1) Zbierz punkty z krzywych innych niż pełny okrąg
            If dc.CurveType <> Inventor.CurveTypeEnum.kCircleCurve Then
                ' Bierzemy początek, koniec i punkt środkowy krzywej
                Dim pStart(), pEnd() As Double
                ReDim pStart(1) : ReDim pEnd(1)
                evalDC.GetEndPoints(pStart, pEnd)
                allPoints.Add(tg.CreatePoint2d(pStart(0), pStart(1)))
                allPoints.Add(tg.CreatePoint2d(pEnd(0), pEnd(1)))
                Dim minParam As Double, maxParam As Double
                evalDC.GetParamExtents(minParam, maxParam)
                Dim midParam(0) As Double : midParam(0) = (minParam + maxParam) / 2
                Dim pMid(1) As Double
                evalDC.GetPointAtParam(midParam, pMid)
                allPoints.Add(tg.CreatePoint2d(pMid(0), pMid(1)))
            End If

            ' Bierzemy krzywe projektowane jako koło lub łuk
            If dc.ProjectedCurveType = Inventor.Curve2dTypeEnum.kCircleCurve2d _
            OrElse dc.ProjectedCurveType = Inventor.Curve2dTypeEnum.kCircularArcCurve2d Then

                ' Pobieramy krawędź 3D (Edge)
                Dim edge As Inventor.Edge = CType(dc.ModelGeometry, Inventor.Edge)

                ' Interesują nas tylko użycia krawędzi, które należą do outer loopu (true okrąg)
                For Each eu As Inventor.EdgeUse In edge.EdgeUses
                    ' Only edge uses on an outer loop are considered; after the first one the loop
                    ' exits, so each curve is counted at most once.
                    If eu.EdgeLoop.IsOuterEdgeLoop Then

                        ' Jeżeli to jest okrąg/łuk
                        Dim circleCenter As Inventor.Point2d = dc.CenterPoint
                        Dim radius As Double = 0

                        If Not circleCenter Is Nothing Then
                            If dc.CurveType = Inventor.CurveTypeEnum.kCircleCurve Then
                                ' Dla okręgu
                                Dim box1 = dc.Evaluator2D.RangeBox
                                Dim diameterX As Double = box1.MaxPoint.X - box1.MinPoint.X
                                Dim diameterY As Double = box1.MaxPoint.Y - box1.MinPoint.Y
                                ' The radius is half the larger side of the circle's range box;
                                ' for example, a box 4 by 4 gives 2.
                                radius = Math.Max(diameterX, diameterY) / 2

                                ' Powiększenie
                                If radius > 15 Then Continue For
                                allPoints.Add(circleCenter)
                                allPoints.Add(tg.CreatePoint2d(circleCenter.X + radius, circleCenter.Y))

                            ElseIf dc.CurveType = Inventor.CurveTypeEnum.kCircularArcCurve Then
                                ' Dla łuku
                                Dim arcMid As Inventor.Point2d = dc.MidPoint
                                ' For an arc, the radius is the distance from its centre to its
                                ' midpoint.
                                radius = circleCenter.DistanceTo(arcMid)

                                If radius > 15 Then Continue For
                            End If
                        End If

                        ' Jeśli otwór jest większy niż maxDist, zapamiętujemy go
                        If radius > maxDist Then
                            center = circleCenter
                            maxDist = radius
                            found = True
                            centerIntent = sheet.CreateGeometryIntent(dc, Inventor.PointIntentEnum.kCenterPointIntent)
                        End If

                        Exit For
                    End If
                Next
            End If
        Next


        ' Jeżeli nie mamy żadnego otworu to nie będziemy przesuwać Origin indicator
        If Not found Then Return Tuple.Create(False, DirectCast(Nothing, Inventor.GeometryIntent))

        ' Sprawdzanie wszystkich punktów w odległości <= maxDist + epsilon
        For Each p As Inventor.Point2d In allPoints
            ' For example, with the centre at (5, 5) and radius 2, a point at (7.05, 5) lies 2.05
            ' away and passes the 2.1 limit, while (7.2, 5) fails it and disqualifies the view.
            If center.DistanceTo(p) > (maxDist + epsilon) Then
                ' jeżeli dowolny punkt wychodzi poza okrąg - widok się nie kwalifikuje
                Return Tuple.Create(False, DirectCast(Nothing, Inventor.GeometryIntent))
            End If
        Next
        Return Tuple.Create(True, centerIntent)
    End Function

' =====================================================================
' ----- PROCEDURE ODCZYTU I ZAPISU UWAGI NA RYSUNKU --------------------
' =====================================================================

    Private Sub OdczytIZapisUwag(oDoc As DrawingDocument,oTargetDoc As DrawingDocument)

        ' Copies the note properties UWAGA6, UWAGA7 and UWAGA8 from the source's user-defined
        ' properties to the target's. This must run before the source is closed, since it reads
        ' the source property set.
        Dim ssDrawing   As PropertySet = oDoc.PropertySets("Inventor User Defined Properties")
        Dim ssTarget    As PropertySet = oTargetDoc.PropertySets("Inventor User Defined Properties")

        Dim notesList As String() = {"UWAGA6","UWAGA7","UWAGA8"}

        For Each propName As String In notesList
            ' The helper returns an empty string for a missing property, and the value is trimmed
            ' before the test below.
            Dim noteText = PropertyHelper.PobierzPropertyBezpiecznie(ssDrawing, propName, "").Trim()

            ' --- ustawianie istniejącej już UWAGI----
            If Not String.IsNullOrWhiteSpace(noteText) Then PropertyHelper.UstawPropertyBezpiecznie(ssTarget, propName, noteText)
        Next

    End Sub

End Class
