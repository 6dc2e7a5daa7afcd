''' <summary>
''' These types model file-name clashes between project documents: each group holds the copies of
''' one file name found in different folders, along with each copy's disk details and how well it
''' matches a chosen copy. BuildGroups turns a list of document paths into groups of options and
''' then calls SyncOptionFlags, which sets IsMaster on every selected option and grades every option
''' against the single selected one. SelectedMasterPath and SetPathSelected re-run that sync after
''' each change, but editing SelectedPaths or Options directly does not, so the flags stay stale
''' until SyncOptionFlags is called. CanUseStandardResolve and RequiresAggressiveResolve read the
''' same InternalName comparison to choose a resolve mode. The EventArgs classes carry open, resolve
''' and replace requests outward, and handlers write back success, a message and refreshed groups.
''' </summary>
Public Class ConflictGroup
    Public Property FileName As String = ""
    ''' <summary>
    ''' ConflictCount counts every entry here, including null ones, which every loop below skips.
    ''' </summary>
    Public Property Options As New List(Of ConflictPathOption)()
    ''' <summary>
    ''' Holds the selected full paths and is compared case-insensitively with the invariant culture;
    ''' the first entry is what SelectedMasterPath returns.
    ''' </summary>
    Public Property SelectedPaths As New List(Of String)()

    ''' <summary>
    ''' The getter returns the first selected path or ""; the setter replaces the whole selection
    ''' with one trimmed path, or clears it when given blank input.
    ''' </summary>
    Public Property SelectedMasterPath As String
        Get
            If SelectedPaths Is Nothing OrElse SelectedPaths.Count = 0 Then
                Return ""
            End If

            ' When several paths are selected, the first one is still reported here, even though
            ' IsResolved is then False.
            Return SelectedPaths(0)
        End Get
        Set(value As String)
            If SelectedPaths Is Nothing Then
                SelectedPaths = New List(Of String)()
            End If

            SelectedPaths.Clear()

            If Not String.IsNullOrWhiteSpace(value) Then
                SelectedPaths.Add(value.Trim())
            End If

            SyncOptionFlags()
        End Set
    End Property

    Public ReadOnly Property SelectedCount As Integer
        Get
            If SelectedPaths Is Nothing Then Return 0
            Return SelectedPaths.Count
        End Get
    End Property

    Public ReadOnly Property HasAnySelection As Boolean
        Get
            Return SelectedCount > 0
        End Get
    End Property

    Public ReadOnly Property HasSingleSelection As Boolean
        Get
            Return SelectedCount = 1
        End Get
    End Property

    ''' <summary>
    ''' Exactly one selection counts as resolved, so selecting two copies makes a group unresolved
    ''' again.
    ''' </summary>
    Public ReadOnly Property IsResolved As Boolean
        Get
            Return HasSingleSelection
        End Get
    End Property

    Public ReadOnly Property ConflictCount As Integer
        Get
            If Options Is Nothing Then Return 0
            Return Options.Count
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            ' The red mark appears only with no selection; any selection, including a
            ' multi-selection that is not resolved, shows yellow, e.g. "🟡 part.ipt (3)".
            Dim circleEmoji As String = If(SelectedCount = 0, "🔴", "🟡")
            Return $"{circleEmoji} {FileName} ({ConflictCount})"
        End Get
    End Property

    ''' <summary>
    ''' Adding never duplicates a path (case-insensitive) and removing drops every case variant;
    ''' unlike the SelectedMasterPath setter, the path is not trimmed, so a padded path will not
    ''' match an option's FullPath.
    ''' </summary>
    Public Sub SetPathSelected(fullPath As String, isSelected As Boolean)
        If String.IsNullOrWhiteSpace(fullPath) Then Exit Sub
        If SelectedPaths Is Nothing Then SelectedPaths = New List(Of String)()

        If isSelected Then
            If Not SelectedPaths.Any(Function(p) p.Equals(fullPath, StringComparison.InvariantCultureIgnoreCase)) Then
                SelectedPaths.Add(fullPath)
            End If
        Else
            SelectedPaths.RemoveAll(Function(p) p.Equals(fullPath, StringComparison.InvariantCultureIgnoreCase))
        End If

        SyncOptionFlags()
    End Sub

    Public Function IsPathSelected(fullPath As String) As Boolean
        If String.IsNullOrWhiteSpace(fullPath) Then Return False
        If SelectedPaths Is Nothing Then Return False
        Return SelectedPaths.Any(Function(p) p.Equals(fullPath, StringComparison.InvariantCultureIgnoreCase))
    End Function

    Public Sub SyncOptionFlags()
        If Options Is Nothing Then Exit Sub

        For Each opt In Options
            If opt Is Nothing Then Continue For
            ' Every selected option becomes master, so a multi-selection yields several IsMaster
            ' options.
            opt.IsMaster = IsPathSelected(opt.FullPath)
        Next

        ApplyCompatibilityFlags()
    End Sub

    ''' <summary>
    ''' Returns an option only when exactly one path is selected and some option's FullPath equals
    ''' it; a selected path absent from Options gives Nothing.
    ''' </summary>
    Private Function GetSelectedOption() As ConflictPathOption
        If Options Is Nothing Then Return Nothing
        If SelectedPaths Is Nothing OrElse SelectedPaths.Count <> 1 Then Return Nothing

        Dim selectedPath As String = SelectedPaths(0)
        Return Options.FirstOrDefault(Function(o) o IsNot Nothing AndAlso
                                                  Not String.IsNullOrWhiteSpace(o.FullPath) AndAlso
                                                  o.FullPath.Equals(selectedPath, StringComparison.InvariantCultureIgnoreCase))
    End Function

    ''' <summary>
    ''' A whitespace-only InternalName counts as unreadable, the same as an empty one.
    ''' </summary>
    Private Shared Function HasReadableInternalName(opt As ConflictPathOption) As Boolean
        Return opt IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(opt.InternalName)
    End Function

    Private Shared Function SameInternalName(a As ConflictPathOption, b As ConflictPathOption) As Boolean
        If Not HasReadableInternalName(a) Then Return False
        If Not HasReadableInternalName(b) Then Return False

        Return a.InternalName.Trim().Equals(b.InternalName.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function HasReadableSize(opt As ConflictPathOption) As Boolean
        ' A size of zero is treated as unknown; BuildGroups stores 0 for missing files, so a
        ' genuinely empty file is also treated as unknown.
        Return opt IsNot Nothing AndAlso opt.FileSizeBytes > 0
    End Function

    Private Shared Function SameFileSize(a As ConflictPathOption, b As ConflictPathOption) As Boolean
        If Not HasReadableSize(a) Then Return False
        If Not HasReadableSize(b) Then Return False

        Return a.FileSizeBytes = b.FileSizeBytes
    End Function

    ''' <summary>
    ''' Grades each option against the single selected option by InternalName and size, writing
    ''' CompareLevel and CompatibilityText.
    ''' </summary>
    Private Sub ApplyCompatibilityFlags()
        If Options Is Nothing Then Exit Sub

        Dim selectedOption As ConflictPathOption = GetSelectedOption()

        For Each opt In Options
            If opt Is Nothing Then Continue For

            ' Resetting on each pass keeps a grade from an earlier selection from surviving a
            ' change.
            opt.CompareLevel = "Neutral"
            opt.CompatibilityText = ""

            ' With no single selection, every option is left Neutral with the prompt text.
            If selectedOption Is Nothing Then
                opt.CompatibilityText = "Wybierz wariant"
                Continue For
            End If

            ' Uses reference identity, so a second option object with the same path would be
            ' graded, not marked as chosen.
            If ReferenceEquals(opt, selectedOption) Then
                opt.CompareLevel = "Green"
                opt.CompatibilityText = "Wybrany wariant"
                Continue For
            End If

            Dim sameInternal As Boolean = SameInternalName(opt, selectedOption)
            Dim sameSize As Boolean = SameFileSize(opt, selectedOption)

            Dim hasReadableInternal As Boolean = HasReadableInternalName(opt) AndAlso HasReadableInternalName(selectedOption)
            Dim bothSizesReadable As Boolean = HasReadableSize(opt) AndAlso HasReadableSize(selectedOption)

            ' Branch order matters: a missing name on either side gives Red before sizes are
            ' looked at. With the selected option at "A", 100 bytes: "A"/100 gives Green, "B"/100
            ' gives Orange, "A"/120 gives Red, "B" with size 0 gives Orange (uncertain size), and
            ' "B"/120 gives Red.
            If Not hasReadableInternal Then
                opt.CompareLevel = "Red"
                opt.CompatibilityText = "Brak InternalName"
            ElseIf sameInternal AndAlso sameSize Then
                opt.CompareLevel = "Green"
                opt.CompatibilityText = "InternalName i rozmiar zgodne"
            ElseIf Not sameInternal AndAlso sameSize Then
                opt.CompareLevel = "Orange"
                opt.CompatibilityText = "Inny InternalName, ten sam rozmiar"
            ElseIf sameInternal AndAlso Not sameSize Then
                opt.CompareLevel = "Red"
                opt.CompatibilityText = "Ten sam InternalName, inny rozmiar"
            ElseIf Not bothSizesReadable Then
                opt.CompareLevel = "Orange"
                opt.CompatibilityText = "Niepewny rozmiar"
            Else
                opt.CompareLevel = "Red"
                opt.CompatibilityText = "Inny InternalName i inny rozmiar"
            End If
        Next
    End Sub

    ''' <summary>
    ''' True only when the single selection maps to an option with a readable name and every other
    ''' non-null option has the same trimmed name; sizes are ignored. A group whose only non-null
    ''' option is the selected one passes.
    ''' </summary>
    Public ReadOnly Property CanUseStandardResolve As Boolean
        Get
            If Not HasSingleSelection Then Return False

            Dim selectedOpt As ConflictPathOption = GetSelectedOption()
            If selectedOpt Is Nothing Then Return False
            If Not HasReadableInternalName(selectedOpt) Then Return False
            If Options Is Nothing Then Return False

            For Each opt In Options
                If opt Is Nothing Then Continue For
                If ReferenceEquals(opt, selectedOpt) Then Continue For

                If Not HasReadableInternalName(opt) Then Return False
                If Not SameInternalName(opt, selectedOpt) Then Return False
            Next

            Return True
        End Get
    End Property

    ''' <summary>
    ''' This mirrors CanUseStandardResolve: it returns True exactly where that property fails on a
    ''' name check. Both are False when there is no single selection or the selected path matches no
    ''' option.
    ''' </summary>
    Public ReadOnly Property RequiresAggressiveResolve As Boolean
        Get
            If Not HasSingleSelection Then Return False

            Dim selectedOpt As ConflictPathOption = GetSelectedOption()
            If selectedOpt Is Nothing Then Return False
            ' A selected option with no readable name forces the aggressive mode at once, without
            ' looking at the others.
            If Not HasReadableInternalName(selectedOpt) Then Return True
            If Options Is Nothing Then Return False

            For Each opt In Options
                If opt Is Nothing Then Continue For
                If ReferenceEquals(opt, selectedOpt) Then Continue For

                If Not HasReadableInternalName(opt) Then Return True
                If Not SameInternalName(opt, selectedOpt) Then Return True
            Next

            Return False
        End Get
    End Property

    ''' <summary>
    ''' ROBOCLEANER's conflict check: documents of the project whose file names clash (one name,
    ''' several folders). Each clash becomes a group of its copies, sorted by name; the copy in
    ''' the main assembly's folder is marked. internalNameOf, when given, reads a copy's
    ''' InternalName.
    ''' </summary>
    Public Shared Function BuildGroups(documentPaths As IEnumerable(Of String), mainAssemblyPath As String,
                                       Optional internalNameOf As Func(Of String, String) = Nothing) As List(Of ConflictGroup)
        ' With no main assembly path, mainFolder is "", so an option is marked as in the main
        ' folder only where GetDirectoryName also yields "".
        Dim mainFolder As String = If(String.IsNullOrWhiteSpace(mainAssemblyPath), "", System.IO.Path.GetDirectoryName(mainAssemblyPath))

        ' Blank paths and case-insensitive duplicate paths are dropped before grouping by file
        ' name, so only names with at least two distinct paths form groups, sorted by name.
        Return documentPaths.
            Where(Function(p) Not String.IsNullOrWhiteSpace(p)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            GroupBy(Function(p) System.IO.Path.GetFileName(p), StringComparer.OrdinalIgnoreCase).
            Where(Function(g) g.Count() > 1).
            OrderBy(Function(g) g.Key, StringComparer.OrdinalIgnoreCase).
            Select(Function(g)
                       Dim group As New ConflictGroup With {.FileName = g.Key}
                       For Each p In g
                           ' Missing files get size 0 and no timestamp, which later reads as an
                           ' unknown size and "-" in the text properties.
                           Dim info As New System.IO.FileInfo(p)
                           group.Options.Add(New ConflictPathOption With {
                               .FullPath = p,
                               .ExistsOnDisk = info.Exists,
                               .FileSizeBytes = If(info.Exists, info.Length, 0),
                               .LastWriteTime = If(info.Exists, CType(info.LastWriteTime, DateTime?), Nothing),
                               .IsInMainFolder = String.Equals(System.IO.Path.GetDirectoryName(p), mainFolder, StringComparison.OrdinalIgnoreCase),
                               .InternalName = If(internalNameOf Is Nothing, "", If(internalNameOf(p), ""))})
                       Next
                       ' A new group has no selection, so this only sets every option to Neutral
                       ' with the prompt text.
                       group.SyncOptionFlags()
                       Return group
                   End Function).
            ToList()
    End Function
End Class

''' <summary>
''' Describes one copy in a group; CompareLevel and CompatibilityText are written by ConflictGroup
''' and hold "Neutral", "Green", "Orange" or "Red".
''' </summary>
Public Class ConflictPathOption
    Public Property FullPath As String = ""
    Public Property IsMaster As Boolean = False
    Public Property IsInMainFolder As Boolean = False
    Public Property ExistsOnDisk As Boolean = False

    Public Property FileSizeBytes As Long = 0
    Public Property LastWriteTime As DateTime? = Nothing

    Public Property InternalName As String = ""

    Public Property CompareLevel As String = "Neutral"
    Public Property CompatibilityText As String = ""

    Public ReadOnly Property InternalNameShort As String
        Get
            If String.IsNullOrWhiteSpace(InternalName) Then Return "-"
            Dim txt = InternalName.Trim()
            ' Longer names are cut to eight characters, e.g. "ABCDEFGHIJ" becomes "ABCDEFGH...".
            If txt.Length <= 8 Then Return txt
            Return txt.Substring(0, 8) & "..."
        End Get
    End Property

    Public ReadOnly Property FolderPath As String
        Get
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            Return System.IO.Path.GetDirectoryName(FullPath)
        End Get
    End Property

    Public ReadOnly Property FileName As String
        Get
            If String.IsNullOrWhiteSpace(FullPath) Then Return ""
            Return System.IO.Path.GetFileName(FullPath)
        End Get
    End Property

    Public ReadOnly Property FileSizeText As String
        Get
            ' Shows "-" when the file is missing or its size is zero or negative.
            If Not ExistsOnDisk OrElse FileSizeBytes <= 0 Then Return "-"

            ' For example, 2048 bytes gives 2.0 KB, and 1,572,864 bytes gives 1536 KB, which is
            ' 1024 or more and so shows as 1.5 MB.
            Dim sizeKb As Double = FileSizeBytes / 1024.0

            If sizeKb < 1024 Then
                Return $"{sizeKb:0.0} KB"
            End If

            Dim sizeMb As Double = sizeKb / 1024.0
            Return $"{sizeMb:0.0} MB"
        End Get
    End Property

    Public ReadOnly Property LastWriteTimeText As String
        Get
            If Not LastWriteTime.HasValue Then Return "-"
            Return LastWriteTime.Value.ToString("yyyy-MM-dd HH:mm")
        End Get
    End Property

    Public ReadOnly Property DisplayPath As String
        Get
            ' Both markers can appear together, main-folder first.
            Dim prefix As String = If(IsInMainFolder, "[FOLDER GŁÓWNY] ", "")
            Dim missing As String = If(ExistsOnDisk, "", "[BRAK NA DYSKU] ")
            Return $"{prefix}{missing}{FullPath}"
        End Get
    End Property
End Class

Public Class ConflictResolveRequestedEventArgs
    Inherits EventArgs

    Public ReadOnly Property Mapping As Dictionary(Of String, String)
    Public ReadOnly Property Mode As ConflictResolveAttemptMode

    ''' <summary>
    ''' These start as failure defaults; the handler fills them in for the caller to read after
    ''' raising the event.
    ''' </summary>
    Public Property OperationSucceeded As Boolean = False
    Public Property ConflictsRemain As Boolean = False
    Public Property UpdatedGroups As List(Of ConflictGroup) = Nothing
    Public Property Message As String = ""

    Public Sub New(mapping As Dictionary(Of String, String), mode As ConflictResolveAttemptMode)
        ' A null mapping is replaced by an empty case-insensitive dictionary; a supplied
        ' dictionary is kept with whatever comparer it has.
        _Mapping = If(mapping, New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase))
        _Mode = mode
    End Sub
End Class

Public Class ConflictFileOpenInInventorRequestedEventArgs
    Inherits EventArgs

    Public ReadOnly Property FullPath As String

    Public Property Succeeded As Boolean = False
    Public Property Message As String = ""

    Public Sub New(fullPath As String)
        _FullPath = If(fullPath, "")
    End Sub
End Class

Public Class ConflictGroupOpenInTemporaryIamRequestedEventArgs
    Inherits EventArgs

    Public ReadOnly Property GroupFileName As String
    Public ReadOnly Property FullPaths As List(Of String)

    Public Property Succeeded As Boolean = False
    Public Property Message As String = ""
    Public Property CreatedIamPath As String = ""

    Public Sub New(groupFileName As String, fullPaths As IEnumerable(Of String))
        _GroupFileName = If(groupFileName, "")
        ' Blank and case-insensitive duplicate paths are dropped, but the remaining paths are not
        ' trimmed.
        _FullPaths = If(fullPaths Is Nothing,
                        New List(Of String)(),
                        fullPaths.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).
                                  Distinct(StringComparer.InvariantCultureIgnoreCase).
                                  ToList())
    End Sub
