' Plain settings holder for one manual insert session, with no logic of its own.
Option Strict On
Option Explicit On

Public Class RoboManualInsertSession

    Public Property Mode As RoboManualInsertMode = RoboManualInsertMode.AutoScrews

    Public Property LengthLimitMm As Double

    ''' <summary>
    ''' Starts as an empty list, so callers can add mount points without creating one.
    ''' </summary>
    Public Property Mounts As List(Of RoboManualMountPoint) =
        New List(Of RoboManualMountPoint)

    Public Property LengthMode As RoboManualInsertLengthMode =
        RoboManualInsertLengthMode.SessionWide

End Class
