Imports System.IO.Compression
Imports System.Text
Imports EVTAVO
Imports EVTAVO.My
Imports Newtonsoft.Json

''' <summary>
''' Each test gets a fresh instance, so the constructor and Dispose bracket every test. The library
''' settings live in the shared MySettings.Default and must be put back afterwards.
''' </summary>
Public Class LibraryTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID makes the folder unique to this instance, so libraries made by different tests
    ''' never share a path. Dispose deletes the whole tree.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "evtavo_lib_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _settings As MySettings = MySettings.Default
    ''' <summary>
    ''' This snapshot is taken before any test changes the settings. Its indexes 0 to 5 must keep
    ''' the same order in the constructor and in Dispose.
    ''' </summary>
    Private ReadOnly _saved As String()

    Public Sub New()
        Directory.CreateDirectory(_dir)
        ' These are the six library settings that the tests below may overwrite: the local path
        ' and name, the remote file and manifest, and the two sync markers.
        _saved = {_settings.ROBO_LIBRARY_PATH, _settings.ROBO_LIBRARY_FILE_NAME, _settings.ROBO_LIBRARY_REMOTE_FILE,
                  _settings.ROBO_LIBRARY_REMOTE_MANIFEST, _settings.ROBO_LIBRARY_LAST_SYNC_CHECK, _settings.ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _settings.ROBO_LIBRARY_PATH = _saved(0)
        _settings.ROBO_LIBRARY_FILE_NAME = _saved(1)
        _settings.ROBO_LIBRARY_REMOTE_FILE = _saved(2)
        _settings.ROBO_LIBRARY_REMOTE_MANIFEST = _saved(3)
        _settings.ROBO_LIBRARY_LAST_SYNC_CHECK = _saved(4)
        _settings.ROBO_LIBRARY_LAST_SYNC_PROMPT_HASH = _saved(5)
        ' Save persists the restored values. The folder delete is swallowed so that a file still
        ' held open cannot fail the teardown.
        _settings.Save()
        Try
            Directory.Delete(_dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A .mycc library as the settings window creates one and the browser adds files to it: each
    ''' model path a file of its own (its text the content), listed as an ipt tagged ŚRUBY.
    ''' </summary>
    Private Function MakeLibrary(name As String, items As String(), Optional content As String = "model") As String
        ' The name may include a subfolder, as in "admin/lib.mycc" or "remote/lib.mycc.new", which
        ' the sync test uses to place libraries beside each other.
        Dim libPath = Path.Combine(_dir, name)
        LibraryBootstrap.CreateEmptyLibrary(libPath)
        LibraryRepository.UpdateLibrary(libPath, Sub(ctx)
                                                     For Each p In items
                                                         ' Source files sit under pliki/<library name>, so
                                                         ' two libraries holding the same model path get
                                                         ' separate source files.
                                                         Dim source = Path.Combine(_dir, "pliki", name, p)
                                                         Directory.CreateDirectory(Path.GetDirectoryName(source))
                                                         ' The text is content, a colon and the path, for
                                                         ' example "model:parts/Bolt.ipt". The transfer test
                                                         ' passes other content to get the same path with
                                                         ' different bytes.
                                                         File.WriteAllText(source, content & ":" & p)
                                                         ' Both the zip entry and the item record are added.
                                                         ' Deleting only the entry later is what the
                                                         ' validator reports as MODEL_MISSING.
                                                         ctx.AddOrReplaceFile(source, p)
                                                         ctx.Items.Add(New LibraryItem With {.ModelPath = p, .Type = "ipt", .Tags = New List(Of String) From {"ŚRUBY"}})
                                                     Next
                                                 End Sub)
        Return libPath
    End Function

    ''' <summary>
    ''' LibraryManager and LibrarySyncService work on the library these two settings name, so tests
    ''' using them call this first.
    ''' </summary>
    Private Sub UseLocalLibrary(libPath As String)
        _settings.ROBO_LIBRARY_PATH = Path.GetDirectoryName(libPath)
        _settings.ROBO_LIBRARY_FILE_NAME = Path.GetFileName(libPath)
    End Sub

    <Fact>
    Public Sub AddingAUrlUpdatesTheLibrary()
        Dim libPath = MakeLibrary("lib.mycc", {"parts/Bolt.ipt"})
        UseLocalLibrary(libPath)
        ' The test expects a link to be stored as urls/<name>.url.json and appended after the
        ' existing items. A second link with the same name gets the suffix _2.
        Assert.True(New LibraryManager(Nothing).AddUrlToLibrary("https://example.com/katalog", "Katalog", "opis", New List(Of String) From {"LINKI"}))
        Assert.True(New LibraryManager(Nothing).AddUrlToLibrary("https://example.com/inny", "Katalog", "", Nothing))

        Dim items = LibraryRepository.ReadItems(libPath)
        Assert.Equal({"parts/Bolt.ipt", "urls/Katalog.url.json", "urls/Katalog_2.url.json"}, items.Select(Function(i) i.ModelPath).ToArray())
        ' The link reports IsUrl, and FileNameNoExt drops the whole ".url.json" ending.
        Dim link = items(1)
        Assert.True(link.IsUrl)
        Assert.Equal("Katalog", link.FileNameNoExt)
        Using zip = ZipFile.OpenRead(libPath)
            ' The entry body is JSON that deserializes to LibraryUrlResource with the given
            ' address.
            Dim resource = JsonConvert.DeserializeObject(Of LibraryUrlResource)(New StreamReader(zip.GetEntry(link.ModelPath).Open()).ReadToEnd())
            Assert.Equal("https://example.com/katalog", resource.Url)
        End Using
        Assert.False(LibraryValidator.Validate(libPath).HasErrors)
    End Sub

    <Fact>
    Public Sub AdminPasswordIsSetCheckedAndRemoved()
        Dim libPath = MakeLibrary("lib.mycc", {"parts/Bolt.ipt"})
        Assert.False(LibrarySecurity.IsPasswordConfigured(libPath))

        LibrarySecurity.SetAdminPassword(libPath, "tajne")
        Assert.True(LibrarySecurity.IsPasswordConfigured(libPath))
        Assert.True(LibrarySecurity.VerifyAdminPassword(libPath, "tajne"))
        ' Verification is case-sensitive: "Tajne" does not match "tajne".
        Assert.False(LibrarySecurity.VerifyAdminPassword(libPath, "Tajne"))
        ' A library another user holds open is not taken for one without a password.
        Using New FileStream(libPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Throws(Of IOException)(Function() LibrarySecurity.IsPasswordConfigured(libPath))
        End Using
        ' The items survive the edit of security.json.
        Assert.Single(LibraryRepository.ReadItems(libPath))

        LibrarySecurity.RemoveAdminPassword(libPath)
        Assert.False(LibrarySecurity.IsPasswordConfigured(libPath))
        ' After removal, even the old password no longer verifies.
        Assert.False(LibrarySecurity.VerifyAdminPassword(libPath, "tajne"))
    End Sub

    <Fact>
    Public Sub ValidationFindsAMissingModelAndAnEditThatLeavesOneIsRefused()
        ' A model file taken out of the library outside the add-in.
        Dim broken = MakeLibrary("broken.mycc", {"parts/Bolt.ipt", "parts/Gone.ipt"})
        ' Deleting the entry straight through ZipArchive bypasses LibraryRepository, so the item
        ' still lists a model that is gone.
        Using zip = ZipFile.Open(broken, ZipArchiveMode.Update)
            zip.GetEntry("parts/Gone.ipt").Delete()
        End Using
        Dim result = LibraryValidator.Validate(broken)
        Assert.True(result.HasErrors)
        ' Assert.Single also returns the one issue, so its code and path can be checked.
        Dim issue = Assert.Single(result.Issues)
        Assert.Equal("MODEL_MISSING", issue.Code)
        Assert.Equal("parts/Gone.ipt", issue.ModelPath)

        Dim good = MakeLibrary("good.mycc", {"parts/Bolt.ipt"})
        Dim before = File.ReadAllBytes(good)
        ' UpdateLibrary refuses an edit that leaves a listed item without its model. The byte
        ' compare and the .tmp check then show that neither the library nor a temporary file was
        ' left changed.
        Assert.Throws(Of InvalidOperationException)(Sub() LibraryRepository.UpdateLibrary(good, Sub(ctx) ctx.DeleteEntry("parts/Bolt.ipt")))
        Assert.Equal(before, File.ReadAllBytes(good))
        Assert.Empty(Directory.GetFiles(_dir, "*.tmp"))
    End Sub

    <Fact>
    Public Sub WarningsAreRepairedWithoutTouchingFiles()
        Dim libPath = MakeLibrary("lib.mycc", {"parts/Bolt.ipt"})
        LibraryRepository.UpdateLibrary(libPath, Sub(ctx)
                                                     ' "PARTS/bolt.ipt" finds "parts/Bolt.ipt", so
                                                     ' FindItem ignores case.
                                                     Dim bolt = ctx.FindItem("PARTS/bolt.ipt")
                                                     ' A missing preview and a missing child are
                                                     ' warnings, not errors, reported in this order.
                                                     bolt.PreviewPath = "previews/Bolt.png"
                                                     bolt.Children.Add("parts/Washer.ipt")
                                                 End Sub)
        Dim result = LibraryValidator.Validate(libPath)
        Assert.False(result.HasErrors)
        Assert.Equal({"PREVIEW_MISSING", "CHILD_MISSING"}, result.Issues.Select(Function(i) i.Code).ToArray())

        ' RepairSafe returns how many issues it repaired, here one per warning, after which
        ' validation finds nothing.
        Assert.Equal(2, LibraryValidator.RepairSafe(libPath))
        Assert.Empty(LibraryValidator.Validate(libPath).Issues)
    End Sub

    <Fact>
    Public Sub AnItemIsTransferredToASecondLibraryAndAConflictBlocksTheTransfer()
        Dim source = MakeLibrary("src.mycc", {"parts/Bolt.ipt", "parts/Nut.ipt"})
        Dim target = MakeLibrary("dst.mycc", {"parts/Pin.ipt"})

        ' The plan copies only the listed path. The copied item is appended after the target's
        ' existing one.
        Dim plan = LibraryTransferService.BuildTransferPlan(source, target, {"parts/Nut.ipt"})
        Dim result = LibraryTransferService.ExecuteTransfer(plan)
        Assert.True(result.Success, result.Message)
        Assert.Equal(1, result.CopiedItems)
        Assert.Equal({"parts/Pin.ipt", "parts/Nut.ipt"}, LibraryRepository.ReadItems(target).Select(Function(i) i.ModelPath).ToArray())

        ' Same path but content "inna zawartość:parts/Bolt.ipt" versus "model:parts/Bolt.ipt", so
        ' the plan reports a conflict.
        Dim other = MakeLibrary("other.mycc", {"parts/Bolt.ipt"}, "inna zawartość")
        Dim conflict = LibraryTransferService.BuildTransferPlan(other, source, {"parts/Bolt.ipt"})
        Assert.True(conflict.HasConflicts)
        Assert.False(LibraryTransferService.ExecuteTransfer(conflict).Success)
        ' The refused transfer adds nothing: the source keeps its two items.
        Assert.Equal(2, LibraryRepository.ReadItems(source).Count)
    End Sub

    <Fact>
    Public Sub APublishedLibraryIsSyncedAndOneWithAWrongHashIsRefused()
        Dim published = MakeLibrary("admin/lib.mycc", {"parts/Bolt.ipt", "parts/Nut.ipt"})
        Dim local = MakeLibrary("local/lib.mycc", {"parts/Bolt.ipt"})
        UseLocalLibrary(local)
        ' Both remote paths point under _dir/remote, where Publish writes the library and its
        ' manifest.
        _settings.ROBO_LIBRARY_REMOTE_FILE = Path.Combine(_dir, "remote", "lib.mycc")
        _settings.ROBO_LIBRARY_REMOTE_MANIFEST = Path.Combine(_dir, "remote", "lib.manifest.json")

        Dim publish = LibrarySyncPublisher.Publish(published)
        ' The published hash equals the hash of the admin library, and the manifest written beside
        ' it records the same value.
        Assert.Equal(LibraryManifestService.ComputeSha256(published), publish.Sha256)
        Assert.Equal(publish.Sha256, LibraryManifestService.ReadManifestFile(publish.PublishedManifestPath).Sha256)

        ' The local library holds one item and the published one two, so their hashes differ and
        ' an update is reported.
        Dim check = LibrarySyncService.CheckForUpdate(True)
        Assert.True(check.Success, check.Message)
        Assert.True(check.UpdateAvailable)

        ' After syncing, the local file has the published hash and both items, and no further
        ' update is found.
        LibrarySyncService.SyncFromRemote()
        Assert.Equal(publish.Sha256, LibraryManifestService.ComputeSha256(local))
        Assert.Equal(2, LibraryRepository.ReadItems(local).Count)
        Assert.False(LibrarySyncService.CheckForUpdate(True).UpdateAvailable)

        ' The remote file changes without a new manifest: the download is refused, the local
        ' library stays.
        MakeLibrary("remote/lib.mycc.new", {"parts/Pin.ipt"})
        File.Copy(Path.Combine(_dir, "remote", "lib.mycc.new"), publish.PublishedLibraryPath, True)
        Assert.Throws(Of InvalidDataException)(Sub() LibrarySyncService.SyncFromRemote())
        Assert.Equal(publish.Sha256, LibraryManifestService.ComputeSha256(local))
    End Sub

    <Fact>
    Public Sub AnEmptyLibraryIsCreatedWithAPasswordAndAManifestBesideIt()
        ' Trimming, then "/" to "_", then the extension: " Moja/biblioteka " becomes
        ' "Moja_biblioteka.mycc".
        Dim name = LibraryBootstrap.NormalizeLibraryFileName(" Moja/biblioteka ")
        Assert.Equal("Moja_biblioteka.mycc", name)
        Dim libPath = LibraryBootstrap.BuildLibraryPath(_dir, name)

        LibraryBootstrap.CreateEmptyLibrary(libPath)
        Assert.Empty(LibraryRepository.ReadItems(libPath))
        LibrarySecurity.SetAdminPassword(libPath, "admin1")
        ' The manifest is written after the password is set, so its hash and size cover that edit.
        ' Its name swaps ".mycc" for ".manifest.json" in the same folder.
        Dim manifestPath = LibraryManifestService.WriteManifestNextToLibrary(libPath)

        Assert.Equal(Path.Combine(_dir, "Moja_biblioteka.manifest.json"), manifestPath)
        Dim manifest = LibraryManifestService.ReadManifestFile(manifestPath)
        ' The manifest records only the file name, not the full path.
        Assert.Equal(name, manifest.LibraryFile)
        Assert.Equal(LibraryManifestService.ComputeSha256(libPath), manifest.Sha256)
        Assert.Equal(New FileInfo(libPath).Length, manifest.SizeBytes)
        Assert.True(LibrarySecurity.VerifyAdminPassword(libPath, "admin1"))
        ' An existing library is never overwritten.
        Assert.Throws(Of IOException)(Sub() LibraryBootstrap.CreateEmptyLibrary(libPath))
    End Sub

    <Fact>
    Public Sub AReplacedFileKeepsItsEntryAndTakesTheNewDate()
        Dim libPath = MakeLibrary("lib.mycc", {"parts/Bolt.ipt"})
        UseLocalLibrary(libPath)
        Dim newer = Path.Combine(_dir, "Bolt.ipt")
        File.WriteAllText(newer, "nowa wersja")
        ' The fixed write time lets the test show that DateAdded comes from the replacing file's
        ' last write time.
        File.SetLastWriteTime(newer, New Date(2030, 1, 2))

        Dim manager As New LibraryManager(Nothing)
        manager.ModifyInLibrary("parts/Bolt.ipt", newer)
        Dim item = Assert.Single(LibraryRepository.ReadItems(libPath))
        Assert.Equal(New Date(2030, 1, 2), item.DateAdded)
        Using zip = ZipFile.OpenRead(libPath)
            Assert.Equal("nowa wersja", New StreamReader(zip.GetEntry("parts/Bolt.ipt").Open()).ReadToEnd())
        End Using
        ' An entry the library does not hold is refused and nothing is written.
        Assert.Throws(Of InvalidOperationException)(Sub() manager.ModifyInLibrary("parts/Gone.ipt", newer))
        Assert.Single(LibraryRepository.ReadItems(libPath))
    End Sub

    <Fact>
    Public Sub UsageCountedForADeleteCoversTheItemAndItsSubassemblies()
        Dim items As New List(Of LibraryItem) From {
            New LibraryItem With {.ModelPath = "A.iam", .Children = New List(Of String) From {"B.iam", "C.ipt"}},
            New LibraryItem With {.ModelPath = "B.iam", .Children = New List(Of String) From {"C.ipt", "D.ipt", "A.iam"}},
            New LibraryItem With {.ModelPath = "E.iam", .Children = New List(Of String) From {"C.ipt"}}
        }
        ' "a.IAM" matches "A.iam", so the lookup ignores case. A lists B and C, and B lists C, D
        ' and A. Each listing below A counts once, giving C 2, B 1, D 1 and A 1, with A counted
        ' from B's list. The walk stops at the cycle, and E's C is not counted because E is not
        ' below A.
        Dim usage = New LibraryManager(Nothing).GetLocalUsageCount("a.IAM", items)
        ' B lists A back: the cycle is walked once; E is not below A.
        Assert.Equal(4, usage.Count)
        Assert.Equal(1, usage("B.iam"))
        Assert.Equal(2, usage("C.ipt"))
        Assert.Equal(1, usage("D.ipt"))
        Assert.Equal(1, usage("A.iam"))
    End Sub

    <Fact>
    Public Sub MigrationResavesEveryModelAndAFailureLeavesTheLibraryAsItWas()
        Dim app As New Inventor.Application()
        Dim partPath = Path.Combine(_dir, "Bolt.ipt")
        ' A part saved by Inventor replaces the placeholder text entry, so migration has a real
        ' model to open.
        CType(app.Documents.Add(Inventor.DocumentTypeEnum.kPartDocumentObject), Inventor.PartDocument).SaveAs(partPath, False)
        Dim libPath = MakeLibrary("lib.mycc", {"Bolt.ipt"})
        LibraryRepository.UpdateLibrary(libPath, Sub(ctx) ctx.AddOrReplaceFile(partPath, "Bolt.ipt"))

        Dim steps As New List(Of LibraryMigrationProgress)()
        ' Progress reports are collected through the callback. One of them must name Bolt.ipt, and
        ' a backup file must exist afterwards.
        Dim result = LibraryMigrationService.MigrateLibraryToCurrentInventor(libPath, app, AddressOf steps.Add)
        Assert.True(result.Success, result.Message)
        Assert.Equal(1, result.MigratedFiles)
        Assert.True(File.Exists(result.BackupPath))
        Assert.Contains(steps, Function(p) p.Message.Contains("Bolt.ipt"))
        Assert.False(LibraryValidator.Validate(libPath).HasErrors)

        ' A model file Inventor cannot open stops the migration before anything is packed.
        LibraryRepository.UpdateLibrary(libPath, Sub(ctx)
                                                     ' These bytes are no model, so opening Broken.ipt
                                                     ' fails. The message names that file and the
                                                     ' library's bytes stay as they were.
                                                     ctx.AddOrReplaceBytes(Encoding.UTF8.GetBytes("to nie jest model"), "Broken.ipt")
                                                     ctx.Items.Add(New LibraryItem With {.ModelPath = "Broken.ipt", .Type = "ipt"})
                                                 End Sub)
        Dim before = File.ReadAllBytes(libPath)
        Dim failed = LibraryMigrationService.MigrateLibraryToCurrentInventor(libPath, app)
        Assert.False(failed.Success)
        Assert.Contains("Broken.ipt", failed.Message)
        Assert.Equal(before, File.ReadAllBytes(libPath))
    End Sub
End Class
