Imports System.Reflection
Imports EVTAVO

' The add-in's start as far as it runs without WPF: the login id, the licence cache that gates the
' buttons, and the resources the add-in reads.
Public Class StartTests

    Public Class InventorWithLogin
        Public Property LoginUserId As String
    End Class

    <Fact>
    Public Sub LoginIdIsTheInventorUserOrElseAStableHardwareId()
        Assert.Equal("A360:jan.kowalski", RoboLoginIdResolver.GetEffectiveLoginId(New InventorWithLogin With {.LoginUserId = "  jan.kowalski "}))

        ' No login (blank, or an application without the property) falls back to the machine.
        Dim hw = RoboLoginIdResolver.GetEffectiveLoginId(New InventorWithLogin With {.LoginUserId = " "})
        Assert.Matches("^HW:[0-9a-f]{64}$", hw)
        Assert.Equal(hw, RoboLoginIdResolver.GetEffectiveLoginId(New Inventor.Application()))
    End Sub

    <Fact>
    Public Sub NoCachedLicenceRefusesEveryFeatureAndAlertsWithTheId()
        LicenseCacheManager.InitFromCache("HW:no-licence-test-" & Guid.NewGuid().ToString("N"))

        Assert.Null(LicenseCacheManager.GetLicenseDate("EVTAVO"))
        Assert.False(LicenseCacheManager.IsFeatureActive("ROBOEXTRAS_DRAW"))
        Assert.False(LicenseCacheManager.HasAnyActiveLicense())
        Dim alert = LicenseCacheManager.BuildDailyAlert("HW:abc")
        Assert.True(alert.ShouldShow)
        Assert.Contains("Nie znaleziono żadnych licencji", alert.Message)
        Assert.Contains("ID: HW:abc", alert.Message)
    End Sub

    ' The lock that ROBO START and ROBO CLEANER check: this Inventor's own lock and the lock of an
    ' ended process are no conflict; the stale one is cleared.
    <Fact>
    Public Sub WorkspaceLockIsOwnAndStaleLocksAreNoConflict()
        Dim app As New Inventor.Application()
        Dim ws = "C:\Projekty\Start-" & Guid.NewGuid().ToString("N")
        app.DesignProjectManager.ActiveDesignProject.WorkspacePath = ws
        Dim lockDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TELDENEX", "WorkspaceLocks")
        Dim key = System.Text.RegularExpressions.Regex.Replace(ws.ToLowerInvariant(), "[^a-z0-9]", "_")
        Dim ownLock = Path.Combine(lockDir, System.Diagnostics.Process.GetCurrentProcess().Id & "_" & key & ".lock")
        Dim staleLock = Path.Combine(lockDir, "999999999_" & key & ".lock")
        Try
            WorkspaceUsageManager.RegisterCurrentWorkspace(app)
            Assert.True(File.Exists(ownLock))
            File.WriteAllText(staleLock, "")

            Assert.False(WorkspaceUsageManager.IsWorkspaceConflicted(app))
            Assert.False(File.Exists(staleLock))

            WorkspaceUsageManager.Unregister()
            Assert.False(File.Exists(ownLock))
        Finally
            WorkspaceUsageManager.Unregister()
            If File.Exists(staleLock) Then File.Delete(staleLock)
        End Try
    End Sub

    <Fact>
    Public Sub EmbeddedResourcesAreReadByTheirNames()
        ' The hole table: 4.2 mm is the M5 tap drill (diameters in cm, as Inventor measures).
        Dim hit = HoleMapResolver.LoadFromEmbeddedCsv("hole_diameter_mapping.csv").Resolve(0.42)
        Assert.True(hit.IsExact)
        Assert.Equal("THREADED", hit.HoleType)
        Assert.Equal("M5x0.8", hit.Spec)

        LocalizationManager.ApplyLanguage("pl")
        Assert.Equal("Ustawienia", Strings.Settings_WindowTitle)

        Assert.Equal(16, Global.EVTAVO.My.Resources.Resources.ROBO_SAVE_16x16.Width)
    End Sub

    ' Ctrl+S on the active drawing runs ROBO SAVE instead, when the setting is on, through
    ' RoboSaveProxy's guard.
    <Fact>
    Public Sub SaveOfTheActiveDrawingRunsRoboSaveInstead()
        Dim app As New Inventor.Application()
        Dim dwg = app.Documents.Add(Inventor.DocumentTypeEnum.kDrawingDocumentObject)
        Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N") & ".idw")
        Dim runs As Integer = 0
        Dim interceptor As New RoboSaveInterceptor(app, Function(a)
                                                            runs += 1
                                                            Return True
                                                        End Function)
        Dim saved = Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor
        Try
            Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor = True
            interceptor.Attach()
            Assert.Equal(Inventor.HandlingCodeEnum.kEventHandled, app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore))
            dwg.SaveAs(path, False)
            Assert.Equal(2, runs)

            ' Only before the save, and only of the active drawing.
            app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kAfter)
            app.ApplicationEvents.RaiseSaveDocument(app.Documents.Add(Inventor.DocumentTypeEnum.kPartDocumentObject), Inventor.EventTimingEnum.kBefore)
            Assert.Equal(2, runs)

            interceptor.Detach()
            app.ActiveDocument = dwg
            app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore)
            Assert.Equal(2, runs)
        Finally
            interceptor.Detach()
            Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor = saved
            If System.IO.File.Exists(path) Then System.IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub TheGuardKeepsRoboSaveOutOfMassDrawBlockedOrNestedSaves()
        Dim app As New Inventor.Application()
        Dim dwg = app.Documents.Add(Inventor.DocumentTypeEnum.kDrawingDocumentObject)
        Dim runs As Integer = 0
        Dim inner As Inventor.HandlingCodeEnum = Inventor.HandlingCodeEnum.kEventHandled
        ' ROBO SAVE saves the drawing itself: that nested save goes Inventor's own way.
        Dim interceptor As New RoboSaveInterceptor(app, Function(a)
                                                            runs += 1
                                                            inner = app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore)
                                                            Return False
                                                        End Function)
        Dim saved = Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor
        Try
            Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor = True
            interceptor.Attach()

            ' A failed ROBO SAVE leaves the save to Inventor.
            Assert.Equal(Inventor.HandlingCodeEnum.kEventNotHandled, app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore))
            Assert.Equal(1, runs)
            Assert.Equal(Inventor.HandlingCodeEnum.kEventNotHandled, inner)

            RoboSaveProxy.BeginMassDrawScope()
            Try
                app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore)
            Finally
                RoboSaveProxy.EndMassDrawScope()
            End Try
            RoboSaveProxy.Blocked = True
            Try
                app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore)
            Finally
                RoboSaveProxy.Blocked = False
            End Try
            Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor = False
            app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore)
            Assert.Equal(1, runs)

            ' The guard was released: the next save runs ROBO SAVE again.
            Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor = True
            app.ApplicationEvents.RaiseSaveDocument(dwg, Inventor.EventTimingEnum.kBefore)
            Assert.Equal(2, runs)
        Finally
            interceptor.Detach()
            Global.EVTAVO.My.MySettings.Default.EnableSaveInterceptor = saved
        End Try
    End Sub
End Class
