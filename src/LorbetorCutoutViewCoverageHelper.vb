Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Linq

Imports Inventor

''' <summary>
''' Maps detected cutouts to a drawing view or model face. Null input gives an empty set, never an
''' exception.
''' </summary>
Public Module LorbetorCutoutViewCoverageHelper

    ''' <summary>
    ''' Zwraca klucze cutoutow, ktore maja jakakolwiek reprezentacje 3D i jednoczesnie
    ''' mają jakakolwiek wizualizacje w konkretnym widoku.
    '''
    ''' To nie jest filtr "tylko cover" i nie jest filtr "tylko true shape".
    ''' Wazne, zeby dalej rozpoznac wszystkie cutouty, w tym takie, ktorych
    ''' reprezentacja jest rzutem normalnym.
    ''' </summary>
    Public Function PobierzKluczeCutoutowWidoczneWWidoku(
    ByVal view As DrawingView,
    ByVal cutouts As IEnumerable(Of RoboCutoutDetector.RoboCutoutFeature3D),
    Optional ByVal trueShapeToleranceDeg As Double = 7.0,
    Optional ByVal includeOpenEdgeCutouts As Boolean = True
) As HashSet(Of String)

        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If view Is Nothing OrElse cutouts Is Nothing Then
            Return result
        End If

        Dim viewDirection As UnitVector = PobierzKierunekWidoku(view)
        If viewDirection Is Nothing Then
            Return result
        End If

        ' Example: 7° gives cos(0.1222 rad), which is about 0.9925.
        Dim cosTolerance As Double =
        Math.Cos(trueShapeToleranceDeg * Math.PI / 180.0)

        Dim index As Integer = 0

        For Each cut In cutouts
            ' The index is counted before filtering, so fallback keys follow the position in the
            ' full input, starting at 1. They stay stable only if callers pass cutouts in the same
            ' order.
            index += 1

            If Not CzyObslugiwanyCutout(cut, includeOpenEdgeCutouts) Then
                Continue For
            End If

            Dim key As String = PobierzKluczCechy(cut, index)

            For Each rep In PobierzReprezentacje(cut)

                If CzyReprezentacjaWidocznaWWidoku(
                    view,
                    viewDirection,
                    rep,
                    cosTolerance
                ) Then

                    result.Add(key)
                    ' One visible representation is enough, and each key is added only once.
                    Exit For

                End If

            Next
        Next

        Return result

    End Function

    ''' <summary>
    ''' Co prawda logika oparta jest o "CutoutKind",
    ''' ale logika bazuje na dokumencie PDF
    ''' 
    ''' OPEN EDGE CUTOUT - musi być oznaczony w każdym rzucie
    ''' BLIND CUTOUT - przetnie się jedną linią powstałą z przedzłużenia ścian powstałych z tego cutouta
    ''' TRUE SHAPE CUTOUT - jeżeli poszedł po normalnej na rzutce, to nie będzie widoczny, albo będzie widoczny, ale nie zostanie uchwycony przez DLL'a bo patrzeć będzie po zakrywanej ścianie)
    ''' ENCAPSULATED CUTOUT - potracona powstała z przedłużenia
    ''' COUNTERBROCE CUTOUT - wszytko co nie jest coverem
    ''' COVER CUTOUT - wszystko widoczne
    ''' </summary>
    Private Function CzyObslugiwanyCutout(ByVal feature As RoboCutoutDetector.RoboCutoutFeature3D, Optional ByVal includeOpenEdgeCutouts As Boolean = True) As Boolean
        If feature Is Nothing Then Return False
        Select Case feature.Kind
            Case RoboCutoutDetector.RoboCutoutKind.TrueShapeCutout,
        RoboCutoutDetector.RoboCutoutKind.EncapsulatedCutout,
        RoboCutoutDetector.RoboCutoutKind.BlindCutout,
        RoboCutoutDetector.RoboCutoutKind.CounterBoreCutout
                Return True
            Case RoboCutoutDetector.RoboCutoutKind.OpenEdgeCutout
                Return includeOpenEdgeCutouts
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Sprawdza, czy pojedyncza reprezentacja Cutoutu nadaje się do istniejacego widoku
    ''' </summary>
    Private Function CzyReprezentacjaWidocznaWWidoku(ByVal view As DrawingView, ByVal viewDirection As UnitVector, ByVal feature As RoboCutoutDetector.RoboCutoutFeature3D, ByVal cosTolerance As Double) As Boolean

        If feature Is Nothing Then Return False

        If feature.OpeningNormal IsNot Nothing Then
            Try
                Dim dot As Double =
                Math.Abs(feature.OpeningNormal.AsVector().DotProduct(viewDirection.AsVector()))

                ' Both vectors are unit length, so the dot product is the cosine of the angle
                ' between them. Abs makes an opening facing away from the eye count the same as
                ' one facing it. With the default 7°, cosTolerance is about 0.9925, so an opening
                ' tilted more than 7° from the view axis is rejected. A representation with no
                ' OpeningNormal skips this test.
                If dot < cosTolerance Then Return False
            Catch
                Return False
            End Try
        End If

        If feature.SourceEdges Is Nothing Then Return False

        ' Direction alone is not enough: at least one source edge must produce drawing curves in
        ' this view. A failing edge is skipped, not treated as fatal.
        For Each edge In feature.SourceEdges
            If edge Is Nothing Then Continue For

            Try
                Dim curves As DrawingCurvesEnumerator = view.DrawingCurves(edge)

                If curves IsNot Nothing AndAlso curves.Count > 0 Then
                    Return True
                End If
            Catch
            End Try
        Next

        Return False

    End Function

    ''' <summary>
    ''' Pobiera klucze cutoutow, ktore posiadają reprezentację sciany
    ''' </summary>
    Public Function PobierzKluczeCutoutowDlaSciany(ByVal face As Face, ByVal cutouts As IEnumerable(Of RoboCutoutDetector.RoboCutoutFeature3D)) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If face Is Nothing OrElse cutouts Is Nothing Then
            Return result
        End If

        Dim index As Integer = 0

        For Each cut In cutouts
            index += 1
            ' Open edge cutouts are always included here, because the default argument is used.
            If Not CzyObslugiwanyCutout(cut) Then Continue For

            Dim key As String = PobierzKluczCechy(cut, index)

            For Each rep In PobierzReprezentacje(cut)
                If rep Is Nothing OrElse rep.OpeningFace Is Nothing Then Continue For

                If CzyTaSamaSciana(face, rep.OpeningFace) Then
                    result.Add(key)
                    Exit For
                End If
            Next
        Next

        Return result
    End Function

    Private Function CzyTaSamaSciana(ByVal firstFace As Face, ByVal secondFace As Face) As Boolean
        If firstFace Is Nothing OrElse secondFace Is Nothing Then Return False
        ' The same reference is the same face. Otherwise faces are compared by TransientKey, and a
        ' failing read counts as different.
        If firstFace Is secondFace Then Return True

        Try
            Return firstFace.TransientKey = secondFace.TransientKey
        Catch
            Return False
        End Try
    End Function

    Public Function PobierzReprezentacje(ByVal root As RoboCutoutDetector.RoboCutoutFeature3D) As List(Of RoboCutoutDetector.RoboCutoutFeature3D)
        Dim resultList As New List(Of RoboCutoutDetector.RoboCutoutFeature3D)()
        Dim visited As New HashSet(Of RoboCutoutDetector.RoboCutoutFeature3D)()
        Dim queue As New Queue(Of RoboCutoutDetector.RoboCutoutFeature3D)()

        If root IsNot Nothing Then queue.Enqueue(root)

        While queue.Count > 0
            Dim current = queue.Dequeue()
            If current Is Nothing Then Continue While
            ' Base, counterbore and alternative links can point back to each other, so the visited
            ' set stops endless loops. The root is always first in the result, and the rest follow
            ' in breadth-first order.
            If Not visited.Add(current) Then Continue While

            resultList.Add(current)

            If current.BaseFeature IsNot Nothing Then queue.Enqueue(current.BaseFeature)
            If current.CounterboreFeature IsNot Nothing Then queue.Enqueue(current.CounterboreFeature)

            If current.AlternativeFeatures IsNot Nothing Then
                For Each alt In current.AlternativeFeatures
                    If alt IsNot Nothing Then queue.Enqueue(alt)
                Next
            End If
        End While

        Return resultList
    End Function

    Private Function PobierzKierunekWidoku(ByVal view As DrawingView) As UnitVector
        Try
            Dim camera As Camera = view.Camera
            If camera Is Nothing OrElse camera.Eye Is Nothing OrElse camera.Target Is Nothing Then Return Nothing

            Dim v As Vector = camera.Eye.VectorTo(camera.Target)
            ' Coincident eye and target give no direction. The caller then returns an empty set.
            If v Is Nothing OrElse v.Length <= 0.000001 Then Return Nothing

            Return v.AsUnitVector()
        Catch
            Return Nothing
        End Try
    End Function

    Private Function PobierzKluczCechy(ByVal feature As RoboCutoutDetector.RoboCutoutFeature3D, ByVal index As Integer) As String
        If feature IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(feature.StableKey) Then
            Return feature.StableKey
        End If

        ' Example: the third cutout without a StableKey gets "CUTOUT_3". The result set ignores
        ' case, so keys differing only in case merge.
        Return "CUTOUT_" & index.ToString()
    End Function

End Module
