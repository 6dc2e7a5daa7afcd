' Contract for creating holes in an Inventor part definition at a collection of points; each
' method fixes one hole variant, set by which of screw size, hole type, diameter, depth and fit it
' takes.
Imports Inventor

Public Interface IRoboHoleExecutor
    Sub WykonajOtwZClearanceInfo(targetDef As PartComponentDefinition, pts As ObjectCollection, screwSize As String, holeType As String)
    Sub WykonajOtwGwintowanyPrzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, screwSize As String)
    Sub WykonajOtwGwintowanyNieprzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, screwSize As String, depth As Double)
    Sub WykonajOtwZwyklyPrzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double)
    Sub WykonajOtwZwyklyNieprzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double, depth As Double)

    ''' <summary>
    ''' The fit variants add a fit string to the plain through and blind calls.
    ''' </summary>
    Sub WykonajOtwZwyklyPrzechodniZPasowaniem(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double, fit As String)
    Sub WykonajOtwZwyklyNieprzechodniZPasowaniem(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double, depth As Double, fit As String)
End Interface
