''' <summary>
''' Nazwy folderów projektu. My.Settings.RoboFolderNamesList trzyma jedną linię na folder:
''' "Klucz;Nazwa" (np. "Drawings;Rysunki"), separator ';' lub ','. Klucze: Drawings, PDF, DXF, STP,
''' Map, Temp, InputData, Input3D, Purchased, Reference. Folder bez linii dostaje nazwę domyślną
''' w języku z My.Settings.Language (rysunki: My.Settings.DrawingFolderName).
''' </summary>
Public Module RoboFolders

    Public ReadOnly Property DrawingsName As String
        Get
            ' A non-blank DrawingFolderName replaces the language default for Drawings, but a
            ' matching line in RoboFolderNamesList still wins over both.
            Dim fallback As String = My.Settings.DrawingFolderName
            If String.IsNullOrWhiteSpace(fallback) Then fallback = DomyslnaNazwa("Drawings", "Rysunki")
            Return PobierzNazwe("Drawings", fallback)
        End Get
    End Property

    Public ReadOnly Property PdfName As String
        Get
            ' PDF, DXF, STP, TEMP and 3D keep the same default whatever the language setting.
            Return PobierzNazwe("PDF", "PDF")
        End Get
    End Property

    Public ReadOnly Property DxfName As String
        Get
            Return PobierzNazwe("DXF", "DXF")
        End Get
    End Property

    Public ReadOnly Property StpName As String
        Get
            Return PobierzNazwe("STP", "STP")
        End Get
    End Property

    Public ReadOnly Property MapName As String
        Get
            Return PobierzNazwe("Map", DomyslnaNazwa("MAP", "MAPA"))
        End Get
    End Property

    Public ReadOnly Property TempName As String
        Get
            Return PobierzNazwe("Temp", "TEMP")
        End Get
    End Property

    Public ReadOnly Property InputDataName As String
        Get
            Return PobierzNazwe("InputData", DomyslnaNazwa("INPUT DATA", "DANE WEJSCIOWE"))
        End Get
    End Property

    Public ReadOnly Property Input3DName As String
        Get
            Return PobierzNazwe("Input3D", "3D")
        End Get
    End Property

    Public ReadOnly Property PurchasedName As String
        Get
            Return PobierzNazwe("Purchased", DomyslnaNazwa("PURCHASED", "KUPNE"))
        End Get
    End Property

    Public ReadOnly Property ReferenceName As String
        Get
            Return PobierzNazwe("Reference", DomyslnaNazwa("REFERENCE", "ODNIESIENIE"))
        End Get
    End Property

    ' Pierwsza linia z pasującym kluczem (bez rozróżniania wielkości liter) i niepustą nazwą wygrywa.
    Private Function PobierzNazwe(klucz As String, domyslna As String) As String
        Dim raw As String = My.Settings.RoboFolderNamesList
        If String.IsNullOrWhiteSpace(raw) Then Return domyslna

        ' vbCrLf is listed before vbLf so a Windows line break is removed whole instead of leaving
        ' a stray carriage return on the name; blank lines are dropped.
        For Each line In raw.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            ' Either separator splits, so "Drawings,Rysunki" works like "Drawings;Rysunki"; a name
            ' holding ';' or ',' is cut there, e.g. "PDF;A,B" gives "A".
            Dim parts = Text.RegularExpressions.Regex.Split(line, "[;,]")
            ' A line whose name is blank is skipped, so a later line for the same key or the
            ' default still applies.
            If parts.Length >= 2 AndAlso parts(0).Trim().Equals(klucz, StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(parts(1)) Then
                Return parts(1).Trim()
            End If
        Next
        Return domyslna
    End Function

    Private Function DomyslnaNazwa(angielska As String, polska As String) As String
        ' Only "en", in any letter case, selects the English name; every other value gives the
        ' Polish one.
        If String.Equals(My.Settings.Language, "en", StringComparison.OrdinalIgnoreCase) Then Return angielska
        Return polska
    End Function
End Module
