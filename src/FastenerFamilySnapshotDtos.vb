' Plain data classes that hold captured snapshots of fastener families: a store carries a version
' number and a list of family snapshots, and each snapshot holds its column descriptions and its
' rows. A row's values are held as string-to-string pairs.
Imports System.Collections.Generic

Public Class FastenerFamilySnapshotStore
    Public Property Version As Integer = 1
    ''' <summary>
    ''' Starts as an empty list rather than Nothing.
    ''' </summary>
    Public Property Families As List(Of FastenerFamilySnapshotDto) = New List(Of FastenerFamilySnapshotDto)()
End Class

Public Class FastenerFamilySnapshotDto
    Public Property SnapshotKey As String = ""
    Public Property LibraryName As String = ""
    Public Property LibraryFilePath As String = ""
    Public Property FamilyDisplayName As String = ""
    Public Property FamilyFullPath As String = ""
    Public Property FamilyInternalName As String = ""
    Public Property FamilyContentIdentifier As String = ""
    ''' <summary>
    ''' The capture time is held as text, not as a DateTime.
    ''' </summary>
    Public Property CapturedUtc As String = ""
    Public Property Columns As List(Of FastenerFamilyColumnSnapshotDto) = New List(Of FastenerFamilyColumnSnapshotDto)()
    Public Property Rows As List(Of FastenerFamilyRowSnapshotDto) = New List(Of FastenerFamilyRowSnapshotDto)()
    ''' <summary>
    ''' Defaults to 0, while the store's Version defaults to 1.
    ''' </summary>
    Public Property SchemaVersion As Integer = 0
    ''' <summary>
    ''' This count and the one below have no initializer, so they start at 0.
    ''' </summary>
    Public Property CapturedRowCount As Integer
    Public Property CapturedColumnCount As Integer
End Class

Public Class FastenerFamilyColumnSnapshotDto
    Public Property ColumnIndex As Integer = 0
    Public Property InternalName As String = ""
    Public Property DisplayHeading As String = ""
    Public Property KeyColumnOrder As Integer = 0
    Public Property DataTypeName As String = ""
    Public Property UnitsText As String = ""
End Class

Public Class FastenerFamilyRowSnapshotDto
    Public Property RowIndex As Integer = 0
    ''' <summary>
    ''' Values are held as text whatever the column's DataTypeName.
    ''' </summary>
    Public Property Values As Dictionary(Of String, String) = New Dictionary(Of String, String)()
End Class
