' LibraryItem holds one library entry: its file paths, type string, tags, visibility and edit
' details are serialized with Newtonsoft.Json, while members marked JsonIgnore are derived or
' exist only for the UI. Display names come from DisplayName, or else from the file name in
' ModelPath. The tag list feeds three per-level grouping keys and a last-tag group. Change
' notifications are raised only by DateAdded, IsSelected, NewFilePath and the TagsString setter;
' auto-properties raise nothing, so bindings to them do not refresh.
Imports System.ComponentModel
Imports System.IO
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Class LibraryItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property ModelPath As String
    Public Property PreviewPath As String
    Public Property DrawingPath As String

    Public Property Type As String

    Private _dateAdded As Date

    Public Property DisplayName As String    ' nowa custom nazwa

    Public Property DateAdded As Date
        Get
            Return _dateAdded
        End Get
        Set(value As Date)
            ' The equality check keeps the event from firing when the same date is assigned again.
            If _dateAdded <> value Then
                _dateAdded = value
                OnPropertyChanged(NameOf(DateAdded))
            End If
        End Set
    End Property

    Public Property Description As String
    Public Property IsVisible As Boolean

    ' Ostatnia zmiana opisu/tagów w oknie biblioteki
    Public Property ModifiedAt As Date?
    Public Property ModifiedBy As String

    ''' <summary>
    ''' The name the browser shows and searches: the display name, else the file name.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Name As String
        Get
            Return FileNameNoExt
        End Get
    End Property

    Public Property Tags As List(Of String)

    Public Property Children As List(Of String)
    Public Property Generator As LibraryGeneratorInfo

    <JsonIgnore>
    Private _isSelected As Boolean

    <JsonIgnore>
    Private _newFilePath As String

    <JsonIgnore>
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If Not (_isSelected = value) Then
                _isSelected = value
                ' This raises the event directly rather than through OnPropertyChanged, with the
                ' same result.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelected)))
            End If
        End Set
    End Property

    <JsonIgnore>
    Public Property NewFilePath As String
        Get
            Return _newFilePath
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between the two
            ' raises no event.
            If _newFilePath <> value Then
                _newFilePath = value
                OnPropertyChanged(NameOf(NewFilePath))
            End If
        End Set
    End Property

    <JsonIgnore>
    Public Property SourcePath As String


    <JsonIgnore>
    Public ReadOnly Property FilePath As String
        Get
            Return ModelPath
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property FileName As String
        Get
            ' Path.GetFileName passes Nothing through, so FileName is Nothing when ModelPath is
            ' unset.
            Return IO.Path.GetFileName(ModelPath)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property FileNameNoExt As String
        Get
            ' With no DisplayName and ModelPath "C:\lib\site.url.json", a url-type item gives
            ' "site", but any other type gives "site.url". "C:\lib\bolt.ipt" gives "bolt".
            If Not String.IsNullOrWhiteSpace(DisplayName) Then
                Return DisplayName
            End If
            If String.IsNullOrWhiteSpace(ModelPath) Then Return String.Empty

            Dim fn = IO.Path.GetFileName(ModelPath)
            If String.Equals(Type, "url", StringComparison.OrdinalIgnoreCase) Then
                If fn.EndsWith(".url.json", StringComparison.OrdinalIgnoreCase) Then
                    Return fn.Substring(0, fn.Length - ".url.json".Length)
                End If
            End If
            Return Path.GetFileNameWithoutExtension(fn)
        End Get
    End Property



    <JsonIgnore>
    Public ReadOnly Property Rodzaj As String
        Get
            If IsVisible Then
                Return "JAWNY"
            Else
                Return "UKRYTY"
            End If
        End Get
    End Property


#Region "Grupowanie po Tags"

    ' Najniższy poziom tags (ostatni niepusty)
    <JsonIgnore>
    Public ReadOnly Property GroupTag As String
        Get
            ' For Tags {"A","B",""} this yields "B", the last non-blank entry. A list of only
            ' blank entries also falls back to the placeholder text.
            If Tags Is Nothing OrElse Tags.Count = 0 Then Return "— bez kategorii —"
            Dim last = Tags.Where(Function(t) Not String.IsNullOrWhiteSpace(t)).LastOrDefault()
            Return If(String.IsNullOrWhiteSpace(last), "— bez kategorii —", last)
        End Get
    End Property


    ' tworzy klucz: "0|" albo "1|NAZWA"
    Private Function BuildKey(level As Integer) As String
        ' Level is 1-based. For Tags {"Bolts"," m8 "}, level 2 gives "1|M8" and level 3 gives
        ' "0|". Upper-casing makes "m8" and "M8" group together, and in a string sort the "0|"
        ' prefix puts untagged keys before tagged ones.
        If Tags Is Nothing OrElse Tags.Count < level Then
            Return "0|" ' brak tagu
        End If

        Dim val = (If(Tags(level - 1), String.Empty)).Trim()
        If val.Length = 0 Then Return "0|"

        Return "1|" & val.ToUpperInvariant()
    End Function

    <JsonIgnore> Public ReadOnly Property Key1 As String
        Get
            Return BuildKey(1)
        End Get
    End Property

    <JsonIgnore> Public ReadOnly Property Key2 As String
        Get
            Return BuildKey(2)
        End Get
    End Property
    <JsonIgnore> Public ReadOnly Property Key3 As String
        Get
            Return BuildKey(3)
        End Get
    End Property

    <JsonIgnore>
    Public Property TagsString As String
        Get
            Return If(Tags Is Nothing, "", String.Join(", ", Tags))
        End Get
        Set(value As String)
            ' "Bolts; M8,, steel " becomes {"Bolts","M8","steel"}, and pieces that are only spaces
            ' are dropped after trimming. Tags is always replaced, so Nothing gives an empty list.
            Dim parts = If(value, String.Empty).Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Tags = parts.
                   Select(Function(t) t.Trim()).
                   Where(Function(t) t.Length > 0).
                   ToList()

            ' Key1–Key3 and GroupTag are computed from Tags, so they are announced here as well.
            ' The events fire even when the tags did not change.
            OnPropertyChanged(NameOf(TagsString))
            OnPropertyChanged(NameOf(Key1))
            OnPropertyChanged(NameOf(Key2))
            OnPropertyChanged(NameOf(Key3))   ' (opcjonalnie, gwarancja spójności)
            OnPropertyChanged(NameOf(GroupTag))
        End Set
    End Property


#End Region

    <JsonIgnore>
    Public ReadOnly Property IsUrl As Boolean
        Get
            ' The match ignores case and uses the same value as LibraryItemTypes.Url; IsGenerator
            ' likewise uses LibraryItemTypes.Generator.
            Return String.Equals(Type, "url", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property IsGenerator As Boolean
        Get
            Return String.Equals(Type, "generator", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Tags is left Nothing here, which is why every tag getter checks for Nothing.
    ''' </summary>
    Public Sub New()
        IsVisible = True
        Children = New List(Of String)()
    End Sub

    ''' <summary>
    ''' When no name is passed, CallerMemberName supplies the caller's name; every call in this
    ''' class passes NameOf explicitly.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional name As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
