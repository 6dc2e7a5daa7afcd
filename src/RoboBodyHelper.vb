' Picks the solid body with the greatest volume from a component definition. Volume is measured
' with an accuracy argument of 0.01, and when that call throws, the product of the axis-aligned
' range box extents is used instead. Both measures feed the same running maximum, so a box
' estimate can outrank an exact volume. If no solid could be measured either way, the first
' non-null solid is returned, and Nothing is returned when there are no solids.
Imports Inventor

Module RoboBodyHelper

    ''' <summary>
    ''' Zwraca największy solid (po objętości) z ComponentDefinition.
    ''' Jeśli objętość jest niedostępna dla danego body, szacuje ją z RangeBox.
    ''' </summary>
    Public Function GetLargestSolidBody(compDef As ComponentDefinition) As SurfaceBody
        If compDef Is Nothing Then Return Nothing
        If compDef.SurfaceBodies Is Nothing OrElse compDef.SurfaceBodies.Count = 0 Then Return Nothing

        Dim largestBody As SurfaceBody = Nothing
        ' Starting at -1 lets a solid whose measured volume is 0 still be chosen.
        Dim largestValue As Double = -1

        For Each oSurfaceBody As SurfaceBody In compDef.SurfaceBodies
            If oSurfaceBody Is Nothing Then Continue For
            If Not oSurfaceBody.IsSolid Then Continue For

            Try
                ' Metoda 1: standardowy pomiar objętości
                Dim volume As Double = oSurfaceBody.Volume(0.01)
                If volume > largestValue Then
                    largestValue = volume
                    largestBody = oSurfaceBody
                End If
            Catch
                ' Fallback: objętość obszaru zajmowanego
                Try
                    Dim cbox As Box = oSurfaceBody.RangeBox
                    Dim w As Double = cbox.MaxPoint.X - cbox.MinPoint.X
                    Dim h As Double = cbox.MaxPoint.Y - cbox.MinPoint.Y
                    Dim d As Double = cbox.MaxPoint.Z - cbox.MinPoint.Z
                    Dim vol As Double = w * h * d
                    If vol > largestValue Then
                        largestValue = vol
                        largestBody = oSurfaceBody
                    End If
                Catch
                End Try
            End Try
        Next

        ' Reached only when every solid threw in both measurements, or when no solid exists, which
        ' then still returns Nothing.
        If largestBody Is Nothing Then
            For Each oSurfaceBody As SurfaceBody In compDef.SurfaceBodies
                If oSurfaceBody IsNot Nothing AndAlso oSurfaceBody.IsSolid Then
                    Return oSurfaceBody
                End If
            Next
        End If

        Return largestBody
    End Function

End Module
