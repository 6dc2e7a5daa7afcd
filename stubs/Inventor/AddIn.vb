' Stand-in for Autodesk Inventor's API: how Inventor loads an add-in (the server interface it calls,
' the site it hands to Activate).
Namespace Inventor
    Public Interface ApplicationAddInServer
        Sub Activate(AddInSiteObject As ApplicationAddInSite, FirstTime As Boolean)
        Sub Deactivate()
        Sub ExecuteCommand(CommandID As Integer)
        ReadOnly Property Automation As Object
    End Interface

    Public Class ApplicationAddInSite
        Inherits StubObject

        Public Sub New(app As Application)
            SetValue("Application", app)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return DirectCast(GetValue("Application"), Application)
            End Get
        End Property
    End Class
End Namespace
