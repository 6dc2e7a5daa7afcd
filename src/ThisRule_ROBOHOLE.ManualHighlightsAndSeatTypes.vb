' Shows the edges picked during a manual insert by adding them to two highlight sets on the active
' document, and defines the data holders for that insert workflow. EnsureManualInsertHighlights
' creates the two sets lazily and both highlight methods call it before adding an edge, so callers
' never create the sets themselves. The sets are kept in shared fields across calls, and edges are
' only ever added here, never removed. The nested classes carry seed, seat, anchor, gap and
' visibility data, and most of them check their own required fields in IsValid.
Imports System.Drawing.Text
Imports Inventor
Imports System.Math

Partial Public Class ThisRule_ROBOHOLE

    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Creates only the sets still missing, so repeated calls reuse existing sets. With no active
    ''' document it exits and leaves the fields as they were.
    ''' </summary>
    Private Sub EnsureManualInsertHighlights()
        ' Returns early only when both sets exist; if just one exists, the other is created below.
        If _manualInsertMountEdgeHighlight IsNot Nothing AndAlso _manualInsertLengthEdgeHighlight IsNot Nothing Then Exit Sub
        Try
            Dim doc As Inventor.Document = ThisApplication.ActiveDocument
            If doc Is Nothing Then Exit Sub
            If _manualInsertMountEdgeHighlight Is Nothing Then
                _manualInsertMountEdgeHighlight = doc.CreateHighlightSet()
                ' The mount edge set uses pure red at opacity 1, which keeps it apart from the
                ' length edge set.
                _manualInsertMountEdgeHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 0, 0, 1)
            End If
            If _manualInsertLengthEdgeHighlight Is Nothing Then
                _manualInsertLengthEdgeHighlight = doc.CreateHighlightSet()
                _manualInsertLengthEdgeHighlight.Color = ThisApplication.TransientObjects.CreateColor(255, 220, 0, 1)
            End If
        Catch
            ' Any failure clears both fields, even a set created earlier. For example, if the
            ' mount set exists but creating the length set throws, both become Nothing and the
            ' next call rebuilds both.
            _manualInsertMountEdgeHighlight = Nothing
            _manualInsertLengthEdgeHighlight = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds one mount edge to the red set; Nothing is ignored before any set is created.
    ''' </summary>
    Private Sub HighlightManualInsertMountEdge(ByVal edgeProxy As Inventor.EdgeProxy)
        If edgeProxy Is Nothing Then Exit Sub
        EnsureManualInsertHighlights()
        Try
            ' A failed AddItem is swallowed so the view refresh below still runs.
            If _manualInsertMountEdgeHighlight IsNot Nothing Then _manualInsertMountEdgeHighlight.AddItem(edgeProxy)
        Catch
        End Try
        Try
            ' Redraws the view so the new highlight shows at once; a failure here is ignored.
            ThisApplication.ActiveView.Update()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the mount edge method, but it targets the yellow length edge set.
    ''' </summary>
    Private Sub HighlightManualInsertLengthEdge(ByVal edgeProxy As Inventor.EdgeProxy)
        If edgeProxy Is Nothing Then Exit Sub
        EnsureManualInsertHighlights()
        Try
            If _manualInsertLengthEdgeHighlight IsNot Nothing Then _manualInsertLengthEdgeHighlight.AddItem(edgeProxy)
        Catch
        End Try
        Try
            ThisApplication.ActiveView.Update()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pairs a host seed with its role, source hole and target request for one generated insert
    ''' row.
    ''' </summary>
    Private Class RoboSlotInsertSyntheticRow
        Public Property Seed As RoboSlotInsertHostSeed
        Public Property Role As RoboSlotInsertSeedRole = RoboSlotInsertSeedRole.Unknown
        Public Property SourceSessionHole As SessionHole
        Public Property TargetRequest As RoboJoinTargetHoleRequest
        Public Property ResolvedThreadDesignation As String = ""
        Public Property ResolvedTargetDiameterMm As Double = 0.0

        ''' <summary>
        ''' The resolved thread and diameter are not checked, so a row still counts as valid with ""
        ''' and 0.0.
        ''' </summary>
        Public Function IsValid() As Boolean
            If Me.Seed Is Nothing Then Return False
            If Me.Role = RoboSlotInsertSeedRole.Unknown Then Return False
            If Me.SourceSessionHole Is Nothing OrElse Not Me.SourceSessionHole.IsValid() Then Return False
            If Me.TargetRequest Is Nothing OrElse Not Me.TargetRequest.IsValid() Then Return False
            Return True
        End Function
    End Class

    Private Class RoboSlotInsertHostSeed
        Public Property SourceFace As Inventor.FaceProxy
        Public Property SourceOccurrence As Inventor.ComponentOccurrence
        Public Property CapturedCylinder As RoboJoinCapturedCylinder
        Public Property Axis As RoboJoinAxisLine
        Public Property InsertRefEdge As Inventor.EdgeProxy
        Public Property SeatFace As Inventor.FaceProxy
        Public Property EntryCenter As Inventor.Point
        Public Property SourceDiameterMm As Double = 0.0
        Public Property SlotHeadProfile As String = ""
        Public Property SlotCounterboreDepthMm As Double = 0.0
        Public Property SourceCarrierThicknessMm As Double = 0.0
        Public Property TargetCarrierThicknessMm As Double = 0.0
        Public Property EffectiveCarrierThicknessMm As Double = 0.0
        Public Property SuggestedAdditionalInsertDistanceMm As Double = 0.0
        Public Property DebugName As String = ""

        ''' <summary>
        ''' EntryCenter, head profile, counterbore depth, effective thickness, suggested distance
        ''' and DebugName are optional here; the diameter and both carrier thicknesses must be
        ''' strictly positive.
        ''' </summary>
        Public Function IsValid() As Boolean
            If Me.SourceFace Is Nothing Then Return False
            If Me.SourceOccurrence Is Nothing Then Return False
            If Me.CapturedCylinder Is Nothing OrElse Not Me.CapturedCylinder.IsValid() Then Return False
            If Me.Axis Is Nothing OrElse Not Me.Axis.IsValid() Then Return False
            If Me.InsertRefEdge Is Nothing Then Return False
            If Me.SeatFace Is Nothing Then Return False
            If Me.SourceDiameterMm <= 0.0 Then Return False
            If Me.SourceCarrierThicknessMm <= 0.0 Then Return False
            If Me.TargetCarrierThicknessMm <= 0.0 Then Return False
            Return True
        End Function
    End Class

    ''' <summary>
    ''' VisibilityCaptured tells whether OriginalVisible holds a value that was read or only its
    ''' default True.
    ''' </summary>
    Private Class RoboJoinHiddenOccurrenceSnapshot
        Public Property Occurrence As Inventor.ComponentOccurrence
        Public Property OriginalVisible As Boolean = True
        Public Property VisibilityCaptured As Boolean = False
        Public Property Reason As String = ""
    End Class

    Private Class RoboJoinSeatInfo
        Public Property SeatFace As Inventor.FaceProxy
        Public Property HeadSide As RoboJoinHeadSide = RoboJoinHeadSide.StartSide
        Public Property HasCounterbore As Boolean = False
        Public Property CounterboreDiameterMm As Double = 0.0
        Public Property CounterboreDepthMm As Double = 0.0
        Public Property HasCountersink As Boolean = False
        Public Property CountersinkDiameterMm As Double = 0.0
        Public Property CountersinkAngleDeg As Double = 0.0

        ''' <summary>
        ''' Only the seat face is required; the counterbore and countersink values may stay at their
        ''' zero defaults.
        ''' </summary>
        Public Function IsValid() As Boolean
            Return Me.SeatFace IsNot Nothing
        End Function
    End Class

    Private Class RoboJoinAnchorInfo
        Public Property EntryFace As Inventor.FaceProxy
        Public Property EntryPoint As Inventor.Point
        Public Property ExitFace As Inventor.FaceProxy
        Public Property ExitPoint As Inventor.Point

        ''' <summary>
        ''' Either an entry face or an entry point is enough, and the exit side is not considered.
        ''' </summary>
        Public Function HasEntry() As Boolean
            Return Me.EntryFace IsNot Nothing OrElse Me.EntryPoint IsNot Nothing
        End Function
    End Class

    Private Class RoboJoinGapInfo
        Public Property SeatPoint As Inventor.Point
        Public Property AnchorPoint As Inventor.Point
        Public Property GapMm As Double = 0.0

        ''' <summary>
        ''' A gap of exactly zero is valid and only a negative gap fails, so touching seat and
        ''' anchor points pass.
        ''' </summary>
        Public Function IsValid() As Boolean
            Return Me.SeatPoint IsNot Nothing AndAlso Me.AnchorPoint IsNot Nothing AndAlso Me.GapMm >= 0.0
        End Function
    End Class

End Class
