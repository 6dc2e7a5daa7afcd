''' <summary>
''' Przechwytuje zapis rysunku w Inventorze (Ctrl+S) i zamiast niego uruchamia ROBO SAVE.
''' Włączany ustawieniem EnableSaveInterceptor, tylko z licencją EVTAVO (jak przycisk ROBO SAVE); przez
''' blokadę RoboSaveProxy nie działa w trakcie MASS DRAW ani wewnątrz zapisu, który sam ROBO SAVE wykonuje,
''' a zapisów samego dodatku (znacznik ROBOAPI z RoboApiSaveHelper) nie dotyka.
''' </summary>
Public Class RoboSaveInterceptor
    Private ReadOnly _inventor As Inventor.Application
    Private ReadOnly _runRoboSave As Func(Of Inventor.Application, Boolean)
    Private _events As Inventor.ApplicationEvents

    ''' <summary>
    ''' runRoboSave is MyButton.TryUruchomRoboSave: True when ROBO SAVE saved the drawing.
    ''' </summary>
    Public Sub New(app As Inventor.Application, runRoboSave As Func(Of Inventor.Application, Boolean))
        _inventor = app
        _runRoboSave = runRoboSave
    End Sub

    Public Sub Attach()
        If _events IsNot Nothing Then Exit Sub
        _events = _inventor.ApplicationEvents
        AddHandler _events.OnSaveDocument, AddressOf OnSaveDocument
    End Sub

    Public Sub Detach()
        If _events Is Nothing Then Exit Sub
        RemoveHandler _events.OnSaveDocument, AddressOf OnSaveDocument
        _events = Nothing
    End Sub

    Private Sub OnSaveDocument(DocumentObject As Inventor._Document,
                               BeforeOrAfter As Inventor.EventTimingEnum,
                               Context As Inventor.NameValueMap,
                               ByRef HandlingCode As Inventor.HandlingCodeEnum)
        HandlingCode = Inventor.HandlingCodeEnum.kEventNotHandled
        If Not LicenseCacheManager.IsFeatureActive("EVTAVO") Then Exit Sub
        PrzechwycZapis(DocumentObject, BeforeOrAfter, HandlingCode)
    End Sub

    Private Sub PrzechwycZapis(DocumentObject As Inventor._Document, BeforeOrAfter As Inventor.EventTimingEnum,
                               ByRef HandlingCode As Inventor.HandlingCodeEnum)
        ' Zapis samego dodatku (znacznik ROBOAPI z RoboApiSaveHelper) idzie zwykłą drogą Inventora, a znacznik
        ' schodzi razem z nim, więc następny Ctrl+S użytkownika znów uruchamia ROBO SAVE.
        Dim zestawy = CType(DocumentObject, Inventor.Document).AttributeSets
        If zestawy.NameIsUsed(RoboApiSaveHelper.ApiFlagName) Then
            zestawy.Item(RoboApiSaveHelper.ApiFlagName).Delete()
            Exit Sub
        End If
        If Not My.Settings.EnableSaveInterceptor Then Exit Sub

        ' Tylko przed zapisem aktywnego rysunku: ROBO SAVE pracuje na aktywnym dokumencie.
        If BeforeOrAfter <> Inventor.EventTimingEnum.kBefore Then Exit Sub
        If TypeOf DocumentObject IsNot Inventor.DrawingDocument Then Exit Sub
        If DocumentObject IsNot _inventor.ActiveDocument Then Exit Sub

        ' MASS DRAW zapisuje rysunki sam; zablokowany albo już trwający zapis (także zapis
        ' wykonywany przez sam ROBO SAVE) przechodzi zwykłą drogą Inventora.
        If RoboSaveProxy.IsMassDrawScopeActive Then Exit Sub
        ' Blokada jest tylko sprawdzana: ROBO SAVE zajmuje ją sam.
        If Not RoboSaveProxy.TryEnter() Then Exit Sub
        RoboSaveProxy.ExitGuard()

        ' Udany ROBO SAVE już zapisał rysunek (i zamknął go, jeśli otworzył kopię), więc zapis
        ' Inventora jest anulowany. Po błędzie zapis idzie dalej zwykłą drogą, żeby zmiany nie przepadły.
        If _runRoboSave(_inventor) Then
            HandlingCode = Inventor.HandlingCodeEnum.kEventCanceled
        End If
    End Sub
End Class
