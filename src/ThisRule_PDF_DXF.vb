Imports Inventor
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports Color = System.Windows.Media.Color

''' <summary>
''' Eksport PDF, DXF i STP wybranego rysunku złożenia on-fly (bez BatchView).
''' </summary>
Public Class ThisRule_PDF_DXF
    Private ReadOnly _invApp As Inventor.Application
    Private ReadOnly _exporterHelper As ExportHelper
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow()

    Public Sub New(ByVal app As Inventor.Application)
        _invApp = app
        _exporterHelper = New ExportHelper(_invApp)
    End Sub

    ''' <summary>
    ''' Works only on the active drawing. Order: save, PDF, DXF, laser DXF for sheet metal, STEP,
    ''' then copies into the dated folder, which is opened last. Any exception stops the spinner
    ''' with the message.
    ''' </summary>
    Public Sub Start()
        Try
            Dim drawDoc = TryCast(_invApp.ActiveDocument, DrawingDocument)
            If drawDoc Is Nothing Then
                spinnerManager.StartForInventor(_invApp, "Nieprawidłowy typ dokumentu...")
                spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Otwarty dokument nie jest rysunkiem")
                Return
            End If

            spinnerManager.StartForInventor(_invApp, "Analiza rysunku...")
            Dim infoPath = drawDoc.FullFileName

            ' === LORBETOR SAVE ===
            Dim wspPath As String = _invApp.DesignProjectManager.ActiveDesignProject.WorkspacePath
            ' Commas and semicolons in the settings lists are both turned into semicolons, e.g.
            ' "A,B;C" becomes "A;B;C".
            Dim o = RoboSaveProxy.ExecuteSave(
        _invApp,
        wspPath,
        RoboFolders.DrawingsName,
        Regex.Replace(My.Settings.MaterialPropertiesList, "[;,]", ";"), ' materiały z ustawień
        Regex.Replace(My.Settings.AdditionalDrawingSuffixes, "[;,]", ";") ' dodatkowe sufiksy z ustawień
    )

            If Not o.IsValid Then
                spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Błąd LORBETOR SAVE – brak wyniku")
                Return
            End If
            ' ROBO SAVE zapisuje rysunek jako Drawings\<PartNumber>.idw, zamyka oryginał i otwiera kopię:
            ' dalej pracuje się na rysunku, który ROBO SAVE zostawił otwarty.
            drawDoc = CType(_invApp.ActiveDocument, DrawingDocument)
            ' A missing BOM is only a warning. The drawing is reopened from its path, the
            ' reference is replaced, and export goes on.
            If o.BrakBom OrElse o.BrakWBom Then
                spinnerManager.StopForInventor(Color.FromRgb(255, 200, 0), "Brak BOM – kontynuacja mimo ostrzeżenia")
                drawDoc = CType(_invApp.Documents.Open(infoPath, True), DrawingDocument)
            End If

            spinnerManager.UpdateStatus("Eksport PDF / DXF / STP...")
            Dim outMOD_ As String = EksportujPliki(drawDoc, wspPath)
            If outMOD_ Is Nothing Then
                spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Rysunek nie zawiera widoków")
                Return
            End If

            ' === SPINNER OK ===
            spinnerManager.StopForInventor(Color.FromRgb(0, 180, 0), "Zakończono pomyślnie")

            ' otwarcie folderu z eksportem
            Process.Start("explorer.exe", """" & outMOD_ & """")

        Catch ex As Exception
            spinnerManager.StopForInventor(Color.FromRgb(200, 0, 0), "Błąd eksportu: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' PDF, DXF (and laser DXF for sheet metal) and STEP of the drawing, named after its file, copied into
    ''' MODYFIKACJA_<date>; that folder, or Nothing when the first sheet has no views.
    ''' </summary>
    Private Function EksportujPliki(drawDoc As DrawingDocument, wspPath As String) As String
        Dim infoFileName As String = IO.Path.GetFileNameWithoutExtension(drawDoc.FullFileName)
        ' The folder name uses day_month_year with two-digit day and month, so every run on
        ' the same day uses the same folder.
        Dim dateStr As String = DateTime.Now.ToString("dd_MM_yyyy")

        ' === sprawdzenie, czy to rysunek blachy ===
        Dim isSheetMetal As Boolean = RoboLaserAccess.CanExport() AndAlso
                          RoboLaserAccess.IsPartDrawing(drawDoc)

        ' Ścieżki docelowe
        Dim outPDF_ As String = IO.Path.Combine(wspPath, RoboFolders.PdfName)
        Dim outDXF_ As String = IO.Path.Combine(wspPath, RoboFolders.DxfName)
        Dim outSTP_ As String = IO.Path.Combine(wspPath, RoboFolders.StpName)
        Dim outMOD_ As String = IO.Path.Combine(wspPath, "MODYFIKACJA_" & dateStr)

        IO.Directory.CreateDirectory(outPDF_)
        IO.Directory.CreateDirectory(outDXF_)
        IO.Directory.CreateDirectory(outSTP_)
        IO.Directory.CreateDirectory(outMOD_)

        ' --- eksport PDF Sheeta ---
        Dim sheet1 As Sheet = drawDoc.Sheets(1)
        ' Only the first sheet is checked, and the STEP model is also taken from it. The
        ' folders above already exist when this returns.
        If sheet1.DrawingViews.Count = 0 Then Return Nothing
        _exporterHelper.ExportPDF(drawDoc, outPDF_)

        ' --- eksport DXF z widoku ---
        _exporterHelper.ExportDXF_WithIni(drawDoc, outDXF_, infoFileName, "TELDENEX.ini")

        ' --- eksport DXF Laser (blacha) ---
        If isSheetMetal Then
            _exporterHelper.ExportDXF_Laser(drawDoc, outDXF_, infoFileName & "_L")
        End If

        ' --- eksport STP ---
        Dim modelDocu = _exporterHelper.PobierzModelZArkusza(sheet1)
        If modelDocu IsNot Nothing Then
            _exporterHelper.ExportSTP(modelDocu, outSTP_, infoFileName)
        End If

        ' --- kopiowanie plików do folderu MODYFIKACJA ---
        _exporterHelper.CopyIfExists(IO.Path.Combine(outPDF_, infoFileName & ".pdf"), IO.Path.Combine(outMOD_, infoFileName & ".pdf"))
        _exporterHelper.CopyIfExists(IO.Path.Combine(outDXF_, infoFileName & ".dxf"), IO.Path.Combine(outMOD_, infoFileName & ".dxf"))

        ' The laser DXF is copied only under the same condition it was exported.
        If isSheetMetal Then
            _exporterHelper.CopyIfExists(IO.Path.Combine(outDXF_, infoFileName & "_L.dxf"), IO.Path.Combine(outMOD_, infoFileName & "_L.dxf"))
        End If

        _exporterHelper.CopyIfExists(IO.Path.Combine(outSTP_, infoFileName & ".stp"), IO.Path.Combine(outMOD_, infoFileName & ".stp"))

        Return outMOD_
    End Function

End Class
