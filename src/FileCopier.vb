Imports System.IO

''' <summary>
''' ROBOCLEANER's first copy step: the project's parts and assemblies go flat into the new project
''' folder under their current names.
''' </summary>
Public Class FileCopier

    ''' <summary>
    ''' Returns old full path → new full path for every file copied. A file listed twice is copied
    ''' once; two different files with one name cannot share the flat folder, so that throws
    ''' (the conflict check before copying should have caught it).
    ''' </summary>
    Public Function CopyFiles(partDocuments As IEnumerable(Of String),
                              assemblyDocuments As IEnumerable(Of String),
                              targetFolder As String) As Dictionary(Of String, String)
        Dim newPaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sourceByName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Directory.CreateDirectory(targetFolder)

        For Each sourcePath In partDocuments.Concat(assemblyDocuments)
            If String.IsNullOrWhiteSpace(sourcePath) OrElse newPaths.ContainsKey(sourcePath) Then Continue For
            If Not File.Exists(sourcePath) Then Continue For

            Dim fileName = Path.GetFileName(sourcePath)
            If sourceByName.ContainsKey(fileName) Then
                Throw New IOException($"Konflikt nazw: {fileName} występuje w {sourceByName(fileName)} i {sourcePath}.")
            End If
            sourceByName(fileName) = sourcePath

            Dim targetPath = Path.Combine(targetFolder, fileName)
            File.Copy(sourcePath, targetPath, True)
            newPaths(sourcePath) = targetPath
        Next

        Return newPaths
    End Function

End Class
