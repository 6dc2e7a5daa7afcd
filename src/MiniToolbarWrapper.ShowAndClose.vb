Imports Inventor

Partial Public Class MiniToolbarWrapper

    ''' <summary>
    ''' Zdarzenia aplikacji, na których wisi OnActivateView, póki pasek jest pokazany.
    ''' </summary>
    Private _appEvents As Inventor.ApplicationEvents

    ''' <summary>Pokazany pasek został zamknięty (Anuluj, zmiana widoku albo ponowne pokazanie).</summary>
    Public Event ToolbarClosed As EventHandler

    Public Sub New(app As Inventor.Application, myButton As MyButton)
        _inventor = app
        _myButton = myButton
    End Sub

    ''' <summary>
    ''' Pokazuje pasek w aktywnym widoku: checkbox "Tryb automatyczny" (ostatni wybrany stan),
    ''' Zastosuj (ApplyPressed) i Anuluj (zamknięcie). Zmiana widoku zamyka pasek.
    ''' </summary>
    Public Sub ShowMiniToolbar()
        CloseToolbar()

        _toolBar = _inventor.CommandManager.CreateMiniToolbar()
        _toolBar.ShowOK = False
        _toolBar.ShowApply = True
        _toolBar.ShowCancel = True
        _checkboxTrybAutomatyczny = _toolBar.Controls.AddCheckBox("TrybAutomatyczny", Strings.Toolbar_AutomaticMode, Strings.Toolbar_AutomaticModeTooltip, _trybAutomatyczny)

        AddHandler _toolBar.OnApply, AddressOf OnApplyPressed
        AddHandler _toolBar.OnCancel, AddressOf OnCancelPressed
        AddHandler _checkboxTrybAutomatyczny.OnClick, AddressOf OnCheckboxClicked

        _activeView = _inventor.ActiveView
        _appEvents = _inventor.ApplicationEvents
        AddHandler _appEvents.OnActivateView, AddressOf OnActivateView

        _toolBar.Visible = True
    End Sub

    ''' <summary>
    ''' Odpina zdarzenia i usuwa pasek; bez pokazanego paska nic nie robi.
    ''' </summary>
    Public Sub CloseToolbar()
        Dim bylPokazany As Boolean = _toolBar IsNot Nothing
        Try
            If _appEvents IsNot Nothing Then RemoveHandler _appEvents.OnActivateView, AddressOf OnActivateView
            If _checkboxTrybAutomatyczny IsNot Nothing Then RemoveHandler _checkboxTrybAutomatyczny.OnClick, AddressOf OnCheckboxClicked
            If _toolBar IsNot Nothing Then
                RemoveHandler _toolBar.OnApply, AddressOf OnApplyPressed
                RemoveHandler _toolBar.OnCancel, AddressOf OnCancelPressed
                _toolBar.Delete()
            End If
        Catch ex As Exception
            MsgBox(String.Format(Strings.Toolbar_Error_CloseToolbar, ex.Message))
        Finally
            _appEvents = Nothing
            _checkboxTrybAutomatyczny = Nothing
            _toolBar = Nothing
            _activeView = Nothing
        End Try
        If bylPokazany Then RaiseEvent ToolbarClosed(Me, EventArgs.Empty)
    End Sub
End Class
