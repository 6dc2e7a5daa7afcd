' Provides the WPF window for preparing the active Inventor assembly as a library model, with
' every action delegated to one shared LibraryPrepareService. Each button handler first asks the
' service for the active assembly, stops with a warning when there is none, runs one service
' operation, and reports the counts it returns in a message box. RefreshView rebuilds the header
' texts and the bound issue list from a fresh validation report, and most actions call it after
' they finish. The recording dialogs open modeless and without an owner while this window hides,
' and their events call back into RefreshView.
Imports System.Collections.ObjectModel
Imports System.Windows

Public Class LibraryPrepareDialog

    ''' <summary>
    ''' Kept only so the constructor can build the service; every later handler reaches Inventor
    ''' through the service.
    ''' </summary>
    Private ReadOnly invApp As Inventor.Application
    ''' <summary>
    ''' Created once per window and passed to each child dialog, so they all work through the same
    ''' service instance.
    ''' </summary>
    Private ReadOnly service As LibraryPrepareService
    ''' <summary>
    ''' Bound as the grid's item source in the constructor, so it is cleared and refilled in place
    ''' rather than replaced, which keeps the binding intact.
    ''' </summary>
    Private Issues As New ObservableCollection(Of LibraryPrepareIssue)

    ''' <summary>
    ''' Builds the service, binds the grid and loads the first report, so the window shows current
    ''' data as soon as it opens.
    ''' </summary>
    Public Sub New(app As Inventor.Application)
        InitializeComponent()

        invApp = app
        service = New LibraryPrepareService(invApp)

        ' The binding is set before the first RefreshView so the initial issues appear without any
        ' rebinding.
        dgIssues.ItemsSource = Issues
        RefreshView()
    End Sub

    ''' <summary>
    ''' Rebuilds the counters and the issue list from a new validation report; with no active
    ''' assembly, it shows placeholder dashes and leaves the list empty.
    ''' </summary>
    Private Sub RefreshView()
        ' Clearing first means an early return for a missing assembly leaves no stale issues from
        ' an earlier report.
        Issues.Clear()

        Dim doc = service.GetActiveAssembly()
        If doc Is Nothing Then
            txtDocumentName.Text = "Brak aktywnego złożenia IAM"
            txtDocumentPath.Text = ""
            txtOccCount.Text = "Occurrence: -"
            txtRoboIdCount.Text = "ROBO_ID: -"
            txtErrorCount.Text = "Błędy: -"
            Return
        End If

        ' Validation runs on every refresh, so the counters and the list always come from the same
        ' report.
        Dim report = service.ValidateAssembly(doc)

        txtDocumentName.Text = report.DocumentName
        txtDocumentPath.Text = report.FullFileName
        txtOccCount.Text = "Occurrence: " & report.OccurrenceCount.ToString()
        txtRoboIdCount.Text = "ROBO_ID: " & report.RoboIdCount.ToString()
        ' The label shows the total issue count, whatever the severities are; the separate error
        ' and warning tallies exist only in btnValidate_Click.
        txtErrorCount.Text = "Problemy: " & report.Issues.Count.ToString()

        ' Items are copied one by one into the bound collection, because replacing it would break
        ' the grid's binding.
        For Each issue In report.Issues
            Issues.Add(issue)
        Next
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As RoutedEventArgs)
        RefreshView()
    End Sub

    ''' <summary>
    ''' Assigns ROBO_ID and ROBO_ADAPTIVE_ID attributes through the service, updates the document,
    ''' refreshes, then shows the per-category counts from the result.
    ''' </summary>
    Private Sub btnAssignIds_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            Dim result = service.AssignRoboIdsAndAdaptive(doc)

            Try
                ' A failed update is swallowed, so the refresh and the summary still appear even
                ' if the model did not rebuild.
                doc.Update2(True)
            Catch
                ' Na razie nie podnosimy tego do użytkownika.
            End Try

            ' The refresh comes before the summary box, so the list already shows the new state
            ' while the user reads the counts.
            RefreshView()

            MessageBox.Show(
                "ROBO_ID dodano: " & result.AddedIds.ToString() &
                ControlChars.NewLine &
                "ROBO_ID już istniało: " & result.ExistingIds.ToString() &
                ControlChars.NewLine &
                "ROBO_ADAPTIVE_ID dodano: " & result.AddedAdaptive.ToString() &
                ControlChars.NewLine &
                "ROBO_ADAPTIVE_ID pominięto: " & result.SkippedAdaptive.ToString() &
                ControlChars.NewLine &
                "Stare ROBO_ADAPTIVE usunięto: " & result.RemovedOldAdaptive.ToString() &
                ControlChars.NewLine &
                "Błędy: " & result.Errors.ToString(),
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )

        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się nadać ROBO_ID:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        End Try
    End Sub

    ''' <summary>
    ''' Exports the TELDENEX attributes through the service and shows the file path that the service
    ''' returns.
    ''' </summary>
    Private Sub btnExportAttributes_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            ' The service chooses the output location; this handler only displays the path it gets
            ' back.
            Dim reportFilePath As String = service.ExportTeldenexAttributesToRoboLog(doc)

            MessageBox.Show(
                "Eksport zakończony:" & ControlChars.NewLine &
                reportFilePath,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )

        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się wykonać odczytu do pliku:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        End Try
    End Sub

    ''' <summary>
    ''' Unsuppresses every occurrence that can be unsuppressed and sets the full visibility sync
    ''' flag, as the summary text states.
    ''' </summary>
    Private Sub btnUnsuppressAll_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            Dim result = service.UnsuppressAllAndForceFullSync(doc)

            ' A refresh is needed because unsuppressing changes which occurrences validation sees,
            ' and so the counters.
            RefreshView()

            MessageBox.Show(
                "Włączono wszystkie możliwe occurrence." & ControlChars.NewLine &
                "Odblokowano: " & result.UnsuppressedCount.ToString() & ControlChars.NewLine &
                "Błędy: " & result.Errors.ToString() & ControlChars.NewLine &
                "Ustawiono ROBO_FORCE_FULL_VIS_SYNC = TRUE",
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )

        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się włączyć wszystkich wystąpień:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        End Try
    End Sub

    ''' <summary>
    ''' Removes configurator data only after the user confirms; the confirmation comes before the
    ''' Try, so nothing is done when the user declines.
    ''' </summary>
    Private Sub btnClearConfigurator_Click(sender As Object, e As RoutedEventArgs)

        Dim confirm = MessageBox.Show(
            "To usunie dane konfiguratora TELDENEX z aktywnego złożenia:" & ControlChars.NewLine &
            "- ROBO_* z occurrence pierwszego poziomu" & ControlChars.NewLine &
            "- ROBO_* z głównego IAM" & ControlChars.NewLine & ControlChars.NewLine &
            "Nie usuwa ROBO_LIBRARY_*." & ControlChars.NewLine & ControlChars.NewLine &
            "Kontynuować?",
            "ROBO LIBRARY - czyszczenie",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning
        )

        ' Any result other than Yes cancels without touching the document.
        If confirm <> MessageBoxResult.Yes Then
            Return
        End If

        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            ' The result separates removed attributes from removed empty TELDENEX sets, for the
            ' occurrences and for the main IAM.
            Dim result = service.ClearConfiguratorData(doc)

            RefreshView()

            MessageBox.Show(
                "Reset zakończony." & ControlChars.NewLine &
                "Sprawdzono occurrence: " & result.CheckedOccurrences.ToString() & ControlChars.NewLine &
                "Usunięto atrybutów occurrence: " & result.RemovedOccurrenceAttributes.ToString() & ControlChars.NewLine &
                "Usunięto pustych TELDENEX z occurrence: " & result.RemovedOccurrenceSets.ToString() & ControlChars.NewLine &
                "Usunięto atrybutów IAM: " & result.RemovedAssemblyAttributes.ToString() & ControlChars.NewLine &
                "Usunięto pustych TELDENEX z IAM: " & result.RemovedAssemblySets.ToString() & ControlChars.NewLine &
                "Błędy: " & result.Errors.ToString(),
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )

        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się wyczyścić danych:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        End Try
    End Sub

    ''' <summary>
    ''' Revalidates the model and sums the issues by severity; the wait cursor is reset in Finally,
    ''' so it is restored even on the early return or an exception.
    ''' </summary>
    Private Sub btnValidate_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.Cursor = System.Windows.Input.Cursors.Wait

            ' Odświeżamy raport, żeby lista i liczniki były aktualne.
            RefreshView()

            ' RefreshView has already cleared the list in this case, so the warning is the only
            ' feedback the user gets.
            If service.GetActiveAssembly() Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            Dim errorCount As Integer = 0
            Dim warningCount As Integer = 0

            ' Counting works on the refreshed bound collection, not on a new report; null entries
            ' are skipped, and severities compare without regard to case.
            For Each issue In Issues
                If issue Is Nothing Then
                    Continue For
                End If

                ' Issues with any other severity count toward Issues.Count but toward neither
                ' tally; for example ERROR, warning and INFO give 1 error and 1 warning, yet the
                ' summary branch still runs.
                If String.Equals(issue.Severity, "ERROR", StringComparison.OrdinalIgnoreCase) Then
                    errorCount += 1
                ElseIf String.Equals(issue.Severity, "WARNING", StringComparison.OrdinalIgnoreCase) Then
                    warningCount += 1
                End If
            Next

            ' An empty list gives the all-clear message, which reuses the counter texts already
            ' set by RefreshView.
            If Issues.Count = 0 Then
                MessageBox.Show(
                    "Model wygląda poprawnie." & ControlChars.NewLine & ControlChars.NewLine &
                    txtOccCount.Text & ControlChars.NewLine &
                    txtRoboIdCount.Text,
                    "ROBO LIBRARY - sprawdź model",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information
                )
            Else
                MessageBox.Show(
                    "Sprawdzenie modelu zakończone." & ControlChars.NewLine & ControlChars.NewLine &
                    "Błędy: " & errorCount.ToString() & ControlChars.NewLine &
                    "Ostrzeżenia: " & warningCount.ToString() & ControlChars.NewLine & ControlChars.NewLine &
                    "Szczegóły są widoczne na liście po prawej.",
                    "ROBO LIBRARY - sprawdź model",
                    MessageBoxButton.OK,
                    If(errorCount > 0, MessageBoxImage.Warning, MessageBoxImage.Information)
                )
            End If

        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się sprawdzić modelu:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        Finally
            Me.Cursor = Nothing
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Opens the visibility recording window modeless, so Inventor stays usable, and hides this
    ''' window until that one closes.
    ''' </summary>
    Private Sub btnRecordVisibility_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            ' Okno nagrywania choreografii jest modeless, żeby Inventor mógł normalnie zmieniać widoki, kamerę, rozsuniecie i myszkować.
            Dim dlg As New LibraryPrepareVisibilityStateDialog(service, doc)

            ' Żeby Visibility State nie zniknęło od razu z ekranu przez mechanizm Owner -> child.
            dlg.Owner = Nothing
            ' Without an owner, the child needs its own taskbar entry to stay reachable while this
            ' window is hidden.
            dlg.ShowInTaskbar = True
            dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen

            ' Po nagraniu tylko odświeża listę. Nie zamyka choreografii.
            AddHandler dlg.StateRecorded, Sub()
                                                  ' Each recorded state refreshes this hidden window's
                                                  ' report, so it is current when the window returns.
                                                  RefreshView()
                                              End Sub

            ' Po zamknięciu choreografii wracamy do prepare.
            AddHandler dlg.Closed, Sub(senderWindow As Object, ev As EventArgs)
                                       ' Restoring happens inside Try because it runs while
                                       ' windows are closing, and an error here should not reach
                                       ' the user.
                                       Try
                                           Me.Show()
                                           ' The state is forced back to Normal in case the window
                                           ' was minimized while hidden.
                                           Me.WindowState = WindowState.Normal
                                           Me.Activate()
                                           Me.RefreshView()
                                       Catch
                                           ' Przy zamykaniu nie wywalamy użytkownikowi błędu.
                                       End Try
                                   End Sub

            ' Hiding comes before showing the child; if showing throws, the Catch below brings
            ' this window back.
            Me.Hide()
            dlg.Show()

        Catch ex As Exception
            ' The window is shown again before the error box, so a failure never leaves the user
            ' with no window.
            Try
                Me.Show()
                Me.Activate()
            Catch
            End Try

            MessageBox.Show(
        "Nie udało się otworzyć okna nagrywania widoczności:" & ControlChars.NewLine &
        ex.Message,
        "ROBO LIBRARY",
        MessageBoxButton.OK,
        MessageBoxImage.Error
    )
        End Try
    End Sub





    ''' <summary>
    ''' Follows the visibility recording flow for parameter states: modeless, without an owner, this
    ''' window hidden until the child closes.
    ''' </summary>
    Private Sub btnRecordParameters_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            ' Nagrywanie parametrów też trzymamy bez ownera.
            Dim dlg As New LibraryPrepareParameterStateDialog(service, doc)

            dlg.Owner = Nothing
            dlg.ShowInTaskbar = True
            dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen

            ' Po nagraniu stanu tylko odświeżamy raport, bez zamykania narzędzia.
            AddHandler dlg.StateRecorded,
                Sub()
                    ' Refreshes the report after each recorded parameter state; the child stays
                    ' open.
                    RefreshView()
                End Sub

            ' Po zamknięciu nagrywania wracamy do Library Prepare.
            AddHandler dlg.Closed,
                Sub(senderWindow As Object, ev As EventArgs)
                    ' Same restore sequence as for visibility recording, and errors are swallowed
                    ' here too.
                    Try
                        Me.Show()
                        Me.WindowState = System.Windows.WindowState.Normal
                        Me.Activate()
                        Me.RefreshView()
                    Catch
                        ' Przy zamykaniu nie wyrzucamy użytkownikowi błędu.
                    End Try
                End Sub

            ' The order matters for the same reason as in the visibility flow: the Catch re-shows
            ' this window if the child fails to open.
            Me.Hide()
            dlg.Show()

        Catch ex As Exception
            ' Brings this window back when opening the parameter dialog fails after the Hide.
            Try
                Me.Show()
                Me.Activate()
            Catch
            End Try

            MessageBox.Show(
                "Nie udało się otworzyć okna nagrywania parametrów:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        End Try
    End Sub


    ''' <summary>
    ''' Embeds the STEROWANIE rule into the assembly, warns if the model has no recordings yet, then
    ''' reports the rule's version and whether it was created or updated.
    ''' </summary>
    Private Sub btnInstallRule_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            ' The rule is installed first; the recording check after it only adds a warning and
            ' never blocks the install.
            Dim result = service.InstallSterowanieRule(doc)

            ' Lekkie ostrzeżenie: reguła może być osadzona, ale jeśli nie ma żadnych nagrań,
            ' to jej uruchomienie niczego nie zmieni.
            Dim visCount As Integer = service.CountMainIamAttributesByPrefix(doc, "ROBO_VIS_STATE__")
            Dim paramCount As Integer = service.CountMainIamAttributesByPrefix(doc, "ROBO_PARAM_STATE__")

            ' Only when both counts are zero does the user see the warning box, followed by the
            ' success box, so two dialogs appear in a row.
            If visCount = 0 AndAlso paramCount = 0 Then
                MessageBox.Show(
                    "Reguła STEROWANIE została osadzona, ale model nie ma jeszcze żadnych nagrań." & ControlChars.NewLine & ControlChars.NewLine &
                    "Nagraj przynajmniej widoczność albo parametry, inaczej uruchomienie reguły nie wykona żadnej akcji.",
                    "ROBO LIBRARY - STEROWANIE",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
            End If

            ' A refresh follows the install, so any issue the validation reports about the rule
            ' shows up in the list.
            RefreshView()

            MessageBox.Show(
                "Reguła STEROWANIE została osadzona w IAM." & ControlChars.NewLine &
                "Wersja: " & result.Version & ControlChars.NewLine &
                "Tryb: " & If(result.WasUpdated, "zaktualizowano istniejącą", "utworzono nową"),
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Information
            )

        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się osadzić reguły:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        End Try
    End Sub



    ''' <summary>
    ''' Opens the parameter rename window modeless and without an owner, but unlike the recording
    ''' flows this window stays visible and has no Closed handler.
    ''' </summary>
    Private Sub btnRenameParameters_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim doc = service.GetActiveAssembly()

            If doc Is Nothing Then
                MessageBox.Show(
                    "Aktywny dokument nie jest złożeniem IAM.",
                    "ROBO LIBRARY",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning
                )
                Return
            End If

            Dim dlg As New LibraryPrepareRenameParametersDialog(service, doc)

            dlg.Owner = Nothing
            dlg.ShowInTaskbar = True
            dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen

            AddHandler dlg.RenameFinished,
                Sub()
                    ' A finished rename refreshes the report, because renamed parameters can
                    ' change what validation finds.
                    RefreshView()
                End Sub

            ' Only the child is shown, since this window was never hidden, and so nothing needs
            ' restoring when the child closes.
            dlg.Show()

        Catch ex As Exception
            MessageBox.Show(
                "Nie udało się otworzyć okna zmiany parametrów:" & ControlChars.NewLine &
                ex.Message,
                "ROBO LIBRARY",
                MessageBoxButton.OK,
                MessageBoxImage.Error
            )
        End Try
    End Sub

End Class
