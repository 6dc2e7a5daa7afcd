' Lists the parameter rename choices that LibraryPrepareService offers for an assembly, lets the
' user tick them and filter the grid by usage, and runs the service's rename either as a dry run
' or for real. RunRename collects the ticked items and locks the window. It then shows a spinner
' and passes the service a progress callback that pumps the dispatcher, because the service call
' runs on the UI thread. When the call returns, RenameFinished is raised and a summary of the
' result counts is shown. A real run also reloads the choices.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class LibraryPrepareRenameParametersDialog
    Inherits Window

    Private ReadOnly service As LibraryPrepareService
    Private ReadOnly asm As Inventor.AssemblyDocument
    ''' <summary>
    ''' Default view of Choices. The grid shows this same view, so its Filter decides which rows are
    ''' visible.
    ''' </summary>
    Private parametersView As ICollectionView

    Public ReadOnly Property Choices As New ObservableCollection(Of LibraryPrepareRenameParameterChoice)

    ''' <summary>
    ''' Raised after each completed run, dry or real, before the summary box. It is not raised when
    ''' the service call throws.
    ''' </summary>
    Public Event RenameFinished()

    Public Sub New(prepareService As LibraryPrepareService, assemblyDoc As Inventor.AssemblyDocument)
        InitializeComponent()

        service = prepareService
        asm = assemblyDoc
        dgParameters.ItemsSource = Choices
        parametersView = CollectionViewSource.GetDefaultView(Choices)
        parametersView.Filter = AddressOf FilterPredicate

        LoadChoices()
    End Sub

    Private Sub LoadChoices()
        ' Clearing first keeps a reload after a real rename from adding rows twice.
        Choices.Clear()

        For Each item In service.GetRenameParameterChoices(asm)
            Choices.Add(item)
        Next

        ' Re-applies the filter and updates the visible/total count text.
        RefreshFilter()
    End Sub

    Private Sub btnSelectAll_Click(sender As Object, e As RoutedEventArgs)
        ' Ticks every choice, including ones hidden by the current filter. RunRename reads Choices
        ' rather than the view, so hidden ticked items are renamed too.
        For Each item In Choices
            item.IsSelected = True
        Next
    End Sub

    Private Sub btnSelectNone_Click(sender As Object, e As RoutedEventArgs)
        For Each item In Choices
            item.IsSelected = False
        Next
    End Sub

    Private Sub btnDryRun_Click(sender As Object, e As RoutedEventArgs)
        RunRename(True)
    End Sub

    Private Sub btnRename_Click(sender As Object, e As RoutedEventArgs)
        RunRename(False)
    End Sub

    Private Sub RunRename(dryRun As Boolean)
        Dim spinner As SpinnerManager = Nothing

        Try
            Dim selected = Choices.Where(Function(x) x.IsSelected).ToList()
            If selected.Count = 0 Then
                MessageBox.Show("Zaznacz przynajmniej jeden parametr.", "LORBETOR LIBRARY", MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If

            If Not dryRun Then
                Dim go = MessageBox.Show(
"Uruchamiasz REALNY RENAME parametrów.

Zmienione zostaną nazwy parametrów w głównym IAM i dokumentach referencyjnych.
Stare reguły i formularze z twardymi nazwami mogą wymagać aktualizacji.

Kontynuować?",
"LORBETOR LIBRARY - potwierdź rename",
MessageBoxButton.YesNo,
MessageBoxImage.Warning)

                If go <> MessageBoxResult.Yes Then Exit Sub
            End If

            ' Controls are disabled before any pumping, so input handled by PumpUi cannot start a
            ' second run or change the selection mid-run.
            btnDryRun.IsEnabled = False
            btnRename.IsEnabled = False
            btnClose.IsEnabled = False
            dgParameters.IsEnabled = False
            Me.Cursor = Input.Cursors.Wait

            spinner = New SpinnerManager
            spinner.Start(
                New System.Windows.Interop.WindowInteropHelper(Me).Handle,
                Me,
                Nothing,
                If(dryRun, "LORBETOR LIBRARY - test rename parametrów...", "LORBETOR LIBRARY - rename parametrów...")
            )
            spinner.UpdateProgressIndeterminate(0, 0)
            spinner.UpdateStatus("Analiza dokumentów referencyjnych...")
            PumpUi()

            ' The service runs synchronously on this thread. The callback gets a message plus
            ' current/total and is the only point where the window can repaint.
            Dim result As LibraryPrepareRenameParametersResult =
                service.RenameParametersToLorbetorPrefix(
                    asm,
                    selected,
                    dryRun,
                    Sub(message As String, current As Integer, total As Integer)
                        ' Errors from progress reporting are swallowed so they cannot abort the
                        ' rename.
                        Try
                            If spinner IsNot Nothing Then
                                ' A positive total gives a clamped percentage: current 3 of total
                                ' 8 gives 37.5, which CInt rounds to 38. A total of 0 or less
                                ' switches to indeterminate mode with only the message.
                                If total > 0 Then
                                    Dim pct As Integer = CInt(Math.Max(0, Math.Min(100, (current / total) * 100)))
                                    spinner.Update(message, pct)
                                Else
                                    spinner.UpdateStatus(message)
                                    spinner.UpdateProgressIndeterminate(0, 0)
                                End If
                            End If
                            PumpUi()
                        Catch
                        End Try
                    End Sub)

            spinner.UpdateStatus("Przygotowanie raportu...")
            PumpUi()
            RaiseEvent RenameFinished()

            Try
                ' Stopped and cleared here, so the spinner is gone before the modal summary
                ' appears and the Finally block does not stop it a second time.
                If spinner IsNot Nothing Then
                    spinner.Stop()
                    spinner = Nothing
                End If
            Catch
            End Try

            MessageBox.Show("Rename parametrów zakończony." & vbCrLf & vbCrLf &
                            "Tryb: " & If(result.DryRun, "TEST / DRY RUN", "REALNY RENAME") & vbCrLf &
                            "Pozycji w mapie: " & result.RenameMapCount.ToString() & vbCrLf &
                            "Sprawdzono dokumentów: " & result.CheckedDocuments.ToString() & vbCrLf &
                            "TEST - do zmiany: " & result.WouldRenameCount.ToString() & vbCrLf &
                            "Realnie zmieniono: " & result.RenamedCount.ToString() & vbCrLf &
                            "Już było zmienione: " & result.AlreadyRenamedCount.ToString() & vbCrLf &
                            "Konflikty: " & result.ConflictCount.ToString() & vbCrLf &
                            "Błędy: " & result.ErrorCount.ToString() & vbCrLf & vbCrLf &
                            "Raport:" & vbCrLf & result.ReportPath,
                            "LORBETOR LIBRARY - parametry LORBETOR_",
                            MessageBoxButton.OK,
                            If(result.ErrorCount > 0 OrElse result.ConflictCount > 0, MessageBoxImage.Warning, MessageBoxImage.Information))

            ' Only a real rename changes parameter names, so only then are the choices reloaded
            ' from the assembly.
            If Not dryRun Then
                LoadChoices()
            End If
        Catch ex As Exception
            MessageBox.Show("Nie udało się wykonać rename parametrów:" & vbCrLf & ex.Message,
                            "LORBETOR LIBRARY",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        Finally
            Try
                ' Matters on the error path, where the spinner is still running.
                If spinner IsNot Nothing Then spinner.Stop()
            Catch
            End Try

            btnDryRun.IsEnabled = True
            btnRename.IsEnabled = True
            btnClose.IsEnabled = True
            dgParameters.IsEnabled = True
            Me.Cursor = Nothing
        End Try
    End Sub

    Private Sub PumpUi()
        Try
            ' Invoking an empty delegate at Background priority makes the dispatcher first handle
            ' queued work of higher priority, such as layout, rendering and input, so the window
            ' updates during the long call.
            Dispatcher.Invoke(Sub()
                              End Sub, System.Windows.Threading.DispatcherPriority.Background)
        Catch
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Function FilterPredicate(obj As Object) As Boolean
        Dim choice = TryCast(obj, LibraryPrepareRenameParameterChoice)
        ' Items that are not choices are never shown.
        If choice Is Nothing Then Return False

        Dim usedFilter = GetSelectedComboText(cboUsedFilter)
        ' Only TAK or NIE narrow the list. Any other combo text lets every choice through.
        If String.Equals(usedFilter, "TAK", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(usedFilter, "NIE", StringComparison.OrdinalIgnoreCase) Then

            ' A UsedInfo of Nothing counts as empty, so such choices are hidden under either
            ' filter value. The comparison ignores case and surrounding spaces.
            If Not String.Equals((If(choice.UsedInfo, "")).Trim(), usedFilter, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        End If

        Return True
    End Function

    Private Function GetSelectedComboText(cbo As ComboBox) As String
        If cbo Is Nothing OrElse cbo.SelectedItem Is Nothing Then Return ""

        ' ComboBoxItem entries carry their text in Content. Other item types fall back to
        ' ToString.
        Dim item = TryCast(cbo.SelectedItem, ComboBoxItem)
        If item IsNot Nothing Then
            Return (If(item.Content, "")).ToString()
        End If

        Return cbo.SelectedItem.ToString()
    End Function

    Private Sub RefreshFilter()
        ' Guards against calls made before the named controls are connected, such as change events
        ' fired during InitializeComponent.
        If txtCount Is Nothing Then Return

        If parametersView IsNot Nothing Then
            parametersView.Refresh()
        End If

        Dim visibleCount As Integer = 0
        If parametersView IsNot Nothing Then
            ' ICollectionView exposes no count, so visible rows are counted by enumerating it. For
            ' example, 12 of 40 choices matching gives "Parametry: 12 / 40".
            For Each _obj In parametersView
                visibleCount += 1
            Next
        ElseIf Choices IsNot Nothing Then
            visibleCount = Choices.Count
        End If

        Dim totalCount As Integer = If(Choices Is Nothing, 0, Choices.Count)
        txtCount.Text = "Parametry: " & visibleCount.ToString() & " / " & totalCount.ToString()
    End Sub

    Private Sub FilterControl_Changed(sender As Object, e As RoutedEventArgs)
        If txtCount Is Nothing Then Return

        RefreshFilter()
    End Sub

    Private Sub btnResetFilters_Click(sender As Object, e As RoutedEventArgs)
        ' Returns the usage combo to its first entry and re-applies the filter.
        If cboUsedFilter IsNot Nothing Then cboUsedFilter.SelectedIndex = 0
        RefreshFilter()
    End Sub

End Class
