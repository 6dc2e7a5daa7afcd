Imports Inventor

Module LorbetorCenterlineHelper

    ''' <summary>
    ''' Dodaje automatyczne linie osi symetrii do wszystkich widoków w dokumencie rysunkowym.
    ''' </summary>
    Friend Sub DodajOsieSymetriiNaRysunkach(doc As DrawingDocument)
        If doc Is Nothing Then Return

        For Each sh As Sheet In doc.Sheets
            Dim views As DrawingViews = sh.DrawingViews
            If views.Count = 0 Then Continue For

            ' Inventor collections are indexed from 1, so the loop runs 1 to Count.
            For i As Integer = 1 To views.Count
                ' Missing.Value omits the optional settings argument of this COM call.
                views(i).SetAutomatedCenterlineSettings(System.Reflection.Missing.Value)
            Next
        Next
    End Sub

End Module
