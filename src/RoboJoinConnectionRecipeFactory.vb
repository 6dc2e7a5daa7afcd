''' <summary>
''' Turns a connection kind into a fixed recipe: which logical side is the preferred active source,
''' whether dowels are allowed and whether the fastener pipeline runs. RoboJoinConnectionRecipe is
''' an immutable holder filled only by its constructor. RoboJoinConnectionRecipeFactory cannot be
''' instantiated and builds a new recipe on each GetRecipe call.
''' </summary>
Public NotInheritable Class RoboJoinConnectionRecipe
    Public Sub New(kind As RoboJoinConnectionKind,
                   preferredActiveSourceSide As RoboJoinLogicalSide,
                   allowsDowels As Boolean,
                   runsFastenerPipeline As Boolean)
        Me.ConnectionKind = kind
        Me.PreferredActiveSourceSide = preferredActiveSourceSide
        Me.AllowsDowels = allowsDowels
        Me.RunsFastenerPipeline = runsFastenerPipeline
    End Sub

    Public ReadOnly Property ConnectionKind As RoboJoinConnectionKind
    Public ReadOnly Property PreferredActiveSourceSide As RoboJoinLogicalSide
    Public ReadOnly Property AllowsDowels As Boolean
    Public ReadOnly Property RunsFastenerPipeline As Boolean
End Class

Public NotInheritable Class RoboJoinConnectionRecipeFactory
    Private Sub New()
    End Sub

    Public Shared Function GetRecipe(kind As RoboJoinConnectionKind) As RoboJoinConnectionRecipe
        ' Only PodSrube and the default case run the fastener pipeline; dowels are allowed only
        ' for PodSrube, Przelot and the default case; SideB is preferred only by GwintFit and the
        ' default case.
        Select Case kind
            Case RoboJoinConnectionKind.PodSrube
                Return New RoboJoinConnectionRecipe(RoboJoinConnectionKind.PodSrube, RoboJoinLogicalSide.SideA, True, True)

            Case RoboJoinConnectionKind.PodSrubeFit
                Return New RoboJoinConnectionRecipe(RoboJoinConnectionKind.PodSrubeFit, RoboJoinLogicalSide.SideA, False, False)

            Case RoboJoinConnectionKind.GwintFit
                Return New RoboJoinConnectionRecipe(RoboJoinConnectionKind.GwintFit, RoboJoinLogicalSide.SideB, False, False)

            Case RoboJoinConnectionKind.Wkret
                Return New RoboJoinConnectionRecipe(RoboJoinConnectionKind.Wkret, RoboJoinLogicalSide.SideA, False, False)

            Case RoboJoinConnectionKind.Przelot
                Return New RoboJoinConnectionRecipe(RoboJoinConnectionKind.Przelot, RoboJoinLogicalSide.SideA, True, False)

            Case RoboJoinConnectionKind.PrzelotFit
                Return New RoboJoinConnectionRecipe(RoboJoinConnectionKind.PrzelotFit, RoboJoinLogicalSide.SideA, False, False)

            ' Any kind without its own Case, Gwint included, lands here, and the recipe's
            ' ConnectionKind is then Gwint rather than the kind passed in.
            Case Else
                ' Gwint = najwygodniejszy default i zachowuje obecny model:
                ' fasteners idą przez SideB, więc SideA zostaje jako drugi dockonly.
                Return New RoboJoinConnectionRecipe(RoboJoinConnectionKind.Gwint, RoboJoinLogicalSide.SideB, True, True)
        End Select
    End Function
End Class
