Imports Inventor

''' <summary>
''' Opisy faz (ChamferNotes) na widokach ROBO DRAW. Fazy to ChamferFeatures części widoku; na
''' widoku fazę widać jako ukośny odcinek, a opis łączy go z sąsiednią krawędzią, która nie jest
''' fazą. Każda faza dostaje jeden opis na widok, a przy wspólnym zbiorze kluczy jeden na grupę
''' widoków.
''' </summary>
Friend Module RoboChamferDimensionHelper

    Private Const TOL_POLACZENIA As Double = 0.001
    ''' <summary>Odsunięcie tekstu opisu od środka odcinka fazy, na zewnątrz widoku (cm arkusza).</summary>
    Private Const ODSUNIECIE_OPISU As Double = 1.0

    ''' <summary>Fazy wałka na widoku bocznym: własny zbiór kluczy, jeden opis na fazę.</summary>
    Friend Sub WymiarowanieFazWalkaNaWidoku(inventorApp As Inventor.Application,
                                            oSheet As Inventor.Sheet,
                                            view As Inventor.DrawingView)
        WymiarowanieFazNaWidoku(inventorApp, oSheet, view, "DODAJ FAZY WAŁKA | " & If(view Is Nothing, "", view.Name), Nothing, "")
    End Sub

    ''' <summary>
    ''' Wszystkie opisy jednego widoku to jeden krok cofania (transactionName); błąd przerywa go w
    ''' całości. globalDedupKeys (może być Nothing) to klucze faz już opisanych na innych widokach
    ''' grupy globalDedupLabel; faza z kluczem w zbiorze jest pomijana, nowe klucze są dopisywane.
    ''' </summary>
    Friend Sub WymiarowanieFazNaWidoku(inventorApp As Inventor.Application,
                                       oSheet As Inventor.Sheet,
                                       view As Inventor.DrawingView,
                                       transactionName As String,
                                       globalDedupKeys As HashSet(Of String),
                                       globalDedupLabel As String)
        If inventorApp Is Nothing OrElse oSheet Is Nothing OrElse view Is Nothing Then Return

        Dim partDoc As PartDocument = Nothing
        Try
            partDoc = TryCast(view.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
        Catch
        End Try
        If partDoc Is Nothing Then Return

        Dim fazy As New List(Of PartFeature)
        For Each f As PartFeature In partDoc.ComponentDefinition.Features.ChamferFeatures
            If f Is Nothing OrElse f.Suppressed Then Continue For
            fazy.Add(f)
        Next
        If fazy.Count = 0 Then Return

        Dim trans As Transaction = inventorApp.TransactionManager.StartTransaction(DirectCast(oSheet.Parent, _Document), transactionName)
        Try
            Dim wszystkieKrzywe As New List(Of DrawingCurve)
            For Each c As DrawingCurve In view.DrawingCurves()
                wszystkieKrzywe.Add(c)
            Next

            For Each faza In fazy
                Dim klucz As String = globalDedupLabel & "|" & faza.Name
                If globalDedupKeys IsNot Nothing AndAlso globalDedupKeys.Contains(klucz) Then Continue For

                Dim krzyweFazy As New List(Of DrawingCurve)
                For Each c As DrawingCurve In view.DrawingCurves(faza)
                    krzyweFazy.Add(c)
                Next
                If krzyweFazy.Count = 0 Then Continue For

                If DodajOpisFazy(oSheet, view, inventorApp.TransientGeometry, krzyweFazy, wszystkieKrzywe) AndAlso globalDedupKeys IsNot Nothing Then
                    globalDedupKeys.Add(klucz)
                End If
            Next
            trans.End()
        Catch
            trans.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Pierwszy ukośny odcinek fazy, który ma sąsiada spoza fazy, dostaje opis. Zwraca False, gdy
    ''' faza nie ma na widoku takiego odcinka (np. widać ją tylko jako okrąg).
    ''' </summary>
    Private Function DodajOpisFazy(oSheet As Sheet, view As DrawingView, tg As TransientGeometry, krzyweFazy As List(Of DrawingCurve), wszystkieKrzywe As List(Of DrawingCurve)) As Boolean
        For Each odcinek In krzyweFazy
            If Not CzyOdcinekUkosny(odcinek) Then Continue For

            Dim sasiad As DrawingCurve = wszystkieKrzywe.FirstOrDefault(
                Function(c) Not krzyweFazy.Contains(c) AndAlso CzyOdcinek(c) AndAlso
                            RoboDimensionGeometryHelper.CzyKrzyweSaPolaczone(odcinek, c, TOL_POLACZENIA) AndAlso
                            Not CzyRownolegle(odcinek, c))
            If sasiad Is Nothing Then Continue For

            Dim srodek As Point2d = odcinek.MidPoint
            Dim dx As Double = srodek.X - view.Center.X
            Dim dy As Double = srodek.Y - view.Center.Y
            Dim dl As Double = Math.Sqrt(dx * dx + dy * dy)
            If dl <= 0.000001 Then dx = 1 : dy = 1 : dl = Math.Sqrt(2.0)
            Dim pozycja As Point2d = tg.CreatePoint2d(srodek.X + dx / dl * ODSUNIECIE_OPISU, srodek.Y + dy / dl * ODSUNIECIE_OPISU)

            oSheet.DrawingNotes.ChamferNotes.Add(pozycja, oSheet.CreateGeometryIntent(odcinek), oSheet.CreateGeometryIntent(sasiad))
            Return True
        Next
        Return False
    End Function

    Private Function CzyOdcinek(c As DrawingCurve) As Boolean
        Try
            Return c IsNot Nothing AndAlso c.ProjectedCurveType = Curve2dTypeEnum.kLineSegmentCurve2d AndAlso
                   RoboDimensionGeometryHelper.DlugoscKrzywej(c) > TOL_POLACZENIA
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Odcinek ani poziomy, ani pionowy.</summary>
    Private Function CzyOdcinekUkosny(c As DrawingCurve) As Boolean
        If Not CzyOdcinek(c) Then Return False
        Return Not RoboDimensionGeometryHelper.IsHorizontalCurve(c) AndAlso Not RoboDimensionGeometryHelper.IsVerticalCurve(c)
    End Function

    Private Function CzyRownolegle(a As DrawingCurve, b As DrawingCurve) As Boolean
        Dim ax = a.EndPoint.X - a.StartPoint.X, ay = a.EndPoint.Y - a.StartPoint.Y
        Dim bx = b.EndPoint.X - b.StartPoint.X, by = b.EndPoint.Y - b.StartPoint.Y
        Dim iloczyn = Math.Abs(ax * by - ay * bx) / (Math.Sqrt(ax * ax + ay * ay) * Math.Sqrt(bx * bx + by * by))
        Return iloczyn < 0.01
    End Function

End Module
