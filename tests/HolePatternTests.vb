Imports Inventor

' ROBO HOLE, OTWORY NOWE (part "hole"), from the entry: the rule of the line method's automatic pitch.
Public Class HolePatternTests
    Inherits RoboHoleSession

    Public Sub New()
        MyBase.New("evtavo-pattern-")
    End Sub

    ' METODA LINI, AUTO ROZSTAW, the long sides of the plate's top face (y = 0 and 60 mm) and the first of them again
    ' picked: 5 holes on the line midway between them. Equal gaps of (100 - 2 x 2 mm margin - Ø8) / 4 = 22 mm, down to
    ' the 2.5 mm grid: 20 mm; the outer pair are the dowels.
    <Fact>
    Public Sub LineMethod_AutoPitch_SpreadsTheRowOnTheStepGridWithDowelsOutside()
        Dim part = Plate("P.ipt", 0, 2)
        Dim occ = Assembly(part).Single()
        Dim top = FaceZ(part, 1)
        Dim side = Function(y As Double) Proxy(occ, CType(top.Edges, IEnumerable).Cast(Of Edge)().First(
            Function(e) Math.Abs(e.Geometry.StartPoint.Y - y) + Math.Abs(e.Geometry.EndPoint.Y - y) < 0.0001))

        RunRoboHole({"RH_Wzorce", "RH_Wzor3", "RH_WzGwint", "RH_WzThrough=True", "RH_WzScrewSize:M8", "RH_WzDowels=True",
                     "RH_WzDowelSize:Ø8 H7", "RH_WzHoleCount:5", "RH_WzAutoPitch=True"},
                    Proxy(occ, top), side(0), side(6), side(0))

        Assert.Equal({"M8x1.25 30,30", "M8x1.25 50,30", "M8x1.25 70,30", "Ø8 10,30", "Ø8 90,30"}, HoleWalls(Reopened(part)))
    End Sub

End Class
