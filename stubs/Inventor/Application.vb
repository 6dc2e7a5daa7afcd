' Stand-in for Autodesk Inventor's API: the application object and what hangs from it (documents,
' transient objects, the project manager, events, add-ins), written from the add-in's calls.
' A host or a test makes one with New Application() and hands it to the add-in.
Imports System.IO

Namespace Inventor

    Partial Public Class Application
        Public Sub New()
            Documents = New Documents(Me)
            TransientGeometry = New TransientGeometry()
            TransientObjects = New TransientObjects()
            CommandManager = New CommandManager(Me)
            UserInterfaceManager = New UserInterfaceManager(Me)
            DesignProjectManager = New DesignProjectManager() With {.App = Me}
            ApplicationEvents = New ApplicationEvents()
            ApplicationAddIns = New ApplicationAddIns(Me)
            FileOptions = New FileOptions()
            TransactionManager = New TransactionManager()
            FileManager = New FileManager(Me)
            DisplayOptions = New DisplayOptions()
        End Sub

        Public ReadOnly Property Documents As Documents
        Public ReadOnly Property TransientGeometry As TransientGeometry
        Public ReadOnly Property TransientObjects As TransientObjects
        Public ReadOnly Property CommandManager As CommandManager
        Public ReadOnly Property UserInterfaceManager As UserInterfaceManager
        Public ReadOnly Property DesignProjectManager As DesignProjectManager
        Public ReadOnly Property ApplicationEvents As ApplicationEvents
        Public ReadOnly Property ApplicationAddIns As ApplicationAddIns
        Public ReadOnly Property FileOptions As FileOptions
        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property FileManager As FileManager

        ' The asset libraries loaded: the active project's material library.
        Public ReadOnly Property AssetLibraries As StubCollection
            Get
                Return New StubCollection({DesignProjectManager.ActiveDesignProject.ActiveMaterialLibrary})
            End Get
        End Property

        ' No frame window exists here.
        Public Property MainFrameHWND As Integer
        Public Property SilentOperation As Boolean
        Public Property ScreenUpdating As Boolean = True
        Public Property StatusBarText As String = ""
        ' The Autodesk account the user signed in with (Sign In on the title bar); "" while nobody is.
        Public ReadOnly Property LoginUserId As String
            Get
                Return _loginUserId
            End Get
        End Property
        Private _loginUserId As String = ""
        Public Sub SignIn(userId As String)
            _loginUserId = userId
        End Sub

        ' The document last added, opened or activated; Nothing once every visible one is closed.
        ' Another document's window becoming active makes its view the active view (OnActivateView).
        Public Property ActiveDocument As Document
            Get
                Return _activeDocument
            End Get
            Set(value As Document)
                Dim switched = value IsNot Nothing AndAlso value IsNot _activeDocument
                _activeDocument = value
                _activeEditDocument = _activeDocument
                If switched Then ApplicationEvents.RaiseActivateView(ActiveView, EventTimingEnum.kAfter)
            End Set
        End Property
        Private _activeDocument As Document

        ' The document being edited in place; the active document unless set otherwise.
        Public Property ActiveEditDocument As Document
            Get
                Return If(_activeEditDocument, _activeDocument)
            End Get
            Set(value As Document)
                _activeEditDocument = value
            End Set
        End Property
        Private _activeEditDocument As Document
    End Class

    ' The open documents, visible or opened only as references of others.
    Public Class Documents
        Inherits StubCollection

        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As Document
            Get
                Return DirectCast(MyBase.Item(index), Document)
            End Get
        End Property

        ' A new document of the given type; a template path, when it names a stand-in file, gives
        ' its content. The new document has no file until it is saved.
        Public Function Add(documentType As DocumentTypeEnum, Optional templateFileName As String = "", Optional createVisible As Boolean = True) As Document
            Dim doc As Document = Document.Create(documentType)
            doc.App = _app
            If Not String.IsNullOrEmpty(templateFileName) AndAlso File.Exists(templateFileName) Then
                DocumentStore.Load(doc, templateFileName)
            End If
            _newCount(documentType) = If(_newCount.ContainsKey(documentType), _newCount(documentType), 0) + 1
            doc.FullFileName = ""
            doc.NewName = NewNameStem(documentType) & _newCount(documentType)
            doc.Dirty = True
            Register(doc, createVisible)
            Return doc
        End Function
        Private ReadOnly _newCount As New Dictionary(Of DocumentTypeEnum, Integer)

        Private Shared Function NewNameStem(t As DocumentTypeEnum) As String
            Select Case t
                Case DocumentTypeEnum.kAssemblyDocumentObject : Return "Assembly"
                Case DocumentTypeEnum.kDrawingDocumentObject : Return "Drawing"
                Case Else : Return "Part"
            End Select
        End Function

        ' Opens the stand-in's file at the path (or returns the document already open from it).
        Public Function Open(fullDocumentName As String, Optional openVisible As Boolean = True) As Document
            Dim doc = FindOpen(fullDocumentName)
            If doc Is Nothing Then
                If Not File.Exists(fullDocumentName) Then Throw New FileNotFoundException("File not found: " & fullDocumentName, fullDocumentName)
                doc = Document.Create(DocumentStore.TypeOfFile(fullDocumentName))
                doc.App = _app
                doc.FullFileName = Path.GetFullPath(fullDocumentName)
                Register(doc, openVisible)
                Try
                    DocumentStore.Load(doc, fullDocumentName)
                Catch
                    Unregister(doc)
                    Throw
                End Try
                doc.Dirty = False
            ElseIf openVisible AndAlso Not doc.Visible Then
                doc.Visible = True
                _app.ActiveDocument = doc
            ElseIf openVisible Then
                _app.ActiveDocument = doc
            End If
            Return doc
        End Function

        ' Options are taken as given; the stand-in file holds one representation only.
        Public Function OpenWithOptions(fullDocumentName As String, options As Object, Optional openVisible As Boolean = True) As Document
            Return Open(fullDocumentName, openVisible)
        End Function

        Public Function ItemByName(fullDocumentName As String) As Document
            Dim doc = FindOpen(fullDocumentName)
            If doc Is Nothing Then Throw New ArgumentException("No open document " & fullDocumentName)
            Return doc
        End Function

        Public ReadOnly Property VisibleDocuments As DocumentsEnumerator
            Get
                Return New DocumentsEnumerator(Items.Cast(Of Document)().Where(Function(d) d.Visible))
            End Get
        End Property

        ' True closes only the hidden documents no other open document references.
        Public Sub CloseAll(Optional unreferencedOnly As Boolean = False)
            For Each doc In Items.Cast(Of Document)().ToList()
                If unreferencedOnly AndAlso (doc.Visible OrElse IsReferencedByOther(doc)) Then Continue For
                If Items.Contains(doc) Then doc.Close(True)
            Next
        End Sub

        Friend Function FindOpen(fullDocumentName As String) As Document
            If String.IsNullOrEmpty(fullDocumentName) Then Return Nothing
            Dim full = Path.GetFullPath(fullDocumentName)
            Return Items.Cast(Of Document)().FirstOrDefault(Function(d) String.Equals(d.FullFileName, full, StringComparison.OrdinalIgnoreCase))
        End Function

        ' The open document from the path, or that file opened invisibly; Nothing when there is no such file.
        Friend Function Reference(fullDocumentName As String) As Document
            Dim doc = FindOpen(fullDocumentName)
            If doc IsNot Nothing OrElse Not File.Exists(fullDocumentName) Then Return doc
            Return Open(fullDocumentName, False)
        End Function

        Friend Function IsReferencedByOther(doc As Document) As Boolean
            Return Items.Cast(Of Document)().Any(Function(d) d IsNot doc AndAlso d.ReferencedDocuments.Cast(Of Document)().Contains(doc))
        End Function

        Private Sub Register(doc As Document, visible As Boolean)
            doc.Visible = visible
            Items.Add(doc)
            If visible Then _app.ActiveDocument = doc
        End Sub

        Friend Sub Unregister(doc As Document)
            Items.Remove(doc)
            If _app.ActiveDocument Is doc Then
                _app.ActiveDocument = Items.Cast(Of Document)().LastOrDefault(Function(d) d.Visible)
            End If
            ' Documents open only as its references go with it.
            For Each ref In doc.ReferencedDocuments.Cast(Of Document)().ToList()
                If Not ref.Visible AndAlso Items.Contains(ref) AndAlso Not IsReferencedByOther(ref) Then ref.Close(True)
            Next
        End Sub
    End Class

    Public Class DocumentsEnumerator
        Inherits StubCollection

        Public Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As Document
            Get
                Return DirectCast(MyBase.Item(index), Document)
            End Get
        End Property
    End Class

    ' Transactions name a group of changes. Nothing is recorded to undo: Abort only ends one.
    Partial Public Class TransactionManager
        Private ReadOnly _open As New Stack(Of Transaction)
        Private _nextId As Integer

        Public ReadOnly Property CurrentTransaction As Transaction
            Get
                Return If(_open.Count > 0, _open.Peek(), Nothing)
            End Get
        End Property

        Public Function StartTransaction(document As _Document, displayName As String) As Transaction
            _nextId += 1
            Dim t As New Transaction(Me) With {.DisplayName = displayName, .Id = _nextId, .Document = document}
            _open.Push(t)
            Return t
        End Function

        Friend Sub Finish(t As Transaction, state As TransactionStateEnum)
            If t.State <> TransactionStateEnum.kUncommittedState Then Throw New InvalidOperationException("The transaction " & t.DisplayName & " has ended already.")
            t.State = state
            ' A transaction ends the ones started inside it.
            While _open.Count > 0
                Dim top = _open.Pop()
                If top Is t Then Exit While
                top.State = state
            End While
        End Sub
    End Class

    Partial Public Class Transaction
        Private ReadOnly _manager As TransactionManager

        Public Sub New()
        End Sub

        Friend Sub New(manager As TransactionManager)
            _manager = manager
        End Sub

        Public Property DisplayName As String = ""
        Public Property Id As Integer
        Public Property Document As _Document
        ' Uncommitted while open, done when ended, undone when aborted.
        Public Property State As TransactionStateEnum = TransactionStateEnum.kUncommittedState

        Public Sub [End]()
            _manager?.Finish(Me, TransactionStateEnum.kDoneState)
        End Sub

        Public Sub Abort()
            _manager?.Finish(Me, TransactionStateEnum.kUndoneState)
        End Sub
    End Class

    Public Class FileManager
        Inherits StubObject
        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        ' The standard template of the type in the templates folder (FileOptions.TemplatesPath).
        Public Function GetTemplateFile(documentType As DocumentTypeEnum, Optional systemOfMeasure As Object = Nothing,
                                        Optional draftingStandard As Object = Nothing, Optional documentSubType As Object = Nothing) As String
            Dim ext As String
            Select Case documentType
                Case DocumentTypeEnum.kAssemblyDocumentObject : ext = ".iam"
                Case DocumentTypeEnum.kDrawingDocumentObject : ext = ".idw"
                Case Else : ext = ".ipt"
            End Select
            Return Path.Combine(_app.FileOptions.TemplatesPath, "Standard" & ext)
        End Function
    End Class

    Public Class FileOptions
        Inherits StubObject
        Public Property TemplatesPath As String = ""
        Public Property SymbolLibraryPath As String = ""
        Public Property DesignDataPath As String = ""
    End Class

    ' The projects Inventor knows; the active one gives the workspace. It starts with a project
    ' that has no file; an .ipj is added with DesignProjects.AddExisting and activated.
    Partial Public Class DesignProjectManager
        Friend App As Application

        Public Sub New()
            ActiveDesignProject = New DesignProject() With {.Manager = Me}
            DesignProjects = New DesignProjects(Me)
            DesignProjects.AddItem(ActiveDesignProject)
        End Sub

        Public Property ActiveDesignProject As DesignProject
        Public ReadOnly Property DesignProjects As DesignProjects

        ' The file name looked for beside the source document, then in the workspace.
        Public Function ResolveFile(sourcePath As String, fileName As String) As String
            Dim candidates As New List(Of String)
            If Path.IsPathRooted(fileName) Then candidates.Add(fileName)
            If Not String.IsNullOrEmpty(sourcePath) Then candidates.Add(Path.Combine(Path.GetDirectoryName(sourcePath), fileName))
            If Not String.IsNullOrEmpty(ActiveDesignProject.WorkspacePath) Then candidates.Add(Path.Combine(ActiveDesignProject.WorkspacePath, fileName))
            Return candidates.FirstOrDefault(Function(c) File.Exists(c))
        End Function
    End Class

    ' A project read from its .ipj: named after the file; its workspace is the Path under Workspace,
    ' and its Content Center library folder the ContentCenterLibraryPath, each taken from the file's
    ' folder when relative.
    Partial Public Class DesignProject
        Friend Manager As DesignProjectManager
        Friend ContentCenterLibraryPath As String = ""
        Public Property Name As String = ""
        Public Property FullFileName As String = ""
        Public Property WorkspacePath As String = ""
        Public Property ActiveMaterialLibrary As AssetLibrary = AssetLibrary.MaterialLibrary()

        ' Inventor switches projects only while no document is open.
        Public Sub Activate(Optional setAsDefault As Boolean = True)
            If Manager.App IsNot Nothing AndAlso Manager.App.Documents.Count > 0 Then
                Throw New InvalidOperationException("The project " & Name & " cannot be activated while documents are open.")
            End If
            Manager.ActiveDesignProject = Me
        End Sub

        ' Takes the project off the list; the active one cannot be removed.
        Public Sub Remove()
            If Manager.ActiveDesignProject Is Me Then Throw New InvalidOperationException("The active project " & Name & " cannot be removed.")
            Manager.DesignProjects.RemoveItem(Me)
        End Sub
    End Class

    ' Inventor's material library and its materials; a new part has the first.
    Partial Public Class AssetLibrary
        Friend Shared ReadOnly Materials As String() = {"Ogólny", "Stal", "Stal nierdzewna", "Aluminium 6061", "S235", "S355", "C45"}

        Friend Shared Function MaterialLibrary() As AssetLibrary
            Dim l As New AssetLibrary() With {.Name = "InventorMaterialLibrary", .DisplayName = "Inventor Material Library"}
            l.SetValue("MaterialAssets", New StubCollection(Materials.Select(Function(n) New MaterialAsset() With {.Name = n, .DisplayName = n})))
            Return l
        End Function
    End Class

    Public Class DesignProjects
        Inherits StubCollection
        Private ReadOnly _manager As DesignProjectManager

        Friend Sub New(manager As DesignProjectManager)
            _manager = manager
        End Sub

        Default Public Shadows ReadOnly Property Item(index As Object) As DesignProject
            Get
                Return DirectCast(MyBase.Item(index), DesignProject)
            End Get
        End Property

        ' The project of the .ipj, read from it; a file added before gives its project again.
        Public Function AddExisting(fullFileName As String) As DesignProject
            Dim full = Path.GetFullPath(fullFileName)
            Dim known = Items.Cast(Of DesignProject)().FirstOrDefault(Function(p) String.Equals(p.FullFileName, full, StringComparison.OrdinalIgnoreCase))
            If known IsNot Nothing Then Return known
            Dim ipj = Xml.Linq.XDocument.Load(full)
            Dim workspace = ipj.Descendants().Where(Function(e) e.Name.LocalName = "Workspace") _
                .SelectMany(Function(w) w.Elements().Where(Function(e) e.Name.LocalName = "Path")).Select(Function(e) e.Value).FirstOrDefault()
            Dim library = ipj.Descendants().Where(Function(e) e.Name.LocalName = "ContentCenterLibraryPath").Select(Function(e) e.Value).FirstOrDefault()
            Dim project As New DesignProject() With {.Manager = _manager, .Name = Path.GetFileNameWithoutExtension(full), .FullFileName = full}
            project.WorkspacePath = FolderOf(full, workspace)
            project.ContentCenterLibraryPath = FolderOf(full, library)
            Items.Add(project)
            Return project
        End Function

        ' A folder the .ipj names, from the .ipj's folder when relative; "" when it names none.
        Private Shared Function FolderOf(ipj As String, folder As String) As String
            If String.IsNullOrWhiteSpace(folder) Then Return ""
            folder = folder.Trim().Replace("\"c, Path.DirectorySeparatorChar)
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(ipj), folder)).TrimEnd(Path.DirectorySeparatorChar)
        End Function
    End Class

    ' Events a host raises (RaiseX) and the add-in handles.
    Public Delegate Sub ApplicationEventsSink_OnSaveDocumentEventHandler(DocumentObject As _Document, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)
    Public Delegate Sub ApplicationEventsSink_OnActivateViewEventHandler(ViewObject As View, BeforeOrAfter As EventTimingEnum, Context As NameValueMap, ByRef HandlingCode As HandlingCodeEnum)

    Partial Public Class ApplicationEvents
        Public Event OnSaveDocument As ApplicationEventsSink_OnSaveDocumentEventHandler
        Public Event OnActivateView As ApplicationEventsSink_OnActivateViewEventHandler

        Public Function RaiseSaveDocument(doc As Document, timing As EventTimingEnum) As HandlingCodeEnum
            Dim code = HandlingCodeEnum.kEventNotHandled
            RaiseEvent OnSaveDocument(doc, timing, New NameValueMap(), code)
            Return code
        End Function

        Public Function RaiseActivateView(view As View, timing As EventTimingEnum) As HandlingCodeEnum
            Dim code = HandlingCodeEnum.kEventNotHandled
            RaiseEvent OnActivateView(view, timing, New NameValueMap(), code)
            Return code
        End Function
    End Class

    ' The add-ins the code looks up by id: the PDF, DXF and STEP translators write their output
    ' file; iLogic's automation keeps rules; any other id is a plain add-in.
    Public Class ApplicationAddIns
        Inherits StubCollection

        Private ReadOnly _app As Application
        Friend Const PdfId As String = "{0AC6FD96-2F4D-42CE-8BE0-8AEA580399E4}"
        Friend Const DxfId As String = "{C24E3AC4-122E-11D5-8E91-0010B541CD80}"
        Friend Const StepId As String = "{90AF7F40-0C01-11D5-8E83-0010B541CD80}"
        Friend Const ILogicId As String = "{3BDD8D79-2179-4B11-8A5A-257B1C0263AC}"

        Friend Sub New(app As Application)
            _app = app
            For Each t In {Tuple.Create(PdfId, "Translator: PDF", "pdf"), Tuple.Create(DxfId, "Translator: DXF", "dxf"), Tuple.Create(StepId, "Translator: STEP", "stp")}
                Items.Add(New TranslatorAddIn() With {.ClassIdString = t.Item1, .DisplayName = t.Item2, .Format = t.Item3})
            Next
            Items.Add(New ApplicationAddIn() With {.ClassIdString = ILogicId, .DisplayName = "iLogic", .Automation = New iLogicAutomation()})
        End Sub

        Public Function ItemById(classIdString As String) As ApplicationAddIn
            Dim found = Items.Cast(Of ApplicationAddIn)().FirstOrDefault(Function(a) String.Equals(a.ClassIdString, classIdString, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then
                found = New ApplicationAddIn() With {.ClassIdString = classIdString}
                Items.Add(found)
            End If
            Return found
        End Function
    End Class

    Partial Public Class ApplicationAddIn
        Public Property ClassIdString As String = ""
        Public Property DisplayName As String = ""
        Public Property Activated As Boolean

        Public Sub Activate()
            Activated = True
        End Sub
    End Class

    Partial Public Class TranslatorAddIn
        Friend Format As String

        ' The translator writes the file named in the data medium.
        Public Sub SaveCopyAs(sourceObject As Object, context As TranslationContext, options As NameValueMap, targetData As DataMedium)
            DocumentStore.Translate(DirectCast(sourceObject, Document), Format, CStr(targetData.FileName), options)
        End Sub

        ' The options the translator reads, each put into the map at its default unless set there: the
        ' DXF translator reads the export ini file (see DocumentStore.Translate); PDF and STEP read none.
        Public Function HasSaveCopyAsOptions(sourceObject As Object, context As TranslationContext, options As NameValueMap) As Boolean
            If Format <> "dxf" Then Return False
            If options.Value("Export_Acad_IniFile") Is Nothing Then options.Value("Export_Acad_IniFile") = ""
            Return True
        End Function
    End Class
End Namespace
