Public Class LibraryNode
    Public Sub New()
        ' Khởi tạo tường minh đảm bảo List luôn tồn tại (Tránh lỗi NullReferenceException)
        Me.TagPath = New List(Of String)()
        Me.Items = New List(Of LibraryNode)()
        Me.Elements = New List(Of LibraryItem)()
    End Sub
    Public Property Name As String          ' Tên nhãn của cấp hiện tại
    Public Property GroupKey As String      ' Key gom nhóm (vd: "H50-Mid-s2-b")
    Public Property Level As Integer
    Public Property TagPath As List(Of String)

    Public Property Items As List(Of LibraryNode)          ' Danh sách cây con
    Public Property Elements As List(Of LibraryItem)    ' Chỉ tồn tại ở nhánh của lá

    ' --- COMPUTED PROPERTIES ---
    ' Đếm tổng số file (Performance IO nhẹ vì list trong memory)
    Public ReadOnly Property TotalCount As Integer
        Get
            ' Counts leaf items only and walks every descendant again on each read, so the tree
            ' must have no cycles and neither list may be Nothing. Example: 2 own items plus
            ' children holding 3 and 0 gives 5.
            Dim count As Integer = Elements.Count
            For Each section In Items
                count += section.TotalCount
            Next
            Return count
        End Get
    End Property

    ' Unified Children: Trả về tất cả items (Files + Folder)
    Public ReadOnly Iterator Property Children As IEnumerable(Of Object)
        Get
            ' Trả về File trước, rồi đến SubFolder
            ' Công thức: [ Elements..., Items... ]
            For Each element In Elements
                ' Runs lazily, so changing either list mid-enumeration throws. Callers receive a
                ' mix of LibraryItem and LibraryNode objects.
                Yield element
            Next
            For Each section In Items
                Yield section
            Next
        End Get
    End Property
End Class
