Imports Inventor

''' <summary>
''' Po skopiowaniu rysunku do nowego szablonu (ROBO COPY IDW): style rysunku, które nie są aktualne
''' względem biblioteki stylów, są z niej odświeżane, a rysunek jest przeliczany.
''' </summary>
Public Module UaktualnijStyleRysunkow

    Public Sub Wykonaj(app As Inventor.Application, doc As DrawingDocument)
        If doc Is Nothing Then Exit Sub

        For Each styl In doc.StylesManager.Styles
            ' Styl tylko lokalny (bez odpowiednika w bibliotece) nie da się odświeżyć - zostaje jak jest.
            Try
                If Not styl.UpToDate Then styl.UpdateFromGlobal()
            Catch
            End Try
        Next

        doc.Update()
    End Sub

End Module
