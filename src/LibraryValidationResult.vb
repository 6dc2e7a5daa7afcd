''' <summary>
''' Collects validation findings as issues tagged 'ERROR' or 'WARNING'; the two Add methods set the
''' tag, and HasErrors and HasWarnings scan the list, matching the tag without regard to case.
''' UpdateLibrary aborts a save when HasErrors is true.
''' </summary>
Public Class LibraryValidationResult
    Public Property Issues As New List(Of LibraryValidationIssue)()

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return Issues.Any(Function(i) String.Equals(i.Severity, "ERROR", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public ReadOnly Property HasWarnings As Boolean
        Get
            Return Issues.Any(Function(i) String.Equals(i.Severity, "WARNING", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public Sub AddError(code As String, message As String, Optional modelPath As String = Nothing)
        Issues.Add(New LibraryValidationIssue With {.Severity = "ERROR", .Code = code, .Message = message, .ModelPath = modelPath})
    End Sub

    Public Sub AddWarning(code As String, message As String, Optional modelPath As String = Nothing)
        Issues.Add(New LibraryValidationIssue With {.Severity = "WARNING", .Code = code, .Message = message, .ModelPath = modelPath})
    End Sub

End Class

''' <summary>
''' One finding; when ModelPath is blank the repository leaves the bracketed path out of its error
''' text.
''' </summary>
Public Class LibraryValidationIssue
    Public Property Severity As String
    Public Property Code As String
    Public Property Message As String
    Public Property ModelPath As String
End Class
