' Helper members for the browser window. It restores and activates the window after the prepare
' dialog closes, and holds private data classes for insert, extract and library-add work. It also
' waits for the spinner dispatcher to appear and searches the visual tree for elements of a given
' type.
Imports System.IO.Compression
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Text.Encoding

Partial Public Class ROBO_LIBRARY_Browser
    Inherits Window

    ''' <summary>
    ''' Clears the prepareDialog reference before restoring the window, and swallows any exception
    ''' from showing or activating it, so this close handler never throws.
    ''' </summary>
    Private Sub PrepareDialogClosed()
        prepareDialog = Nothing
        Try
            Me.Show()
            Me.WindowState = WindowState.Normal
            Me.Activate()
        Catch

        End Try
    End Sub

    Private Class InsertExtractTarget
        Public Property EntryName As String
        Public Property TargetPath As String
    End Class

    Private Class InsertConflictDecision
        Public Property TargetPath As String
        Public Property ExistingPath As String
        Public Property UseExisting As Boolean
        Public Property Overwrite As Boolean
        Public Property DeleteExistingPaths As New List(Of String)
    End Class

    Private Class ActiveAssemblyUsageIndex
        ''' <summary>
        ''' Both sets compare case-insensitively, so paths or names that differ only in letter case
        ''' count as one entry.
        ''' </summary>
        Public Property ReferencedPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property ReferencedModelBaseNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private Class PendingLibraryAdd
        Public Property Node As AssemblyTreeNode
        Public Property Description As String
        Public Property Tags As List(Of String)
        Public Property Children As List(Of String)
        Public Property IsVisible As Boolean
        Public Property PreviewBytes As Byte()
        Public Property DisplayName As String
    End Class

    ''' <summary>
    ''' Czeka aż spinner będzie dostępny po pokazaniu okna
    ''' </summary>
    Private Async Function WaitUntilSpinnerReady() As Task
        ' Polls every 50 ms for about 3 seconds at most; on timeout it returns without error, so
        ' callers must still check SpinnerDispatcher.
        Dim maxWait = TimeSpan.FromSeconds(3)
        Dim start = DateTime.Now

        While spinnerMgr.SpinnerDispatcher Is Nothing AndAlso (DateTime.Now - start) < maxWait
            Await Task.Delay(50)
        End While
    End Function

    ''' <summary>
    ''' Depth-first search that yields each match before its descendants and keeps searching below
    ''' matches; a Nothing argument yields an empty sequence.
    ''' </summary>
    Private Iterator Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
        If depObj IsNot Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                If TypeOf child Is T Then Yield CType(child, T)
                For Each grandChild In FindVisualChildren(Of T)(child)
                    Yield grandChild
                Next
            Next
        End If
    End Function

End Class
