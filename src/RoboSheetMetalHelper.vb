' Inspects Inventor documents for sheet metal. It checks whether a sheet-metal part has bends,
' creates and orients a flat pattern when none exists, and checks whether every model view of a
' drawing shows a sheet-metal part. The subtype test and the component-definition cast together
' guard each part check.
Imports Inventor

Module RoboSheetMetalHelper

    Private Const SHEET_METAL_SUBTYPE As String = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}"

    ''' <summary>
    ''' Sprawdza czy dokument blachy zawiera faktyczne gięcia.
    ''' </summary>
    Public Function CzySheetMetalMaFaktyczneGiecia(oPartDoc As PartDocument) As Boolean
        If oPartDoc Is Nothing Then Return False
        ' The subtype string is compared ignoring case, so any part with another subtype is
        ' rejected before the cast.
        If Not String.Equals(oPartDoc.SubType, SHEET_METAL_SUBTYPE, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim smCompDef As SheetMetalComponentDefinition = TryCast(oPartDoc.ComponentDefinition, SheetMetalComponentDefinition)
        If smCompDef Is Nothing Then Return False

        Try
            Dim bendsEnum = smCompDef.Bends
            ' True only when the Bends collection can be read and holds at least one bend; a read
            ' failure counts as no bends.
            Return bendsEnum IsNot Nothing AndAlso bendsEnum.Count > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tworzy pełne rozwinięcie blachy jeśli jeszcze nie istnieje.
    ''' </summary>
    Public Sub SprawdzLubUtworzRozwiniecie(oPartDoc As PartDocument, tg As TransientGeometry)
        If oPartDoc Is Nothing OrElse tg Is Nothing Then Exit Sub

        Dim oSheetCompDef As SheetMetalComponentDefinition = TryCast(oPartDoc.ComponentDefinition, SheetMetalComponentDefinition)
        If oSheetCompDef Is Nothing Then Exit Sub

        ' An existing flat pattern is left untouched and the document is not saved.
        If oSheetCompDef.FlatPattern Is Nothing Then
            oSheetCompDef.Unfold()
            Dim bazowaFace As Face = oSheetCompDef.FlatPattern.TopFace
            If bazowaFace IsNot Nothing Then
                Dim bazowaPowierzchniaNormalna As Vector = GeometriaHelper.GetNormalVectorAtPoint(bazowaFace, tg)
                ' When the normal from GeometriaHelper.GetNormalVectorAtPoint at the top face
                ' points toward negative Z, the base face is flipped; a Nothing normal leaves it
                ' as unfolded.
                If bazowaPowierzchniaNormalna IsNot Nothing AndAlso bazowaPowierzchniaNormalna.Z < 0 Then
                    oSheetCompDef.FlatPattern.FlipBaseFace()
                End If
            End If
            ' Leaves flat-pattern editing before saving, so the save runs after the unfold and any
            ' flip.
            oSheetCompDef.FlatPattern.ExitEdit()
            oPartDoc.Save2(True)
        End If
    End Sub

    ''' <summary>
    ''' Sprawdza czy wszystkie widoki rysunku pokazują modele Sheet Metal.
    ''' Zwraca False, jeśli rysunek nie ma widoków z modelem.
    ''' </summary>
    Public Function IsSheetMetalDrawing(drawing As DrawingDocument) As Boolean
        If drawing Is Nothing Then Return False

        Dim maWidokModelu As Boolean = False

        For Each oSheet As Sheet In drawing.Sheets
            For Each oView As DrawingView In oSheet.DrawingViews
                Dim viewDescriptor As DocumentDescriptor = oView.ReferencedDocumentDescriptor
                ' Views without a referenced descriptor are skipped and do not count as model
                ' views.
                If viewDescriptor Is Nothing Then Continue For
                Dim viewDoc As Document = viewDescriptor.ReferencedDocument
                ' An unreadable model throws instead of returning False, so callers must handle
                ' the exception.
                If viewDoc Is Nothing Then Throw New InvalidOperationException("Nie można odczytać modelu widoku: " & oView.Name)

                maWidokModelu = True
                Dim viewPartDoc As PartDocument = TryCast(viewDoc, PartDocument)
                ' Any view showing an assembly or another non-part document makes the whole
                ' drawing count as not sheet metal.
                If viewPartDoc Is Nothing Then Return False
                If Not TypeOf viewPartDoc.ComponentDefinition Is SheetMetalComponentDefinition Then Return False
            Next
        Next

        ' Stays False when no view referenced a model, so an empty drawing is not treated as sheet
        ' metal.
        Return maWidokModelu
    End Function

End Module
