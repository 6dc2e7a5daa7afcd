' Analyses a drawing view before layout and decides which tables, projections and sections the
' sheet needs, and how large the tables are. WykonajAnalize first resets the previous results and
' resolves a template binding row. Assemblies get a temporary parts list that is measured and then
' deleted. Parts go through shaft detection, choice of an origin point, cutout point preparation
' and hole table creation. They are then classified as 3D or not, get contour tables where that
' applies, and finally go through projection and section analysis. Results are left in the public
' properties and in shared lists such as SelectedGeometryList, CutoutHoleTablePoints and
' CutoutHoleTableCentermarks.
Imports Inventor
Imports EVTAVO.RoboLog

Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class AnalizaTabeliIRzutow
    ''' <summary>
    ''' Held late-bound; it supplies TransientGeometry for points and is cast to Application for the
    ''' helpers that need a typed instance.
    ''' </summary>
    Private ReadOnly _inventor As Object
    ''' <summary>
    ''' Item1 tells whether a shaft was detected, Item2 is the view to use in that case and Item3 is
    ''' the intent used to place the origin indicator.
    ''' </summary>
    Private _wynikWalek As Tuple(Of Boolean, DrawingView, GeometryIntent, DrawingCurve)
    Private ReadOnly _menadzerWidokow As UtworzWidoki
    Private _activeBindingRow As TemplateBindingRow = Nothing
    ''' <summary>
    ''' Keys are compared case-insensitively; the map is emptied at the start of every analysis and
    ''' again when the internal contour table is switched off.
    ''' </summary>
    Private _InternalContourFeatureByKw As New Dictionary(Of String, RoboCutoutDetector.RoboCutoutFeature3D)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Records whether a list was passed at all, so an empty list can be told apart from Nothing.
    ''' </summary>
    Private ReadOnly _detectedCutoutsProvided As Boolean

    ''' <summary>
    ''' Section-analysis tuning values; in WykonajAnalize only the log folder name is read directly,
    ''' as the target folder of the cutout limit log line.
    ''' </summary>
    Private Const SECTION_SELECTION_CLEARANCE As Double = 0.5
    Private Const SECTION_ZERO_TOLERANCE As Double = 0.0001
    Private Const SECTION_SAME_LANE_TOLERANCE As Double = 0.001
    Private Const SECTION_MAX_SEARCH_NODES As Integer = 20000
    Private Const SECTION_LOG_SEARCH_DETAILS As Boolean = True
    Private Const SECTION_LOG_ROW_DETAILS As Boolean = True
    Private Const SECTION_ANALYSIS_LOG_FILE As String = "SECTION_ANALYSIS_log.txt"
    Private Const SECTION_ANALYSIS_LOG_FOLDER As String = "ROBODRAW"
    Private Const SECTION_WALEK_SKIP_IF_ONLY_ZERO_ZERO As Boolean = True
    Private Const SECTION_WALEK_ZERO_ZERO_USE_HALF_SECTION_C As Boolean = True
    Private Shared ReadOnly SECTION_ZERO_COORDINATE_POLICY As SectionZeroCoordinatePolicy = SectionZeroCoordinatePolicy.AllowZeroCoordinates

    Friend ReadOnly Property InternalContourFeatureByKw As Dictionary(Of String, RoboCutoutDetector.RoboCutoutFeature3D)
        Get
            Return _InternalContourFeatureByKw
        End Get
    End Property

    ''' <summary>
    ''' Reads the user setting on every access, so a changed setting takes effect on the next
    ''' analysis.
    ''' </summary>
    Private ReadOnly Property CzyTabelaKonturuWewWlaczona() As Boolean
        Get
            Return My.Settings.RD_EnableInternalContourTable
        End Get
    End Property

    Private ReadOnly Property CzySlotyWTabeliOtworowWlaczone() As Boolean
        Get
            Return My.Settings.RD_EnableSlotHoleTable
        End Get
    End Property

    Property TabelaPotrzebna As Boolean
    ''' <summary>
    ''' True only when the cutout point count exceeds the limit and the part has no native holes,
    ''' meaning the whole hole table is skipped.
    ''' </summary>
    Property TabelaOtworowPominietaPrzezLimit As Boolean = False
    ''' <summary>
    ''' Table sizes are RangeBox extents in sheet units; they are zero whenever the matching table
    ''' is not needed.
    ''' </summary>
    Property SzerokoscTabeli As Double
    Property WysokoscTabeli As Double
    Property TabelaOtworowZAnalizy As HoleTable
    Property TabelaOtworowTylkoDoAnalizy As Boolean = False
    Property TabelaKonturuZAnalizy As HoleTable
    Property TabelaKonturuWewZAnalizy As HoleTable
    Property TabelaKonturuPotrzebna As Boolean
    Property SzerokoscTabeliKonturu As Double
    Property WysokoscTabeliKonturu As Double
    Property TabelaKonturuWewPotrzebna As Boolean
    Property SzerokoscTabeliKonturuWew As Double
    Property WysokoscTabeliKonturuWew As Double
    ''' <summary>
    ''' Lower-left corner of the hole table; without a table it is the sheet border's left X at the
    ''' border top minus wysokoscSymLG.
    ''' </summary>
    Property PunktLewyDolny As Point2d
    Property RzutAPotrzebny As Boolean
    Property RzutBPotrzebny As Boolean
    Property PrzekrojeUtworzoneWAnalizie As Boolean = False
    Property ListaWidokow As List(Of String)
    Property ListaWidokowWalek As List(Of String)
    Property SelectedGeometryList As New List(Of GeometryIntent)
    Property SelectedImpossibleGeometryList As New List(Of GeometryIntent)
    Property CentermarksKonturu As New List(Of Centermark)
    Property Is3D As Boolean
    Public ReadOnly Property WynikWalek() As Tuple(Of Boolean, DrawingView, GeometryIntent, DrawingCurve)
        Get
            Return _wynikWalek
        End Get
    End Property
    Public ReadOnly Property MenadzerWidokow As UtworzWidoki
        Get
            Return _menadzerWidokow
        End Get
    End Property
    Friend ReadOnly Property DetectedCutouts As New List(Of RoboCutoutDetector.RoboCutoutFeature3D)

    ''' <summary>
    ''' Copies the supplied cutout list into DetectedCutouts, so later changes to the caller's list
    ''' do not affect this instance.
    ''' </summary>
    Public Sub New(inventorApp As Object, menadzer As UtworzWidoki, Optional detectedCutoutList As List(Of RoboCutoutDetector.RoboCutoutFeature3D) = Nothing)
        _inventor = inventorApp
        _menadzerWidokow = menadzer
        _detectedCutoutsProvided = (detectedCutoutList IsNot Nothing)

        If detectedCutoutList IsNot Nothing Then
            DetectedCutouts.AddRange(detectedCutoutList)
        End If
    End Sub

    ''' <summary>
    ''' Runs one full analysis for a view, which defaults to the main view; the results are left in
    ''' the properties. If usunIndicator is true, the origin indicator created during placement is
    ''' removed at the end.
    ''' </summary>
    Public Sub WykonajAnalize(oSheet As Sheet, wysokoscSymLG As Double, Optional oWidokWej As DrawingView = Nothing, Optional listaWidokowWejscie As List(Of String) = Nothing, Optional konturResult As KonturResult = Nothing, Optional usunIndicator As Boolean = True)
        ' Falls back to the view manager's list only when no list is passed.
        ListaWidokow = If(listaWidokowWejscie, _menadzerWidokow.ListaWidokow)

        Dim oWidokP As DrawingView = If(oWidokWej, _menadzerWidokow.WidokGlowny)
        ' Exits before the reset block, so results from any earlier run stay untouched when there
        ' is no view.
        If oWidokP Is Nothing Then
            Exit Sub
        End If

        ' Clears every per-run result so a branch that does not set a value cannot leak one from a
        ' previous call.
        TabelaOtworowZAnalizy = Nothing
        TabelaOtworowPominietaPrzezLimit = False
        TabelaKonturuZAnalizy = Nothing
        TabelaKonturuWewZAnalizy = Nothing
        PrzekrojeUtworzoneWAnalizie = False
        TabelaOtworowTylkoDoAnalizy = False
        InternalContourFeatureByKw.Clear()
        Dim oInvApp As Application = TryCast(_inventor, Application)
        ' The binding row is resolved once per run and is later passed only to the cutout-only
        ' hole table builder.
        _activeBindingRow = TemplateBindingResolver.ResolveForInventor(oInvApp)
        Dim oDoc As Object = oWidokP.ReferencedDocumentDescriptor.ReferencedDocument

        ' Select Case True takes the first Case whose TypeOf test holds, so every non-assembly
        ' document falls into Case Else.
        Select Case True
            Case TypeOf oDoc Is AssemblyDocument

                Try
                    Dim mPunkt As Point2d = _inventor.TransientGeometry.CreatePoint2d(oWidokP.Left, oWidokP.Top)
                    ' The parts list exists only to be measured. For example, a RangeBox from
                    ' (10,20) to (60,35) gives a width of 50 and a height of 15, after which the
                    ' list is deleted.
                    Dim partslist As PartsList = UtworzPartsListJakDocelowa(oSheet, oWidokP, mPunkt, True)
                    TabelaPotrzebna = True
                    SzerokoscTabeli = partslist.RangeBox.MaxPoint.X - partslist.RangeBox.MinPoint.X
                    WysokoscTabeli = partslist.RangeBox.MaxPoint.Y - partslist.RangeBox.MinPoint.Y
                    partslist.Delete()
                Catch
                    TabelaPotrzebna = False
                    SzerokoscTabeli = 0
                    WysokoscTabeli = 0
                End Try
            Case Else

                ' These are the view names searched for a shaft.
                ListaWidokowWalek = New List(Of String) From {"WIDOK1", "WIDOK PRAWY", "WIDOK LEWY"}
                Dim oPartDoc As PartDocument = TryCast(oDoc, PartDocument)
                Dim czySheetMetal As Boolean = (oPartDoc IsNot Nothing AndAlso RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(oPartDoc))

                ' Sheet metal with real bends is never treated as a shaft, so the tuple is forced
                ' to False without running the check.
                If czySheetMetal Then
                    _wynikWalek = Tuple.Create(Of Boolean, DrawingView, GeometryIntent, DrawingCurve)(False, Nothing, Nothing, Nothing)
                Else
                    _wynikWalek = SprawdzWalek(ListaWidokowWalek)
                End If


                Dim listaGeo As New List(Of GeometryIntent)
                ' Intents are collected from the original view, before a possible switch to the
                ' shaft view, so the native hole check below uses this view's geometry.
                GeometriaHelper.CreateIntentList(oSheet, oWidokP, listaGeo, _menadzerWidokow.SectionSketches)
                Dim mPunkt As Point2d
                ' For a shaft, later steps work on the shaft view and take the origin from the
                ' shaft intent instead of the collected geometry.
                If _wynikWalek.Item1 = True Then
                    oWidokP = _wynikWalek.Item2
                    mPunkt = UstawWskaźnikPoczątkuWalek(oWidokP, _wynikWalek.Item3)
                Else
                    mPunkt = UstawWskaźnikPoczątku(oSheet, oWidokP, listaGeo)
                End If
                Dim czyNatywneOtwory As Boolean = GeometriaHelper.CzyZawieraOtwor(listaGeo)
                Dim hasSlotPoints As Boolean = PrzygotujSlotyDoTabeliOtworow(oSheet, oWidokP, mPunkt, True, False)
                Dim oPartCompDef As PartComponentDefinition
                If hasSlotPoints Then
                    Dim countedCutoutHoles As Integer = 0
                    ' When the cutout points exceed the limit, their points and centermarks are
                    ' discarded.
                    Dim skipCutoutCentermarks As Boolean = RoboCutoutHoleTableAdapter.ExceedsCutoutTablePointLimit(oInvApp, oSheet, oWidokP, mPunkt, czyNatywneOtwory,
                                                                                                                            CutoutHoleTablePoints, countedCutoutHoles)

                    ' With native holes present, exceeding the limit only drops the cutout
                    ' centermarks and the table is still built from native holes; with no native
                    ' holes, the whole table is skipped.
                    TabelaOtworowPominietaPrzezLimit = skipCutoutCentermarks AndAlso (Not czyNatywneOtwory)
                    RoboLog.LogLineToFileIf(RoboLog.ENABLE_CUTOUT_TABLE_LOG, "ROBO_CUTOUT_HOLE_TABLE_ADAPTER_log.txt",
                "CUTOUT TABLE LIMIT | nativeHolesPresent=" & czyNatywneOtwory.ToString() &
                " | skipCentermarks=" & skipCutoutCentermarks.ToString() &
                " | skipEntireTable=" & TabelaOtworowPominietaPrzezLimit.ToString() &
                " | counted=" & countedCutoutHoles.ToString() &
                " | limit=" & (130).ToString(),
                SECTION_ANALYSIS_LOG_FOLDER)

                    If skipCutoutCentermarks Then
                        hasSlotPoints = False
                        CutoutHoleTablePoints.Clear()
                        CutoutHoleTableCentermarks.Clear()
                    Else
                        Dim szczegolySlot As New RoboCutoutHoleTableAdapter.Options() With {
                    .ClearLog = False
                }
                        Dim centermarksSlot As List(Of RoboCutoutHoleTableAdapter.CutoutHoleTableCentermarkBinding) = RoboCutoutHoleTableAdapter.CreateCentermarksForCutoutPoints(oInvApp, oSheet, oWidokP,
                                                                                          CutoutHoleTablePoints, szczegolySlot)

                        CutoutHoleTableCentermarks.AddRange(centermarksSlot)
                        ' Recomputed after the centermarks are added, so it reflects whether
                        ' usable cutout points actually remain.
                        hasSlotPoints = MaPunktySlotowDoTabeli
                    End If
                End If

                ' Native holes with cutout points give a mixed table, native holes alone use the
                ' helper table, and cutout points alone give a cutout-only table; with neither, no
                ' table is built.
                If TabelaOtworowPominietaPrzezLimit = False AndAlso (czyNatywneOtwory OrElse hasSlotPoints) Then
                    Dim nowaTabelaOtworowowa As HoleTable = Nothing

                    Try
                        If czyNatywneOtwory Then
                            If MaPunktySlotowDoTabeli Then
                                nowaTabelaOtworowowa = RoboCutoutHoleTableAdapter.CreateMixedHoleTableBatch(oInvApp, oSheet, oWidokP, CutoutHoleTableCentermarks, mPunkt, Nothing)
                            Else
                                nowaTabelaOtworowowa = LorbetorHoleTableHelper.UtworzTabeleOtworow(oInvApp, oSheet, oWidokP, mPunkt, True, True)
                            End If
                        Else
                            If MaPunktySlotowDoTabeli Then
                                nowaTabelaOtworowowa = RoboCutoutHoleTableAdapter.CreateCutoutOnlyHoleTable(oInvApp, oSheet, CutoutHoleTableCentermarks, mPunkt, _activeBindingRow, Nothing)
                            End If
                        End If

                        ' A table with zero rows is deleted, with any delete error ignored, and is
                        ' treated as if no table had been created.
                        If nowaTabelaOtworowowa IsNot Nothing AndAlso nowaTabelaOtworowowa.HoleTableRows.Count = 0 Then
                            Try
                                nowaTabelaOtworowowa.Delete()
                            Catch
                            End Try
                            nowaTabelaOtworowowa = Nothing
                        End If

                        If nowaTabelaOtworowowa Is Nothing Then
                            TabelaPotrzebna = False
                            SzerokoscTabeli = 0
                            WysokoscTabeli = 0
                            PunktLewyDolny = _inventor.TransientGeometry.CreatePoint2d(oSheet.Border.RangeBox.MinPoint.X,
                                                                                       oSheet.Border.RangeBox.MaxPoint.Y - wysokoscSymLG)
                        Else
                            TabelaPotrzebna = True
                            SzerokoscTabeli = nowaTabelaOtworowowa.RangeBox.MaxPoint.X - nowaTabelaOtworowowa.RangeBox.MinPoint.X
                            WysokoscTabeli = nowaTabelaOtworowowa.RangeBox.MaxPoint.Y - nowaTabelaOtworowowa.RangeBox.MinPoint.Y
                            PunktLewyDolny = _inventor.TransientGeometry.CreatePoint2d(nowaTabelaOtworowowa.RangeBox.MinPoint.X,
                                                                                       nowaTabelaOtworowowa.RangeBox.MinPoint.Y)
                            TabelaOtworowZAnalizy = nowaTabelaOtworowowa
                        End If
                    Finally
                    End Try
                Else
                    TabelaPotrzebna = False
                    SzerokoscTabeli = 0
                    WysokoscTabeli = 0
                    PunktLewyDolny = _inventor.TransientGeometry.CreatePoint2d(oSheet.Border.RangeBox.MinPoint.X,
                                                                               oSheet.Border.RangeBox.MaxPoint.Y - wysokoscSymLG)
                End If


                ' Case Else expects the referenced document to be a part; DirectCast raises
                ' InvalidCastException for any other type.
                oPartCompDef = DirectCast(oDoc, PartDocument).ComponentDefinition
                Is3D = KlasyfikujObrobke(oPartCompDef) = ManufacturingClass._3D
                If Is3D Then
                    ' The UWAGA6 note is written to the drawing's user properties only when the
                    ' part is classified as 3D and the sheet's parent is a drawing document.
                    Dim docd As DrawingDocument = TryCast(oSheet.Parent, DrawingDocument)
                    If docd IsNot Nothing Then
                        Dim docdPropSets As PropertySet = docd.PropertySets.Item("Inventor User Defined Properties")
                        PropertyHelper.UstawPropertyBezpiecznie(docdPropSets, "UWAGA6", "6. Wykonać wg modelu 3D")
                    End If
                End If

                ' 3D parts and shafts get neither contour table, and all contour sizes are set to
                ' zero.
                If Is3D OrElse _wynikWalek.Item1 = True Then
                    TabelaKonturuPotrzebna = False
                    SzerokoscTabeliKonturu = 0
                    WysokoscTabeliKonturu = 0
                    TabelaKonturuWewPotrzebna = False
                    SzerokoscTabeliKonturuWew = 0
                    WysokoscTabeliKonturuWew = 0
                Else
                    Dim wynik As Tuple(Of Boolean, Double, Double) = AnalizujTabeleKonturu(oSheet, oWidokP, konturResult)

                    TabelaKonturuPotrzebna = wynik.Item1
                    SzerokoscTabeliKonturu = wynik.Item2
                    WysokoscTabeliKonturu = wynik.Item3
                    LogSectionIntentState("before AnalizujTabeleKonturuWew", SelectedGeometryList)
                    Dim wynikWew As Tuple(Of Boolean, Double, Double)
                    ' The internal contour table runs only when enabled; otherwise its table and
                    ' feature map are cleared and a zero-size result is used.
                    If CzyTabelaKonturuWewWlaczona Then
                        LogSectionIntentState("before AnalizujTabeleKonturuWew", SelectedGeometryList)
                        wynikWew = AnalizujTabeleKonturuWew(oSheet, oWidokP)
                        LogSectionIntentState("after AnalizujTabeleKonturuWew", SelectedGeometryList)
                    Else
                        TabelaKonturuWewZAnalizy = Nothing
                        InternalContourFeatureByKw.Clear()
                        wynikWew = Tuple.Create(Of Boolean, Double, Double)(False, 0.0R, 0.0R)
                    End If

                    TabelaKonturuWewPotrzebna = wynikWew.Item1
                    SzerokoscTabeliKonturuWew = wynikWew.Item2
                    WysokoscTabeliKonturuWew = wynikWew.Item3
                End If

                ' Bent sheet metal skips projection and section analysis entirely, so the sections
                ' are only blocked.
                If czySheetMetal Then
                    ' Dla blachy gnietej zakazujemy przekrojow.
                    ZablokujPrzekrojeDlaSheetMetal()
                Else
                    ' Receives the hole table and the internal contour table from this run, either
                    ' of which may be Nothing.
                    AnalizujRzuty(oSheet, TabelaOtworowZAnalizy, TabelaKonturuWewZAnalizy)

                    ' Sections are created only after AnalizujRzuty has decided the projections,
                    ' and the shaft's central table is marked afterwards.
                    UtworzPrzekrojeWAnalizieJesliPotrzebne()
                    OznaczCentralnaTabeleWalkaJakoTylkoDoAnalizy(oSheet, wysokoscSymLG)
                End If
                LogSectionIntentState("after final AnalizujRzuty", SelectedGeometryList)
                ' oWidokP may be the shaft view at this point, so the indicator is removed from
                ' whichever view the origin was placed on.
                If usunIndicator AndAlso oWidokP.HasOriginIndicator Then
                    Try
                        oWidokP.OriginIndicator.Delete()
                    Catch
                    End Try
                End If
        End Select

    End Sub

End Class
