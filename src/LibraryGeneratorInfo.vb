Public Class LibraryGeneratorInfo
    Public Property Id As String               ' np. "Generator.ToolboxCatalog"
    Public Property Name As String             ' wyświetlana nazwa
    Public Property Version As String          ' wersja paczki (zewn.)
    Public Property FeatureKey As String       ' klucz licencji / funkcjonalności 
    Public Property PackagePath As String      ' np. CONTENT/Catalogs/CatalogX_v1.2.0.cg.pkg
    Public Property EntryAssembly As String    ' opcjonalnie: zewnętrzny plugin późniejszy
    Public Property EntryType As String        ' typ do utworzenia (namespace.class)
    Public Property MinHostVersion As String   ' minimalny wymagany EvtaVo
    Public Property Icon16Path As String
    Public Property Icon32Path As String
    Public Property SupportedContexts As List(Of String)

    ''' <summary>
    ''' Starts empty so callers can add without a null check. A JSON entry without this key keeps
    ''' the empty list.
    ''' </summary>
    Public Sub New()
        SupportedContexts = New List(Of String)()
    End Sub
End Class
