Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Windows

''' <summary>
''' Runs a "generator" library entry: unpacks its package (Generator.PackagePath, else the entry
''' itself) from the library, loads Generator.EntryAssembly from it when given, creates
''' Generator.EntryType and runs it as an IRoboGenerator.
''' </summary>
Public NotInheritable Class GeneratorHost
    ''' <summary>
    ''' The private constructor leaves Run as the only entry point.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub Run(app As Inventor.Application, libraryPath As String, item As LibraryItem, owner As Window)
        ' Each failure here is raised as an exception, so the caller must catch it and show the
        ' message.
        If item Is Nothing OrElse item.Generator Is Nothing Then Throw New InvalidOperationException("Wpis biblioteki nie opisuje generatora.")
        Dim info = item.Generator
        If String.IsNullOrWhiteSpace(info.EntryType) Then Throw New InvalidOperationException("Generator nie ma podanego typu (EntryType).")
        ' The same licence gate as the list that shows generators.
        If String.IsNullOrWhiteSpace(info.FeatureKey) OrElse Not LicenseCacheManager.IsFeatureActive(info.FeatureKey) Then
            ' The message shows the generator's Name, or its Id when Name is Nothing.
            Throw New InvalidOperationException("Brak aktywnej licencji dla generatora: " & If(info.Name, info.Id))
        End If

        ' With no separate package path, the entry's own model file is treated as the package.
        Dim packageEntry = If(String.IsNullOrWhiteSpace(info.PackagePath), item.ModelPath, info.PackagePath)
        ' Each run gets a new, unique temporary folder, so earlier runs do not clash with it.
        Dim packageFolder = Path.Combine(Path.GetTempPath(), "robo_generator_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(packageFolder)

        Using archive = ZipFile.OpenRead(libraryPath)
            ' ZIP entry names use '/', so Windows separators are converted before the lookup.
            Dim entry = archive.GetEntry(packageEntry.Replace("\"c, "/"c))
            If entry Is Nothing Then Throw New FileNotFoundException("Brak paczki generatora w bibliotece.", packageEntry)
            Dim packageFile = Path.Combine(packageFolder, Path.GetFileName(entry.FullName))
            ' The package is copied out under its own file name, overwriting any existing file.
            entry.ExtractToFile(packageFile, True)
            ' A package is itself a ZIP (.pkg / .robogen) holding the generator's files.
            Try
                ' If the package is not a ZIP, this error is swallowed and the folder holds just
                ' the copied file.
                ZipFile.ExtractToDirectory(packageFile, packageFolder)
            Catch ex As InvalidDataException
            End Try
        End Using

        Dim generatorType As Type = Nothing
        If Not String.IsNullOrWhiteSpace(info.EntryAssembly) Then
            ' Loads the named assembly from the unpacked folder. GetType with True throws if the
            ' type is missing.
            generatorType = Assembly.LoadFrom(Path.Combine(packageFolder, info.EntryAssembly)).GetType(info.EntryType, True)
        Else
            ' Without an EntryAssembly, the first assembly already loaded that defines the type is
            ' used.
            generatorType = AppDomain.CurrentDomain.GetAssemblies().Select(Function(a) a.GetType(info.EntryType, False)).FirstOrDefault(Function(t) t IsNot Nothing)
        End If
        ' A type that cannot be found or that does not implement IRoboGenerator gives Nothing and
        ' raises the error below.
        Dim generator = TryCast(If(generatorType Is Nothing, Nothing, Activator.CreateInstance(generatorType)), IRoboGenerator)
        If generator Is Nothing Then Throw New InvalidOperationException("Nie można utworzyć generatora: " & info.EntryType)

        ' The generator receives the unpacked folder, so it can read its own files from there.
        generator.Run(New RoboGeneratorContext With {
            .Application = app,
            .LibraryPath = libraryPath,
            .Item = item,
            .PackageFolder = packageFolder,
            .Owner = owner
        })
    End Sub
End Class
