Imports System.IO

''' <summary>
''' Names and creates library files (.mycc) for the settings window and the sync service.
''' </summary>
Public NotInheritable Class LibraryBootstrap
    Public Const LIBRARY_EXTENSION As String = ".mycc"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Trims the name, replaces characters not allowed in file names with "_" and makes sure it
    ''' ends with .mycc, e.g. "ROBO_LIBRARY" gives "ROBO_LIBRARY.mycc".
    ''' </summary>
    Public Shared Function NormalizeLibraryFileName(fileName As String) As String
        Dim name As String = If(fileName, String.Empty).Trim()
        If name.Length = 0 Then Return name

        For Each c In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next

        If Not name.EndsWith(LIBRARY_EXTENSION, StringComparison.OrdinalIgnoreCase) Then name &= LIBRARY_EXTENSION
        Return name
    End Function

    Public Shared Function BuildLibraryPath(folder As String, fileName As String) As String
        If String.IsNullOrWhiteSpace(folder) OrElse String.IsNullOrWhiteSpace(fileName) Then Return String.Empty
        Return Path.Combine(folder.Trim(), NormalizeLibraryFileName(fileName))
    End Function

    ''' <summary>
    ''' Creates a library holding only an empty data.json. An existing file is never overwritten.
    ''' </summary>
    Public Shared Sub CreateEmptyLibrary(libraryPath As String)
        If String.IsNullOrWhiteSpace(libraryPath) Then Throw New InvalidOperationException("Brak ścieżki biblioteki MYCC.")
        If File.Exists(libraryPath) Then Throw New IOException("Biblioteka już istnieje: " & libraryPath)

        Directory.CreateDirectory(Path.GetDirectoryName(libraryPath))
        LibraryRepository.CreateEmptyLibrary(libraryPath)
    End Sub
End Class
