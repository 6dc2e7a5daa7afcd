' Holds private data carriers for thread-insert catalog lookup, grouping of features by thread,
' and manually placed fastener mounts. The only logic is the mount carrier's validity check, which
' combines general field checks with role-specific requirements.
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Holds one thread-insert lookup: the binding, snapshot, chosen row and match, and the
    ''' requested and carrier-resolved thread strings. Each instance gets its own empty Candidates
    ''' list.
    ''' </summary>
    Private Class RoboJoinThreadInsertPreResolutionResult
        Public Property Binding As FastenerBindingRow = Nothing
        Public Property Snapshot As FastenerFamilySnapshotDto = Nothing
        Public Property SelectedRow As FastenerFamilyRowSnapshotDto = Nothing
        Public Property SelectedMatch As RoboJoinCatalogMatch = Nothing
        Public Property RequestedFinalThreadDesignation As String = ""
        Public Property RequestedPrimaryNormalized As String = ""
        Public Property CarrierLogicalSide As RoboJoinLogicalSide = RoboJoinLogicalSide.Unknown
        Public Property ResolvedCarrierThreadDesignation As String = ""
        Public Property Candidates As New List(Of RoboJoinCatalogMatch)()
    End Class

    ''' <summary>
    ''' Ties one thread designation to the feature names that share it, plus an optional
    ''' pre-resolution result.
    ''' </summary>
    Private Class ProjectionGwintInsertGroup
        Public Property ThreadDesignation As String = ""
        Public Property FeatureNames As New List(Of String)()
        Public Property PreResolution As ThisRule_ROBOHOLE.RoboJoinThreadInsertPreResolutionResult = Nothing
    End Class

    Private Class RoboManualResolvedMount
        Public Property Mount As RoboManualMountPoint
        Public Property Role As RoboManualFastenerRole = RoboManualFastenerRole.Unknown
        Public Property BindingDisplayName As String = ""
        Public Property SpecText As String = ""
        Public Property HoleType As String = ""
        Public Property EdgeDiameterMm As Double = 0.0
        Public Property NominalDiameterMm As Double = 0.0
        Public Property RequiredLengthMm As Double = 0.0
        Public Property ResolvedFromRange As Boolean = False
        Public Property ErrorText As String = ""

        Public ReadOnly Property IsValid As Boolean
            Get
                ' Any non-blank error text rejects the mount; the If(..., "") guard makes a
                ' Nothing string count as empty.
                If Not String.IsNullOrWhiteSpace(If(Me.ErrorText, "")) Then Return False
                If Me.Mount Is Nothing OrElse Me.Mount.InsertRefEdge Is Nothing Then Return False
                If Me.Role = RoboManualFastenerRole.Unknown Then Return False
                If String.IsNullOrWhiteSpace(If(Me.BindingDisplayName, "").Trim()) Then Return False

                ' Screws, nuts and inserts need a spec text and a positive diameter, so a nut with
                ' SpecText "M6" and NominalDiameterMm 0 fails.
                Select Case Me.Role
                    Case RoboManualFastenerRole.StandardScrew,
                         RoboManualFastenerRole.CountersunkScrew,
                         RoboManualFastenerRole.Nut,
                         RoboManualFastenerRole.ThreadInsert
                        If String.IsNullOrWhiteSpace(If(Me.SpecText, "").Trim()) Then Return False
                        If Me.NominalDiameterMm <= 0.0 Then Return False
                    ' Dowels and washers need only a positive diameter; a blank spec text passes.
                    Case RoboManualFastenerRole.Dowel,
                         RoboManualFastenerRole.Washer
                        If Me.NominalDiameterMm <= 0.0 Then Return False
                    ' Any other role is rejected, even though it passed the Unknown check.
                    Case Else
                        Return False
                End Select

                Return True
            End Get
        End Property
    End Class

End Class
