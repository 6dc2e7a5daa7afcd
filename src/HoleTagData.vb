Imports Inventor

''' <summary>
''' Etykieta jednego wiersza tabeli konturu przy rozsuwaniu: etykieta, jej obrys, obrys linii
''' odniesienia i wyznaczona nowa pozycja (Nothing, gdy etykieta zostaje).
''' </summary>
Friend Class HoleTagData
    Public Property Tag As HoleTag
    Public Property TagBox As Box2d
    Public Property LeaderBox As Box2d
    Public Property NowaPozycja As Point2d
End Class
