Imports System.Windows

''' <summary>
''' Stays open beside Inventor while the user sets parameter values, and records the chosen ones
''' into the IAM (LibraryPrepareService.RecordParameterState).
''' </summary>
Public Class LibraryPrepareParameterStateDialog
    Inherits Window

    ''' <summary>
    ''' The service does every read and write of the IAM. The dialog only holds the user's ticks.
    ''' </summary>
    Private ReadOnly service As LibraryPrepareService
    Private ReadOnly doc As Inventor.AssemblyDocument
    ''' <summary>
    ''' Replaced on each LoadChoices, so ticks not yet recorded are lost on Refresh or after
    ''' recording.
    ''' </summary>
    Private choices As List(Of RoboOutputParameterChoice)

    ''' <summary>
    ''' Raised only after a successful recording, so the owner can update anything that shows the
    ''' stored state.
    ''' </summary>
    Public Event StateRecorded()

    Public Sub New(prepareService As LibraryPrepareService, assemblyDoc As Inventor.AssemblyDocument)
        InitializeComponent()
        service = prepareService
        doc = assemblyDoc
        LoadChoices()

        ' Refresh reads the model again and discards ticks that were not recorded.
        AddHandler btnRefresh.Click, Sub() LoadChoices()
        AddHandler btnRecord.Click, AddressOf Record_Click
        AddHandler btnClose.Click, Sub() Close()
    End Sub

    Private Sub LoadChoices()
        choices = service.GetOutputParameterChoices(doc)
        dgParameters.ItemsSource = choices
    End Sub

    Private Sub Record_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Commits a pending cell edit, so the checkbox clicked last is counted.
            dgParameters.CommitEdit()
            ' Values are read again, so what is recorded is what the model has now.
            Dim included As New HashSet(Of String)(choices.Where(Function(c) c.IsIncluded).Select(Function(c) c.Name), StringComparer.OrdinalIgnoreCase)
            Dim current = service.GetOutputParameterChoices(doc)
            For Each c In current
                c.IsIncluded = included.Contains(c.Name)
            Next
            Dim count = service.RecordParameterState(doc, current)
            ' Reloaded after recording, so Note shows the stored values and only the recorded
            ' parameters are ticked.
            LoadChoices()
            RaiseEvent StateRecorded()
            MessageBox.Show("Nagrano parametrów: " & count.ToString(), "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Nie udało się nagrać parametrów:" & vbCrLf & ex.Message, "ROBO LIBRARY", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