End Class

Public Class ConflictReplaceSelectedVariantRequestedEventArgs
    Inherits EventArgs

    Public ReadOnly Property GroupFileName As String
    Public ReadOnly Property SelectedPath As String
    ''' <summary>
    ''' SelectedPaths can be replaced after construction, while SelectedPath stays fixed at the
    ''' value set by the constructor.
    ''' </summary>
    Public Property SelectedPaths As List(Of String)

    Public Property NewPath As String = ""
    Public Property NewPaths As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)

    Public Property OperationSucceeded As Boolean = False
    Public Property ConflictsRemain As Boolean = False
    Public Property UpdatedGroups As List(Of ConflictGroup) = Nothing
    Public Property Message As String = ""

    ''' <summary>
    ''' SelectedPath keeps the untrimmed input, while the list holds its trimmed form.
    ''' </summary>
    Public Sub New(groupFileName As String, selectedPath As String)
        _GroupFileName = If(groupFileName, "")
        _SelectedPath = If(selectedPath, "")
        Me.SelectedPaths = New List(Of String)()

        If Not String.IsNullOrWhiteSpace(Me.SelectedPath) Then
            Me.SelectedPaths.Add(Me.SelectedPath.Trim())
        End If
    End Sub

    ''' <summary>
    ''' Paths are trimmed and de-duplicated case-insensitively with the first occurrence kept, and
    ''' SelectedPath becomes the first remaining path, or "".
    ''' </summary>
    Public Sub New(selectedPaths As IEnumerable(Of String))
        _GroupFileName = ""
        Me.SelectedPaths = New List(Of String)()

        If selectedPaths IsNot Nothing Then
            For Each p In selectedPaths
                If String.IsNullOrWhiteSpace(p) Then Continue For

                Dim cleanPath = p.Trim()
                If Not Me.SelectedPaths.Any(Function(x) x.Equals(cleanPath, StringComparison.InvariantCultureIgnoreCase)) Then
                    Me.SelectedPaths.Add(cleanPath)
                End If
            Next
        End If

        _SelectedPath = If(Me.SelectedPaths.Count > 0, Me.SelectedPaths(0), "")
    End Sub
End Class
