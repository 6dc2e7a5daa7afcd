' Converts fastener bindings between editable row objects and the tab-separated text kept in
' application settings. It also captures Content Center family tables into a JSON snapshot store.
' Kind and screw-profile text, in Polish or English and with or without diacritics, is folded to
' fixed codes by the shared NormalizeToken. The row setters use those codes to keep the screw-only
' usage flags in step with kind and profile. ParseBindingList and FormatBindingList read and write
' the same column order, and SaveBindingList writes the list, captures snapshots, then saves the
' settings.
Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public NotInheritable Class FastenerBindingHelpers

    ''' <summary>
    ''' Private so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Maps a kind alias to one of six fixed codes after NormalizeToken folds case, separators and
    ''' Polish letters; e.g. " Wkładka-Gwintowana " becomes "wkladkagwintowana" and returns
    ''' "Insert". Unknown text comes back trimmed but otherwise unchanged, so a kind outside the
    ''' list survives a save and reload as typed.
    ''' </summary>
    Public Shared Function NormalizeKindCode(raw As String) As String
        Dim t = NormalizeToken(raw)
        Select Case t
            Case "screw", "sruba" : Return "Screw"
            Case "insert", "wkladka", "wkladkagwintowana", "gwintowawkladka", "threadinsert" : Return "Insert"
            Case "dowel", "kolek" : Return "Dowel"
            Case "pin" : Return "Pin"
            Case "nut", "nakretka" : Return "Nut"
            Case "washer", "podkladka" : Return "Washer"
            Case Else : Return (If(raw, "")).Trim()
        End Select
    End Function

    ''' <summary>
    ''' Normalizes first so an alias such as "sruba" or "SCREW" gets the same label as "Screw"; text
    ''' that is not a known kind is returned as passed, untrimmed, and null becomes "".
    ''' </summary>
    Public Shared Function GetKindDisplayName(code As String) As String
        Dim c = NormalizeKindCode(code)
        Select Case c
            Case "Screw" : Return "Śruba"
            Case "Insert" : Return "Wkładka"
            Case "Dowel" : Return "Kołek"
            Case "Pin" : Return "Pin"
            Case "Nut" : Return "Nakrętka"
            Case "Washer" : Return "Podkładka"
            Case Else : Return If(code, "")
        End Select
    End Function

    ''' <summary>
    ''' Same scheme as NormalizeKindCode, applied to the five screw head profiles.
    ''' </summary>
    Public Shared Function NormalizeScrewProfileCode(raw As String) As String
        Dim t = NormalizeToken(raw)
        Select Case t
            ' Input that folds to nothing, such as null, spaces or " - ", yields "" rather than
            ' the trimmed raw text, so the row sees no profile.
            Case "", Nothing : Return ""
            Case "srubaimbusowa", "imbusowa", "imbus", "sockethead" : Return "SocketHead"
            Case "srubastozkowa", "stozkowa", "stozek", "countersunk" : Return "Countersunk"
            Case "sruba6katna", "srubaszesciokatna", "6katna", "szesciokatna", "hexhead" : Return "HexHead"
            Case "srubapasowana", "pasowana", "shoulder", "shoulderscrew" : Return "Shoulder"
            Case "wkret", "wkretbezlba", "setscrew", "grubscrew" : Return "SetScrew"
            Case Else : Return (If(raw, "")).Trim()
        End Select
    End Function

    ''' <summary>
    ''' Unknown profiles fall back to the passed text, as in GetKindDisplayName.
    ''' </summary>
    Public Shared Function GetScrewProfileDisplayName(code As String) As String
        Dim c = NormalizeScrewProfileCode(code)
        Select Case c
            Case "SocketHead" : Return "Śruba imbusowa"
            Case "Countersunk" : Return "Śruba stożkowa"
            Case "HexHead" : Return "Śruba 6-kątna"
            Case "Shoulder" : Return "Śruba pasowana"
            Case "SetScrew" : Return "Wkręt"
            Case Else : Return If(code, "")
        End Select
    End Function

    ''' <summary>
    ''' Reads My.Settings.FastenerBindingList: one tab-separated line per binding, in the full layout
    ''' (12+ columns, screw rows with usage flags and head profile) or the two older, shorter ones.
    ''' </summary>
    Public Shared Function ParseBindingList(raw As String) As List(Of FastenerBindingRow)
        Dim rows As New List(Of FastenerBindingRow)()
        ' Splitting on CRLF before LF keeps Windows line ends from leaving stray carriage returns;
        ' empty lines are dropped by the split and whitespace-only ones by the check below.
        For Each line In If(raw, "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If String.IsNullOrWhiteSpace(line) Then Continue For
            Dim p = line.Split(New String() {vbTab}, StringSplitOptions.None)
            ' Returns "" for any column past the end of the line, so shorter layouts fill the
            ' remaining properties with empty text instead of throwing.
            Dim part = Function(i As Integer) If(i < p.Length, p(i).Trim(), "")
            ' Reads a yes/no cell written as 0/1, true/false, tak/nie or yes/no; an empty, missing
            ' or unrecognized cell gives the default d.
            Dim flag = Function(i As Integer, d As Boolean)
                           Select Case part(i).ToLowerInvariant()
                               Case "1", "true", "tak", "yes" : Return True
                               Case "0", "false", "nie", "no" : Return False
                               Case Else : Return d
                           End Select
                       End Function
            ' Kind is set first through its setter, which normalizes the code and, for non-screw
            ' kinds, clears the profile and all four usage flags.
            Dim row As New FastenerBindingRow With {.Kind = part(0), .DisplayName = part(1), .LibraryName = part(2),
                .LibraryFilePath = part(3), .FamilyDisplayName = part(4), .FamilyFullPath = part(5)}
            ' Ten or more columns means the layout with the family internal name and content
            ' identifier at 6 and 7; a shorter line, e.g. eight columns, has the two iMate names
            ' at 6 and 7 instead.
            If p.Length >= 10 Then
                row.FamilyInternalName = part(6)
                row.FamilyContentIdentifier = part(7)
                row.InsertiMateName = part(8)
                row.SeatiMateName = part(9)
            Else
                row.InsertiMateName = part(6)
                row.SeatiMateName = part(7)
            End If
            ' Column names and the screw options exist only from twelve columns on; for a
            ' non-screw row the flags stay at the false values the Kind setter left.
            If p.Length >= 12 Then
                row.PrimaryColumnName = part(10)
                row.LengthColumnName = part(11)
                If row.IsScrewKind Then
                    ' In a screw line of exactly twelve columns every flag cell is missing, so the
                    ' flags come out true, true, true, false.
                    row.UsageNoCounterbore = flag(12, True)
                    row.UsageImbus = flag(13, True)
                    row.UsageStozek = flag(14, True)
                    row.UsageFitted = flag(15, False)
                    ' Assigned after the flags, so a recognized profile makes
                    ' ApplyUsageFromScrewProfile overwrite the four flags just read; an unknown or
                    ' empty profile leaves them as parsed.
                    row.ScrewProfile = part(16)
                End If
            End If
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Writes the rows in the full 17-column layout that ParseBindingList and ROBO HOLE read.
    ''' </summary>
    Public Shared Function FormatBindingList(rows As IEnumerable(Of FastenerBindingRow)) As String
        ' Tabs and line breaks inside a value become spaces, so every row stays on one line and
        ' keeps its column positions when parsed back.
        Dim clean = Function(v As String) If(v, "").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        Dim bit = Function(b As Boolean) If(b, "1", "0")
        ' Null rows are skipped; every other row gets all 17 fields (16 tabs), including flags for
        ' non-screw kinds, which the parser ignores for those rows.
        Return String.Join(vbCrLf, rows.Where(Function(r) r IsNot Nothing).Select(Function(r) String.Join(vbTab, {
            clean(r.Kind), clean(r.DisplayName), clean(r.LibraryName), clean(r.LibraryFilePath), clean(r.FamilyDisplayName),
            clean(r.FamilyFullPath), clean(r.FamilyInternalName), clean(r.FamilyContentIdentifier), clean(r.InsertiMateName),
            clean(r.SeatiMateName), clean(r.PrimaryColumnName), clean(r.LengthColumnName), bit(r.UsageNoCounterbore),
            bit(r.UsageImbus), bit(r.UsageStozek), bit(r.UsageFitted), clean(r.ScrewProfile)})))
    End Function

    ''' <summary>
    ''' The binding editor's OK: the rows become My.Settings.FastenerBindingList, their families'
    ''' tables are captured and the settings saved.
    ''' </summary>
    Public Shared Sub SaveBindingList(app As Inventor.Application, rows As IEnumerable(Of FastenerBindingRow))
        ' The list is written before the capture and the settings saved only after it, so both
        ' values are persisted by one Save call.
        My.Settings.FastenerBindingList = FastenerBindingHelpers.FormatBindingList(rows)
        FastenerBindingHelpers.CaptureFamilySnapshots(app, rows)
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Writes My.Settings.FastenerFamilySnapshotsJson for the rows: the table of each bound family
    ''' (its columns, and each row's cells as invariant text by column) as ROBO HOLE finds the family
    ''' in Inventor's Content Center, under ROBO HOLE's snapshot key. A family not found keeps the
    ''' snapshot it had.
    ''' </summary>
    Public Shared Sub CaptureFamilySnapshots(app As Inventor.Application, rows As IEnumerable(Of FastenerBindingRow))
        ' An empty or null setting deserializes to Nothing, in which case a fresh store is
        ' started.
        Dim store = If(JsonConvert.DeserializeObject(Of FastenerFamilySnapshotStore)(If(My.Settings.FastenerFamilySnapshotsJson, "")), New FastenerFamilySnapshotStore())
        For Each b In rows
            Dim fam = ThisRule_ROBOHOLE.FindJoinContentFamily(app, b)
            If fam Is Nothing Then Continue For
            ' Library fields come from the row, while display name, internal name and content
            ' identifier come from the family found now; CapturedUtc uses the round-trip "o"
            ' format.
            Dim snap As New FastenerFamilySnapshotDto With {.SnapshotKey = ThisRule_ROBOHOLE.BuildJoinFamilySnapshotKey(b),
                .LibraryName = b.LibraryName, .LibraryFilePath = b.LibraryFilePath, .FamilyDisplayName = CStr(fam.DisplayName),
                .FamilyFullPath = b.FamilyFullPath, .FamilyInternalName = CStr(fam.InternalName),
                .FamilyContentIdentifier = CStr(fam.ContentIdentifier), .CapturedUtc = DateTime.UtcNow.ToString("o")}
            ' The family's column and row collections are indexed from 1, so the loops run from 1
            ' to Count inclusive.
            For i = 1 To CInt(fam.TableColumns.Count)
                snap.Columns.Add(New FastenerFamilyColumnSnapshotDto With {.ColumnIndex = i, .InternalName = CStr(fam.TableColumns(i).InternalName)})
            Next
            For r = 1 To CInt(fam.TableRows.Count)
                Dim row As New FastenerFamilyRowSnapshotDto With {.RowIndex = r}
                For Each c In snap.Columns
                    ' Cells are keyed by column internal name and converted with the invariant
                    ' culture, so a value such as 2.5 is stored as "2.5" whatever the user's
                    ' locale.
                    row.Values(c.InternalName) = Convert.ToString(fam.TableRows(r).GetCellValue(c.InternalName), CultureInfo.InvariantCulture)
                Next
                snap.Rows.Add(row)
            Next
            snap.CapturedColumnCount = snap.Columns.Count
            snap.CapturedRowCount = snap.Rows.Count
            ' Replacing by key, compared case-insensitively, keeps at most one snapshot per key;
            ' two rows with the same key leave the later row's snapshot.
            store.Families.RemoveAll(Function(f) String.Equals(f.SnapshotKey, snap.SnapshotKey, StringComparison.OrdinalIgnoreCase))
            store.Families.Add(snap)
        Next
        ' Only the in-memory setting is set here; writing it to disk is left to the caller's
        ' My.Settings.Save, as in SaveBindingList.
        My.Settings.FastenerFamilySnapshotsJson = JsonConvert.SerializeObject(store)
    End Sub

    ''' <summary>
    ''' Trims, lowercases invariantly, removes spaces, underscores, hyphens and dots, then maps the
    ''' nine Polish diacritic letters to plain ones. Lowercasing comes first, so "Ś" becomes "ś" and
    ''' then "s"; e.g. "Śruba_Imbusowa" gives "srubaimbusowa".
    ''' </summary>
    Private Shared Function NormalizeToken(s As String) As String
        Dim t = (If(s, "")).Trim().ToLowerInvariant()
        t = t.Replace(" ", "").Replace("_", "").Replace("-", "").Replace(".", "")
        t = t.Replace("ą"c, "a"c).Replace("ć"c, "c"c).Replace("ę"c, "e"c).Replace("ł"c, "l"c).Replace("ń"c, "n"c).Replace("ó"c, "o"c).Replace("ś"c, "s"c).Replace("ź"c, "z"c).Replace("ż"c, "z"c)
        Return t
    End Function
End Class

''' <summary>
''' Property holder with no logic; its fields mirror the library and family fields a
''' FastenerBindingRow stores.
''' </summary>
Public Class ContentCenterFamilyPickItem
    Public Property LibraryName As String
    Public Property DisplayName As String
    Public Property InternalName As String
    Public Property ContentIdentifier As String
    Public Property CategoryPath As String
    Public Property FullPath As String
End Class

''' <summary>
''' A family table column offered for the primary and length column of a binding.
''' </summary>
Public Class FastenerBindingColumnOption
    Public Property Name As String
    Public Property DisplayName As String
End Class

''' <summary>
''' Code-and-label pair with no behaviour of its own.
''' </summary>
Public Class FastenerKindUiOption
    Public Property Code As String      ' Screw/Insert/Nut/Washer/...
    Public Property DisplayName As String
End Class

''' <summary>
''' Setters normalize kind and profile, skip unchanged values, and raise PropertyChanged for the
''' property and for each read-only property derived from it.
''' </summary>
Public Class FastenerBindingRow
    Implements INotifyPropertyChanged

    Private _kind As String = ""
    Public Property Kind As String
        Get
            Return _kind
        End Get
        Set(value As String)
            Dim v = FastenerBindingHelpers.NormalizeKindCode(value)
            ' Compared after normalization and case-insensitively, so setting "sruba" when the
            ' kind is already "Screw" raises nothing.
            If String.Equals(_kind, v, StringComparison.OrdinalIgnoreCase) Then Exit Property
            _kind = v
            OnPropertyChanged(NameOf(Kind))
            ' The derived properties read _kind, so each is notified explicitly, or bound views
            ' would keep showing old values.
            OnPropertyChanged(NameOf(KindDisplayName))
            OnPropertyChanged(NameOf(IsScrewKind))
            OnPropertyChanged(NameOf(CanSelectScrewProfile))
            OnPropertyChanged(NameOf(ScrewProfileDisplayName))

            ' Non-screw kinds carry no profile or usage flags; switching e.g. from Screw to Nut
            ' clears the profile and sets all four flags false.
            If Not IsScrewKind Then
                If Not String.IsNullOrWhiteSpace(_screwProfile) Then
                    _screwProfile = ""
                    OnPropertyChanged(NameOf(ScrewProfile))
                    OnPropertyChanged(NameOf(ScrewProfileDisplayName))
                End If
                SetUsageFlags(noCounterbore:=False, imbus:=False, stozek:=False, fitted:=False)
            ElseIf Not String.IsNullOrWhiteSpace(_screwProfile) Then
                ApplyUsageFromScrewProfile()
            End If
        End Set
    End Property
    Public ReadOnly Property KindDisplayName As String
        Get
            Return FastenerBindingHelpers.GetKindDisplayName(_kind)
        End Get
    End Property


    Public ReadOnly Property IsScrewKind As Boolean
        Get
            Return String.Equals(_kind, "Screw", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Same value as IsScrewKind, and notified together with it from the Kind setter.
    ''' </summary>
    Public ReadOnly Property CanSelectScrewProfile As Boolean
        Get
            Return IsScrewKind
        End Get
    End Property

    Private _screwProfile As String = ""
    Public Property ScrewProfile As String
        Get
            Return _screwProfile
        End Get
        Set(value As String)
            Dim v = FastenerBindingHelpers.NormalizeScrewProfileCode(value)
            If String.Equals(_screwProfile, v, StringComparison.OrdinalIgnoreCase) Then Exit Property
            _screwProfile = v
            OnPropertyChanged(NameOf(ScrewProfile))
            OnPropertyChanged(NameOf(ScrewProfileDisplayName))
            ' Flags follow the profile only for screws; on another kind the profile is stored but
            ' the flags are untouched.
            If IsScrewKind Then ApplyUsageFromScrewProfile()
        End Set
    End Property
    Public ReadOnly Property ScrewProfileDisplayName As String
        Get
            Return FastenerBindingHelpers.GetScrewProfileDisplayName(_screwProfile)
        End Get
    End Property

    Private _displayName As String = ""
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(value As String)
            ' VB string equality treats Nothing and "" as equal, so assigning Nothing over the
            ' empty default raises nothing and keeps "". The plain setters below follow the same
            ' pattern.
            If _displayName = value Then Exit Property
            _displayName = value
            OnPropertyChanged(NameOf(DisplayName))
        End Set
    End Property

    Private _libraryName As String = ""
    Public Property LibraryName As String
        Get
            Return _libraryName
        End Get
        Set(value As String)
            If _libraryName = value Then Exit Property
            _libraryName = value
            OnPropertyChanged(NameOf(LibraryName))
        End Set
    End Property

    Private _libraryFilePath As String = ""
    Public Property LibraryFilePath As String
        Get
            Return _libraryFilePath
        End Get
        Set(value As String)
            If _libraryFilePath = value Then Exit Property
            _libraryFilePath = value
            OnPropertyChanged(NameOf(LibraryFilePath))
        End Set
    End Property

    Private _familyDisplayName As String = ""
    Public Property FamilyDisplayName As String
        Get
            Return _familyDisplayName
        End Get
        Set(value As String)
            If _familyDisplayName = value Then Exit Property
            _familyDisplayName = value
            OnPropertyChanged(NameOf(FamilyDisplayName))
            ' Also raised because HasFamilySelection depends on this value and on FamilyFullPath.
            OnPropertyChanged(NameOf(HasFamilySelection))
        End Set
    End Property

    Private _familyFullPath As String = ""
    Public Property FamilyFullPath As String
        Get
            Return _familyFullPath
        End Get
        Set(value As String)
            If _familyFullPath = value Then Exit Property
            _familyFullPath = value
            OnPropertyChanged(NameOf(FamilyFullPath))
            OnPropertyChanged(NameOf(HasFamilySelection))
        End Set
    End Property

    Private _familyInternalName As String = ""
    Public Property FamilyInternalName As String
        Get
            Return _familyInternalName
        End Get
        Set(value As String)
            If _familyInternalName = value Then Exit Property
            _familyInternalName = value
            OnPropertyChanged(NameOf(FamilyInternalName))
        End Set
    End Property

    Private _familyContentIdentifier As String = ""
    Public Property FamilyContentIdentifier As String
        Get
            Return _familyContentIdentifier
        End Get
        Set(value As String)
            If _familyContentIdentifier = value Then Exit Property
            _familyContentIdentifier = value
            OnPropertyChanged(NameOf(FamilyContentIdentifier))
        End Set
    End Property

    Private _insertiMateName As String = ""
    Public Property InsertiMateName As String
        Get
            Return _insertiMateName
        End Get
        Set(value As String)
            If _insertiMateName = value Then Exit Property
            _insertiMateName = value
            OnPropertyChanged(NameOf(InsertiMateName))
        End Set
    End Property

    Private _seatiMateName As String = ""
    Public Property SeatiMateName As String
        Get
            Return _seatiMateName
        End Get
        Set(value As String)
            If _seatiMateName = value Then Exit Property
            _seatiMateName = value
            OnPropertyChanged(NameOf(SeatiMateName))
        End Set
    End Property

    Private _primaryColumnName As String = ""
    Public Property PrimaryColumnName As String
        Get
            Return _primaryColumnName
        End Get
        Set(value As String)
            If _primaryColumnName = value Then Exit Property
            _primaryColumnName = value
            OnPropertyChanged(NameOf(PrimaryColumnName))
        End Set
    End Property

    Private _lengthColumnName As String = ""
    Public Property LengthColumnName As String
        Get
            Return _lengthColumnName
        End Get
        Set(value As String)
            If _lengthColumnName = value Then Exit Property
            _lengthColumnName = value
            OnPropertyChanged(NameOf(LengthColumnName))
        End Set
    End Property

    Private _usageNoCounterbore As Boolean = False
    Public Property UsageNoCounterbore As Boolean
        Get
            Return _usageNoCounterbore
        End Get
        Set(value As Boolean)
            If _usageNoCounterbore = value Then Exit Property
            _usageNoCounterbore = value
            OnPropertyChanged(NameOf(UsageNoCounterbore))
        End Set
    End Property

    Private _usageImbus As Boolean = False
    Public Property UsageImbus As Boolean
        Get
            Return _usageImbus
        End Get
        Set(value As Boolean)
            If _usageImbus = value Then Exit Property
            _usageImbus = value
            OnPropertyChanged(NameOf(UsageImbus))
        End Set
    End Property

    Private _usageStozek As Boolean = False
    Public Property UsageStozek As Boolean
        Get
            Return _usageStozek
        End Get
        Set(value As Boolean)
            If _usageStozek = value Then Exit Property
            _usageStozek = value
            OnPropertyChanged(NameOf(UsageStozek))
        End Set
    End Property

    Private _usageFitted As Boolean = False
    Public Property UsageFitted As Boolean
        Get
            Return _usageFitted
        End Get
        Set(value As Boolean)
            If _usageFitted = value Then Exit Property
            _usageFitted = value
            OnPropertyChanged(NameOf(UsageFitted))
        End Set
    End Property

    Private _availableIMateNames As New ObservableCollection(Of String)()
    Public Property AvailableIMateNames As ObservableCollection(Of String)
        Get
            Return _availableIMateNames
        End Get
        Set(value As ObservableCollection(Of String))
            ' Null is replaced by an empty collection so bindings always get a list; the event is
            ' raised even when the same collection is assigned again.
            _availableIMateNames = If(value, New ObservableCollection(Of String)())
            OnPropertyChanged(NameOf(AvailableIMateNames))
        End Set
    End Property

    Private _availableColumnOptions As New ObservableCollection(Of FastenerBindingColumnOption)()
    Public Property AvailableColumnOptions As ObservableCollection(Of FastenerBindingColumnOption)
        Get
            Return _availableColumnOptions
        End Get
        Set(value As ObservableCollection(Of FastenerBindingColumnOption))
            _availableColumnOptions = If(value, New ObservableCollection(Of FastenerBindingColumnOption)())
            OnPropertyChanged(NameOf(AvailableColumnOptions))
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Each caller in this class passes the name explicitly; CallerMemberName fills it only when
    ''' the method is called from a property setter without an argument.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public ReadOnly Property HasFamilySelection As Boolean
        Get
            ' True only when both the family display name and full path hold non-blank text.
            Return Not String.IsNullOrWhiteSpace(FamilyDisplayName) AndAlso Not String.IsNullOrWhiteSpace(FamilyFullPath)
        End Get
    End Property

    ''' <summary>
    ''' Re-normalizes the stored profile and sets the four flags from a fixed table, e.g. "Shoulder"
    ''' sets no-counterbore, imbus and fitted true and stozek false; an unknown profile changes
    ''' nothing.
    ''' </summary>
    Private Sub ApplyUsageFromScrewProfile()
        Select Case FastenerBindingHelpers.NormalizeScrewProfileCode(_screwProfile)
            Case "SocketHead"
                SetUsageFlags(noCounterbore:=True, imbus:=True, stozek:=False, fitted:=False)
            Case "Countersunk"
                SetUsageFlags(noCounterbore:=False, imbus:=False, stozek:=True, fitted:=False)
            Case "HexHead"
                SetUsageFlags(noCounterbore:=True, imbus:=False, stozek:=False, fitted:=False)
            Case "Shoulder"
                SetUsageFlags(noCounterbore:=True, imbus:=True, stozek:=False, fitted:=True)
            Case "SetScrew"
                SetUsageFlags(noCounterbore:=True, imbus:=False, stozek:=False, fitted:=False)
        End Select
    End Sub

    ''' <summary>
    ''' Writes the backing fields directly and raises PropertyChanged only for flags whose value
    ''' actually changes.
    ''' </summary>
    Private Sub SetUsageFlags(noCounterbore As Boolean, imbus As Boolean, stozek As Boolean, fitted As Boolean)
        If _usageNoCounterbore <> noCounterbore Then
            _usageNoCounterbore = noCounterbore
            OnPropertyChanged(NameOf(UsageNoCounterbore))
        End If
        If _usageImbus <> imbus Then
            _usageImbus = imbus
            OnPropertyChanged(NameOf(UsageImbus))
        End If
        If _usageStozek <> stozek Then
            _usageStozek = stozek
            OnPropertyChanged(NameOf(UsageStozek))
        End If
        If _usageFitted <> fitted Then
            _usageFitted = fitted
            OnPropertyChanged(NameOf(UsageFitted))
        End If
    End Sub
End Class
