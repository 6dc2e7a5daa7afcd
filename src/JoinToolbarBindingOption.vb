''' <summary>
''' Plain mutable data holder with no logic: identifying text, four independent Boolean usage flags,
''' and library, family and column names.
''' </summary>
Friend Class JoinToolbarBindingOption
    Public Property Kind As String
    Public Property DisplayName As String
    Public Property Profile As String
    Public Property UsageNoCounterbore As Boolean
    Public Property UsageImbus As Boolean
    Public Property UsageStozek As Boolean
    Public Property UsageFitted As Boolean
    ''' <summary>
    ''' These six strings start empty, unlike Kind, DisplayName and Profile, which stay Nothing
    ''' until set.
    ''' </summary>
    Public Property LibraryName As String = ""
    Public Property FamilyFullPath As String = ""
    Public Property FamilyInternalName As String = ""
    Public Property FamilyContentIdentifier As String = ""
    Public Property PrimaryColumnName As String = ""
    Public Property LengthColumnName As String = ""
End Class
