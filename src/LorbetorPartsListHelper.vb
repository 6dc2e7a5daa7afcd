' Builds and post-processes an Inventor parts list on the active sheet of a drawing. Existing
' lists are removed, a structured list is added for the first drawing view, and the new list is
' then cleaned up in a fixed order: rows with zero total quantity are hidden, quantities of rows
' measured in millimetres are replaced by item counts, rows are sorted, empty or placeholder
' material cells get a default text, and key columns are widened to fit their text. Columns are
' found by property type or file property id, not by title, and a lookup that finds nothing
' returns -1, which later steps treat as a no-op. Most Inventor calls sit in empty Catch blocks,
' so a failing row or column is skipped and the remaining ones are still processed.
Imports Inventor

Module LorbetorPartsListHelper
    ''' <summary>
    ''' Format id that ZnajdzKolumneNumeruCzesciPartsList compares with CzyTenSamFmtId, so braces,
    ''' surrounding spaces and letter case in the id reported by a column do not matter.
    ''' </summary>
    Private Const FmtIdDesignTrackingProperties As String = "{32853F0F-3444-11d1-9E93-0060B03C1CA6}"

    ''' <summary>
    ''' Tworzy listę częsci na rysunku złożeniowym.
    ''' </summary>
    Public Sub TworzenieListyCzesci(doc As DrawingDocument, IsAutomatic As Boolean, punktWstawienia As Point2d, bindingRow As TemplateBindingRow)
        ' The flow is: delete the old lists, take view 1, then create and process the new list. A
        ' Nothing document or active sheet ends the call silently, even when it is not automatic.
        If (doc Is Nothing) Then Return

        Dim oSheet As Sheet = doc.ActiveSheet
        If (oSheet Is Nothing) Then Return

        Try
            ' Every existing parts list on the sheet is removed before a new one is added.
            ' Failures here are ignored, so a list that cannot be deleted does not block creating
            ' the new one.
            DeletePartsList(oSheet)
        Catch
        End Try

        Try

            ' Thrown here so that the Catch below handles it. The error window appears only for
            ' interactive calls; automatic calls fail silently.
            If (oSheet.DrawingViews.Count = 0) Then Throw New Exception("Brak widoku do utworzenia listy części.")

            ' Inventor collections are 1-based, so this is the first view on the sheet, and the
            ' parts list is built from it.
            Dim oView As DrawingView = oSheet.DrawingViews(1)
            UtworzPartsList(oSheet, oView, punktWstawienia, bindingRow)

        Catch ex As Exception
            ' Only the fact of the failure is reported; the exception text is not shown.
            If (Not IsAutomatic) Then PokazBladListyCzesci()
        End Try
    End Sub

    ' Okno błędu (WPF) w osobnej metodzie.
    Private Sub PokazBladListyCzesci()
        System.Windows.MessageBox.Show("Błąd podczas tworzenia listy części. Stwórz listę ręcznie", "Błąd", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' Returns Nothing without touching the sheet when any argument is missing. Otherwise it
    ''' returns the added list after all three processing steps of ObrobPartsList have run.
    ''' </summary>
    Public Function UtworzPartsList(oSheet As Sheet, oView As DrawingView, punktWstawienia As Point2d, bindingRow As TemplateBindingRow) As PartsList
        If (oSheet Is Nothing) Then Return Nothing
        If (oView Is Nothing) Then Return Nothing
        If (punktWstawienia Is Nothing) Then Return Nothing

        Dim initialSortType As PartsListLevelEnum = PartsListLevelEnum.kStructured
        Dim oPartsLists As PartsLists = oSheet.PartsLists
        ' Adds the list at structured level. The omitted argument keeps its default, and the
        ' remaining arguments are passed as literals.
        Dim oPartsList As PartsList = oPartsLists.Add(oView, punktWstawienia, initialSortType, , 1, True)

        ObrobPartsList(oPartsList, bindingRow, True, True, True)

        Return oPartsList
    End Function

    ''' <summary>
    ''' The order matters: zero rows are hidden first, because the quantity step, the material fill
    ''' and the width measurement all skip rows that are not visible.
    ''' </summary>
    Public Sub ObrobPartsList(oPartsList As PartsList, bindingRow As TemplateBindingRow, Optional ukryjZerowe As Boolean = True, Optional przeliczDlugosci As Boolean = True, Optional wypelnijMaterial As Boolean = True)
        If (oPartsList Is Nothing) Then Return

        If (ukryjZerowe) Then
            UkryjWierszeZerowe(oPartsList)
        End If

        If (przeliczDlugosci) Then
            PrzeliczDlugosciNaSztuki(oPartsList)
        End If

        ' Sorting, material filling and column fitting always run, even when both optional steps
        ' above are switched off.
        PrzygotujListeCzesci(oPartsList, bindingRow, wypelnijMaterial)
    End Sub

    ''' <summary>
    ''' Column widths are fitted last, so the measured text already includes any default material
    ''' written by WypelnijPusteLubPoprawKomorki.
    ''' </summary>
    Public Sub PrzygotujListeCzesci(oPartsList As PartsList, bindingRow As TemplateBindingRow, Optional wypelnijMaterial As Boolean = True)
        If (oPartsList Is Nothing) Then Return

        SortujListeCzesci(oPartsList, bindingRow)

        If (wypelnijMaterial) Then
            WypelnijPusteLubPoprawKomorki(oPartsList)
        End If

        PartsListFitColumns(oPartsList)
    End Sub

    Public Sub SortujListeCzesci(oPartsList As PartsList, bindingRow As TemplateBindingRow)
        If (oPartsList Is Nothing) Then Return

        Try
            ' With no bindingRow the sort is ascending. A binding row supplies both the direction
            ' and a fallback column title.
            Dim ascending As Boolean = True
            If (bindingRow IsNot Nothing) Then
                ascending = bindingRow.PartsListSortAscending
            End If

            Dim sortTitle As String = ""
            ' The title of the column found by file property id takes priority. The bindingRow
            ' title is used only when that column is missing or its title is blank.
            Dim partNumberColumnIndex As Integer = ZnajdzKolumneNumeruCzesciPartsList(oPartsList)

            If (partNumberColumnIndex > 0) Then
                sortTitle = PobierzTytulKolumnyPartsList(oPartsList, partNumberColumnIndex)
            End If

            If (String.IsNullOrWhiteSpace(sortTitle) AndAlso bindingRow IsNot Nothing) Then
                sortTitle = bindingRow.PartsListSortColumnTitle
            End If

            If (Not String.IsNullOrWhiteSpace(sortTitle)) Then
                ' Sorts by one column only; the other sort keys are left as empty titles. Any
                ' exception, for example an unknown title, is swallowed and the list stays
                ' unsorted.
                oPartsList.Sort(sortTitle, ascending, "", True, "", True)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Columns that are not found have index -1 and are left unchanged. Quantity and mass columns
    ''' are only raised to a 2.4 cm minimum and are never shrunk or measured.
    ''' </summary>
    Public Function PartsListFitColumns(oPartsList As PartsList) As PartsList
        If (oPartsList Is Nothing) Then Return Nothing

        DopasujSzerokoscKolumnyDoZawartosci(oPartsList, ZnajdzKolumneNumeruCzesciPartsList(oPartsList), 5.5, 0.55, 1.25)
        DopasujSzerokoscKolumnyDoZawartosci(oPartsList, ZnajdzKolumneMaterialuPartsList(oPartsList), 3.8, 0.55, 1.32)
        DopilnujMinimalnejSzerokosci(oPartsList, ZnajdzKolumneIlosciPartsList(oPartsList), 2.4)
        DopilnujMinimalnejSzerokosci(oPartsList, ZnajdzKolumneMasyPartsList(oPartsList), 2.4)

        Return oPartsList
    End Function

    Private Sub DopasujSzerokoscKolumnyDoZawartosci(oPartsList As PartsList, columnIndex As Integer, minWidthCm As Double, Optional paddingCm As Double = 0.9, Optional safetyFactor As Double = 1.45)
        If (oPartsList Is Nothing) OrElse (columnIndex <= 0) Then Return

        Try
            Dim column As PartsListColumn = oPartsList.PartsListColumns(columnIndex)
            If (column Is Nothing) Then Return

            Dim measuredWidth As Double = ZmierzNajszerszyTekstKolumnyCm(oPartsList, columnIndex)
            ' Worked example: a widest text of 4.0 cm with factor 1.25 and padding 0.55 gives
            ' 5.55. That is above the 5.5 minimum, and rounding up to the next tenth sets the
            ' width to 5.6.
            Dim desiredWidth As Double = measuredWidth * safetyFactor + paddingCm
            desiredWidth = Math.Max(desiredWidth, minWidthCm)
            ' Math.Ceiling on tenths always rounds up, so 5.51 becomes 5.6 and never 5.5.
            desiredWidth = Math.Ceiling(desiredWidth * 10.0) / 10.0
            column.Width = desiredWidth
        Catch
        End Try
    End Sub

    Private Function ZmierzNajszerszyTekstKolumnyCm(oPartsList As PartsList, columnIndex As Integer) As Double
        If (oPartsList Is Nothing) OrElse (columnIndex <= 0) Then Return 0

        Dim maxWidth As Double = 0

        Try
            ' The header title is measured with the data text style as well, so a long title can
            ' set the width even when every cell is short.
            Dim headerText As String = oPartsList.PartsListColumns(columnIndex).Title
            maxWidth = Math.Max(maxWidth, ZmierzTekstCm(oPartsList, headerText))
        Catch
        End Try

        For Each oRow As PartsListRow In oPartsList.PartsListRows
            ' Hidden rows (for example those hidden by UkryjWierszeZerowe) do not affect the
            ' width.
            If Not oRow.Visible Then Continue For

            Try
                Dim text As String = PobierzTekstKomorkiPartsList(oRow, columnIndex)
                maxWidth = Math.Max(maxWidth, ZmierzTekstCm(oPartsList, text))
            Catch
            End Try
        Next

        Return maxWidth
    End Function

    Private Function PobierzTekstKomorkiPartsList(oRow As PartsListRow, columnIndex As Integer) As String
        If (oRow Is Nothing) OrElse (columnIndex <= 0) Then Return ""

        Try
            ' Cells are indexed by the same 1-based column index as PartsListColumns. Read errors
            ' and Nothing values count as empty text.
            Dim value As Object = oRow(columnIndex).Value
            If (value Is Nothing) Then Return ""

            Return value.ToString()
        Catch
            Return ""
        End Try
    End Function

    Private Function ZmierzTekstCm(oPartsList As PartsList, textValue As String) As Double
        ' The result is the larger of a GDI+ measurement and the character-class estimate, so the
        ' estimate is a lower bound. If measuring throws, only the estimate is used.
        If String.IsNullOrEmpty(textValue) Then Return 0

        Dim measuredWidth As Double = 0

        Try
            Dim textStyle As TextStyle = oPartsList.DataTextStyle
            Dim fontFamily As String = If(String.IsNullOrWhiteSpace(textStyle.Font), "Arial", textStyle.Font)
            Dim fontSizeCm As Double = textStyle.FontSize
            ' Font sizes below 0.35 cm are raised to 0.35. Example: 0.35 cm / 2.54 * 72 gives
            ' about 9.92 points for the GDI+ font.
            If (fontSizeCm < 0.35) Then fontSizeCm = 0.35

            Dim widthScale As Double = textStyle.WidthScale
            If (widthScale <= 0) Then widthScale = 1.0

            Dim fontSizePoints As Single = CSng(fontSizeCm / 2.54 * 72.0)
            Dim fontStyle As System.Drawing.FontStyle = PobierzStylFontu(textStyle)

            ' The 1x1 bitmap exists only to obtain a Graphics object whose DpiX converts the
            ' measured pixels back to centimetres.
            Using bitmap As New System.Drawing.Bitmap(1, 1)
                Using graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bitmap)
                    graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

                    Using font As New System.Drawing.Font(fontFamily, fontSizePoints, fontStyle, System.Drawing.GraphicsUnit.Point)
                        ' GenericTypographic leaves out the extra padding GDI+ normally adds, and
                        ' MeasureTrailingSpaces makes trailing spaces count toward the width.
                        Using stringFormat As New System.Drawing.StringFormat(System.Drawing.StringFormat.GenericTypographic)
                            stringFormat.FormatFlags = stringFormat.FormatFlags Or System.Drawing.StringFormatFlags.MeasureTrailingSpaces

                            Dim widthPixels As Single = 0
                            For Each textLine As String In RozbijTekstNaLinie(textValue)
                                ' Each line is measured separately with a 10000-pixel layout width
                                ' so it does not wrap; the widest line decides the width.
                                Dim lineSize As System.Drawing.SizeF = graphics.MeasureString(textLine, font, 10000, stringFormat)
                                If (lineSize.Width > widthPixels) Then
                                    widthPixels = lineSize.Width
                                End If
                            Next

                            ' Pixels divided by DPI give inches, times 2.54 gives centimetres, and
                            ' the style's width scale then stretches or narrows the result.
                            measuredWidth = (widthPixels / graphics.DpiX) * 2.54 * widthScale
                        End Using
                    End Using
                End Using
            End Using
        Catch
        End Try

        Dim estimatedWidth As Double = OszacujTekstCmFallback(oPartsList, textValue)

        Return Math.Max(measuredWidth, estimatedWidth)
    End Function

    Private Function PobierzStylFontu(textStyle As TextStyle) As System.Drawing.FontStyle
        Dim style As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular

        Try
            ' Bold and Italic are read late-bound by name. If a property is missing or cannot be
            ' read, that style bit stays off and the font remains Regular for it.
            If CBool(CallByName(textStyle, "Bold", CallType.Get)) Then
                style = style Or System.Drawing.FontStyle.Bold
            End If
        Catch
        End Try

        Try
            If CBool(CallByName(textStyle, "Italic", CallType.Get)) Then
                style = style Or System.Drawing.FontStyle.Italic
            End If
        Catch
        End Try

        Return style
    End Function

    Private Function RozbijTekstNaLinie(textValue As String) As String()
        If (textValue Is Nothing) Then Return New String() {""}

        ' CRLF is replaced before lone CR so one line break does not become two. Example: "a" CRLF
        ' "b" CR "c" gives "a", "b", "c"; empty lines are kept.
        Dim normalizedValue As String = textValue.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Return normalizedValue.Split(New String() {vbLf}, StringSplitOptions.None)
    End Function

    Private Function OszacujTekstCmFallback(oPartsList As PartsList, textValue As String) As Double
        If String.IsNullOrEmpty(textValue) Then Return 0

        Try
            Dim fontSizeCm As Double = oPartsList.DataTextStyle.FontSize
            If (fontSizeCm < 0.35) Then fontSizeCm = 0.35

            Dim widthScale As Double = oPartsList.DataTextStyle.WidthScale
            If (widthScale <= 0) Then widthScale = 1.0

            Dim widestLine As Double = 0
            ' Each character adds a fixed number of units, and the widest line counts. Example:
            ' "AB 1" gives 1.25 + 1.25 + 0.55 + 0.95 = 4.0 units; with a 0.35 cm font and scale 1,
            ' 4.0 * 0.35 * 0.62 = 0.868 cm.
            For Each textLine As String In RozbijTekstNaLinie(textValue)
                Dim lineLengthUnits As Double = 0

                For Each displayedChar As Char In textLine
                    If Char.IsWhiteSpace(displayedChar) Then
                        lineLengthUnits += 0.55
                    ElseIf Char.IsUpper(displayedChar) Then
                        lineLengthUnits += 1.25
                    ElseIf Char.IsDigit(displayedChar) Then
                        lineLengthUnits += 0.95
                    ElseIf displayedChar = "."c OrElse displayedChar = ","c OrElse displayedChar = ":"c OrElse displayedChar = ";"c Then
                        lineLengthUnits += 0.45
                    ElseIf displayedChar = "/"c OrElse displayedChar = "\"c OrElse displayedChar = "-"c OrElse displayedChar = "_"c OrElse displayedChar = "+"c Then
                        lineLengthUnits += 0.9
                    Else
                        lineLengthUnits += 1.1
                    End If
                Next

                If lineLengthUnits > widestLine Then widestLine = lineLengthUnits
            Next

            Return widestLine * fontSizeCm * 0.62 * widthScale
        Catch
            ' Used when the text style cannot be read: a flat 0.26 cm per character, so 10
            ' characters give 2.6 cm.
            Return textValue.Length * 0.26
        End Try
    End Function

    Private Sub DopilnujMinimalnejSzerokosci(oPartsList As PartsList, columnIndex As Integer, minWidthCm As Double)
        If (oPartsList Is Nothing) OrElse (columnIndex <= 0) Then Return

        Try
            Dim column As PartsListColumn = oPartsList.PartsListColumns(columnIndex)
            ' Only widens the column and never narrows it. A column already wider than the minimum
            ' keeps its width.
            If (column.Width < minWidthCm) Then
                column.Width = minWidthCm
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tylko uzupełnienie pustych komórek kolumny materiał oraz poprawa komórek z materiałem domyślnym ("Spawane aluminium-6061", "Ogólny").
    ''' </summary>
    Public Sub WypelnijPusteLubPoprawKomorki(oPartsList As PartsList)
        If (oPartsList Is Nothing) Then Return

        ' Without a material-type column the method does nothing.
        Dim materialColumnIndex As Integer = ZnajdzKolumneMaterialuPartsList(oPartsList)
        If materialColumnIndex <= 0 Then Return

        For Each oRow As PartsListRow In oPartsList.PartsListRows
            If Not oRow.Visible Then Continue For

            Dim currentValue As String = ""
            Try
                Dim value As Object = oRow(materialColumnIndex).Value
                currentValue = If(value Is Nothing, "", value.ToString())
            Catch
                ' A row whose cell cannot be read is left untouched.
                Continue For
            End Try

            ' A cell is replaced when it is empty or contains either placeholder text. Any other
            ' non-empty text is kept as it is.
            If Not String.IsNullOrEmpty(currentValue) AndAlso Not currentValue.Contains("Spawane aluminium-6061") AndAlso Not currentValue.Contains("Ogólny") Then
                Continue For
            End If

            Dim rowDoc As Document = PobierzDokumentWiersza(oRow)
            Dim defaultValue As String = PobierzDomyslnyOpisDlaListyCzesci(rowDoc)

            ' An empty default (no document, or a document that is neither an assembly nor a part)
            ' leaves the cell as it was.
            If Not String.IsNullOrWhiteSpace(defaultValue) Then
                Try
                    oRow(materialColumnIndex).Value = defaultValue
                Catch
                End Try
            End If
        Next
    End Sub

    Private Function PobierzDokumentWiersza(oPListRow As PartsListRow) As Document
        If (oPListRow Is Nothing) Then Return Nothing

        If (oPListRow.ReferencedRows.Count = 0) Then Return Nothing

        Try
            ' Only the first referenced BOM row and its first component definition are used to
            ' resolve the row's document.
            Dim oDrawRow As DrawingBOMRow = TryCast(oPListRow.ReferencedRows(1), DrawingBOMRow)

            If (oDrawRow Is Nothing OrElse oDrawRow.BOMRow Is Nothing) Then Return Nothing

            If (oDrawRow.BOMRow.ComponentDefinitions.Count = 0) Then Return Nothing

            Return oDrawRow.BOMRow.ComponentDefinitions(1).Document
        Catch
            Return Nothing
        End Try
    End Function

    Private Function PobierzDomyslnyOpisDlaListyCzesci(rowDoc As Document) As String
        If (rowDoc Is Nothing) Then Return ""

        Dim oAssemblyDoc As AssemblyDocument = TryCast(rowDoc, AssemblyDocument)

        If (oAssemblyDoc IsNot Nothing) Then
            Try
                ' A purchased assembly gets "wg katalogu". Any other assembly, including one whose
                ' BOM structure cannot be read, falls through to "wg rysunku", the same text parts
                ' get.
                If (oAssemblyDoc.ComponentDefinition.BOMStructure = BOMStructureEnum.kPurchasedBOMStructure) Then Return "wg katalogu"
            Catch
            End Try

            Return "wg rysunku"
        End If

        Dim oPartDoc As PartDocument = TryCast(rowDoc, PartDocument)

        If (oPartDoc IsNot Nothing) Then Return "wg rysunku"

        Return ""
    End Function

    Public Function ZnajdzKolumneMaterialuPartsList(oPartsList As PartsList) As Integer
        Return ZnajdzKolumnePartsListPoTypie(oPartsList, PropertyTypeEnum.kMaterialPartsListProperty)
    End Function

    Public Function ZnajdzKolumneIlosciPartsList(oPartsList As PartsList) As Integer
        ' Columns are scanned in order and the first column matching any of the four quantity
        ' types is returned. Column order wins over the order of the types listed here.
        Return ZnajdzKolumnePartsListPoTypie(oPartsList, PropertyTypeEnum.kItemQuantityPartsListProperty, PropertyTypeEnum.kBaseQuantityPartsListProperty, PropertyTypeEnum.kTotalQuantityPartsListProperty, PropertyTypeEnum.kUnitQuantityPartsListProperty)
    End Function

    Public Function ZnajdzKolumneMasyPartsList(oPartsList As PartsList) As Integer
        Return ZnajdzKolumnePartsListPoTypie(oPartsList, PropertyTypeEnum.kMassPartsListProperty)
    End Function

    Public Function ZnajdzKolumneNumeruCzesciPartsList(oPartsList As PartsList) As Integer
        If (oPartsList Is Nothing) Then Return -1

        Dim columnCount As Integer = oPartsList.PartsListColumns.Count

        For columnIndex As Integer = 1 To columnCount
            Try
                Dim column As PartsListColumn = oPartsList.PartsListColumns(columnIndex)
                ' Only file-property columns are checked. The id pair is returned through the
                ' ByRef arguments of GetFilePropertyId.
                If column.PropertyType <> PropertyTypeEnum.kFileProperty Then Continue For

                Dim formatId As String = ""
                Dim propertyId As Long = 0
                column.GetFilePropertyId(formatId, propertyId)

                ' A column matches only when its format id equals FmtIdDesignTrackingProperties
                ' (after NormalizujFmtId) and its property id is 5. Otherwise -1 is returned after
                ' the scan.
                If (CzyTenSamFmtId(formatId, FmtIdDesignTrackingProperties) AndAlso propertyId = 5) Then Return columnIndex
            Catch
            End Try
        Next

        Return -1
    End Function

    Private Function ZnajdzKolumnePartsListPoTypie(oPartsList As PartsList, ParamArray propertyTypes() As PropertyTypeEnum) As Integer
        If (oPartsList Is Nothing) Then Return -1

        Dim columnCount As Integer = oPartsList.PartsListColumns.Count

        For columnIndex As Integer = 1 To columnCount
            Try
                Dim oColumn As PartsListColumn = oPartsList.PartsListColumns(columnIndex)

                ' Columns that throw while being read are skipped, and the scan goes on with the
                ' next index.
                For Each propertyType As PropertyTypeEnum In propertyTypes
                    If oColumn.PropertyType = propertyType Then Return columnIndex
                Next
            Catch
            End Try
        Next

        Return -1
    End Function

    Private Function PobierzTytulKolumnyPartsList(oPartsList As PartsList, columnIndex As Integer) As String
        If (oPartsList Is Nothing) OrElse (columnIndex <= 0) Then Return ""

        Try
            Return oPartsList.PartsListColumns(columnIndex).Title
        Catch
            Return ""
        End Try
    End Function

    Private Function CzyTenSamFmtId(ByVal value As String, ByVal expected As String) As Boolean
        Return String.Equals(NormalizujFmtId(value), NormalizujFmtId(expected), System.StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function NormalizujFmtId(ByVal value As String) As String
        If (value Is Nothing) Then Return ""

        ' Example: " {AbC} " and "abc" normalise to "AbC" and "abc", which CzyTenSamFmtId treats
        ' as equal because the comparison ignores case.
        Return value.Trim().Replace("{", "").Replace("}", "")
    End Function

    Private Sub DeletePartsList(oSheet As Sheet)
        If (oSheet Is Nothing) Then Return

        ' Deletes from the last index down to 1, so removing a list does not shift the indices of
        ' lists not yet visited.
        For i As Integer = oSheet.PartsLists.Count To 1 Step -1
            Try
                oSheet.PartsLists(i).Delete()
            Catch
            End Try
        Next
    End Sub

    Private Sub UkryjWierszeZerowe(oPartsList As PartsList)
        If (oPartsList Is Nothing) Then Return

        For Each oPListRow As PartsListRow In oPartsList.PartsListRows
            Try

                If (oPListRow.ReferencedRows.Count = 0) Then Continue For

                Dim oDrawRow As DrawingBOMRow = TryCast(oPListRow.ReferencedRows(1), DrawingBOMRow)

                If (oDrawRow Is Nothing OrElse oDrawRow.BOMRow Is Nothing) Then Continue For

                Dim totalQuantity As Double = -1
                Try
                    ' TotalQuantity is converted to a number first. If that fails, ItemQuantity is
                    ' tried, and -1 marks a value that could not be read at all.
                    totalQuantity = CDbl(oDrawRow.BOMRow.TotalQuantity)
                Catch
                    Try
                        totalQuantity = oDrawRow.BOMRow.ItemQuantity
                    Catch
                        totalQuantity = -1
                    End Try
                End Try

                ' Only a value of exactly 0 hides the row. Unreadable quantities (-1) and rows
                ' without a DrawingBOMRow stay visible.
                If totalQuantity = 0 Then
                    oPListRow.Visible = False
                End If
            Catch
            End Try
        Next
    End Sub

    Private Sub PrzeliczDlugosciNaSztuki(oPartsList As PartsList)
        If (oPartsList Is Nothing) Then Return

        Dim quantityColumnIndex As Integer = ZnajdzKolumneIlosciPartsList(oPartsList)
        If quantityColumnIndex <= 0 Then Return

        For Each oPListRow As PartsListRow In oPartsList.PartsListRows
            Try
                If Not oPListRow.Visible Then Continue For
                If (oPListRow.ReferencedRows.Count = 0) Then Continue For

                Dim oDrawRow As DrawingBOMRow = TryCast(oPListRow.ReferencedRows(1), DrawingBOMRow)
                If (oDrawRow Is Nothing OrElse oDrawRow.BOMRow Is Nothing) Then Continue For

                Dim bomRow As BOMRow = oDrawRow.BOMRow
                Dim totalQuantityText As String = PobierzBomQuantityString(Function() bomRow.TotalQuantity)
                Dim itemQuantityText As String = PobierzBomQuantityString(Function() bomRow.ItemQuantity)

                Dim lengthMeters As Double
                ' Only rows whose total quantity text ends in "mm" are changed, for example "1
                ' 250,5 mm", which parses to 1250.5. The parsed value itself is used only as this
                ' check.
                If Not ParseMmValue(totalQuantityText, lengthMeters) Then Continue For

                Dim quantityCount As Double
                ' The quantity cell is overwritten with the item count. Whole counts are written
                ' as integers (4.0 becomes "4"), and others in invariant form (2.5 becomes "2.5").
                If ParseNumericValue(itemQuantityText, quantityCount) AndAlso quantityCount > 0 Then
                    Try
                        If Math.Abs(quantityCount - Math.Round(quantityCount, 0)) < 0.0000001 Then
                            oPListRow(quantityColumnIndex).Value = CInt(Math.Round(quantityCount, 0)).ToString()
                        Else
                            oPListRow(quantityColumnIndex).Value = quantityCount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    Catch
                    End Try
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The getter is a lambda so that an exception raised while reading the BOM property is caught
    ''' here and turns into an empty string.
    ''' </summary>
    Private Function PobierzBomQuantityString(getter As System.Func(Of Object)) As String
        Try
            Dim value As Object = getter()
            If (value Is Nothing) Then Return ""

            Return value.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function

    Private Function ParseNumericValue(raw As String, ByRef value As Double) As Boolean
        value = 0.0

        If String.IsNullOrWhiteSpace(raw) Then Return False

        Dim numericText As String = raw.Trim()
        numericText = numericText.Replace(" ", "")
        ' Spaces are removed and commas become dots before invariant parsing. Example: "1 5,25"
        ' becomes "15.25".
        numericText = numericText.Replace(",", ".")

        Return Double.TryParse(numericText, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, value)
    End Function

    Private Function ParseMmValue(raw As String, ByRef value As Double) As Boolean
        value = 0.0

        If String.IsNullOrWhiteSpace(raw) Then Return False

        Dim text As String = raw.Trim()

        ' The unit check ignores letter case, so "MM" is accepted. The two suffix characters are
        ' cut off before the number is parsed.
        If Not text.ToLowerInvariant().EndsWith("mm") Then Return False

        text = text.Substring(0, text.Length - 2).Trim()
        text = text.Replace(" ", "")
        text = text.Replace(",", ".")

        Return Double.TryParse(text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, value)
    End Function
End Module

''' <summary>
''' Plain result holder: a success flag, a total tag count and per-outcome counts (unchanged, moved,
''' fallback, skipped), plus a message that starts as an empty string rather than Nothing.
''' </summary>
Public Class LorbetorStandardHoleTagOrbitLayoutResult
    Public Property Success As Boolean
    Public Property TotalTags As Integer
    Public Property UnchangedTags As Integer
    Public Property MovedTags As Integer
    Public Property FallbackTags As Integer
    Public Property SkippedTags As Integer
    Public Property Message As String = ""
End Class
