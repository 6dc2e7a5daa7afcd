Imports Inventor
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows

''' <summary>
''' One instance drives one drawing run through Main. StartDrawTimingLog resets the step counter and
''' both stopwatches, so a second Main call on the same instance restarts timing instead of adding
''' to it.
''' </summary>
Public Class ThisRule_Draw
    ''' <summary>
    ''' Host application used for documents, transient geometry, views and the active project; every
    ''' step method reads it from here rather than taking it as a parameter.
    ''' </summary>
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _myButton As MyButton
    ''' <summary>
    ''' Created together with the instance, but Main only starts, updates, pauses or stops it when
    ''' IsAutoStart is False. Auto runs never touch it.
    ''' </summary>
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow()

    ' Wstępnie wykryte wycięcia przekazane z zewnątrz (jeśli dostępne).
    Private ReadOnly _preDetectedCutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D)

    ' ── Tryb automatyczny (bez spinnera i okien dialogowych) ────────────────
    Public Property IsAutoStart As Boolean

    ''' <summary>
    ''' detectedCutouts decides whether cutout detection runs at all. Any non-Nothing list, even an
    ''' empty one, is copied into the run and counts as already detected. Nothing lets the sheet or
    ''' part path run its own detection once.
    ''' </summary>
    Public Sub New(ThisApplication As Inventor.Application, myButton As MyButton, Optional isAutoStart As Boolean = False, Optional detectedCutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing)
        ' ThisApplication is the only handle to Inventor that this class stores.
        _inventor = ThisApplication
        Me._myButton = myButton
        ' The auto flag can also be changed later through the public property, as long as that
        ' happens before Main is called. Main and the step methods read it at each branch.
        Me.IsAutoStart = isAutoStart
        Me._preDetectedCutouts = detectedCutouts
    End Sub

    ''' <summary>
    ''' File name for the stage-timing log, written through RoboLog only when its
    ''' ENABLE_ROBODRAW_TIMING_LOG switch is on.
    ''' </summary>
    Const DRAW_TIMING_LOG As String = "ROBO_DRAW_TIMING_log.txt"
    ''' <summary>
    ''' Shared log folder: the timing log, the cutout-detector lines and the assembly sheet-fit
    ''' lines written by this class all go into it.
    ''' </summary>
    Const DRAW_TIMING_FOLDER As String = "ROBODRAW"
    ''' <summary>
    ''' Runs from StartDrawTimingLog until EndDrawTimingLog reads it; totalMs in every stage line is
    ''' taken from it.
    ''' </summary>
    Private ReadOnly _drawTimingTotalWatch As New Stopwatch()
    ''' <summary>
    ''' Restarted after each logged stage, so stageMs reports the time spent between the previous
    ''' stage label and the current one.
    ''' </summary>
    Private ReadOnly _drawTimingStageWatch As New Stopwatch()
    ''' <summary>
    ''' Step counter shown as step= in stage lines; reset to 0 at start and increased before each
    ''' line is written, so the first stage logs step=1.
    ''' </summary>
    Dim _drawTimingStep As Integer = 0
    Dim _drawTimingLastStage As String = ""
    ''' <summary>
    ''' Gate checked first by all three timing methods. The RoboLog switch then separately decides
    ''' whether anything is written.
    ''' </summary>
    Dim _drawTimingEnabled As Boolean = True

    ''' <summary>
    ''' Gap kept between the assembly group and the sheet frame. It is converted to centimetres (3
    ''' mm gives 0.3) because sheet coordinates in the API are in cm.
    ''' </summary>
    Const ASSY_FRAME_MARGIN_MM As Double = 3.0
    ''' <summary>
    ''' Padding added on every side of each obstacle box before collision tests, also converted from
    ''' mm to cm (0.3).
    ''' </summary>
    Const ASSY_OBSTACLE_GAP_MM As Double = 3.0
    ''' <summary>
    ''' Tolerance in cm for containment, overlap and duplicate-coordinate tests. Edges that touch
    ''' within 0.000001 cm count as neither outside nor colliding.
    ''' </summary>
    Const ASSY_MAP_EPS_CM As Double = 0.000001


    ''' <summary>
    ''' Returns an empty list on success, and also after a failure already reported to the user in
    ''' manual mode. In auto mode a missing BOM, a failed save or an exception produces a
    ''' one-message list naming the problem. Any other SubType shows a warning dialog whatever the
    ''' mode and returns an empty list.
    ''' </summary>
    Public Function Main() As List(Of String)
        Dim rodzajSymbolu As TypSymbolu
        Dim validationMessages As New List(Of String)()
        ' silentWasSet holds the SilentOperation value found at entry. silentCaptured records
        ' whether reading it worked, so Finally knows whether to restore that value or just switch
        ' the mode off.
        Dim silentWasSet As Boolean = False
        Dim silentCaptured As Boolean = False
        ' True while RoboInventorScreenFreeze holds the screen. Step methods receive it ByRef, and
        ' Finally uses it to force a thaw when an exception skips the normal thaw.
        Dim screenFrozen As Boolean = False

        ' Silent Operation tłumi okna dialogowe Inventora podczas generowania;
        ' po zakończeniu przywracany jest poprzedni stan.
        Try
            ' Reading the property can throw, so it has its own Try. On failure both flags stay
            ' False and Finally sets SilentOperation back to False.
            silentWasSet = _inventor.SilentOperation
            silentCaptured = True
        Catch
            silentWasSet = False
            silentCaptured = False
        End Try
        ' Turned on in a separate swallowed Try, so a host that refuses the setting still lets
        ' generation go on, only with dialogs enabled.
        Try : _inventor.SilentOperation = True : Catch : End Try

        Try
            ' Called without a document, so the START line logs doc, type and full as "<null>". It
            ' runs in both modes, while stage and END lines are written only in manual mode.
            StartDrawTimingLog()

            ' Manual mode only: the spinner is attached to the Inventor window before any model
            ' work starts.
            If Not IsAutoStart Then spinnerManager.StartForInventor(_inventor, "Przygotowanie RoboDraw...")
            ' Logs the preparation stage with no progress numbers, since both counters default to
            ' 0.
            If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Przygotowanie RoboDraw...")
            Dim oDrawingDoc As DrawingDocument = Nothing
            Dim oPartDoc As Document = Nothing
            ' The active project's material library name selects the symbol settings at the next
            ' step, so the project must be loaded before Main runs.
            Dim MyMaterial As String = _inventor.DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary.Name
            Dim oSheet As Sheet = Nothing
            ' One TransientGeometry reference is reused by every step that creates points,
            ' matrices or views.
            Dim tg As TransientGeometry = _inventor.TransientGeometry
            Dim cutoutFeatures As New List(Of RoboCutoutDetector.RoboCutoutFeature3D)
            ' Stays Nothing in auto runs until CzescPrzygotujKontur builds one. In manual part
            ' runs CzescWykryjGrawery fills it first. The sheet path never sets it, so its cutout
            ' detection runs without the engraving filter.
            Dim detektorGrawerow As GrawerDetector = Nothing


            ' Fills both ByRef variables. If the active document is a drawing, its model is opened
            ' and the old drawing file is closed and deleted. If the model cannot be found,
            ' oPartDoc stays Nothing, the SubType test below throws, and the Catch returns the
            ' error message.
            PobierzIPodmienModelZRysunku(oDrawingDoc, oPartDoc)

            ' Detekcja wycięć jest jednorazowa; gotowy wynik przekazany z zewnątrz jest używany bez ponownej detekcji.
            Dim cutoutsDetected As Boolean = False

            ' Any non-Nothing list counts as detected, even an empty one, so later steps skip
            ' detection entirely.
            If _preDetectedCutouts IsNot Nothing Then
                cutoutFeatures.AddRange(_preDetectedCutouts)
                cutoutsDetected = True
                ' Records where the cutouts came from and how many there are, so the cutout log
                ' can tell these runs apart from in-run detection (source=ThisRule_Draw).
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, "ROBO_CUTOUT_DETECTOR_log.txt", $"CUTOUT SOURCE | source=preDetected | count={cutoutFeatures.Count}", DRAW_TIMING_FOLDER)
            End If

            ' Symbol settings decide the template file name, the symbol heights used by table
            ' analysis, and the symbols inserted at the end.
            Dim ustawieniaSymboli = SymbolSettings.PobierzUstawieniaSymboli(MyMaterial)
            ' TryCast leaves partDoc as Nothing for assemblies, so both sheet-metal flags stay
            ' False and routing falls to the SubType tests below.
            Dim partDoc As PartDocument = TryCast(oPartDoc, PartDocument)
            Dim isFlatSheetMetal As Boolean = False
            Dim isSheetMetalWithoutBends As Boolean = False

            ' Blacha z faktycznymi gięciami idzie do gałęzi rozwinięcia; blacha bez gięć
            ' jest traktowana jak zwykła część.
            If partDoc IsNot Nothing Then
                ' Only parts whose sheet-metal helper reports real bends take the flat-pattern
                ' branch.
                isFlatSheetMetal = RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(partDoc)
                ' Compared case-insensitively against the fixed SubType identifier. Matching parts
                ' that have no real bends are sent to the part branch, whose own test uses a
                ' different identifier.
                isSheetMetalWithoutBends = String.Equals(partDoc.SubType, "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}", StringComparison.OrdinalIgnoreCase) AndAlso Not isFlatSheetMetal
            End If

            If isFlatSheetMetal Then ' Obsługa: Blacha do rozwinięcia (SheetMetal z faktycznym gięciem)
                ' Each stage pairs a spinner status with a timing line under the same label.
                ' Counters are (current, total): this path counts to 16, the part path to 14, the
                ' assembly path to 9.
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Analiza blachy...") : spinnerManager.UpdateProgressIndeterminate(1, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Analiza blachy", 1, 16)

                ' rodzajSymbolu picks symbol sets, sheet-fit rules and the final cleanup. Only the
                ' assembly value keeps the model open at the end.
                rodzajSymbolu = TypSymbolu.Sheet

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Przygotowanie rozwinięcia blachy...") : spinnerManager.UpdateProgressIndeterminate(2, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Przygotowanie rozwinięcia blachy...", 2, 16)

                ' W trybie ręcznym upewniamy się, że rozwinięcie istnieje,
                ' i pokazujemy je na ekranie przed wyborem konturu.
                If Not IsAutoStart Then
                    ' Manual mode only: the flat pattern is created if missing and opened for
                    ' editing, so the user sees the unfolded sheet during contour selection. Auto
                    ' runs go straight to contour processing.
                    BlachaRozwiniecie(oPartDoc, tg)
                End If

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Wybór i analiza konturu...") : spinnerManager.UpdateProgressIndeterminate(3, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wybór i analiza konturu...", 3, 16)
                ' The spinner pauses before contour processing because KonturProcessor is built
                ' with IsAutoStart and works with the user in manual mode. It is resumed right
                ' after with the next status text.
                If Not IsAutoStart Then spinnerManager.PauseSpinner()

                Dim wynik As KonturResult = Nothing
                ' The resulting KonturResult is later passed to BlachaAnalizujTabele, so this step
                ' has to finish before tables are analyzed.
                BlachaWybierzKontur(oPartDoc, wynik)

                ' Wznowienie spinnera po wyborze konturu
                If Not IsAutoStart Then spinnerManager.ResumeSpinner("Sprawdzanie danych BOM...") : spinnerManager.UpdateProgressIndeterminate(4, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Sprawdzanie danych BOM...", 4, 16)
                ' Standardowa procedura zapisu - sprawdź tylko BOM
                Dim wynikAktualizacja As RoboSaver.WynikAktualizacji = CzescSprawdzBom()

                If wynikAktualizacja.IsValid Then
                    ' A missing BOM file stops the run. Manual mode shows a dialog, turns the
                    ' spinner red and returns an empty list; auto mode returns one message with
                    ' the model's display name.
                    If wynikAktualizacja.BrakBom Then
                        If Not IsAutoStart Then
                            MsgBox("BRAK PLIKU BOM. WYGENERUJ PLIK !!", MsgBoxStyle.Critical, "BRAK BOM")
                            If Not IsAutoStart Then ZatrzymajSpinnerBlad("Brak danych BOM.")
                            Return New List(Of String)()
                        Else
                            Return New List(Of String) From {
                        "Brak pliku BOM w: " & oPartDoc.DisplayName}
                        End If
                    ElseIf wynikAktualizacja.BrakWBom Then
                        If Not IsAutoStart Then
                            MsgBox("BRAK POZYCJI W PLIKU BOM. WYGENERUJ POPRAWNY PLIK !!", MsgBoxStyle.Critical, "BRAK POZYCJI W BOM")
                            If Not IsAutoStart Then ZatrzymajSpinnerBlad("Brak danych BOM.")
                            Return New List(Of String)()
                        Else
                            Return New List(Of String) From {
                        "Brak pozycji w BOM w: " & oPartDoc.DisplayName}
                        End If

                    End If
                End If


                ' Captured while the part's view is still active, before BlachaOtworzRysunek opens
                ' and activates the drawing. The copy then orients the flat-pattern view; savedCam
                ' stays Nothing if capturing fails.
                Dim savedCam As Camera = Nothing
                BlachaZapamietajKamere(savedCam)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Otwieranie szablonu rysunku...") : spinnerManager.UpdateProgressIndeterminate(5, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Otwieranie szablonu rysunku...", 5, 16)
                Dim widoki As UtworzWidoki = Nothing
                ' Thaws the screen if needed, opens the template, refreezes, runs cutout detection
                ' without an engraving filter if nothing was detected yet, and builds the view
                ' manager with the cutouts attached.
                BlachaOtworzRysunek(ustawieniaSymboli, oPartDoc, screenFrozen, oDrawingDoc, oSheet, cutoutFeatures, cutoutsDetected, widoki)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie widoku rozwinięcia...") : spinnerManager.UpdateProgressIndeterminate(6, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie widoku rozwinięcia...", 6, 16)
                ' Creates the flat-pattern base view with the saved camera. Nothing is passed on
                ' when capture failed.
                BlachaWidokRozwiniety(widoki, savedCam)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Analiza tabel i przekrojów...") : spinnerManager.UpdateProgressIndeterminate(7, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Analiza tabel i przekrojów...", 7, 16)
                Dim analizatorBlachaRozwinieta As AnalizaTabeliIRzutow = Nothing
                ' The analyzer gets the cutouts and the contour result. Its table flags and table
                ' width drive the sheet fit and the tables created later.
                BlachaAnalizujTabele(widoki, cutoutFeatures, oSheet, ustawieniaSymboli, wynik, analizatorBlachaRozwinieta)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Dopasowanie arkusza dla rozwinięcia...") : spinnerManager.UpdateProgressIndeterminate(8, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Dopasowanie arkusza dla rozwinięcia...", 8, 16)
                Dim menadzerRozmiaruBlacha As MenadzerRozmiaruArkusza = Nothing
                ' First sheet fit for the flat view on a 1x2 grid. It sets the main view scale and
                ' moves views into the grid cells.
                BlachaDopasujArkusz(tg, analizatorBlachaRozwinieta, widoki, ustawieniaSymboli, rodzajSymbolu, oSheet, menadzerRozmiaruBlacha)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Wymiarowanie rozwinięcia...") : spinnerManager.UpdateProgressIndeterminate(9, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wymiarowanie rozwinięcia...", 9, 16)
                ' Dimensioning depends on the views placed by the previous fit. The label is then
                ' moved relative to the flat-sheet working area.
                BlachaWymiarujRozwiniecie(oSheet, oDrawingDoc, widoki, tg, analizatorBlachaRozwinieta, menadzerRozmiaruBlacha)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie widoków blachy po gięciu...") : spinnerManager.UpdateProgressIndeterminate(10, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie widoków blachy po gięciu...", 10, 16)
                ' Adds the ISO view and the bent-sheet views. Their positions and target sizes
                ' come from the first size manager's parameters.
                BlachaWidokiZagiete(widoki, tg, menadzerRozmiaruBlacha)


                If Not IsAutoStart Then spinnerManager.UpdateStatus("Dopasowanie widoków po gięciu...") : spinnerManager.UpdateProgressIndeterminate(11, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Dopasowanie widoków po gięciu...", 11, 16)
                Dim menadzerRozmiaruBlachaZgieta As MenadzerRozmiaruArkusza = Nothing
                ' A second size manager with a 2x2 grid fits the bent views and places them. The
                ' first manager is kept for the tables and label positions.
                BlachaDopasujZagieta(tg, analizatorBlachaRozwinieta, widoki, ustawieniaSymboli, rodzajSymbolu, oSheet, menadzerRozmiaruBlachaZgieta)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Aktualizacja rysunku...") : spinnerManager.UpdateProgressIndeterminate(12, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Aktualizacja rysunku...", 12, 16)
                ' A full drawing update before the bent views are dimensioned, so dimensions
                ' attach to up-to-date geometry.
                ZespolAktualizujRysunek(oDrawingDoc)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Wymiarowanie blachy po gięciu...") : spinnerManager.UpdateProgressIndeterminate(13, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wymiarowanie blachy po gięciu...", 13, 16)
                BlachaWymiarujZagieta(oSheet, oDrawingDoc, widoki, tg, menadzerRozmiaruBlacha, menadzerRozmiaruBlachaZgieta)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie tabel...") : spinnerManager.UpdateProgressIndeterminate(14, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie tabel...", 14, 16)
                ' Tables use the first size manager, because its parameters hold the insertion
                ' points for the hole and contour tables.
                BlachaTabele(analizatorBlachaRozwinieta, oSheet, widoki, menadzerRozmiaruBlacha, ustawieniaSymboli, tg)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Wstawianie symboli...") : spinnerManager.UpdateProgressIndeterminate(15, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wstawianie symboli...", 15, 16)
                ' Symbol insertion, then scaling and moving of the LD symbol. The last two swallow
                ' their own errors.
                BlachaSymbole(ustawieniaSymboli, oDrawingDoc, tg, rodzajSymbolu)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Zapisywanie rysunku...") : spinnerManager.UpdateProgressIndeterminate(16, 16)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Zapisywanie rysunku...", 16, 16)
                Dim wynikZapisu As RoboSaver.WynikAktualizacji = Nothing
                ' Fits the view, thaws the screen, then saves. screenFrozen comes back False, so
                ' Finally does not need to force a thaw.
                BlachaZapisz(screenFrozen, wynikZapisu)
                ' A result that is not IsValid or has BladZapisu stops the run. Auto mode returns
                ' a message; manual mode turns the spinner red, closes the part without the
                ' drawing being saved, and returns an empty list.
                If Not wynikZapisu.IsValid OrElse wynikZapisu.BladZapisu Then
                    If IsAutoStart Then
                        Return New List(Of String) From {"Nie można zapisać pliku rysunku: " & oPartDoc.DisplayName}
                    Else
                        ZatrzymajSpinnerBlad("Nie można zapisać pliku – przerwano generowanie.")
                        oPartDoc.Close(False)
                        If Not IsAutoStart Then ZatrzymajSpinnerBlad("Brak danych BOM.")
                        Return New List(Of String)()
                    End If
                End If
            ElseIf oPartDoc.SubType = "{4D29B490-49B2-11D0-93C3-7E0706000000}" OrElse isSheetMetalWithoutBends Then ' PartDoc: Część standardowa lub blacha bez gięć

                ' Part path. In manual mode the geometry analysis runs before contour selection;
                ' in auto mode cutouts are detected before it instead.
                rodzajSymbolu = TypSymbolu.part

                ' Standardowa procedura zapisu - sprawdź tylko BOM
                Dim wynikAktualizacja As RoboSaver.WynikAktualizacji = CzescSprawdzBom()

                If wynikAktualizacja.IsValid Then
                    If wynikAktualizacja.BrakBom Then
                        If Not IsAutoStart Then
                            MsgBox("BRAK PLIKU BOM. WYGENERUJ PLIK !!", MsgBoxStyle.Critical, "BRAK BOM")
                            If Not IsAutoStart Then ZatrzymajSpinnerBlad("Brak danych BOM.")
                            Return New List(Of String)()
                        Else
                            Return New List(Of String) From {
                        "Brak pliku BOM w: " & oPartDoc.DisplayName}
                        End If
                    ElseIf wynikAktualizacja.BrakWBom Then
                        If Not IsAutoStart Then
                            MsgBox("BRAK POZYCJI W PLIKU BOM. WYGENERUJ POPRAWNY PLIK !!", MsgBoxStyle.Critical, "BRAK POZYCJI W BOM")
                            If Not IsAutoStart Then ZatrzymajSpinnerBlad("Brak danych BOM.")
                            Return New List(Of String)()
                        Else
                            Return New List(Of String) From {
                        "Brak pozycji w BOM w: " & oPartDoc.DisplayName}
                        End If

                    End If
                End If

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Analiza modelu...") : spinnerManager.UpdateProgressIndeterminate(1, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Analiza modelu...", 1, 14)
                ' Krok 1: Analiza modelu
                If Not IsAutoStart Then
                    spinnerManager.UpdateStatus("Analiza geometrii...")
                    spinnerManager.UpdateProgressIndeterminate(1, 14)
                    If RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Analiza geometrii...", 1, 14)
                    Dim bodyNaArkusz As SurfaceBody = Nothing
                    ' Picks the largest solid body. The shaft and engraving scans below both work
                    ' on this one body.
                    CzescBrylaNaArkusz(oPartDoc, bodyNaArkusz)

                    ' Analiza osi i wałków
                    spinnerManager.UpdateStatus("Wykrywanie osi i wałków...")
                    spinnerManager.UpdateProgressIndeterminate(2, 14)
                    If RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wykrywanie osi i wałków...", 2, 14)
                    CzescWykryjWalki(bodyNaArkusz)

                    ' Detekcja grawerów (napisy, logo)
                    spinnerManager.UpdateStatus("Wykrywanie grawerów...")
                    spinnerManager.UpdateProgressIndeterminate(3, 14)
                    If RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wykrywanie grawerów...", 3, 14)
                    ' The detector filled here later filters engraved text out of cutout
                    ' detection.
                    CzescWykryjGrawery(bodyNaArkusz, detektorGrawerow)
                End If

                Dim processor As KonturProcessor = Nothing
                ' In auto mode, when nothing was detected yet, this also runs cutout detection
                ' before contour processing. It always returns a new KonturProcessor.
                CzescPrzygotujKontur(oPartDoc, detektorGrawerow, cutoutFeatures, cutoutsDetected, processor)
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Wybór i analiza konturu...") : spinnerManager.UpdateProgressIndeterminate(4, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wybór i analiza konturu...", 4, 14)
                If Not IsAutoStart Then spinnerManager.PauseSpinner()

                Dim wynik As KonturResult = Nothing
                ' Besides producing the contour result, this freezes the screen in manual mode
                ' right after selection, so the detection and template opening that follow run
                ' frozen.
                CzescWybierzKontur(processor, wynik, screenFrozen)

                ' Tryb ręczny: detekcja wycięć po wyborze konturu, jeśli nie zostały przekazane.
                If Not IsAutoStart AndAlso Not cutoutsDetected Then
                    spinnerManager.ResumeSpinner("Wykrywanie wycięć...")
                    spinnerManager.UpdateProgressIndeterminate(4, 14)
                    If RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wykrywanie wycięć...", 4, 14)
                    CzescWykryjCutoutyPoKonturze(oPartDoc, detektorGrawerow, cutoutFeatures, cutoutsDetected)
                End If

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie dokumentu rysunku...") : spinnerManager.UpdateProgressIndeterminate(5, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie dokumentu rysunku...", 5, 14)

                Dim widoki As UtworzWidoki = Nothing
                ' Thaws before opening the template (the screen is frozen since contour
                ' selection), refreezes for generation, and attaches the cutouts to the new view
                ' manager.
                CzescOtworzRysunek(ustawieniaSymboli, oPartDoc, cutoutFeatures, screenFrozen, oDrawingDoc, oSheet, widoki)
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie widoków bazowych...") : spinnerManager.UpdateProgressIndeterminate(6, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie widoków bazowych...", 6, 14)
                ' View creation receives IsAutoStart, so its behaviour can differ between modes.
                CzescTworzWidoki(widoki)

                ' Krok 4: Analiza tabel i rzutów
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Analiza tabel i przekrojów...") : spinnerManager.UpdateProgressIndeterminate(7, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Analiza tabel i przekrojów...", 7, 14)
                Dim analizatorTabel As AnalizaTabeliIRzutow = Nothing
                ' Analyzer built with the cutouts and the contour result. Its shaft tuple
                ' (WynikWalek) and table flags steer dimensioning and tables.
                CzescAnalizujTabele(widoki, cutoutFeatures, oSheet, ustawieniaSymboli, wynik, analizatorTabel)
                ' Krok 5: Tworzenie przekrojów
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie przekrojów...") : spinnerManager.UpdateProgressIndeterminate(8, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie przekrojów...", 8, 14)

                ' Prepares auxiliary projections first, then deletes views the analyzer marks as
                ' not needed, then gives the remaining auxiliary views grid cells. Cell assignment
                ' depends on which views survive deletion.
                CzescKasujWidoki(oDrawingDoc, oPartDoc, tg, widoki, analizatorTabel)

                ' Krok 6: Dopasowanie arkusza
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Dopasowanie arkusza i skali...") : spinnerManager.UpdateProgressIndeterminate(9, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Dopasowanie arkusza i skali...", 9, 14)
                Dim menadzerRozmiaru As MenadzerRozmiaruArkusza = Nothing
                ' 4x4 grid fit. The ISO view is added only after the fit has produced its position
                ' and size.
                CzescDopasujArkusz(tg, analizatorTabel, widoki, ustawieniaSymboli, rodzajSymbolu, oSheet, menadzerRozmiaru)

                ' Krok 7: Wymiarowanie
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Wymiarowanie części...") : spinnerManager.UpdateProgressIndeterminate(10, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Wymiarowanie części...", 10, 14)
                ' Chooses shaft or plain dimensioning from the analyzer's result.
                CzescWymiaruj(oSheet, oDrawingDoc, widoki, analizatorTabel, menadzerRozmiaru, tg)

                ' Krok 8: Rozmieszczenie widoków
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Rozmieszczanie widoków...") : spinnerManager.UpdateProgressIndeterminate(11, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Rozmieszczanie widoków...", 11, 14)
                ' Moves views to the 4x4 cell centres computed by the size manager. Only views
                ' marked as existing are placed.
                CzescRozmiescWidoki(widoki, menadzerRozmiaru, oSheet)
                ' Krok 9: Aktualizacja rysunku po przesunięciu widoków
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Aktualizacja rysunku...") : spinnerManager.UpdateProgressIndeterminate(12, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Aktualizacja rysunku...", 12, 14)
                Dim tabele As TworzenieTabel = Nothing
                Dim tabelaOtworow As HoleTable = Nothing
                Dim holeTableKonturWew As HoleTable = Nothing
                ' Updates the drawing after the moves and creates the table builder, so tables are
                ' built on current view geometry.
                CzescAktualizujRysunek(oDrawingDoc, analizatorTabel, tabele)
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie tabel...") : spinnerManager.UpdateProgressIndeterminate(13, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie tabel...", 13, 14)

                ' The table outputs come back ByRef, but Main does not read them again after this
                ' call.
                CzescTabele(analizatorTabel, tabele, oSheet, widoki, menadzerRozmiaru, ustawieniaSymboli, tg, tabelaOtworow, holeTableKonturWew)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Symbole i zapis rysunku...") : spinnerManager.UpdateProgressIndeterminate(14, 14)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Symbole i zapis rysunku...", 14, 14)

                Dim wynikZapisu As RoboSaver.WynikAktualizacji = Nothing
                ' Symbols, the LD move, fit, thaw, a read-only audit log and the save all happen
                ' inside this one call; wynikZapisu reports the save result.
                CzescSymboleIZapis(ustawieniaSymboli, oDrawingDoc, tg, rodzajSymbolu, screenFrozen, oPartDoc, cutoutFeatures, wynikZapisu)
                If Not wynikZapisu.IsValid OrElse wynikZapisu.BladZapisu Then
                    If IsAutoStart Then
                        Return New List(Of String) From {"Nie można zapisać pliku rysunku: " & oPartDoc.DisplayName}
                    Else
                        ZatrzymajSpinnerBlad("Nie można zapisać pliku – przerwano generowanie.")
                        oPartDoc.Close(False)
                        If Not IsAutoStart Then ZatrzymajSpinnerBlad("Brak danych BOM.")
                        Return New List(Of String)()
                    End If
                End If

            ElseIf oPartDoc.SubType = "{E60F81E1-49B3-11D0-93C3-7E0706000000}" OrElse oPartDoc.SubType = "{28EC8354-9024-440F-A8A2-0E0E55D635B0}" Then ' Assembly: Zespół

                ' Assembly path: no BOM check, no contour or cutout detection. Table analysis uses
                ' the assembly symbol height.
                If Not IsAutoStart Then spinnerManager.UpdateStatus("Generowanie rysunku złożenia...") : spinnerManager.UpdateProgressIndeterminate(1, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Generowanie rysunku złożenia...", 1, 9)

                ' With the Assy value, the part-closing step at the end leaves the assembly
                ' document open.
                rodzajSymbolu = TypSymbolu.Assy

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Otwieranie szablonu rysunku...") : spinnerManager.UpdateProgressIndeterminate(1, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Otwieranie szablonu rysunku...", 1, 9)
                ' Same thaw, open template, take sheet 1 and freeze sequence as the other paths,
                ' without building the view manager.
                ZespolOtworzRysunek(ustawieniaSymboli, screenFrozen, oDrawingDoc, oSheet)


                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie widoku bazowego złożenia...") : spinnerManager.UpdateProgressIndeterminate(2, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie widoku bazowego złożenia...", 2, 9)
                Dim widoki As UtworzWidoki = Nothing
                ' The assembly base view is created separately from the view manager's
                ' constructor.
                ZespolTworzWidok(oSheet, oPartDoc, widoki)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Analiza listy części...") : spinnerManager.UpdateProgressIndeterminate(3, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Analiza listy części...", 3, 9)
                Dim analizatorTabel As AnalizaTabeliIRzutow = Nothing
                ' Analysis for the parts list only: no cutouts, no contour result, assembly symbol
                ' height.
                ZespolAnalizujListe(widoki, oSheet, ustawieniaSymboli, analizatorTabel)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Dopasowanie arkusza i skali...") : spinnerManager.UpdateProgressIndeterminate(4, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Dopasowanie arkusza i skali...", 4, 9)
                Dim menadzerRozmiaru As MenadzerRozmiaruArkusza = Nothing
                ' 1x1 grid fit. The analyzer's table width is passed in so the parts list has
                ' room.
                ZespolDopasujArkusz(tg, analizatorTabel, widoki, ustawieniaSymboli, rodzajSymbolu, oSheet, menadzerRozmiaru)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Rozmieszczanie widoków...") : spinnerManager.UpdateProgressIndeterminate(5, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Rozmieszczanie widoków...", 5, 9)
                ZespolRozmiescWidoki(widoki, menadzerRozmiaru, oSheet)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Tworzenie listy części...") : spinnerManager.UpdateProgressIndeterminate(6, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Tworzenie listy części...", 6, 9)
                ' A parts list is created only when the analyzer reports that a table is needed.
                ' Its position comes from the fitted sheet parameters.
                ZespolListaCzesci(analizatorTabel, oDrawingDoc, menadzerRozmiaru)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Aktualizacja rysunku...") : spinnerManager.UpdateProgressIndeterminate(7, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Aktualizacja rysunku...", 7, 9)
                ' Updates before balloons, so balloon placement reads final view geometry.
                ZespolAktualizujRysunek(oDrawingDoc)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Dodawanie balonów i symboli...") : spinnerManager.UpdateProgressIndeterminate(8, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Dodawanie balonów i symboli...", 8, 9)
                ' Adds balloons if the setting is on, inserts and scales symbols, runs the
                ' occupancy check, fits the view and thaws.
                ZespolBalonyISymbole(oDrawingDoc, widoki, ustawieniaSymboli, tg, rodzajSymbolu, oSheet, screenFrozen)

                If Not IsAutoStart Then spinnerManager.UpdateStatus("Zapisywanie rysunku...") : spinnerManager.UpdateProgressIndeterminate(9, 9)
                If Not IsAutoStart AndAlso RoboLog.ENABLE_ROBODRAW_TIMING_LOG Then LogDrawStage("Zapisywanie rysunku...", 9, 9)
                Dim wynikZapisu As RoboSaver.WynikAktualizacji = ZespolZapisz()
                If Not wynikZapisu.IsValid OrElse wynikZapisu.BladZapisu Then
                    If IsAutoStart Then
                        Return New List(Of String) From {"Nie można zapisać pliku rysunku: " & oPartDoc.DisplayName}
                    Else
                        ZatrzymajSpinnerBlad("Nie można zapisać pliku – przerwano generowanie.")
                        oPartDoc.Close(False)
                        If Not IsAutoStart Then ZatrzymajSpinnerBlad("Brak danych BOM.")
                        Return New List(Of String)()
                    End If
                End If
            Else
                ' Any other SubType only shows a warning. Control then falls through to the normal
                ' end handling below.
                MsgBox(Strings.NieobslugiwanyTyp,
                        MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            End If

            ' Cleanup and the green spinner happen only in manual mode. Auto runs leave documents
            ' open for the caller and write no END timing line.
            If Not IsAutoStart Then
                ' Zamykanie niepotrzebnych dokumentów po zakończeniu
                If oPartDoc IsNot Nothing AndAlso rodzajSymbolu <> TypSymbolu.Assy Then
                    Try
                        oPartDoc.Close(False)
                    Catch ex As Exception
                        Debug.Print("Błąd przy zamykaniu oPartDoc: " & ex.Message)
                    End Try
                End If
                ZatrzymajSpinnerSukces("Rysunek wygenerowano pomyślnie")
                EndDrawTimingLog(True, "Rysunek wygenerowano pomyślnie")
            End If

            ' An empty list means success to auto callers.
            Return New List(Of String)()

        Catch ex As Exception
            ' In manual mode the error is shown on the spinner and closes the timing log. Both
            ' modes return the message in the list.
            If Not IsAutoStart Then
                ZatrzymajSpinnerBlad("Błąd generowania: " + ex.Message)
                EndDrawTimingLog(False, ex.Message)
            End If
            Return New List(Of String) From {
                "Błąd generowania rysunku: " & ex.Message}
        Finally
            ' Covers exceptions thrown between a Freeze and its matching Thaw. ForceThaw runs only
            ' while the flag says the screen is still frozen.
            If screenFrozen Then
                RoboInventorScreenFreeze.ForceThaw(_inventor, "RoboDraw finally")
                screenFrozen = False
            End If
            Try
                ' Restores the value read at entry. If it could not be read, SilentOperation is
                ' switched off; any failure here is swallowed so Finally cannot throw.
                If silentCaptured Then
                    _inventor.SilentOperation = silentWasSet
                Else
                    _inventor.SilentOperation = False
                End If
            Catch
            End Try
        End Try
    End Function


    ' Koniec pracy spinnera: czerwony przy błędzie, zielony po sukcesie (kolory WPF tylko tutaj).
    Private Sub ZatrzymajSpinnerBlad(message As String)
        ' Stops the spinner with a red colour and the message. Manual-mode failure paths call this
        ' before returning.
        spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), message)
    End Sub

    Private Sub ZatrzymajSpinnerSukces(message As String)
        ' Same stop call with a green colour; used once, after a successful manual run.
        spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0), message)
    End Sub

    ' Kroki złożenia, które Main wykonuje między wywołaniami spinnera.

    Private Sub ZespolOtworzRysunek(ustawieniaSymboli As SymbolSettings, ByRef screenFrozen As Boolean, ByRef oDrawingDoc As DrawingDocument, ByRef oSheet As Sheet)
        ' Thaws before Documents.Add so the new drawing window opens normally. Then it takes the
        ' first sheet and freezes again, leaving screenFrozen True for Main's Finally.
        If screenFrozen Then
            RoboInventorScreenFreeze.Thaw(_inventor, "RoboDraw before opening 2D template")
            screenFrozen = False
        End If
        ' The template path is TemplatesPath joined directly with the settings' template name, so
        ' that name has to be a path relative to the templates folder.
        oDrawingDoc = _inventor.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject, _inventor.FileOptions.TemplatesPath & ustawieniaSymboli.Szablon, True)
        oDrawingDoc.Activate()
        oSheet = oDrawingDoc.Sheets(1)
        RoboInventorScreenFreeze.Freeze(_inventor, "RoboDraw 2D generation")
        screenFrozen = True
    End Sub

    Private Sub ZespolTworzWidok(oSheet As Sheet, oPartDoc As Document, ByRef widoki As UtworzWidoki)
        widoki = New UtworzWidoki(_inventor, oSheet, oPartDoc)
        widoki.TworzenieWidokuBazowegoAssembly()
    End Sub

    Private Sub ZespolAnalizujListe(widoki As UtworzWidoki, oSheet As Sheet, ustawieniaSymboli As SymbolSettings, ByRef analizatorTabel As AnalizaTabeliIRzutow)
        ' No cutout list is given for assemblies; the true last argument is passed here exactly as
        ' in the other two paths.
        analizatorTabel = New AnalizaTabeliIRzutow(_inventor, widoki, Nothing)
        analizatorTabel.WykonajAnalize(oSheet, ustawieniaSymboli.SymbolInfoLG_ASSY.Wysokosc, Nothing, Nothing, Nothing, True)
    End Sub

    Private Sub ZespolDopasujArkusz(tg As TransientGeometry, analizatorTabel As AnalizaTabeliIRzutow, widoki As UtworzWidoki, ustawieniaSymboli As SymbolSettings, rodzajSymbolu As TypSymbolu, oSheet As Sheet, ByRef menadzerRozmiaru As MenadzerRozmiaruArkusza)
        ' Single-cell grid. The analyzer's table width is used so the fit leaves space for the
        ' parts list.
        menadzerRozmiaru = New MenadzerRozmiaruArkusza(tg, analizatorTabel, widoki, ustawieniaSymboli, _inventor, TypSiatki.Siatka1x1, rodzajSymbolu, analizatorTabel.SzerokoscTabeli)
        menadzerRozmiaru.Dopasuj(oSheet, rodzajSymbolu)
        ' The fitted scale text is written onto the main view; the later moves assume this scale.
        widoki.WidokGlowny.ScaleString = menadzerRozmiaru.Skala
    End Sub

    Private Sub ZespolRozmiescWidoki(widoki As UtworzWidoki, menadzerRozmiaru As MenadzerRozmiaruArkusza, oSheet As Sheet)
        ' Places the views at the single cell centre for the 1x1 layout.
        widoki.PrzesunWidokiNaPozycje("1x1", menadzerRozmiaru.SrodkiKomorek, menadzerRozmiaru.WidokiIstnieniaPubliczne, oSheet, widoki.ListaWidokow)
    End Sub

    Private Sub ZespolListaCzesci(analizatorTabel As AnalizaTabeliIRzutow, oDrawingDoc As DrawingDocument, menadzerRozmiaru As MenadzerRozmiaruArkusza)
        Dim tabele As New TworzenieTabel(_inventor, analizatorTabel)
        If analizatorTabel.TabelaPotrzebna Then
            ' The builder gets IsAutoStart, so parts-list creation can behave differently in auto
            ' runs.
            tabele.TworzenieListyCzesci(oDrawingDoc, IsAutoStart, menadzerRozmiaru.Parametry.PozycjaPartsList)
        End If
    End Sub

    Private Sub ZespolAktualizujRysunek(oDrawingDoc As DrawingDocument)
        ' Update2(True) forces a full recompute of the drawing before later steps read view
        ' positions or sizes.
        oDrawingDoc.Update2(True)
    End Sub

    Private Sub ZespolBalonyISymbole(oDrawingDoc As DrawingDocument, widoki As UtworzWidoki, ustawieniaSymboli As SymbolSettings, tg As TransientGeometry, rodzajSymbolu As TypSymbolu, oSheet As Sheet, ByRef screenFrozen As Boolean)
        ' Balony dla widoku głównego (jeśli włączone w ustawieniach)
        Dim menadzerBalonowZespolu As MenadzerBalonow = Nothing
        ' When automatic balloons are off, the manager stays Nothing: the occupancy check then
        ' uses only the view box, and scale reduction on A0 returns False at once.
        If My.Settings.EnableAutoBalloon Then
            menadzerBalonowZespolu = New MenadzerBalonow(_inventor)
            menadzerBalonowZespolu.DodajBalonyDlaWidokuGlownego(oDrawingDoc, widoki)
        End If

        ' Wstawianie symboli dla rysunku złożenia
        ustawieniaSymboli.WstawSymbole(oDrawingDoc, tg, rodzajSymbolu)
        ' Unlike the part and sheet paths, this scaling is not wrapped in its own Try, so a
        ' failure here goes to Main's Catch.
        ustawieniaSymboli.PrzeskalujWszystkieSymboleUniversal(oDrawingDoc, rodzajSymbolu)

        ' Sprawdzenie zajętości arkusza: przesunięcie, powiększenie arkusza lub zmniejszenie skali
        SprawdzZajetoscArkuszaZespolu(oSheet, widoki.WidokGlowny, widoki, menadzerBalonowZespolu, ustawieniaSymboli)

        ' Fits the view before thawing, so the first repaint after the freeze already shows the
        ' whole sheet.
        _inventor.ActiveView.Fit(True)
        If screenFrozen Then
            RoboInventorScreenFreeze.Thaw(_inventor, "RoboDraw final drawing ready")
            screenFrozen = False
        End If
    End Sub

    Private Function ZespolZapisz() As RoboSaver.WynikAktualizacji
        ' Commas and semicolons in both settings lists become semicolons before they are passed
        ' on; for example "A,B;C" becomes "A;B;C".
        Return RoboSaveProxy.ExecuteSave(_inventor, _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath, RoboFolders.DrawingsName, System.Text.RegularExpressions.Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"), System.Text.RegularExpressions.Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))
    End Function

    ' Kroki blachy z faktycznymi gięciami (rozwinięcie), które Main wykonuje między wywołaniami spinnera.

    Private Sub BlachaRozwiniecie(oPartDoc As Document, tg As TransientGeometry)
        ' Makes sure a flat pattern exists, then opens it for editing so the active view shows the
        ' unfolded sheet.
        RoboSheetMetalHelper.SprawdzLubUtworzRozwiniecie(CType(oPartDoc, PartDocument), tg)
        ' The cast assumes a sheet-metal definition; Main only reaches this for parts reported as
        ' having real bends.
        Dim compDef As SheetMetalComponentDefinition = oPartDoc.ComponentDefinition
        compDef.FlatPattern.Edit()
        ' Fit, żeby model wypełnił okno.
        _inventor.ActiveView.Fit(True)
    End Sub

    Private Sub BlachaWybierzKontur(oPartDoc As Document, ByRef wynik As KonturResult)
        ' Przetwarzanie konturów
        Dim processor As New KonturProcessor(CType(oPartDoc, PartDocument), _inventor, IsAutoStart)
        ' A new processor is created for the sheet path each time, with the same IsAutoStart-based
        ' behaviour as in the part path.
        wynik = processor.PrzetworzKontury()
    End Sub

    ''' <summary>
    ''' Copies eye, target and up vector into a fresh transient camera, so the values captured now
    ''' are what the flat view later gets. Any failure leaves savedCam as Nothing.
    ''' </summary>
    Private Sub BlachaZapamietajKamere(ByRef savedCam As Camera)
        Try
            Dim camUsera As Camera = _inventor.ActiveView.Camera
            If camUsera IsNot Nothing Then
                Dim kopiaKamery As Camera = _inventor.TransientObjects.CreateCamera()
                kopiaKamery.Eye = _inventor.TransientGeometry.CreatePoint(camUsera.Eye.X, camUsera.Eye.Y, camUsera.Eye.Z)
                kopiaKamery.Target = _inventor.TransientGeometry.CreatePoint(camUsera.Target.X, camUsera.Target.Y, camUsera.Target.Z)
                kopiaKamery.UpVector = _inventor.TransientGeometry.CreateUnitVector(camUsera.UpVector.X, camUsera.UpVector.Y, camUsera.UpVector.Z)
                ' Extents (zoom) — defensywnie. Niektóre widoki mogą rzucać.
                Try
                    Dim w As Double = 0.0
                    Dim h As Double = 0.0
                    ' Extents carry the zoom. If reading or setting them throws, the copy keeps
                    ' only position and orientation.
                    camUsera.GetExtents(w, h)
                    kopiaKamery.SetExtents(w, h)
                Catch
                    ' ignore — fallback bez zoom
                End Try
                savedCam = kopiaKamery
            End If
        Catch ex As Exception
            savedCam = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Same template opening as the other paths. If no cutouts were detected yet, detection runs
    ''' here without an engraving filter, and cutoutsDetected is set so it cannot run again.
    ''' </summary>
    Private Sub BlachaOtworzRysunek(ustawieniaSymboli As SymbolSettings, oPartDoc As Document, ByRef screenFrozen As Boolean, ByRef oDrawingDoc As DrawingDocument, ByRef oSheet As Sheet, ByRef cutoutFeatures As List(Of RoboCutoutDetector.RoboCutoutFeature3D), ByRef cutoutsDetected As Boolean, ByRef widoki As UtworzWidoki)
        If screenFrozen Then
            RoboInventorScreenFreeze.Thaw(_inventor, "RoboDraw before opening 2D template")
            screenFrozen = False
        End If
        oDrawingDoc = _inventor.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject, _inventor.FileOptions.TemplatesPath & ustawieniaSymboli.Szablon, True)
        oDrawingDoc.Activate()
        oSheet = oDrawingDoc.Sheets(1)
        RoboInventorScreenFreeze.Freeze(_inventor, "RoboDraw 2D generation")
        screenFrozen = True

        If Not cutoutsDetected Then
            ' TryCast gives Nothing for a non-part, and WykryjCutoutyRaz then returns an empty
            ' list without calling the detector.
            cutoutFeatures = WykryjCutoutyRaz(TryCast(oPartDoc, PartDocument), Nothing)
            cutoutsDetected = True
        End If

        ' The view manager is built on the new sheet and the model; the cutout list is attached to
        ' it just below.
        widoki = New UtworzWidoki(_inventor, oSheet, oPartDoc)

        ' Przekazanie wykrytych wycięć
        widoki.DetectedCutouts = cutoutFeatures
    End Sub

    Private Sub BlachaWidokRozwiniety(widoki As UtworzWidoki, savedCam As Camera)
        ' Krok 2: Tworzenie widoku rozwiniętego arkusza
        widoki.TworzWidokRozwinietyBlachy(savedCam)
    End Sub

    Private Sub BlachaAnalizujTabele(widoki As UtworzWidoki, cutoutFeatures As List(Of RoboCutoutDetector.RoboCutoutFeature3D), oSheet As Sheet, ustawieniaSymboli As SymbolSettings, wynik As KonturResult, ByRef analizatorBlachaRozwinieta As AnalizaTabeliIRzutow)
        ' Krok 3: Analiza tabel dla widoku blachy
        analizatorBlachaRozwinieta = New AnalizaTabeliIRzutow(_inventor, widoki, cutoutFeatures)
        ' Uses the standard LG symbol height and the contour result. The two Nothing arguments
        ' match the part path's call.
        analizatorBlachaRozwinieta.WykonajAnalize(oSheet, ustawieniaSymboli.SymbolInfoLG.Wysokosc, Nothing, Nothing, wynik, True)
    End Sub

    Private Sub BlachaDopasujArkusz(tg As TransientGeometry, analizatorBlachaRozwinieta As AnalizaTabeliIRzutow, widoki As UtworzWidoki, ustawieniaSymboli As SymbolSettings, rodzajSymbolu As TypSymbolu, oSheet As Sheet, ByRef menadzerRozmiaruBlacha As MenadzerRozmiaruArkusza)
        ' Krok 4: Dopasowanie arkusza dla widoku blachy
        menadzerRozmiaruBlacha = New MenadzerRozmiaruArkusza(tg, analizatorBlachaRozwinieta, widoki, ustawieniaSymboli, _inventor, TypSiatki.Siatka1x2, rodzajSymbolu, 0.0)
        menadzerRozmiaruBlacha.Dopasuj(oSheet, rodzajSymbolu)
        widoki.WidokGlowny.ScaleString = menadzerRozmiaruBlacha.Skala

        widoki.PrzesunWidokiNaPozycje("1x2", menadzerRozmiaruBlacha.SrodkiKomorek, menadzerRozmiaruBlacha.WidokiIstnieniaPubliczne, oSheet, widoki.ListaWidokow)
    End Sub

    Private Sub BlachaWymiarujRozwiniecie(oSheet As Sheet, oDrawingDoc As DrawingDocument, widoki As UtworzWidoki, tg As TransientGeometry, analizatorBlachaRozwinieta As AnalizaTabeliIRzutow, menadzerRozmiaruBlacha As MenadzerRozmiaruArkusza)
        ' Krok 5: Dodanie wymiarowania
        WymiarowanieWidokow.Inicjalizuj(_inventor)
        ' Inicjalizuj must run before any WymiarowanieWidokow call; the part path calls it again
        ' in CzescWymiaruj.
        WymiarowanieWidokow.WymiarujBlachaRozwinieta(oSheet, oDrawingDoc, widoki, tg, analizatorBlachaRozwinieta)

        ' The label is centred on the X of the flat-sheet working area; the other numeric
        ' arguments are passed as they are.
        widoki.PrzesunLabelNadWidokiem(widoki.WidokGlowny, tg, menadzerRozmiaruBlacha.Parametry.SrodekPolaRoboczegoBlacha.X, 2.7, 1.0, False)
    End Sub

    Private Sub BlachaWidokiZagiete(widoki As UtworzWidoki, tg As TransientGeometry, menadzerRozmiaruBlacha As MenadzerRozmiaruArkusza)
        ' Krok 6: Tworzenie widoków blachy po gięciu
        widoki.DodajWidokISO("WIDOK1", tg, menadzerRozmiaruBlacha.Parametry.PozycjaWidokuISOBlachaRozwiniecie, Nothing, "ROZWINIECIE", menadzerRozmiaruBlacha.Parametry.TargetWidthISO, menadzerRozmiaruBlacha.Parametry.TargetHeightISO, -1.0)
        widoki.TworzWidokiZagietejBlachy()
    End Sub

    Private Sub BlachaDopasujZagieta(tg As TransientGeometry, analizatorBlachaRozwinieta As AnalizaTabeliIRzutow, widoki As UtworzWidoki, ustawieniaSymboli As SymbolSettings, rodzajSymbolu As TypSymbolu, oSheet As Sheet, ByRef menadzerRozmiaruBlachaZgieta As MenadzerRozmiaruArkusza)
        ' Krok 7: Dopasowanie arkusza dla blachy zgiętej
        menadzerRozmiaruBlachaZgieta = New MenadzerRozmiaruArkusza(tg, analizatorBlachaRozwinieta, widoki, ustawieniaSymboli, _inventor, TypSiatki.Siatka2x2, rodzajSymbolu, 0.0)
        ' A separate fit routine for the bent state. Its scale goes onto the bent view, not the
        ' main flat view.
        menadzerRozmiaruBlachaZgieta.DopasujBlachaZgieta(oSheet)
        widoki.WidokZagiety.ScaleString = menadzerRozmiaruBlachaZgieta.Skala

        widoki.PrzesunWidokiNaPozycje("2x2", menadzerRozmiaruBlachaZgieta.SrodkiKomorek, menadzerRozmiaruBlachaZgieta.WidokiIstnieniaPubliczne, oSheet, widoki.ListaWidokow)
    End Sub

    Private Sub BlachaWymiarujZagieta(oSheet As Sheet, oDrawingDoc As DrawingDocument, widoki As UtworzWidoki, tg As TransientGeometry, menadzerRozmiaruBlacha As MenadzerRozmiaruArkusza, menadzerRozmiaruBlachaZgieta As MenadzerRozmiaruArkusza)
        ' Krok 7: Dodanie wymiarowania
        WymiarowanieWidokow.WymiarujBlachaZgieta(oSheet, oDrawingDoc, widoki, tg)
        ' Labels the bent view using the first manager's bent-area centre, while the grid-aligned
        ' ISO view below uses the second manager.
        widoki.PrzesunLabelNadWidokiem(widoki.WidokZagiety, tg, menadzerRozmiaruBlacha.Parametry.SrodekPolaRoboczegoBlachaZagieta.X, 2.7, 1.0, True)

        widoki.DodajWidokISOZgodnyZSiatka("BLACHA PO GIECIU", tg, menadzerRozmiaruBlachaZgieta, "ZGIETA")
    End Sub

    ''' <summary>
    ''' Each optional table is built only when the analyzer flags it. Hole-table and contour-table
    ''' errors are swallowed, so one failed table does not stop the rest.
    ''' </summary>
    Private Sub BlachaTabele(analizatorBlachaRozwinieta As AnalizaTabeliIRzutow, oSheet As Sheet, widoki As UtworzWidoki, menadzerRozmiaruBlacha As MenadzerRozmiaruArkusza, ustawieniaSymboli As SymbolSettings, tg As TransientGeometry)
        ' Krok 8: Tworzenie tabel
        Dim tworzenieTabelBlacha As New TworzenieTabel(_inventor, analizatorBlachaRozwinieta)
        Dim tabelaOtworow As HoleTable = Nothing
        Dim holeTableKonturWew As HoleTable = Nothing
        If analizatorBlachaRozwinieta.TabelaPotrzebna Then
            Try
                tabelaOtworow = tworzenieTabelBlacha.UtworzTabeleOtworow(oSheet, widoki.WidokGlowny, False, Nothing, Nothing, ustawieniaSymboli.SymbolInfoLG.Wysokosc, widoki)
            Catch : End Try
        End If
        If tabelaOtworow IsNot Nothing Then
            ' When a hole table was created, the contour-table insertion point is recomputed from
            ' it and the sheet's top-left corner; otherwise the manager's existing point is used.
            menadzerRozmiaruBlacha.Parametry.AktualizujPunktWstawieniaKonturu(tworzenieTabelBlacha.ObliczPunktWstawieniaKonturu(tabelaOtworow, menadzerRozmiaruBlacha.Parametry.LeftTopCorner, ustawieniaSymboli.SymbolInfoLG.Wysokosc, tg))
        End If
        If analizatorBlachaRozwinieta.TabelaKonturuPotrzebna Then
            Try
                tworzenieTabelBlacha.DodajWskaznikiOrazTabeleKonturu(oSheet, widoki.WidokGlowny, menadzerRozmiaruBlacha.Parametry.PunktWstawieniaTabeliKonturu, widoki)
            Catch : End Try
        End If
        If analizatorBlachaRozwinieta.TabelaKonturuWewPotrzebna Then
            ' Unlike the two calls above, inner-contour table creation is not wrapped in a Try, so
            ' its exceptions reach Main's Catch.
            holeTableKonturWew = tworzenieTabelBlacha.UtworzTabeleKonturuWew(oSheet, widoki.WidokGlowny, menadzerRozmiaruBlacha.Parametry.PunktWstawieniaTabeliKonturu, ustawieniaSymboli.SymbolInfoLG.Wysokosc, widoki)
        End If
    End Sub

    Private Sub BlachaSymbole(ustawieniaSymboli As SymbolSettings, oDrawingDoc As DrawingDocument, tg As TransientGeometry, rodzajSymbolu As TypSymbolu)
        ' Krok 10: Symbole
        ustawieniaSymboli.WstawSymbole(oDrawingDoc, tg, rodzajSymbolu)

        ' Przeskaluj wszystkie wstawione symbole na poprawny rozmiar
        Try
            ustawieniaSymboli.PrzeskalujWszystkieSymboleUniversal(oDrawingDoc, rodzajSymbolu)
        Catch
        End Try

        ' Przesunięcie symbolu uwagi (LD)
        Try
            ustawieniaSymboli.PrzesunSymbolUwagaUniversal(oDrawingDoc, tg, "LD", rodzajSymbolu)
        Catch
        End Try
    End Sub

    Private Sub BlachaZapisz(ByRef screenFrozen As Boolean, ByRef wynikZapisu As RoboSaver.WynikAktualizacji)
        ' Fit and thaw happen before the save, matching the order used in the part and assembly
        ' paths.
        _inventor.ActiveView.Fit(True)
        If screenFrozen Then
            RoboInventorScreenFreeze.Thaw(_inventor, "RoboDraw final drawing ready")
            screenFrozen = False
        End If
        ' Standardowa procedura zapisu - bezpośrednio na dysk
        wynikZapisu = RoboSaveProxy.ExecuteSave(_inventor, _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath, RoboFolders.DrawingsName, System.Text.RegularExpressions.Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"), System.Text.RegularExpressions.Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))
    End Sub

    ' Kroki części (standardowej lub blachy bez gięć), które Main wykonuje między wywołaniami spinnera.

    Private Function CzescSprawdzBom() As RoboSaver.WynikAktualizacji
        ' Same arguments as the save calls but only checks the BOM. Main reads IsValid, BrakBom
        ' and BrakWBom from the result.
        Return RoboSaveProxy.CheckBomOnly(_inventor, _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath, RoboFolders.DrawingsName, System.Text.RegularExpressions.Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"), System.Text.RegularExpressions.Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))
    End Function

    Private Sub CzescBrylaNaArkusz(oPartDoc As Document, ByRef bodyNaArkusz As SurfaceBody)
        Dim definicjaCzesci As ComponentDefinition = oPartDoc.ComponentDefinition
        ' The largest solid body is used; with no solid body, Nothing is passed on to the shaft
        ' and engraving scans.
        bodyNaArkusz = RoboBodyHelper.GetLargestSolidBody(definicjaCzesci)
    End Sub

    Private Sub CzescWykryjWalki(bodyNaArkusz As SurfaceBody)
        Dim oCylFinder As New ShaftDetector(_inventor)
        ' Scans the body for shafts with the thresholds given here; nothing from the detector is
        ' kept afterwards in this class.
        oCylFinder.AnalyzeBody(bodyNaArkusz, 0.001, 1.0, 0.25, Double.PositiveInfinity)
    End Sub

    Private Sub CzescWykryjGrawery(bodyNaArkusz As SurfaceBody, ByRef detektorGrawerow As GrawerDetector)
        ' A new detector on every call. It scans the body for text faces so cutout detection can
        ' leave them out.
        detektorGrawerow = New GrawerDetector(_inventor)
        detektorGrawerow.ScanBodyForTextFaces(bodyNaArkusz)
    End Sub

    Private Sub CzescPrzygotujKontur(oPartDoc As Document, ByRef detektorGrawerow As GrawerDetector, ByRef cutoutFeatures As List(Of RoboCutoutDetector.RoboCutoutFeature3D), ByRef cutoutsDetected As Boolean, ByRef processor As KonturProcessor)
        ' Tryb automatyczny bez wstępnie wykrytych wycięć: detekcja na modelu.
        If IsAutoStart AndAlso Not cutoutsDetected Then
            ' Auto runs never ran CzescWykryjGrawery, so the detector is built here from the
            ' largest solid body. A failure is logged and detection then runs without the filter.
            If detektorGrawerow Is Nothing Then
                Try
                    Dim cfg As ComponentDefinition = oPartDoc.ComponentDefinition
                    Dim fallbackSolidBody As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(cfg)
                    If fallbackSolidBody IsNot Nothing Then
                        detektorGrawerow = New GrawerDetector(_inventor)
                        detektorGrawerow.ScanBodyForTextFaces(fallbackSolidBody)
                    End If
                Catch ex As Exception
                    RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, "ROBO_CUTOUT_DETECTOR_log.txt", "GRAWER PREPARE FAIL | source=ThisRule_Draw | err=" & ex.Message, DRAW_TIMING_FOLDER)
                End Try
            End If

            cutoutFeatures = WykryjCutoutyRaz(TryCast(oPartDoc, PartDocument), detektorGrawerow)
            cutoutsDetected = True
        End If

        ' The cast assumes a PartDocument; only the part path calls this method.
        processor = New KonturProcessor(CType(oPartDoc, PartDocument), _inventor, IsAutoStart)
    End Sub

    Private Sub CzescWybierzKontur(processor As KonturProcessor, ByRef wynik As KonturResult, ByRef screenFrozen As Boolean)
        wynik = processor.PrzetworzKontury()

        ' Manual RoboDraw: zamrożenie ekranu zaraz po zakończeniu interaktywnego wyboru konturu.
        If Not IsAutoStart Then
            ' Freezes right after the user finishes with the contour, so the rest of manual
            ' generation runs without redrawing. The ByRef flag tells Main a thaw is owed.
            RoboInventorScreenFreeze.Freeze(_inventor, "Manual RoboDraw after contour selection")
            screenFrozen = True
        End If
    End Sub

    Private Sub CzescWykryjCutoutyPoKonturze(oPartDoc As Document, ByRef detektorGrawerow As GrawerDetector, ByRef cutoutFeatures As List(Of RoboCutoutDetector.RoboCutoutFeature3D), ByRef cutoutsDetected As Boolean)
        ' Builds the engraving detector only if the geometry scan did not already do so; failures
        ' are logged under a separate source tag.
        If detektorGrawerow Is Nothing Then
            Try
                Dim cfgManual As ComponentDefinition = oPartDoc.ComponentDefinition
                Dim fallbackSolidBodyManual As SurfaceBody = RoboBodyHelper.GetLargestSolidBody(cfgManual)
                If fallbackSolidBodyManual IsNot Nothing Then
                    detektorGrawerow = New GrawerDetector(_inventor)
                    detektorGrawerow.ScanBodyForTextFaces(fallbackSolidBodyManual)
                End If
            Catch ex As Exception
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, "ROBO_CUTOUT_DETECTOR_log.txt", "GRAWER PREPARE FAIL | source=ThisRule_Draw_manual_after_contour | err=" & ex.Message, DRAW_TIMING_FOLDER)
            End Try
        End If
        ' Replaces the list rather than adding to it, and marks detection done so no later step
        ' repeats it.
        cutoutFeatures = WykryjCutoutyRaz(TryCast(oPartDoc, PartDocument), detektorGrawerow)
        cutoutsDetected = True
    End Sub

    Private Sub CzescOtworzRysunek(ustawieniaSymboli As SymbolSettings, oPartDoc As Document, cutoutFeatures As List(Of RoboCutoutDetector.RoboCutoutFeature3D), ByRef screenFrozen As Boolean, ByRef oDrawingDoc As DrawingDocument, ByRef oSheet As Sheet, ByRef widoki As UtworzWidoki)
        ' Krok 2: Tworzenie dokumentu rysunku z szablonu
        If screenFrozen Then
            RoboInventorScreenFreeze.Thaw(_inventor, "RoboDraw before opening 2D template")
            screenFrozen = False
        End If
        oDrawingDoc = _inventor.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject, _inventor.FileOptions.TemplatesPath & ustawieniaSymboli.Szablon, True)
        oDrawingDoc.Activate()
        oSheet = oDrawingDoc.Sheets(1)
        RoboInventorScreenFreeze.Freeze(_inventor, "RoboDraw 2D generation")
        screenFrozen = True

        ' Krok 3: Tworzenie widoków
        widoki = New UtworzWidoki(_inventor, oSheet, oPartDoc)

        ' Przekazanie wykrytych wycięć
        widoki.DetectedCutouts = cutoutFeatures
    End Sub

    Private Sub CzescTworzWidoki(widoki As UtworzWidoki)
        ' IsAutoStart is forwarded so view creation can follow the run mode.
        widoki.TworzWidoki(IsAutoStart)
    End Sub

    Private Sub CzescAnalizujTabele(widoki As UtworzWidoki, cutoutFeatures As List(Of RoboCutoutDetector.RoboCutoutFeature3D), oSheet As Sheet, ustawieniaSymboli As SymbolSettings, wynik As KonturResult, ByRef analizatorTabel As AnalizaTabeliIRzutow)
        analizatorTabel = New AnalizaTabeliIRzutow(_inventor, widoki, cutoutFeatures)

        ' Same analysis call as the sheet path. The analyzer built here is also the one
        ' CzescKasujWidoki uses to decide which views to delete.
        analizatorTabel.WykonajAnalize(oSheet, ustawieniaSymboli.SymbolInfoLG.Wysokosc, Nothing, Nothing, wynik, True)
    End Sub

    ''' <summary>
    ''' Auxiliary projections must be prepared before AnalizujIKasujWidoki deletes views.
    ''' Preparation errors are swallowed so deletion and cell assignment still run.
    ''' </summary>
    Private Sub CzescKasujWidoki(oDrawingDoc As DrawingDocument, oPartDoc As Document, tg As TransientGeometry, widoki As UtworzWidoki, analizatorTabel As AnalizaTabeliIRzutow)
        ' Dla części bez faktycznych gięć przygotowujemy rzuty pomocnicze przed kasowaniem widoków.
        Try
            Dim partDocPomocnicze As PartDocument = TryCast(oPartDoc, PartDocument)
            ' Only parts without real bends get auxiliary projections; the sheet path never calls
            ' this method.
            If partDocPomocnicze IsNot Nothing AndAlso Not RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(partDocPomocnicze) Then
                widoki.PrzygotujRzutyPomocniczePrzedKasowaniem(oDrawingDoc, partDocPomocnicze, tg, 7.0, 1)
            End If
        Catch
        End Try

        ' KASOWANIE WIDOKÓW i przydział komórek
        widoki.AnalizujIKasujWidoki(analizatorTabel)
        widoki.PrzydzielKomorkiRzutomPomocniczym()
    End Sub

    Private Sub CzescDopasujArkusz(tg As TransientGeometry, analizatorTabel As AnalizaTabeliIRzutow, widoki As UtworzWidoki, ustawieniaSymboli As SymbolSettings, rodzajSymbolu As TypSymbolu, oSheet As Sheet, ByRef menadzerRozmiaru As MenadzerRozmiaruArkusza)
        ' Fits the sheet on a 4x4 grid, then adds the ISO view from the fit's positions and
        ' applies the scale to the main and auxiliary views. Section line dimensions are updated
        ' last, with the factor given here.
        menadzerRozmiaru = New MenadzerRozmiaruArkusza(tg, analizatorTabel, widoki, ustawieniaSymboli, _inventor, TypSiatki.Siatka4x4, rodzajSymbolu, 0.0)
        menadzerRozmiaru.Dopasuj(oSheet, rodzajSymbolu)
        widoki.DodajWidokISO("WIDOK1", tg, menadzerRozmiaru.Parametry.PozycjaWidokuISO, menadzerRozmiaru.Parametry.PozycjaWidokuISO2, "", menadzerRozmiaru.Parametry.TargetWidthISO, menadzerRozmiaru.Parametry.TargetHeightISO, -1.0)
        widoki.WidokGlowny.ScaleString = menadzerRozmiaru.Skala
        widoki.ZastosujSkaleRzutowPomocniczych(menadzerRozmiaru.Skala)
        widoki.AktualizujWymiaryLiniiPrzekrojowAB(0.9)
        widoki.AktualizujWymiaryLiniiPolprzekrojuC(0.9)
    End Sub

    Private Sub CzescWymiaruj(oSheet As Sheet, oDrawingDoc As DrawingDocument, widoki As UtworzWidoki, analizatorTabel As AnalizaTabeliIRzutow, menadzerRozmiaru As MenadzerRozmiaruArkusza, tg As TransientGeometry)
        WymiarowanieWidokow.Inicjalizuj(_inventor)
        ' Synchronizacja etykiet przekrojów
        widoki.SynchronizujEtykietyPrzekrojow(1.7)
        ' Item1 of the shaft tuple decides the branch. The Finally removes hole tables made only
        ' for analysis, even when shaft dimensioning throws.
        If analizatorTabel.WynikWalek.Item1 Then
            Try
                WymiarowanieWidokow.WymiarujWalek(oSheet, oDrawingDoc, widoki, analizatorTabel, menadzerRozmiaru, tg)

            Finally
                ' Tabele utworzone tylko do analizy usuwamy po przetworzeniu wałka
                analizatorTabel.UsunTabeleOtworowTylkoDoAnalizy()
            End Try
        Else
            ' Zwykła część bez wałków
            WymiarowanieWidokow.WymiarujZwyklaCzesc(oSheet, oDrawingDoc, menadzerRozmiaru, widoki, tg, True, analizatorTabel)
        End If
    End Sub

    Private Sub CzescRozmiescWidoki(widoki As UtworzWidoki, menadzerRozmiaru As MenadzerRozmiaruArkusza, oSheet As Sheet)
        widoki.PrzesunWidokiNaPozycje("4x4", menadzerRozmiaru.SrodkiKomorek, menadzerRozmiaru.WidokiIstnieniaPubliczne, oSheet, widoki.ListaWidokow)
    End Sub

    ''' <summary>
    ''' The drawing is updated after the view moves and before the table builder is created, so
    ''' tables read current geometry.
    ''' </summary>
    Private Sub CzescAktualizujRysunek(oDrawingDoc As DrawingDocument, analizatorTabel As AnalizaTabeliIRzutow, ByRef tabele As TworzenieTabel)
        oDrawingDoc.Update2(True)

        ' Krok 10: Tabele
        tabele = New TworzenieTabel(_inventor, analizatorTabel)
    End Sub

    Private Sub CzescTabele(analizatorTabel As AnalizaTabeliIRzutow, tabele As TworzenieTabel, oSheet As Sheet, widoki As UtworzWidoki, menadzerRozmiaru As MenadzerRozmiaruArkusza, ustawieniaSymboli As SymbolSettings, tg As TransientGeometry, ByRef tabelaOtworow As HoleTable, ByRef holeTableKonturWew As HoleTable)
        If analizatorTabel.TabelaPotrzebna Then
            Try
                ' The shaft tuple's three items go straight into hole-table creation, so shaft
                ' parts may get a differently built table.
                tabelaOtworow = tabele.UtworzTabeleOtworow(oSheet, widoki.WidokGlowny, analizatorTabel.WynikWalek.Item1, analizatorTabel.WynikWalek.Item2, analizatorTabel.WynikWalek.Item3, ustawieniaSymboli.SymbolInfoLG.Wysokosc, widoki)
            Catch : End Try
        End If
        If tabelaOtworow IsNot Nothing Then
            ' After a hole table is created, the contour-table insertion point is moved relative
            ' to it. With no hole table, the manager's default point stays.
            menadzerRozmiaru.Parametry.AktualizujPunktWstawieniaKonturu(tabele.ObliczPunktWstawieniaKonturu(tabelaOtworow, menadzerRozmiaru.Parametry.LeftTopCorner, ustawieniaSymboli.SymbolInfoLG.Wysokosc, tg))

        End If
        If analizatorTabel.TabelaKonturuPotrzebna Then
            Try
                tabele.DodajWskaznikiOrazTabeleKonturu(oSheet, widoki.WidokGlowny, menadzerRozmiaru.Parametry.PunktWstawieniaTabeliKonturu, widoki)
            Catch : End Try
        End If
        If analizatorTabel.TabelaKonturuWewPotrzebna Then
            holeTableKonturWew = tabele.UtworzTabeleKonturuWew(oSheet, widoki.WidokGlowny, menadzerRozmiaru.Parametry.PunktWstawieniaTabeliKonturu, ustawieniaSymboli.SymbolInfoLG.Wysokosc, widoki)
        End If
    End Sub

    ''' <summary>
    ''' Runs symbols, scaling, the LD move, fit, thaw, an audit and the save in that order. Only
    ''' symbol insertion and the save itself can send exceptions to Main.
    ''' </summary>
    Private Sub CzescSymboleIZapis(ustawieniaSymboli As SymbolSettings, oDrawingDoc As DrawingDocument, tg As TransientGeometry, rodzajSymbolu As TypSymbolu, ByRef screenFrozen As Boolean, oPartDoc As Document, cutoutFeatures As List(Of RoboCutoutDetector.RoboCutoutFeature3D), ByRef wynikZapisu As RoboSaver.WynikAktualizacji)
        ' Krok 11: Symbole
        ustawieniaSymboli.WstawSymbole(oDrawingDoc, tg, rodzajSymbolu)
        ' Przeskaluj wszystkie wstawione symbole na poprawny rozmiar
        Try
            ustawieniaSymboli.PrzeskalujWszystkieSymboleUniversal(oDrawingDoc, rodzajSymbolu)
        Catch
        End Try

        ' Przesunięcie symbolu uwagi (LD)
        Try
            ustawieniaSymboli.PrzesunSymbolUwagaUniversal(oDrawingDoc, tg, "LD", rodzajSymbolu)
        Catch
        End Try

        ' Krok 12: Zatwierdzenie i zapis rysunku - standardowa procedura zapisu
        _inventor.ActiveView.Fit(True)
        ' The thaw comes before the audit and the save, so screenFrozen is False by the time Main
        ' checks the save result.
        If screenFrozen Then
            RoboInventorScreenFreeze.Thaw(_inventor, "RoboDraw final drawing ready")
            screenFrozen = False
        End If

        ' Kontrola (tylko odczyt i log): brakujące rzuty pomocnicze ścian z otworami.
        Try
            Dim pPart As PartDocument = TryCast(oPartDoc, PartDocument)
            ' The audit only logs missing auxiliary projections of faces with holes, using the
            ' same parameters as the preparation step. Its count is not used afterwards, and any
            ' error is swallowed.
            If pPart IsNot Nothing AndAlso Not RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(pPart) Then
                Dim liczbaBrakujacychRzutow As Integer = RoboAuxiliaryViewAuditHelper.LogujBrakujaceRzutyScianZOtworami(_inventor, oDrawingDoc, pPart, 7.0, 1, False, cutoutFeatures)
            End If
        Catch
        End Try

        wynikZapisu = RoboSaveProxy.ExecuteSave(_inventor, _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath, RoboFolders.DrawingsName, System.Text.RegularExpressions.Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"), System.Text.RegularExpressions.Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";"))
    End Sub

    ''' <summary>
    ''' With a drawing active, the model linked to the first view of the first sheet is opened and
    ''' that drawing is closed and its file deleted from disk, so the run starts without the old
    ''' drawing. Otherwise the active document is used as the model.
    ''' </summary>
    Private Sub PobierzIPodmienModelZRysunku(ByRef oDrawingDoc As DrawingDocument, ByRef oPartDoc As Document)
        If TypeOf _inventor.ActiveDocument Is DrawingDocument Then
            oDrawingDoc = CType(_inventor.ActiveDocument, DrawingDocument)

            ' Spróbuj pobrać model z rysunku
            Dim modelPath As String = GetLinkedModelPath(oDrawingDoc)

            If Not String.IsNullOrEmpty(modelPath) AndAlso System.IO.File.Exists(modelPath) Then
                ' Opened visible, so the model becomes the working document for the checks and
                ' contour steps that follow.
                oPartDoc = _inventor.Documents.Open(modelPath, True)
                Dim drawPath As String = oDrawingDoc.FullFileName
                oDrawingDoc.Close(True)
                ' Deletion happens only when the file exists; the path is read before Close, while
                ' the document object is still valid.
                If System.IO.File.Exists(drawPath) Then System.IO.File.Delete(drawPath)
            Else
                ' With no usable path, only a dialog is shown and oPartDoc stays Nothing, which
                ' the SubType checks in Main then meet.
                MsgBox(Strings.BladModeluNieZnaleziono, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Else
            oPartDoc = _inventor.ActiveDocument
        End If
    End Sub
    ''' <summary>
    ''' Returns the full file name of the document referenced by view 1 on sheet 1. A drawing
    ''' without sheets or views gives an empty string; errors show a dialog and also give an empty
    ''' string.
    ''' </summary>
    Private Function GetLinkedModelPath(oDrawingDoc As DrawingDocument) As String
        Try
            If oDrawingDoc.Sheets.Count > 0 AndAlso oDrawingDoc.Sheets(1).DrawingViews.Count > 0 Then
                Dim view As DrawingView = oDrawingDoc.Sheets(1).DrawingViews(1)
                Dim referencedDoc As Document = view.ReferencedDocumentDescriptor.ReferencedDocument
                Return referencedDoc.FullFileName
            End If
        Catch ex As Exception
            MsgBox("Błąd podczas próby pobrania modelu powiązanego z rysunkiem: " & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Never returns Nothing: a Nothing partDoc, a Nothing detector result or an exception all give
    ''' an empty list. Passing a detector filters engraved text; clearLog is forwarded to the
    ''' detector.
    ''' </summary>
    Private Function WykryjCutoutyRaz(partDoc As PartDocument, detektorGrawerow As GrawerDetector, Optional clearLog As Boolean = True) As List(Of RoboCutoutDetector.RoboCutoutFeature3D)
        Dim wykryteWyciecia As New List(Of RoboCutoutDetector.RoboCutoutFeature3D)

        If partDoc Is Nothing Then Return wykryteWyciecia

        Try
            Dim detected = RoboCutoutDetector.AnalyzePart(_inventor, partDoc, clearLog, False, RoboCutoutDetector.RoboCutoutAnalyzeMode.Auto, False, detektorGrawerow)
            If detected IsNot Nothing Then
                wykryteWyciecia.AddRange(detected)
            End If

            ' Logs whether the engraving filter was used and how many cutouts were found, under
            ' source=ThisRule_Draw.
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, "ROBO_CUTOUT_DETECTOR_log.txt", $"CUTOUT SOURCE | source=ThisRule_Draw | grawerFilter={(detektorGrawerow IsNot Nothing).ToString()} | count={wykryteWyciecia.Count}", DRAW_TIMING_FOLDER)

        Catch ex As Exception
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_DETECTOR_LOG, "ROBO_CUTOUT_DETECTOR_log.txt", $"CUTOUT DETECTOR CALL FAIL | source=ThisRule_Draw | err={ex.Message}", DRAW_TIMING_FOLDER)
        End Try

        Return wykryteWyciecia
    End Function


    ''' <summary>
    ''' Resets step, last stage and both stopwatches, then writes a separator and a START line.
    ''' Reading document details is guarded, so a document that throws still logs "&lt;null&gt;"
    ''' fields.
    ''' </summary>
    Private Sub StartDrawTimingLog(Optional doc As Document = Nothing)
        If Not _drawTimingEnabled Then Exit Sub

        _drawTimingStep = 0
        _drawTimingLastStage = ""
        _drawTimingTotalWatch.Restart()
        _drawTimingStageWatch.Restart()

        Dim docName As String = "<null>"
        Dim docFullName As String = "<null>"
        Dim docType As String = "<null>"

        Try
            If doc IsNot Nothing Then
                docName = doc.DisplayName
                docFullName = doc.FullFileName
                docType = doc.DocumentType.ToString()
            End If
        Catch
        End Try

        Try
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_TIMING_LOG, DRAW_TIMING_LOG, "------------------------------------------------------------ START", DRAW_TIMING_FOLDER)
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_TIMING_LOG, DRAW_TIMING_LOG, $"DRAW TIMING START | auto={IsAutoStart.ToString()} | doc={OneLineTiming(docName)} | type={OneLineTiming(docType)} | full={OneLineTiming(docFullName)}", DRAW_TIMING_FOLDER)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Each call logs the previous and next stage names with stageMs (time since the last call or
    ''' the start) and totalMs, then restarts the stage watch. For example, (3, 16) adds " |
    ''' progress=3/16"; either counter at 0 leaves the progress part out.
    ''' </summary>
    Private Sub LogDrawStage(stageName As String, Optional progressCurrent As Integer = 0, Optional progressTotal As Integer = 0)
        If Not _drawTimingEnabled Then Exit Sub

        Try
            ' Starts the watches if StartDrawTimingLog was skipped, so the times stay meaningful.
            If Not _drawTimingTotalWatch.IsRunning Then _drawTimingTotalWatch.Start()
            If Not _drawTimingStageWatch.IsRunning Then _drawTimingStageWatch.Start()

            _drawTimingStep += 1

            Dim stageElapsedMs As Long = _drawTimingStageWatch.ElapsedMilliseconds
            Dim totalElapsedMs As Long = _drawTimingTotalWatch.ElapsedMilliseconds
            Dim progressText As String = ""

            If progressCurrent > 0 AndAlso progressTotal > 0 Then
                progressText = $" | progress={progressCurrent.ToString(Globalization.CultureInfo.InvariantCulture)}/{progressTotal.ToString(Globalization.CultureInfo.InvariantCulture)}"
            End If

            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_TIMING_LOG, DRAW_TIMING_LOG, $"STAGE | step={_drawTimingStep.ToString(Globalization.CultureInfo.InvariantCulture)} | prev={OneLineTiming(_drawTimingLastStage)} | next={OneLineTiming(stageName)}{progressText} | stageMs={stageElapsedMs.ToString(Globalization.CultureInfo.InvariantCulture)} | totalMs={totalElapsedMs.ToString(Globalization.CultureInfo.InvariantCulture)}", DRAW_TIMING_FOLDER)

            _drawTimingLastStage = stageName
            _drawTimingStageWatch.Restart()
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Writes the END line with the time spent in the last stage and the total time. The message
    ''' part is added only when the message is not blank.
    ''' </summary>
    Private Sub EndDrawTimingLog(Optional success As Boolean = True, Optional message As String = "")
        If Not _drawTimingEnabled Then Exit Sub

        Try
            Dim stageElapsedMs As Long = _drawTimingStageWatch.ElapsedMilliseconds
            Dim totalElapsedMs As Long = _drawTimingTotalWatch.ElapsedMilliseconds

            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_TIMING_LOG, DRAW_TIMING_LOG, $"DRAW TIMING END | success={success.ToString()} | lastStage={OneLineTiming(_drawTimingLastStage)} | lastStageMs={stageElapsedMs.ToString(Globalization.CultureInfo.InvariantCulture)} | totalMs={totalElapsedMs.ToString(Globalization.CultureInfo.InvariantCulture)}{If(String.IsNullOrWhiteSpace(message), "", $" | msg={OneLineTiming(message)}")}", DRAW_TIMING_FOLDER)
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_TIMING_LOG, DRAW_TIMING_LOG, "------------------------------------------------------------ END", DRAW_TIMING_FOLDER)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Turns multi-line text into one log field. Each CR, LF or tab becomes a single space and the
    ''' ends are trimmed, so "a\r\nb\t" becomes "a  b". Nothing gives "".
    ''' </summary>
    Private Function OneLineTiming(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Trim()
    End Function


#Region "SPRAWDZANIE ZAJETOSCI ARKUSZA ZESPOLU"

    ' ====================================================================================
    ' Mapa geometrii arkusza dla rysunku zespołu:
    ' 1. grupa = widok główny + zakres balonów,
    ' 2. przeszkody = tabliczka, listy części i symbole (z odstępem),
    ' 3. najpierw szukamy najbliższej wolnej pozycji i przesuwamy widok,
    ' 4. jeśli grupa nie mieści się na arkuszu - powiększenie arkusza,
    ' 5. na A0 - zmniejszenie skali widoku głównego.
    ' ====================================================================================

    Private Sub SprawdzZajetoscArkuszaZespolu(arkusz As Sheet, mainView As DrawingView, menadzerWidokow As UtworzWidoki, menadzerBalonowZespolu As MenadzerBalonow, ustawieniaSymboli As SymbolSettings, Optional allowSheetUp As Boolean = True, Optional allowScaleDown As Boolean = True)
        ' Without a sheet, a main view or a border there is nothing to measure against, so the
        ' check ends quietly.
        If arkusz Is Nothing OrElse mainView Is Nothing Then Exit Sub
        If arkusz.Border Is Nothing Then Exit Sub

        Dim ramkaArkusza As AssySheetBox = AssyBoxFromRangeBox(arkusz.Border.RangeBox)

        ' Inventor view Top is the upper edge, so the bottom is Top minus Height. All values are
        ' sheet centimetres.
        Dim widokBox As New AssySheetBox With {
            .MinX = mainView.Left,
            .MaxX = mainView.Left + mainView.Width,
            .MinY = mainView.Top - mainView.Height,
            .MaxY = mainView.Top}
        ' AssySheetBox is a structure, so grupa starts as a copy of the view box and the union
        ' returns a new value.
        Dim grupa As AssySheetBox = widokBox

        Dim zakresBalonow As BalloonLayoutBounds = Nothing
        ' Balloon bounds come from the last layout and may be Nothing. With no balloons the group
        ' is just the view box.
        If menadzerBalonowZespolu IsNot Nothing Then zakresBalonow = menadzerBalonowZespolu.LastLayoutBounds
        If zakresBalonow IsNot Nothing Then
            Dim balonyBox As New AssySheetBox With {
                .MinX = zakresBalonow.MinX,
                .MaxX = zakresBalonow.MaxX,
                .MinY = zakresBalonow.MinY,
                .MaxY = zakresBalonow.MaxY}
            grupa = AssyUnion(grupa, balonyBox)
        End If

        ' Obszar dostępny = ramka pomniejszona o margines
        Dim margines As Double = ASSY_FRAME_MARGIN_MM / 10.0
        ' Available area is the frame shrunk by 0.3 cm on each side; for example a frame from X
        ' 1.0 to 41.0 gives 1.3 to 40.7.
        Dim dostepnyObszar As New AssySheetBox()
        dostepnyObszar.MinX = ramkaArkusza.MinX + margines
        dostepnyObszar.MinY = ramkaArkusza.MinY + margines
        dostepnyObszar.MaxX = ramkaArkusza.MaxX - margines
        dostepnyObszar.MaxY = ramkaArkusza.MaxY - margines

        Dim przeszkody As List(Of AssySheetObstacle) = Nothing
        Dim bladMapy As String = ""
        ' If the obstacle map cannot be built, the check stops without moving the view, changing
        ' the sheet or changing the scale; only the reason is logged.
        If Not AssyBuildObstacleMap(arkusz, ustawieniaSymboli, przeszkody, bladMapy) Then
            AssyMapLog("MAP_CONFIG_ERROR | sheet=" & arkusz.Name & " | reason=" & bladMapy)
            Exit Sub
        End If

        Dim przedWObszarze As Boolean = AssyMapInside(grupa, dostepnyObszar)
        Dim poczatkowaKolizja As String = AssyMapCollision(grupa, przeszkody)
        ' The fit state before any action, kept only for logging: inside the available area and
        ' free of obstacles.
        Dim przedMiesciSie As Boolean = przedWObszarze AndAlso poczatkowaKolizja.Length = 0
        AssyMapLog("MAP_BEGIN | format=" & arkusz.Size.ToString() & " | scale=" & mainView.ScaleString & " | group_mm=" & AssyMapBoxText(grupa) & " | available_mm=" & AssyMapBoxText(dostepnyObszar) & " | beforeFits=" & przedMiesciSie.ToString() & " | initialObstacle=" & If(poczatkowaKolizja.Length = 0, "-", poczatkowaKolizja))
        For Each przeszkoda As AssySheetObstacle In przeszkody
            AssyMapLog("MAP_OBSTACLE | name=" & przeszkoda.Name & " | paddedBox_mm=" & AssyMapBoxText(przeszkoda.Bounds))
        Next

        Dim przesuniecieX As Double = 0.0
        Dim przesuniecieY As Double = 0.0
        Dim testowane As Integer = 0
        Dim poprawne As Integer = 0
        Dim przesunieto As Boolean = False
        Dim stoper As Stopwatch = Stopwatch.StartNew()
        ' Returns the smallest shift that puts the group fully inside the area without touching
        ' any padded obstacle; zero shifts mean it already fits.
        Dim znaleziono As Boolean = AssyFindFreePosition(grupa, dostepnyObszar, przeszkody, przesuniecieX, przesuniecieY, testowane, poprawne)
        stoper.Stop()
        AssyMapLog("MAP_SEARCH | found=" & znaleziono.ToString() & " | tested=" & testowane.ToString() & " | valid=" & poprawne.ToString() & " | search_ms=" & stoper.Elapsed.TotalMilliseconds.ToString("0.000", CultureInfo.InvariantCulture) & " | move_mm=(" & AssyMapNumber(przesuniecieX * 10.0) & ";" & AssyMapNumber(przesuniecieY * 10.0) & ")")

        ' Shifts within the tolerance are ignored, so a group that already fits is neither moved
        ' nor updated.
        If znaleziono AndAlso (Math.Abs(przesuniecieX) > ASSY_MAP_EPS_CM OrElse Math.Abs(przesuniecieY) > ASSY_MAP_EPS_CM) Then
            Dim pozycjaPrzed As Point2d = mainView.Position
            ' The view is moved by its centre Position. After Update2, the real displacement is
            ' read back and used to shift the balloon bounds and the group box instead of the
            ' requested values.
            mainView.Position = _inventor.TransientGeometry.CreatePoint2d(pozycjaPrzed.X + przesuniecieX, pozycjaPrzed.Y + przesuniecieY)
            CType(arkusz.Parent, DrawingDocument).Update2(True)
            Dim pozycjaPo As Point2d = mainView.Position
            Dim faktyczneDx As Double = pozycjaPo.X - pozycjaPrzed.X
            Dim faktyczneDy As Double = pozycjaPo.Y - pozycjaPrzed.Y
            If menadzerBalonowZespolu IsNot Nothing Then menadzerBalonowZespolu.PrzesunOstatniZakres(faktyczneDx, faktyczneDy)
            grupa = AssyMoveBox(grupa, faktyczneDx, faktyczneDy)
            przesuniecieX = faktyczneDx
            przesuniecieY = faktyczneDy
            przesunieto = True
        End If

        ' The group box is tested again at its new place; the first obstacle it touches is named
        ' in the log.
        Dim kolizjaKoncowa As String = AssyMapCollision(grupa, przeszkody)
        Dim zablokowane As Boolean = kolizjaKoncowa.Length > 0
        Dim miesciSie As Boolean = AssyMapInside(grupa, dostepnyObszar) AndAlso Not zablokowane
        AssyMapLog("MAP_RESULT | moved=" & przesunieto.ToString() & " | fits=" & miesciSie.ToString() & " | group_mm=" & AssyMapBoxText(grupa) & " | blockedBy=" & If(kolizjaKoncowa.Length = 0, "-", kolizjaKoncowa))

        ' A position was found but the moved group still does not fit, for example when the real
        ' move differed from the request. The check stops instead of enlarging or rescaling.
        If znaleziono AndAlso Not miesciSie Then
            AssyMapLog("MAP_APPLY_FAILED | result=STOP")
            Exit Sub
        End If

        ' Overflow is measured against the frame, not the shrunk area, and is only logged. For
        ' example, a group MinX of 0.5 against a frame MinX of 1.0 gives L:5.0 mm.
        Dim overflowL As Double = Math.Max(0.0, ramkaArkusza.MinX - grupa.MinX)
        Dim overflowB As Double = Math.Max(0.0, ramkaArkusza.MinY - grupa.MinY)
        Dim overflowR As Double = Math.Max(0.0, grupa.MaxX - ramkaArkusza.MaxX)
        Dim overflowT As Double = Math.Max(0.0, grupa.MaxY - ramkaArkusza.MaxY)
        Dim wewnatrz As Boolean = miesciSie

        ' Enlargement is tried only when no move was made and the group still does not fit; that
        ' includes the case where the search found no position at all.
        If Not wewnatrz AndAlso Not przesunieto AndAlso allowSheetUp Then
            ' Powiększenie arkusza
            Dim pozycjaPrzedSheetUp As Point2d = _inventor.TransientGeometry.CreatePoint2d(mainView.Position.X, mainView.Position.Y)
            Dim dokumentRysunku As DrawingDocument = CType(arkusz.Parent, DrawingDocument)
            Dim sheetUp As New ThisRule_SheetUp(_inventor, Nothing)
            ' After enlarging, the view's shift is applied to the balloon bounds and the whole
            ' check runs again on the new sheet. Repeats stop once the group fits, a move
            ' succeeds, or enlargement returns False.
            Dim powiekszono As Boolean = sheetUp.ZwiekszArkuszAutomatycznie(dokumentRysunku)
            If powiekszono Then
                dokumentRysunku.Update2(True)
                Dim dxSheetUp As Double = mainView.Position.X - pozycjaPrzedSheetUp.X
                Dim dySheetUp As Double = mainView.Position.Y - pozycjaPrzedSheetUp.Y
                If menadzerBalonowZespolu IsNot Nothing Then menadzerBalonowZespolu.PrzesunOstatniZakres(dxSheetUp, dySheetUp)
                RoboLog.LogLineToFileIf(RoboLog.ENABLE_ASSY_SHEET_FIT_LOG, "AssySheetFit_log.txt", "SHEET_UP | result=SUCCESS | newFormat=" & arkusz.Size.ToString() & " | viewMove_mm=(" & Format(dxSheetUp * 10.0, "0.0") & "," & Format(dySheetUp * 10.0, "0.0") & ")", DRAW_TIMING_FOLDER)
                SprawdzZajetoscArkuszaZespolu(arkusz, mainView, menadzerWidokow, menadzerBalonowZespolu, ustawieniaSymboli, allowSheetUp, allowScaleDown)
                Exit Sub
            End If

            ' Na A0 nie da się powiększyć arkusza - zmniejszamy skalę
            If Not wewnatrz AndAlso Not przesunieto Then
                ' Scale reduction only on A0. The repeat call passes allowSheetUp False, which
                ' skips this whole block, so at most one scale step is taken and afterwards only a
                ' move can be tried.
                If allowScaleDown AndAlso arkusz.Size = DrawingSheetSizeEnum.kA0DrawingSheetSize Then
                    If TryZmniejszSkaleZespoluNaA0(arkusz, mainView, menadzerWidokow, menadzerBalonowZespolu) Then
                        SprawdzZajetoscArkuszaZespolu(arkusz, mainView, menadzerWidokow, menadzerBalonowZespolu, ustawieniaSymboli, False, allowScaleDown)
                        Exit Sub
                    End If
                End If
            End If

            ' Reached when enlargement failed and no scale step was taken.
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ASSY_SHEET_FIT_LOG, "AssySheetFit_log.txt", "SHEET_UP | result=FAILED_OR_A0 | format=" & arkusz.Size.ToString(), DRAW_TIMING_FOLDER)
        End If

        ' Summary line for every path that does not stop or recurse early, with the move and the
        ' per-side overflow in mm.
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_ASSY_SHEET_FIT_LOG, "AssySheetFit_log.txt", "SHEET_FIT | sheet=" & arkusz.Name & " | format=" & arkusz.Size.ToString() & " | scale=" & mainView.ScaleString & " | balloons=" & If(zakresBalonow Is Nothing, "0", zakresBalonow.Count.ToString()) & " | beforeFitsMap=" & przedMiesciSie.ToString() & " | moved=" & przesunieto.ToString() & " | blockedByObstacle=" & zablokowane.ToString() & " | blockedBy=" & If(String.IsNullOrWhiteSpace(kolizjaKoncowa), "-", kolizjaKoncowa) & " | move_mm=(" & Format(przesuniecieX * 10.0, "0.0") & "," & Format(przesuniecieY * 10.0, "0.0") & ") | inside=" & wewnatrz.ToString() & " | overflow_mm=L:" & Format(overflowL * 10.0, "0.0") & " B:" & Format(overflowB * 10.0, "0.0") & " R:" & Format(overflowR * 10.0, "0.0") & " T:" & Format(overflowT * 10.0, "0.0"), DRAW_TIMING_FOLDER)
    End Sub

    Private Sub AssyMapLog(message As String)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_ASSY_SHEET_FIT_LOG, "AssySheetFit_log.txt", message, DRAW_TIMING_FOLDER)
    End Sub

    Private Function AssyMapNumber(value As Double) As String
        ' At most three decimals with invariant culture, so 12.34567 becomes "12.346" and 5
        ' becomes "5".
        Return value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    Private Function AssyMapBoxText(box As AssySheetBox) As String
        ' Converts cm to mm for the log: a box from (1.5, 2) to (3, 4) cm prints as
        ' "(15;20)-(30;40)".
        Return "(" & AssyMapNumber(box.MinX * 10.0) & ";" & AssyMapNumber(box.MinY * 10.0) & ")-(" & AssyMapNumber(box.MaxX * 10.0) & ";" & AssyMapNumber(box.MaxY * 10.0) & ")"
    End Function

    ''' <summary>
    ''' Containment with tolerance: a box may go past the area by up to 0.000001 cm on any side and
    ''' still count as inside.
    ''' </summary>
    Private Function AssyMapInside(box As AssySheetBox, area As AssySheetBox) As Boolean
        Return box.MinX >= area.MinX - ASSY_MAP_EPS_CM AndAlso box.MinY >= area.MinY - ASSY_MAP_EPS_CM AndAlso box.MaxX <= area.MaxX + ASSY_MAP_EPS_CM AndAlso box.MaxY <= area.MaxY + ASSY_MAP_EPS_CM
    End Function

    ''' <summary>
    ''' Returns the name of the first obstacle whose box truly overlaps, or "" for none. Edges that
    ''' only touch, within the tolerance, are not collisions; for example X 0–5 next to 5–8 is free.
    ''' </summary>
    Private Function AssyMapCollision(box As AssySheetBox, obstacles As List(Of AssySheetObstacle)) As String
        For Each przeszkoda As AssySheetObstacle In obstacles
            Dim granice As AssySheetBox = przeszkoda.Bounds
            If box.MinX < granice.MaxX - ASSY_MAP_EPS_CM AndAlso box.MaxX > granice.MinX + ASSY_MAP_EPS_CM AndAlso box.MinY < granice.MaxY - ASSY_MAP_EPS_CM AndAlso box.MaxY > granice.MinY + ASSY_MAP_EPS_CM Then
                Return przeszkoda.Name
            End If
        Next
        Return ""
    End Function

    Private Sub AssyMapAddObstacle(obstacles As List(Of AssySheetObstacle), obstacleName As String, box As AssySheetBox)
        ' Each obstacle grows 0.3 cm on every side; a box from X 10 to 20 becomes 9.7 to 20.3, so
        ' the moved group keeps that gap.
        Dim odstep As Double = ASSY_OBSTACLE_GAP_MM / 10.0
        obstacles.Add(New AssySheetObstacle With {
            .Name = obstacleName,
            .Bounds = New AssySheetBox With {
                .MinX = box.MinX - odstep,
                .MinY = box.MinY - odstep,
                .MaxX = box.MaxX + odstep,
                .MaxY = box.MaxY + odstep}})
    End Sub

    ''' <summary>
    ''' Builds padded boxes for the title block, every parts list and each of the LD, LG, PD and PG
    ''' symbols that is actually on the sheet. Any failed precondition or missing measurement
    ''' throws, which becomes False plus errorText.
    ''' </summary>
    Private Function AssyBuildObstacleMap(arkusz As Sheet, settings As SymbolSettings, ByRef obstacles As List(Of AssySheetObstacle), ByRef errorText As String) As Boolean
        obstacles = New List(Of AssySheetObstacle)()
        errorText = ""
        Try
            If settings Is Nothing Then Throw New InvalidOperationException("Nie przekazano ustawień symboli.")
            If arkusz.Border Is Nothing Then Throw New InvalidOperationException("Arkusz nie ma ramki.")
            Dim dokumentRysunku As DrawingDocument = CType(arkusz.Parent, DrawingDocument)
            ' ZmierzZakresy needs this sheet to be active, so a different active sheet stops map
            ' building instead of measuring the wrong sheet.
            If dokumentRysunku.ActiveSheet.Name <> arkusz.Name Then Throw New InvalidOperationException("ZmierzZakresy wymaga aktywnego arkusza '" & arkusz.Name & "'.")
            If arkusz.TitleBlock Is Nothing Then Throw New InvalidOperationException("ZmierzZakresy wymaga tabliczki na arkuszu.")

            Dim tabliczka As AssySheetBox = AssyBoxFromRangeBox(arkusz.TitleBlock.RangeBox)
            AssyMapLog("TITLEBLOCK_MEASURE | box_mm=" & AssyMapBoxText(tabliczka) & " | width_mm=" & AssyMapNumber((tabliczka.MaxX - tabliczka.MinX) * 10.0) & " | height_mm=" & AssyMapNumber((tabliczka.MaxY - tabliczka.MinY) * 10.0))
            AssyMapAddObstacle(obstacles, "TitleBlock", tabliczka)

            ' Parts lists are indexed from 1, as in the Inventor collections; each is named with
            ' its index so a collision log shows which one blocked the group.
            For indeks As Integer = 1 To arkusz.PartsLists.Count
                Dim listaCzesci As PartsList = arkusz.PartsLists(indeks)
                AssyMapAddObstacle(obstacles, "PartsList#" & indeks.ToString(), AssyBoxFromRangeBox(listaCzesci.RangeBox))
            Next

            ' Fills settings.ZakresySymboli. It has to run before the per-tag loop below reads
            ' those ranges.
            settings.ZmierzZakresy(dokumentRysunku, _inventor.TransientGeometry, TypSymbolu.Assy)

            ' Names are trimmed and compared ignoring case, so "LD_Symbol " on the sheet matches
            ' "ld_symbol" from the settings.
            Dim wstawioneSymbole As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each symbol As SketchedSymbol In arkusz.SketchedSymbols
                wstawioneSymbole.Add(symbol.Definition.Name.Trim())
            Next

            For Each tag As String In New String() {"LD", "LG", "PD", "PG"}
                Dim nazwaSymbolu As String = settings.PobierzNazweSymbolu(tag, TypSymbolu.Assy)
                ' A tag with no configured name is skipped quietly. A configured symbol that was
                ' not inserted is skipped with a log line instead of becoming an obstacle.
                If String.IsNullOrWhiteSpace(nazwaSymbolu) Then Continue For
                nazwaSymbolu = nazwaSymbolu.Trim()
                If Not wstawioneSymbole.Contains(nazwaSymbolu) Then
                    AssyMapLog("SYMBOL_SETTINGS_SKIP | tag=" & tag & " | name=" & nazwaSymbolu & " | reason=NOT_INSERTED")
                    Continue For
                End If
                Dim zakres As Box2d = Nothing
                ' An inserted symbol with no measured range stops the whole map, because leaving
                ' it out would let the group overlap it.
                If Not settings.ZakresySymboli.TryGetValue(tag, zakres) Then Throw New InvalidOperationException("Brak dodatniej szerokości lub wysokości w settings dla symbolu " & tag & " '" & nazwaSymbolu & "'.")
                Dim symbolBox As AssySheetBox = AssyBoxFromRangeBox(zakres)
                AssyMapLog("SYMBOL_SETTINGS_BOX | tag=" & tag & " | name=" & nazwaSymbolu & " | box_mm=" & AssyMapBoxText(symbolBox))
                AssyMapAddObstacle(obstacles, "Symbol:" & tag & ":" & nazwaSymbolu, symbolBox)
            Next

            Return True
        Catch ex As Exception
            errorText = "Nie udało się zbudować mapy: " & ex.Message
            Return False
        End Try
    End Function

    Private Sub AssyMapAddCoordinate(values As List(Of Double), value As Double, minimum As Double, maximum As Double)
        ' Clamps the value into [minimum, maximum] and adds it only if no existing entry lies
        ' within the tolerance. With range 0–10, both 12 and 10.0000001 become one entry, 10.
        Dim ograniczona As Double = Math.Max(minimum, Math.Min(maximum, value))
        For Each istniejaca As Double In values
            If Math.Abs(istniejaca - ograniczona) <= ASSY_MAP_EPS_CM Then Exit Sub
        Next
        values.Add(ograniczona)
    End Sub

    ''' <summary>
    ''' Finds the shift from a small set of candidate corners instead of a grid. Candidates are the
    ''' current position, the two extremes of each axis, and positions flush against each side of
    ''' every obstacle. Each X/Y pair is tested, and the valid one closest to the start wins.
    ''' </summary>
    Private Function AssyFindFreePosition(content As AssySheetBox, area As AssySheetBox, obstacles As List(Of AssySheetObstacle), ByRef dx As Double, ByRef dy As Double, ByRef tested As Integer, ByRef valid As Integer) As Boolean
        dx = 0.0
        dy = 0.0
        tested = 0
        valid = 0
        Dim szerokosc As Double = content.MaxX - content.MinX
        Dim wysokosc As Double = content.MaxY - content.MinY
        ' A zero or negative size group cannot be placed; False sends the caller on to
        ' enlargement.
        If szerokosc <= 0.0 OrElse wysokosc <= 0.0 Then Return False

        Dim xMin As Double = area.MinX
        ' Valid lower-left corners range from the area minimum up to the maximum minus the group
        ' size. For example an area from 1 to 41 and a width of 50 gives xMax -9, so the search
        ' gives up at once.
        Dim xMax As Double = area.MaxX - szerokosc
        Dim yMin As Double = area.MinY
        Dim yMax As Double = area.MaxY - wysokosc
        If xMax < xMin OrElse yMax < yMin Then Return False

        ' The current position is tested first. If it already fits, dx and dy stay 0 and tested
        ' and valid both report 1.
        tested = 1
        If AssyMapInside(content, area) AndAlso AssyMapCollision(content, obstacles).Length = 0 Then
            valid = 1
            Return True
        End If

        Dim kandydaciX As New List(Of Double)()
        Dim kandydaciY As New List(Of Double)()
        AssyMapAddCoordinate(kandydaciX, content.MinX, xMin, xMax)
        AssyMapAddCoordinate(kandydaciX, xMin, xMin, xMax)
        AssyMapAddCoordinate(kandydaciX, xMax, xMin, xMax)
        AssyMapAddCoordinate(kandydaciY, content.MinY, yMin, yMax)
        AssyMapAddCoordinate(kandydaciY, yMin, yMin, yMax)
        AssyMapAddCoordinate(kandydaciY, yMax, yMin, yMax)
        For Each przeszkoda As AssySheetObstacle In obstacles
            Dim granice As AssySheetBox = przeszkoda.Bounds
            ' Candidates just left of and right of each obstacle (MinX minus width, MaxX), and
            ' likewise below and above it. These are the only places where a group can touch an
            ' obstacle without overlapping.
            AssyMapAddCoordinate(kandydaciX, granice.MinX - szerokosc, xMin, xMax)
            AssyMapAddCoordinate(kandydaciX, granice.MaxX, xMin, xMax)
            AssyMapAddCoordinate(kandydaciY, granice.MinY - wysokosc, yMin, yMax)
            AssyMapAddCoordinate(kandydaciY, granice.MaxY, yMin, yMax)
        Next
        ' Sorting fixes the test order. Because only a strictly smaller distance replaces the
        ' best, ties keep the candidate with the smaller X, then the smaller Y.
        kandydaciX.Sort()
        kandydaciY.Sort()

        Dim znaleziono As Boolean = False
        Dim najlepszaOdleglosc As Double = Double.PositiveInfinity
        For Each kandydatX As Double In kandydaciX
            For Each kandydatY As Double In kandydaciY
                tested += 1
                Dim test As New AssySheetBox With {
                    .MinX = kandydatX,
                    .MinY = kandydatY,
                    .MaxX = kandydatX + szerokosc,
                    .MaxY = kandydatY + wysokosc}
                If Not AssyMapInside(test, area) Then Continue For
                If AssyMapCollision(test, obstacles).Length > 0 Then Continue For
                valid += 1
                Dim kandydatDx As Double = kandydatX - content.MinX
                Dim kandydatDy As Double = kandydatY - content.MinY
                ' Squared distance is enough to compare candidates; for example moves of (3, 4)
                ' and (0, 5) both give 25, and the one tested first wins.
                Dim odleglosc As Double = kandydatDx * kandydatDx + kandydatDy * kandydatDy
                If Not znaleziono OrElse odleglosc < najlepszaOdleglosc Then
                    znaleziono = True
                    najlepszaOdleglosc = odleglosc
                    dx = kandydatDx
                    dy = kandydatDy
                End If
            Next
        Next
        Return znaleziono
    End Function

    ''' <summary>
    ''' Copies only the corner coordinates of an API Box2d into the local structure; units stay
    ''' sheet centimetres.
    ''' </summary>
    Private Function AssyBoxFromRangeBox(rangeBox As Box2d) As AssySheetBox
        Return New AssySheetBox With {
            .MinX = rangeBox.MinPoint.X,
            .MinY = rangeBox.MinPoint.Y,
            .MaxX = rangeBox.MaxPoint.X,
            .MaxY = rangeBox.MaxPoint.Y}
    End Function

    ''' <summary>
    ''' Smallest box holding both; for example (0,0)-(2,2) and (1,-1)-(3,1) give (0,-1)-(3,2).
    ''' </summary>
    Private Function AssyUnion(pierwszy As AssySheetBox, drugi As AssySheetBox) As AssySheetBox
        Return New AssySheetBox With {
            .MinX = Math.Min(pierwszy.MinX, drugi.MinX),
            .MinY = Math.Min(pierwszy.MinY, drugi.MinY),
            .MaxX = Math.Max(pierwszy.MaxX, drugi.MaxX),
            .MaxY = Math.Max(pierwszy.MaxY, drugi.MaxY)}
    End Function

    ''' <summary>
    ''' Shifts all four edges by the same amount, keeping the size; used after the view really
    ''' moved.
    ''' </summary>
    Private Function AssyMoveBox(source As AssySheetBox, dx As Double, dy As Double) As AssySheetBox
        Return New AssySheetBox With {
            .MinX = source.MinX + dx,
            .MinY = source.MinY + dy,
            .MaxX = source.MaxX + dx,
            .MaxY = source.MaxY + dy}
    End Function

    ''' <summary>
    ''' Steps the main view down to the next smaller allowed scale and rebuilds the balloons. It
    ''' needs A0, a view manager and a balloon manager; without any of them it returns False without
    ''' changing anything.
    ''' </summary>
    Private Function TryZmniejszSkaleZespoluNaA0(arkusz As Sheet, mainView As DrawingView, menadzerWidokow As UtworzWidoki, menadzerBalonowZespolu As MenadzerBalonow) As Boolean
        If arkusz Is Nothing OrElse mainView Is Nothing Then Return False
        If arkusz.Size <> DrawingSheetSizeEnum.kA0DrawingSheetSize Then Return False
        If menadzerWidokow Is Nothing Then Return False
        If menadzerBalonowZespolu Is Nothing Then Return False

        ' Najbliższa mniejsza dopuszczalna skala
        Dim aktualnaSkala As Double = OdczytajSkaleWidoku(mainView.ScaleString)
        Dim nowaSkala As Double = 0.0
        ' Picks the largest allowed scale strictly below the current one, using a 0.0001 margin.
        ' With allowed values 0.1 and 0.5 and a current 0.2, it gives 0.1.
        For Each dopuszczalnaSkala As Double In ObliczenieSiatki.ListaDopuszczalnychSkal
            If dopuszczalnaSkala < aktualnaSkala - 0.0001 AndAlso dopuszczalnaSkala > nowaSkala Then nowaSkala = dopuszczalnaSkala
        Next

        ' No smaller allowed scale leaves nowaSkala at 0, so this is logged as the minimum scale
        ' and False is returned.
        If nowaSkala <= 0.0 Then
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ASSY_SHEET_FIT_LOG, "AssySheetFit_log.txt", "SCALE_DOWN | result=FAILED_MINIMUM_SCALE | current=" & mainView.ScaleString, DRAW_TIMING_FOLDER)
            Return False
        End If

        Dim staraSkalaTekst As String = mainView.ScaleString
        Dim nowaSkalaTekst As String = SkalaNaTekst(nowaSkala)
        ' Balloons are removed before rescaling and added again after the update, so they are
        ' placed around the resized view and LastLayoutBounds describes the new layout.
        menadzerBalonowZespolu.UsunOstatnioUtworzoneBalony()
        mainView.ScaleString = nowaSkalaTekst
        Dim dokumentRysunku As DrawingDocument = CType(arkusz.Parent, DrawingDocument)
        dokumentRysunku.Update2(True)
        menadzerBalonowZespolu.DodajBalonyDlaWidokuGlownego(dokumentRysunku, menadzerWidokow)
        dokumentRysunku.Update2(True)
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_ASSY_SHEET_FIT_LOG, "AssySheetFit_log.txt", "SCALE_DOWN | result=SUCCESS | old=" & staraSkalaTekst & " | new=" & nowaSkalaTekst & " | format=" & arkusz.Size.ToString(), DRAW_TIMING_FOLDER)
        Return True
    End Function

    ''' <summary>
    ''' Builds a scale-rotation matrix with a translation chosen so the sketch's insertion point
    ''' lands on symbol.Position. With scale 2, no rotation, insertion point (1,1) and position
    ''' (10,5): tx = 10-2 = 8 and ty = 5-2 = 3, so (1,1) maps to (10,5). If no insertion point is
    ''' found, (0,0) is used.
    ''' </summary>
    Private Function AssyCreateSymbolToSheetTransform(symbol As SketchedSymbol, sketch As DrawingSketch) As Matrix2d
        Dim skala As Double = symbol.Scale
        Dim obrot As Double = symbol.Rotation
        Dim pozycja As Point2d = symbol.Position
        ' A NaN, infinite or non-positive scale would give a meaningless matrix, so it throws with
        ' the symbol name instead.
        If Double.IsNaN(skala) OrElse Double.IsInfinity(skala) OrElse skala <= 0.0 Then
            Throw New InvalidOperationException("Nieprawidłowa skala symbolu '" & symbol.Definition.Name & "'.")
        End If

        ' Punkt wstawienia symbolu w jego szkicu
        Dim punktWstawieniaX As Double = 0.0
        Dim punktWstawieniaY As Double = 0.0
        Dim znalezionoPunkt As Boolean = False
        For Each punkt As SketchPoint In sketch.SketchPoints
            If punkt.InsertionPoint Then
                Dim geometria As Point2d = punkt.Geometry
                punktWstawieniaX = geometria.X
                punktWstawieniaY = geometria.Y
                znalezionoPunkt = True
                Exit For
            End If
        Next

        Dim cosObrotu As Double = Math.Cos(obrot)
        Dim sinObrotu As Double = Math.Sin(obrot)
        ' Rotation by obrot radians counter-clockwise multiplied by the uniform scale. At 90° and
        ' scale 1, the point (1,0) maps to (0,1) before translation.
        Dim m11 As Double = skala * cosObrotu
        Dim m12 As Double = -skala * sinObrotu
        Dim m21 As Double = skala * sinObrotu
        Dim m22 As Double = skala * cosObrotu
        Dim tx As Double = pozycja.X - m11 * punktWstawieniaX - m12 * punktWstawieniaY
        Dim ty As Double = pozycja.Y - m21 * punktWstawieniaX - m22 * punktWstawieniaY

        ' The cells are filled row by row as a homogeneous 2D transform; the last row 0, 0, 1
        ' keeps it affine.
        Dim macierz As Matrix2d = _inventor.TransientGeometry.CreateMatrix2d()
        macierz.Cell(1, 1) = m11
        macierz.Cell(1, 2) = m12
        macierz.Cell(1, 3) = tx
        macierz.Cell(2, 1) = m21
        macierz.Cell(2, 2) = m22
        macierz.Cell(2, 3) = ty
        macierz.Cell(3, 1) = 0.0
        macierz.Cell(3, 2) = 0.0
        macierz.Cell(3, 3) = 1.0

        AssyMapLog("SYMBOL_TRANSFORM_MANUAL | name=" & symbol.Definition.Name & " | scale=" & AssyMapNumber(skala) & " | rotation_deg=" & AssyMapNumber(obrot * 180.0 / Math.PI) & " | insertionFound=" & znalezionoPunkt.ToString() & " | insertion_mm=(" & AssyMapNumber(punktWstawieniaX * 10.0) & ";" & AssyMapNumber(punktWstawieniaY * 10.0) & ") | position_mm=(" & AssyMapNumber(pozycja.X * 10.0) & ";" & AssyMapNumber(pozycja.Y * 10.0) & ")")
        Return macierz
    End Function

    ''' <summary>
    ''' Grows result to hold one local box after transformation. All four corners are transformed
    ''' because a rotated box's extremes need not come from its min and max corners. hasBounds False
    ''' means result is still empty and the first corner starts it.
    ''' </summary>
    Private Sub AssyIncludeSymbolBox(localBox As Box2d, toSheet As Matrix2d, ByRef result As AssySheetBox, ByRef hasBounds As Boolean)
        Dim minPunkt As Point2d = localBox.MinPoint
        Dim maxPunkt As Point2d = localBox.MaxPoint
        Dim narozniki As Point2d() = New Point2d() {
            _inventor.TransientGeometry.CreatePoint2d(minPunkt.X, minPunkt.Y),
            _inventor.TransientGeometry.CreatePoint2d(maxPunkt.X, minPunkt.Y),
            _inventor.TransientGeometry.CreatePoint2d(maxPunkt.X, maxPunkt.Y),
            _inventor.TransientGeometry.CreatePoint2d(minPunkt.X, maxPunkt.Y)}
        For Each naroznik As Point2d In narozniki
            naroznik.TransformBy(toSheet)
            If Not hasBounds Then
                result = New AssySheetBox With {
                    .MinX = naroznik.X,
                    .MinY = naroznik.Y,
                    .MaxX = naroznik.X,
                    .MaxY = naroznik.Y}
                hasBounds = True
            Else
                result.MinX = Math.Min(result.MinX, naroznik.X)
                result.MinY = Math.Min(result.MinY, naroznik.Y)
                result.MaxX = Math.Max(result.MaxX, naroznik.X)
                result.MaxY = Math.Max(result.MaxY, naroznik.Y)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads "a:b" text as a/b, so "1:5" gives 0.2 and "2:1" gives 2. Blank text, a count of parts
    ''' other than two, unparsable numbers or a non-positive denominator all give 1.0.
    ''' </summary>
    Private Function OdczytajSkaleWidoku(scaleText As String) As Double
        If String.IsNullOrWhiteSpace(scaleText) Then Return 1.0
        Dim czesci As String() = scaleText.Split(":"c)
        If czesci.Length <> 2 Then Return 1.0
        Dim licznik As Double = 0.0
        Dim mianownik As Double = 0.0
        If Not Double.TryParse(czesci(0).Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, licznik) Then Return 1.0
        If Not Double.TryParse(czesci(1).Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, mianownik) Then Return 1.0
        If mianownik <= 0.0 Then Return 1.0
        Return licznik / mianownik
    End Function

    ''' <summary>
    ''' Builds the inverse text form. 2.0 gives "2:1" and 0.2 gives "1:5"; CInt rounds, so 0.3 gives
    ''' 1/0.3 = 3.33 and "1:3".
    ''' </summary>
    Private Function SkalaNaTekst(scale As Double) As String
        If scale >= 1.0 Then Return CInt(scale).ToString() & ":1"
        Return "1:" & CInt(1.0 / scale).ToString()
    End Function

    ''' <summary>
    ''' Holds the obstacle's name for logs and its box already padded by the obstacle gap.
    ''' </summary>
    Private Class AssySheetObstacle
        Public Name As String
        Public Bounds As AssySheetBox
    End Class

    ''' <summary>
    ''' Value type in sheet centimetres. Assignments copy it, which is why the box helpers return
    ''' new values rather than changing their argument.
    ''' </summary>
    Private Structure AssySheetBox
        Public MinX As Double
        Public MinY As Double
        Public MaxX As Double
        Public MaxY As Double
    End Structure

#End Region
End Class
