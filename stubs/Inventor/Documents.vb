' Stand-in for Autodesk Inventor's API: part, assembly and drawing documents with their iProperties,
' attribute sets and references, written from the add-in's calls. A document lives in memory; Save,
' SaveAs and Close write it to its path in the stand-in's own JSON format (see DocumentStore).
Imports System.IO

Namespace Inventor

    Partial Public Class Document
        Friend App As Application
        Friend NewName As String = ""
        Private _fullFileName As String = ""
        Private _displayName As String

        Public Sub New()
            PropertySets = New PropertySets(Me)
            AttributeSets = New AttributeSets()
            SelectSet = New SelectSet()
            UnitsOfMeasure = New UnitsOfMeasure()
        End Sub

        Friend Shared Function Create(documentType As DocumentTypeEnum) As Document
            Select Case documentType
                Case DocumentTypeEnum.kAssemblyDocumentObject : Return New AssemblyDocument()
                Case DocumentTypeEnum.kDrawingDocumentObject : Return New DrawingDocument()
                Case DocumentTypeEnum.kPartDocumentObject : Return New PartDocument()
                Case Else : Throw New ArgumentException("Unknown document type " & documentType.ToString())
            End Select
        End Function

        ' The application the document is open in.
        Public ReadOnly Property Parent As Application
            Get
                Return App
            End Get
        End Property

        Public Overridable ReadOnly Property DocumentType As DocumentTypeEnum
            Get
                Return DocumentTypeEnum.kUnknownDocumentObject
            End Get
        End Property

        ' Empty until the document has a file.
        Public Property FullFileName As String
            Get
                Return _fullFileName
            End Get
            Set(value As String)
                _fullFileName = If(String.IsNullOrEmpty(value), "", Path.GetFullPath(value))
            End Set
        End Property

        Public ReadOnly Property FullDocumentName As String
            Get
                Return FullFileName
            End Get
        End Property

        ' The file's name, or the name a new document gets, unless one is set.
        Public Property DisplayName As String
            Get
                If Not String.IsNullOrEmpty(_displayName) Then Return _displayName
                If String.IsNullOrEmpty(FullFileName) Then Return NewName
                Return Path.GetFileName(FullFileName)
            End Get
            Set(value As String)
                _displayName = value
            End Set
        End Property

        ' A part's or an assembly's definition; Nothing for a drawing.
        Public ReadOnly Property ComponentDefinition As Object
            Get
                Return Definition
            End Get
        End Property
        Friend Definition As ComponentDefinition

        ' Made with the document and kept in its file, so a copy of the file keeps it.
        Public Property InternalName As String = Guid.NewGuid().ToString("B").ToUpperInvariant()
        ' Files from outside Inventor the document links to; the stand-in links none.
        Public ReadOnly Property ReferencedOLEFileDescriptors As New StubCollection()
        Public ReadOnly Property PropertySets As PropertySets
        Public ReadOnly Property AttributeSets As AttributeSets
        Public ReadOnly Property SelectSet As SelectSet
        Public ReadOnly Property UnitsOfMeasure As UnitsOfMeasure
        ' A new part or assembly has the plain part or assembly subtype; a part whose subtype is
        ' sheet metal gets a sheet metal definition.
        Public Property SubType As String
            Get
                Return _subType
            End Get
            Set(value As String)
                _subType = If(value, "")
                If TypeOf Me Is PartDocument AndAlso String.Equals(_subType, SheetMetalSubType, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not TypeOf Definition Is SheetMetalComponentDefinition Then
                    Dim material = DirectCast(Definition, PartComponentDefinition).Material
                    Definition = New SheetMetalComponentDefinition(Me)
                    DirectCast(Definition, PartComponentDefinition).Material = material
                End If
            End Set
        End Property
        Private _subType As String = ""
        Friend Const SheetMetalSubType As String = "{9C464203-9BAE-11D3-8BAD-0060B0CE6BB4}"
        Friend Const PartSubType As String = "{4D29B490-49B2-11D0-93C3-7E0706000000}"
        Friend Const AssemblySubType As String = "{E60F81E1-49B3-11D0-93C3-7E0706000000}"
        Public Property Dirty As Boolean
        ' Shown in a window (opened or added visible), or open only as another document's reference.
        Public Property Visible As Boolean
        ' The view in the document's window: Application.ActiveView while the document is active.
        Friend Window As View

        Public ReadOnly Property Open As Boolean
            Get
                Return App IsNot Nothing AndAlso App.Documents.Cast(Of Document)().Contains(Me)
            End Get
        End Property

        ' The documents this one uses directly.
        Public Overridable ReadOnly Property ReferencedDocuments As DocumentsEnumerator
            Get
                Return New DocumentsEnumerator(New Document() {})
            End Get
        End Property

        ' The files this one refers to, each once; Nothing in the list stands for no reference.
        Friend Overridable Function ReferencedFilePaths() As List(Of String)
            Return New List(Of String)
        End Function

        ' Every place that refers to the old file refers to the new one afterwards. A part refers to none.
        Friend Overridable Sub RepointReference(oldPath As String, newDocument As Document)
            Throw New InvalidOperationException(DisplayName & " refers to no file " & oldPath)
        End Sub

        ' The document's file and the files it refers to.
        Public ReadOnly Property File As DocumentFile
            Get
                Return New DocumentFile(Me)
            End Get
        End Property

        ' Every document used at any depth, each once.
        Public ReadOnly Property AllReferencedDocuments As DocumentsEnumerator
            Get
                Dim found As New List(Of Document)
                Dim walk As Action(Of Document) = Nothing
                walk = Sub(d)
                           For Each r As Document In d.ReferencedDocuments
                               If r Is Me OrElse found.Contains(r) Then Continue For
                               found.Add(r)
                               walk(r)
                           Next
                       End Sub
                walk(Me)
                Return New DocumentsEnumerator(found)
            End Get
        End Property

        Public Sub Activate()
            If App Is Nothing Then Return
            Visible = True
            App.ActiveDocument = Me
        End Sub

        ' Writes the document, and the changed documents it uses, to their files.
        Public Sub Save()
            If String.IsNullOrEmpty(FullFileName) Then Throw New InvalidOperationException("The document " & DisplayName & " has no file name; use SaveAs.")
            For Each r As Document In AllReferencedDocuments
                If r.Dirty AndAlso Not String.IsNullOrEmpty(r.FullFileName) Then r.WriteFile(r.FullFileName)
            Next
            WriteFile(FullFileName)
        End Sub

        Public Sub Save2(Optional saveDependents As Boolean = True, Optional documentsToSave As Object = Nothing)
            If saveDependents Then Save() Else WriteFile(FullFileName)
        End Sub

        ' A copy leaves the document on its own file; otherwise the document moves to the new one.
        ' An extension of an exchange format (.stp, .step, .pdf, .dxf) writes that format instead.
        Public Sub SaveAs(fileName As String, saveCopyAs As Boolean)
            Dim format = DocumentStore.ExchangeFormat(fileName)
            If format IsNot Nothing Then
                DocumentStore.Translate(Me, format, fileName, Nothing)
                Return
            End If
            If saveCopyAs Then
                DocumentStore.Write(Me, fileName)
            Else
                FullFileName = fileName
                Save()
            End If
        End Sub

        Private Sub WriteFile(fileName As String)
            Dim events = App?.ApplicationEvents
            If events IsNot Nothing AndAlso events.RaiseSaveDocument(Me, EventTimingEnum.kBefore) = HandlingCodeEnum.kEventCanceled Then Return
            DocumentStore.Write(Me, fileName)
            Dirty = False
            events?.RaiseSaveDocument(Me, EventTimingEnum.kAfter)
        End Sub

        ' Closing a changed document that has a file saves it first, as a user answering Yes would,
        ' unless skipSave is True. A document another open one uses stays open, unseen.
        Public Sub Close(Optional skipSave As Boolean = False)
            If Not skipSave AndAlso Dirty AndAlso Not String.IsNullOrEmpty(FullFileName) Then Save()
            If App Is Nothing Then Return
            If App.Documents.IsReferencedByOther(Me) Then
                Visible = False
                If App.ActiveDocument Is Me Then App.ActiveDocument = App.Documents.VisibleDocuments.Cast(Of Document)().LastOrDefault()
            Else
                App.Documents.Unregister(Me)
            End If
        End Sub

        ' An update cuts a part's body again where a hole was changed since it cut it (Features.vb);
        ' nothing else is computed from features here. The part is then up to date.
        Public Sub Update()
            Dim part = TryCast(Me, PartDocument)
            If part Is Nothing Then Return
            For Each h As HoleFeature In DirectCast(part.ComponentDefinition.Features.HoleFeatures, IEnumerable)
                h.Recut()
            Next
            part.RequiresUpdate = False
        End Sub

        Public Function Update2(Optional acceptErrorsAndContinue As Boolean = False) As Boolean
            Update()
            Return True
        End Function

        Public Sub Rebuild()
            Update()
        End Sub

        Public Function Rebuild2(Optional acceptErrorsAndContinue As Boolean = False) As Boolean
            Update()
            Return True
        End Function

        ' An invisible document nothing else uses is closed.
        Public Sub ReleaseReference()
            If App Is Nothing OrElse Visible OrElse App.Documents.IsReferencedByOther(Me) Then Return
            Close(True)
        End Sub

        Public Function CreateHighlightSet() As HighlightSet
            Return New HighlightSet()
        End Function
    End Class

    ' A document's views: the one in its window (made, with its camera, when first asked for).
    Public Class DocumentViews
        Inherits StubObject
        Implements IEnumerable
        Friend Owner As Document

        Private Function Window() As View
            If Owner.Window Is Nothing Then
                Owner.Window = New View() With {.Width = 1280, .Height = 720}
                Owner.Window.SetValue("Camera", New Camera())
            End If
            Return Owner.Window
        End Function

        Public ReadOnly Property Count As Integer = 1

        Default Public ReadOnly Property Item(index As Object) As View
            Get
                If CInt(index) <> 1 Then Throw New ArgumentException("No view " & CStr(index))
                Return Window()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New View() {Window()}.GetEnumerator()
        End Function
    End Class

    Partial Public Class PartDocument
        Public Sub New()
            Definition = New PartComponentDefinition(Me)
            ComponentDefinition.Material = New MaterialAsset() With {.Name = AssetLibrary.Materials(0), .DisplayName = AssetLibrary.Materials(0)}
            ' The part's own materials: its first, and those copied into it (MaterialAsset.CopyTo).
            SetValue("MaterialAssets", New StubCollection({ComponentDefinition.Material}))
            SubType = PartSubType
            SetValue("Views", New DocumentViews() With {.Owner = Me})
            SetValue("ModelingSettings", New ModelingSettings())
        End Sub

        Public Overrides ReadOnly Property DocumentType As DocumentTypeEnum
            Get
                Return DocumentTypeEnum.kPartDocumentObject
            End Get
        End Property

        Public Shadows ReadOnly Property ComponentDefinition As PartComponentDefinition
            Get
                Return DirectCast(Definition, PartComponentDefinition)
            End Get
        End Property
    End Class

    ' The document's modeling settings (Document Settings, Modeling tab); a part or assembly keeps them in its file.
    Public Class ModelingSettings
        Inherits StubObject
        Public Property AdaptivelyUsedInAssembly As Boolean
    End Class

    Partial Public Class AssemblyDocument
        Public Sub New()
            Definition = New AssemblyComponentDefinition(Me)
            SubType = AssemblySubType
            SetValue("ModelingSettings", New ModelingSettings())
        End Sub

        Public Overrides ReadOnly Property DocumentType As DocumentTypeEnum
            Get
                Return DocumentTypeEnum.kAssemblyDocumentObject
            End Get
        End Property

        Public Shadows ReadOnly Property ComponentDefinition As AssemblyComponentDefinition
            Get
                Return DirectCast(Definition, AssemblyComponentDefinition)
            End Get
        End Property

        Public Overrides ReadOnly Property ReferencedDocuments As DocumentsEnumerator
            Get
                Return New DocumentsEnumerator(ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence)() _
                    .Select(Function(o) o.ReferencedDocument).Where(Function(d) d IsNot Nothing).Distinct().ToList())
            End Get
        End Property
    End Class

    Partial Public Class AssemblyDocument
        Friend Overrides Function ReferencedFilePaths() As List(Of String)
            Return ComponentDefinition.Occurrences.Cast(Of ComponentOccurrence)().Select(Function(o) If(o.ReferencedDocument?.FullFileName, o.FileName)) _
                .Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        End Function

        Friend Overrides Sub RepointReference(oldPath As String, newDocument As Document)
            For Each o As ComponentOccurrence In ComponentDefinition.Occurrences
                If String.Equals(If(o.ReferencedDocument?.FullFileName, o.FileName), oldPath, StringComparison.OrdinalIgnoreCase) Then
                    o.ReferencedDocument = newDocument
                    o.FileName = newDocument.FullFileName
                End If
            Next
            Dirty = True
        End Sub
    End Class

    Partial Public Class DrawingDocument
        Friend Overrides Function ReferencedFilePaths() As List(Of String)
            Return Sheets.Cast(Of Sheet)().SelectMany(Function(s) s.DrawingViews.Cast(Of DrawingView)()) _
                .Select(Function(v) If(v.ReferencedDocument?.FullFileName, "")).Where(Function(p) p <> "") _
                .Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        End Function

        Friend Overrides Sub RepointReference(oldPath As String, newDocument As Document)
            For Each v In Sheets.Cast(Of Sheet)().SelectMany(Function(s) s.DrawingViews.Cast(Of DrawingView)())
                If v.ReferencedDocument IsNot Nothing AndAlso String.Equals(v.ReferencedDocument.FullFileName, oldPath, StringComparison.OrdinalIgnoreCase) Then
                    Dim was = v.ModelEdges()
                    v.ReferencedDocument = newDocument
                    v.Reproject(was)
                End If
            Next
            Dirty = True
        End Sub

        Public Sub New()
            Sheets = New Sheets(Me)
            TitleBlockDefinitions = New TitleBlockDefinitions() With {.Owner = Me}
            SketchedSymbolDefinitions = New SketchedSymbolDefinitions() With {.Owner = Me}
            ' A new drawing has its first sheet.
            Sheets.Add()
        End Sub

        Public Overrides ReadOnly Property DocumentType As DocumentTypeEnum
            Get
                Return DocumentTypeEnum.kDrawingDocumentObject
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
        Public ReadOnly Property TitleBlockDefinitions As TitleBlockDefinitions
        Public ReadOnly Property SketchedSymbolDefinitions As SketchedSymbolDefinitions

        ' The first sheet unless another is activated; a drawing always has one.
        Public ReadOnly Property ActiveSheet As Sheet
            Get
                If Sheets.Count = 0 Then Sheets.Add()
                If _activeSheet Is Nothing OrElse Not Sheets.Cast(Of Sheet)().Contains(_activeSheet) Then _activeSheet = Sheets(1)
                Return _activeSheet
            End Get
        End Property
        Friend _activeSheet As Sheet

        Public Overrides ReadOnly Property ReferencedDocuments As DocumentsEnumerator
            Get
                Return New DocumentsEnumerator(Sheets.Cast(Of Sheet)().SelectMany(Function(s) s.DrawingViews.Cast(Of DrawingView)()) _
                    .Select(Function(v) v.ReferencedDocument).Where(Function(d) d IsNot Nothing).Distinct().ToList())
            End Get
        End Property
    End Class

    Public Class DocumentFile
        Inherits StubObject
        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public ReadOnly Property FullFileName As String
            Get
                Return _doc.FullFileName
            End Get
        End Property

        Public ReadOnly Property ReferencedFileDescriptors As FileDescriptorsEnumerator
            Get
                Return New FileDescriptorsEnumerator(_doc.ReferencedFilePaths().Select(Function(p) New FileDescriptor(_doc, p)).ToList())
            End Get
        End Property
    End Class

    ' One file a document refers to.
    Partial Public Class FileDescriptor
        Private ReadOnly _owner As Document

        Friend Sub New(owner As Document, fullFileName As String)
            _owner = owner
            Me.FullFileName = fullFileName
        End Sub

        Public ReadOnly Property FullFileName As String

        ' The document the file holds, opened as a reference where it is not open.
        Public ReadOnly Property DocumentDescriptor As DocumentDescriptor
            Get
                Return New DocumentDescriptor(FullFileName, If(IO.File.Exists(FullFileName), _owner.App?.Documents.Reference(FullFileName), Nothing), _owner)
            End Get
        End Property

        Public ReadOnly Property ReferenceMissing As Boolean
            Get
                Return Not IO.File.Exists(FullFileName)
            End Get
        End Property

        ' The owner refers to the new file everywhere it referred to this one.
        Public Sub ReplaceReference(fullFileName As String)
            Dim app = _owner.App
            Dim doc = If(app IsNot Nothing, app.Documents.Reference(fullFileName), Nothing)
            If doc Is Nothing Then Throw New FileNotFoundException("File not found: " & fullFileName, fullFileName)
            _owner.RepointReference(Me.FullFileName, doc)
        End Sub
    End Class

    Partial Public Class FileDescriptorsEnumerator
        Public Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As FileDescriptor
            Get
                Return DirectCast(MyBase.Item(index), FileDescriptor)
            End Get
        End Property
    End Class

    ' iProperties: the sets by name; each document starts with the two sets the add-in reads.
    Partial Public Class PropertySets
        Friend ReadOnly Owner As Document

        Friend Sub New(owner As Document)
            Me.Owner = owner
            Dim tracking = AddSet("Design Tracking Properties")
            For Each n In {"Part Number", "Description", "Stock Number", "Material", "Creation Time"}
                tracking.AddNew(n, If(n = "Creation Time", CObj(DateTime.Now), ""))
            Next
            AddSet("Inventor User Defined Properties")
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As PropertySet
            Get
                Return DirectCast(MyBase.Item(index), PropertySet)
            End Get
        End Property

        Friend Function AddSet(name As String) As PropertySet
            Dim s = Items.Cast(Of PropertySet)().FirstOrDefault(Function(p) p.Name = name)
            If s Is Nothing Then
                s = New PropertySet(Owner) With {.Name = name}
                Items.Add(s)
            End If
            Return s
        End Function

        Public Function Add(name As String, Optional internalName As Object = Nothing) As PropertySet
            Return AddSet(name)
        End Function
    End Class

    Partial Public Class PropertySet
        Private ReadOnly _owner As Document

        Friend Sub New(owner As Document)
            _owner = owner
        End Sub

        Public Property Name As String = ""

        ' By name; a name not in the set throws.
        Default Public Shadows ReadOnly Property Item(index As Object) As [Property]
            Get
                Return DirectCast(MyBase.Item(index), [Property])
            End Get
        End Property

        Public Function Add(propValue As Object, Optional name As Object = Nothing, Optional propId As Object = Nothing) As [Property]
            Dim n = CStr(name)
            If Items.Cast(Of [Property])().Any(Function(x) String.Equals(x.Name, n, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("The property " & n & " exists already.")
            End If
            Dim p = AddNew(n, propValue)
            If _owner IsNot Nothing Then _owner.Dirty = True
            Return p
        End Function

        Friend Function AddNew(name As String, value As Object) As [Property]
            Dim p As New [Property](_owner) With {.Name = name}
            p.SetQuietly(value)
            Items.Add(p)
            Return p
        End Function

        Friend Function GetOrAdd(name As String) As [Property]
            Return If(Items.Cast(Of [Property])().FirstOrDefault(Function(p) p.Name = name), AddNew(name, ""))
        End Function
    End Class

    Partial Public Class [Property]
        Private ReadOnly _owner As Document
        Private _value As Object

        Friend Sub New(owner As Document)
            _owner = owner
        End Sub

        Public Property Name As String = ""

        Public ReadOnly Property DisplayName As String
            Get
                Return Name
            End Get
        End Property

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(v As Object)
                _value = v
                If _owner IsNot Nothing Then _owner.Dirty = True
            End Set
        End Property

        Friend Sub SetQuietly(v As Object)
            _value = v
        End Sub

        Public Sub Delete()
            Dim s = _owner?.PropertySets.Cast(Of PropertySet)().FirstOrDefault(Function(ps) ps.Cast(Of [Property])().Contains(Me))
            If s Is Nothing Then Return
            s.RemoveItem(Me)
            _owner.Dirty = True
        End Sub
    End Class

    Partial Public Class AttributeSets
        Default Public Shadows ReadOnly Property Item(index As Object) As AttributeSet
            Get
                Return DirectCast(MyBase.Item(index), AttributeSet)
            End Get
        End Property

        Public Function NameIsUsed(name As String) As Boolean
            Return Items.Cast(Of AttributeSet)().Any(Function(s) s.Name = name)
        End Function

        Public Function Add(name As String, Optional copyWithOwner As Boolean = False) As AttributeSet
            If NameIsUsed(name) Then Throw New ArgumentException("The attribute set " & name & " exists already.")
            Dim s As New AttributeSet() With {.Name = name, .Owner = Me}
            Items.Add(s)
            Return s
        End Function

        ' Kept in memory only; the document's file never holds it.
        Public Function AddTransient(name As String, Optional copyWithOwner As Boolean = False) As AttributeSet
            Dim s = Add(name, copyWithOwner)
            s.Transient = True
            Return s
        End Function
    End Class

    ' Attributes by name: each is a name and a value.
    Partial Public Class AttributeSet
        Implements IEnumerable
        Friend Owner As AttributeSets
        Public Property Name As String = ""
        Public Property Transient As Boolean
        Friend ReadOnly Values As New Dictionary(Of String, Object)

        Public ReadOnly Property Count As Integer
            Get
                Return Values.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Values.Keys.Select(Function(n) New [Attribute](Me, n)).ToList().GetEnumerator()
        End Function

        ' The set leaves its owner, attributes and all.
        Public Sub Delete()
            Owner?.RemoveItem(Me)
        End Sub

        Public Function NameIsUsed(name As String) As Boolean
            Return Values.ContainsKey(name)
        End Function

        Public Function Add(name As String, valueType As Object, value As Object) As [Attribute]
            If Values.ContainsKey(name) Then Throw New ArgumentException("The attribute " & name & " exists already.")
            Values(name) = value
            Return New [Attribute](Me, name)
        End Function

        Public Function Item(name As String) As [Attribute]
            If Not Values.ContainsKey(name) Then Throw New ArgumentException("No attribute " & name)
            Return New [Attribute](Me, name)
        End Function
    End Class

    Public Class [Attribute]
        Inherits StubObject
        Private ReadOnly _set As AttributeSet

        Friend Sub New(owner As AttributeSet, name As String)
            _set = owner
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public Property Value As Object
            Get
                Return _set.Values(Name)
            End Get
            Set(v As Object)
                _set.Values(Name) = v
            End Set
        End Property

        Public Sub Delete()
            _set.Values.Remove(Name)
        End Sub
    End Class

    ' An occurrence's own attributes, kept in its assembly's file.
    Partial Public Class ComponentOccurrence
        Public ReadOnly Property AttributeSets As New AttributeSets()
    End Class

    ' What is selected in the document's window; a host or a test selects.
    Partial Public Class SelectSet
        Public Sub [Select](entity As Object)
            If Not Items.Contains(entity) Then Items.Add(entity)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class
End Namespace
