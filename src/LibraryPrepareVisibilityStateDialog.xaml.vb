Imports System.Windows

''' <summary>
''' Stays open beside Inventor while the user sets component visibility, and records it into the
''' IAM (LibraryPrepareService.RecordVisibilityState).
''' </summary>
Public Class LibraryPrepareVisibilityStateDialog
    Inherits Window

    ''' <summary>
    ''' The same service instance is used both to count recorded components for the status line and
    ''' to record them, and the document passed in is the only assembly this window ever reads or
    ''' writes.
    ''' </summary>
    Private ReadOnly service As LibraryPrepareService
    Private ReadOnly doc As Inventor.AssemblyDocument

    ''' <summary>
    ''' Raised only after RecordVisibilityState returns without throwing and the status line has
    ''' been refreshed; a failed recording never raises it.
    ''' </summary>
    Public Event StateRecorded()

    Public Sub New(prepareService As LibraryPrepareService, assemblyDoc As Inventor.AssemblyDocument)
        InitializeComponent()
        service = prepareService
        doc = assemblyDoc
        ' Called once here so the count of components already recorded is visible before the user
        ' presses Record.
        ShowStatus()

        AddHandler btnRecord.Click, AddressOf Record_Click
        AddHandler btnClose.Click, Sub() Close()
    End Sub

    Private Sub ShowStatus()
        ' The count is read from the assembly on every call, so after a recording it reflects what
        ' was actually stored, not the number the last recording returned.
        txtStatus.Text = "Nagranych komponentów: " & service.CountMainIamAttributesByPrefix(doc, LibraryPrepareService.VIS_STATE_PREFIX).ToString()
    End Sub

    Private Sub Record_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' If recording throws, the status refresh, the StateRecorded event and the success
            ' message below are all skipped and only the error box is shown.
            Dim count = service.RecordVisibilityState(doc)
            ShowStatus()
            RaiseEvent StateRecorded()
            MessageBox.Show("Nagrano widoczność komponentów: " & count.ToString(), "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Nie udało się nagrać widoczności:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
