'---------------------------------------------------------------------------
' TABELA OTWORÓW – MODUŁ POMOCNICZY LORBETOR
'
' Cel:
'   - jedno miejsce do:
'       * dodawania tabel otworów na widoku rysunkowym,
'       * obróbki tabel (wysokości wierszy),
'       * poprawiania brakujących opisów gwintów.
'
' Uwaga:
'   - Nie korzysta z SolidWorks.Interop.* ani model.Extension.
'     Pracuje wyłącznie na Inventor.Interop.*.
'
'   - Ta klasa nie zna żadnych szczegółów biznesowych programu – to tylko
'     narzędzie do pracy z arkuszem/tabelami/otworami.
'---------------------------------------------------------------------------
Friend Module LorbetorHoleTableHelper

  ''' <summary>
  ''' Określa czwiartkę arkusza w której znajduje się punkt.
  ''' </summary>
  Private Function OkreslCwiartke(punkt As Inventor.Point2d, zakres As Inventor.Box2d) As CwiartkaArkusza

    ' Compares the point with the frame centre, taking the midpoint of each axis. Ties go to the
    ' left and upper halves. For a frame from (0,0) to (42,29.7) the centre is (21,14.85), so the
    ' point (21,14.85) falls in LewyGorny.
    Dim srodekX As Double = (zakres.MinPoint.X + zakres.MaxPoint.X) / 2
    Dim srodekY As Double = (zakres.MinPoint.Y + zakres.MaxPoint.Y) / 2

    If punkt.X <= srodekX AndAlso punkt.Y >= srodekY Then
      Return CwiartkaArkusza.LewyGorny
    ElseIf punkt.X > srodekX AndAlso punkt.Y >= srodekY Then
      Return CwiartkaArkusza.PrawyGorny
    ElseIf punkt.X <= srodekX AndAlso punkt.Y < srodekY Then
      Return CwiartkaArkusza.LewyDolny
    Else
      Return CwiartkaArkusza.PrawyDolny
    End If
  End Function
  ''' <summary>
  ''' Names the four quarters that OkreslCwiartke returns. The relocation code picks one of its four
  ''' branches from this value.
  ''' </summary>
  Private Enum CwiartkaArkusza
    LewyGorny
    PrawyGorny
    LewyDolny
    PrawyDolny
  End Enum


  Public Function UtworzTabeleOtworow(ByVal app As Inventor.Application,
                                      ByVal sheet As Inventor.Sheet,
                                      ByVal view As Inventor.DrawingView,
                                      ByVal insertionPoint As Inventor.Point2d,
                                      Optional ByVal poprawWiersze As Boolean = True,
                                      Optional ByVal uzupelnijGwintyNieprzelotowe As Boolean = True
                                      ) As Inventor.HoleTable

    ' Any missing input returns Nothing before the sheet is touched, so callers must check the
    ' result.
    If app Is Nothing OrElse sheet Is Nothing OrElse view Is Nothing Then
      Return Nothing
    End If

    If insertionPoint Is Nothing Then
      Return Nothing
    End If


    Dim tabela As Inventor.HoleTable = Nothing
    Try
      ' A failed Add is swallowed here and gives Nothing. Callers higher up therefore never see
      ' that exception.
      tabela = sheet.HoleTables.Add(view, insertionPoint)
    Catch
      Return Nothing
    End Try

    ' Post-processing runs on the new table before it is returned. Its two flags are passed
    ' through unchanged.
    ObrobTabeleOtworow(app, tabela, poprawWiersze, uzupelnijGwintyNieprzelotowe)

    Return tabela
  End Function


  Public Function UtworzTabeleOtworowZUwzglRodzajuPrzesuniecia(ByVal app As Inventor.Application,
                                                               ByVal sheet As Inventor.Sheet,
                                                               ByVal view As Inventor.DrawingView,
                                                               ByVal staraPozycja As Inventor.Point2d,
                                                               ByVal ZakresRamkiStaregoArkusza As Inventor.Box2d,
                                                               ByVal Parametry As ParametryArkusza,
                                                               ByVal ustawieniaUzytkownika As SymbolSettings,
                                                               ByVal czyZmienionoRozmiar As Boolean
                                                               ) As Inventor.HoleTable

    ' The two guards against Nothing cover every argument that the position calculation below
    ' dereferences.
    If Not (app IsNot Nothing AndAlso sheet IsNot Nothing) Then Return Nothing
    If view Is Nothing Then Return Nothing
    If staraPozycja Is Nothing OrElse ZakresRamkiStaregoArkusza Is Nothing Then Return Nothing
    If Parametry Is Nothing OrElse ustawieniaUzytkownika Is Nothing Then Return Nothing

    Dim tg = app.TransientGeometry
    Dim pktDlaTabeli As Inventor.Point2d = Nothing

    Try

      ' After a resize the old offset is dropped. The table is pinned to the new frame's left
      ' edge, one symbol height (SymbolInfoLG.Wysokosc) below its top. Both post-processing steps
      ' are off in this branch.
      If czyZmienionoRozmiar Then
        pktDlaTabeli = tg.CreatePoint2d(Parametry.ZakresRamki.MinPoint.X, Parametry.ZakresRamki.MaxPoint.Y - ustawieniaUzytkownika.SymbolInfoLG.Wysokosc)
        Return UtworzTabeleOtworow(app, sheet, view, pktDlaTabeli, False, False)
      End If

      ' In every other case the table keeps its distance from the corner of the old frame that is
      ' nearest to it, measured from the matching corner of the new sheet.
      Dim cwiartka = OkreslCwiartke(staraPozycja, ZakresRamkiStaregoArkusza)
      Select Case cwiartka
        Case CwiartkaArkusza.LewyGorny
          Dim deltaX = staraPozycja.X - ZakresRamkiStaregoArkusza.MinPoint.X
          Dim deltaY_GrViThreadSettings = ZakresRamkiStaregoArkusza.MaxPoint.Y - staraPozycja.Y

          ' True when the old point sat below the old frame's top edge by more than the tolerance,
          ' meaning there was a gap above the table.
          Dim CzyIstniejeSpacer = staraPozycja.Y < ZakresRamkiStaregoArkusza.MaxPoint.Y - 0.01        ' tolerancja ~1e-2

          Dim dY_dystansOdGornegoMarginesu = ZakresRamkiStaregoArkusza.MaxPoint.Y - staraPozycja.Y
          Dim dodatekDoRysunkuWYTabeliUstReg As Double = 0.0
          ' Example with old top Y 29.7 and point Y 27.7: the gap is 2 and the spacer exists. If
          ' the symbol height is 0, the addition is -2 and the table snaps to LeftTopCorner.Y. If
          ' there was no gap and the height is 3, the table moves 3 down. In all other cases the
          ' addition is 0 and the old gap is kept.
          If CzyIstniejeSpacer AndAlso ustawieniaUzytkownika.SymbolInfoLG.Wysokosc = 0.0 Then
            dodatekDoRysunkuWYTabeliUstReg = -dY_dystansOdGornegoMarginesu
          ElseIf Not CzyIstniejeSpacer AndAlso ustawieniaUzytkownika.SymbolInfoLG.Wysokosc > 0.0 Then
            dodatekDoRysunkuWYTabeliUstReg = ustawieniaUzytkownika.SymbolInfoLG.Wysokosc
          End If

          pktDlaTabeli = tg.CreatePoint2d(
        Parametry.LeftTopCorner.X + deltaX,
        Parametry.LeftTopCorner.Y - deltaY_GrViThreadSettings - dodatekDoRysunkuWYTabeliUstReg)
        Case CwiartkaArkusza.PrawyGorny
          Dim deltaX = ZakresRamkiStaregoArkusza.MaxPoint.X - staraPozycja.X
          Dim deltaY = ZakresRamkiStaregoArkusza.MaxPoint.Y - staraPozycja.Y

          pktDlaTabeli = tg.CreatePoint2d(
          Parametry.RightTopCorner.X - deltaX,
          Parametry.RightTopCorner.Y - deltaY)

        ' The lower quarters measure Y upward from the bottom edge of the new frame. Their X still
        ' comes from the left or right top corner of the new sheet.
        Case CwiartkaArkusza.LewyDolny
          Dim deltaX = staraPozycja.X - ZakresRamkiStaregoArkusza.MinPoint.X
          Dim deltaY = staraPozycja.Y - ZakresRamkiStaregoArkusza.MinPoint.Y

          pktDlaTabeli = tg.CreatePoint2d(
          Parametry.LeftTopCorner.X + deltaX,
          Parametry.ZakresRamki.MinPoint.Y + deltaY)

        Case CwiartkaArkusza.PrawyDolny
          Dim deltaX = ZakresRamkiStaregoArkusza.MaxPoint.X - staraPozycja.X
          Dim deltaY = staraPozycja.Y - ZakresRamkiStaregoArkusza.MinPoint.Y

          pktDlaTabeli = tg.CreatePoint2d(
          Parametry.RightTopCorner.X - deltaX,
          Parametry.ZakresRamki.MinPoint.Y + deltaY)

      End Select

      ' Row heights are corrected here, but the thread descriptions are left untouched.
      Return UtworzTabeleOtworow(app, sheet, view, pktDlaTabeli, True, False)

    Catch ex As Exception
      ' Only exceptions raised while computing the point, or escaping the table's processing,
      ' reach this message. The user is told to add the table by hand, and the function returns
      ' Nothing.
      MsgBox("Błąd przy dodawaniu tabeli otworów - dodaj ją ręcznie !!" & ex.Message, vbExclamation)
    End Try

    Return Nothing
  End Function

  Public Sub ObrobTabeleOtworow(ByVal app As Inventor.Application,
                                 ByVal tabela As Inventor.HoleTable,
                                 Optional ByVal poprawWiersze As Boolean = True,
                                 Optional ByVal uzupelnijGwintyNieprzelotowe As Boolean = True)

    ' Row heights are processed before thread descriptions. The app argument is only used to pump
    ' UI events while the rows are resized.
    If tabela Is Nothing Then Exit Sub

    If poprawWiersze Then
      PoprawWysokoscWierszy(app, tabela)
    End If

    If uzupelnijGwintyNieprzelotowe Then
      UzupelnijOpisyGwintowNieprzelotowychWTabeli(tabela)
    End If

  End Sub

  ''' <summary>
  ''' Returns the 1-based index of the first column whose PropertyType matches. A column that throws
  ''' when read is skipped, not treated as a match.
  ''' </summary>
  Public Function PobierzIndeksKolumny(ByVal tabela As Inventor.HoleTable,
                                        ByVal prop As Inventor.HolePropertyEnum) As Integer
    ' Zwraca -1 jeśli nie znaleziono

    If tabela Is Nothing Then Return -1

    Dim total = tabela.HoleTableColumns.Count
    For idx As Integer = 1 To total
      Try
        Dim col = tabela.HoleTableColumns.Item(idx)
        If col.PropertyType = prop Then Return idx
      Catch
        ' ignorujemy pojedyncze błędy
      End Try
    Next

    Return -1
  End Function

  Private Sub PoprawWysokoscWierszy(ByVal app As Inventor.Application,
                                   ByVal tabela As Inventor.HoleTable)

    If tabela Is Nothing Then Exit Sub

    Try
      Dim total As Integer = tabela.HoleTableRows.Count
      ' A table with more than 130 rows is left entirely as it is. An empty table is also left as
      ' it is.
      If total <= 0 OrElse total > 130 Then Exit Sub

      Dim sw As Stopwatch = Stopwatch.StartNew()

      ' If the loop runs past 2000 ms, the remaining rows keep their height. Rows already changed
      ' stay changed.
      For i As Integer = 1 To total

        ' Timeout awaryjny
        If sw.ElapsedMilliseconds > 2000 Then Exit For

        Try
          Dim row As Inventor.HoleTableRow = tabela.HoleTableRows(i)

          If row IsNot Nothing Then
            ' Rows taller than 0.5 are capped at 0.5. Shorter rows are not enlarged.
            If row.Height > 0.5 Then
              row.Height = 0.5
            End If
          End If
        Catch
          ' ignorujemy pojedyncze wiersze bez przerywania całej pętli
        End Try

        ' Odblokowanie GUI co 10 wierszy
        If i Mod 10 = 0 Then
          ' Both the Windows Forms message queue and the Inventor UI manager are pumped, and each
          ' call is guarded separately. A failure in one therefore does not stop the other or the
          ' loop.
          Try
            System.Windows.Forms.Application.DoEvents()
          Catch
          End Try

          Try
            app.UserInterfaceManager.DoEvents()
          Catch
          End Try
        End If

      Next

    Catch
      ' cisza
    End Try

  End Sub

  Private Sub UzupelnijOpisyGwintowNieprzelotowychWTabeli(ByVal tabela As Inventor.HoleTable)

    If tabela Is Nothing Then Exit Sub

    ' Without a thread-info column there is no cell to write into, so the table is left unchanged.
    Dim idxThread As Integer = PobierzIndeksKolumny(tabela, Inventor.HolePropertyEnum.kHoleThreadInfoHolePropertyType)
    If idxThread <= 0 Then Exit Sub

    For Each row As Inventor.HoleTableRow In tabela.HoleTableRows

      Try
        Dim hole = PobierzHoleFeatureZWierszaTabeli(row)
        ' Rows whose feature cannot be resolved, or that are not blind tapped holes, keep the text
        ' Inventor generated.
        If Not CzyGwintowanyNieprzelotowy(hole) Then Continue For

        Dim cell As Inventor.HoleTableCell = row.Item(idxThread)
        ' The cell's whole formatted text is replaced with the markup built below. Any manual edit
        ' of that cell is lost.
        cell.FormattedText = BudujOpisGwintuNieprzelotowegoDoTabeli(hole)
      Catch
        ' pojedyncze wiersze ignorujemy
      End Try

    Next

  End Sub

  Private Function BudujOpisGwintuNieprzelotowegoDoTabeli(ByVal hole As Inventor.HoleFeature) As String

    ' Both values go inside StyleOverride markup, so they are escaped first. A quote or ampersand
    ' in the designation would otherwise break the formatted text.
    Dim thread As String = EscapeXml(CStr(hole.TapInfo.ThreadDesignation))
    Dim depth As String = EscapeXml(PobierzGlebokoscGwintuJakoTekst(hole))

    ' The designation and the depth are set in Calibri italic. The separator character between
    ' them is set in the AIGDT font.
    Return "<StyleOverride Font='Calibri' Italic='True'>" & thread & " </StyleOverride>" &
           "<StyleOverride Font='AIGDT' Italic='True'>x</StyleOverride>" &
           "<StyleOverride Font='Calibri' Italic='True'> " & depth & "</StyleOverride>"
  End Function

  Private Function PobierzGlebokoscGwintuJakoTekst(ByVal hole As Inventor.HoleFeature) As String

    ' ThreadDepth.Value is multiplied by 10 to express it in millimetres. A value of 0.85 becomes
    ' 8.5.
    Dim depthMm As Double = hole.TapInfo.ThreadDepth.Value * 10.0

    ' The pl-PL culture gives a comma decimal separator. With "0.##", 8.5 prints as "8,5", 12.0
    ' prints as "12" and 8.456 prints as "8,46".
    Dim ci As Globalization.CultureInfo = New Globalization.CultureInfo("pl-PL")
    Return depthMm.ToString("0.##", ci)
  End Function

  Private Function CzyGwintowanyNieprzelotowy(ByVal hole As Inventor.HoleFeature) As Boolean

    ' Suppressed holes, untapped holes, holes without tap data and through-all holes are all
    ' rejected. Every other extent counts as blind.
    If hole Is Nothing Then Return False
    If hole.Suppressed Then Return False
    If Not hole.Tapped Then Return False
    If hole.TapInfo Is Nothing Then Return False
    If hole.ExtentType = Inventor.PartFeatureExtentEnum.kThroughAllExtent Then Return False

    Return True
  End Function

  Public Function EscapeXml(ByVal value As String) As String

    ' Nothing gives an empty string, so callers can concatenate the result without a check.
    If value Is Nothing Then Return ""

    ' "&" must be replaced first. Otherwise the entities made by the later replacements would be
    ' escaped again, and "<" would end up as "&amp;lt;".
    Return value.
    Replace("&", "&amp;").
    Replace("<", "&lt;").
    Replace(">", "&gt;").
    Replace("""", "&quot;").
    Replace("'", "&apos;")
  End Function

  Private Function PobierzHoleFeatureZWierszaTabeli(ByVal row As Inventor.HoleTableRow) As Inventor.HoleFeature

    If row Is Nothing Then Return Nothing

    Try
      ' Any failure while reading ReferencedHole is treated the same as having no hole.
      Return PobierzHoleFeatureZObiektu(row.ReferencedHole)
    Catch
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Walks recursively from a drawing or model object back to the hole feature. A typical chain is
  ''' DrawingCurveSegment, then its parent DrawingCurve, then the model Edge or Face, then the
  ''' feature that created it.
  ''' </summary>
  Private Function PobierzHoleFeatureZObiektu(ByVal obj As Object) As Inventor.HoleFeature

    If obj Is Nothing Then Return Nothing

    ' A direct HoleFeature returns at once without any further lookup.
    If TypeOf obj Is Inventor.HoleFeature Then
      Return DirectCast(obj, Inventor.HoleFeature)

    ElseIf TypeOf obj Is Inventor.PartFeature Then
      Return PobierzHoleFeatureZFeature(DirectCast(obj, Inventor.PartFeature))

    ElseIf TypeOf obj Is Inventor.GeometryIntent Then
      Dim intent = DirectCast(obj, Inventor.GeometryIntent)

      ' Czasem tabela "wie" o otworze przez geometrię szkicu/osi
      Try
        ' The intent's Geometry is tried first. Intent is used only when Geometry yields no hole.
        Dim h = PobierzHoleFeatureZObiektu(intent.Geometry)
        If h IsNot Nothing Then Return h
      Catch
      End Try

      Try
        Dim h = PobierzHoleFeatureZObiektu(intent.Intent)
        If h IsNot Nothing Then Return h
      Catch
      End Try

      Return Nothing

    ElseIf TypeOf obj Is Inventor.Centermark Then
      Dim cm = DirectCast(obj, Inventor.Centermark)

      Try
        Return PobierzHoleFeatureZObiektu(cm.AttachedEntity)
      Catch
        Return Nothing
      End Try

    ElseIf TypeOf obj Is Inventor.DrawingCurveSegment Then
      Return PobierzHoleFeatureZObiektu(DirectCast(obj, Inventor.DrawingCurveSegment).Parent)

    ElseIf TypeOf obj Is Inventor.DrawingCurve Then
      Dim dc = DirectCast(obj, Inventor.DrawingCurve)

      Try
        Return PobierzHoleFeatureZObiektu(dc.ModelGeometry)
      Catch
        Return Nothing
      End Try

    ElseIf TypeOf obj Is Inventor.Edge Then
      Dim edge = DirectCast(obj, Inventor.Edge)

      ' The first face whose creating feature resolves to a hole wins. A face that throws is
      ' skipped.
      For Each face As Inventor.Face In edge.Faces
        Try
          Dim h = PobierzHoleFeatureZFeature(face.CreatedByFeature)
          If h IsNot Nothing Then Return h
        Catch
        End Try
      Next

      Return Nothing

    ElseIf TypeOf obj Is Inventor.Face Then
      Try
        Return PobierzHoleFeatureZFeature(DirectCast(obj, Inventor.Face).CreatedByFeature)
      Catch
        Return Nothing
      End Try

    End If

    Return Nothing

  End Function

  Private Function PobierzHoleFeatureZFeature(ByVal feature As Inventor.PartFeature) As Inventor.HoleFeature

    If feature Is Nothing Then Return Nothing

    ' A mirror or pattern maps to its first parent that is a hole feature. The tap data of that
    ' source hole then describes every instance.
    Select Case feature.Type

      Case Inventor.ObjectTypeEnum.kHoleFeatureObject
        Return DirectCast(feature, Inventor.HoleFeature)

      Case Inventor.ObjectTypeEnum.kMirrorFeatureObject
        Dim mf = DirectCast(feature, Inventor.MirrorFeature)

        For Each parent As Inventor.PartFeature In mf.ParentFeatures
          If parent.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
            Return DirectCast(parent, Inventor.HoleFeature)
          End If
        Next

      Case Inventor.ObjectTypeEnum.kRectangularPatternFeatureObject
        Dim pf = DirectCast(feature, Inventor.RectangularPatternFeature)

        For Each parent As Inventor.PartFeature In pf.ParentFeatures
          If parent.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
            Return DirectCast(parent, Inventor.HoleFeature)
          End If
        Next

      Case Inventor.ObjectTypeEnum.kCircularPatternFeatureObject
        Dim pf = DirectCast(feature, Inventor.CircularPatternFeature)

        For Each parent As Inventor.PartFeature In pf.ParentFeatures
          If parent.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
            Return DirectCast(parent, Inventor.HoleFeature)
          End If
        Next

      Case Inventor.ObjectTypeEnum.kSketchDrivenPatternFeatureObject
        Dim pf As Object = DirectCast(feature, Inventor.SketchDrivenPatternFeature)

        For Each parent As Inventor.PartFeature In pf.ParentFeatures
          If parent.Type = Inventor.ObjectTypeEnum.kHoleFeatureObject Then
            Return DirectCast(parent, Inventor.HoleFeature)
          End If
        Next

    End Select

    ' Feature types not listed, and mirrors or patterns without a hole parent, give Nothing.
    Return Nothing

  End Function

End Module
