' Holds one hole or thread taken from an Inventor model: occurrence identity, faces, axis line,
' diameter and thread data. The axis is a point plus a direction, with a parameter range from
' AxisMinMm to AxisMaxMm. StartPoint, EndPoint and MidPoint all go through PointAt, so they are
' millimetre positions only when AxisDir has unit length. DescribeShort combines the tapped flag,
' head-recess classification, feature name and diameter into a one-line label.
Imports Inventor

''' <summary>
''' Model otworu/gwintu wyodrębnionego z modelu.
''' </summary>
Public NotInheritable Class HoleInfo

    Public Property Occurrence As ComponentOccurrence
    Public Property OccurrenceKey As String
    Public Property OccurrencePath As String
    Public Property TopLevelKey As String        ' klucz komponentu najwyższego poziomu
    Public Property FeatureName As String
    Public ReadOnly Property Faces As New List(Of Face)

    Public Property AxisPoint As Vector3
    Public Property AxisDir As Vector3
    Public Property AxisMinMm As Double
    Public Property AxisMaxMm As Double
    Public Property DiameterMm As Double

    Public Property IsTapped As Boolean
    Public Property ThreadDesignation As String
    Public Property ThreadSource As String = String.Empty

    Public Property IsLibraryPart As Boolean

    ''' <summary>
    ''' Klasyfikacja geometryczna otworu.
    ''' </summary>
    Public Property GeometryType As HoleGeometryType

    Public ReadOnly Property HasHeadRecess() As Boolean
        Get
            Return GeometryType = HoleGeometryType.Counterbore OrElse GeometryType = HoleGeometryType.Countersink
        End Get
    End Property

    Public Function PointAt(t As Double) As Vector3
        Return AxisPoint + (AxisDir * t)
    End Function

    Public ReadOnly Property StartPoint As Vector3
        Get
            Return PointAt(AxisMinMm)
        End Get
    End Property

    Public ReadOnly Property EndPoint As Vector3
        Get
            Return PointAt(AxisMaxMm)
        End Get
    End Property

    Public ReadOnly Property MidPoint As Vector3
        Get
            ' With AxisMinMm = -2 and AxisMaxMm = 8, the midpoint is at t = 3.
            Return PointAt(0.5 * (AxisMinMm + AxisMaxMm))
        End Get
    End Property

    Public ReadOnly Property LengthMm As Double
        Get
            Return AxisMaxMm - AxisMinMm
        End Get
    End Property

    Public Function DescribeShort() As String
        Dim how As String
        If IsTapped Then
            ' An empty designation prints as "?"; the suffix is added only when ThreadSource is
            ' exactly "wg średnicy".
            how = "gwint " & If(String.IsNullOrEmpty(ThreadDesignation), "?", ThreadDesignation) & If(ThreadSource = "wg średnicy", " wg średnicy", String.Empty)
        ElseIf HasHeadRecess Then
            how = "clearance/" & GeometryType.ToString()
        Else
            how = "otwór"
        End If
        ' Diameter keeps up to three decimals, so 6.6 prints as Ø6.6mm.
        Return String.Format("{0}  Ø{1:0.###}mm  [{2}]", FeatureName, DiameterMm, how)
    End Function

End Class
