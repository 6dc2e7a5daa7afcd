' Lets the user pick, for each group of same-named files found at different paths, which variant
' to keep, and hands the replacement work to the window's event handlers. Each request is raised
' synchronously with an args object that the handler fills with success, a message, whether
' conflicts remain and updated groups, read right after RaiseEvent returns. _groups feeds the
' group list and each group's Options feed the grid. Checkbox clicks update the group, then
' UpdateStatus recounts and UpdateCommandButtons re-gates the buttons. Results either reload the
' groups, keeping selections by file name, or put the window into a finished state.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports WpfApplication = System.Windows.Application

Partial Public Class OknoResolveConflicts
    Inherits Window


    ''' <summary>
    ''' Bound as the list box's ItemsSource in the constructor and never replaced afterwards;
    ''' RefreshGroups clears and refills this same instance so the binding stays live.
    ''' </summary>
    Private ReadOnly _groups As ObservableCollection(Of ConflictGroup)

    ''' <summary>
    ''' Raised with the old-path to kept-path mapping; the handler reports back through
    ''' OperationSucceeded, Message, ConflictsRemain and UpdatedGroups on the args.
    ''' </summary>
    Public Event ResolveRequested(sender As Object, e As ConflictResolveRequestedEventArgs)
    ''' <summary>
    ''' The handler sets Succeeded and Message on the args, which the icon handler checks after
    ''' raising.
    ''' </summary>
    Public Event OpenFileInInventorRequested(sender As Object, e As ConflictFileOpenInInventorRequestedEventArgs)
    ''' <summary>
    ''' Carries the group's file name and all its variant paths; the handler reports Succeeded,
    ''' Message and CreatedIamPath, where an empty path is shown as an unsaved assembly.
    ''' </summary>
    Public Event OpenGroupInTemporaryIamRequested(sender As Object, e As ConflictGroupOpenInTemporaryIamRequestedEventArgs)
    ''' <summary>
    ''' Carries every distinct selected path across all groups, possibly several per group; results
    ''' come back on the args in the same way as for ResolveRequested.
    ''' </summary>
    Public Event ReplaceSelectedVariantRequested(sender As Object, e As ConflictReplaceSelectedVariantRequestedEventArgs)

    ''' <summary>
    ''' Set once a resolve or replace reports no remaining conflicts; from then on Cancel closes
    ''' without asking.
    ''' </summary>
    Private _isFullyResolved As Boolean = False
    ''' <summary>
    ''' True only after a standard attempt succeeded but left conflicts; it alone enables the forced
    ''' button when the selection itself does not need the aggressive method. A new checkbox click
    ''' or a fresh standard attempt clears it.
    ''' </summary>
    Private _standardAttemptWasUsed As Boolean = False

    Public Sub New(groups As IEnumerable(Of ConflictGroup))
        InitializeComponent()

        ' A Nothing argument yields an empty list instead of failing, so every later method can
        ' rely on _groups existing.
        _groups = New ObservableCollection(Of ConflictGroup)(If(groups, Enumerable.Empty(Of ConflictGroup)()))
        ListBox_ConflictGroups.ItemsSource = _groups

        If _groups.Count > 0 Then
            ' Selecting the first group fires SelectionChanged, which syncs that group's flags and
            ' fills the options grid.
            ListBox_ConflictGroups.SelectedIndex = 0
        End If

        ' The status and button gating are shown at once; the next call then re-gates the buttons
        ' with the forced-mode flag off.
        UpdateStatus()
        SetAggressiveResolveAvailable(False)
    End Sub

    Private Sub ListBox_ConflictGroups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Runs whenever the list selection moves, including when RefreshGroups sets SelectedIndex.
        Dim group = TryCast(ListBox_ConflictGroups.SelectedItem, ConflictGroup)

        ' Nothing is selected after the list is emptied or the index is set to -1; the grid and
        ' name are blanked but the counts still refresh.
        If group Is Nothing Then
            TextBlock_SelectedFileName.Text = ""
            DataGrid_Options.ItemsSource = Nothing
            UpdateStatus()
            Exit Sub
        End If

        TextBlock_SelectedFileName.Text = group.FileName
        ' The last operation message is cleared whenever another group is shown.
        TextBlock_OperationStatus.Text = ""
        TextBlock_OperationStatus.ToolTip = Nothing

        ' Flags are synced before the grid is bound so the checkboxes render the group's current
        ' selection.
        SyncMasterFlags(group)

        DataGrid_Options.ItemsSource = group.Options
        ' Refresh forces the grid to re-read its rows even when the same Options collection is
        ' bound again.
        DataGrid_Options.Items.Refresh()
        UpdateStatus()
    End Sub

    Private Sub MasterCheckBox_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim cb = TryCast(sender, CheckBox)
            If cb Is Nothing Then Exit Sub

            Dim opt = TryCast(cb.DataContext, ConflictPathOption)
            If opt Is Nothing Then Exit Sub

            ' The owning group is resolved from the option itself rather than from the list
            ' selection; FindGroupForOption falls back to the list selection only when no group
            ' holds the option.
            Dim group = FindGroupForOption(opt)

            If group Is Nothing Then
                MessageBox.Show("Nie udało się ustalić grupy konfliktu dla wybranego pliku.",
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
                Exit Sub
            End If

            ' The checkbox binding is OneWay, so the click only toggles the visual state. The new
            ' IsChecked value is the user's intent, and it is pushed into the group here. The grid
            ' refresh then re-reads IsMaster from the option.
            Dim isSelected = cb.IsChecked.GetValueOrDefault(False)

            SetOptionSelected(group, opt, isSelected)
            ' Changing a selection drops the permission left by an earlier standard attempt, so
            ' the forced button again depends only on the new selection.
            _standardAttemptWasUsed = False
            UpdateCommandButtons()

        Catch ex As Exception
            MessageBox.Show("Błąd podczas wyboru pliku głównego:" & vbCrLf & ex.Message,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the group whose Options hold this exact option object, compared by reference rather
    ''' than by path, so two groups listing the same path cannot be confused. If no group owns it,
    ''' the group selected in the list is returned, which may itself be Nothing.
    ''' </summary>
    Private Function FindGroupForOption(opt As ConflictPathOption) As ConflictGroup
        If opt Is Nothing OrElse _groups Is Nothing Then Return Nothing

        For Each g In _groups
            If g IsNot Nothing AndAlso
               g.Options IsNot Nothing AndAlso
               g.Options.Any(Function(o) ReferenceEquals(o, opt)) Then
                Return g
            End If
        Next

        Return TryCast(ListBox_ConflictGroups.SelectedItem, ConflictGroup)
    End Function

    ''' <summary>
    ''' Hands the change to the group by path rather than by option object, then refreshes both
    ''' lists so the grid checkboxes and the group list reflect it; options without a path are
    ''' ignored.
    ''' </summary>
    Private Sub SetOptionSelected(group As ConflictGroup, opt As ConflictPathOption, isSelected As Boolean)
        If group Is Nothing OrElse opt Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(opt.FullPath) Then Exit Sub

        group.SetPathSelected(opt.FullPath, isSelected)

        ' Keeps the clicked row selected while the refresh below redraws the grid.
        DataGrid_Options.SelectedItem = opt
        DataGrid_Options.Items.Refresh()
        ListBox_ConflictGroups.Items.Refresh()
        ' Recounts the selection and, through UpdateCommandButtons, re-gates both resolve buttons.
        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Shared by selection changes and RefreshGroups so every group is synced the same way; Nothing
    ''' is ignored.
    ''' </summary>
    Private Sub SyncMasterFlags(group As ConflictGroup)
        If group Is Nothing Then Exit Sub
        group.SyncOptionFlags()
    End Sub

    ''' <summary>
    ''' Po operacjach wykonywanych z poziomu Inventora okno rozwiązywania konfliktów
    ''' traci focus. Ta metoda przywraca je na wierzch i oddaje focus z powrotem.
    ''' </summary>
    Private Sub RestoreResolveWindowFocus()
        Try
            ' A hidden or closed window is left alone rather than activated.
            If Not Me.IsVisible Then Exit Sub

            If WindowState = WindowState.Minimized Then
                WindowState = WindowState.Normal
            End If

            ' Briefly becoming topmost lifts the window above other windows; resetting the flag
            ' afterwards restores normal z-order behaviour.
            Topmost = True
            Activate()
            Me.Focus()
            Topmost = False

        Catch
            ' If anything failed part-way, the window must not stay permanently topmost, so the
            ' flag is reset in its own guarded attempt.
            Try
                Topmost = False
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Queues the same restore at ApplicationIdle, after the dispatcher has finished its pending
    ''' higher-priority work, so focus is reclaimed a second time even if the immediate attempt was
    ''' undone by that work.
    ''' </summary>
    Private Sub RestoreResolveWindowFocusAsync()
        Try
            Dispatcher.BeginInvoke(
                New Action(Sub()
                               RestoreResolveWindowFocus()
                           End Sub),
                Windows.Threading.DispatcherPriority.ApplicationIdle)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets the flag and re-gates at once; passing True opens the forced button even when the
    ''' selection would not demand it.
    ''' </summary>
    Private Sub SetAggressiveResolveAvailable(isAvailable As Boolean)
        _standardAttemptWasUsed = isAvailable
        UpdateCommandButtons()
    End Sub

    ''' <summary>
    ''' Groups with exactly one distinct selected path, counted after trimming and case-insensitive
    ''' de-duplication.
    ''' </summary>
    Private Function GetGroupsWithSingleSelection() As List(Of ConflictGroup)
        If _groups Is Nothing Then Return New List(Of ConflictGroup)()

        Return _groups.
            Where(Function(g) g IsNot Nothing AndAlso GetSelectedPathsForGroup(g).Count = 1).
            ToList()
    End Function

    ''' <summary>
    ''' True only if at least one group has a single selection and every such group allows the
    ''' standard method; groups with zero or several selections are not looked at here, which
    ''' UpdateCommandButtons and ExecuteResolveRequest check separately.
    ''' </summary>
    Private Function CurrentSelectionCanUseStandardResolve() As Boolean
        Dim groupsWithSingleSelection = GetGroupsWithSingleSelection()
        If groupsWithSingleSelection.Count = 0 Then Return False

        For Each group In groupsWithSingleSelection
            If Not group.CanUseStandardResolve Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' True as soon as any single-selection group needs the aggressive method; with no such group
    ''' it is False.
    ''' </summary>
    Private Function CurrentSelectionRequiresAggressiveResolve() As Boolean
        Dim groupsWithSingleSelection = GetGroupsWithSingleSelection()
        If groupsWithSingleSelection.Count = 0 Then Return False

        For Each group In groupsWithSingleSelection
            If group.RequiresAggressiveResolve Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Recomputes both resolve buttons from scratch on every call. Both need every group that has
    ''' any selection to have exactly one; for example groups with 1, 1 and 0 selections qualify,
    ''' but 1 and 2 do not. Standard then needs all those groups to allow it, while forced needs at
    ''' least one to require it, or the flag left by a standard attempt.
    ''' </summary>
    Private Sub UpdateCommandButtons()
        Dim selectedGroups = If(
            _groups, New ObservableCollection(Of ConflictGroup)()
        ).Where(Function(g) g IsNot Nothing AndAlso GetSelectedPathsForGroup(g).Count > 0).ToList()

        Dim hasSelection = selectedGroups.Count > 0
        Dim hasOneMasterPerSelectedGroup = hasSelection AndAlso
            selectedGroups.All(Function(g) GetSelectedPathsForGroup(g).Count = 1)
        Dim canStandard = hasOneMasterPerSelectedGroup AndAlso CurrentSelectionCanUseStandardResolve()
        Dim canAggressive = hasOneMasterPerSelectedGroup AndAlso CurrentSelectionRequiresAggressiveResolve()

        If Btn_Resolve1 IsNot Nothing Then
            Btn_Resolve1.IsEnabled = canStandard

            ' The tooltip branches are ordered so the first failing condition is the one that
            ' explains why the button is off.
            If canStandard Then
                Btn_Resolve1.ToolTip = "Podmień przez ReplaceReference - pliki mają zgodny InternalName."
            ElseIf Not hasSelection Then
                Btn_Resolve1.ToolTip = "Zaznacz jeden wariant w grupie konfliktu."
            ElseIf Not hasOneMasterPerSelectedGroup Then
                Btn_Resolve1.ToolTip = "Dla tej operacji w jednej grupie może być zaznaczony dokładnie jeden wariant."
            ElseIf canAggressive Then
                Btn_Resolve1.ToolTip = "Niedostępne: wybrane pliki mają różny lub nieznany InternalName."
            Else
                Btn_Resolve1.ToolTip = "Niedostępne dla aktualnego wyboru."
            End If
        End If

        If Btn_Resolve2 IsNot Nothing Then
            ' The flag alone can enable this button even when no group has a single selection;
            ' ExecuteResolveRequest still rejects an empty or multiple selection before raising
            ' anything.
            Btn_Resolve2.IsEnabled = canAggressive OrElse _standardAttemptWasUsed

            If canAggressive Then
                Btn_Resolve2.ToolTip = "Dostępne: wybrane pliki mają różny lub nieznany InternalName. Wymaga potwierdzenia."
            ElseIf _standardAttemptWasUsed Then
                Btn_Resolve2.ToolTip = "Dostępne po nieudanej próbie standardowej."
            Else
                Btn_Resolve2.ToolTip = "Dostępne tylko dla różnych InternalName albo po nieudanej próbie standardowej."
            End If
        End If
    End Sub

    Private Sub Btn_Resolve1_Click(sender As Object, e As RoutedEventArgs)
        ' The gate is checked again here before anything is raised; on refusal the buttons are
        ' re-gated as well.
        If Not CurrentSelectionCanUseStandardResolve() Then
            MessageBox.Show(Me,
                            "Podmień na wybrane jest dostępne tylko wtedy, gdy wszystkie podmieniane warianty mają ten sam InternalName co wybrany plik główny." & vbCrLf & vbCrLf &
                            "Dla aktualnego wyboru użyj opcji Wymuś podmianę.",
                            "Podmiana standardowa niedostępna",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            UpdateCommandButtons()
            Exit Sub
        End If

        ' Clears any flag from an earlier attempt; it is set again only if this attempt leaves
        ' conflicts.
        SetAggressiveResolveAvailable(False)
        ExecuteResolveRequest(ConflictResolveAttemptMode.Standard)
    End Sub

    Private Sub Btn_Resolve2_Click(sender As Object, e As RoutedEventArgs)
        ' Selections that need the aggressive method must be confirmed; a retry allowed only by
        ' the earlier standard attempt proceeds without the question.
        Dim forceAggressive = CurrentSelectionRequiresAggressiveResolve()

        If Not forceAggressive AndAlso Not _standardAttemptWasUsed Then
            MessageBox.Show(Me,
                            "Wymuszona podmiana jest dostępna tylko wtedy, gdy wybrane warianty mają różny lub nieznany InternalName albo gdy standardowa próba zostawiła konflikty.",
                            "Wymuszona podmiana niedostępna",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            UpdateCommandButtons()
            Exit Sub
        End If

        If forceAggressive Then
            Dim confirm = MessageBox.Show(Me,
                                          "Wybrane pliki mają różny lub nieznany InternalName." & vbCrLf & vbCrLf &
                                          "To prawdopodobnie są inne elementy o tej samej nazwie albo pliki bez wspólnego pochodzenia." & vbCrLf &
                                          "Wymuszona podmiana użyje agresywnej metody occ.Replace." & vbCrLf & vbCrLf &
                                          "Czy na pewno kontynuować?",
                                          "Potwierdź wymuszoną podmianę",
                                          MessageBoxButton.YesNo,
                                          MessageBoxImage.Warning)

            ' Any answer other than Yes, including closing the box, cancels the request.
            If confirm <> MessageBoxResult.Yes Then Exit Sub
        End If

        ExecuteResolveRequest(ConflictResolveAttemptMode.Aggressive)
    End Sub

    ''' <summary>
    ''' Normalises the group's SelectedPaths: blank entries are dropped, the rest trimmed, and
    ''' case-insensitive duplicates kept once, so " C:\a.ipt" and "c:\A.ipt" count as one path. The
    ''' button gating and the resolve checks count selections with this list.
    ''' </summary>
    Private Function GetSelectedPathsForGroup(group As ConflictGroup) As List(Of String)
        Dim result As New List(Of String)()

        If group Is Nothing Then Return result
        If group.SelectedPaths Is Nothing Then Return result

        For Each p In group.SelectedPaths
            If String.IsNullOrWhiteSpace(p) Then Continue For

            Dim value = p.Trim()

            If result.Any(Function(x) x.Equals(value, StringComparison.InvariantCultureIgnoreCase)) Then
                Continue For
            End If

            result.Add(value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Maps every other variant path of each group to that group's single selected path. For a
    ''' group with options A\x.ipt, B\x.ipt and C\x.ipt where B is selected, the result holds A to B
    ''' and C to B. Groups with zero or several selections, options without a path, and the kept
    ''' path itself (compared ignoring case) are skipped. Keys compare ignoring case, so a path
    ''' listed in two groups ends up mapped by the later group.
    ''' </summary>
    Private Function BuildPathMappingForResolveGroups(groupsToResolve As IEnumerable(Of ConflictGroup)) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)

        If groupsToResolve Is Nothing Then Return result

        For Each group In groupsToResolve
            If group Is Nothing Then Continue For
            If group.Options Is Nothing Then Continue For

            Dim selectedPaths = GetSelectedPathsForGroup(group)

            If selectedPaths.Count <> 1 Then Continue For

            Dim masterPath = selectedPaths(0)

            For Each opt In group.Options
                If opt Is Nothing Then Continue For
                If String.IsNullOrWhiteSpace(opt.FullPath) Then Continue For

                If Not opt.FullPath.Equals(masterPath, StringComparison.InvariantCultureIgnoreCase) Then
                    result(opt.FullPath) = masterPath
                End If
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Validates the selection, builds the path mapping, raises ResolveRequested and then applies
    ''' the handler's outcome. The checks run in order: any groups at all, any selection, no group
    ''' with several selections, and in standard mode every group allowing it; each failure shows a
    ''' message and returns before the event is raised.
    ''' </summary>
    Private Sub ExecuteResolveRequest(mode As ConflictResolveAttemptMode)
        If _groups Is Nothing OrElse _groups.Count = 0 Then
            MessageBox.Show("Brak konfliktów do rozwiązania.",
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Exit Sub
        End If

        Dim groupsToResolve = _groups.
            Where(Function(g) g IsNot Nothing AndAlso GetSelectedPathsForGroup(g).Count > 0).
            ToList()

        If groupsToResolve.Count = 0 Then
            MessageBox.Show(Me,
                            "Najpierw zaznacz checkbox przy minimum jednej grupie konfliktów.",
                            "Brak wyboru",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim multipleSelectedGroups = groupsToResolve.
            Where(Function(g) GetSelectedPathsForGroup(g).Count > 1).
            ToList()

        If multipleSelectedGroups.Count > 0 Then
            Dim details = multipleSelectedGroups.
                Select(Function(g) $"{g.FileName} - zaznaczono: {GetSelectedPathsForGroup(g).Count}").
                ToList()

            MessageBox.Show(Me,
                            "Dla operacji Rozwiąż i Rozwiąż 2 w jednej grupie może być zaznaczony dokładnie jeden wariant." & vbCrLf &
                            "Popraw zaznaczenia w grupach:" & vbCrLf & vbCrLf &
                            String.Join(vbCrLf, details),
                            "Za dużo zaznaczeń",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Exit Sub
        End If

        ' Checked per group so a standard request never goes out while even one chosen group lacks
        ' standard support.
        If mode = ConflictResolveAttemptMode.Standard Then
            Dim nonStandardGroups = groupsToResolve.
                Where(Function(g) Not g.CanUseStandardResolve).
                ToList()

            If nonStandardGroups.Count > 0 Then
                MessageBox.Show(Me,
                                "Nie można użyć operacji Podmień na wybrane, ponieważ minimum jedna wybrana grupa ma różny lub nieznany InternalName." & vbCrLf & vbCrLf &
                                "Użyj opcji Wymuś podmianę.",
                                "Podmiana standardowa niedostępna",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                UpdateCommandButtons()
                Exit Sub
            End If
        End If

        Dim pathMapping = BuildPathMappingForResolveGroups(groupsToResolve)

        ' Happens when no selected group has any usable variant path besides the kept one, for
        ' example a group whose only option is the selected file.
        If pathMapping Is Nothing OrElse pathMapping.Count = 0 Then
            MessageBox.Show(Me,
                            "Nie utworzono żadnej mapy podmian dla zaznaczonych grup.",
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim eventArgs As New ConflictResolveRequestedEventArgs(pathMapping, mode)

        ' Handlers run synchronously, so the args already hold their results on the next line.
        RaiseEvent ResolveRequested(Me, eventArgs)

        ' Focus is taken back right away and once more when the dispatcher is idle.
        RestoreResolveWindowFocus()
        RestoreResolveWindowFocusAsync()

        If Not eventArgs.OperationSucceeded Then
            MessageBox.Show(Me,
                            "Operacja rozwiązywania konfliktów nie została wykonana poprawnie." & vbCrLf &
                            eventArgs.Message,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            RestoreResolveWindowFocusAsync()
            Exit Sub
        End If

        ' The handler succeeded but conflicts remain: the updated groups replace the current ones,
        ' with selections carried over by file name.
        If eventArgs.ConflictsRemain Then
            RefreshGroups(eventArgs.UpdatedGroups, True)

            If mode = ConflictResolveAttemptMode.Standard Then
                ' Only a standard attempt opens the forced button for a retry; a forced attempt
                ' that leaves conflicts does not.
                SetAggressiveResolveAvailable(True)
            End If

            TextBlock_OperationStatus.Text = eventArgs.Message
            TextBlock_OperationStatus.ToolTip = eventArgs.Message
            UpdateStatus()
            RestoreResolveWindowFocusAsync()
            Exit Sub
        End If

        ' Full success: the list is emptied without keeping selections and every action button is
        ' disabled, so only closing remains.
        _isFullyResolved = True
        RefreshGroups(Enumerable.Empty(Of ConflictGroup)(), False)

        If Btn_Resolve1 IsNot Nothing Then Btn_Resolve1.IsEnabled = False
        If Btn_Resolve2 IsNot Nothing Then Btn_Resolve2.IsEnabled = False
        If Btn_ReplaceSelected IsNot Nothing Then Btn_ReplaceSelected.IsEnabled = False

        ' The cancel button now only closes; Btn_Cancel_Click skips its confirmation once
        ' _isFullyResolved is set.
        Btn_Cancel.Content = "Wróć"
        TextBlock_SelectedFileName.Text = "Konflikty rozwiązane."
        TextBlock_Status.Text = "Konflikty rozwiązane. Możesz wrócić do ROBOCLEANERA."
        TextBlock_OperationStatus.Text = eventArgs.Message
        TextBlock_OperationStatus.ToolTip = eventArgs.Message

        MessageBox.Show(Me,
                        "Konflikty zostały rozwiązane.",
                        "ROBO CLEANER",
                        MessageBoxButton.OK,
                        MessageBoxImage.Information)
        RestoreResolveWindowFocusAsync()
    End Sub

    ''' <summary>
    ''' Replaces the contents of _groups with newGroups. When preserveSelections is True, each old
    ''' group's distinct selected paths are first captured by FileName, since the new groups are
    ''' different objects; a new group with the same name, ignoring case, gets a path reselected
    ''' only if one of its options still has it. If x.ipt had B\x.ipt selected and the new x.ipt
    ''' group lists A\x.ipt and B\x.ipt, B is selected again; if B is gone, nothing is.
    ''' </summary>
    Private Sub RefreshGroups(newGroups As IEnumerable(Of ConflictGroup), preserveSelections As Boolean)
        Dim previousSelections As New Dictionary(Of String, List(Of String))(StringComparer.InvariantCultureIgnoreCase)

        If preserveSelections AndAlso _groups IsNot Nothing Then
            For Each oldGroup In _groups
                If oldGroup Is Nothing Then Continue For
                If String.IsNullOrWhiteSpace(oldGroup.FileName) Then Continue For

                Dim selected = GetSelectedPathsForGroup(oldGroup)

                If selected.Count > 0 Then
                    previousSelections(oldGroup.FileName) = selected
                End If
            Next
        End If

        ' The same collection instance is cleared and refilled so the list box binding stays
        ' attached.
        _groups.Clear()

        If newGroups IsNot Nothing Then
            For Each g In newGroups
                If g Is Nothing Then Continue For

                If preserveSelections AndAlso previousSelections.ContainsKey(g.FileName) Then
                    For Each p In previousSelections(g.FileName)
                        Dim pathToRestore = p
                        Dim exists = g.Options IsNot Nothing AndAlso
                            g.Options.Any(Function(o) o IsNot Nothing AndAlso
                                          o.FullPath.Equals(pathToRestore, StringComparison.InvariantCultureIgnoreCase))

                        If exists Then
                            g.SetPathSelected(pathToRestore, True)
                        End If
                    Next
                End If

                ' Every new group is synced, with or without restored selections, so its option
                ' flags match before it is shown.
                SyncMasterFlags(g)
                _groups.Add(g)
            Next
        End If

        ListBox_ConflictGroups.Items.Refresh()

        If _groups.Count > 0 Then
            ' Selecting the first group rebinds the grid through SelectionChanged; with no groups
            ' the grid is unbound directly.
            ListBox_ConflictGroups.SelectedIndex = 0
        Else
            ListBox_ConflictGroups.SelectedIndex = -1
            DataGrid_Options.ItemsSource = Nothing
        End If

        UpdateStatus()
    End Sub

    ''' <summary>
    ''' Unlike the resolve buttons, this sends every distinct selected path from all groups, several
    ''' per group allowed, after checking that each one is a part or assembly file.
    ''' </summary>
    Private Sub Btn_ReplaceSelected_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim selectedPaths As New List(Of String)()

            For Each group In _groups
                If group Is Nothing Then Continue For
                If group.SelectedPaths Is Nothing Then Continue For

                For Each p In group.SelectedPaths
                    If String.IsNullOrWhiteSpace(p) Then Continue For

                    Dim value = p.Trim()

                    ' De-duplicated across all groups, ignoring case, after trimming.
                    If selectedPaths.Any(Function(x) x.Equals(value, StringComparison.InvariantCultureIgnoreCase)) Then
                        Continue For
                    End If

                    selectedPaths.Add(value)
                Next
            Next

            If selectedPaths.Count = 0 Then
                MessageBox.Show(Me,
                                "Najpierw zaznacz checkbox przy minimum jednym wariancie, który chcesz zamienić.",
                                "Brak wyboru",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
                Exit Sub
            End If

            Dim unsupportedPaths = selectedPaths.
                Where(Function(p)
                          ' The extension check ignores case: "C:\p\a.IPT" passes as .ipt, while a
                          ' drawing such as "a.idw" or a path with no extension is listed and
                          ' blocks the whole request.
                          Dim ext = System.IO.Path.GetExtension(p).ToLowerInvariant()
                          Return ext <> ".ipt" AndAlso ext <> ".iam"
                      End Function).
                ToList()

            If unsupportedPaths.Count > 0 Then
                MessageBox.Show(Me,
                                "Operacja Zamień zaznaczone działa tylko dla modeli IPT/IAM." & vbCrLf &
                                "Odznacz rysunki lub inne typy plików:" & vbCrLf & vbCrLf &
                                String.Join(vbCrLf, unsupportedPaths.Select(Function(p) System.IO.Path.GetFileName(p))),
                                "Nieobsługiwany typ pliku",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Exit Sub
            End If

            Dim eventArgs As New ConflictReplaceSelectedVariantRequestedEventArgs(selectedPaths)

            RaiseEvent ReplaceSelectedVariantRequested(Me, eventArgs)

            RestoreResolveWindowFocus()
            RestoreResolveWindowFocusAsync()

            If Not eventArgs.OperationSucceeded Then
                MessageBox.Show(Me,
                                "Operacja Zamień zaznaczone nie została wykonana poprawnie." & vbCrLf &
                                eventArgs.Message,
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                RestoreResolveWindowFocusAsync()
                Exit Sub
            End If

            ' The status line is set before branching, so it shows the handler's message both when
            ' conflicts remain and after full success.
            TextBlock_OperationStatus.Text = eventArgs.Message
            TextBlock_OperationStatus.ToolTip = eventArgs.Message

            If eventArgs.ConflictsRemain Then
                ' Selections are carried over to the updated groups as after a resolve; the
                ' forced-mode flag is left as it was.
                RefreshGroups(eventArgs.UpdatedGroups, True)
                UpdateStatus()
                Exit Sub
            End If

            ' The same finished state as a fully successful resolve, but without the confirmation
            ' box.
            _isFullyResolved = True
            RefreshGroups(Enumerable.Empty(Of ConflictGroup)(), False)

            If Btn_Resolve1 IsNot Nothing Then Btn_Resolve1.IsEnabled = False
            If Btn_Resolve2 IsNot Nothing Then Btn_Resolve2.IsEnabled = False
            If Btn_ReplaceSelected IsNot Nothing Then Btn_ReplaceSelected.IsEnabled = False
            Btn_Cancel.Content = "Wróć"
            TextBlock_SelectedFileName.Text = "Konflikty rozwiązane."
            TextBlock_Status.Text = "Konflikty rozwiązane. Możesz wrócić do ROBOCLEANERA."
            RestoreResolveWindowFocusAsync()

        Catch ex As Exception
            MessageBox.Show(Me,
                            "Błąd podczas operacji Zamień zaznaczone:" & vbCrLf &
                            ex.Message,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Once everything is resolved the window closes directly. Otherwise it asks only while groups
    ''' remain; with an empty list it closes without a prompt.
    ''' </summary>
    Private Sub Btn_Cancel_Click(sender As Object, e As RoutedEventArgs)
        If _isFullyResolved Then
            Close()
            Exit Sub
        End If

        If _groups IsNot Nothing AndAlso _groups.Count > 0 Then
            Dim confirm = MessageBox.Show("Konflikty nie zostały całkowicie rozwiązane." & vbCrLf &
                                          "Zamknięcie okna nie pozwoli przejść do kopiowania." & vbCrLf & vbCrLf &
                                          "Czy na pewno zamknąć okno?",
                                          "Nierozwiązane konflikty",
                                          MessageBoxButton.YesNo,
                                          MessageBoxImage.Warning)

            If confirm <> MessageBoxResult.Yes Then Exit Sub
        End If

        Close()
    End Sub

    ''' <summary>
    ''' Writes the summary line and then re-gates the buttons, so every caller that refreshes the
    ''' counts also refreshes the buttons. Counts come from the groups' own HasAnySelection,
    ''' SelectedCount and HasSingleSelection properties, not from the trimmed list of
    ''' GetSelectedPathsForGroup. For three groups where two have 1 and 2 selected variants it shows
    ''' groups 2/3 and variants 3; the forced count includes only single-selection groups that
    ''' require the aggressive method.
    ''' </summary>
    Private Sub UpdateStatus()
        If _groups Is Nothing Then Exit Sub

        Dim selectedGroupsCount = _groups.AsEnumerable().Count(Function(g) g IsNot Nothing AndAlso g.HasAnySelection)
        Dim selectedCountSum = _groups.
            Where(Function(g) g IsNot Nothing).
            Sum(Function(g) g.SelectedCount)
        Dim totalGroupsCount = _groups.Count
        Dim aggressiveGroupsCount = _groups.AsEnumerable().Count(Function(g) g IsNot Nothing AndAlso g.HasSingleSelection AndAlso g.RequiresAggressiveResolve)

        TextBlock_Status.Text =
            $"Wybrano grup: {selectedGroupsCount}/{totalGroupsCount}, wariantów: {selectedCountSum}, wymuszona: {aggressiveGroupsCount}"

        TextBlock_Status.ToolTip = TextBlock_Status.Text
        UpdateCommandButtons()
    End Sub

    ''' <summary>
    ''' The icon's Tag carries the full path. An existing file is opened with /select so Explorer
    ''' highlights it; otherwise the parent folder is opened if it exists, so a missing C:\p\a.ipt
    ''' opens C:\p; if neither exists a warning shows the path.
    ''' </summary>
    Private Sub OpenInExplorerIcon_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim fe = TryCast(sender, FrameworkElement)
            If fe Is Nothing Then Exit Sub

            Dim fullPath = TryCast(fe.Tag, String)
            If String.IsNullOrWhiteSpace(fullPath) Then
                MessageBox.Show("Brak ścieżki pliku.",
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Exit Sub
            End If

            If File.Exists(fullPath) Then
                Process.Start("explorer.exe", $"/select,""{fullPath}""")
                Exit Sub
            End If

            Dim dir = Path.GetDirectoryName(fullPath)
            If Not String.IsNullOrWhiteSpace(dir) AndAlso Directory.Exists(dir) Then
                Process.Start("explorer.exe", $"""{dir}""")
                Exit Sub
            End If

            MessageBox.Show("Nie znaleziono pliku ani folderu:" & vbCrLf & fullPath,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        Catch ex As Exception
            MessageBox.Show("Nie udało się otworzyć Eksploratora Windows:" & vbCrLf & ex.Message,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the text and shows it in Notepad; any failure, including writing the temp file, ends
    ''' in an error box.
    ''' </summary>
    Private Sub Btn_Preview_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim previewText = BuildConflictPreviewText()

            If String.IsNullOrWhiteSpace(previewText) Then
                MessageBox.Show("Brak danych do podglądu.",
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Exit Sub
            End If

            OpenPreviewInNotepad(previewText)

        Catch ex As Exception
            MessageBox.Show("Błąd podczas generowania podglądu konfliktów:" & vbCrLf &
                            ex.Message,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes into a ROBOCLEANER folder under the user's temp path, created on demand, with a name
    ''' stamped to the second; two previews within the same second use the same name and the later
    ''' write replaces the earlier one. Notepad is started on the file and not waited for.
    ''' </summary>
    Private Sub OpenPreviewInNotepad(previewText As String)
        Dim tempDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ROBOCLEANER")

        If Not System.IO.Directory.Exists(tempDir) Then
            System.IO.Directory.CreateDirectory(tempDir)
        End If

        Dim fileName = "KONFLIKTY_SCIEZEK_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt"
        Dim fullPath = System.IO.Path.Combine(tempDir, fileName)

        System.IO.File.WriteAllText(fullPath, previewText, System.Text.Encoding.UTF8)

        System.Diagnostics.Process.Start("notepad.exe", $"""{fullPath}""")
    End Sub

    ''' <summary>
    ''' Lists each group's variants with size and modification time, or a missing-on-disk status.
    ''' When the group reports a SelectedMasterPath, the matching variant, ignoring case, is marked
    ''' as staying and every other one as to be replaced; with none set no variant is marked and the
    ''' decision says no master is chosen yet. With no groups the text is a header plus one
    ''' no-conflicts line.
    ''' </summary>
    Private Function BuildConflictPreviewText() As String
        Dim sb As New System.Text.StringBuilder()

        sb.AppendLine("KONFLIKTY ŚCIEŻEK - " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        sb.AppendLine(New String("-"c, 80))
        sb.AppendLine()

        If _groups Is Nothing OrElse _groups.Count = 0 Then
            sb.AppendLine("Brak konfliktów.")
            Return sb.ToString()
        End If

        For Each group In _groups
            If group Is Nothing Then Continue For

            sb.AppendLine("Plik: " & group.FileName)
            sb.AppendLine(New String("-"c, 40))

            If group.Options Is Nothing OrElse group.Options.Count = 0 Then
                sb.AppendLine("  Brak wariantów pliku.")
                sb.AppendLine()
                Continue For
            End If

            Dim selectedMasterPath = If(group.SelectedMasterPath, "")

            For Each opt In group.Options
                If opt Is Nothing Then Continue For

                Dim prefix = "  "

                If Not String.IsNullOrWhiteSpace(selectedMasterPath) AndAlso
                   opt.FullPath.Equals(selectedMasterPath, StringComparison.InvariantCultureIgnoreCase) Then
                    prefix = "  [ZOSTAJE] "
                ElseIf Not String.IsNullOrWhiteSpace(selectedMasterPath) Then
                    prefix = "  [DO PODMIANY] "
                End If

                sb.AppendLine(prefix & opt.FullPath)

                If opt.ExistsOnDisk Then
                    sb.AppendLine("      Rozmiar     : " & opt.FileSizeText)
                    sb.AppendLine("      Modyfikacja : " & opt.LastWriteTimeText)
                Else
                    sb.AppendLine("      Status      : BRAK NA DYSKU")
                End If
            Next

            If Not String.IsNullOrWhiteSpace(selectedMasterPath) Then
                sb.AppendLine()
                sb.AppendLine("  Decyzja:")
                sb.AppendLine("  Pozostałe warianty zostaną podmienione na:")
                sb.AppendLine("  " & selectedMasterPath)
            Else
                sb.AppendLine()
                sb.AppendLine("  Decyzja:")
                sb.AppendLine("  Nie wybrano jeszcze pliku głównego.")
            End If

            sb.AppendLine()
            sb.AppendLine(New String("-"c, 80))
            sb.AppendLine()
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Delegates opening to the OpenFileInInventorRequested handler with the path from the icon's
    ''' Tag; a warning shows the handler's message when Succeeded comes back False, and exceptions
    ''' from the handler end in an error box.
    ''' </summary>
    Private Sub OpenInInventorIcon_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim fe = TryCast(sender, FrameworkElement)
            If fe Is Nothing Then Exit Sub

            Dim fullPath = TryCast(fe.Tag, String)
            If String.IsNullOrWhiteSpace(fullPath) Then
                MessageBox.Show("Brak ścieżki pliku.",
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Exit Sub
            End If

            Dim eventArgs As New ConflictFileOpenInInventorRequestedEventArgs(fullPath)

            RaiseEvent OpenFileInInventorRequested(Me, eventArgs)

            If Not eventArgs.Succeeded Then
                MessageBox.Show("Nie udało się otworzyć pliku w Inventorze:" & vbCrLf & eventArgs.Message,
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show("Błąd podczas otwierania pliku w Inventorze:" & vbCrLf & ex.Message,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sends all variant paths of the group selected in the list, whether ticked or not, so they
    ''' can be compared together in a temporary assembly.
    ''' </summary>
    Private Sub Btn_OpenGroupInTemporaryIam_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim selectedGroup = TryCast(ListBox_ConflictGroups.SelectedItem, ConflictGroup)

            If selectedGroup Is Nothing Then
                MessageBox.Show("Najpierw wybierz grupę konfliktu.",
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Exit Sub
            End If

            If selectedGroup.Options Is Nothing OrElse selectedGroup.Options.Count = 0 Then
                MessageBox.Show("Wybrana grupa nie zawiera wariantów pliku.",
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Exit Sub
            End If

            Dim variantPaths As New List(Of String)()

            For Each opt In selectedGroup.Options
                If opt Is Nothing Then Continue For
                If String.IsNullOrWhiteSpace(opt.FullPath) Then Continue For
                variantPaths.Add(opt.FullPath)
            Next

            If variantPaths.Count = 0 Then
                MessageBox.Show("Brak ścieżek do wstawienia do tymczasowego IAM-a.",
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
                Exit Sub
            End If

            Dim eventArgs As New ConflictGroupOpenInTemporaryIamRequestedEventArgs(selectedGroup.FileName,
                                                                                   variantPaths)

            RaiseEvent OpenGroupInTemporaryIamRequested(Me, eventArgs)

            If Not eventArgs.Succeeded Then
                MessageBox.Show("Nie udało się utworzyć tymczasowego IAM-a:" & vbCrLf & eventArgs.Message,
                                "ROBO CLEANER",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
                Exit Sub
            End If

            ' An empty CreatedIamPath is reported as an assembly that was never saved, so the
            ' tooltip repeats the status text instead of a path.
            If Not String.IsNullOrWhiteSpace(eventArgs.CreatedIamPath) Then
                TextBlock_OperationStatus.Text = "Utworzono tymczasowy IAM."
                TextBlock_OperationStatus.ToolTip = eventArgs.CreatedIamPath
            Else
                TextBlock_OperationStatus.Text = "Utworzono tymczasowy IAM jako dokument niezapisany."
                TextBlock_OperationStatus.ToolTip = TextBlock_OperationStatus.Text
            End If

        Catch ex As Exception
            MessageBox.Show("Błąd podczas przygotowania porównania w IAM:" & vbCrLf & ex.Message,
                            "ROBO CLEANER",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub

End Class
