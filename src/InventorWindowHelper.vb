' Brings the Inventor main window to the front by reading its handle from the application object,
' restoring it first if minimized, then calling SetForegroundWindow. Any exception is shown to the
' user in a message box instead of propagating to the caller.
Imports System.Runtime.InteropServices
Public Class InventorWindowHelper

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Win32 show command that returns a minimized window to its previous size and position.
    ''' </summary>
    Private Const SW_RESTORE As Integer = 9

    Public Shared Sub ActivateInventorWindow(inventorApp As Inventor.Application)
        Try
            Dim hwnd As IntPtr = CType(inventorApp.MainFrameHWND, IntPtr)

            ' Jeśli okno jest zminimalizowane, przywracamy je
            If IsIconic(hwnd) Then
                ' Restoring comes before the foreground call so that a minimized window actually
                ' becomes visible.
                ShowWindow(hwnd, SW_RESTORE)
            End If

            ' Wymuszenie na pierwszy plan
            SetForegroundWindow(hwnd)
        Catch ex As Exception
            System.Windows.MessageBox.Show("Nie udało się aktywować okna Inventora: " & ex.Message)
        End Try
    End Sub
End Class
