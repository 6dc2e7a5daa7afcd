' Toggles the active drawing's ROBO_KEEP_ORIGIN user property between the strings "True" and
' "False" and tells the user the new state. A missing value reads as False, so the first run
' stores "True". "True" is reported as position marker updates switched off.
Imports Inventor

''' <summary>
''' ROBO_KEEP_ORIGIN
''' </summary>
Public Class ThisRule_ROBOKEEPORIGIN

    Private ReadOnly _invApp As Inventor.Application
    Public Sub New(app As Inventor.Application)
        _invApp = app
    End Sub

    Public Sub Start()
        Dim oDrawDoc As DrawingDocument = TryCast(_invApp.ActiveDocument, DrawingDocument)
        If oDrawDoc Is Nothing Then
            MsgBox("Brak aktywnego dokumentu rysunku.", vbExclamation)
            Exit Sub
        End If

        Dim oPropSet As PropertySet = oDrawDoc.PropertySets.Item("Inventor User Defined Properties")

        ' Pobieranie aktualnej wartości z właściwości użytkownika
        Dim aktualnaWartosc As Boolean = PropertyHelper.PobierzBooleanPropertyBezpiecznie(oPropSet, "ROBO_KEEP_ORIGIN", False)

        ' Przełącz wartość
        If aktualnaWartosc Then
            ' The message describes the value just stored, not the one read.
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "ROBO_KEEP_ORIGIN", "False")
            MsgBox("Włączono aktualizacje wskaźników położenia.", vbInformation)
        Else
            PropertyHelper.UstawPropertyBezpiecznie(oPropSet, "ROBO_KEEP_ORIGIN", "True")
            MsgBox("Wyłączono aktualizacje wskaźników położenia.", vbInformation)
        End If
    End Sub

End Class
