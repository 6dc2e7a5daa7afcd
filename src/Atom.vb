''' <summary>
''' Shared enums, a record of hole clearance sizes in millimetres with a validity flag, and a
''' one-method window interface.
''' </summary>
Public Enum TypSymbolu
    part
    Sheet
    Assy
End Enum

Public Enum AnalysisScope
    TopAssembly
    AllParts
End Enum

Public Enum TypSiatki
    Siatka4x4
    Siatka2x2
    Siatka1x2
    Siatka1x1
End Enum

Public Structure RoboClearanceDimsMm
    Public HoleDiaMm As Double
    Public CounterboreDiaMm As Double
    Public CounterboreDepthMm As Double
    Public CountersinkDiaMm As Double
    Public CountersinkAngleDeg As Double
    Public EnvelopeDiaMm As Double
    ''' <summary>
    ''' A new instance starts with every size at 0 and IsValid False.
    ''' </summary>
    Public IsValid As Boolean
End Structure

Public Interface TeldenexWindow
    Sub OnIsSelectedChanged()
End Interface
