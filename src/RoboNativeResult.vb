' Defines the switches and millimetre tolerances for thread recognition and imported sheet-metal
' conversion, plus a result object whose counters Summary renders as one status line.
Option Strict On
Option Explicit On

Public Class RoboNativeOptions
    Public Property RecognizeThreads As Boolean = True
    Public Property ApplyFitTolerances As Boolean = False
    Public Property MatchToleranceMm As Double = 0.01
    Public Property GeometryToleranceMm As Double = 0.001
    Public Property DiameterReductionMm As Double = 1.0
    Public Property MaxThreadDiameterChangeMm As Double = 0.02
    Public Property MaxShapeErrorMm3 As Double = 0.01
    Public Property ConvertImportedSheetMetal As Boolean = True
    Public Property MaxImportedSheetThicknessMm As Double = 5.0
End Class

Public Class RoboNativeResult
    ''' <summary>
    ''' Starts as "ERROR", so a result whose status is never set reports failure.
    ''' </summary>
    Public Property Status As String = "ERROR"
    Public Property Detected As Integer
    Public Property Groups As Integer
    Public Property Converted As Integer
    Public Property FailedGroups As Integer
    Public Property SkippedFaces As Integer
    Public ReadOnly Errors As New List(Of String)

    Public Function Summary() As String
        ' The text leaves out Groups and the Errors list; only the status and the detected,
        ' converted, failed-group and skipped-face counts appear.
        Return String.Format("ROBONATIVE: {0}; otwory={1}; wykonano={2}; bledne grupy={3}; pominiete powierzchnie={4}", Status, Detected, Converted, FailedGroups, SkippedFaces)
    End Function
End Class
