' Stand-in for Autodesk Inventor's API: the iLogic add-in's automation object, written from the
' add-in's calls. It keeps the rules added to a document (its file keeps them, see DocumentStore);
' no rule is run here, so delayed rule running is only a mode that is entered and left.
Namespace Inventor

    Public Class iLogicAutomation
        Inherits StubObject
        Public Property DelayedRuleRunningMode As Boolean

        ' The document's rule of that name, or Nothing.
        Public Function GetRule(doc As Document, ruleName As String) As iLogicRule
            Return doc.Rules.FirstOrDefault(Function(r) String.Equals(r.Name, ruleName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function AddRule(doc As Document, ruleName As String, text As String) As iLogicRule
            If GetRule(doc, ruleName) IsNot Nothing Then Throw New ArgumentException("The rule " & ruleName & " exists already.")
            Dim rule As New iLogicRule(doc) With {.Name = ruleName, .Text = text}
            doc.Rules.Add(rule)
            doc.Dirty = True
            Return rule
        End Function

        Public Sub EnterDelayedRuleRunningMode()
            DelayedRuleRunningMode = True
        End Sub

        Public Sub ExitDelayedRuleRunningMode(Optional runRules As Boolean = True)
            DelayedRuleRunningMode = False
        End Sub
    End Class

    Public Class iLogicRule
        Inherits StubObject
        Private ReadOnly _doc As Document
        Private _text As String = ""

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Property Name As String = ""

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                _doc.Dirty = True
            End Set
        End Property
    End Class

    Partial Public Class Document
        Friend ReadOnly Rules As New List(Of iLogicRule)
    End Class
End Namespace
