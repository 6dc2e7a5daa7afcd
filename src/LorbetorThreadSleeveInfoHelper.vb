' Finds threaded holes in the part shown by the first view of the drawing's active sheet and turns
' them into assembly notes about gluing in threaded sleeves. Unsuppressed hole features with one
' of four fine threads, M10, M12, M14 or M16 with a 1.5 pitch, each map to a fixed note text, and
' the notes are collected without duplicates. Notes not already present are written into the
' drawing's user-defined properties UWAGA6, UWAGA7 and UWAGA8, each going into the first empty
' slot. The method returns without changes when there is no document, no view, no part reference
' or no matching hole.
Imports Inventor

Module LorbetorThreadSleeveInfoHelper

    Friend Sub InformacjaOTulejachGwintowanych(doc As DrawingDocument)

        If doc Is Nothing Then Exit Sub

        Dim sh As Sheet = doc.ActiveSheet
        If sh Is Nothing OrElse sh.DrawingViews.Count = 0 Then Exit Sub

        ' Only the first view is examined, so parts shown only in later views are ignored.
        Dim view As DrawingView = sh.DrawingViews(1)
        Dim part As PartDocument = TryCast(view.ReferencedDocumentDescriptor.ReferencedDocument, PartDocument)
        If part Is Nothing Then Exit Sub

        Dim ps = doc.PropertySets("Inventor User Defined Properties")

        Dim partDef = part.ComponentDefinition
        Dim partFeats = partDef.Features

        Dim oStartOfPart As Object = Nothing
        Dim oEndOfPart As Object = Nothing
        partDef.GetEndOfPartPosition(oStartOfPart, oEndOfPart)

        ' ZEBRANIE WARTOŚCI DO WPISANIA

        Dim tuleje As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)


        ' Stops at the first feature below End of Part (the second position returned above; Nothing
        ' when End of Part is at the bottom), so features from that point on are not examined.
        For Each pf As PartFeature In partFeats

            If pf Is oEndOfPart Then
                Exit For
            End If

            If Not TypeOf pf Is HoleFeature Then Continue For

            Dim hf As HoleFeature = DirectCast(pf, HoleFeature)

            If hf.Suppressed Then Continue For

            ' TapInfo is read as Object, so ThreadDesignation below is resolved late-bound.
            Dim tapInfoObj As Object = hf.TapInfo
            If tapInfoObj Is Nothing Then Continue For

            Dim tuleja As String = Nothing

            ' Exact string match with a dot decimal, e.g. "M16x1.5" yields the M16x1,5/M12 sleeve
            ' note, while "M16x1,5" or "M16" is skipped.
            Select Case tapInfoObj.ThreadDesignation
                Case "M16x1.5"
                    tuleja = "Pod otwory M16x1,5 wkręcić ""na kleju"" tuleje gwintowane M16x1,5/M12"

                Case "M14x1.5"
                    tuleja = "Pod otwory M14x1,5 wkręcić ""na kleju"" tuleje gwintowane M14x1,5/M10"

                Case "M12x1.5"
                    tuleja = "Pod otwory M12x1,5 wkręcić ""na kleju"" tuleje gwintowane M12x1,5/M8"

                Case "M10x1.5"
                    tuleja = "Pod otwory M10x1,5 wkręcić ""na kleju"" tuleje gwintowane M10x1,5/M6"

                Case Else
                    Continue For
            End Select


            If Not String.IsNullOrWhiteSpace(tuleja) Then
                tuleje.Add(tuleja)
            End If

        Next

        ' WPISANIE DO WŁAŚCIWOŚCI

        If tuleje.Count = 0 Then Exit Sub

        ' Read once, and the local copies are updated after each write so the next note sees that
        ' slot as taken.
        Dim u6 As String = PropertyHelper.PobierzPropertyBezpiecznie(ps, "UWAGA6", "")
        Dim u7 As String = PropertyHelper.PobierzPropertyBezpiecznie(ps, "UWAGA7", "")
        Dim u8 As String = PropertyHelper.PobierzPropertyBezpiecznie(ps, "UWAGA8", "")


        For Each t In tuleje

            ' A substring check against all three slots, so an existing note that already carries
            ' its "6. " style prefix still counts as present.
            If RoboDimensionGeometryHelper.ContainsIgnoreCase(u6, t) OrElse
               RoboDimensionGeometryHelper.ContainsIgnoreCase(u7, t) OrElse
               RoboDimensionGeometryHelper.ContainsIgnoreCase(u8, t) Then
                Continue For
            End If

            ' The number prefix follows the slot, e.g. with UWAGA6 filled and UWAGA7 empty the
            ' note becomes "7. Pod otwory…".
            If String.IsNullOrWhiteSpace(u6) Then
                u6 = "6. " & t
                PropertyHelper.UstawPropertyBezpiecznie(ps, "UWAGA6", u6)
            ElseIf String.IsNullOrWhiteSpace(u7) Then
                u7 = "7. " & t
                PropertyHelper.UstawPropertyBezpiecznie(ps, "UWAGA7", u7)
            ElseIf String.IsNullOrWhiteSpace(u8) Then
                u8 = "8. " & t
                PropertyHelper.UstawPropertyBezpiecznie(ps, "UWAGA8", u8)
            Else
                ' With all three slots filled, any remaining notes are dropped.
                Exit For
            End If

        Next
    End Sub

End Module
