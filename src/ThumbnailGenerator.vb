Imports Inventor
Imports System.Drawing
Imports System.IO

''' <summary>
''' Miniatury dokumentów Inventora jako bajty PNG, w ThumbnailsDict (klucz: pełna ścieżka).
''' </summary>
Public Class ThumbnailGenerator
    ''' <summary>
    ''' Side length in pixels of the square that both document thumbnails and the placeholder are
    ''' drawn into.
    ''' </summary>
    Private Const ROZMIAR As Integer = 180
    Private ReadOnly _app As Inventor.Application

    ''' <summary>
    ''' Keys compare without regard to case, so paths that differ only in letter case share one
    ''' entry.
    ''' </summary>
    Public ReadOnly Property ThumbnailsDict As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)

    Public Sub New(app As Inventor.Application)
        _app = app
    End Sub

    ''' <summary>
    ''' Dokumenty nie wczytane są otwierane bez okna (i zamykane), a miniatura czekana do 1 s.
    ''' nadpiszIstniejace: False zostawia miniatury już obecne w ThumbnailsDict.
    ''' </summary>
    Public Sub GenerateThumbnailsV2(app As Inventor.Application, documents As IEnumerable(Of String), rootPath As String,
                                    reportProgress As Action(Of Integer), reportStatus As Action(Of String),
                                    progressStart As Integer, progressEnd As Integer, nadpiszIstniejace As Boolean)
        ' This mode opens documents that are not loaded and waits for their thumbnails. It never
        ' substitutes a placeholder.
        WczytajMiniatury(app, documents, reportProgress, reportStatus, progressStart, progressEnd, nadpiszIstniejace, False, True)
        RoboLog.LogThumbnail("Wygenerowano miniatury dla: " & rootPath & " (" & ThumbnailsDict.Count & ")")
    End Sub

    ''' <summary>
    ''' Tylko dokumenty już wczytane w Inventorze, bez czekania. uzyjPlaceholdera: brakująca
    ''' miniatura dostaje obraz zastępczy.
    ''' </summary>
    Public Sub ReadThumbnailsFast(app As Inventor.Application, documents As IEnumerable(Of String), rootPath As String,
                                  reportProgress As Action(Of Integer), reportStatus As Action(Of String),
                                  progressStart As Integer, progressEnd As Integer, nadpiszIstniejace As Boolean, uzyjPlaceholdera As Boolean)
        WczytajMiniatury(app, documents, reportProgress, reportStatus, progressStart, progressEnd, nadpiszIstniejace, uzyjPlaceholdera, False)
        RoboLog.LogThumbnail("Odczytano miniatury dla: " & rootPath & " (" & ThumbnailsDict.Count & ")")
    End Sub

    Public Sub LoadExistingThumbnailsToDictionary(app As Inventor.Application, documents As IEnumerable(Of String))
        ' This reads only from documents already loaded, tries each once, reports no progress, and
        ' fills only missing entries. Failures leave nothing behind.
        WczytajMiniatury(app, documents, Nothing, Nothing, 0, 100, False, False, False)
    End Sub

    ''' <summary>
    ''' Po zmianie nazw plików: miniatura starej ścieżki jest też pod nową (staraSciezka → nowa).
    ''' </summary>
    Public Sub UpdateThumbnailKeys(newPaths As Dictionary(Of String, String), documents As IEnumerable(Of String))
        If newPaths Is Nothing Then Return
        For Each oldPath In documents.ToList()
            Dim newPath As String = Nothing
            Dim bytes As Byte() = Nothing
            ' A pair is copied only when the mapping is non-blank and a thumbnail exists under the
            ' old path. The old key is left in place, so both paths then point to the same bytes.
            If newPaths.TryGetValue(oldPath, newPath) AndAlso Not String.IsNullOrWhiteSpace(newPath) AndAlso ThumbnailsDict.TryGetValue(oldPath, bytes) Then
                ThumbnailsDict(newPath) = bytes
            End If
        Next
    End Sub

    Private Sub WczytajMiniatury(app As Inventor.Application, documents As IEnumerable(Of String),
                                 reportProgress As Action(Of Integer), reportStatus As Action(Of String),
                                 progressStart As Integer, progressEnd As Integer,
                                 nadpiszIstniejace As Boolean, uzyjPlaceholdera As Boolean, otwierajDokumenty As Boolean)
        ' Duplicates are removed case-insensitively, matching the dictionary's comparer, so one
        ' file is never processed twice.
        Dim lista = documents.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        For i As Integer = 0 To lista.Count - 1
            Dim sciezka = lista(i)
            reportStatus?.Invoke("Miniatura: " & Path.GetFileName(sciezka))
            ' Progress is reported before the skip check, so skipped items still advance the bar.
            ' For example, with start 10, end 50 and 4 paths, the values are 20, 30, 40 and 50. An
            ' empty list never enters the loop, so there is no division by zero.
            reportProgress?.Invoke(progressStart + CInt((progressEnd - progressStart) * (i + 1) / lista.Count))
            If Not nadpiszIstniejace AndAlso ThumbnailsDict.ContainsKey(sciezka) Then Continue For

            Dim bytes As Byte() = Nothing
            ' A failure on one document is logged and the loop moves on to the next path.
            Try
                bytes = MiniaturaDokumentu(app, sciezka, otwierajDokumenty)
            Catch ex As Exception
                RoboLog.LogThumbnail("Błąd miniatury " & sciezka & ": " & ex.Message)
            End Try
            ' Without a placeholder, a failed or missing thumbnail leaves any existing entry for
            ' that path unchanged.
            If bytes Is Nothing AndAlso uzyjPlaceholdera Then bytes = GetPlaceholderImageBytes()
            If bytes IsNot Nothing Then ThumbnailsDict(sciezka) = bytes
        Next
    End Sub

    Private Function MiniaturaDokumentu(app As Inventor.Application, sciezka As String, otwierajDokumenty As Boolean) As Byte()
        Dim doc As Document = Nothing
        For Each d As Document In app.Documents
            ' The first loaded document whose full file name matches, ignoring case, is used.
            If String.Equals(d.FullFileName, sciezka, StringComparison.OrdinalIgnoreCase) Then doc = d : Exit For
        Next
        ' A loaded document is read with a 1000 ms wait only in opening mode. With 0 the polling
        ' loop reads once and exits immediately.
        If doc IsNot Nothing Then Return ReadThumbnailWhenAvailableV2(doc, ROZMIAR, If(otwierajDokumenty, 1000, 0))
        ' In fast mode, or when the file does not exist on disk, an unloaded document yields
        ' Nothing instead of being opened.
        If Not otwierajDokumenty OrElse Not IO.File.Exists(sciezka) Then Return Nothing

        doc = app.Documents.Open(sciezka, False)
        Try
            Return ReadThumbnailWhenAvailableV2(doc, ROZMIAR, 1000)
        Finally
            ' This runs in Finally, so a document opened here is closed even when reading throws.
            ' True closes it without saving.
            doc.Close(True)
        End Try
    End Function

    ''' <summary>
    ''' Czeka (do timeoutMs) aż dokument ma miniaturę; PNG wpisany w kwadrat size × size albo Nothing.
    ''' </summary>
    Public Function ReadThumbnailWhenAvailableV2(doc As Document, size As Integer, timeoutMs As Integer) As Byte()
        ' The thumbnail is polled every 50 ms until it appears or the timeout passes. With 1000 ms
        ' that is about 20 reads.
        Dim watch = Stopwatch.StartNew()
        Dim pic As Object = Nothing
        Do
            Try
                ' The property is read through late binding. Any exception counts as "not yet
                ' available", not as an error.
                pic = CObj(doc).Thumbnail
            Catch
                pic = Nothing
            End Try
            If pic IsNot Nothing OrElse watch.ElapsedMilliseconds >= timeoutMs Then Exit Do
            System.Threading.Thread.Sleep(50)
        Loop
        If pic Is Nothing Then Return Nothing

        ' The converted image is disposed once DoPng has drawn it into its own bitmap.
        Using img As Image = New AxHostConverter().GetImageFromIPictureDisp(pic)
            Return DoPng(img, size, size)
        End Using
    End Function

    Public Function GetWindowsFileTypeIconBytes(filePath As String, width As Integer, height As Integer) As Byte()
        Using ico As Icon = Icon.ExtractAssociatedIcon(filePath)
            If ico Is Nothing Then Return Nothing
            Using bmp = ico.ToBitmap()
                ' The icon is scaled into width × height the same way as document thumbnails.
                Return DoPng(bmp, width, height)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Szary kwadrat z napisem "BRAK PODGLĄDU".
    ''' </summary>
    Public Function GetPlaceholderImageBytes() As Byte()
        Using bmp As New Bitmap(ROZMIAR, ROZMIAR)
            Using g = Graphics.FromImage(bmp)
                g.Clear(System.Drawing.Color.FromArgb(235, 235, 235))
                ' The border uses ROZMIAR - 1 so its right and bottom edges stay inside the
                ' bitmap.
                g.DrawRectangle(Pens.Silver, 0, 0, ROZMIAR - 1, ROZMIAR - 1)
                Using f As New Font("Segoe UI", 10, FontStyle.Bold), fmt As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    g.DrawString("BRAK PODGLĄDU", f, Brushes.Gray, New RectangleF(0, 0, ROZMIAR, ROZMIAR), fmt)
                End Using
            End Using
            Using ms As New MemoryStream()
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ' Obraz wpisany (z zachowaniem proporcji) w środek przezroczystego prostokąta width × height.
    Private Shared Function DoPng(img As Image, width As Integer, height As Integer) As Byte()
        ' The smaller ratio wins, so the whole image fits and small images are enlarged. For
        ' example, 360×240 into 180×180 gives min(0.5, 0.75) = 0.5, which draws 180×120.
        Dim skala As Double = Math.Min(width / img.Width, height / img.Height)
        Dim w = CInt(img.Width * skala), h = CInt(img.Height * skala)
        Using bmp As New Bitmap(width, height)
            Using g = Graphics.FromImage(bmp)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                ' Integer division centres the image. In the 180×120 case it is drawn at (0, 30),
                ' and any odd leftover pixel falls to the right or bottom.
                g.DrawImage(img, (width - w) \ 2, (height - h) \ 2, w, h)
            End Using
            Using ms As New MemoryStream()
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Using
    End Function
End Class
