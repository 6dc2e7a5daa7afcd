' Exports Inventor documents through translator add-ins or SaveAs and then rewrites the written
' text files in place. The DXF path copies an embedded ini resource to the temp folder, points the
' DXF translator at it, exports, and then blanks unwanted lines. The laser path first suppresses
' selected drawing views and runs that same DXF export with the laser ini. It then filters the
' ENTITIES section and the LAYER table down to the layers taken from the template binding, and
' restores the views afterwards. STEP output is written by SaveAs, and its FILE_NAME header entry
' is then removed.
Imports Inventor
Imports System.IO

''' <summary>
''' Exports Inventor documents to PDF, DXF and STEP, then rewrites the output files to strip the
''' "(TELDENEX)" suffix, listed phrases, layers outside the allowed list and the STEP FILE_NAME
''' header entry.
''' </summary>
Public Class ExportHelper

    ''' <summary>
    ''' Set once in the constructor; every export takes its add-ins and transient objects from this
    ''' instance.
    ''' </summary>
    Private ReadOnly _invApp As Inventor.Application

    Public Sub New(app As Inventor.Application)
        _invApp = app
    End Sub
    Public Sub ExportPDF(oDoc As Inventor.Document, oPDF_Folder As String)
        ' Tworzenie pełnej ścieżki pliku PDF
        Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(oDoc.FullFileName)
        ' The PDF takes the document's own file name rather than a caller-supplied one, so
        ' documents with the same name from different folders export to the same path.
        Dim oPDF As String = System.IO.Path.Combine(oPDF_Folder, fileName & ".pdf")

        ' Pobieranie dodatku eksportu
        Dim oAddIn As Inventor.TranslatorAddIn
        oAddIn = _invApp.ApplicationAddIns.ItemById("{0AC6FD96-2F4D-42CE-8BE0-8AEA580399E4}") ' PDF export add-in

        ' Strona TranslationContext używana do definiowania metody eksportu
        Dim oContext As TranslationContext
        oContext = _invApp.TransientObjects.CreateTranslationContext()
        ' With the file-browse mechanism, the output location comes from the DataMedium file name
        ' set below.
        oContext.Type = IOMechanismEnum.kFileBrowseIOMechanism

        ' Ustawienia eksportu
        Dim oOptions As NameValueMap
        oOptions = _invApp.TransientObjects.CreateNameValueMap()
        Dim oDataMedium As DataMedium
        oDataMedium = _invApp.TransientObjects.CreateDataMedium

        ' Ustawienia PDF
        oOptions.Value("All_Color_AS_Black") = If(My.Settings.PDF_AllColorAsBlack, 1, 0)
        oOptions.Value("Remove_Line_Weights") = If(My.Settings.PDF_RemoveLineWeights, 1, 0)
        oOptions.Value("Vector_Resolution") = 400
        oOptions.Value("Sheet_Range") = Inventor.PrintRangeEnum.kPrintAllSheets

        ' Ustawienie ścieżki wyjściowej
        oDataMedium.FileName = oPDF

        ' Eksport do PDF
        Try
            ' A failure is only shown in a message box and swallowed, so callers continue as if
            ' the PDF were written; ExportSTP instead rethrows.
            oAddIn.SaveCopyAs(oDoc, oContext, oOptions, oDataMedium)
        Catch ex As Exception
            MsgBox("Błąd przy eksportowaniu do PDF: " & ex.Message, vbCritical)
        End Try


    End Sub

    Public Sub ExportDXF_WithIni(doc As DrawingDocument, outputFolder As String, fileName As String, Optional iniFileName As String = "TELDENEX.ini")
        ' Only the file name is compared, case-insensitively, so passing "TELDENEX_L.ini" with a
        ' folder still triggers the laser access and part-drawing checks.
        If String.Equals(IO.Path.GetFileName(iniFileName), "TELDENEX_L.ini", StringComparison.OrdinalIgnoreCase) Then
            RoboLaserAccess.EnsureCanExport()
            If Not RoboLaserAccess.IsPartDrawing(doc) Then
                Throw New InvalidOperationException("Eksport LASER dopuszcza wyłącznie rysunki części IPT.")
            End If
        End If

        ' This is the only check layer in front of the export; EksportujLaser calls the private
        ' method directly because its caller already checked.
        EksportujDxfZIni(doc, outputFolder, fileName, iniFileName)
    End Sub

    ' The export itself, behind ExportDXF_WithIni's checks.
    Private Sub EksportujDxfZIni(doc As DrawingDocument, outputFolder As String, fileName As String, iniFileName As String)
        Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
        ' Picks the first manifest resource whose full name ends with the ini name, so a name like
        ' "Project.Resources.TELDENEX_L.ini" matches "TELDENEX_L.ini".
        Dim resName = asm.GetManifestResourceNames().FirstOrDefault(
        Function(n) n.EndsWith(iniFileName, StringComparison.OrdinalIgnoreCase))

        If String.IsNullOrWhiteSpace(resName) Then
            Throw New FileNotFoundException("Nie znaleziono zasobu " & iniFileName & " w dodatku.")
        End If

        ' FileMode.Create truncates any earlier copy, so each export writes a fresh ini to the
        ' same temp path.
        Dim iniPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), iniFileName)
        Using stream As Stream = asm.GetManifestResourceStream(resName),
          fs As New FileStream(iniPath, FileMode.Create, FileAccess.Write)
            stream.CopyTo(fs)
        End Using

        Dim oTDxf As TranslatorAddIn
        oTDxf = _invApp.ApplicationAddIns.ItemById("{C24E3AC4-122E-11D5-8E91-0010B541CD80}")

        Dim oContext As TranslationContext
        oContext = _invApp.TransientObjects.CreateTranslationContext()
        oContext.Type = IOMechanismEnum.kFileBrowseIOMechanism

        Dim oOptions As NameValueMap
        oOptions = _invApp.TransientObjects.CreateNameValueMap

        Dim oDataMedium As DataMedium
        oDataMedium = _invApp.TransientObjects.CreateDataMedium()

        ' The ini path is set only when the translator reports options for this document;
        ' otherwise the export runs with the translator's default options.
        If oTDxf.HasSaveCopyAsOptions(doc, oContext, oOptions) Then
            oOptions.Value("Export_Acad_IniFile") = iniPath
        End If

        Dim dxfPath As String = System.IO.Path.Combine(outputFolder, fileName & ".dxf")
        oDataMedium.FileName = dxfPath

        ' Eksport do DXF
        oTDxf.SaveCopyAs(doc, oContext, oOptions, oDataMedium)
        ' Runs only if SaveCopyAs did not throw, because exceptions from it are not caught here.
        SanitizeDxfFile(dxfPath)
    End Sub

    Public Sub ExportDXF_Laser(doc As DrawingDocument, outputFolder As String, fileName As String)
        RoboLaserAccess.EnsureCanExport()
        If Not RoboLaserAccess.IsPartDrawing(doc) Then
            Throw New InvalidOperationException("Eksport LASER dopuszcza wyłącznie rysunki części IPT.")
        End If

        EksportujLaser(doc, outputFolder, fileName)
    End Sub

    ' The laser export itself, behind ExportDXF_Laser's checks.
    Private Sub EksportujLaser(doc As DrawingDocument, outputFolder As String, fileName As String)
        ' Views whose name contains this marker anywhere, ignoring case, are selected; the other
        ' four names below must match exactly after trimming.
        Const unwantedViewMarker As String = "ISO"
        Dim hiddenViews As New List(Of DrawingView)()

        Try
            For Each sheet As Sheet In doc.Sheets
                For Each view As DrawingView In sheet.DrawingViews
                    Dim viewName As String = If(view.Name, String.Empty).Trim()
                    Dim isLaserView As Boolean = viewName.IndexOf(unwantedViewMarker, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                  String.Equals(viewName, "WIDOK BLACHA DÓŁ", StringComparison.OrdinalIgnoreCase) OrElse
                                                  String.Equals(viewName, "BLACHA PO GIECIU", StringComparison.OrdinalIgnoreCase) OrElse
                                                  String.Equals(viewName, "WIDOK BLACHA PRAWY", StringComparison.OrdinalIgnoreCase) OrElse
                                                  String.Equals(viewName, "WIDOK BLACHA GRUBOSC", StringComparison.OrdinalIgnoreCase)

                    If Not isLaserView Then Continue For

                    ' A view whose Suppressed state cannot be read is skipped, and
                    ' already-suppressed views are not recorded, so the Finally block leaves them
                    ' as they were.
                    Try
                        If Not view.Suppressed Then
                            hiddenViews.Add(view)
                        End If
                    Catch
                    End Try
                Next
            Next

            ' Suppression is applied only after both loops finish, so the sheet collections are
            ' not changed while they are being enumerated.
            For i As Integer = hiddenViews.Count - 1 To 0 Step -1
                hiddenViews(i).Suppressed = True
            Next

            Try
                ' Update failures are ignored so that the export still runs with whatever state
                ' the drawing has.
                doc.Update2(True)
            Catch
            End Try

            ' The laser access and part-drawing checks were made by ExportDXF_Laser.
            EksportujDxfZIni(doc, outputFolder, fileName, "TELDENEX_L.ini")
            ' This must match the path EksportujDxfZIni builds from outputFolder and fileName.
            Dim laserDxfPath As String = IO.Path.Combine(outputFolder, fileName & ".dxf")
            ' By this point SanitizeDxfFile has already stripped the suffix from the file, which
            ' is why GetLaserLayersToKeep strips it from the configured names too.
            CleanLaserDxfLayers(laserDxfPath, GetLaserLayersToKeep())
        Finally
            ' Runs even when the export or the layer cleanup throws, so recorded views are always
            ' unsuppressed again; a view that fails to restore is skipped silently.
            For Each view In hiddenViews
                Try
                    view.Suppressed = False
                Catch
                End Try
            Next

            Try
                doc.Update2(True)
            Catch
            End Try
        End Try
    End Sub

    Private Function GetLaserLayersToKeep() As String()
        ' The binding may be Nothing, or it may have no laser layer text; both cases fall through
        ' to the default layer below.
        Dim binding As TemplateBindingRow = TemplateBindingResolver.ResolveForInventor(_invApp)
        Dim rawLayers As String = ""
        If binding IsNot Nothing Then
            rawLayers = If(binding.LaserDxfLayers, "")
        End If

        Dim layers As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each part As String In rawLayers.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            ' The same suffix is removed from the DXF by SanitizeDxfFile before the layers are
            ' cleaned, so both sides are compared without it. For example, "A (TELDENEX)|a|B" gives
            ' {"A", "B"}, keeping the first spelling in input order.
            Dim normalized As String = part.Replace(" (TELDENEX)", "").Replace("(TELDENEX)", "").Trim()
            If String.IsNullOrWhiteSpace(normalized) Then Continue For
            If seen.Add(normalized) Then
                layers.Add(normalized)
            End If
        Next

        ' With no usable configured layer, only this single layer name is kept, so the laser DXF
        ' is never filtered against an empty list.
        If layers.Count = 0 Then
            layers.Add("Krawędzie widoczne")
        End If

        Return layers.ToArray()
    End Function

    Private Sub SanitizeDxfFile(filePath As String)
        ' A missing file is ignored silently, so a failed export is not reported from here.
        If Not System.IO.File.Exists(filePath) Then Exit Sub

        ' Wczytaj cały plik jako listę linii
        Dim lines As List(Of String) = System.IO.File.ReadAllLines(filePath, System.Text.Encoding.Default).ToList()

        ' Lista słów, które chcesz usunąć
        Dim unwantedPhrases() As String = {
       "Abacki", "Babacki", "Cabacki", "Dabacki", "Ebacki",
       "Fabacki", "Gabacki", "Habacki", "Ibacki", "Jabacki",
       "Kabacki", "Labacki", "Mabacki", "Nabacki", "Obacki"
        }

        ' Iteruj przez każdą linię i usuń niechciane frazy
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i)
            ' The form with the leading space is removed first, so "Rama (TELDENEX)" becomes
            ' "Rama" with no trailing space left behind.
            line = line.Replace(" (TELDENEX)", "")
            line = line.Replace("(TELDENEX)", "")


            ' Jeśli linia zawiera jakąkolwiek niechcianą frazę, zastąp ją pustym ciągiem
            If unwantedPhrases.Any(Function(phrase) line.IndexOf(phrase, StringComparison.OrdinalIgnoreCase) >= 0) Then
                ' A matching line is blanked rather than deleted, so the line count and the
                ' code/value line pairing in the DXF stay aligned for the layer cleanup.
                line = ""
            End If

            lines(i) = line
        Next

        ' Zapisz przetworzoną zawartość z powrotem do pliku
        System.IO.File.WriteAllLines(filePath, lines, System.Text.Encoding.Default)
    End Sub

    Private Sub CleanLaserDxfLayers(filePath As String, ParamArray layersToKeep() As String)
        ' Both steps reread the file, so entities are filtered first and the layer table is then
        ' rebuilt from the already-filtered file.
        KeepOnlyDxfEntityLayers(filePath, layersToKeep)
        RemoveUnusedDxfLayerDefinitions(filePath, layersToKeep)
    End Sub

    Private Sub KeepOnlyDxfEntityLayers(filePath As String, ParamArray allowedLayers() As String)
        If Not System.IO.File.Exists(filePath) Then Exit Sub

        Dim lines As New List(Of String)(System.IO.File.ReadAllLines(filePath, System.Text.Encoding.Default))

        Dim entitiesSectionStart As Integer = -1
        Dim entitiesSectionEnd As Integer = -1

        ' DXF text is read as pairs of a group-code line and a value line, so only even indices
        ' are tested. For example, "0","SECTION","2","ENTITIES" at index 10 makes the entities
        ' start at 14.
        For i As Integer = 0 To lines.Count - 4 Step 2
            If lines(i).Trim() = "0" AndAlso
               lines(i + 1).Trim().Equals("SECTION", StringComparison.OrdinalIgnoreCase) AndAlso
               lines(i + 2).Trim() = "2" AndAlso
               lines(i + 3).Trim().Equals("ENTITIES", StringComparison.OrdinalIgnoreCase) Then
                entitiesSectionStart = i + 4
                Exit For
            End If
        Next

        ' Without an ENTITIES section, or below without its ENDSEC, the file is left unchanged.
        If entitiesSectionStart = -1 Then Exit Sub

        For i As Integer = entitiesSectionStart To lines.Count - 2 Step 2
            If lines(i).Trim() = "0" AndAlso lines(i + 1).Trim().Equals("ENDSEC", StringComparison.OrdinalIgnoreCase) Then
                entitiesSectionEnd = i
                Exit For
            End If
        Next

        If entitiesSectionEnd = -1 Then Exit Sub

        Dim newLines As New List(Of String)()

        For i As Integer = 0 To entitiesSectionStart - 1
            newLines.Add(lines(i))
        Next

        Dim i2 As Integer = entitiesSectionStart
        Dim isInPolyline As Boolean = False
        Dim polylineIsAllowed As Boolean = True

        While i2 < entitiesSectionEnd
            If i2 + 1 >= entitiesSectionEnd Then Exit While

            ' A pair that does not start an entity (code other than 0) is copied through
            ' unchanged.
            If lines(i2).Trim() <> "0" Then
                newLines.Add(lines(i2))
                newLines.Add(lines(i2 + 1))
                i2 += 2
                Continue While
            End If

            Dim entityStart As Integer = i2
            Dim entityType As String = lines(i2 + 1).Trim()

            ' An entity runs from its code-0 pair up to, but not including, the next code-0 pair
            ' or ENDSEC; j ends on that boundary.
            Dim j As Integer = i2 + 2
            While j < entitiesSectionEnd AndAlso lines(j).Trim() <> "0"
                j += 2
            End While

            Dim layerName As String = Nothing
            ' The layer is the value of the first group-code 8 pair inside the entity.
            For k As Integer = entityStart + 2 To j - 2 Step 2
                If lines(k).Trim() = "8" Then
                    layerName = lines(k + 1).Trim()
                    Exit For
                End If
            Next

            Dim isAllowed As Boolean
            ' VERTEX and SEQEND records inherit the keep/drop decision of the POLYLINE before
            ' them, so a polyline is never left without its vertices or without its terminator.
            If isInPolyline AndAlso (entityType.Equals("VERTEX", StringComparison.OrdinalIgnoreCase) OrElse entityType.Equals("SEQEND", StringComparison.OrdinalIgnoreCase)) Then
                isAllowed = polylineIsAllowed
                If entityType.Equals("SEQEND", StringComparison.OrdinalIgnoreCase) Then
                    isInPolyline = False
                End If
            ElseIf String.IsNullOrWhiteSpace(layerName) Then
                ' Entities with no layer code are kept.
                isAllowed = True
            Else
                isAllowed = False
                For Each layer As String In allowedLayers
                    If String.Equals(layerName, layer, StringComparison.OrdinalIgnoreCase) Then
                        isAllowed = True
                        Exit For
                    End If
                Next
            End If

            ' The POLYLINE's own decision is recorded here so that the VERTEX and SEQEND records
            ' that follow it use it.
            If entityType.Equals("POLYLINE", StringComparison.OrdinalIgnoreCase) Then
                isInPolyline = True
                polylineIsAllowed = isAllowed
            End If

            If isAllowed Then
                For k As Integer = entityStart To j - 1
                    newLines.Add(lines(k))
                Next
            End If

            i2 = j
        End While

        ' ENDSEC and everything after it are copied verbatim.
        For i3 As Integer = entitiesSectionEnd To lines.Count - 1
            newLines.Add(lines(i3))
        Next

        System.IO.File.WriteAllLines(filePath, newLines, System.Text.Encoding.Default)
    End Sub

    ''' <summary>
    ''' Keeps layer "0" and the allowed layers in the LAYER table and drops every other layer
    ''' definition, without checking whether entities still use them.
    ''' </summary>
    Private Sub RemoveUnusedDxfLayerDefinitions(filePath As String, ParamArray allowedLayers() As String)
        If Not System.IO.File.Exists(filePath) Then Exit Sub

        Dim lines As New List(Of String)(System.IO.File.ReadAllLines(filePath, System.Text.Encoding.Default))

        Dim layerTableStart As Integer = -1
        Dim layerTableEnd As Integer = -1

        For i As Integer = 0 To lines.Count - 4 Step 2
            If lines(i).Trim() = "0" AndAlso
               lines(i + 1).Trim().Equals("TABLE", StringComparison.OrdinalIgnoreCase) AndAlso
               lines(i + 2).Trim() = "2" AndAlso
               lines(i + 3).Trim().Equals("LAYER", StringComparison.OrdinalIgnoreCase) Then
                ' The table header starts after "0","TABLE","2","LAYER"; its pairs before the
                ' first LAYER record are kept as the header.
                layerTableStart = i + 4
                Exit For
            End If
        Next

        If layerTableStart = -1 Then Exit Sub

        For i As Integer = layerTableStart To lines.Count - 2 Step 2
            If lines(i).Trim() = "0" AndAlso lines(i + 1).Trim().Equals("ENDTAB", StringComparison.OrdinalIgnoreCase) Then
                layerTableEnd = i
                Exit For
            End If
        Next

        If layerTableEnd = -1 Then Exit Sub

        Dim layerCountIndex As Integer = -1

        For i As Integer = layerTableStart To layerTableEnd - 2 Step 2
            If lines(i).Trim() = "0" AndAlso lines(i + 1).Trim().Equals("LAYER", StringComparison.OrdinalIgnoreCase) Then
                layerCountIndex = i
                Exit For
            End If
        Next

        If layerCountIndex = -1 Then Exit Sub

        Dim layerDefinitions As New List(Of List(Of String))()

        Dim defIndex As Integer = layerCountIndex
        While defIndex < layerTableEnd
            Dim defStart As Integer = defIndex

            Dim j As Integer = defIndex + 2
            ' A definition ends at the next "0","LAYER" pair or at ENDTAB.
            While j < layerTableEnd AndAlso Not (lines(j).Trim() = "0" AndAlso lines(j + 1).Trim().Equals("LAYER", StringComparison.OrdinalIgnoreCase))
                j += 2
            End While

            Dim layerName As String = Nothing
            For k As Integer = defStart + 2 To j - 2 Step 2
                If lines(k).Trim() = "2" Then
                    layerName = lines(k + 1).Trim()
                    Exit For
                End If
            Next

            ' Layer "0" is always kept, whatever the allowed list says.
            Dim isAllowed As Boolean = String.Equals(layerName, "0", StringComparison.OrdinalIgnoreCase)

            If Not isAllowed Then
                For Each layer As String In allowedLayers
                    If String.Equals(layerName, layer, StringComparison.OrdinalIgnoreCase) Then
                        isAllowed = True
                        Exit For
                    End If
                Next
            End If

            If isAllowed Then
                Dim def As List(Of String) = New List(Of String)()
                For l As Integer = defStart To j - 1
                    def.Add(lines(l))
                Next
                layerDefinitions.Add(def)
            End If

            defIndex = j
        End While

        Dim newLines As New List(Of String)()
        Dim inserted70 As Boolean = False
        Dim x As Integer = 0
        While x < layerCountIndex
            ' The first code-70 pair in the table header gets its value replaced by the number of
            ' kept definitions; for example, a table of 12 layers with 3 kept gets "3". The offset
            ' check keeps the match on a code line rather than on a value line.
            If Not inserted70 AndAlso x >= layerTableStart AndAlso ((x - layerTableStart) Mod 2 = 0) AndAlso lines(x).Trim() = "70" AndAlso x + 1 < layerCountIndex Then
                newLines.Add(lines(x))
                newLines.Add(layerDefinitions.Count.ToString())
                x += 2
                inserted70 = True
            Else
                newLines.Add(lines(x))
                x += 1
            End If
        End While

        ' Kept definitions are written back in their original order, followed by ENDTAB and the
        ' rest of the file.
        For Each def As List(Of String) In layerDefinitions
            newLines.AddRange(def)
        Next

        For i3 As Integer = layerTableEnd To lines.Count - 1
            newLines.Add(lines(i3))
        Next

        System.IO.File.WriteAllLines(filePath, newLines, System.Text.Encoding.Default)
    End Sub

    Public Sub ExportSTP(activeDoc As Inventor.Document, outputDirectory As String, fileNameWithoutExtension As String)
        Dim stpPath As String = System.IO.Path.Combine(outputDirectory, fileNameWithoutExtension & ".stp")

        ' Upewnij się, że katalog istnieje
        If Not System.IO.Directory.Exists(outputDirectory) Then
            System.IO.Directory.CreateDirectory(outputDirectory)
        End If

        ' Eksport STP
        Try
            ' No translator options are passed, so the output format follows from the path's
            ' extension; True writes a copy and leaves the open document's file unchanged.
            activeDoc.SaveAs(stpPath, True)
        Catch ex As Exception
            MsgBox("Błąd podczas zapisu STP przez SaveAs: " & ex.Message, vbCritical)
            ' Rethrowing means the FILE_NAME cleanup is not attempted on a failed save.
            Throw
        End Try

        RemoveFileNameSection(stpPath)
    End Sub
    ''' <summary>
    ''' Deletes every line from the one containing "FILE_NAME(" through the first later line
    ''' containing "');". The start line itself is never tested for the closing text, and if no end
    ''' is found the file is not rewritten.
    ''' </summary>
    Private Sub RemoveFileNameSection(filePath As String)
        ' Wczytaj wszystkie linie do listy
        Dim lines As New List(Of String)(System.IO.File.ReadAllLines(filePath))

        ' Znajdź indeksy wierszy obejmujących sekcję FILE_NAME(
        Dim startIndex As Integer = -1
        Dim endIndex As Integer = -1

        ' A second "FILE_NAME(" line before the end moves the start forward to it.
        For i As Integer = 0 To lines.Count - 1
            If lines(i).Contains("FILE_NAME(") Then
                startIndex = i
            ElseIf lines(i).Contains("');") AndAlso startIndex <> -1 Then
                endIndex = i
                Exit For
            End If
        Next

        ' Sprawdź czy znaleziono sekcję FILE_NAME
        If startIndex <> -1 AndAlso endIndex <> -1 Then
            ' Usuń wiersze od startIndex do endIndex włącznie
            lines.RemoveRange(startIndex, endIndex - startIndex + 1)

            ' Nadpisz plik bez FILE_NAME
            System.IO.File.WriteAllLines(filePath, lines.ToArray())
        End If
    End Sub

    Public Function PobierzModelZArkusza(arkusz As Sheet) As Inventor.Document
        If arkusz.DrawingViews.Count > 0 Then
            ' The drawing views collection is 1-based, so this returns the document shown in the
            ' sheet's first view; a sheet with no views gives Nothing.
            Return arkusz.DrawingViews(1).ReferencedDocumentDescriptor.ReferencedDocument
        Else
            Return Nothing
        End If
    End Function

    Public Sub CopyIfExists(src As String, dest As String)
        If System.IO.File.Exists(src) Then
            ' True overwrites an existing destination; a missing source does nothing and raises no
            ' error.
            System.IO.File.Copy(src, dest, True)
        End If
    End Sub
End Class
