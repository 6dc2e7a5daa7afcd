' Stand-in for Autodesk Inventor's API: the Content Center. A tree of categories (nodes) holding
' families; a family is made from a part (its template) and has a table of columns and rows of
' values. A member of a row is that part copied, with the row's values as its iProperties, saved
' as a content member under the workspace's "Content Center Files" folder. The families are the
' library the active project's .ipj names (ContentCenterLibraryPath): each *.json file there is one
' family, {"Category": "A\B", "DisplayName", "InternalName", "ContentIdentifier" (optional),
' "Template": its part file (from the library folder when relative), "Columns": [internal names],
' "Rows": [[a value for each column], ...]}, read as the tree is asked for.
Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace Inventor

    Partial Public Class Application
        Private _contentCenter As ContentCenter

        Public ReadOnly Property ContentCenter As ContentCenter
            Get
                If _contentCenter Is Nothing Then _contentCenter = New ContentCenter() With {.App = Me}
                Return _contentCenter
            End Get
        End Property
    End Class

    Public Class ContentCenter
        Inherits StubObject
        Friend App As Application

        ' The categories and families of the active project's library files, as they are now.
        Public ReadOnly Property TreeViewTopNode As ContentTreeViewNode
            Get
                Dim top As New ContentTreeViewNode("")
                Dim folder = App.DesignProjectManager.ActiveDesignProject.ContentCenterLibraryPath
                If folder = "" OrElse Not Directory.Exists(folder) Then Return top
                For Each file In Directory.GetFiles(folder, "*.json").OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
                    Dim o = JObject.Parse(IO.File.ReadAllText(file))
                    Dim node = top
                    For Each name In If(CStr(o("Category")), "").Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
                        node = If(node.ChildNodes.Cast(Of ContentTreeViewNode)().FirstOrDefault(Function(c) String.Equals(c.DisplayName, name, StringComparison.OrdinalIgnoreCase)),
                                  DirectCast(node.ChildNodes.AddItem(New ContentTreeViewNode(name)), ContentTreeViewNode))
                    Next
                    node.Families.AddItem(New ContentFamily(App, file, o))
                Next
                Return top
            End Get
        End Property

        ' The family of the content identifier, anywhere in the tree; an unknown identifier throws.
        Public Function GetContentObject(contentIdentifier As String) As Object
            Dim found = Families(TreeViewTopNode).FirstOrDefault(Function(f) String.Equals(f.ContentIdentifier, contentIdentifier, StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New ArgumentException("No content object " & contentIdentifier)
            Return found
        End Function

        Private Shared Function Families(node As ContentTreeViewNode) As IEnumerable(Of ContentFamily)
            Return node.Families.Cast(Of ContentFamily)().Concat(node.ChildNodes.Cast(Of ContentTreeViewNode)().SelectMany(AddressOf Families))
        End Function
    End Class

    ' A category: its child categories and its families.
    Public Class ContentTreeViewNode
        Inherits StubObject

        Friend Sub New(displayName As String)
            Me.DisplayName = displayName
        End Sub

        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property ChildNodes As New StubCollection()
        Public ReadOnly Property Families As New StubCollection()
    End Class

    Partial Public Class ContentFamily
        Private ReadOnly _app As Application
        Private ReadOnly _template As String

        ' The family of a library file (see above).
        Friend Sub New(app As Application, file As String, o As JObject)
            _app = app
            DisplayName = CStr(o("DisplayName"))
            InternalName = CStr(o("InternalName"))
            ContentIdentifier = If(CStr(o("ContentIdentifier")), "")
            _template = Path.Combine(Path.GetDirectoryName(file), CStr(o("Template")).Replace("\"c, Path.DirectorySeparatorChar))
            Dim columns As New ContentTableColumns(o("Columns").Select(Function(c) New ContentTableColumn() With {.InternalName = CStr(c)}))
            TableColumns = columns
            For Each r In o("Rows")
                TableRows.AddItem(New ContentTableRow(columns, r.Select(Function(v) DirectCast(v, JValue).Value).ToArray()))
            Next
        End Sub

        Public ReadOnly Property ContentIdentifier As String
        Public ReadOnly Property TableRows As New StubCollection()

        ' The member of the row (its index or the row): the template's bodies in a new part, the row's
        ' values as its iProperties, saved once and reused while it is open; returns the file's path.
        Public Function CreateMember(row As Object, ByRef failureReason As Object, ByRef failureMessage As String, Optional refresh As Object = Nothing) As String
            Dim r = If(TryCast(row, ContentTableRow), DirectCast(TableRows(row), ContentTableRow))
            Dim name = String.Join(" ", {CStr(DisplayName)}.Concat(r.Values.Select(Function(v) CStr(v))))
            For Each c In Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            Dim app = _app
            Dim folder = Path.Combine(app.DesignProjectManager.ActiveDesignProject.WorkspacePath, "Content Center Files", CStr(DisplayName))
            Dim file = Path.Combine(folder, name & ".ipt")
            If app.Documents.FindOpen(file) IsNot Nothing Then Return file

            Dim template = DirectCast(Document.Create(DocumentTypeEnum.kPartDocumentObject), PartDocument)
            template.App = app
            DocumentStore.Load(template, _template)
            Dim part = DirectCast(app.Documents.Add(DocumentTypeEnum.kPartDocumentObject, "", False), PartDocument)
            Dim features = part.ComponentDefinition.Features.NonParametricBaseFeatures
            Dim definition = features.CreateDefinition()
            definition.BRepEntities = app.TransientObjects.CreateObjectCollection(template.ComponentDefinition.SurfaceBodies)
            features.AddByDefinition(definition)
            part.ComponentDefinition.SetValue("IsContentMember", True)
            part.PropertySets("Design Tracking Properties")("Part Number").Value = name
            Dim custom = part.PropertySets("Inventor User Defined Properties")
            For i = 0 To r.Values.Length - 1
                custom.Add(r.Values(i), r.Columns(i + 1).InternalName)
            Next
            Directory.CreateDirectory(folder)
            part.SaveAs(file, False)
            failureReason = Nothing
            failureMessage = ""
            Return file
        End Function
    End Class

    Partial Public Class ContentTableColumns
        Friend Sub New(values As IEnumerable)
            MyBase.New(values)
        End Sub
    End Class

    ' A row of a family's table: its cell values by column (1-based index or internal name).
    Public Class ContentTableRow
        Inherits StubObject

        Friend ReadOnly Columns As ContentTableColumns
        Friend ReadOnly Values As Object()

        Friend Sub New(columns As ContentTableColumns, values As Object())
            Me.Columns = columns
            Me.Values = values
        End Sub

        Public Function GetCellValue(column As Object) As Object
            If TypeOf column Is String Then
                For i = 1 To Columns.Count
                    If String.Equals(CStr(Columns(i).InternalName), CStr(column), StringComparison.OrdinalIgnoreCase) Then Return Values(i - 1)
                Next
                Throw New ArgumentException("No column " & CStr(column))
            End If
            Return Values(CInt(column) - 1)
        End Function
    End Class
End Namespace
