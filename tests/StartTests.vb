Imports System.Reflection
Imports EVTAVO
Imports EVTAVO.My
Imports Inventor

' The add-in's start as far as it runs without WPF: the login id, the licence cache that gates the
' buttons, the resources the add-in reads, the ribbon's panels and the settings kept across a save.
Public Class StartTests

    <Fact>
    Public Sub LoginIdIsTheInventorUserOrElseAStableHardwareId()
        ' Nobody signed in to Inventor: the machine's id, the same for every application.
        Dim app As New Inventor.Application()
        Dim hw = RoboLoginIdResolver.GetEffectiveLoginId(app)
        Assert.Matches("^HW:[0-9a-f]{64}$", hw)
        Assert.Equal(hw, RoboLoginIdResolver.GetEffectiveLoginId(New Inventor.Application()))

        app.SignIn("jan.kowalski")
        Assert.Equal("A360:jan.kowalski", RoboLoginIdResolver.GetEffectiveLoginId(app))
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
        Dim ws = Path.Combine(Path.GetTempPath(), "Start-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(ws)
        StandInWorkspace.ActivateProject(app, ws)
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
            Directory.Delete(ws, True)
        End Try
    End Sub

    ' ROBO BACKGROUND saves the settings on every press; the next run still reads each string setting at
    ' its default (Mono writes one left at its default as empty unless it is set before the save).
    <Fact>
    Public Sub SettingsAtTheirDefaultsSurviveASave()
        Dim s = MySettings.Default
        Dim saved = (s.BgToggle_IsWhiteMode, s.BgToggle_PreviousSchemeName, s.BgToggle_PreviousBackgroundTypeValue)
        Dim app As New Inventor.Application()
        Try
            Call New ThisRule_BACKGROUND(app).Start()
            s.Reload()
            For Each name In {"TemplateBindingList", "MaterialPropertiesList", "Language"}
                Assert.Equal(CStr(s.Properties(name).DefaultValue), CStr(s(name)))
            Next
        Finally
            s.BgToggle_IsWhiteMode = saved.Item1
            s.BgToggle_PreviousSchemeName = saved.Item2
            s.BgToggle_PreviousBackgroundTypeValue = saved.Item3
            s.Save()
        End Try
    End Sub

    ' MASS DRAW's error window, with the entries MASS DRAW writes for a part file missing from disk and for a
    ' part ROBO DRAW finds no BOM row for: its copy button copies each entry's whole text after the first ":"
    ' (the missing file with its path, the part's file name). The window and the box that follows are closed
    ' by a timer.
    <Fact>
    Public Sub MassDrawErrorCopyTakesTheWholeTextAfterTheFirstColon()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        Dim copied As String = Nothing
        AddHandler timer.Tick, Sub()
                                   Dim forms = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                                   Dim box = forms.FirstOrDefault(Function(f) f.Text <> Strings.ListOfErrors)
                                   If box IsNot Nothing Then box.Close() : Return
                                   If forms.Count = 0 OrElse copied IsNot Nothing Then Return
                                   copied = ""
                                   forms(0).BeginInvoke(New Action(Sub()
                                                                       forms(0).Controls.OfType(Of System.Windows.Forms.Button)().Single().PerformClick()
                                                                       copied = System.Windows.Forms.Clipboard.GetText()
                                                                       forms(0).Close()
                                                                   End Sub))
                               End Sub
        timer.Start()
        Try
            Call New ThisRule_MassDraw(New Inventor.Application(), Nothing).ShowErrorDialog(
                New List(Of String) From {"Brak pliku: C:\Projekt\P-1.ipt", "Brak pozycji w BOM w: P-2.ipt"}, "0 s")
        Finally
            timer.Dispose()
        End Try
        Assert.Equal("C:\Projekt\P-1.ipt" & vbCrLf & "P-2.ipt", copied)
    End Sub
End Class

