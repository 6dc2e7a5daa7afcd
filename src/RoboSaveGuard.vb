''' <summary>
''' Blokada zapisu ROBO SAVE: jeden zapis naraz, plus zakres MASS DRAW (liczony, może być zagnieżdżony).
''' </summary>
Public NotInheritable Class RoboSaveGuard
    Private Shared ReadOnly _lock As New Object()
    Private Shared _inProgress As Boolean
    Private Shared _massDrawDepth As Integer

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True blokuje każdy nowy zapis (TryEnter zwraca False).
    ''' </summary>
    Public Shared Property Blocked As Boolean

    ''' <summary>
    ''' False, gdy zapis jest zablokowany albo już trwa; True zajmuje blokadę do ExitGuard.
    ''' </summary>
    Public Shared Function TryEnter() As Boolean
        SyncLock _lock
            If Blocked OrElse _inProgress Then Return False
            _inProgress = True
            Return True
        End SyncLock
    End Function

    Public Shared Sub ExitGuard()
        SyncLock _lock
            _inProgress = False
        End SyncLock
    End Sub

    Public Shared Sub BeginMassDrawScope()
        SyncLock _lock
            _massDrawDepth += 1
        End SyncLock
    End Sub

    Public Shared Sub EndMassDrawScope()
        SyncLock _lock
            If _massDrawDepth > 0 Then _massDrawDepth -= 1
        End SyncLock
    End Sub

    Public Shared ReadOnly Property IsMassDrawScopeActive As Boolean
        Get
            SyncLock _lock
                Return _massDrawDepth > 0
            End SyncLock
        End Get
    End Property
End Class
