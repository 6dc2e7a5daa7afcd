' Opens each assembly (.iam) key of the map other than the top assembly, runs the alpha-sort
' components command on it, waits briefly, then saves and closes it. It then sorts and saves the
' top assembly, which is already open and stays open. Progress is scaled into the
' startPercent..endPercent band, and status text goes to the optional callback. Both methods run
' the same steps; the async one runs them on a thread-pool task and waits with Task.Delay instead
' of Thread.Sleep. Errors are passed to the status callback rather than thrown, and one failing
' document does not stop the others.
Imports System.IO
Imports System.Threading
Public Class AlphaSorter

    ''' <summary>
    ''' Synchroniczna wersja sortowania (z IProgress i status callback)
    ''' </summary>
    Public Shared Sub SortAssembliesFromMap(inventorApp As Inventor.Application,
                                        filteredMap As Dictionary(Of String, List(Of String)),
                                        topAssemblyDoc As Inventor.AssemblyDocument,
                                        reportProgress As IProgress(Of Integer),
                                        reportStatus As Action(Of String),
                                        Optional startPercent As Integer = 0,
                                        Optional endPercent As Integer = 100)
        Try

            Dim topPath As String = topAssemblyDoc.FullFileName
            ' Only keys ending in .iam are taken, and the map's values are never read. The
            ' case-insensitive comparison with the top path keeps the top assembly out of the
            ' loop, so it is sorted once, after the loop, even if the map lists it with different
            ' casing.
            Dim subAssemblies = filteredMap.Keys.Where(Function(path) path.EndsWith(".iam", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(path, topPath, StringComparison.OrdinalIgnoreCase)).ToList()
            ' The +1 counts the top assembly, which reports endPercent after it is sorted. With 3
            ' sub-assemblies over 0..100, the loop reports 25, 50 and 75, and 100 follows the top assembly.
            Dim total = subAssemblies.Count + 1
            Dim index = 0

            For Each filePath In subAssemblies
                Dim doc As Inventor.Document = Nothing
                Try
                    reportStatus?.Invoke($"🔄 Sortowanie: {Path.GetFileName(filePath)} ({index + 1}/{total})")
                    ' The document is opened visible and activated, so the command executed next
                    ' runs against it as the active document.
                    doc = inventorApp.Documents.Open(filePath, True)
                    doc.Activate()
                    ' Execute2(True) runs the command synchronously, and the 300 ms pause comes
                    ' before the save.
                    inventorApp.CommandManager.ControlDefinitions("AssemblyBonusTools_AlphaSortComponentsCmd").Execute2(True)
                    Thread.Sleep(300)
                    ' Save2(True) also saves dependents; Close(True) then closes without a save
                    ' prompt because the document has just been saved.
                    doc.Save2(True)
                    doc.Close(True)
                Catch ex As Exception
                    reportStatus?.Invoke($"❌ Błąd: {Path.GetFileName(filePath)} - {ex.Message}")
                    ' After a failure, the document is closed without saving if it got opened. A
                    ' failing close is swallowed so the loop moves on to the next file.
                    If doc IsNot Nothing Then
                        Try
                            doc.Close(True)
                        Catch
                        End Try
                    End If
                End Try
                ' index advances on failure too, so the percentage still climbs. With start 20,
                ' end 60 and 3 sub-assemblies (total 4), the first report is 20 + 0.25 * 40 = 30.
                ' With total 3 over 0..100, CInt turns 33.33 into 33.
                index += 1
                Dim percent = CInt(startPercent + ((index / total) * (endPercent - startPercent)))
                reportProgress?.Report(percent)
            Next

            Try
                ' The caller's top document is only activated and saved here, never opened or
                ' closed.
                topAssemblyDoc.Activate()
                reportStatus?.Invoke($"🔄 Sortowanie: {Path.GetFileName(topPath)} ({index + 1}/{total})")
                inventorApp.CommandManager.ControlDefinitions("AssemblyBonusTools_AlphaSortComponentsCmd").Execute2(True)
                Thread.Sleep(300)
                topAssemblyDoc.Save2(True)
            Catch ex As Exception
                reportStatus?.Invoke($"❌ Błąd głównego złożenia: {Path.GetFileName(topPath)} - {ex.Message}")
            End Try
            ' endPercent is reported even when sorting the top assembly failed.
            reportProgress?.Report(endPercent)
            reportStatus?.Invoke("✅ Sortowanie wszystkich złożeń zakończone.")
        Catch ex As Exception
            ' This catches what the inner handlers miss, for example a Nothing topAssemblyDoc or
            ' filteredMap failing before the loop.
            reportStatus?.Invoke("❌ Błąd ogólny sortowania: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asynchroniczna wersja sortowania (z IProgress i status callback)
    ''' </summary>
    Public Shared Async Function SortAssembliesFromMapAsync(inventorApp As Inventor.Application,
                                                        filteredMap As Dictionary(Of String, List(Of String)),
                                                        topAssemblyDoc As Inventor.AssemblyDocument,
                                                        reportProgress As IProgress(Of Integer),
                                                        reportStatus As Action(Of String),
                                                        Optional startPercent As Integer = 0,
                                                        Optional endPercent As Integer = 100) As Task
        ' Task.Run unwraps the task returned by the async lambda, so awaiting it waits for every
        ' document, including the delays.
        Await Task.Run(Async Function()
            Try
                Dim topPath As String = topAssemblyDoc.FullFileName
                Dim subAssemblies = filteredMap.Keys.Where(Function(path) path.EndsWith(".iam", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(path, topPath, StringComparison.OrdinalIgnoreCase)).ToList()
                Dim total = subAssemblies.Count + 1
                Dim index = 0

                For Each filePath In subAssemblies
                    Dim doc As Inventor.Document = Nothing
                    Try
                        reportStatus?.Invoke($"🔄 Sortowanie: {Path.GetFileName(filePath)} ({index + 1}/{total})")
                        doc = inventorApp.Documents.Open(filePath, True)
                        doc.Activate()
                        inventorApp.CommandManager.ControlDefinitions("AssemblyBonusTools_AlphaSortComponentsCmd").Execute2(True)
                        ' Same pause as the synchronous version, but the thread is freed while
                        ' waiting rather than blocked.
                        Await Task.Delay(300)
                        doc.Save2(True)
                        doc.Close(True)
                    Catch ex As Exception
                        reportStatus?.Invoke($"❌ Błąd: {Path.GetFileName(filePath)} - {ex.Message}")
                        If doc IsNot Nothing Then
                            Try
                                doc.Close(True)
                            Catch
                            End Try
                        End If
                    End Try
                    ' Same progress arithmetic as the synchronous version: index counts failed
                    ' documents as well.
                    index += 1
                    Dim percent = CInt(startPercent + ((index / total) * (endPercent - startPercent)))
                    reportProgress?.Report(percent)
                Next

                Try
                    ' Like the synchronous version, the top document is saved but left open.
                    topAssemblyDoc.Activate()
                    reportStatus?.Invoke($"🔄 Sortowanie: {Path.GetFileName(topPath)} ({index + 1}/{total})")
                    inventorApp.CommandManager.ControlDefinitions("AssemblyBonusTools_AlphaSortComponentsCmd").Execute2(True)
                    Await Task.Delay(300)
                    topAssemblyDoc.Save2(True)
                Catch ex As Exception
                    reportStatus?.Invoke($"❌ Błąd głównego złożenia: {Path.GetFileName(topPath)} - {ex.Message}")
                End Try
                reportProgress?.Report(endPercent)
                reportStatus?.Invoke("✅ Sortowanie wszystkich złożeń zakończone.")
            Catch ex As Exception
                reportStatus?.Invoke("❌ Błąd ogólny sortowania: " & ex.Message)
            End Try
        End Function)
    End Function

End Class
