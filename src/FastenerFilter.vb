Imports System.Collections.Generic
Imports Inventor

''' <summary>
''' Rozpoznawanie, czy podzespół jest elementem złącznym (śruba, kołek,
''' tuleja) - §5.3 i §8.6 specyfikacji. Dopasowanie to podciąg w nazwie
''' podzespołu lub dokumentu źródłowego (bez rozróżniania wielkości liter).
''' </summary>
Public NotInheritable Class FastenerFilter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Domyślne słowa kluczowe.
    ''' </summary>
    Public Shared ReadOnly DefaultKeywords As String() =
        {"śruba", "kołek", "tuleja gwintowana"}

    Public Shared Function Matches(occ As ComponentOccurrence, keywords As IEnumerable(Of String)) As Boolean
        ' Nothing for either argument, or a keyword list with no non-blank entries, means the part
        ' is not a fastener.
        If occ Is Nothing OrElse keywords Is Nothing Then Return False

        ' Names and keywords are both lowercased with the invariant culture, so case is ignored,
        ' including Polish letters. Any substring hit in either name counts.
        Dim instName = OccurrenceUtil.SafeName(occ).ToLowerInvariant()
        Dim docName = OccurrenceUtil.SourceName(occ).ToLowerInvariant()

        For Each kw In keywords
            If [String].IsNullOrWhiteSpace(kw) Then Continue For
            Dim pattern = kw.ToLowerInvariant()
            If instName.Contains(pattern) OrElse docName.Contains(pattern) Then
                Return True
            End If
        Next

        Return False
    End Function

    Public Shared Function IsFastener(occ As ComponentOccurrence) As Boolean
        Return Matches(occ, DefaultKeywords)
    End Function
End Class
