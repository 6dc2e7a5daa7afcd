' Derives the layout of an Inventor drawing sheet once, in the constructor, from the sheet's
' border and title block, from the symbol heights chosen for a part, sheet-metal or assembly
' drawing, and from the sizes of optional side tables. The results are read-only values: margins,
' the free working area and its centres (whole, flat-pattern half and bent half), insertion points
' for the parts list and contour table, and one or two positions for isometric views inside the
' title-block band. Only the contour table point can change afterwards, through
' AktualizujPunktWstawieniaKonturu. All lengths are in the sheet's own units.
Imports Inventor

Public Class ParametryArkusza

    ''' <summary>
    ''' Horizontal margin between the sheet edge and the border; it is also subtracted twice from
    ''' the sheet height, so top and bottom margins are taken to equal it.
    ''' </summary>
    Public ReadOnly Property BorderOffset As Double
    Public ReadOnly Property TitleBlockHeight As Double
    Public ReadOnly Property TitleBlockWidth As Double
    Public ReadOnly Property SzerokoscPolaRoboczego As Double
    Public ReadOnly Property WysokoscPolaRoboczego As Double
    ''' <summary>
    ''' XOffset is the margin plus the widest side table; YOffset is the margin plus the taller of
    ''' the title block and the bottom symbol.
    ''' </summary>
    Public ReadOnly Property XOffset As Double
    Public ReadOnly Property YOffset As Double
    ''' <summary>
    ''' Corners come from the border's range box, not from the paper edges.
    ''' </summary>
    Public ReadOnly Property LeftTopCorner As Point2d
    Public ReadOnly Property RightTopCorner As Point2d
    Public ReadOnly Property ZakresRamki As Box2d
    Public ReadOnly Property CenterPointOfSheet As Point2d

    ''' <summary>
    ''' Stays Nothing when there are no side tables, so PozycjaPartsList then returns Nothing.
    ''' </summary>
    Private ReadOnly PunktWstawieniaPartsList As Point2d
    Public ReadOnly UstawieniaUzytkownika As SymbolSettings

    Public ReadOnly Property PozycjaPartsList As Point2d
        Get
            Return PunktWstawieniaPartsList
        End Get
    End Property

    ''' <summary>
    ''' Set by the constructor and replaceable later through AktualizujPunktWstawieniaKonturu; every
    ''' other layout value is fixed at construction.
    ''' </summary>
    Private _punktWstawieniaTabeliKonturu As Point2d
    Public ReadOnly Property PunktWstawieniaTabeliKonturu As Point2d
        Get
            Return _punktWstawieniaTabeliKonturu
        End Get
    End Property
    ' Nowe wyłącznie dla widoku blachy płaskiej (status "Rozwinięcie")
    Public ReadOnly Property SzerokoscPolaRoboczegoBlacha As Double
    Public ReadOnly Property WysokoscPolaRoboczegoBlacha As Double
    Public ReadOnly Property SzerokoscPolaRoboczegoBlachaZagieta As Double
    Public ReadOnly Property WysokoscPolaRoboczegoBlachaZagieta As Double
    Public ReadOnly Property SrodekPolaRoboczego As Point2d
    Public ReadOnly Property SrodekPolaRoboczegoBlacha As Point2d
    Public ReadOnly Property SrodekPolaRoboczegoBlachaZagieta As Point2d
    ''' <summary>
    ''' TargetWidthISO holds the square side, while TargetHeightISO holds the box height before the
    ''' minimum is taken, so the two differ when width is the limit.
    ''' </summary>
    Public ReadOnly Property TargetWidthISO As Double
    Public ReadOnly Property TargetHeightISO As Double
    Public ReadOnly Property SzerokoscTabeliMax As Double


    ''' <summary>
    ''' PozycjaWidokuISO2 is Nothing when less than 8 units of width are free beside the title
    ''' block.
    ''' </summary>
    Public ReadOnly Property PozycjaWidokuISO As Point2d
    Public ReadOnly Property PozycjaWidokuISO2 As Point2d ' Druga pozycja dla widoku ISO (dla kosy)
    Public ReadOnly Property PozycjaWidokuISOBlachaRozwiniecie As Point2d
    Public ReadOnly Property PozycjaWidokuISOBlachaZagieta As Point2d


    Public Sub New(oSheet As Sheet,
                   tg As TransientGeometry,
                   ustawieniaUzytkownika As SymbolSettings,
                   typSymbolu As TypSymbolu,
                   Optional oHoleTableWidth As Double = 0,
                   Optional szerokoscTabeliKonturu As Double = 0,
                   Optional oHoleTableHeight As Double = 0,
                   Optional szerokoscTabeliKonturuWew As Double = 0,
                   Optional wysokoscTabeliKonturuWew As Double = 0)

        Me.UstawieniaUzytkownika = ustawieniaUzytkownika

        ' --- Wysokość i szerokość bloku tytułowego w zależności od typu symbolu ---
        Dim wysSymbolu As Double
        Dim wysPartsList As Double
        Dim wysPointerListNumerycznie As Double
        Dim szerSymbolu As Double
        ' Each symbol type reads its own LD, LG and PG entries: LD gives the bottom symbol height
        ' and width, LG the band reserved for the parts list, PG the band for the numeric pointer
        ' list; an unknown type reserves nothing.
        Select Case typSymbolu
            Case TypSymbolu.part
                wysSymbolu = ustawieniaUzytkownika.SymbolInfoLD.Wysokosc
                wysPartsList = ustawieniaUzytkownika.SymbolInfoLG.Wysokosc
                wysPointerListNumerycznie = ustawieniaUzytkownika.SymbolInfoPG.Wysokosc
                szerSymbolu = ustawieniaUzytkownika.SymbolInfoLD.Szerokosc
            Case TypSymbolu.Sheet
                wysSymbolu = ustawieniaUzytkownika.SymbolInfoLD_SHEET.Wysokosc
                wysPartsList = ustawieniaUzytkownika.SymbolInfoLG_SHEET.Wysokosc
                wysPointerListNumerycznie = ustawieniaUzytkownika.SymbolInfoPG_SHEET.Wysokosc
                szerSymbolu = ustawieniaUzytkownika.SymbolInfoLD_SHEET.Szerokosc
            Case TypSymbolu.Assy
                wysSymbolu = ustawieniaUzytkownika.SymbolInfoLD_ASSY.Wysokosc
                wysPartsList = ustawieniaUzytkownika.SymbolInfoLG_ASSY.Wysokosc
                wysPointerListNumerycznie = ustawieniaUzytkownika.SymbolInfoPG_ASSY.Wysokosc
                szerSymbolu = ustawieniaUzytkownika.SymbolInfoLD_ASSY.Szerokosc
            Case Else
                wysSymbolu = 0.0
                wysPartsList = 0.0
                wysPointerListNumerycznie = 0.0
                szerSymbolu = 0.0
        End Select

        Dim Obramowanie As Border = oSheet.Border
        Dim TitleBlock As TitleBlock = oSheet.TitleBlock

        ' --- Kalkulacja marginesów, offsetów i pól roboczych ---
        _BorderOffset = (oSheet.Width - (Obramowanie.RangeBox.MaxPoint.X - Obramowanie.RangeBox.MinPoint.X)) / 2

        ' Without a title block, no title-block band is reserved and the symbol height alone sets
        ' the bottom band.
        If TitleBlock IsNot Nothing Then
            _TitleBlockHeight = TitleBlock.RangeBox.MaxPoint.Y - TitleBlock.RangeBox.MinPoint.Y
            _TitleBlockWidth = TitleBlock.RangeBox.MaxPoint.X - TitleBlock.RangeBox.MinPoint.X
        Else
            _TitleBlockHeight = 0.0
            _TitleBlockWidth = 0.0
        End If

        ' The left strip is sized for the widest of the three tables; widths 5, 7 and 3 give 7,
        ' and no tables give 0.
        _SzerokoscTabeliMax = Math.Max(oHoleTableWidth, Math.Max(szerokoscTabeliKonturu, szerokoscTabeliKonturuWew))
        Dim max_wys_TB_And_Symb_TabelaOtwory As Double = Math.Max(Me.TitleBlockHeight, wysSymbolu)
        _XOffset = Me.BorderOffset + _SzerokoscTabeliMax
        _YOffset = Me.BorderOffset + max_wys_TB_And_Symb_TabelaOtwory

        ' --- Współrzędne ramki ---
        _ZakresRamki = Obramowanie.RangeBox

        ' --- Punkty lewego górnego i prawego górnego rogu ramki ---
        Me._LeftTopCorner = tg.CreatePoint2d(Me.ZakresRamki.MinPoint.X, Me.ZakresRamki.MaxPoint.Y)
        Me._RightTopCorner = tg.CreatePoint2d(Me.ZakresRamki.MaxPoint.X, Me.ZakresRamki.MaxPoint.Y)

        ' The contour table sits at the border's top left, below the parts-list band, and also
        ' below the hole table when one is present; top Y 28, hole table height 4 and parts-list
        ' height 2 put it at Y 22.
        If oHoleTableWidth > 0 Then
            _punktWstawieniaTabeliKonturu = tg.CreatePoint2d(Me.LeftTopCorner.X, Me.LeftTopCorner.Y - oHoleTableHeight - wysPartsList)
        Else
            _punktWstawieniaTabeliKonturu = tg.CreatePoint2d(Me.LeftTopCorner.X, Me.LeftTopCorner.Y - wysPartsList)
        End If

        ' --- Kalkulacja dostępnego pola roboczego ---
        _SzerokoscPolaRoboczego = oSheet.Width - 2 * Me.BorderOffset - Me._SzerokoscTabeliMax
        _WysokoscPolaRoboczego = oSheet.Height - 2 * Me.BorderOffset - Math.Max(Me.TitleBlockHeight, wysSymbolu) - Math.Max(wysPointerListNumerycznie, wysPartsList)

        ' Flat-pattern and bent views each get half the width, and each subtracts only its own top
        ' band: the flat pattern only the parts list, the bent view only the pointer list.
        _SzerokoscPolaRoboczegoBlacha = Me.SzerokoscPolaRoboczego / 2
        _WysokoscPolaRoboczegoBlacha = oSheet.Height - 2 * Me.BorderOffset - Math.Max(Me.TitleBlockHeight, wysSymbolu) - wysPartsList

        _SzerokoscPolaRoboczegoBlachaZagieta = Me.SzerokoscPolaRoboczego / 2
        _WysokoscPolaRoboczegoBlachaZagieta = oSheet.Height - 2 * Me.BorderOffset - Math.Max(Me.TitleBlockHeight, wysSymbolu) - wysPointerListNumerycznie

        ' --- Srodki pola roboczego ---
        _SrodekPolaRoboczego = tg.CreatePoint2d(Me.ZakresRamki.MinPoint.X + Me.SzerokoscTabeliMax + Me.SzerokoscPolaRoboczego / 2, Me.ZakresRamki.MinPoint.Y + Math.Max(Me.TitleBlockHeight, wysSymbolu) + Me.WysokoscPolaRoboczego / 2)
        _SrodekPolaRoboczegoBlacha = tg.CreatePoint2d(Me.ZakresRamki.MinPoint.X + Me.SzerokoscTabeliMax + Me.SzerokoscPolaRoboczegoBlacha / 2, Me.ZakresRamki.MinPoint.Y + Math.Max(Me.TitleBlockHeight, wysSymbolu) + Me.WysokoscPolaRoboczegoBlacha / 2)
        _SrodekPolaRoboczegoBlachaZagieta = tg.CreatePoint2d(Me.ZakresRamki.MinPoint.X + Me.SzerokoscTabeliMax + Me.SzerokoscPolaRoboczegoBlacha + Me.SzerokoscPolaRoboczegoBlachaZagieta / 2, Me.ZakresRamki.MinPoint.Y + Math.Max(Me.TitleBlockHeight, wysSymbolu) + Me.WysokoscPolaRoboczegoBlachaZagieta / 2)

        ' --- Kalkulacja pozycji widoku ISO ---
        'pobranie informacji o wymiarach bloku tytułowego 
        ' --- Kalkulacja pozycji widoku ISO (dla kosy po prawej stronie na tych samych współrzędnych Y) ---

        ' 1. Etap 1: Stałe parametry
        Dim isoTitleBlockGapX As Double = 0.5 ' Odstęp od bloku tytułowego
        Dim isoBorderGapX As Double = 0.1 ' Odstęp od krawędzi arkusza
        ' Width left beside the title block and the symbol along the bottom; sheet 42, offset 1,
        ' title block 18 and symbol 10 give 12.
        Dim availableWidthForISO As Double = oSheet.Width - 2 * Me.BorderOffset - Me.TitleBlockWidth - szerSymbolu ' Dostępna szerokość dla dwóch widoków
        Dim availableHeightForISO As Double = Me.TitleBlockHeight
        ' Views fit inside the title-block band with 0.1 clearance at top and bottom; without a
        ' title block this is negative and is clamped to 0 below.
        Dim isoBoxHeight As Double = availableHeightForISO - 2 * isoBorderGapX

        ' 2. Etap 2: Wymiary obydwu kwadratów
        ' Obliczamy dostępną wysokość w ramce dla ISO
        If isoBoxHeight < 0 Then isoBoxHeight = 0

        ' Ustalamy kwadrat o dostępny wysokości (lub szerokości, jeśli jest mniejsza)
        Dim isoBoxSide As Double = Math.Min(availableWidthForISO, isoBoxHeight)

        ' Przechowaj wymiary kwadratu
        _TargetWidthISO = isoBoxSide
        _TargetHeightISO = isoBoxHeight

        ' 3. Etap 3: Wyznaczenie współrzędnych środków kwadratów
        Dim isoBoxCenterY As Double
        ' The box is vertically centred in the title-block band, measured up from the border's
        ' bottom edge.
        isoBoxCenterY = Me.ZakresRamki.MinPoint.Y + isoBorderGapX + isoBoxHeight / 2

        ' Sprawdzam, czy jest możliwość umieszczenia kosy - im większa odległość, tym większa możliwość umieszczenia kosy  podczas 2 pozycji rzutu.
        If availableWidthForISO >= 8 Then
            Dim isoBoxCenterX2 As Double
            Dim isoBoxCenterX1 As Double

            isoBoxCenterX1 = Me.ZakresRamki.MaxPoint.X - Me.TitleBlockWidth - isoTitleBlockGapX - isoBoxSide / 2
            isoBoxCenterX2 = isoBoxCenterX1 - isoBoxSide - isoTitleBlockGapX

            _PozycjaWidokuISO2 = tg.CreatePoint2d(isoBoxCenterX2, isoBoxCenterY)
            _PozycjaWidokuISO = tg.CreatePoint2d(isoBoxCenterX1, isoBoxCenterY)
        Else
            ' Jeśli nie ma miejsca na kosę - pojedynczy widok
            Dim availableSpaceForISO As Double = availableWidthForISO
            ' A single view is centred in the free width and then shifted 0.5 left; the second
            ' position is cleared, so callers must check it for Nothing.
            Dim isoBoxCenterX As Double = Me.ZakresRamki.MaxPoint.X - Me.TitleBlockWidth - availableSpaceForISO / 2 - isoTitleBlockGapX
            _PozycjaWidokuISO = tg.CreatePoint2d(isoBoxCenterX, isoBoxCenterY)
            _PozycjaWidokuISO2 = Nothing
        End If

        ' --- Pozycja widoku ISO dla blachy płaskiej (Rozwinięcie) po prawej stronie  ---
        ' Etap 1: Stałe parametry
        Dim rightEdge As Double = Me.ZakresRamki.MinPoint.X + Me.SzerokoscTabeliMax + Me.SzerokoscPolaRoboczegoBlacha

        ' Etap 2: 1 widok po prawej stronie - korzysta z obliczeń kwadratu z lewej strony

        ' Etap 3: Wyznaczenie współrzędnych środka kwadrata
        Dim isoBoxCenterXRozwiniecie As Double = rightEdge - isoTitleBlockGapX - isoBoxSide / 2
        Dim isoRightOuter As Double = isoBoxCenterXRozwiniecie + isoBoxSide / 2
        Dim zakresTitleBlok As Double = Me.ZakresRamki.MaxPoint.X - Me.TitleBlockWidth
        ' If the square's right side passes the title block's left edge, the view is moved back by
        ' the overlap plus 0.5; an overlap of 1.2 moves the centre left by 1.7.
        Dim overlapRight As Double = isoRightOuter - zakresTitleBlok
        If overlapRight > 0 Then
            isoBoxCenterXRozwiniecie -= overlapRight
            isoBoxCenterXRozwiniecie -= 0.5            ' co najmniej 5mm marginesu
        End If

        _PozycjaWidokuISOBlachaRozwiniecie = tg.CreatePoint2d(isoBoxCenterXRozwiniecie, isoBoxCenterY)


        ' --- Srodek arkusza ---
        _CenterPointOfSheet = tg.CreatePoint2d((Me.ZakresRamki.MinPoint.X + Me.ZakresRamki.MaxPoint.X) / 2, (Me.ZakresRamki.MinPoint.Y + Me.ZakresRamki.MaxPoint.Y) / 2)


        ' --- Punkt wstawienia Parts Listy ---
        If Me.SzerokoscTabeliMax > 0 Then
            PunktWstawieniaPartsList = tg.CreatePoint2d(Me.LeftTopCorner.X + Me.SzerokoscTabeliMax, Me.LeftTopCorner.Y - wysPartsList)
        End If

    End Sub
    ''' <summary>
    ''' Replaces only the contour table point; the working area and the other positions are not
    ''' recalculated.
    ''' </summary>
    Public Sub AktualizujPunktWstawieniaKonturu(nowyPunkt As Point2d)
        Me._punktWstawieniaTabeliKonturu = nowyPunkt
    End Sub

End Class
