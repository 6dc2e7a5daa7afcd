Public Interface IRoboGenerator

    ReadOnly Property Id As String

    ReadOnly Property DisplayName As String

    ''' <summary>
    ''' All input to a run arrives through the context argument.
    ''' </summary>
    Sub Run(context As RoboGeneratorContext)

End Interface

''' <summary>
''' What a generator gets for one run: Inventor, the library it comes from, its library entry, the
''' folder its package was unpacked to and the window to own its dialogs.
''' </summary>
Public Class RoboGeneratorContext
    Public Property Application As Inventor.Application
    Public Property LibraryPath As String
    Public Property Item As LibraryItem
    Public Property PackageFolder As String
    Public Property Owner As System.Windows.Window
End Class
