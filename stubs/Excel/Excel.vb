' Stand-in for Microsoft Excel's interop (Microsoft.Office.Interop.Excel): only the members that
' ThisRule_BOM (typed) and RoboSaver (late bound, CreateObject("Excel.Application")) use. There is no
' Excel process: the workbook on disk is opened, read, changed and saved through NPOI. A .xls file
' opens as such; a tab-separated text (as Inventor's stand-in exports a BOM) opens as one sheet
' "Arkusz1" and is saved back as .xls.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlDown
        xlToLeft
        xlToRight
        xlUp
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>
        ''' This value is stored but never read. Excel uses it to suppress prompts, while here no
        ''' prompt ever appears whatever it holds.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction()

        ' No Excel window exists, so there is no window handle (and no process to look up by it).
        Public ReadOnly Property Hwnd As Integer = 0

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>
        ''' Every open workbook is discarded unsaved and without a prompt. Excel would ask about
        ''' unsaved changes while DisplayAlerts is True.
        ''' </summary>
        Public Sub Quit()
            For Each wb In Workbooks.Opened.ToList()
                wb.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly _app As Application
        Friend ReadOnly Opened As New List(Of Workbook)

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Public Function Open(Filename As String) As Workbook
            Dim wb As New Workbook(_app, Me, Filename)
            Opened.Add(wb)
            Return wb
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Opened.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Opened.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _owner As Workbooks
        Friend ReadOnly Book As IWorkbook

        Public ReadOnly Property Application As Application
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Sheets As Sheets

        Friend Sub New(app As Application, owner As Workbooks, path As String)
            Application = app
            _owner = owner
            FullName = System.IO.Path.GetFullPath(path)
            Dim bytes = File.ReadAllBytes(FullName)
            If bytes.Length >= 4 AndAlso bytes(0) = &HD0 AndAlso bytes(1) = &HCF AndAlso bytes(2) = &H11 AndAlso bytes(3) = &HE0 Then
                Using ms As New MemoryStream(bytes)
                    Book = New HSSFWorkbook(ms)
                End Using
            Else
                Book = FromTabText(bytes)
            End If
            Sheets = New Sheets(Me)
        End Sub

        ' Each line a row, cells split on tabs; a cell that reads as a number becomes a number.
        Private Shared Function FromTabText(bytes As Byte()) As IWorkbook
            Dim book As New HSSFWorkbook()
            Dim sheet = book.CreateSheet("Arkusz1")
            Dim text = System.Text.Encoding.UTF8.GetString(bytes).TrimStart(ChrW(&HFEFF))
            Dim lines = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
            For r = 0 To lines.Length - 1
                If lines(r) = "" Then Continue For
                Dim row = sheet.CreateRow(r)
                Dim cells = lines(r).Split(ChrW(9))
                For c = 0 To cells.Length - 1
                    If cells(c) = "" Then Continue For
                    Range.SetCell(row.CreateCell(c), cells(c))
                Next
            Next
            Return book
        End Function

        Public Sub Save()
            Using ms As New MemoryStream()
                Book.Write(ms)
                File.WriteAllBytes(FullName, ms.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' When SaveChanges is omitted, changes are dropped silently here, whereas Excel asks the
        ''' user whether to save them.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            _owner.Opened.Remove(Me)
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _wb As Workbook

        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _wb.Book.NumberOfSheets
            End Get
        End Property

        ''' <summary>By position (1-based) or by name; an unknown one throws, as Excel does.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    Dim i = _wb.Book.GetSheetIndex(CStr(Index))
                    If i < 0 Then Throw New COMException("Brak arkusza " & CStr(Index))
                    Return New Worksheet(_wb, _wb.Book.GetSheetAt(i))
                End If
                Dim n = CInt(Index)
                If n < 1 OrElse n > Count Then Throw New COMException("Brak arkusza " & n)
                Return New Worksheet(_wb, _wb.Book.GetSheetAt(n - 1))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) Item(i)).GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Sheet As ISheet
        Public ReadOnly Property Application As Application

        Friend Sub New(wb As Workbook, sheet As ISheet)
            Application = wb.Application
            Me.Sheet = sheet
        End Sub

        ' Largest row and column numbers of a .xls sheet.
        Friend Const MaxRows As Integer = 65536
        Friend Const MaxColumns As Integer = 256

        Public ReadOnly Property Name As String
            Get
                Return Sheet.SheetName
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        ''' <summary>From the first to the last cell that holds a value; A1 alone on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                ' Excel's UsedRange also takes in cells that carry only formatting. Here only
                ' cells whose value reads as non-empty through ValueOf widen it.
                Dim r1 = Integer.MaxValue, c1 = Integer.MaxValue, r2 = 0, c2 = 0
                For Each row As IRow In Sheet
                    For Each cell In row.Cells
                        If Excel.Range.ValueOf(cell) Is Nothing Then Continue For
                        r1 = Math.Min(r1, cell.RowIndex + 1) : r2 = Math.Max(r2, cell.RowIndex + 1)
                        c1 = Math.Min(c1, cell.ColumnIndex + 1) : c2 = Math.Max(c2, cell.ColumnIndex + 1)
                    Next
                Next
                If r2 = 0 Then Return New Range(Me, 1, 1, 1, 1)
                Return New Range(Me, r1, c1, r2, c2)
            End Get
        End Property

        ''' <summary>
        ''' Both arguments must be Range objects. An address string such as "A1", which Excel
        ''' accepts, throws InvalidCastException here.
        ''' </summary>
        Public Function Range(Cell1 As Object, Cell2 As Object) As Range
            Dim a = DirectCast(Cell1, Range), b = DirectCast(Cell2, Range)
            Return New Range(Me, Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column),
                             Math.Max(a.LastRow, b.LastRow), Math.Max(a.LastColumn, b.LastColumn))
        End Function
    End Class

    ''' <summary>A rectangle of cells, rows and columns counted from 1 as in Excel.</summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly _ws As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Friend ReadOnly LastRow As Integer
        Friend ReadOnly LastColumn As Integer
        ' What Count counts: cells, or (for .Rows / .Columns) rows or columns.
        Private _countBy As Char = "c"c

        Friend Sub New(ws As Worksheet, row As Integer, column As Integer, lastRow As Integer, lastColumn As Integer)
            _ws = ws
            Me.Row = row
            Me.Column = column
            Me.LastRow = lastRow
            Me.LastColumn = lastColumn
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return _ws.Application
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                If _countBy = "r"c Then Return LastRow - Row + 1
                If _countBy = "k"c Then Return LastColumn - Column + 1
                Return (LastRow - Row + 1) * (LastColumn - Column + 1)
            End Get
        End Property

        ''' <summary>Cells(r, c): one cell relative to this range; Rows(r): one whole row.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                ' With one index, the result here is always a whole row, even on a .Columns range.
                ' For example, Cells(3) gives row 3 here, while Excel gives the third cell, C1,
                ' and Columns(3) gives column C in Excel.
                Dim r = Row + CInt(RowIndex) - 1
                If ColumnIndex Is Nothing Then Return New Range(_ws, r, Column, r, LastColumn)
                Dim c = Column + CInt(ColumnIndex) - 1
                Return New Range(_ws, r, c, r, c)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(_ws, Row, Column, LastRow, LastColumn) With {._countBy = "r"c}
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(_ws, Row, Column, LastRow, LastColumn) With {._countBy = "k"c}
            End Get
        End Property

        ''' <summary>One cell gives its value; more give a 2D array indexed from 1.</summary>
        Public Property Value2 As Object
            Get
                If Count = 1 Then Return ValueOf(GetCell(Row, Column, False))
                Dim rows = LastRow - Row + 1, cols = LastColumn - Column + 1
                Dim arr = Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1})
                For r = 1 To rows
                    For c = 1 To cols
                        arr.SetValue(ValueOf(GetCell(Row + r - 1, Column + c - 1, False)), r, c)
                    Next
                Next
                Return arr
            End Get
            Set(value As Object)
                Dim arr = TryCast(value, Array)
                If arr Is Nothing OrElse arr.Rank <> 2 Then
                    For r = Row To LastRow
                        For c = Column To LastColumn
                            SetCell(GetCell(r, c, True), value)
                        Next
                    Next
                    Exit Property
                End If
                ' An array smaller than the range leaves the remaining cells untouched. Excel
                ' fills them with #N/A instead.
                Dim rows = Math.Min(LastRow - Row + 1, arr.GetLength(0)), cols = Math.Min(LastColumn - Column + 1, arr.GetLength(1))
                For r = 0 To rows - 1
                    For c = 0 To cols - 1
                        SetCell(GetCell(Row + r, Column + c, True), arr.GetValue(arr.GetLowerBound(0) + r, arr.GetLowerBound(1) + c))
                    Next
                Next
            End Set
        End Property

        ''' <summary>
        ''' This returns exactly what Value2 returns, so dates come back as Double serial numbers
        ''' rather than Date values as Excel's Value gives them.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return Value2
            End Get
        End Property

        ''' <summary>The cell's value as Excel displays it.</summary>
        Public ReadOnly Property Text As Object
            Get
                Dim cell = GetCell(Row, Column, False)
                If cell Is Nothing Then Return ""
                Return New DataFormatter(System.Globalization.CultureInfo.CurrentCulture).FormatCellValue(cell)
            End Get
        End Property

        Public Sub ClearContents()
            For Each r As IRow In _ws.Sheet
                For Each cell In r.Cells.ToList()
                    If cell.RowIndex + 1 >= Row AndAlso cell.RowIndex + 1 <= LastRow AndAlso
                       cell.ColumnIndex + 1 >= Column AndAlso cell.ColumnIndex + 1 <= LastColumn Then
                        cell.SetBlank()
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' As Ctrl+arrow from the first cell: along a filled block to its last cell, otherwise over
        ''' the empty cells to the next filled one or to the sheet's edge.
        ''' </summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim dr = 0, dc = 0
                Select Case Direction
                    Case XlDirection.xlToLeft : dc = -1
                    Case XlDirection.xlToRight : dc = 1
                    Case XlDirection.xlUp : dr = -1
                    Case XlDirection.xlDown : dr = 1
                End Select
                Dim r = Row, c = Column
                Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 AndAlso rr <= Worksheet.MaxRows AndAlso cc >= 1 AndAlso cc <= Worksheet.MaxColumns
                Dim filled = Function(rr As Integer, cc As Integer) ValueOf(GetCell(rr, cc, False)) IsNot Nothing
                If inside(r + dr, c + dc) Then
                    If filled(r, c) AndAlso filled(r + dr, c + dc) Then
                        Do While inside(r + dr, c + dc) AndAlso filled(r + dr, c + dc)
                            r += dr : c += dc
                        Loop
                    Else
                        Do
                            r += dr : c += dc
                        Loop Until filled(r, c) OrElse Not inside(r + dr, c + dc)
                    End If
                End If
                Return New Range(_ws, r, c, r, c)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim cells As New List(Of Range)
            For r = Row To LastRow
                For c = Column To LastColumn
                    cells.Add(New Range(_ws, r, c, r, c))
                Next
            Next
            Return cells.GetEnumerator()
        End Function

        Friend ReadOnly Property IsErrorCell As Boolean
            Get
                Dim cell = GetCell(Row, Column, False)
                If cell Is Nothing Then Return False
                Return cell.CellType = CellType.Error OrElse
                    (cell.CellType = CellType.Formula AndAlso cell.CachedFormulaResultType = CellType.Error)
            End Get
        End Property

        Private Function GetCell(r As Integer, c As Integer, create As Boolean) As ICell
            Dim rowObj = _ws.Sheet.GetRow(r - 1)
            If rowObj Is Nothing Then
                If Not create Then Return Nothing
                rowObj = _ws.Sheet.CreateRow(r - 1)
            End If
            Dim cell = rowObj.GetCell(c - 1)
            If cell Is Nothing AndAlso create Then cell = rowObj.CreateCell(c - 1)
            Return cell
        End Function

        ' Numbers come back as Double, text as String, an empty cell as Nothing (as Value2 does).
        Friend Shared Function ValueOf(cell As ICell) As Object
            If cell Is Nothing Then Return Nothing
            Dim t = cell.CellType
            If t = CellType.Formula Then t = cell.CachedFormulaResultType
            Select Case t
                Case CellType.Numeric : Return cell.NumericCellValue
                Case CellType.String
                    Dim s = cell.StringCellValue
                    ' A text cell holding an empty string, including a formula result of "", also
                    ' comes back as Nothing, where Excel returns an empty string.
                    Return If(s = "", Nothing, s)
                Case CellType.Boolean : Return cell.BooleanCellValue
                ' Error cells return NPOI's small error code as an Integer, not the large negative
                ' Int32 error values Excel's Value2 returns.
                Case CellType.Error : Return CInt(cell.ErrorCellValue)
                Case Else : Return Nothing
            End Select
        End Function

        Friend Shared Sub SetCell(cell As ICell, value As Object)
            If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                cell.SetBlank()
            ElseIf TypeOf value Is Boolean Then
                cell.SetCellValue(CBool(value))
            ElseIf TypeOf value Is String Then
                Dim d As Double
                If Double.TryParse(CStr(value), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) Then
                    cell.SetCellValue(d)
                Else
                    cell.SetCellValue(CStr(value))
                End If
            ElseIf IsNumeric(value) Then
                cell.SetCellValue(CDbl(value))
            Else
                ' Values that are neither text, Boolean nor numeric are stored as their ToString
                ' text. A DateTime therefore becomes a text cell, not a date as in Excel.
                cell.SetCellValue(value.ToString())
            End If
        End Sub
    End Class

    Public Class WorksheetFunction
        ''' <summary>
        ''' Position (from 1) of the first cell of the range whose text equals the value, ignoring
        ''' case (match type 0); throws when none does, as Excel's Match does.
        ''' </summary>
        Public Function Match(Arg1 As Object, Arg2 As Object, Optional Arg3 As Object = Nothing) As Double
            ' Arg3 is ignored, so matching is always exact on each cell's displayed text, with no
            ' wildcards. Excel's default match type, used when Arg3 is omitted, is approximate on
            ' sorted data instead.
            Dim i = 0
            For Each cell As Range In DirectCast(Arg2, Range)
                i += 1
                If String.Equals(CStr(cell.Text), CStr(Arg1), StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New COMException("Nie można pobrać właściwości Match klasy WorksheetFunction")
        End Function

        Public Function IsError(Arg1 As Object) As Boolean
            Dim r = TryCast(Arg1, Range)
            Return r IsNot Nothing AndAlso r.IsErrorCell
        End Function
    End Class

End Namespace
