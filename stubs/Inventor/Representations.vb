' Stand-in for Autodesk Inventor's API: an assembly's view representations and the model states of
' a part or an assembly, written from the add-in's calls. Each starts with one, active; the names
' and the active one are kept in the document's file (see DocumentStore).
Namespace Inventor

    Partial Public Class AssemblyComponentDefinition
        Public ReadOnly Property RepresentationsManager As RepresentationsManager = New DesignViewRepresentationsManager()
    End Class

    Partial Public Class RepresentationsManager
        Public Sub New()
            DesignViewRepresentations = New DesignViewRepresentations() With {.Manager = Me}
            ActiveDesignViewRepresentation = DesignViewRepresentations.Add("Domyślny")
        End Sub

        Public ReadOnly Property DesignViewRepresentations As DesignViewRepresentations
        Public Property ActiveDesignViewRepresentation As DesignViewRepresentation
    End Class

    Partial Public Class DesignViewRepresentations
        Friend Manager As RepresentationsManager

        Public Function Add(name As String) As DesignViewRepresentation
            Return DirectCast(AddItem(New DesignViewRepresentation() With {.Name = name, .Manager = Manager}), DesignViewRepresentation)
        End Function
    End Class

    Partial Public Class DesignViewRepresentation
        Friend Manager As RepresentationsManager
        Public Property Name As String = ""

        Public Sub Activate()
            Manager.ActiveDesignViewRepresentation = Me
        End Sub
    End Class

    Partial Public Class ComponentDefinition
        Public ReadOnly Property ModelStates As New ModelStates()
    End Class

    Public Class ModelStates
        Inherits StubCollection

        Public Sub New()
            ActiveModelState = Add("[Główny]")
        End Sub

        Public Property ActiveModelState As ModelState

        Public Function Add(name As String) As ModelState
            Return DirectCast(AddItem(New ModelState() With {.Name = name, .Owner = Me}), ModelState)
        End Function
    End Class

    Public Class ModelState
        Inherits StubObject
        Friend Owner As ModelStates
        Public Property Name As String = ""

        Public Sub Activate()
            Owner.ActiveModelState = Me
        End Sub
    End Class
End Namespace
