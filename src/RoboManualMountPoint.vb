Imports Inventor

Public NotInheritable Class RoboManualInsertModeMeta
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Modes without a caption show their enum name instead of failing.
    ''' </summary>
    Public Shared Function Caption(ByVal mode As RoboManualInsertMode) As String
        Select Case mode
            Case RoboManualInsertMode.AutoScrews
                Return "ŚRUBY/KOŁKI"
            Case RoboManualInsertMode.FittedScrews
                Return "ŚRUBY PASOWANE"
            Case RoboManualInsertMode.Washers
                Return "PODKŁADKI"
            Case RoboManualInsertMode.Nuts
                Return "NAKRĘTKI"
            Case RoboManualInsertMode.ThreadInserts
                Return "WKŁADKI"
            Case RoboManualInsertMode.Manual
                Return "MANUAL"
            Case Else
                Return mode.ToString()
        End Select
    End Function
End Class

''' <summary>
''' Only the role and the strings get explicit defaults. DiameterMm and LengthLimitMm start at 0,
''' HasConeSeat at False, and every Inventor reference at Nothing.
''' </summary>
Public Class RoboManualMountPoint
    Public Property InsertRefEdge As Inventor.EdgeProxy
    Public Property DiameterMm As Double
    Public Property CenterPoint As Inventor.Point
    Public Property AxisVector As Inventor.Vector
    Public Property PlanarSeatFace As Inventor.FaceProxy
    Public Property ConeSeatFace As Inventor.FaceProxy
    ''' <summary>
    ''' Nothing here ties this flag to ConeSeatFace being set, so check both.
    ''' </summary>
    Public Property HasConeSeat As Boolean
    Public Property DetectedRole As RoboManualFastenerRole = RoboManualFastenerRole.Unknown
    Public Property DetectedPrimarySizeText As String = ""
    Public Property DebugText As String = ""
    Public Property LengthLimitMm As Double
End Class
