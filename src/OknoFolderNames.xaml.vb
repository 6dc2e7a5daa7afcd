Imports System.Windows

''' <summary>
''' One project folder: its key in My.Settings.RoboFolderNamesList ("Klucz;Nazwa") and its name.
''' </summary>
Public Class RoboFolderNameRow
    Public Property Key As String
    Public Property Label As String
    Public Property Name As String

    ''' <summary>
    ''' Every folder of RoboFolders with the name it has now (a default when none is set).
    ''' </summary>
    Public Shared Function LoadAll() As List(Of RoboFolderNameRow)
        Return New List(Of RoboFolderNameRow) From {
            New RoboFolderNameRow With {.Key = "Drawings", .Label = "Rysunki", .Name = RoboFolders.DrawingsName},
            New RoboFolderNameRow With {.Key = "PDF", .Label = "PDF", .Name = RoboFolders.PdfName},
            New RoboFolderNameRow With {.Key = "DXF", .Label = "DXF", .Name = RoboFolders.DxfName},
            New RoboFolderNameRow With {.Key = "STP", .Label = "STEP", .Name = RoboFolders.StpName},
            New RoboFolderNameRow With {.Key = "Map", .Label = "Mapa", .Name = RoboFolders.MapName},
            New RoboFolderNameRow With {.Key = "Temp", .Label = "Pliki tymczasowe", .Name = RoboFolders.TempName},
            New RoboFolderNameRow With {.Key = "InputData", .Label = "Dane wejściowe", .Name = RoboFolders.InputDataName},
            New RoboFolderNameRow With {.Key = "Input3D", .Label = "Dane wejściowe 3D", .Name = RoboFolders.Input3DName},
            New RoboFolderNameRow With {.Key = "Purchased", .Label = "Części kupne", .Name = RoboFolders.PurchasedName},
            New RoboFolderNameRow With {.Key = "Reference", .Label = "Części odniesienia", .Name = RoboFolders.ReferenceName}
        }
    End Function

    ''' <summary>
    ''' Writes one "Klucz;Nazwa" line per folder with a name and saves the settings. A blank name
    ''' is left out, so that folder falls back to its default.
    ''' </summary>
    Public Shared Sub SaveAll(rows As IEnumerable(Of RoboFolderNameRow))
        Dim lines = rows.Where(Function(r) Not String.IsNullOrWhiteSpace(r.Name)).
                         Select(Function(r) r.Key & ";" & r.Name.Trim())
        My.Settings.RoboFolderNamesList = String.Join(vbCrLf, lines)
        My.Settings.Save()
    End Sub
End Class

Public Class OknoFolderNames
    Inherits Window

    Private ReadOnly _rows As List(Of RoboFolderNameRow)

    Public Sub New()
        InitializeComponent()
        _rows = RoboFolderNameRow.LoadAll()
        lstFolders.ItemsSource = _rows
        AddHandler btnOk.Click, AddressOf Ok_Click
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        RoboFolderNameRow.SaveAll(_rows)
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
