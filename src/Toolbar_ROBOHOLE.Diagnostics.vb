Imports Inventor

Partial Public Class Toolbar_ROBOHOLE

    ''' <summary>
    ''' Log lines and short texts of ROBO HOLE's join and manual-insert steps (ThisRule_ROBOHOLE
    ''' imports this class). Lines go to ROBOHOLE\robohole_copy_log.txt, the file the manual-insert
    ''' session clears, only while RoboLog.ENABLE_JOIN_FILE_LOG is on.
    ''' </summary>
    Public NotInheritable Class ToolbarRoboholeDiagnostics

        ''' <summary>
        ''' Both log helpers write to this one file, so join and manual-insert lines end up
        ''' interleaved in it and are told apart only by their "[JOIN]" or "[MANUAL INSERT]" prefix.
        ''' </summary>
        Private Const LogFileName As String = "robohole_copy_log.txt"
        Private Const LogSubFolder As String = "ROBOHOLE"

        ''' <summary>
        ''' The private constructor means the class is never instantiated; every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Sub JoinLog(text As String)
            ' The prefix is added here, before RoboLog gets the text, and the flag is passed along
            ' for RoboLog to decide whether anything is written.
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_JOIN_FILE_LOG, LogFileName, "[JOIN] " & text, LogSubFolder)
        End Sub

        Public Shared Sub JoinLogSep(Optional title As String = Nothing)
            ' The separator is 60 dashes, then a space and the title when one is given. A blank or
            ' whitespace-only title gives the dashes alone.
            JoinLog(New String("-"c, 60) & If(String.IsNullOrWhiteSpace(title), "", " " & title))
        End Sub

        Public Shared Sub ManualInsertLog(text As String)
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_JOIN_FILE_LOG, LogFileName, "[MANUAL INSERT] " & text, LogSubFolder)
        End Sub

        Public Shared Sub ManualInsertLogSep(Optional title As String = Nothing)
            ManualInsertLog(New String("-"c, 60) & If(String.IsNullOrWhiteSpace(title), "", " " & title))
        End Sub

        ''' <summary>
        ''' Inventor API lengths are in centimetres, so times 10 gives mm, with at most three
        ''' decimals, no trailing zeros and a dot separator whatever the culture. For example, 2.5
        ''' cm gives "25" and 0.125 cm gives "1.25".
        ''' </summary>
        Private Shared Function Mm(valueCm As Double) As String
            Return (valueCm * 10.0).ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Model point in mm, e.g. "(10; 0; 5) mm".
        ''' </summary>
        Public Shared Function JoinPoint3dText(p As Point) As String
            If p Is Nothing Then Return "Nothing"
            Return "(" & Mm(p.X) & "; " & Mm(p.Y) & "; " & Mm(p.Z) & ") mm"
        End Function

        ''' <summary>
        ''' This is the 2D counterpart of JoinPoint3dText, with the same mm conversion and the same
        ''' "Nothing" text for a missing point.
        ''' </summary>
        Public Shared Function JoinPoint2dText(p As Point2d) As String
            If p Is Nothing Then Return "Nothing"
            Return "(" & Mm(p.X) & "; " & Mm(p.Y) & ") mm"
        End Function

        Private Shared Function OccurrenceText(o As Object) As String
            Try
                ' The property is read late-bound, so the method accepts any object. An object
                ' without ContainingOccurrence, or any failed read, falls to the empty suffix
                ' instead of throwing.
                Dim occ = TryCast(CallByName(o, "ContainingOccurrence", CallType.Get), ComponentOccurrence)
                If occ IsNot Nothing Then Return " | occ=" & RoboLog.OccFullPath(occ)
            Catch
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Surface type, transient key and, for a proxy, its occurrence.
        ''' </summary>
        Public Shared Function JoinFaceText(f As Face) As String
            If f Is Nothing Then Return "Nothing"
            Try
                ' A failure reading the surface type or the key becomes "<face: message>", so a
                ' log call never throws to its caller.
                Return f.SurfaceType.ToString() & " | key=" & f.TransientKey.ToString() & OccurrenceText(f)
            Catch ex As Exception
                Return "<face: " & ex.Message & ">"
            End Try
        End Function

        Public Shared Function JoinEdgeText(e As Edge) As String
            If e Is Nothing Then Return "Nothing"
            Try
                Dim text = e.GeometryType.ToString() & " | key=" & e.TransientKey.ToString()
                Dim circle = TryCast(e.Geometry, Circle)
                ' Only circular edges get a diameter (twice the radius, in mm) and a centre. For
                ' example, a radius of 0.4 cm gives "Dmm=8".
                If circle IsNot Nothing Then text &= " | Dmm=" & Mm(circle.Radius * 2.0) & " | center=" & JoinPoint3dText(circle.Center)
                Return text & OccurrenceText(e)
            Catch ex As Exception
                Return "<edge: " & ex.Message & ">"
            End Try
        End Function

        ''' <summary>
        ''' A face with its plane (root point, normal) or cylinder (axis point, diameter).
        ''' </summary>
        Public Shared Function DescribeFaceProxySurface(f As Face) As String
            If f Is Nothing Then Return "Nothing"
            ' The base text is built first and kept, so a failed geometry read below only appends
            ' "<geometry: message>".
            Dim text = JoinFaceText(f)
            Try
                Dim plane = TryCast(f.Geometry, Plane)
                If plane IsNot Nothing Then
                    Dim n As UnitVector = plane.Normal
                    ' The normal's components are unitless, so they get three decimals directly
                    ' with no mm conversion.
                    Return text & " | root=" & JoinPoint3dText(plane.RootPoint) & " | normal=(" &
                        String.Join("; ", {n.X, n.Y, n.Z}.Select(Function(v) v.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture))) & ")"
                End If
                Dim cylinder = TryCast(f.Geometry, Cylinder)
                If cylinder IsNot Nothing Then
                    Return text & " | axisPoint=" & JoinPoint3dText(cylinder.BasePoint) & " | Dmm=" & Mm(cylinder.Radius * 2.0)
                End If
            Catch ex As Exception
                Return text & " | <geometry: " & ex.Message & ">"
            End Try
            ' Faces that are neither a plane nor a cylinder get only the base face text.
            Return text
        End Function

    End Class

End Class
