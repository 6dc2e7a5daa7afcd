' Handles the copy button by disabling the window's inputs, starting a progress spinner and
' letting WPF paint that state before the project copy runs inside a wrapper that handles Inventor
' and the background. Any exception is shown in a message box, and the finally block always stops
' the spinner and re-enables the controls it disabled.
Imports Inventor
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Runtime.Remoting
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Public Class ROBOCLEANER
    Inherits Window
    Implements TeldenexWindow

    ''' <summary>
    ''' Awaiting an empty Render-priority action lets queued layout and rendering work run first, so
    ''' the disabled controls and the spinner actually appear on screen.
    ''' </summary>
    Private Async Function ForceUiRefreshAsync() As Task
        Await _uiDispatcher.InvokeAsync(Sub()
                                        End Sub, DispatcherPriority.Render)
    End Function

    Private Async Sub Btn_Kopiuj_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Btn_Kopiuj.Click
        SetBusyState(True)
        Spinner.Start(hwndOknoGlowne, Me, Nothing, "Przygotowanie kopiowania...")
        Spinner_ClearStage()
        Spinner_UpdateProgress(0)

        Btn_Kopiuj.IsEnabled = False
        Btn_Folder.IsEnabled = False
        Btn_Podglad.IsEnabled = False
        StackPanel_SchematNazw.IsEnabled = False
        MyTreeView.IsEnabled = False
        ZAKŁADKI.IsEnabled = False

        ' Without this yield, the busy state might not be painted before the copy starts.
        Await ForceUiRefreshAsync()

        Try
            RunWithCleanerWhiteBackgroundAndFrozenInventor(Sub()
                                                               ExecuteProjectCopy()
                                                           End Sub)
        Catch ex As Exception
            MessageBox.Show("Błąd: " & ex.Message, "Błąd kopiowania", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            RestoreInventorZeroDocUiIfNeeded()

            StopSpinnerSafely()
            SetBusyState(False)
            Btn_Kopiuj.IsEnabled = True
            Btn_Folder.IsEnabled = True
            Btn_Podglad.IsEnabled = True
            StackPanel_SchematNazw.IsEnabled = True
            MyTreeView.IsEnabled = True
            ZAKŁADKI.IsEnabled = True
        End Try
    End Sub
End Class
