''' <summary>
''' Finds the outer contour of an Inventor part as seen from the current camera and stores its
''' points as hidden fixed WorkPoints tagged with a ROBO_KONTUR attribute. PrzetworzKontury drives
''' each run. It picks source faces: the flat pattern top face for bent sheet metal, a camera-based
''' face scan for other parts in auto mode, or interactive picking in manual mode. It passes them to
''' ProjectedOuterContourFromFaces, deletes earlier tagged WorkPoints and creates new ones from the
''' outer loop, and in auto mode a point-count rule can remove the new points again. The attribute
''' constants link point creation to later deletion, and the blocking-pick fields pair
''' BeginBlockingPick with EndBlockingPick.
''' </summary>
Public Class KonturProcessor
    ' dla dokumentu z podstawy (PartDocument)
    Private ReadOnly oDoc As Inventor.PartDocument
    ''' <summary>
    ''' Stored with the general ComponentDefinition type. UsunWorkPoints reads WorkPoints from it
    ''' directly, or casts it to sheet metal to reach the flat pattern. PrzetworzKontury declares a
    ''' local with the same name, so inside that method the local, typed definition is used instead.
    ''' </summary>
    Private ReadOnly oCompDef As Inventor.ComponentDefinition

    ' === ROBO_KONTUR – oznaczenia WorkPointów w modelu Part ===
    Private Const ATTR_SET As String = "ROBO_KONTUR"
    Private Const ATTR_KEY_OWNER As String = "Owner"
    Private Const ATTR_VAL_OWNER As String = "EVTAVO"

    ' pomocnicze: application oraz status “auto” vs “manual”
    Private ReadOnly ThisApplication As Inventor.Application
    ''' <summary>
    ''' Decides two things in PrzetworzKontury: whether faces come from the automatic scan or from
    ''' interactive picking, and whether the point-count validation runs after the points are
    ''' created.
    ''' </summary>
    Private ReadOnly IsAutoStart As Boolean

    ''' <summary>
    ''' Re-entry guard. While it is True, a second BeginBlockingPick does nothing, so the saved
    ''' SilentOperation value is not overwritten by the already-changed one. EndBlockingPick clears
    ''' it.
    ''' </summary>
    Private _inBlockingPick As Boolean = False
    ''' <summary>
    ''' SilentOperation value from before picking started. EndBlockingPick writes it back.
    ''' </summary>
    Private _prevSilentOperation As Boolean = False

    ' === Kontur Processor log control ===
    Private Const KONTUR_LOG_FILE As String = "KONTUR_PROCESSOR_log.txt"
    Private Const KONTUR_LOG_FOLDER As String = "ROBODRAW"

    ' === BEGIN PATCH KONTUR_SOURCE_SELECTION_v2 FLAGS ===
    ''' <summary>
    ''' True = nowa selekcja źródłowa ścian konturu względem kamery.
    ''' </summary>
    Private Const USE_NEW_CONTOUR_SOURCE_SELECTION As Boolean = True
    Private Const CONTOUR_FRONT_DOT_TOL As Double = 0.001
    Private Const CONTOUR_TANGENT_DOT_TOL As Double = 0.001

    ''' <summary>
    ''' True = nowa selekcja dodatkowo łapie płaszczyzny równoległe do ekranu.
    ''' </summary>
    Private Const USE_SCREEN_PARALLEL_FACE_SOURCE_FIRST As Boolean = True
    Private Const CONTOUR_SCREEN_PARALLEL_DOT_TOL As Double = 0.001

    ''' <summary>
    ''' Tolerancja głębokości warstwy ekranowej: 0.0005 cm = 0.005 mm.
    ''' </summary>
    Private Const CONTOUR_SCREEN_LAYER_DEPTH_TOL As Double = 0.0005

    ''' <summary>
    ''' True = do warstwy równoległej do ekranu dochodzą także boki zakrzywione.
    ''' </summary>
    Private Const CONTOUR_HYBRID_ADD_SIDE_CANDIDATES_TO_SCREEN_LAYER As Boolean = True

    ''' <summary>
    ''' True = pobiera wszystkie płaszczyzny równoległe do ekranu, bez limitu warstw.
    ''' </summary>
    Private Const CONTOUR_UNION_ALL_SCREEN_PARALLEL_LAYERS As Boolean = True
    ' === END PATCH KONTUR_SOURCE_SELECTION_v2 FLAGS ===

    Private Function KonturLogEnabled() As Boolean
        ' The flag is read inside Try, so a failure while reading it switches logging off instead
        ' of throwing into the caller.
        Try
            Return RoboLog.ENABLE_KONTUR_PROCESSOR_LOG
        Catch
            Return False
        End Try
    End Function

    Private Sub LogKontur(ByVal text As String)
        If Not KonturLogEnabled() Then Return
        ' Every entry gets the "[KONTUR_PROCESSOR] " prefix and goes to the file and folder named
        ' by the log constants.
        RoboLog.LogLineToFileIf(RoboLog.ENABLE_KONTUR_PROCESSOR_LOG, KONTUR_LOG_FILE, "[KONTUR_PROCESSOR] " & text, KONTUR_LOG_FOLDER)
    End Sub

    Private Sub LogKonturSep(Optional ByVal title As String = Nothing)
        ' Writes a dashed divider, with the title appended when it is not blank, so that separate
        ' runs stand apart in the log file.
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("------------------------------------------------------------" & If(String.IsNullOrWhiteSpace(title), "", " " & title))
    End Sub

    Private Function Fmt(ByVal value As Double) As String
        ' The invariant culture keeps a dot as the decimal separator whatever the system locale.
        ' The pattern keeps at most six decimals and drops trailing zeros, so 1.23456789 becomes
        ' "1.234568" and 2.0 becomes "2".
        Return value.ToString("0.######", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function BoolText(ByVal value As Boolean) As String
        Return If(value, "True", "False")
    End Function

    Private Function OneLine(ByVal text As String) As String
        If text Is Nothing Then Return ""
        ' Replacing CR and LF with spaces keeps each log entry on a single line, even when names
        ' or exception messages contain line breaks.
        Return text.Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    Private Function ExText(ByVal ex As Exception) As String
        ' Produces "TypeName: message" on one line. A Nothing exception gets placeholder text
        ' instead of failing.
        If ex Is Nothing Then Return "<null exception>"
        Return ex.GetType().Name & ": " & OneLine(ex.Message)
    End Function

    Private Function ObjTypeText(ByVal o As Object) As String
        If o Is Nothing Then Return "<null>"
        Try
            Return o.GetType().Name
        Catch
            Return "<type-error>"
        End Try
    End Function

    Private Function DocText(ByVal doc As Inventor.Document) As String
        If doc Is Nothing Then Return "<null doc>"
        Dim fullName As String = ""
        Dim displayName As String = ""
        ' Each property is read in its own Try, so if one read fails, the other still appears in
        ' the log.
        Try
            fullName = doc.FullFileName
        Catch
            fullName = "<full-name-error>"
        End Try
        Try
            displayName = doc.DisplayName
        Catch
            displayName = "<display-name-error>"
        End Try
        Return "display='" & OneLine(displayName) & "' | full='" & OneLine(fullName) & "'"
    End Function

    Private Function Pt3Text(ByVal p As Inventor.Point) As String
        If p Is Nothing Then Return "(null)"
        Try
            Return "(" & Fmt(p.X) & ", " & Fmt(p.Y) & ", " & Fmt(p.Z) & ")"
        Catch ex As Exception
            Return "(point-read-error: " & ExText(ex) & ")"
        End Try
    End Function

    Private Function UnitVecText(ByVal v As Inventor.UnitVector) As String
        If v Is Nothing Then Return "(null)"
        Try
            Return "(" & Fmt(v.X) & ", " & Fmt(v.Y) & ", " & Fmt(v.Z) & ")"
        Catch ex As Exception
            Return "(unit-vector-read-error: " & ExText(ex) & ")"
        End Try
    End Function

    Private Function FaceText(ByVal f As Inventor.Face) As String
        If f Is Nothing Then Return "<null face>"
        Dim internalName As String = ""
        Dim surfaceText As String = ""
        Dim areaText As String = ""
        Dim pointText As String = ""
        ' Each of the four reads has its own fallback text. A face whose geometry cannot be
        ' evaluated therefore still yields a log line instead of an exception in the middle of
        ' selection.
        Try
            internalName = f.InternalName
        Catch
            internalName = "<internal-name-error>"
        End Try
        Try
            surfaceText = f.SurfaceType.ToString()
        Catch
            surfaceText = "<surface-type-error>"
        End Try
        Try
            areaText = Fmt(f.Evaluator.Area)
        Catch
            areaText = "<area-error>"
        End Try
        Try
            pointText = Pt3Text(f.PointOnFace)
        Catch
            pointText = "<point-on-face-error>"
        End Try
        Return "internal='" & OneLine(internalName) & "' | surface=" & surfaceText & " | area=" & areaText & " | point=" & pointText
    End Function

    Public Sub New(ByVal doc As Inventor.PartDocument, ByVal app As Inventor.Application, ByVal isAutoStart As Boolean)
        ' A null document is refused here, so the other methods use oDoc without checking it
        ' again. The application reference is stored as given.
        If doc Is Nothing Then
            Throw New ArgumentNullException("doc", "Aktywny dokument nie jest częścią (PartDocument).")
        End If

        oDoc = doc
        ThisApplication = app
        Me.IsAutoStart = isAutoStart

        ' Kept as the general definition type. Sheet-metal code casts it back to
        ' SheetMetalComponentDefinition where needed.
        oCompDef = CType(oDoc.ComponentDefinition, Inventor.ComponentDefinition)
    End Sub

    Public Function PrzetworzKontury() As KonturResult
        LogKonturSep("START PrzetworzKontury")
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CTX | doc=" & DocText(oDoc) & " | isAutoStart=" & BoolText(IsAutoStart))

        Dim oFaces As Inventor.ObjectCollection

        Dim oPartDoc As Inventor.PartDocument = oDoc
        If oPartDoc Is Nothing Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXIT | active document is not PartDocument")
            Return New KonturResult(Nothing, Nothing)
        End If

        ' Local typed definition that shadows the field of the same name. Every use of oCompDef
        ' below refers to this local.
        Dim oCompDef As Inventor.PartComponentDefinition = oPartDoc.ComponentDefinition
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DEF | type=" & ObjTypeText(oCompDef))

        ' Czy tryb lustrzany
        Dim isMirror As Boolean = IsMirrorPart(oCompDef)

        ' A sheet-metal definition counts as sheet only when the helper also reports real bends.
        ' Otherwise the part goes through the normal-part face scan and its own WorkPoints
        ' collection.
        Dim isSheet As Boolean =
            TypeOf oCompDef Is Inventor.SheetMetalComponentDefinition AndAlso
            RoboSheetMetalHelper.CzySheetMetalMaFaktyczneGiecia(oPartDoc)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MODEL_FLAGS | isSheet=" & BoolText(isSheet) & " | isMirror=" & BoolText(isMirror))

        If IsAutoStart Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_SELECTION | mode=auto")
            If isSheet Then
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_SELECTION | auto sheet metal | flatPatternNull=" & BoolText(TryCast(oCompDef, Inventor.SheetMetalComponentDefinition)?.FlatPattern Is Nothing))
                ' arkusz: wybierz górną ścianę blachy (prześwit)
                If TryCast(oCompDef, Inventor.SheetMetalComponentDefinition)?.FlatPattern Is Nothing OrElse
                   TryCast(oCompDef, Inventor.SheetMetalComponentDefinition)?.FlatPattern.TopFace Is Nothing Then
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXIT | flat pattern or top face is Nothing")
                    Return New KonturResult(Nothing, Nothing)
                End If
                oFaces = ThisApplication.TransientObjects.CreateObjectCollection()
                oFaces.Add(CType(oCompDef, Inventor.SheetMetalComponentDefinition).FlatPattern.TopFace)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_SELECTION | topFace=" & FaceText(CType(oCompDef, Inventor.SheetMetalComponentDefinition).FlatPattern.TopFace))
            Else
                ' zwykła część: wybierz kandydackie płaszczyzny do konturu
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_SELECTION | auto normal part | mode=NEW_CONTOUR_SOURCE_SELECTION")
                ' The camera-based scan may return an empty collection. That case is caught by the
                ' empty-selection check below.
                oFaces = WybierzScianyKandydujaceDoKonturu(ThisApplication, oPartDoc)
            End If
        Else
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_SELECTION | mode=manual")
            ' Manual picking ignores isSheet when choosing faces. isSheet still decides below
            ' which definition the extractor uses and which WorkPoints collection receives the
            ' points.
            oFaces = SelectSourceFaces()
        End If
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_SELECTION_RESULT | count=" & If(oFaces Is Nothing, 0, oFaces.Count))

        ' The per-face listing runs only when logging is on, so FaceText's property reads cost
        ' nothing otherwise.
        If KonturLogEnabled() AndAlso oFaces IsNot Nothing Then
            Dim i As Integer
            For i = 1 To oFaces.Count
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("SELECTED_FACE | index=" & i & " | " & FaceText(TryCast(oFaces(i), Inventor.Face)))
            Next
        End If

        ' An empty selection stops before extraction and before old WorkPoints are removed, so
        ' this kind of failed run leaves the previous contour points in place.
        If oFaces Is Nothing OrElse oFaces.Count = 0 Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXIT | selectedFaces is Nothing or empty")
            Return New KonturResult(Nothing, Nothing)
        End If

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXTRACT_START | tol2DofDiag=0.0001 | deleteSketch=True | defForExtract=" & If(isSheet, "FlatPattern", "PartComponentDefinition"))
        ' The 0.0001 tolerance and the True flag are passed straight to the extractor. The log
        ' line above records them as tol2DofDiag and deleteSketch.
        Dim Extractor As New ProjectedOuterContourFromFaces(ThisApplication, 0.0001, True)
        ' For bent sheet metal the flat pattern is passed as the definition, together with
        ' isSheet. Extraction then works in the same space as the flat pattern top face chosen
        ' above; other parts pass their part definition.
        Dim result As ProjectedOuterContourFromFaces.ContourLoopsResult = _
            Extractor.Extract(oFaces, CType(If(isSheet, CObj(CType(oCompDef, Inventor.SheetMetalComponentDefinition).FlatPattern), CObj(oCompDef)), Inventor.ComponentDefinition), isSheet)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXTRACT_DONE | resultNull=" & BoolText(result Is Nothing) & " | outerLoopNull=" & BoolText(result Is Nothing OrElse result.OuterLoop Is Nothing) & " | outerLoopCount=" & If(result IsNot Nothing AndAlso result.OuterLoop IsNot Nothing, result.OuterLoop.Count, 0) & " | allLoopsCount=" & If(result IsNot Nothing AndAlso result.AllLoops IsNot Nothing, result.AllLoops.Count, 0) & " | filteredCount=" & If(result IsNot Nothing AndAlso result.FilteredPoints IsNot Nothing, result.FilteredPoints.Count, 0))

        If result Is Nothing OrElse result.OuterLoop Is Nothing Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXIT | extract returned Nothing or OuterLoop Nothing")
            Return New KonturResult(Nothing, Nothing)
        End If

        ' Ordered outer-loop points from the extractor. These same objects are returned in the
        ' result and become the WorkPoint positions.
        Dim outerPoints3D As List(Of Inventor.Point) = result.OuterLoop

        If outerPoints3D Is Nothing OrElse outerPoints3D.Count = 0 Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXIT | outerPoints3D is Nothing or empty")
            Return New KonturResult(Nothing, Nothing)
        End If

        If KonturLogEnabled() Then
            Dim i As Integer
            For i = 0 To outerPoints3D.Count - 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("OUTER_POINT_3D | index=" & i & " | p=" & Pt3Text(outerPoints3D(i)))
            Next
        End If

        Dim workPointList As New List(Of Inventor.WorkPoint)()

        ' Same collection choice as in UsunWorkPoints: the flat pattern's WorkPoints for sheet,
        ' the part's otherwise. Deletion and creation therefore act on one collection.
        Dim workPointsColl As Inventor.WorkPoints
        If isSheet Then
            workPointsColl = (CType(oCompDef, Inventor.SheetMetalComponentDefinition).FlatPattern.WorkPoints)
        Else
            workPointsColl = oDoc.ComponentDefinition.WorkPoints
        End If
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("WORKPOINT_COLLECTION | type=" & ObjTypeText(workPointsColl) & " | beforeCount=" & If(workPointsColl Is Nothing, 0, workPointsColl.Count))

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_OLD_WORKPOINTS_START")
        ' Old tagged points are removed before new ones are added. The new points carry the same
        ' tag, so the reverse order would delete the contour just created.
        UsunWorkPoints(isSheet, isMirror)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_OLD_WORKPOINTS_DONE | collectionCount=" & If(workPointsColl Is Nothing, 0, workPointsColl.Count))

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WORKPOINTS_START | sourcePoints=" & outerPoints3D.Count)
        ' The callee appends each WorkPoint it creates to workPointList. Points that fail to be
        ' created are logged and left out, so the count can be lower than outerPoints3D.Count.
        DodajKonturWorkPoints(oDoc, workPointsColl, outerPoints3D, workPointList, ThisApplication, isMirror)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WORKPOINTS_DONE | createdCount=" & workPointList.Count & " | collectionCount=" & If(workPointsColl Is Nothing, 0, workPointsColl.Count))

        ' Walidacja dla auto: minimalna liczba WorkPointów zależy od heurystyki obrysu
        ' z ProjectedOuterContourFromFaces.
        If IsAutoStart Then
            Dim wpCount As Integer = workPointList.Count

            Dim minimumPoints As Integer
            Dim qualifies As Boolean
            Dim policyText As String

            If result.RectangleAnalysisValid Then
                If result.IsRectangleLikeOuterLoop Then
                    minimumPoints = 9
                    qualifies = wpCount >= minimumPoints
                    policyText = "rectangle-like"
                Else
                    minimumPoints = 3
                    qualifies = wpCount >= minimumPoints
                    policyText = "non-rectangle"
                End If
            Else
                ' Stara/bezpieczna ścieżka, gdy analiza prostokąta nie jest dostępna.
                minimumPoints = 5
                ' Here minimumPoints only feeds the log text. The decision itself is wpCount > 4,
                ' or a curved outer loop whatever the count.
                qualifies = wpCount > 4 OrElse result.HasCurvedOuterLoop
                policyText = "legacy-fallback"
            End If

            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("AUTO_VALIDATION | wpCount=" & wpCount & " | policy=" & policyText & " | minimumPoints=" & minimumPoints & " | rectangleAnalysisValid=" & BoolText(result.RectangleAnalysisValid) & " | rectangleLike=" & BoolText(result.IsRectangleLikeOuterLoop) & " | rectangleFillRatio=" & result.RectangleFillRatio.ToString("0.####", Globalization.CultureInfo.InvariantCulture) & " | rectangleSupports=" & result.RectangleSupportCount & " | hasCurvedOuterLoop=" & BoolText(result.HasCurvedOuterLoop) & " | keep=" & BoolText(qualifies))

            If Not qualifies Then
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("AUTO_VALIDATION_FAIL | deleting contour workpoints | policy=" & policyText & " | wpCount=" & wpCount & " | minimumPoints=" & minimumPoints)
                ' On failure, the points just created are removed by the same tag-based scan. The
                ' model ends with no contour points and the caller gets an empty result.
                UsunWorkPoints(isSheet, isMirror)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("EXIT | auto validation failed")
                Return New KonturResult(Nothing, Nothing)
            End If
        End If

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("END OK | points=" & outerPoints3D.Count & " | workPoints=" & workPointList.Count)
        ' Success returns the extractor's 3D outer points together with the created WorkPoints.
        ' Every earlier exit returns both as Nothing.
        Return New KonturResult(outerPoints3D, workPointList)
    End Function


    ''' <summary>
    ''' Faces are reset to the part appearance before the passed faces get one shared appearance, so
    ''' colour left by an earlier marking disappears. Only surface body 1 is reset.
    ''' </summary>
    Private Sub OznaczScianyNaCzerwono(ByVal selectedFaces As Inventor.ObjectCollection)
        ' 1) przywróć wygląd części na wszystkich ścianach bazowego korpusu
        For Each f As Inventor.Face In oDoc.ComponentDefinition.SurfaceBodies(1).Faces
            f.AppearanceSourceType = Inventor.AppearanceSourceTypeEnum.kPartAppearance
        Next

        ' 2) pobierz lub utwórz appearance 'MyShinyRed'
        Dim myAppearance As Inventor.Asset = Nothing
        Try
            ' Assets.Item throws when no asset has this name. The Catch then creates the asset
            ' through EnsureAppearanceSolidColor.
            myAppearance = oDoc.Assets.Item("MyShinyRed")
        Catch
            ' albo utworzyć nowy asset o nazwie 'MyShinyRed', albo skopiować z biblioteki:
            myAppearance = EnsureAppearanceSolidColor(ThisApplication, oDoc, "MyShinyRed", 255, 15, 15)
        End Try

        ' 3) przypisz appearance każdej ścianie z selectedFaces
        For Each f As Inventor.Face In selectedFaces
            f.Appearance = myAppearance
        Next

        ' 4) odśwież widok
        ThisApplication.ActiveView.Update()
    End Sub

    ''' <summary>
    ''' Zapewnia, że w dokumencie jest Appearance o zadanej nazwie z prostym, nieteksturowanym kolorem.
    ''' Ustawia kolor tylko we właściwościach bez podłączonej tekstury.
    ''' </summary>
    ''' <param name="app">Aktywna aplikacja Inventor.</param>
    ''' <param name="doc">Dokument, do którego dodajemy Appearance.</param>
    ''' <param name="displayName">Nazwa prezentowana / name docelowy (np. "MyShinyRed").</param>
    ''' <param name="r">R (0-255).</param>
    ''' <param name="g">G (0-255).</param>
    ''' <param name="b">B (0-255).</param>
    ''' <returns>Utworzony/istniejący Asset.</returns>
    Public Function EnsureAppearanceSolidColor(ByVal app As Inventor.Application,
                                               ByVal doc As Inventor.Document,
                                               ByVal displayName As String,
                                               ByVal r As Byte,
                                               ByVal g As Byte,
                                               ByVal b As Byte) As Inventor.Asset
        ' 1) Idempotencja: jeżeli asset o tej nazwie już istnieje w DOKUMENCIE — zwróć go.
        For Each assetInDoc As Inventor.Asset In doc.AppearanceAssets
            ' Both DisplayName and Name are compared without regard to case. A second call with
            ' the same name returns the existing asset instead of creating another.
            If assetInDoc.DisplayName.Equals(displayName, StringComparison.OrdinalIgnoreCase) OrElse
           assetInDoc.Name.Equals(displayName, StringComparison.OrdinalIgnoreCase) Then
                Return assetInDoc
            End If
        Next

        ' 2) Znajdź w bibliotekach asset 'Generic' i skopiuj do dokumentu
        Dim templateCopy As Inventor.Asset = Nothing

        For Each assetLib As Inventor.AssetLibrary In app.AssetLibraries
            For Each libAsset As Inventor.Asset In assetLib.AppearanceAssets
                ' SafeEquals compares through ToString, so LocalType is matched by its text. The
                ' first match in the first library that has one is copied into the document.
                If SafeEquals(libAsset.LocalType, "Generic") OrElse SafeEquals(libAsset.Name, "Generic") Then
                    templateCopy = libAsset.CopyTo(doc) ' kopia w dokumencie
                    Exit For
                End If
            Next
            ' Exit For above leaves only the inner loop. This check stops the loop over libraries
            ' as well once a copy exists.
            If templateCopy IsNot Nothing Then Exit For
        Next

        ' 3) Fallback, gdyby nie było 'Generic': weź pierwszy z pierwszej biblioteki
        If templateCopy Is Nothing Then
            ' Fallback: the first appearance asset of the first library that has any.
            For Each assetLib As Inventor.AssetLibrary In app.AssetLibraries
                If assetLib.AppearanceAssets.Count > 0 Then
                    templateCopy = assetLib.AppearanceAssets.Item(1).CopyTo(doc)
                    Exit For
                End If
            Next
        End If

        If templateCopy Is Nothing Then
            ' With no library appearance at all, the method throws instead of returning Nothing.
            ' The caller in OznaczScianyNaCzerwono calls this from a Catch block and does not
            ' catch again.
            Throw New Exception("Nie znaleziono szablonu Appearance do skopiowania.")
        End If

        ' 4) Zmień nazwę kopii na displayName — to stanie się Twoim assetem z dokumentu
        Dim newAsset As Inventor.Asset = templateCopy.Duplicate(displayName)

        ' 5) Ustaw kolor: tylko właściwości bez tekstury — używamy solid‐color
        Dim col As Inventor.Color = app.TransientObjects.CreateColor(r, g, b, 1.0)
        Dim setSomething As Boolean = False
        Dim candidateNames As String() = {
        "generic_diffuse", "generic_color", "unified_color", "base_color", "albedo",
        "pbr_base_color"
    }

        For Each pname As String In candidateNames
            ' TrySetColorByName sits on the left of OrElse, so it runs for every candidate name
            ' even after one has succeeded. With the operands swapped, evaluation would stop at
            ' the first success and the other color properties would keep the template's values.
            setSomething = TrySetColorByName(newAsset, pname, col) OrElse setSomething
        Next

        ' Only when no candidate name matched an untextured color does the method paint every
        ' untextured color property of the asset.
        If Not setSomething Then
            ' Awaryjnie: przeskanuj wszystkie właściwości typu Color i ustaw te bez tekstury
            For Each p As Inventor.AssetValue In newAsset
                If p.ValueType = Inventor.AssetValueTypeEnum.kAssetValueTypeColor Then
                    Dim cp As Inventor.ColorAssetValue = CType(p, Inventor.ColorAssetValue)
                    If Not cp.HasConnectedTexture Then
                        cp.Value = col
                    End If
                End If
            Next
        End If

        ' (1) odbicia / PBR — statycznie bez mapy
        TrySetFloatByName(newAsset, "generic_reflectivity_at_0deg", 0.5)
        TrySetFloatByName(newAsset, "generic_reflectivity_at_90deg", 0.5)

        Return newAsset
    End Function

    ''' <summary>
    ''' Próbuje ustawić (jeżeli nie ma mapy) ColorAssetValue o nazwie propName.
    ''' </summary>
    ''' <returns>True, jeżeli wartość kolor została ustawiona.</returns>
    Private Function TrySetColorByName(ByVal a As Inventor.Asset,
                                       ByVal propName As String,
                                       ByVal c As Inventor.Color) As Boolean
        ' Matches a color value by name, ignoring case. A match with a connected texture is left
        ' alone and the scan continues, so True means an untextured value with that name was
        ' written.
        For Each p As Inventor.AssetValue In a
            If p.ValueType = Inventor.AssetValueTypeEnum.kAssetValueTypeColor AndAlso
           p.Name.Equals(propName, StringComparison.OrdinalIgnoreCase) Then

                Dim cp As Inventor.ColorAssetValue = CType(p, Inventor.ColorAssetValue)
                If Not cp.HasConnectedTexture Then
                    cp.Value = c
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>Ustawia FloatAssetValue, jeżeli istnieje.</summary>
    Private Sub TrySetFloatByName(ByVal a As Inventor.Asset,
                                  ByVal propName As String,
                                  ByVal val As Double)
        ' Writes only the first float value whose name matches, then returns.
        For Each p As Inventor.AssetValue In a
            If p.ValueType = Inventor.AssetValueTypeEnum.kAssetValueTypeFloat AndAlso
           p.Name.Equals(propName, StringComparison.OrdinalIgnoreCase) Then

                CType(p, Inventor.FloatAssetValue).Value = val
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>Porównanie zawierające null.</summary>
    Private Function SafeEquals(ByVal a As Object, ByVal b As String) As Boolean
        ' Nothing gives False instead of an exception, so library assets with a missing LocalType
        ' or Name are simply skipped.
        If a Is Nothing Then Return False
        Return a.ToString().Equals(b, StringComparison.OrdinalIgnoreCase)
    End Function


    ''' <summary>
    ''' Zwraca kolekcję widocznych z kamery ścian korpusu solid o indeksie 1 (bez ścian tekstu),
    ''' nie przerywając na pierwszym trafieniu Ray-Casta.
    ''' </summary>
    Public Function WybierzWszystkieWidoczneSciany(ByVal app As Inventor.Application, ByVal doc As Inventor.PartDocument) As Inventor.ObjectCollection
        ' 1. Utwórz pustą kolekcję tymczasową
        Dim col As Inventor.ObjectCollection = app.TransientObjects.CreateObjectCollection()

        ' 2. Obecna kamera
        Dim cam As Inventor.Camera = app.ActiveView.Camera
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("VISIBLE_FACE_SCAN_START | doc=" & DocText(doc) & " | cameraEye=" & Pt3Text(cam.Eye) & " | cameraTarget=" & Pt3Text(cam.Target) & " | cameraUp=" & UnitVecText(cam.UpVector))

        ' 3. Tworzymy instancję FaceVisibilityChecker do testu bez zatrzymywania
        Dim checker As New FaceVisibilityChecker(app)
        ' When GrawerDetector.Current is Nothing, no face is treated as text and every face goes
        ' on to the visibility test.
        Dim textDetector As GrawerDetector = GrawerDetector.Current
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("VISIBLE_FACE_SCAN | detectorNull=" & BoolText(textDetector Is Nothing))

        Dim totalFaces As Integer = 0
        Dim textSkippedFaces As Integer = 0
        Dim invisibleFaces As Integer = 0
        Dim visibleFaces As Integer = 0

        ' 4. Iterujemy po WSZYSTKICH ścianach w korpusie solid indeks 1
        For Each oFace As Inventor.Face In doc.ComponentDefinition.SurfaceBodies(1).Faces
            totalFaces += 1
            Dim isTextFace As Boolean = False
            Try
                If textDetector IsNot Nothing Then isTextFace = textDetector.IsAnyTextFace(oFace)
            Catch tx As Exception
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_TEXT_CHECK_FAIL | index=" & totalFaces & " | err=" & ExText(tx) & " | " & FaceText(oFace))
                ' Rethrowing makes one failed text check abort the whole scan, instead of silently
                ' keeping or dropping that face.
                Throw
            End Try
            If isTextFace Then
                textSkippedFaces += 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_SKIP_TEXT | index=" & totalFaces & " | " & FaceText(oFace))
                Continue For
            End If

            Dim isVisible As Boolean = False
            Try
                isVisible = checker.IsFaceVisible(oFace, cam)
            Catch vx As Exception
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_VISIBILITY_CHECK_FAIL | index=" & totalFaces & " | err=" & ExText(vx) & " | " & FaceText(oFace))
                ' As with the text check, one visibility failure aborts the scan for all faces.
                Throw
            End Try
            If isVisible Then
                ' Faces are added in body order. Once some are skipped, the collection index
                ' differs from the body index, and the log records both.
                col.Add(oFace)
                visibleFaces += 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_VISIBLE | index=" & totalFaces & " | selectedIndex=" & col.Count & " | " & FaceText(oFace))
            Else
                invisibleFaces += 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("FACE_NOT_VISIBLE | index=" & totalFaces & " | " & FaceText(oFace))
            End If
        Next

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("VISIBLE_FACE_SCAN_DONE | total=" & totalFaces & " | visible=" & visibleFaces & " | invisible=" & invisibleFaces & " | skippedText=" & textSkippedFaces & " | result=" & col.Count)
        Return col
    End Function


    Private Function CzyScianaWidocznaZKamery(ByVal checker As FaceVisibilityChecker,
                                              ByVal face As Inventor.Face,
                                              ByVal cam As Inventor.Camera,
                                              ByVal faceIndex As Integer,
                                              ByVal role As String) As Boolean
        ' A missing argument counts as not visible. faceIndex and role only label the log lines.
        If checker Is Nothing OrElse face Is Nothing OrElse cam Is Nothing Then
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_VISIBILITY_REJECT | index=" & faceIndex & " | role=" & role & " | reason=null_argument")
            Return False
        End If

        Try
            Dim visible As Boolean = checker.IsFaceVisible(face, cam)
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_VISIBILITY_RESULT | index=" & faceIndex & " | role=" & role & " | visible=" & BoolText(visible) & " | " & FaceText(face))
            Return visible
        Catch ex As Exception
            ' Kontur source nie może przepuszczać ścian, których nie umiemy sprawdzić.
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_VISIBILITY_FAIL | index=" & faceIndex & " | role=" & role & " | decision=REJECT | err=" & ExText(ex) & " | " & FaceText(face))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Interaktywny wybór ścian używany przez ProjectedOuterContourFromFaces.
    ''' Blokuje interfejs i pozwala wskazać wiele ścian (ESC kończy).
    ''' Zwraca ObjectCollection z wybranymi ścianami.
    ''' </summary>
    Private Function SelectSourceFaces() As Inventor.ObjectCollection
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MANUAL_PICK_START")

        ' 1) Tymczasowe obiekty
        Dim tx As Inventor.TransientObjects = ThisApplication.TransientObjects
        ' The collection and the highlight set are created before blocking starts, so the Finally
        ' block can always clear the highlight.
        Dim col As Inventor.ObjectCollection = tx.CreateObjectCollection()
        Dim hl As Inventor.HighlightSet = oDoc.CreateHighlightSet()

        ' 2) Blokuj interwencję UI
        BeginBlockingPick()

        Try
            Do
                Dim f As Inventor.Face = Nothing
                Try
                    ' Pick is limited to part faces. Each returned face is added; picking the same
                    ' face again adds it a second time, since nothing here filters repeats.
                    f = TryCast(ThisApplication.CommandManager.Pick(
                    Inventor.SelectionFilterEnum.kPartFaceFilter,
                    "Wybierz płaszczyznę (ESC aby zakończyć)."
                ), Inventor.Face)
                Catch COMex As Runtime.InteropServices.COMException
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MANUAL_PICK_END_BY_COM_EXCEPTION | picked=" & col.Count & " | err=" & ExText(COMex))
                    Exit Do
                Catch innerEx As Exception
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MANUAL_PICK_END_BY_EXCEPTION | picked=" & col.Count & " | err=" & ExText(innerEx))
                    Exit Do
                End Try
                If f Is Nothing Then
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MANUAL_PICK_END_BY_NULL | picked=" & col.Count)
                    Exit Do
                End If

                col.Add(f)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MANUAL_PICK_FACE | index=" & col.Count & " | " & FaceText(f))
                Try
                    ' The highlight is visual feedback only. If it fails, the failure is logged
                    ' and the face stays in the collection.
                    hl.AddItem(f)
                Catch hex As Exception
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MANUAL_PICK_HIGHLIGHT_FAIL | err=" & ExText(hex))
                End Try
            Loop
        Finally
            ' Runs on every exit path, so SilentOperation is restored and the highlight removed
            ' before extraction starts.
            EndBlockingPick()
            Try
                hl.Clear()
                hl.Delete()
            Catch
            End Try
        End Try

        ' Two DoEvents passes with a 150 ms pause, followed by a view update, let the interface
        ' process the cleared highlight and redraw. Each step is wrapped so a UI failure cannot
        ' lose the picked faces.
        Try
            ThisApplication.UserInterfaceManager.DoEvents()
        Catch
        End Try
        Try
            System.Threading.Thread.Sleep(150)
        Catch
        End Try
        Try
            ThisApplication.UserInterfaceManager.DoEvents()
        Catch
        End Try
        Try
            ThisApplication.ActiveView.Update()
        Catch
        End Try
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("MANUAL_PICK_DONE | count=" & col.Count)
        Return col
    End Function


    Private Function IsMirrorPart(ByVal def As Inventor.PartComponentDefinition) As Boolean
        Try
            If def Is Nothing Then Return False
            If def.ReferenceComponents Is Nothing Then Return False
            ' Only the first derived part component is inspected. A part with none, or whose first
            ' definition is not a uniform scale definition, is not treated as mirrored.
            If def.ReferenceComponents.DerivedPartComponents.Count = 0 Then Return False

            Dim derived As Inventor.DerivedPartComponent =
            def.ReferenceComponents.DerivedPartComponents(1)
            Dim scaleDef As Inventor.DerivedPartUniformScaleDef =
            TryCast(derived.Definition, Inventor.DerivedPartUniformScaleDef)
            Return scaleDef IsNot Nothing AndAlso scaleDef.Mirror
        Catch ex As Exception
            ' Any API error while reading the derived definition counts as not mirrored.
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("IS_MIRROR_CHECK_FAIL | err=" & ExText(ex))
            Return False
        End Try
    End Function

    Private Function EnsureRoboAttrSet(ByVal wp As Inventor.WorkPoint) As Inventor.AttributeSet
        Dim asets As Inventor.AttributeSets = wp.AttributeSets
        Dim setRobo As Inventor.AttributeSet

        ' An existing set is reused and Owner overwritten, so calling this twice on one WorkPoint
        ' still leaves one set with one Owner entry.
        If Not asets.NameIsUsed(ATTR_SET) Then
            setRobo = asets.Add(ATTR_SET, False)
        Else
            setRobo = asets.Item(ATTR_SET)
        End If

        If Not setRobo.NameIsUsed(ATTR_KEY_OWNER) Then
            setRobo.Add(ATTR_KEY_OWNER, Inventor.ValueTypeEnum.kStringType, ATTR_VAL_OWNER)
        Else
            setRobo.Item(ATTR_KEY_OWNER).Value = ATTR_VAL_OWNER
        End If

        Return setRobo
    End Function

    Private Sub DodajKonturWorkPoints(ByVal oDoc As Inventor.PartDocument, ByVal wpColl As Inventor.WorkPoints, ByVal pts As IEnumerable, ByVal wpList As List(Of Inventor.WorkPoint), ByVal app As Inventor.Application, ByVal isMirrorPart As Boolean)
        ' Geometria tymczasowa
        Dim tg As Inventor.TransientGeometry = app.TransientGeometry
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WP_TRANSACTION_START | isMirrorPart=" & BoolText(isMirrorPart) & " | collectionCountBefore=" & If(wpColl Is Nothing, 0, wpColl.Count))

        ' Operacja w transakcji (samodzielnej)
        Dim trans As Inventor.Transaction = app.TransactionManager.StartTransaction(oDoc, "Create ROBO_KONTUR WPs")

        Dim idx As Integer = 0
        ' Items may be Vertex, VertexProxy or Point. Anything else leaves pLocal as Nothing and is
        ' skipped.
        For Each pt As Object In pts
            ' --- zbuduj lokalny Point ---
            Dim pLocal As Inventor.Point = Nothing
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WP_SOURCE | index=" & idx & " | itemType=" & ObjTypeText(pt))

            If TypeOf pt Is Inventor.Vertex Then
                Dim vert As Inventor.Vertex = CType(pt, Inventor.Vertex)
                ' For mirrored parts and for vertex proxies, the coordinates are copied into a new
                ' transient point instead of passing the vertex's own Point object to AddFixed.
                If isMirrorPart OrElse TypeOf vert Is Inventor.VertexProxy Then
                    Dim xC As Double
                    Dim yC As Double
                    Dim zC As Double

                    If TypeOf vert Is Inventor.VertexProxy Then
                        Dim vp As Inventor.VertexProxy = CType(vert, Inventor.VertexProxy)
                        xC = vp.Point.X
                        yC = vp.Point.Y
                        zC = vp.Point.Z
                    Else
                        xC = vert.Point.X
                        yC = vert.Point.Y
                        zC = vert.Point.Z
                    End If

                    pLocal = tg.CreatePoint(xC, yC, zC)
                Else
                    pLocal = vert.Point
                End If

            ElseIf TypeOf pt Is Inventor.Point Then
                Dim pRaw As Inventor.Point = CType(pt, Inventor.Point)
                ' Points follow the same rule as vertices: a fresh transient copy for mirrored
                ' parts, the original object otherwise.
                If isMirrorPart Then
                    pLocal = tg.CreatePoint(pRaw.X, pRaw.Y, pRaw.Z)
                Else
                    pLocal = pRaw
                End If
            End If

            If pLocal Is Nothing Then
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WP_SKIP | index=" & idx & " | reason=pLocal Nothing | itemType=" & ObjTypeText(pt))
                ' Continue For bypasses idx += 1, so skipped items are not counted in the
                ' "attempted" total logged at the end.
                Continue For
            End If

            ' --- dodaj punkt (w tej samej transakcji) ---
            Try
                ' Each point has its own Try, so a failed AddFixed does not stop the rest; that
                ' point is only missing from wpList.
                Dim wp As Inventor.WorkPoint = wpColl.AddFixed(pLocal, False)

                ' oznacz WorkPoint atrybutem ROBO_KONTUR
                EnsureRoboAttrSet(wp)

                ' Created points are hidden in the model. They remain reachable through wpList and
                ' the tag.
                wp.Visible = False
                wpList.Add(wp)
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WP_OK | index=" & idx & " | p=" & Pt3Text(pLocal) & " | wpName=" & OneLine(wp.Name) & " | wpListCount=" & wpList.Count)

            Catch ex As Exception
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WP_FAIL | index=" & idx & " | p=" & Pt3Text(pLocal) & " | err=" & ExText(ex))
            End Try

            idx += 1
        Next

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("ADD_WP_TRANSACTION_END | attempted=" & idx & " | created=" & If(wpList Is Nothing, 0, wpList.Count))
        ' Ends the transaction opened above, after the last point.
        trans.End()
    End Sub

    ''' <summary>
    ''' Usuwa z modelu WorkPointy oznaczone atrybutem ROBO_KONTUR lub o nazwie zaczynającej się od "kontur" (case-insensitive).
    ''' Pomija proxy, jeżeli część to mirror.
    ''' </summary>
    Private Sub UsunWorkPoints(ByVal useFlatPattern As Boolean, ByVal isMirror As Boolean)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_SCAN_START | useFlatPattern=" & BoolText(useFlatPattern) & " | isMirror=" & BoolText(isMirror))

        Dim workPoints As Inventor.WorkPoints

        ' The flat pattern is used only when asked for and the field definition really is sheet
        ' metal. A missing flat pattern returns before anything is deleted.
        If useFlatPattern AndAlso TypeOf oCompDef Is Inventor.SheetMetalComponentDefinition Then
            Dim sheetDef As Inventor.SheetMetalComponentDefinition = CType(oCompDef, Inventor.SheetMetalComponentDefinition)
            If sheetDef.FlatPattern Is Nothing Then
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_EXIT | flatPattern Nothing")
                Return
            End If
            workPoints = sheetDef.FlatPattern.WorkPoints
        Else
            workPoints = oCompDef.WorkPoints
        End If

        Dim deletedCount As Integer = 0
        Dim skippedProxy As Integer = 0
        Dim skippedOther As Integer = 0
        Dim failedDelete As Integer = 0

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_SCAN | collectionCountBefore=" & workPoints.Count)

        ' Counting down from Count to 1 keeps the indices of items not yet visited valid after
        ' each Delete. Counting up would skip the item after each deleted one.
        For i As Integer = workPoints.Count To 1 Step -1
            Dim wpObj As Object = workPoints(i)

            ' For mirrored parts, proxies are never deleted. Otherwise a proxy is resolved to its
            ' native WorkPoint and tested like any other.
            If isMirror AndAlso TypeOf wpObj Is Inventor.WorkPointProxy Then
                skippedProxy += 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_SKIP_PROXY_MIRROR | index=" & i & " | itemType=" & ObjTypeText(wpObj))
                Continue For
            End If

            Dim wp As Inventor.WorkPoint = Nothing

            If TypeOf wpObj Is Inventor.WorkPointProxy Then
                wp = CType(wpObj, Inventor.WorkPointProxy).NativeObject
            ElseIf TypeOf wpObj Is Inventor.WorkPoint Then
                wp = CType(wpObj, Inventor.WorkPoint)
            End If

            If wp Is Nothing Then
                skippedOther += 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_SKIP_NO_NATIVE | index=" & i & " | itemType=" & ObjTypeText(wpObj))
                Continue For
            End If

            Dim isRoboKontur As Boolean = False

            ' 1) Preferowane: ROBO_KONTUR / Owner = EVTAVO
            Try
                Dim aSets As Inventor.AttributeSets = wp.AttributeSets
                If aSets IsNot Nothing AndAlso aSets.NameIsUsed(ATTR_SET) Then
                    Dim roboSet As Inventor.AttributeSet = aSets.Item(ATTR_SET)
                    If roboSet IsNot Nothing AndAlso roboSet.NameIsUsed(ATTR_KEY_OWNER) Then
                        ' Ordinal comparison: the stored value must match exactly, including case.
                        If String.Equals(CStr(roboSet.Item(ATTR_KEY_OWNER).Value), ATTR_VAL_OWNER, StringComparison.Ordinal) Then
                            isRoboKontur = True
                        End If
                    End If
                End If
            Catch
                ' Atrybuty nie są krytyczne dla czyszczenia starych WP.
            End Try

            ' 2) Fallback diagnostyczny: nazwy typu "Kontur..."/"kontur_p..." pozostają dozwolone.
            If Not isRoboKontur Then
                Try
                    Dim lowerName As String = wp.Name.ToLowerInvariant()
                    ' Name fallback: a WorkPoint whose name starts with "kontur" in any case, such
                    ' as "Kontur_p12" or "KONTUR1", is deleted even without the attribute.
                    If lowerName.StartsWith("kontur") Then
                        isRoboKontur = True
                    End If
                Catch
                    ' Nazwa nie powinna blokować czyszczenia.
                End Try
            End If

            If isRoboKontur Then
                Try
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_DELETE | index=" & i & " | name=" & OneLine(wp.Name))
                    wp.Delete(False)
                    deletedCount += 1
                Catch ex As Exception
                    failedDelete += 1
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_FAIL | index=" & i & " | name=" & OneLine(wp.Name) & " | err=" & ExText(ex))
                End Try
            Else
                skippedOther += 1
            End If
        Next

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("DELETE_WP_SCAN_DONE | deleted=" & deletedCount & " | skippedProxyMirror=" & skippedProxy & " | skippedOther=" & skippedOther & " | deleteFail=" & failedDelete & " | collectionCountAfter=" & workPoints.Count)
    End Sub


    Private Sub BeginBlockingPick()
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("BEGIN_BLOCKING_PICK | alreadyInBlockingPick=" & BoolText(_inBlockingPick))
        ' Returns at once when already inside a blocking pick, so the value saved by the outer
        ' call is kept.
        If _inBlockingPick Then Return
        _inBlockingPick = True
        Try
            _prevSilentOperation = ThisApplication.SilentOperation
        Catch
            _prevSilentOperation = False
        End Try
        Try
            ' Picking runs with SilentOperation off; the earlier value goes back in
            ' EndBlockingPick. Each step is wrapped so a failure does not stop picking from
            ' starting.
            ThisApplication.SilentOperation = False
        Catch
        End Try
        Try
            ' Activating the document and flushing pending UI work puts oDoc in front before
            ' CommandManager.Pick runs.
            oDoc.Activate()
        Catch
        End Try
        Try
            ThisApplication.ActiveView.Update()
        Catch
        End Try
        Try
            ThisApplication.UserInterfaceManager.DoEvents()
        Catch
        End Try
    End Sub

    Private Sub EndBlockingPick()
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("END_BLOCKING_PICK | inBlockingPick=" & BoolText(_inBlockingPick) & " | restoreSilentOperation=" & BoolText(_prevSilentOperation))
        ' Without a matching Begin nothing is restored, so a second End does nothing.
        If Not _inBlockingPick Then Return
        Try
            ThisApplication.SilentOperation = _prevSilentOperation
        Catch ex As Exception
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("END_BLOCKING_PICK_RESTORE_FAIL | err=" & ExText(ex))
        End Try
        _inBlockingPick = False
    End Sub

    ' === BEGIN PATCH KONTUR_SOURCE_SELECTION_v2 HELPERS ===
    Private Function FaceAreaSafe(ByVal f As Inventor.Face) As Double
        ' Any evaluation error gives 0.0.
        Try
            Return f.Evaluator.Area
        Catch
            Return 0.0
        End Try
    End Function

    Private Function FaceDepthAlongView(ByVal f As Inventor.Face,
                                        ByVal cam As Inventor.Camera,
                                        ByVal viewDir As Inventor.Vector) As Double
        Try
            ' Projects the eye-to-face vector onto the unit view direction, giving a signed
            ' distance along the view. Example: eye (0,0,10), viewDir (0,0,-1), PointOnFace
            ' (1,2,3) gives vector (1,2,-7) and depth 7. Errors give 0.0.
            Dim v As Inventor.Vector = cam.Eye.VectorTo(f.PointOnFace)
            Return v.DotProduct(viewDir)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Holds one plane found parallel to the screen. In the code shown, Dot, AbsDot, Depth and Area
    ''' only feed log lines; every candidate is added whatever their values.
    ''' </summary>
    Private Class ContourFaceCandidate
        Public SourceFace As Inventor.Face
        Public FaceIndex As Integer
        Public Dot As Double
        Public AbsDot As Double
        Public Depth As Double
        Public Area As Double
        Public NormalText As String
    End Class
    ' === END PATCH KONTUR_SOURCE_SELECTION_v2 HELPERS ===

    ''' <summary>
    ''' Źródło selekcji dla Kontur Processor.
    ''' Wybiera płaszczyzny równoległe do ekranu, płaszczyzny styczne do kierunku widoku
    ''' oraz widoczne boki zakrzywione (walce, stożki) i boki torusów.
    ''' </summary>
    Public Function WybierzScianyKandydujaceDoKonturu(ByVal app As Inventor.Application, ByVal doc As Inventor.PartDocument) As Inventor.ObjectCollection
        ' Scans surface body 1 against the current camera and sorts faces into three groups:
        ' screen-parallel planes, planes edge-on to the view, and curved side faces. It then
        ' builds the result from these groups in that order.
        Dim result As Inventor.ObjectCollection = app.TransientObjects.CreateObjectCollection()
        Dim tangentCandidates As Inventor.ObjectCollection = app.TransientObjects.CreateObjectCollection()
        Dim curvedCandidates As Inventor.ObjectCollection = app.TransientObjects.CreateObjectCollection()
        Dim screenParallelCandidates As New List(Of ContourFaceCandidate)()
        Dim cam As Inventor.Camera = app.ActiveView.Camera
        Dim tg As Inventor.TransientGeometry = app.TransientGeometry

        ' Normalizing makes the dot product with a unit normal or axis equal to the cosine of the
        ' angle between them, which the 0.001 tolerances below rely on.
        Dim viewDir As Inventor.Vector = cam.Eye.VectorTo(cam.Target)
        viewDir.Normalize()

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SCAN_START | doc=" & DocText(doc) & " | cameraEye=" & Pt3Text(cam.Eye) & " | cameraTarget=" & Pt3Text(cam.Target) & " | cameraUp=" & UnitVecText(cam.UpVector) & " | viewDir=(" & Fmt(viewDir.X) & ", " & Fmt(viewDir.Y) & ", " & Fmt(viewDir.Z) & ")")

        Dim textDetector As GrawerDetector = GrawerDetector.Current
        Dim checker As New FaceVisibilityChecker(app)
        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SCAN | detectorNull=" & BoolText(textDetector Is Nothing))

        Dim totalFaces As Integer = 0
        Dim addedFront As Integer = 0
        Dim addedTangent As Integer = 0
        Dim addedCurved As Integer = 0
        Dim skippedBack As Integer = 0
        Dim skippedText As Integer = 0
        Dim failed As Integer = 0

        ' Faces in bodies other than the first are never considered.
        For Each oFace As Inventor.Face In doc.ComponentDefinition.SurfaceBodies(1).Faces
            totalFaces += 1
            Try
                Dim isTextFace As Boolean = False
                If textDetector IsNot Nothing Then
                    Try
                        isTextFace = textDetector.IsAnyTextFace(oFace)
                    Catch tx As Exception
                        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_TEXT_CHECK_FAIL | index=" & totalFaces & " | err=" & ExText(tx) & " | " & FaceText(oFace))
                        Throw
                    End Try
                End If
                If isTextFace Then
                    skippedText += 1
                    If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP_TEXT | index=" & totalFaces & " | " & FaceText(oFace))
                    Continue For
                End If

                ' Planes, cylinders, cones and tori are classified. Every other surface type is
                ' skipped.
                Select Case oFace.SurfaceType
                    Case Inventor.SurfaceTypeEnum.kPlaneSurface
                        Dim plane As Inventor.Plane = CType(oFace.Geometry, Inventor.Plane)
                        Dim n As Inventor.UnitVector = plane.Normal
                        Dim nv As Inventor.Vector = tg.CreateVector(n.X, n.Y, n.Z)
                        ' The sign of dot separates facing toward and away from the camera, but
                        ' only absDot is used for the decision. Planes facing either way therefore
                        ' fall into the same groups.
                        Dim dot As Double = nv.DotProduct(viewDir)
                        Dim absDot As Double = System.Math.Abs(dot)
                        Dim normalText As String = "(" & Fmt(nv.X) & ", " & Fmt(nv.Y) & ", " & Fmt(nv.Z) & ")"

                        ' Płaszczyzna równoległa do ekranu trafia do warstwy ekranowej,
                        ' płaszczyzna styczna do kierunku widoku do kandydatów stycznych.
                        If absDot >= (1.0 - 0.001) Then
                            ' Visibility is computed here for the log only. Hidden screen-parallel
                            ' planes are kept as well.
                            Dim screenVisible As Boolean = CzyScianaWidocznaZKamery(checker, oFace, cam, totalFaces, "PLANE_SCREEN_PARALLEL_DIAGNOSTIC")
                            Dim screenCandidate As New ContourFaceCandidate With {
                                .SourceFace = oFace,
                                .FaceIndex = totalFaces,
                                .Dot = dot,
                                .AbsDot = absDot,
                                .Depth = FaceDepthAlongView(oFace, cam, viewDir),
                                .Area = FaceAreaSafe(oFace),
                                .NormalText = normalText
                            }
                            screenParallelCandidates.Add(screenCandidate)
                            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_CANDIDATE | index=" & totalFaces & " | role=PLANE_SCREEN_PARALLEL | visibilityDiagnostic=" & BoolText(screenVisible) & " | dot=" & Fmt(dot) & " | absDot=" & Fmt(absDot) & " | depth=" & Fmt(screenCandidate.Depth) & " | area=" & Fmt(screenCandidate.Area) & " | normal=" & normalText & " | " & FaceText(oFace))
                        ElseIf absDot <= (0.0 + 0.001) Then
                            tangentCandidates.Add(oFace)
                            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_CANDIDATE | index=" & totalFaces & " | role=PLANE_TANGENT_SILHOUETTE | candidateIndex=" & tangentCandidates.Count & " | dot=" & Fmt(dot) & " | absDot=" & Fmt(absDot) & " | normal=" & normalText & " | " & FaceText(oFace))
                        Else
                            ' Oblique planes are counted as skippedBack even when they face the
                            ' camera.
                            skippedBack += 1
                            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP | index=" & totalFaces & " | role=PLANE_NOT_CONTOUR_SOURCE | dot=" & Fmt(dot) & " | absDot=" & Fmt(absDot) & " | normal=" & normalText & " | " & FaceText(oFace))
                        End If

                    Case Inventor.SurfaceTypeEnum.kCylinderSurface
                        Dim cyl As Inventor.Cylinder = CType(oFace.Geometry, Inventor.Cylinder)
                        Dim axis As Inventor.UnitVector = cyl.AxisVector
                        Dim axisDot As Double = axis.AsVector().DotProduct(viewDir)
                        Dim axisAbsDot As Double = System.Math.Abs(axisDot)

                        ' Same 0.999 limit as for planes, applied to the cylinder axis instead of
                        ' a normal.
                        If axisAbsDot >= (1.0 - 0.001) Then
                            ' Walec z osią równoległą do kierunku widoku to zwykle otwór lub detal czołowy,
                            ' nie boczny zewnętrzny kontur.
                            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP | index=" & totalFaces & " | role=CURVED_CYLINDER_AXIS_PARALLEL_TO_VIEW | reason=likely hole/front detail, not external silhouette source | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | " & FaceText(oFace))
                        Else
                            ' Walec leżący (oś nierównoległa do kierunku widoku) może tworzyć boczny kontur,
                            ' jeżeli jest widoczny z kamery.
                            Dim cylinderVisible As Boolean = CzyScianaWidocznaZKamery(checker, oFace, cam, totalFaces, "CURVED_CYLINDER_SIDE")
                            ' A cylinder lying across the view is kept only when the visibility
                            ' check passes. A check that throws counts as not visible.
                            If cylinderVisible Then
                                curvedCandidates.Add(oFace)
                                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_CANDIDATE | index=" & totalFaces & " | role=CURVED_CYLINDER_SIDE_SILHOUETTE_CANDIDATE | visible=True | candidateIndex=" & curvedCandidates.Count & " | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | " & FaceText(oFace))
                            Else
                                skippedBack += 1
                                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP | index=" & totalFaces & " | role=CURVED_CYLINDER_SIDE_NOT_VISIBLE | decision=REJECT | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | " & FaceText(oFace))
                            End If
                        End If

                    Case Inventor.SurfaceTypeEnum.kConeSurface
                        Dim cone As Inventor.Cone = CType(oFace.Geometry, Inventor.Cone)
                        Dim axis As Inventor.UnitVector = cone.AxisVector
                        Dim axisDot As Double = axis.AsVector().DotProduct(viewDir)
                        Dim axisAbsDot As Double = System.Math.Abs(axisDot)

                        ' Cones use the same axis rule as cylinders: an axis along the view is
                        ' skipped, and any other axis needs a positive visibility check.
                        If axisAbsDot >= (1.0 - 0.001) Then
                            ' Stożek z osią równoległą do kierunku widoku: fazka/otwór/detal czołowy. Nie jest zewnętrznym bokiem.
                            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP | index=" & totalFaces & " | role=CURVED_CONE_AXIS_PARALLEL_TO_VIEW | reason=likely hole/chamfer/front detail, not external silhouette source | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | " & FaceText(oFace))
                        Else
                            ' Stożek leżący ma boczne zakrzywione zejście; trafia do kandydatów, jeżeli jest widoczny.
                            Dim coneVisible As Boolean = CzyScianaWidocznaZKamery(checker, oFace, cam, totalFaces, "CURVED_CONE_SIDE")
                            If coneVisible Then
                                curvedCandidates.Add(oFace)
                                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_CANDIDATE | index=" & totalFaces & " | role=CURVED_CONE_SIDE_SILHOUETTE_CANDIDATE | visible=True | candidateIndex=" & curvedCandidates.Count & " | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | " & FaceText(oFace))
                            Else
                                skippedBack += 1
                                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP | index=" & totalFaces & " | role=CURVED_CONE_SIDE_NOT_VISIBLE | decision=REJECT | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | " & FaceText(oFace))
                            End If
                        End If

                    Case Inventor.SurfaceTypeEnum.kTorusSurface
                        Dim torus As Inventor.Torus = CType(oFace.Geometry, Inventor.Torus)
                        Dim axis As Inventor.UnitVector = torus.AxisVector
                        Dim axisDot As Double = axis.AsVector().DotProduct(viewDir)
                        Dim axisAbsDot As Double = System.Math.Abs(axisDot)

                        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_TORUS_CHECK | index=" & totalFaces & " | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | majorRadius=" & Fmt(torus.MajorRadius) & " | minorRadius=" & Fmt(torus.MinorRadius) & " | center=" & Pt3Text(torus.CenterPoint) & " | " & FaceText(oFace))

                        ' Tori use the same axis test, but a torus whose axis is not along the
                        ' view is accepted whatever its visibility result.
                        If axisAbsDot >= (1.0 - 0.001) Then
                            ' Oś równoległa do kierunku widoku: czołowy torus nie może być źródłem bocznego konturu.
                            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP | index=" & totalFaces & " | role=CURVED_TORUS_AXIS_PARALLEL_TO_VIEW | reason=likely front-facing hole, groove or internal detail | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | " & FaceText(oFace))
                        Else
                            ' Torus widziany z boku zostawia łuk konturu; widoczność jest tu tylko diagnostyką.
                            Dim torusVisible As Boolean = CzyScianaWidocznaZKamery(checker, oFace, cam, totalFaces, "CURVED_TORUS_SIDE_DIAGNOSTIC")
                            curvedCandidates.Add(oFace)
                            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_CANDIDATE | index=" & totalFaces & " | role=CURVED_TORUS_SIDE_SILHOUETTE_CANDIDATE | visibilityDiagnostic=" & BoolText(torusVisible) & " | decision=ACCEPT_AXIS_NOT_PARALLEL | reason=torus may contribute tangent silhouette without visible face samples | candidateIndex=" & curvedCandidates.Count & " | axis=(" & Fmt(axis.X) & ", " & Fmt(axis.Y) & ", " & Fmt(axis.Z) & ") | axisDotView=" & Fmt(axisDot) & " | absAxisDotView=" & Fmt(axisAbsDot) & " | majorRadius=" & Fmt(torus.MajorRadius) & " | minorRadius=" & Fmt(torus.MinorRadius) & " | center=" & Pt3Text(torus.CenterPoint) & " | " & FaceText(oFace))
                        End If

                    ' Types such as splines or spheres never contribute, whatever their
                    ' orientation or visibility.
                    Case Else
                        ' Pozostałe ściany nie-planarne ignorujemy, żeby nie dokładać
                        ' wewnętrznych pętli rzutu i nie psuć outerLoop.
                        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SKIP | index=" & totalFaces & " | role=UNSUPPORTED_NON_PLANAR_SKIPPED | surface=" & oFace.SurfaceType.ToString() & " | reason=avoid adding internal/noisy projected loops in contour source v2 | " & FaceText(oFace))
                End Select
            Catch ex As Exception
                failed += 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_FACE_FAIL | index=" & totalFaces & " | err=" & ExText(ex) & " | " & FaceText(oFace))
                ' After counting and logging, the exception is rethrown, so one bad face aborts
                ' the whole selection.
                Throw
            End Try
        Next

        ' When at least one screen-parallel plane exists, the result lists all of them first, then
        ' edge-on planes, then curved sides, each in body order.
        If screenParallelCandidates.Count > 0 Then
            ' Istnieje warstwa równoległa do ekranu: do wyniku trafiają wszystkie płaszczyzny
            ' równoległe, a razem z nimi kandydaci styczni i boki zakrzywione.
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SCREEN_UNION_ALL_START | screenLayers=" & screenParallelCandidates.Count & " | tangentCandidates=" & tangentCandidates.Count & " | curvedCandidates=" & curvedCandidates.Count)

            For Each screenCandidate As ContourFaceCandidate In screenParallelCandidates
                result.Add(screenCandidate.SourceFace)
                addedFront += 1
                If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_ADD | index=" & screenCandidate.FaceIndex & " | role=PLANE_SCREEN_PARALLEL_UNION_LAYER | selectedIndex=" & result.Count & " | dot=" & Fmt(screenCandidate.Dot) & " | absDot=" & Fmt(screenCandidate.AbsDot) & " | depth=" & Fmt(screenCandidate.Depth) & " | area=" & Fmt(screenCandidate.Area) & " | normal=" & screenCandidate.NormalText & " | " & FaceText(screenCandidate.SourceFace))
            Next

            For i As Integer = 1 To tangentCandidates.Count
                result.Add(tangentCandidates(i))
                addedTangent += 1
            Next

            For i As Integer = 1 To curvedCandidates.Count
                result.Add(curvedCandidates(i))
                addedCurved += 1
            Next

            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SCREEN_UNION_ALL_SIDE_FACES | tangentAdded=" & tangentCandidates.Count & " | curvedAdded=" & curvedCandidates.Count)

            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_RETURN | mode=SCREEN_PARALLEL_ALL_LAYERS_UNION | selected=" & result.Count & " | screenParallelAdded=" & screenParallelCandidates.Count & " | tangentAdded=" & addedTangent & " | curvedAdded=" & addedCurved)
            Return result
        End If

        ' With no screen-parallel plane, only edge-on planes and curved sides are returned.
        For i As Integer = 1 To tangentCandidates.Count
            result.Add(tangentCandidates(i))
            addedTangent += 1
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_ADD | role=FALLBACK_PLANE_TANGENT_SILHOUETTE | selectedIndex=" & result.Count & " | " & FaceText(TryCast(tangentCandidates(i), Inventor.Face)))
        Next

        For i As Integer = 1 To curvedCandidates.Count
            result.Add(curvedCandidates(i))
            addedCurved += 1
            If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_ADD | role=FALLBACK_CURVED_SIDE_SILHOUETTE_CANDIDATE | selectedIndex=" & result.Count & " | " & FaceText(TryCast(curvedCandidates(i), Inventor.Face)))
        Next

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_RETURN | mode=SIDE_CANDIDATES_FALLBACK | selected=" & result.Count & " | screenParallelCandidates=" & screenParallelCandidates.Count & " | tangentCandidates=" & tangentCandidates.Count & " | curvedCandidates=" & curvedCandidates.Count)

        If RoboLog.ENABLE_KONTUR_PROCESSOR_LOG Then LogKontur("CONTOUR_SOURCE_SCAN_DONE | total=" & totalFaces & " | result=" & result.Count & " | addedFront=" & addedFront & " | addedTangent=" & addedTangent & " | addedCurved=" & addedCurved & " | skippedBack=" & skippedBack & " | skippedText=" & skippedText & " | failed=" & failed)
        ' May be empty when no face qualified. PrzetworzKontury then stops before extraction.
        Return result
    End Function

End Class
