Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

' Inventor's part and no more: opens a document, loads the add-in from its .addin manifest (the
' assembly and the class whose Guid is the ClassId), activates it, lists the ribbon it made,
' presses one button if asked, and deactivates it.
' Usage: StartHost <document> [button internal name]
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("Użycie: StartHost <dokument> [nazwa wewnętrzna przycisku]")
            Return 2
        End If
        Try
            Dim app As New Inventor.Application()
            Dim doc = app.Documents.Open(Path.GetFullPath(args(0)))
            Console.WriteLine("Dokument: " & doc.FullFileName)

            Dim dir = AppDomain.CurrentDomain.BaseDirectory
            Dim manifest = XDocument.Load(Path.Combine(dir, "EVTAVO.addin")).Root
            Dim classId As New Guid(manifest.Element("ClassId").Value)
            Dim asm = Assembly.LoadFrom(Path.Combine(dir, manifest.Element("Assembly").Value))
            Dim types As Type()
            Dim loadError As Exception = Nothing
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                loadError = ex.LoaderExceptions.FirstOrDefault()
            End Try
            Dim serverType = types.FirstOrDefault(Function(t) t.GUID = classId AndAlso GetType(Inventor.ApplicationAddInServer).IsAssignableFrom(t))
            If serverType Is Nothing Then
                Throw New TypeLoadException("Nie można załadować klasy " & classId.ToString("B") & " z " & asm.GetName().Name, loadError)
            End If

            Dim server = DirectCast(Activator.CreateInstance(serverType), Inventor.ApplicationAddInServer)
            server.Activate(New Inventor.ApplicationAddInSite(app), True)
            Try
                For Each ribbon As Inventor.Ribbon In app.UserInterfaceManager.Ribbons
                    For Each tab As Inventor.RibbonTab In ribbon.RibbonTabs
                        Console.WriteLine(ribbon.InternalName & " / " & tab.InternalName)
                        For Each panel As Inventor.RibbonPanel In tab.RibbonPanels
                            Console.WriteLine("    " & panel.InternalName)
                            For Each control As Inventor.CommandControl In panel.CommandControls
                                Console.WriteLine("        " & control.InternalName)
                            Next
                        Next
                    Next
                Next

                If args.Length > 1 Then
                    Dim button = app.CommandManager.ControlDefinitions.Cast(Of Inventor.ControlDefinition)().
                        FirstOrDefault(Function(d) String.Equals(d.InternalName, args(1), StringComparison.OrdinalIgnoreCase))
                    If button Is Nothing Then
                        Console.WriteLine("Przycisku " & args(1) & " nie ma (brak licencji?).")
                    Else
                        Console.WriteLine("Naciśnięto " & button.InternalName)
                        button.Execute()
                    End If
                End If
            Finally
                server.Deactivate()
            End Try
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Return 1
        End Try
    End Function
End Module
