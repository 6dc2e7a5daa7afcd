' Shows the user a modal WPF window listing documents recorded with more than one BOM structure
' type. The constructor keeps the caller's dictionary, keyed by document path, and the report text
' is built from it only when ShowInfo runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO

Public Class BOMInfoDisplay
    Private ReadOnly mixedDocuments As Dictionary(Of String, HashSet(Of String))
    Public Sub New(mixedDocs As Dictionary(Of String, HashSet(Of String)))
        mixedDocuments = mixedDocs
    End Sub
    ''' <summary>
    ''' Starts from a fixed Polish header, then adds one block per entry: file name, full path, and
    ''' the comma-joined BOM types, each followed by a blank line.
    ''' </summary>
    Private Function BuildMixedDocumentsInfo() As String
        Dim info As String = "Z uwagi na to, że pojawiły się części, których różne struktury BOM nie powinny się zdarzyć:" & vbCrLf & vbCrLf
        For Each doc In mixedDocuments
            Dim fileName As String = Path.GetFileName(doc.Key)
            Dim docPath As String = doc.Key
            Dim types As HashSet(Of String) = doc.Value
            info += $"Dokument: {fileName}" & vbCrLf
            info += $"Ścieżka: {docPath}" & vbCrLf
            info += $"Typy BOM: {String.Join(", ", types)}" & vbCrLf & vbCrLf
        Next
        Return info
    End Function
    ''' <summary>
    ''' ShowDialog blocks the caller until the read-only report window is closed.
    ''' </summary>
    Public Sub ShowInfo()
        Dim infoWindow As New Window With {.Title = "Informacje o niespójnych strukturach BOM", .Width = 600, .Height = 400}
        Dim infoTextBox As New System.Windows.Controls.TextBox With {.TextWrapping = TextWrapping.Wrap, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .IsReadOnly = True, .Text = BuildMixedDocumentsInfo(), .AcceptsReturn = True, .AcceptsTab = True}
        infoWindow.Content = infoTextBox
        infoWindow.ShowDialog()
    End Sub
End Class
