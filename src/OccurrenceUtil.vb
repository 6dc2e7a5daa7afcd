Imports System.Collections.Generic
Imports Inventor

''' <summary>
''' Drobiazgi wielokrotnego użytku dla wystąpień podzespołów.
''' </summary>
Friend NotInheritable Class OccurrenceUtil
    Private Sub New()
    End Sub

    ' Nazwa wystąpienia podzespołu.
    Public Shared Function SafeName(occ As ComponentOccurrence) As String
        ' A Nothing occurrence and a failing COM call both give an empty string rather than an
        ' exception.
        Try
            If occ Is Nothing Then Return String.Empty
            Return If(occ.Name, String.Empty)
        Catch
            Return String.Empty
        End Try
    End Function

    ' Nazwa dokumentu źródłowego.
    Public Shared Function SourceName(occ As ComponentOccurrence) As String
        Try
            ' A Nothing occurrence throws inside the Try and also yields an empty string.
            Return If(occ.ReferencedDocumentDescriptor.DisplayName, String.Empty)
        Catch
            Return String.Empty
        End Try
    End Function


    Public Shared Function Path(occ As ComponentOccurrence) As String
        Dim parts As New List(Of String)()
        Dim cur As ComponentOccurrence = occ
        Dim guard As Integer = 0
        ' The 64-level guard stops the walk if the parent chain never ends, and a failing
        ' ParentOccurrence ends it early. Names are prepended, so the path runs root first.
        While cur IsNot Nothing AndAlso guard < 64
            guard += 1
            parts.Insert(0, SafeName(cur))
            Try
                cur = cur.ParentOccurrence
            Catch
                cur = Nothing
            End Try
        End While
        Return String.Join("\", parts)
    End Function

    ''' <summary>
    ''' Nazwa elementu najwyższego poziomu drzewa: idzie w górę po rodzicach
    ''' i zwraca nazwę pierwszego wystąpienia bez rodzica.
    ''' Element położony na poziomie głównym zwraca własną nazwę.
    ''' </summary>
    Public Shared Function TopLevelName(occ As ComponentOccurrence) As String
        Dim cur As ComponentOccurrence = occ
        Dim guard As Integer = 0
        While cur IsNot Nothing AndAlso guard < 64
            guard += 1
            Dim parent As ComponentOccurrence = Nothing
            Try
                ' A failing parent lookup counts as having no parent, so this occurrence is
                ' reported as top level.
                parent = cur.ParentOccurrence
            Catch
            End Try
            If parent Is Nothing Then Return SafeName(cur)
            cur = parent
        End While
        ' Reached only when the guard runs out, and then the occurrence's own name is returned. A
        ' Nothing input also ends here, with an empty string.
        Return SafeName(occ)
    End Function
End Class
