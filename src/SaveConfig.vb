''' <summary>
''' Holds four string settings as auto-implemented properties, each defaulting to Nothing.
''' </summary>
Public Class SaveConfig
	Public Property WorkPath As String
	Public Property FolderRysunkow As String
	Public Property MaterialMapString As String
	Public Property AdditionalSuffixes As String
End Class
