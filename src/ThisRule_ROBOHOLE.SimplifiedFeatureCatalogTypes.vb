' Declares the data types that the ROBOHOLE rule uses while it classifies hole geometry and
' matches fasteners to catalog rows, all nested in the rule's partial class. The only logic is in
' two places. A simplified source feature collects Inventor face proxies and files each one by
' surface type as it is added. A catalog window resolution reports whether a match with a real
' length falls inside the window. The other classes only hold values: catalog row matches, the
' combined record of a resolved fastener, cache entries and the length window with its shorter and
' longer fallbacks.
Imports Inventor
Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    Partial Friend Class RoboSimplifiedSourceFeature
        ''' <summary>
        ''' Defaults mark a feature as unknown, unresolved and without a seed face, so a new
        ''' instance has no classification.
        ''' </summary>
        Public Property Kind As RoboSimplifiedSourceKind = RoboSimplifiedSourceKind.Unknown
        Public Property SeedFace As FaceProxy = Nothing
        Public Property Faces As New List(Of FaceProxy)
        Public Property CylindricalFaces As New List(Of FaceProxy)
        Public Property PlanarFaces As New List(Of FaceProxy)
        Public Property IsFullCylinder As Boolean = False
        Public Property IsResolved As Boolean = False
        Public Property DebugLabel As String = ""

        ''' <summary>
        ''' A face reaches the typed lists only through AddFace, so setting Faces directly leaves
        ''' CylindricalFaces and PlanarFaces unsynchronised. A Nothing face is ignored. Faces skips
        ''' duplicates by List.Contains, which uses the proxy's Equals.
        ''' </summary>
        Public Sub AddFace(face As FaceProxy)
            If face Is Nothing Then Exit Sub

            ' The list properties are settable and may have been set to Nothing, so each list is
            ' rebuilt before use rather than throwing.
            If Faces Is Nothing Then Faces = New List(Of FaceProxy)
            If Not Faces.Contains(face) Then
                Faces.Add(face)
            End If

            ' A cylinder or plane face also goes into exactly one typed list. Faces of any other
            ' surface type stay only in Faces.
            Select Case face.SurfaceType
                Case SurfaceTypeEnum.kCylinderSurface
                    If CylindricalFaces Is Nothing Then CylindricalFaces = New List(Of FaceProxy)
                    If Not CylindricalFaces.Contains(face) Then
                        CylindricalFaces.Add(face)
                    End If
                Case SurfaceTypeEnum.kPlaneSurface
                    If PlanarFaces Is Nothing Then PlanarFaces = New List(Of FaceProxy)
                    If Not PlanarFaces.Contains(face) Then
                        PlanarFaces.Add(face)
                    End If
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Links one cylinder face to a second one and the side planes the two share, with a score for
    ''' comparing candidates.
    ''' </summary>
    Private Class RoboOpenCylinderPairCandidate
        Public Property OtherCylinder As FaceProxy
        Public Property SharedSidePlanes As List(Of FaceProxy)
        Public Property Score As Double
    End Class

    Private Class RoboJoinCatalogMatch
        ''' <summary>
        ''' Records one catalog row: the raw primary and length cells, the normalised primary value
        ''' and the parsed length, with separate flags for the primary match and the length match.
        ''' </summary>
        Public Property RowIndex As Integer = 0
        Public Property PrimaryRaw As String = ""
        Public Property LengthRaw As String = ""
        Public Property PrimaryNormalized As String = ""
        ''' <summary>
        ''' Zero is the default and also means no usable length, as HasInsideMatch shows.
        ''' </summary>
        Public Property LengthMm As Double = 0.0#
        Public Property IsPrimaryMatch As Boolean = False
        Public Property IsLengthMatch As Boolean = False
    End Class

    ''' <summary>
    ''' Gathers everything resolved for one fastener request in one object: the binding, family
    ''' identity, the catalog match, the purchased file and iMate names, and the axial stack length.
    ''' </summary>
    Private Class RoboJoinResolvedFastener
        Public Property SourceFastenerRequest As RoboJoinFastenerRequest
        Public Property Binding As FastenerBindingRow
        Public Property ConnectionType As RoboJoinInsertConnectionType = RoboJoinInsertConnectionType.Unknown
        Public Property GeometryFlavor As RoboJoinHoleGeometryFlavor = RoboJoinHoleGeometryFlavor.DefaultGeometry

        Public Property BindingDisplayName As String = ""
        Public Property BindingKind As String = ""

        Public Property FamilyDisplayName As String = ""
        Public Property FamilyFullPath As String = ""
        Public Property FamilyInternalName As String = ""
        Public Property FamilyContentIdentifier As String = ""

        Public Property PrimaryColumnName As String = ""
        Public Property LengthColumnName As String = ""

        Public Property CatalogMatch As RoboJoinCatalogMatch
        Public Property PrimaryNormalized As String = ""
        Public Property CatalogLengthMm As Double = 0.0#

        Public Property MemberFileName As String = ""
        Public Property PurchasedFilePath As String = ""
        Public Property PrimaryIMateName As String = ""
        Public Property SecondaryIMateName As String = ""
        Public Property AxialStackMm As Double = 0.0#
        Public Property DebugName As String = ""

        Public Property HasResolvedFamily As Boolean = False
        Public Property ResolvedFamilyDisplayName As String = ""
        Public Property ResolvedFamilyInternalName As String = ""

        Public Property ResolvedFamily As ContentFamily
        Public Property WindowResolution As RoboJoinCatalogWindowResolution
    End Class

    ''' <summary>
    ''' The cache entry types wrap the results of catalog probes, family lookups and purchased file
    ''' lookups so they can be stored and reused.
    ''' </summary>
    Private Class RoboJoinCatalogProbeCacheEntry
        Public Property Items As List(Of RoboJoinCatalogMatch)
    End Class

    Private Class RoboJoinResolvedFamilyCacheEntry
        Public Property Family As ContentFamily
        Public Property ResolvedFamilyDisplayName As String = ""
        Public Property ResolvedFamilyInternalName As String = ""
    End Class

    Private Class RoboJoinPurchasedFileCacheEntry
        Public Property MemberFileName As String = ""
        Public Property PurchasedFilePath As String = ""
    End Class

    ''' <summary>
    ''' Holds the min, preferred and max lengths of the window, the decision made, and the best
    ''' match inside it plus the nearest shorter and longer matches.
    ''' </summary>
    Private Class RoboJoinCatalogWindowResolution
        Public Property Decision As RoboJoinCatalogWindowDecision = RoboJoinCatalogWindowDecision.None

        Public Property MinLengthMm As Double = 0.0#
        Public Property PreferredLengthMm As Double = 0.0#
        Public Property MaxLengthMm As Double = 0.0#

        Public Property InsideMatch As RoboJoinCatalogMatch = Nothing
        Public Property BestShorterMatch As RoboJoinCatalogMatch = Nothing
        Public Property BestLongerMatch As RoboJoinCatalogMatch = Nothing

        Public Property DebugMessage As String = ""

        ''' <summary>
        ''' A match with a non-positive length counts as no match. For example, InsideMatch with
        ''' LengthMm 0.0 gives False, and with 12.0 gives True.
        ''' </summary>
        Public Function HasInsideMatch() As Boolean
            Return (InsideMatch IsNot Nothing AndAlso InsideMatch.LengthMm > 0.0#)
        End Function
    End Class

End Class
