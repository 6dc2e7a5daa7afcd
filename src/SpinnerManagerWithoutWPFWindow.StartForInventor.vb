Partial Public Class SpinnerManagerWithoutWPFWindow

    ''' <summary>
    ''' Starts a new run over Inventor's main window: a run already going is stopped at once, the
    ''' spinner follows the active view (ViewActivated) and runs on its own STA thread.
    ''' </summary>
    Public Sub StartForInventor(app As Inventor.Application, statusText As String)
        StopImmediately()

        Dim run As New RunState With {.OwnerHandle = New IntPtr(CLng(app.MainFrameHWND))}
        run.Ui.Status = statusText
        Try
            run.Ui.ViewHandle = New IntPtr(CLng(app.ActiveView.HWND))
        Catch ex As Exception
            Debug.WriteLine("Spinner ActiveView: " & ex.Message)
        End Try

        SyncLock gate
            current = run
        End SyncLock

        Try
            inventorEvents = app.ApplicationEvents
            AddHandler inventorEvents.OnActivateView, AddressOf ViewActivated
        Catch ex As Exception
            inventorEvents = Nothing
            Debug.WriteLine("Spinner events: " & ex.Message)
        End Try

        Dim spinnerThread As New System.Threading.Thread(Sub() RunSpinner(run)) With {.IsBackground = True}
        spinnerThread.SetApartmentState(System.Threading.ApartmentState.STA)
        spinnerThread.Start()
    End Sub

    Public Sub DetachEvents()
        If inventorEvents Is Nothing Then Return
        Try
            RemoveHandler inventorEvents.OnActivateView, AddressOf ViewActivated
        Catch ex As Exception
            Debug.WriteLine("Spinner DetachEvents: " & ex.Message)
        End Try
        inventorEvents = Nothing
    End Sub
End Class
