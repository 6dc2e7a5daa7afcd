Imports Inventor

''' <summary>
''' Klasa pomocnicza do przechowywania pary setów ordinate (Poziomy i Pionowy).
''' </summary>
Friend Class LorbetorSideOrdinateSetPair

    ''' <summary>
    ''' Both properties stay Nothing until a caller assigns a set.
    ''' </summary>
    Public Property HorizontalSet As OrdinateDimensionSet
    Public Property VerticalSet As OrdinateDimensionSet


End Class
