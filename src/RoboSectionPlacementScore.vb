''' <summary>
''' Holds a placement score as plain settable integers: a total, hit counts against model segments,
''' annotation text and lines, and placed text and lines, plus a detail count. Nothing here sums the
''' counters into the total, so the code filling it must set TotalScore itself, and IsClean looks
''' only at that total.
''' </summary>
Public Class RoboSectionPlacementScore

    ''' <summary>
    ''' Kept separate from the hit counters; setting those leaves this value unchanged.
    ''' </summary>
    Public Property TotalScore As Integer
        Get
            Return Me._TotalScore
        End Get
        Set(value As Integer)
            Me._TotalScore = value
        End Set
    End Property

    Private _TotalScore As Integer

    Public Property ModelSegmentHits As Integer
        Get
            Return Me._ModelSegmentHits
        End Get
        Set(value As Integer)
            Me._ModelSegmentHits = value
        End Set
    End Property

    Private _ModelSegmentHits As Integer

    Public Property AnnotationTextHits As Integer
        Get
            Return Me._AnnotationTextHits
        End Get
        Set(value As Integer)
            Me._AnnotationTextHits = value
        End Set
    End Property

    Private _AnnotationTextHits As Integer

    Public Property AnnotationLineHits As Integer
        Get
            Return Me._AnnotationLineHits
        End Get
        Set(value As Integer)
            Me._AnnotationLineHits = value
        End Set
    End Property

    Private _AnnotationLineHits As Integer

    Public Property PlacedTextHits As Integer
        Get
            Return Me._PlacedTextHits
        End Get
        Set(value As Integer)
            Me._PlacedTextHits = value
        End Set
    End Property

    Private _PlacedTextHits As Integer

    Public Property PlacedLineHits As Integer
        Get
            Return Me._PlacedLineHits
        End Get
        Set(value As Integer)
            Me._PlacedLineHits = value
        End Set
    End Property

    Private _PlacedLineHits As Integer

    Public Property DetailCount As Integer
        Get
            Return Me._DetailCount
        End Get
        Set(value As Integer)
            Me._DetailCount = value
        End Set
    End Property

    Private _DetailCount As Integer

    ''' <summary>
    ''' True only for an exact zero total, so a negative total reads as not clean even when every
    ''' counter is zero.
    ''' </summary>
    Public ReadOnly Property IsClean As Boolean
        Get
            Return Me.TotalScore = 0
        End Get
    End Property

End Class
