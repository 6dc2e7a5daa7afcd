' A WPF dialog that edits up to three symbol specifications (part, assembly and sheet metal),
' stored as one string with "|" between sections and each section written as name, width and
' height joined by "x". The constructor fills the three symbol combo boxes with the sketched
' symbol names of an Inventor drawing library, then splits the initial text into the fields with
' Rozbij. Once the window is loaded, LayoutUpdated handlers keep the controls of each canvas in
' the corner chosen by the column name. OK validates each section with Sprawdz, joins the results
' into EnteredText with ZbudujSegment and closes with DialogResult True.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO

Public Class OknoRegionTextEditor
    ''' <summary>
    ''' Column name passed to the constructor; Pozycjonuj places controls only for "Col4" to "Col7",
    ''' and any other value leaves the input control's position unchanged.
    ''' </summary>
    Private ReadOnly selectedCol As String
    Private ReadOnly _symbolLibraryName As String
    Private ReadOnly _invApp As Inventor.Application
    ''' <summary>
    ''' Set only by OK_Click, so it is meaningful only when the dialog returns True.
    ''' </summary>
    Public Property EnteredText As String
    Public Property PunktWstawienia As String

    Public Sub New(app As Inventor.Application, col As String, initialText As String, symbolLibraryName As String)
        InitializeComponent()
        _invApp = app
        selectedCol = col
        ' A null library name becomes "", so the loader's blank check covers both null and
        ' whitespace.
        _symbolLibraryName = If(symbolLibraryName, "").Trim

        Me.Title = "Edytuj symbol - " & col
        Try
            LoadSketchedSymbolDefinitionsFromLibrary(_symbolLibraryName)
        Catch
            ' Brak dostępu do Inventora lub plik biblioteki nie istnieje - pola combo pozostają puste.
        End Try

        If Not String.IsNullOrWhiteSpace(initialText) Then
            ' For "Arrowx12.5x8||Boxx3x4" the part fields get Arrow, 12.5 and 8, and the empty
            ' assembly segment leaves its fields blank because Rozbij returns early. Segments
            ' after the third are ignored.
            Dim segs = initialText.Split("|"c)
            If segs.Length >= 1 Then Rozbij(segs(0), cbInputPart, txtWidthPart, txtHeightPart)
            If segs.Length >= 2 Then Rozbij(segs(1), cbInputAssy, txtWidthAssy, txtHeightAssy)
            If segs.Length >= 3 Then Rozbij(segs(2), cbInputSheetMetal, txtWidthSheetMetal, txtHeightSheetMetal)
        End If

    End Sub

    Private Sub OknoRegionTextEditor_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        ' LayoutUpdated fires after every layout pass, so positions are recomputed whenever a
        ' canvas is resized. The handlers are added in Loaded, when ActualWidth and ActualHeight
        ' have values, and are never removed.
        AddHandler canvasPart.LayoutUpdated, AddressOf AktualizujPozycjePart
        AddHandler canvasAssy.LayoutUpdated, AddressOf AktualizujPozycjeAssy
        AddHandler canvasSheetMetal.LayoutUpdated, AddressOf AktualizujPozycjeSheetMetal
    End Sub

    Private Sub AktualizujPozycjePart(sender As Object, e As EventArgs)
        Pozycjonuj(cbInputPart, txtWidthPart, txtHeightPart, canvasPart)
    End Sub
    Private Sub AktualizujPozycjeAssy(sender As Object, e As EventArgs)
        Pozycjonuj(cbInputAssy, txtWidthAssy, txtHeightAssy, canvasAssy)
    End Sub
    Private Sub AktualizujPozycjeSheetMetal(sender As Object, e As EventArgs)
        Pozycjonuj(cbInputSheetMetal, txtWidthSheetMetal, txtHeightSheetMetal, canvasSheetMetal)
    End Sub

    ''' <summary>
    ''' Measuring with infinite space gives the control its natural size. Col4 puts it bottom-right,
    ''' Col5 bottom-left, Col6 top-left and Col7 top-right. For a 200x100 canvas and an 80x20
    ''' control, Col4 gives left 120 and top 80.
    ''' </summary>
    Private Sub Pozycjonuj(inputCtrl As FrameworkElement, txtWidth As TextBox, txtHeight As TextBox, targetCanvas As Canvas)
        ' 1. Pomiar i narożniki
        inputCtrl.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Dim wCtrl = inputCtrl.DesiredSize.Width
        Dim hCtrl = inputCtrl.DesiredSize.Height
        Dim maxW, maxH As Double
        maxW = targetCanvas.ActualWidth
        maxH = targetCanvas.ActualHeight

        Select Case selectedCol
            Case "Col4"
                Canvas.SetLeft(inputCtrl, maxW - wCtrl)
                Canvas.SetTop(inputCtrl, maxH - hCtrl)
            Case "Col5"
                Canvas.SetLeft(inputCtrl, 0)
                Canvas.SetTop(inputCtrl, maxH - hCtrl)
            Case "Col6"
                Canvas.SetLeft(inputCtrl, 0)
                Canvas.SetTop(inputCtrl, 0)
            Case "Col7"
                Canvas.SetLeft(inputCtrl, maxW - wCtrl)
                Canvas.SetTop(inputCtrl, 0)
        End Select

        ' 2. Pozycjonowanie textboxów wokół inputCtrl
        Dim leftCtrl = Canvas.GetLeft(inputCtrl)
        Dim topCtrl = Canvas.GetTop(inputCtrl)
        Dim odstep As Double = 4

        ' --- txtHeight (pionowo przy bokach) ---
        Select Case selectedCol
            ' The height box goes on the side facing the canvas interior. With the control at left
            ' 120 and a 40-wide box, Col4 puts the box at 120 - 40 - 4 = 76.
            Case "Col4", "Col7"
                ' txtHeight po lewej
                Canvas.SetLeft(txtHeight, leftCtrl - txtHeight.Width - odstep)
            Case "Col5", "Col6"
                ' txtHeight po prawej
                Canvas.SetLeft(txtHeight, leftCtrl + wCtrl + odstep)
        End Select
        ' Centres the height box vertically on the control: its top is the control's midpoint
        ' minus half the box height.
        Canvas.SetTop(txtHeight, topCtrl + hCtrl / 2 - txtHeight.Height / 2)

        ' --- txtWidth (poziomo na górze lub dole) ---
        Select Case selectedCol
            ' Controls in bottom corners get the width box above them, and controls in top corners
            ' get it below, so it stays inside the canvas.
            Case "Col4", "Col5"
                Canvas.SetTop(txtWidth, topCtrl - txtWidth.Height - odstep)
            Case "Col6", "Col7"
                Canvas.SetTop(txtWidth, topCtrl + hCtrl + odstep)
        End Select
        Canvas.SetLeft(txtWidth, leftCtrl + wCtrl / 2 - txtWidth.Width / 2)

        ' The canvas is matched by reference to choose its info label, which is centred in the
        ' canvas with the same measure-then-place steps.
        If targetCanvas Is canvasPart Then
            lblInfoBorderPart.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim wNapis As Double = lblInfoBorderPart.DesiredSize.Width
            Dim hNapis As Double = lblInfoBorderPart.DesiredSize.Height

            Canvas.SetLeft(lblInfoBorderPart, (targetCanvas.ActualWidth - wNapis) / 2)
            Canvas.SetTop(lblInfoBorderPart, (targetCanvas.ActualHeight - hNapis) / 2)
        ElseIf targetCanvas Is canvasAssy Then
            lblInfoBorderAssy.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim wNapis As Double = lblInfoBorderAssy.DesiredSize.Width
            Dim hNapis As Double = lblInfoBorderAssy.DesiredSize.Height

            Canvas.SetLeft(lblInfoBorderAssy, (targetCanvas.ActualWidth - wNapis) / 2)
            Canvas.SetTop(lblInfoBorderAssy, (targetCanvas.ActualHeight - hNapis) / 2)
        ElseIf targetCanvas Is canvasSheetMetal Then
            lblInfoBorderSheetMetal.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim wNapis As Double = lblInfoBorderSheetMetal.DesiredSize.Width
            Dim hNapis As Double = lblInfoBorderSheetMetal.DesiredSize.Height

            Canvas.SetLeft(lblInfoBorderSheetMetal, (targetCanvas.ActualWidth - wNapis) / 2)
            Canvas.SetTop(lblInfoBorderSheetMetal, (targetCanvas.ActualHeight - hNapis) / 2)
        End If
    End Sub
    Private Sub OK_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Sections are checked in order, and the first invalid one shows its message and stops, so
        ' the dialog stays open with no result set.
        Dim walidacjaPart = Sprawdz(cbInputPart, txtWidthPart, txtHeightPart, "części")
        If walidacjaPart = SymbolValidationResult.Invalid Then Return

        Dim walidacjaAssy = Sprawdz(cbInputAssy, txtWidthAssy, txtHeightAssy, "złożenia")
        If walidacjaAssy = SymbolValidationResult.Invalid Then Return

        Dim walidacjaSheetMetal = Sprawdz(cbInputSheetMetal, txtWidthSheetMetal, txtHeightSheetMetal, "blachy")
        If walidacjaSheetMetal = SymbolValidationResult.Invalid Then Return

        Dim segmenty As New List(Of String)

        If walidacjaPart = SymbolValidationResult.Valid Then
            segmenty.Add(ZbudujSegment(cbInputPart.Text, txtWidthPart.Text, txtHeightPart.Text))
        Else
            ' An empty section still adds "" so the sections after it keep their positions. Sheet
            ' metal needs no placeholder, because a trailing blank would be trimmed anyway.
            segmenty.Add("")
        End If
        If walidacjaAssy = SymbolValidationResult.Valid Then
            segmenty.Add(ZbudujSegment(cbInputAssy.Text, txtWidthAssy.Text, txtHeightAssy.Text))
        Else
            segmenty.Add("")
        End If
        If walidacjaSheetMetal = SymbolValidationResult.Valid Then
            segmenty.Add(ZbudujSegment(cbInputSheetMetal.Text, txtWidthSheetMetal.Text, txtHeightSheetMetal.Text))
        End If

        ' Empty sections keep their place as blank segments, in part, assembly, sheet metal order;
        ' only trailing empty sections are left out.
        While segmenty.Count > 0 AndAlso segmenty(segmenty.Count - 1) = ""
            segmenty.RemoveAt(segmenty.Count - 1)
        End While
        ' With part empty, assembly valid and sheet metal empty, the list ["", "Boxx3x4"] gives
        ' "|Boxx3x4". If all three are empty, EnteredText is "" and the dialog still returns True.
        EnteredText = String.Join("|", segmenty)
        DialogResult = True
        Close()
    End Sub

    Private Function ZbudujSegment(symbolName As String, widthText As String, heightText As String) As String
        ' For example, "Arrow", "12,5" and "8" give "Arrowx12.5x8". Rozbij splits this back with
        ' its regex. A decimal comma is written as a dot, since ',' separates the fields of
        ' TemplateBindingList, where this text is stored.
        Return $"{symbolName.Trim()}x{widthText.Trim().Replace(",", ".")}x{heightText.Trim().Replace(",", ".")}"
    End Function

    Private Function Sprawdz(cbSym As ComboBox, tW As TextBox, tH As TextBox, nazwa As String) As SymbolValidationResult
        ' The null-conditional reads turn a missing control or null text into "", so every check
        ' below compares trimmed strings.
        Dim symName = (If(cbSym?.Text, "")).Trim()
        Dim strW = (If(tW?.Text, "")).Trim()
        Dim strH = (If(tH?.Text, "")).Trim()

        If symName = "" AndAlso strW = "" AndAlso strH = "" Then
            Return SymbolValidationResult.Empty
        End If

        ' A partly filled section is the only case rejected before number parsing.
        If symName = "" OrElse strW = "" OrElse strH = "" Then
            MsgBox($"Musisz wypełnić wszystkie 3 pola symbolu {nazwa}, albo zostawić wszystkie puste.", MsgBoxStyle.Exclamation)
            Return SymbolValidationResult.Invalid
        End If

        Dim w, hVal As Double
        ' Commas become dots so that both decimal separators parse under the invariant culture:
        ' "12,5" becomes 12.5. The parsed numbers are not kept; the text is stored with a dot.
        If Not Double.TryParse(strW.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, w) OrElse
                 Not Double.TryParse(strH.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, hVal) Then
            MsgBox($"Szerokość i wysokość symbolu {nazwa} muszą być liczbami.", MsgBoxStyle.Exclamation)
            Return SymbolValidationResult.Invalid
        End If

        Return SymbolValidationResult.Valid
    End Function

    Private Sub Rozbij(tekst As String, cbSym As ComboBox, txtW As TextBox, txtH As TextBox)
        If String.IsNullOrWhiteSpace(tekst) Then Return

        Dim s = tekst.Trim()
        ' IgnoreCase lets "X" separate fields too. The greedy first group backtracks, so the last
        ' two numbers become width and height and earlier x's stay in the name: "Box x 12,5x8"
        ' gives "Box", "12,5" and "8". A space before an x that follows a number breaks the match.
        Dim regMatch = Regex.Match(s, "^(.*)x\s*([0-9]+(?:[.,][0-9]+)?)x\s*([0-9]+(?:[.,][0-9]+)?)$", RegexOptions.IgnoreCase)
        If Not regMatch.Success Then
            ' Text that does not match is kept whole as the symbol name, with the size fields
            ' cleared, so the user can correct it.
            cbSym.Text = s
            txtW.Text = ""
            txtH.Text = ""
            Return
        End If

        cbSym.Text = regMatch.Groups(1).Value.Trim()
        txtW.Text = regMatch.Groups(2).Value.Trim()
        txtH.Text = regMatch.Groups(3).Value.Trim()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Enum SymbolValidationResult
        Empty
        Valid
        Invalid
    End Enum

    Private Sub LoadSketchedSymbolDefinitionsFromLibrary(symbolLibraryName As String)
        ' Any missing input, unresolved path or absent file returns without touching the combo
        ' boxes.
        If _invApp Is Nothing Then Return

        If String.IsNullOrWhiteSpace(symbolLibraryName) Then Return
        Dim libPath = ResolveSymbolLibraryPath(_invApp, symbolLibraryName)
        If String.IsNullOrWhiteSpace(libPath) OrElse Not File.Exists(libPath) Then Return

        Dim prevSilentOp As Boolean = False
        Dim libDoc As Inventor.Document = Nothing
        Dim alreadyOpen As Boolean = False
        Try
            ' Unikaj czerwonych powiadomień "naprawiania" / "replace references" przy otwieraniu idw.
            Try : prevSilentOp = _invApp.SilentOperation : Catch : End Try
            Try : _invApp.SilentOperation = True : Catch : End Try

            libDoc = New ThisRule_SaveCopyWithDrawing(_invApp).GetOpenDocumentByFullPath(libPath)
            alreadyOpen = libDoc IsNot Nothing
            ' A document found already open is not closed afterwards. Only a document opened here
            ' is closed by Finally.
            If libDoc Is Nothing Then libDoc = OpenDocumentInvisible(libPath)
            Dim drwDoc = TryCast(libDoc, Inventor.DrawingDocument)
            ' The Return still runs Finally, which closes a document opened here that is not a drawing.
            If drwDoc Is Nothing Then Return

            Dim tmp As New List(Of String)
            Try
                ' The collection is indexed from 1. Each name is read in its own Try so one
                ' failing definition is skipped, and the outer Try covers a failing Count.
                For i As Integer = 1 To drwDoc.SketchedSymbolDefinitions.Count
                    Try
                        Dim symName = drwDoc.SketchedSymbolDefinitions(i).Name
                        If Not String.IsNullOrWhiteSpace(symName) Then
                            tmp.Add(symName.Trim())
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try

            ' Duplicates differing only in case are merged, the first occurrence being kept, and
            ' names are sorted case-insensitively. The leading "" entry lets the user choose no
            ' symbol. The same list object is shared by all three combo boxes.
            Dim sorted = tmp.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(s) s, StringComparer.OrdinalIgnoreCase).ToList()
            sorted.Insert(0, "")

            cbInputPart.ItemsSource = sorted
            cbInputAssy.ItemsSource = sorted
            cbInputSheetMetal.ItemsSource = sorted
        Finally
            ' Zamknij plik biblioteki, nie zapisując - tylko odczyt.
            Try
                ' Close(False) discards changes, so the library file is only read.
                If libDoc IsNot Nothing AndAlso Not alreadyOpen Then libDoc.Close(False)
            Catch
            End Try
            Try : _invApp.SilentOperation = prevSilentOp : Catch : End Try
        End Try
    End Sub

    Private Function ResolveSymbolLibraryPath(app As Inventor.Application, libName As String) As String
        If String.IsNullOrWhiteSpace(libName) Then Return Nothing
        Dim ln = libName.Trim()

        ' An existing full path is returned as given, with no check of its extension.
        If File.Exists(ln) Then Return ln

        If Not ln.EndsWith(".idw", StringComparison.OrdinalIgnoreCase) Then ln &= ".idw"

        Dim folder As String = Nothing
        Try
            ' The folder comes from Inventor's file options, and any exception is treated as no
            ' folder.
            folder = app.FileOptions.SymbolLibraryPath
        Catch
            folder = Nothing
        End Try

        If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then Return Nothing

        Dim direct = Path.Combine(folder, ln)
        If File.Exists(direct) Then Return direct

        Try
            ' Searches all subfolders and returns the first match in the order GetFiles gives.
            ' Errors such as denied access fall through to Nothing.
            Dim found = Directory.GetFiles(folder, ln, SearchOption.AllDirectories)
            If found IsNot Nothing AndAlso found.Length > 0 Then Return found(0)
        Catch
        End Try

        Return Nothing
    End Function

    Private Function OpenDocumentInvisible(filePath As String) As Inventor.Document
        Try
            ' Each option is added in its own Try. If OpenWithOptions throws, the plain Open
            ' fallback below runs with visibility False, and an exception from it propagates to
            ' the constructor's Catch.
            Dim opts As Inventor.NameValueMap = _invApp.TransientObjects.CreateNameValueMap()
            Try : opts.Add("OpenVisible", False) : Catch : End Try
            Try : opts.Add("DeferUpdates", True) : Catch : End Try
            Dim libDocTmp = _invApp.Documents.OpenWithOptions(filePath, opts, False)
            Try : libDocTmp.Visible = False : Catch : End Try
            Return libDocTmp
        Catch
            Dim libDocTmp = _invApp.Documents.Open(filePath, False)
            Try : libDocTmp.Visible = False : Catch : End Try
            Return libDocTmp
        End Try
    End Function

End Class
