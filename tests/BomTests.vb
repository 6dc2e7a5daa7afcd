Imports System.Reflection
Imports EVTAVO

' ROBO BOM's Excel step on a BOM.xls made as input, through the Excel stand-in.
Public Class BomTests

    Private Shared Function Row(ParamArray cells As String()) As String
        Return String.Join(vbTab, cells)
    End Function

    <Fact>
    Public Sub ExcelStepDropsZeroRowsSetsSztAndTurnsLengthsIntoCounts()
        Dim dir = Path.Combine(Path.GetTempPath(), "bom-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim bom = Path.Combine(dir, "BOM.xls")
        ' As Inventor exports the parts-only view with the EVTAVO.BOM.xml columns.
        File.WriteAllLines(bom, {
            Row("Pozycja", "Numer części", "Opis", "Materiał", "Numer magazynowy", "Ilość jednostkowa", "ILOŚĆ"),
            Row("1", "P-100", "Płyta", "S235", "", "szt", "2"),
            Row("2", "P-200", "Profil", "S235", "", "6000 mm", "12000 mm"),
            Row("3", "P-300", "Wyłączona", "S235", "", "1", "0"),
            Row("4", "P-400", "Tulejka", "S235", "", "1", "4")})
        Try
            Dim rule As New ThisRule_BOM(New Inventor.Application(), Nothing)
            GetType(ThisRule_BOM).GetMethod("PoprawBomExcel", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(rule, {bom})

            Dim xl As New Microsoft.Office.Interop.Excel.Application()
            Dim wb = xl.Workbooks.Open(bom)
            Dim ws = CType(wb.Sheets("Arkusz1"), Microsoft.Office.Interop.Excel.Worksheet)
            Dim v = CType(ws.UsedRange.Value2, Object(,))
            wb.Close(False)
            xl.Quit()

            Assert.Equal(4, v.GetLength(0))
            Assert.Equal({"P-100", "P-200", "P-400"}, {v(2, 2), v(3, 2), v(4, 2)})
            Assert.Equal({"Szt.", "Szt.", "Szt."}, {v(2, 6), v(3, 6), v(4, 6)})
            Assert.Equal({2.0, 2.0, 4.0}, {v(2, 7), v(3, 7), v(4, 7)})
            ' The length and quantity from before the conversion stay beside the header.
            Assert.Equal({"6000 mm", "12000 mm"}, {v(3, 8), v(3, 9)})
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
