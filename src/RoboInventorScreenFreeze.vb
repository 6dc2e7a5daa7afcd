' Nests suspension of screen updating with a depth counter shared by every caller. Only the
' outermost Freeze stores the current ScreenUpdating value and turns updating off, and only the
' Thaw that brings the depth back to zero restores it. For example, Freeze, Freeze, Thaw leaves
' the depth at 1 with updating still off. ForceThaw resets the counter and turns updating on
' regardless of nesting.
Imports Inventor

Module RoboInventorScreenFreeze

    Private _depth As Integer = 0
    Private _previousScreenUpdating As Boolean = True
    Private _hasPrevious As Boolean = False

    Friend Sub Freeze(app As Application, Optional reason As String = "")
        If app Is Nothing Then Exit Sub
        Try
            If _depth = 0 Then
                _previousScreenUpdating = app.ScreenUpdating
                _hasPrevious = True
                app.ScreenUpdating = False
            End If

            _depth += 1
            Log("FREEZE", reason)
        Catch
        End Try
    End Sub

    Friend Sub Thaw(app As Application, Optional reason As String = "")
        If app Is Nothing Then Exit Sub
        Try
            ' An unmatched Thaw at depth 0 does not go negative; it restores the screen state
            ' again.
            If _depth > 0 Then _depth -= 1

            If _depth = 0 Then
                If _hasPrevious Then
                    app.ScreenUpdating = _previousScreenUpdating
                Else
                    ' With no saved value, updating is simply switched on.
                    app.ScreenUpdating = True
                End If
                _hasPrevious = False
            End If

            Log("THAW", reason)
        Catch
            ' Any failure here falls back to ForceThaw so the screen is not left frozen.
            ForceThaw(app, "exception_in_thaw | " & reason)
        End Try
    End Sub

    Friend Sub ForceThaw(app As Application, Optional reason As String = "")
        If app Is Nothing Then Exit Sub
        Try
            _depth = 0
            _hasPrevious = False
            app.ScreenUpdating = True
            Log("FORCE_THAW", reason)
        Catch
        End Try
    End Sub

    Private Sub Log(action As String, reason As String)
        Try
            ' Log failures are swallowed so logging cannot disturb freezing or thawing.
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_ROBODRAW_TIMING_LOG, "ROBO_DRAW_TIMING_log.txt",
                "SCREEN " & action & " | reason=" & reason, "ROBODRAW")
        Catch
        End Try
    End Sub

End Module
