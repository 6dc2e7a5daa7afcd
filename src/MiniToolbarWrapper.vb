Imports Inventor

Partial Public Class MiniToolbarWrapper
    ''' <summary>
    ''' Obiekt aplikacji Inventor.
    ''' </summary>
    Private ReadOnly _inventor As Inventor.Application

    ''' <summary>
    ''' Pasek narzędzi (Mini Toolbar) pojawiający się w kontekście rysunku.
    ''' </summary>
    Public _toolBar As MiniToolbar

    '''<summary>
    ''' Zmienna przechowująca obiekt checkbox'a - "Tryb automatyczny"
    ''' </summary>
    Private _checkboxTrybAutomatyczny As MiniToolbarCheckBox

    ''' <summary>
    ''' Stan wybranego checkbox'a - "Tryb automatyczny"
    ''' </summary>
    Private _trybAutomatyczny As Boolean

    '''<summary>
    ''' Zmienna przechowująca obiekt przycisku.
    ''' </summary>
    Private ReadOnly _myButton As MyButton

    ''' <summary>
    ''' Zdarzenie generujące się w momencie ustawienia wszystkich otworów
    ''' </summary>
    Public Event ApplyPressed As EventHandler

    Private Sub OnApplyPressed()
        Try
            Debug.Print(String.Format(Strings.Toolbar_Debug_Apply))
            ' Exceptions thrown by ApplyPressed handlers are caught here and shown in a message
            ' box instead of propagating.
            RaiseEvent ApplyPressed(Me, EventArgs.Empty)
        Catch ex As Exception
            MsgBox(String.Format(Strings.Toolbar_Error_OnApplyPressed, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Wyłączenie mini toolbar'a
    ''' </summary>
    Private Sub OnCancelPressed()
        Try
            Debug.Print(String.Format(Strings.Toolbar_Debug_Cancel))
            ' Cancel closes the toolbar without raising ApplyPressed.
            CloseToolbar() 'Wywołanie procedury zamykającej pasek narzędzi
        Catch ex As Exception
            MsgBox(String.Format(Strings.Toolbar_Error_OnCancelPressed, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Zmiana stanu checkbox'a - "Tryb automatyczny"
    ''' </summary>
    Private Sub OnCheckboxClicked()
        Try
            ' The state is cached so that GetAllHolesValue can return it without reading the
            ' checkbox.
            _trybAutomatyczny = _checkboxTrybAutomatyczny.Checked
        Catch ex As Exception
            MsgBox(String.Format(Strings.Toolbar_Error_OnCheckbox, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Zmienna przechowująca obiekt View'a
    ''' </summary>
    ''' <remarks>Widok aktualnie aktywny view</remarks>
    Private _activeView As Inventor.View

    ''' <summary>
    ''' Zamknięcie Mini toolbar'a jeżeli nastąpiła zmiana view'a
    ''' </summary>
    Private Sub OnActivateView(ByVal ActivatedView As Inventor.View,
         ByVal BeforeOrAfter As Inventor.EventTimingEnum,
         ByVal Context As Inventor.NameValueMap,
         ByRef HandlingCode As Inventor.HandlingCodeEnum)

        ' The kBefore notification is ignored, so the toolbar closes only once the view switch has
        ' actually happened.
        If BeforeOrAfter = Inventor.EventTimingEnum.kAfter Then
            ' Any view other than the stored one closes the toolbar, so switching to another view
            ' cannot leave it attached.
            If Not ActivatedView.Equals(_activeView) Then
                CloseToolbar()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pobranie wartości trybu automatycznego
    ''' </summary>
    Public Function GetAllHolesValue() As Boolean
        Return _trybAutomatyczny
    End Function
End Class