' Ctrl+S on the active drawing (EnableSaveInterceptor on) goes through RoboSaveInterceptor with the ROBO SAVE
' the add-in hands it. No EVTAVO licence can be had here, so the save gets past the licence check only
' beneath it: PrzechwycZapis, called as OnSaveDocument calls it (the attached handler stops at the check).
Public Class SaveInterceptorTests
    Inherits StandInWorkspace

    Private ReadOnly _interceptor As RoboSaveInterceptor

    Public Sub New()
        MyBase.New("evtavo-ctrls-")
        MySettings.Default.EnableSaveInterceptor = True ' its default
        LicenseCacheManager.InitFromCache("HW:no-licence-test-" & Guid.NewGuid().ToString("N"))
        _interceptor = New RoboSaveInterceptor(_app, AddressOf RoboSave)
        _interceptor.Attach()
    End Sub

    ' MyButton.TryUruchomRoboSave: True when ROBO SAVE met no blocking problem.
    Private Shared Function RoboSave(app As Inventor.Application) As Boolean
        Dim r = CommonTests.RoboSave(app)
        Return Not (r.BrakBom OrElse r.BrakWBom OrElse r.BladZapisu)
    End Function

    Private Function BeneathTheLicence(doc As Document) As HandlingCodeEnum
        Dim code = HandlingCodeEnum.kEventNotHandled
        OnSaveBeneathTheLicence(doc, EventTimingEnum.kBefore, Nothing, code)
        Return code
    End Function

    ' The interceptor's OnSaveDocument past its licence check.
    Private Sub OnSaveBeneathTheLicence(doc As _Document, timing As EventTimingEnum, context As NameValueMap, ByRef code As HandlingCodeEnum)
        Dim args As Object() = {doc, timing, code}
        GetType(RoboSaveInterceptor).GetMethod("PrzechwycZapis", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_interceptor, args)
        code = CType(args(2), HandlingCodeEnum)
    End Sub

    ' The drawing <ws>\Szkic.idw of assembly A-200, active.
    Private Function Drawing() As DrawingDocument
        Dim asm = _app.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject)
        asm.PropertySets("Design Tracking Properties")("Part Number").Value = "A-200"
        asm.SaveAs(Path.Combine(_ws, "A-200.iam"), False)
        Dim dwg = CType(_app.Documents.Add(DocumentTypeEnum.kDrawingDocumentObject), DrawingDocument)
        dwg.ActiveSheet.DrawingViews.AddBaseView(asm, _app.TransientGeometry.CreatePoint2d(15, 15), 1.0, ViewOrientationTypeEnum.kDefaultViewOrientation,
                                                 DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle)
        dwg.SaveAs(Path.Combine(_ws, "Szkic.idw"), False)
        dwg.Activate()
        Return dwg
    End Function

    ' Ctrl+S twice, as Inventor hands it on (the document's Save raising OnSaveDocument): on the drawing
    ' <ws>\Szkic.idw, then on ROBO SAVE's Drawings\A-200.idw that it leaves open. Before each the user types a
    ' description and over-types the drawing's part number. Each time ROBO SAVE writes A-200.idw with the new
    ' description and the model's part number, and Inventor's own save is cancelled: Szkic.idw stays as it was.
    <Fact>
    Public Sub CtrlSRunsRoboSaveAndCancelsInventorsSave()
        Dim original = System.IO.File.ReadAllBytes(Drawing().FullFileName)
        AddHandler _app.ApplicationEvents.OnSaveDocument, AddressOf OnSaveBeneathTheLicence
        For Each description In {"Rev A", "Rev B"}
            Dim tracking = _app.ActiveDocument.PropertySets("Design Tracking Properties")
            tracking("Description").Value = description
            tracking("Part Number").Value = "Szkic"
            _app.ActiveDocument.Save()

            tracking = New Inventor.Application().Documents.Open(Path.Combine(_ws, RoboFolders.DrawingsName, "A-200.idw"), False).PropertySets("Design Tracking Properties")
            Assert.Equal({description, "A-200"}, {CStr(tracking("Description").Value), CStr(tracking("Part Number").Value)})
            Assert.Equal(original, System.IO.File.ReadAllBytes(Path.Combine(_ws, "Szkic.idw")))
        Next
    End Sub

    ' The add-in's own save (marked ROBOAPI by RoboApiSaveHelper), a save while ROBO SAVE is saving, and
    ' MASS DRAW's saves go to Inventor untouched; the marker goes with its save, so the next Ctrl+S runs ROBO SAVE.
    <Fact>
    Public Sub OwnNestedAndMassDrawSavesGoToInventor()
        Dim dwg = Drawing()
        RoboSaveGuard.TryEnter()
        Try
            Assert.Equal(HandlingCodeEnum.kEventNotHandled, BeneathTheLicence(dwg))
        Finally
            RoboSaveGuard.ExitGuard()
        End Try
        RoboSaveProxy.BeginMassDrawScope()
        Try
            Assert.Equal(HandlingCodeEnum.kEventNotHandled, BeneathTheLicence(dwg))
        Finally
            RoboSaveProxy.EndMassDrawScope()
        End Try
        RoboApiSaveHelper.Save(dwg)
        Assert.Equal(HandlingCodeEnum.kEventNotHandled, BeneathTheLicence(dwg))
        Assert.False(Directory.Exists(Path.Combine(_ws, RoboFolders.DrawingsName)))
        Assert.False(dwg.AttributeSets.NameIsUsed(RoboApiSaveHelper.ApiFlagName))
        Assert.Equal(HandlingCodeEnum.kEventCanceled, BeneathTheLicence(dwg))
        Assert.True(System.IO.File.Exists(Path.Combine(_ws, RoboFolders.DrawingsName, "A-200.idw")))
    End Sub
End Class
