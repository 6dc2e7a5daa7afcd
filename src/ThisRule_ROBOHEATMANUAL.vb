Imports Inventor
Imports System.Windows
Imports System.Windows.Interop

Public Class ThisRule_ROBOHEATMANUAL

    Private ReadOnly _invApp As Inventor.Application
    Public Sub New(app As Inventor.Application)
        _invApp = app
    End Sub

    Public Sub Start()
        Dim oDrawDoc As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        If oDrawDoc Is Nothing Then
            MsgBox("Otwarty dokument nie jest rysunkiem.", vbCritical, "ROBO HEAT MANUAL")
            Exit Sub
        End If

        ' Pobieramy istniejące dane z właściwości użytkownika
        Dim oPropSet As PropertySet = oDrawDoc.PropertySets.Item("Inventor User Defined Properties")

        ' A missing property reads as an empty string, so the window opens blank.
        Dim dotychczasowaObrobka As String = PropertyHelper.PobierzPropertyBezpiecznie(oPropSet, "OBROBKA", "")
        Dim dotychczasowaTwardosc As String = PropertyHelper.PobierzPropertyBezpiecznie(oPropSet, "TWARDOSC", "")

        ' Przekazujemy dotychczasowe dane do formularza
        Dim oknoRobo As New LORBETOR_HEAT_MANUAL_OKNO(dotychczasowaObrobka, dotychczasowaTwardosc)

        ' Zabezpieczenie by okno było nadrzędne dla Inventora. Nie da się go przesunąć poza główne okno.
        Dim oHelper As New WindowInteropHelper(oknoRobo)
        ' Making Inventor's main window the owner keeps the dialog above it and tied to it.
        oHelper.Owner = New IntPtr(_invApp.MainFrameHWND)

        Dim wynik = oknoRobo.ShowDialog()

        ' Sprawdzanie, czy ShowDialog zwróciło wartość i czy wynik to 'True'
        If Not (wynik.HasValue AndAlso wynik.Value) Then
            ' Anulowano - Wyjście z reguły
            Exit Sub
        End If

        ZapiszObrobke(oDrawDoc, oPropSet, oknoRobo.Obróbka, oknoRobo.Twardość)
    End Sub

    Private Sub ZapiszObrobke(oDrawDoc As DrawingDocument, oPropSet As PropertySet, obrobka As String, twardosc As String)
        ' Zapisujemy punkt startowy z okna
        PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "OBROBKA_Z_REKI", obrobka)
        ' The same values are written to both the *_Z_REKI properties and the plain
        ' OBROBKA/TWARDOSC ones.
        PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "TWARDOSC_Z_REKI", twardosc)

        PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "OBROBKA", obrobka)
        PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "TWARDOSC", twardosc)

        ' The document is updated so fields that read these properties refresh before saving.
        oDrawDoc.Update()

        ' Zapisanie dokumentu
        RoboSaveProxy.SaveOnly(oDrawDoc)

    End Sub
End Class
