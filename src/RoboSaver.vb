' Updates the properties of an Inventor drawing from its referenced model and a BOM workbook, then
' saves it under a name built from the model's part number. The public update methods call the
' steps in a fixed order: refresh copied model iProperties, copy the part number, fill
' material-based fields, move origin indicators, read quantities from Excel, and save. Excel is
' driven through late-bound COM, and each BOM read releases its workbook, sheet and application in
' a Finally block. Results go back to the caller as flags in WynikAktualizacji rather than as
' exceptions.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Inventor
Imports Newtonsoft.Json


Public Class RoboSaver
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _config As SaveConfig

    Public Sub New(app As Inventor.Application, config As SaveConfig)
        _inventor = app
        _config = config
    End Sub


    ''' <summary>
    ''' Full update for part drawings. A missing BOM row or a BOM read failure returns before
    ''' saving, so the drawing is only saved once its quantity fields have been filled.
    ''' </summary>
    Public Function ZaktualizujDaneIZapiszRysunek(doc As DrawingDocument) As WynikAktualizacji
        Dim wynik As New WynikAktualizacji With {.IsValid = True}


        AktualizujWlasciwosciModelu()
        UstawNazweRysunku(doc)
        UstawRodzajOrobkiITwardosc(doc)
        Dim oProps As PropertySet = doc.PropertySets("Inventor User Defined Properties")
        ' The user property ROBO_KEEP_ORIGIN defaults to False when absent, so origin indicators
        ' are repositioned unless the drawing opts out. Any error while moving them is swallowed
        ' and the update continues.
        Dim keepOrigin As Boolean = PropertyHelper.PobierzBooleanPropertyBezpiecznie(oProps, "ROBO_KEEP_ORIGIN", False)
        If Not keepOrigin Then
            Try
                AktualizujOriginIndicatorNaWidokach(doc)
            Catch
            End Try
        End If
        Try
            wynik.BrakWBom = UstawIloscSztuk(doc)
            If wynik.BrakWBom Then Return wynik
        Catch ex As Exception
            wynik.BrakBom = True
            Return wynik
        End Try

        If Not ZapiszRysunek(doc) Then wynik.BladZapisu = True
        Return wynik
    End Function

    ''' <summary>
    ''' Reduced update for assembly drawings. It skips the material fields, origin indicators and
    ''' BOM quantities, and only refreshes properties, copies the part number and saves.
    ''' </summary>
    Public Function ZaktualizujDaneASSY(doc As DrawingDocument) As WynikAktualizacji
        Dim wynik As New WynikAktualizacji With {.IsValid = True}

        AktualizujWlasciwosciModelu()
        UstawNazweRysunku(doc)

        If Not ZapiszRysunek(doc) Then wynik.BladZapisu = True
        Return wynik
    End Function

    ''' <summary>
    ''' Only the first drawing view decides the model. A sheet with no views gives Nothing.
    ''' </summary>
    Public Function PobierzModelZArkusza(sheet As Sheet) As Document
        If sheet.DrawingViews.Count > 0 Then
            Return sheet.DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs an Inventor command by name; Execute2(True) runs it synchronously, so the updated model
    ''' properties are in place before UstawNazweRysunku reads the part number.
    ''' </summary>
    Private Sub AktualizujWlasciwosciModelu()
        Dim ctrlDef As ControlDefinition = _inventor.CommandManager.ControlDefinitions("UpdateCopiedModeliPropertiesCmd")
        ctrlDef.Execute2(True)
    End Sub


    ''' <summary>
    ''' Requires the first sheet to have at least one view, because modelDoc is used without a
    ''' Nothing check. The model's Part Number is written both to the user property NAZWA and to the
    ''' drawing's own Part Number.
    ''' </summary>
    Private Sub UstawNazweRysunku(doc As DrawingDocument)
        Dim sheet As Sheet = doc.Sheets(1)
        Dim modelDoc As Document = PobierzModelZArkusza(sheet)

        Dim partNumber As String = modelDoc.PropertySets("Design Tracking Properties").Item("Part Number").Value
        PropertyHelper.UstawPropertyBezpiecznie(doc.PropertySets("Inventor User Defined Properties"), "NAZWA", partNumber)
        doc.PropertySets("Design Tracking Properties").Item("Part Number").Value = partNumber

        doc.Update()
    End Sub
    Private Sub UstawRodzajOrobkiITwardosc(doc As DrawingDocument)
        Dim sheet As Sheet = doc.Sheets(1)
        Dim oProps As PropertySet = doc.PropertySets("Inventor User Defined Properties")

        Dim obecnaObrobka As String = PropertyHelper.PobierzPropertyBezpiecznie(oProps, "OBROBKA_Z_REKI", "")
        ' A non-blank OBROBKA_Z_REKI leaves OBROBKA and TWARDOSC untouched, so values entered by
        ' hand are never overwritten.
        If Not String.IsNullOrWhiteSpace(obecnaObrobka) Then Exit Sub


        Dim modelDoc As Document = PobierzModelZArkusza(sheet)
        If modelDoc Is Nothing OrElse modelDoc.DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then Exit Sub

        Dim material As Object = CObj(modelDoc).ComponentDefinition.Material.Name
        PropertyHelper.UstawPropertyBezpiecznie(oProps, "MATERIAL", material)

        Dim dane As New List(Of String())
        ' MaterialMapString holds one entry per line, in the form material;value;value, with
        ' either separator. For example, "C45;X,Y" splits into three parts and is kept; a line
        ' with two or four parts is ignored.
        Dim lines = _config.MaterialMapString.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For Each line In lines
            Dim parts = Regex.Split(line, "[;,]") ' obsługuje oba separatory
            If parts.Length = 3 Then
                dane.Add(parts)
            End If
        Next
        Dim ob As String = String.Empty
        Dim tw As String = String.Empty

        If ZnajdzDaneMaterialu(material, dane, ob, tw) Then
            UstawWlasciwosciOrobki(doc, ob, tw)
        Else
            ' Materials not found in the map still get "--" in both fields, so stale values from
            ' an earlier material are replaced.
            UstawWlasciwosciOrobki(doc, "--", "--")
        End If

    End Sub
    Private Sub UstawWlasciwosciOrobki(doc As DrawingDocument, obrobka As String, twardosc As String)
        Dim oProps As PropertySet = doc.PropertySets("Inventor User Defined Properties")

        PropertyHelper.UstawPropertyBezpiecznie(oProps, "OBROBKA", obrobka)
        PropertyHelper.UstawPropertyBezpiecznie(oProps, "TWARDOSC", twardosc)
    End Sub
    ''' <summary>
    ''' The first matching row wins. The comparison ignores case and trims the map side only, so
    ''' spaces around the material name read from the model prevent a match.
    ''' </summary>
    Private Function ZnajdzDaneMaterialu(material As String, dane As List(Of String()), ByRef obrobka As String, ByRef twardosc As String) As Boolean
        For Each wiersz In dane
            If wiersz(0).Trim().Equals(material, StringComparison.OrdinalIgnoreCase) Then
                obrobka = wiersz(1).Trim()
                twardosc = wiersz(2).Trim()
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True when the part number is not in the BOM, after setting SZTUKI to 0. It returns
    ''' False when a row is found or when the first sheet has no model, and it throws when BOM.xls
    ''' or the required columns are missing.
    ''' </summary>
    Private Function UstawIloscSztuk(doc As DrawingDocument) As Boolean
        Dim sheet As Sheet = doc.Sheets(1)
        Dim modelDoc As Document = PobierzModelZArkusza(sheet)
        If modelDoc Is Nothing Then Return False

        Dim bomPath As String = Path.Combine(_config.WorkPath, "BOM.xls")
        If Not File.Exists(bomPath) Then Throw New Exception("Plik BOM nie został znaleziony.")

        Dim excelApp As Object = CreateObject("Excel.Application")
        excelApp.DisplayAlerts = False
        Dim wb As Object = Nothing
        Dim ws As Object = Nothing

        Try
            wb = excelApp.Workbooks.Open(bomPath)

            Try
                ' Any error while searching, including no sheet having both headers, is rethrown
                ' as the single message below.
                ws = ZnajdzArkuszZKolumnami(wb, {"Numer części", "ILOŚĆ"})
                If ws Is Nothing Then Throw New Exception("Nie znaleziono arkusza z wymaganymi kolumnami.")
            Catch
                Throw New Exception("Arkusz 'Arkusz1' nie istnieje w BOM.xls.")
            End Try

            ' The drawing's Part Number is used here; UstawNazweRysunku has already copied it from
            ' the model.
            Dim partNumber As Object = doc.PropertySets("Design Tracking Properties").Item("Part Number").Value
            Dim row As Integer = -1

            Try
                row = LookupRowFromSpreadsheet(ws, "Numer części", 1, partNumber)
            Catch
                Throw New Exception("Nie znaleziono kolumny 'Numer części' w BOM.")
            End Try

            Dim oProps As PropertySet = doc.PropertySets("Inventor User Defined Properties")

            If row = -1 Then
                PropertyHelper.UstawPropertyBezpiecznie(oProps, "SZTUKI", 0)
                Return True
            End If

            Dim val = ParameterValueFromSpreadsheet("ILOŚĆ", 1, row, ws)
            PropertyHelper.UstawPropertyBezpiecznie(oProps, "SZTUKI", val)

            Dim liczba As Integer
            ' Derived counts are written only when the quantity parses as an integer. For example,
            ' ILOŚĆ 3 gives SZTUKI_PC 6 and SZTUKI_PG 27.
            If val IsNot Nothing AndAlso Integer.TryParse(val.ToString(), liczba) Then
                PropertyHelper.UstawPropertyBezpiecznie(oProps, "SZTUKI_PC", liczba * 2)
                PropertyHelper.UstawPropertyBezpiecznie(oProps, "SZTUKI_PG", liczba * 9)
            End If

            Return False
        Finally
            If ws IsNot Nothing Then ZwolnijCom(ws)
            If wb IsNot Nothing Then
                wb.Close(False)
                ZwolnijCom(wb)
            End If
            excelApp.Quit()
            ZwolnijCom(excelApp)
        End Try
    End Function

    ''' <summary>
    ''' Reads the row-1 header text across each sheet's used columns, trimmed and compared without
    ''' case. It returns the first sheet that contains every requested name. Sheets whose cells
    ''' cannot be read are skipped silently.
    ''' </summary>
    Private Function ZnajdzArkuszZKolumnami(wb As Object, nazwyKolumn As String()) As Object
        For Each ws In wb.Sheets
            Try
                Dim existingHeaders = Enumerable.Range(1, ws.UsedRange.Columns.Count).Select(Function(i) ws.Cells(1, i).Text.ToString().Trim()).ToList()
                If nazwyKolumn.All(Function(col) existingHeaders.Contains(col, StringComparer.OrdinalIgnoreCase)) Then
                    Return ws
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves the drawing as WorkPath\FolderRysunkow\&lt;model part number&gt;.idw, creating the
    ''' folder if needed. It returns False if anything after the Creation Time step throws.
    ''' </summary>
    Private Function ZapiszRysunek(doc As DrawingDocument) As Boolean
        Dim sheet As Sheet = doc.Sheets(1)
        Dim modelDoc As Document = PobierzModelZArkusza(sheet)
        Dim folderPath As String = Path.Combine(_config.WorkPath, _config.FolderRysunkow)
        If Not Directory.Exists(folderPath) Then Directory.CreateDirectory(folderPath)

        Dim partNumber As Object = modelDoc.PropertySets("Design Tracking Properties").Item("Part Number").Value
        Dim targetPath As String = Path.Combine(folderPath, partNumber & ".idw")

        Dim fileName As String = Path.GetFileNameWithoutExtension(doc.FullFileName)
        ' Names ending in "-V" or "_V" followed by one or two digits, such as "ABC_V2", keep their
        ' Creation Time. Any other name, including the empty name of a never-saved drawing, gets
        ' the current time.
        If Not Regex.IsMatch(fileName, "[-_]V\d{1,2}$", RegexOptions.IgnoreCase) Then
            doc.PropertySets("Design Tracking Properties").Item("Creation Time").Value = Now
        End If

        Try
            doc.Update()

            ' An empty FullFileName means the drawing has never been saved. This value is passed
            ' to SaveAs as its third argument and decides whether the document is reopened.
            Dim isNewItem = String.IsNullOrWhiteSpace(doc.FullFileName)

            Dim hasSuffix = False
            If Not String.IsNullOrWhiteSpace(_config.AdditionalSuffixes) Then
                Dim suffixes = _config.AdditionalSuffixes.Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' Suffixes come from a comma- or semicolon-separated setting. A file name ending
                ' in any of them, or in _MAP with optional letters and digits, is saved in place
                ' instead of being renamed to the part number.
                hasSuffix = suffixes.Any(Function(sfx) fileName.EndsWith(sfx.Trim(), StringComparison.OrdinalIgnoreCase))
            End If
            If Regex.IsMatch(fileName, "_MAP[A-Z0-9]*$", RegexOptions.IgnoreCase) Then
                hasSuffix = True
            End If

            If Not String.Equals(doc.FullFileName, targetPath, StringComparison.OrdinalIgnoreCase) AndAlso Not hasSuffix Then

                RoboApiSaveHelper.SaveAs(doc, targetPath, Not isNewItem)

                ' A drawing that already had a file is closed and the copy at targetPath is
                ' opened, so the session continues on the renamed file.
                If Not isNewItem Then
                    doc.Close(True)
                    _inventor.Documents.Open(targetPath, True)
                End If
            Else
                RoboApiSaveHelper.Save(doc)
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Match finds the header's column number in titleRow. Rows below the header, up to UsedRange's
    ''' row count, are compared by displayed Text. It returns the first equal row, or -1 if there is
    ''' none. For example, a header in row 1 with the part in row 5 returns 5.
    ''' </summary>
    Private Function LookupRowFromSpreadsheet(sheet As Object, columnName As String, titleRow As Integer, lookupString As String) As Integer
        Dim objExcel = sheet.Application.WorksheetFunction
        Dim param As Object = objExcel.Match(columnName, sheet.Rows(titleRow), 0)
        Dim maxRows As Object = sheet.UsedRange.Rows.Count
        Dim i As Object
        For i = titleRow + 1 To maxRows
            If sheet.Cells(i, param).Text = lookupString Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The column is located by header text, as in LookupRowFromSpreadsheet. An error cell yields
    ''' Nothing, which UstawIloscSztuk writes as SZTUKI and treats as a non-integer.
    ''' </summary>
    Private Function ParameterValueFromSpreadsheet(param As String, titleRow As Integer, row As Long, sheet As Object) As Object
        Dim objExcel = sheet.Application.WorksheetFunction
        Dim paramColumn = objExcel.Match(param, sheet.Rows(titleRow), 0)

        ' Jeżeli komórka zawiera błąd, zwróć Nothing
        If sheet.Application.WorksheetFunction.IsError(sheet.Cells(row, paramColumn)) Then
            Return Nothing
        End If

        ' Próbujemy najpierw pobrać Value, a potem Text
        Try
            Return sheet.Cells(row, paramColumn).Value
        Catch
            Return sheet.Cells(row, paramColumn).Text
        End Try
    End Function

    ''' <summary>
    ''' Checks a model against the BOM without changing anything. Unlike UstawIloscSztuk, it looks
    ''' for BOM.xls in the active project's workspace path and always reads the sheet named Arkusz1.
    ''' </summary>
    Public Function SprawdzObecnoscWBOM(modelDoc As Document) As WynikAktualizacji
        Dim wynik As New WynikAktualizacji With {.IsValid = True}

        Try
            Dim numerCzesci As String = modelDoc.PropertySets("Design Tracking Properties").Item("Part Number").Value

            Dim workspacePath As String = _inventor.DesignProjectManager.ActiveDesignProject.WorkspacePath
            Dim bomPath As String = Path.Combine(workspacePath, "BOM.xls")
            If Not File.Exists(bomPath) Then
                wynik.BrakBom = True
                Return wynik
            End If

            Dim excelApp As Object = CreateObject("Excel.Application")
            excelApp.DisplayAlerts = False

            Dim wb As Object = Nothing
            Dim ws As Object = Nothing

            Try
                wb = excelApp.Workbooks.Open(bomPath)
                ws = wb.Sheets("Arkusz1")
                Dim row As Integer = LookupRowFromSpreadsheet(ws, "Numer części", 1, numerCzesci)
                If row = -1 Then
                    wynik.BrakWBom = True
                End If
            Finally
                If ws IsNot Nothing Then ZwolnijCom(ws)
                If wb IsNot Nothing Then
                    wb.Close(False)
                    ZwolnijCom(wb)
                End If
                excelApp.Quit()
                ZwolnijCom(excelApp)
            End Try
        Catch ex As Exception
            ' Any failure, including a missing Arkusz1 sheet or header, replaces the result with
            ' IsValid False and BrakBom True.
            wynik = New WynikAktualizacji With {.IsValid = False, .BrakBom = True}
        End Try

        Return wynik
    End Function
    ''' <summary>
    ''' Visits every view that has an origin indicator. Shaft-like views get their origin at the
    ''' centre of the largest circle. Other views get it at the lower-left corner of the bounding
    ''' box of their visible sketch intents.
    ''' </summary>
    Private Sub AktualizujOriginIndicatorNaWidokach(doc As DrawingDocument)
        For Each oSheet As Sheet In doc.Sheets
            For Each oView As DrawingView In oSheet.DrawingViews
                If Not oView.HasOriginIndicator Then Continue For

                ' Widoki wałków: punkt początkowy w środku największego okręgu
                Dim result = IsWidokWalek(oView)

                If result.Item1 Then
                    oView.OriginIndicator.Intent = result.Item2
                    oView.OriginIndicator.RelativeX = 0.0
                    oView.OriginIndicator.RelativeY = 0.0
                Else
                    ' Pobierz wszystkie widoczne szkice widoku
                    Dim visibleSketches As List(Of DrawingSketch) = New List(Of DrawingSketch)()
                    For Each oSketch As DrawingSketch In oView.Sketches
                        If oSketch.Visible Then visibleSketches.Add(oSketch)
                    Next

                    ' Utwórz GeometryIntent dla każdego szkicu
                    Dim visibleEdges As List(Of GeometryIntent) = New List(Of GeometryIntent)()
                    ' GeometriaHelper.CreateIntentList fills visibleEdges. The minimum X and Y are
                    ' then taken separately, so the target point can be a corner that lies on no
                    ' geometry.
                    GeometriaHelper.CreateIntentList(oSheet, oView, visibleEdges, visibleSketches)

                    ' Ustal nowy punkt początkowy widoku
                    Dim xMin As Double = Double.MaxValue
                    Dim yMin As Double = Double.MaxValue

                    For Each intent In visibleEdges
                        Dim p = intent.PointOnSheet
                        If p.X < xMin Then xMin = p.X
                        If p.Y < yMin Then yMin = p.Y
                    Next

                    ' Przesuń oOriginIndicator do lewego dolnego rogu tego punktu
                    Dim targetPoint = _inventor.TransientGeometry.CreatePoint2d(xMin, yMin)
                    Dim originPoint = oView.OriginIndicator.Intent.PointOnSheet

                    Dim vector = originPoint.VectorTo(targetPoint)
                    ' The offset is measured in sheet units and divided by the view scale. For
                    ' example, a 3-unit sheet offset in a view at scale 0.5 gives a relative value
                    ' of 6.
                    oView.OriginIndicator.RelativeX = vector.X / oView.Scale
                    oView.OriginIndicator.RelativeY = vector.Y / oView.Scale
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Decides whether a view looks like a round part seen end-on. Among outer-loop circular edges
    ''' with a radius of at most 15 sheet units, it takes the largest circle or arc. It then checks
    ''' that every collected point lies within that radius plus 0.1 of its centre. It returns the
    ''' centre-point intent when the check passes.
    ''' </summary>
    Public Function IsWidokWalek(view As DrawingView) As Tuple(Of Boolean, GeometryIntent)
        Dim sheet = view.Parent
        Dim tgl = _inventor.TransientGeometry
        Dim tolerance = 0.1 ' tolerancja w jednostkach arkusza
        Dim centralPoint As Point2d = Nothing
        Dim maxDistance As Double = 0.0
        Dim found As Boolean = False
        Dim allSheetPoints As New List(Of Point2d)

        Dim resultIntent As GeometryIntent = Nothing

        For Each dCurve As DrawingCurve In view.DrawingCurves()
            If TypeOf dCurve.ModelGeometry IsNot Edge Then Continue For
            Dim evaluator = dCurve.Evaluator2D

            ' Non-circle curves contribute their two end points and their parameter midpoint.
            ' These are the points that must fit inside the chosen circle.
            If dCurve.CurveType <> CurveTypeEnum.kCircleCurve Then
                Dim startPt(1), endPt(1) As Double
                evaluator.GetEndPoints(startPt, endPt)
                allSheetPoints.Add(tgl.CreatePoint2d(startPt(0), startPt(1)))
                allSheetPoints.Add(tgl.CreatePoint2d(endPt(0), endPt(1)))

                Dim minParam, maxParam As Double
                evaluator.GetParamExtents(minParam, maxParam)
                Dim midParam() As Double = {(minParam + maxParam) / 2}

                Dim midPt(1) As Double
                evaluator.GetPointAtParam(midParam, midPt)

                allSheetPoints.Add(tgl.CreatePoint2d(midPt(0), midPt(1)))
            End If


            If dCurve.ProjectedCurveType = Curve2dTypeEnum.kCircleCurve2d OrElse
               dCurve.ProjectedCurveType = Curve2dTypeEnum.kCircularArcCurve2d Then

                Dim edge = CType(dCurve.ModelGeometry, Edge)

                For Each eu As EdgeUse In edge.EdgeUses
                    ' Only the first outer-loop use of an edge is considered, because of Exit For
                    ' below. An over-size circle or arc skips to the next edge use of the same
                    ' edge.
                    If eu.EdgeLoop.IsOuterEdgeLoop Then
                        Dim dCenter = dCurve.CenterPoint
                        Dim dRadius As Double = 0.0

                        If dCenter IsNot Nothing Then
                            If dCurve.CurveType = CurveTypeEnum.kCircleCurve Then
                                Dim box = dCurve.Evaluator2D.RangeBox
                                Dim width = box.MaxPoint.X - box.MinPoint.X
                                Dim height = box.MaxPoint.Y - box.MinPoint.Y
                                ' The radius of a full circle is half the larger side of its 2D
                                ' range box. Its centre and one rim point are also added to the
                                ' points that are checked.
                                dRadius = Math.Max(width, height) / 2

                                If dRadius > 15 Then

                                    Continue For
                                End If
                                allSheetPoints.Add(dCenter)
                                allSheetPoints.Add(tgl.CreatePoint2d(dCenter.X + dRadius, dCenter.Y))
                            ElseIf dCurve.CurveType = CurveTypeEnum.kCircularArcCurve Then
                                Dim foc1 As Point2d = dCurve.MidPoint
                                dRadius = dCenter.DistanceTo(foc1)
                                If dRadius > 15 Then

                                    Continue For
                                End If
                            End If
                        End If

                        ' Ties keep the earlier curve, because only a strictly larger radius
                        ' replaces the current candidate.
                        If dRadius > maxDistance Then
                            centralPoint = dCenter
                            maxDistance = dRadius
                            found = True
                            resultIntent = sheet.CreateGeometryIntent(dCurve, PointIntentEnum.kCenterPointIntent)
                        End If
                        Exit For
                    End If
                Next
            End If
        Next

        ' Walidacja tolerancji
        If Not found Then Return Tuple.Create(False, CType(Nothing, GeometryIntent))

        For Each pt In allSheetPoints
            ' For example, with a circle of radius 2 centred at (5,5), a point at (7.05,5) is 2.05
            ' away and passes. A point at (7.2,5) is 2.2 away, which exceeds 2.1, so the view is
            ' rejected.
            If centralPoint.DistanceTo(pt) > (maxDistance + tolerance) Then
                Return Tuple.Create(False, CType(Nothing, GeometryIntent))
            End If
        Next


        Return Tuple.Create(True, resultIntent)
    End Function
    ''' <summary>
    ''' Result flags of the update and check methods. BrakBom marks a missing or unreadable BOM,
    ''' BrakWBom marks a part absent from the BOM, and BladZapisu marks a failed save.
    ''' </summary>
    Public Structure WynikAktualizacji
        Public BrakBom As Boolean
        Public BladZapisu As Boolean
        Public BrakWBom As Boolean
        Public IsValid As Boolean
    End Structure
    ' Zwalnia obiekt Excela tylko wtedy, gdy jest obiektem COM (jak SafeFinalRelease w ThisRule_BOM).
    Private Shared Sub ZwolnijCom(obj As Object)
        If Marshal.IsComObject(obj) Then Marshal.ReleaseComObject(obj)
    End Sub
End Class
