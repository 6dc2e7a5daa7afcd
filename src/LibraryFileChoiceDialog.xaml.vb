' A WPF dialog that lists the .mycc files found directly in one folder and lets the user either
' pick one or ask to create a new library. The constructor fills the list once. Both buttons set
' SelectedFilePath or CreateNewRequested, then set DialogResult to True and close, so callers read
' those properties only after a True result. A double-click on a row goes through the use-existing
' button's checks.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class LibraryFileChoiceDialog
    Inherits Window

    Private ReadOnly _folder As String

    Public ReadOnly Property SelectedFilePath As String
    Public ReadOnly Property CreateNewRequested As Boolean

    Public Sub New(folder As String)
        InitializeComponent()
        _folder = folder
        txtFolder.Text = folder
        LoadLibraries()
    End Sub

    Private Sub LoadLibraries()
        Dim items As New List(Of LibraryFilePickItem)

        If Directory.Exists(_folder) Then
            ' Only the top level of the folder is searched. A missing folder leaves the list
            ' empty, which shows the empty panel and disables the use-existing button.
            For Each path In Directory.GetFiles(_folder, "*.mycc", SearchOption.TopDirectoryOnly)
                Dim fi As New FileInfo(path)
                items.Add(New LibraryFilePickItem With {
                    .FileName = fi.Name,
                    .FullPath = fi.FullName,
                    .ModifiedText = fi.LastWriteTime.ToString("dd.MM.yyyy HH:mm"),
                    .SizeText = FormatSize(fi.Length)
                })
            Next
        End If

        items = items.OrderBy(Function(i) i.FileName, StringComparer.OrdinalIgnoreCase).ToList()
        lstLibraries.ItemsSource = items

        Dim hasLibraries = items.Count > 0
        lstLibraries.Visibility = If(hasLibraries, Visibility.Visible, Visibility.Collapsed)
        emptyPanel.Visibility = If(hasLibraries, Visibility.Collapsed, Visibility.Visible)
        btnUseExisting.IsEnabled = hasLibraries

        ' When exactly one library exists it is preselected, so the user can confirm it right
        ' away.
        If items.Count = 1 Then lstLibraries.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Thresholds step by 1024, for example 1536 bytes gives "1.5 KB" and 2097152 bytes gives "2.0
    ''' MB". Anything under 1024 stays in whole bytes.
    ''' </summary>
    Private Shared Function FormatSize(bytes As Long) As String
        If bytes < 1024 Then Return bytes.ToString() & " B"
        Dim kb = bytes / 1024.0
        If kb < 1024 Then Return kb.ToString("0.0") & " KB"
        Return (kb / 1024.0).ToString("0.0") & " MB"
    End Function

    Private Sub btnUseExisting_Click(sender As Object, e As RoutedEventArgs)
        Dim item = TryCast(lstLibraries.SelectedItem, LibraryFilePickItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.FullPath) Then
            MessageBox.Show("Wybierz konkretny plik biblioteki .mycc.", "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' The read-only properties are set through their backing fields, so only these handlers
        ' can change them.
        _SelectedFilePath = item.FullPath
        _CreateNewRequested = False
        DialogResult = True
        Close()
    End Sub

    Private Sub btnCreateNew_Click(sender As Object, e As RoutedEventArgs)
        _SelectedFilePath = Nothing
        _CreateNewRequested = True
        DialogResult = True
        Close()
    End Sub

    Private Sub lstLibraries_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If lstLibraries.SelectedItem IsNot Nothing Then
            ' The handler is reused so the same selection check and result setting apply.
            btnUseExisting_Click(sender, e)
        End If
    End Sub
End Class

''' <summary>
''' One .mycc file found in the chosen folder, as the list shows it.
''' </summary>
Public Class LibraryFilePickItem
    Public Property FileName As String
    Public Property FullPath As String
    Public Property ModifiedText As String
    Public Property SizeText As String
End Class
