''' <summary>
''' Code-behind for the splash window, adding no members of its own.
''' </summary>
Public Class SplashWindow

End Class
