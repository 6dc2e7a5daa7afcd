Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Content of a "url" library entry, stored as JSON under "urls/&lt;name&gt;.url.json".
''' </summary>
Public Class LibraryUrlResource
    Public Property Url As String
    Public Property Title As String
End Class

''' <summary>
''' Library operations of the ROBO LIBRARY windows on the library chosen in the settings
''' (ROBO_LIBRARY_PATH + ROBO_LIBRARY_FILE_NAME).
''' </summary>
Public Class LibraryManager
    Private ReadOnly invApp As Inventor.Application

    Public Sub New(app As Inventor.Application)
        invApp = app
    End Sub

    ''' <summary>
    ''' Full path of the .mycc file, or "" when no library is chosen.
    ''' </summary>
    Public ReadOnly Property LIBRARY_PATH As String
        Get
            Return LibraryBootstrap.BuildLibraryPath(My.Settings.ROBO_LIBRARY_PATH, My.Settings.ROBO_LIBRARY_FILE_NAME)
        End Get
    End Property

    Public Function IsInventorDocument(filePath As String) As Boolean
        Select Case Path.GetExtension(If(filePath, String.Empty)).TrimStart("."c).ToLowerInvariant()
            Case LibraryItemTypes.Part, LibraryItemTypes.Assembly, LibraryItemTypes.Drawing, LibraryItemTypes.Presentation
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Counts, for the item and every item below it, how often each child path is listed in their
    ''' Children. Each item is walked once, so shared sub-assemblies and cycles are counted once.
    ''' </summary>
    Public Function GetLocalUsageCount(modelPath As String, allItems As List(Of LibraryItem)) As Dictionary(Of String, Integer)
        Dim usage As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(modelPath) OrElse allItems Is Nothing Then Return usage

        Dim byPath = allItems.Where(Function(i) i IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(i.ModelPath)).
                              GroupBy(Function(i) i.ModelPath, StringComparer.OrdinalIgnoreCase).
                              ToDictionary(Function(g) g.Key, Function(g) g.First(), StringComparer.OrdinalIgnoreCase)
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {modelPath}
        Dim queue As New Queue(Of String)()
        queue.Enqueue(modelPath)

        Do While queue.Count > 0
            Dim item As LibraryItem = Nothing
            If Not byPath.TryGetValue(queue.Dequeue(), item) OrElse item.Children Is Nothing Then Continue Do
            For Each child In item.Children.Where(Function(c) Not String.IsNullOrWhiteSpace(c))
                usage(child) = If(usage.ContainsKey(child), usage(child), 0) + 1
                If visited.Add(child) Then queue.Enqueue(child)
            Next
        Loop
        Return usage
    End Function

    ''' <summary>
    ''' Replaces the stored file of an entry with a newer file of the same name.
    ''' </summary>
    Public Sub ModifyInLibrary(modelPath As String, newFilePath As String)
        LibraryRepository.UpdateLibrary(LIBRARY_PATH,
            Sub(ctx)
                Dim item = ctx.FindItem(modelPath)
                If item Is Nothing Then Throw New InvalidOperationException("Nie znaleziono wpisu w bibliotece: " & modelPath)

                ctx.AddOrReplaceFile(newFilePath, item.ModelPath)
                item.DateAdded = File.GetLastWriteTime(newFilePath)
                item.Type = Path.GetExtension(newFilePath).Trim("."c).ToLowerInvariant()
            End Sub)
    End Sub

    ''' <summary>
    ''' Adds a link entry. A name already taken gets a "_2", "_3"... suffix. Returns False when the
    ''' library could not be written (the reason is shown).
    ''' </summary>
    Public Function AddUrlToLibrary(url As String,
                                    title As String,
                                    description As String,
                                    tags As List(Of String),
                                    Optional previewBytes As Byte() = Nothing) As Boolean
        If String.IsNullOrWhiteSpace(url) Then Return False

        Dim baseName As String = If(String.IsNullOrWhiteSpace(title), url, title).Trim()
        For Each c In Path.GetInvalidFileNameChars()
            baseName = baseName.Replace(c, "_"c)
        Next

        Try
            LibraryRepository.UpdateLibrary(LIBRARY_PATH,
                Sub(ctx)
                    Dim name As String = baseName
                    Dim n As Integer = 2
                    While ctx.FindItem("urls/" & name & ".url.json") IsNot Nothing
                        name = baseName & "_" & n.ToString()
                        n += 1
                    End While

                    Dim entryName As String = "urls/" & name & ".url.json"
                    Dim resource As New LibraryUrlResource With {.Url = url.Trim(), .Title = title}
                    ctx.AddOrReplaceBytes(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(resource, Formatting.Indented)), entryName)

                    Dim item As New LibraryItem With {
                        .ModelPath = entryName,
                        .Type = LibraryItemTypes.Url,
                        .DisplayName = title,
                        .Description = If(description, String.Empty),
                        .Tags = If(tags, New List(Of String)()),
                        .DateAdded = DateTime.Now,
                        .IsVisible = True
                    }
                    If previewBytes IsNot Nothing AndAlso previewBytes.Length > 0 Then
                        item.PreviewPath = "previews/" & name & ".png"
                        ctx.AddOrReplaceBytes(previewBytes, item.PreviewPath)
                    End If
                    ctx.Items.Add(item)
                End Sub)
            Return True
        Catch ex As Exception
            MsgBox("Nie udało się dodać linku do biblioteki:" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "ROBO LIBRARY")
            Return False
        End Try
    End Function
End Class
