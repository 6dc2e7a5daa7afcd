Imports EVTAVO.My
Imports Inventor

' ROBO BACKGROUND (job 9): ThisRule_BACKGROUND.Start toggles the viewport between a presentation scheme on a
' one-colour background and the look before it, which is kept in the user settings between presses.
Public Class BackgroundTests
    Implements IDisposable

    Private ReadOnly _app As New Inventor.Application()
    Private ReadOnly _saved As Tuple(Of Boolean, String, Integer)

    Public Sub New()
        Dim s = MySettings.Default
        _saved = Tuple.Create(s.BgToggle_IsWhiteMode, s.BgToggle_PreviousSchemeName, s.BgToggle_PreviousBackgroundTypeValue)
        s.BgToggle_IsWhiteMode = False
        s.BgToggle_PreviousSchemeName = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim s = MySettings.Default
        s.BgToggle_IsWhiteMode = _saved.Item1
        s.BgToggle_PreviousSchemeName = _saved.Item2
        s.BgToggle_PreviousBackgroundTypeValue = _saved.Item3
        s.Save()
    End Sub

    ' The application's schemes by name; the first is active, on the given background.
    Private Sub Schemes(background As BackgroundTypeEnum, ParamArray names As String())
        For Each n In names
            _app.ColorSchemes.AddItem(New ColorScheme() With {.Name = n})
        Next
        CType(_app.ColorSchemes(1), ColorScheme).Activate()
        _app.ColorSchemes.BackgroundType = background
    End Sub

    Private Function Press() As String
        Call New ThisRule_BACKGROUND(_app).Start()
        Return CStr(CType(_app.ActiveColorScheme, ColorScheme).Name)
    End Function

    ' One press switches to the presentation look and keeps the old one in the settings; the next one brings
    ' the old scheme and background back.
    <Fact>
    Public Sub StartTogglesPresentationAndBack()
        Schemes(BackgroundTypeEnum.kGradientBackgroundType, "Millennium", "Prezentacja")

        Assert.Equal("Prezentacja", Press())
        Assert.Equal(BackgroundTypeEnum.kOneColorBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
        Assert.True(MySettings.Default.BgToggle_IsWhiteMode)
        Assert.Equal("Millennium", MySettings.Default.BgToggle_PreviousSchemeName)
        Assert.Equal(CInt(BackgroundTypeEnum.kGradientBackgroundType), MySettings.Default.BgToggle_PreviousBackgroundTypeValue)

        Assert.Equal("Millennium", Press())
        Assert.Equal(BackgroundTypeEnum.kGradientBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
        Assert.False(MySettings.Default.BgToggle_IsWhiteMode)
    End Sub

    ' A look changed by hand after switching is not overwritten by a restore: it becomes the new previous
    ' look and presentation is applied again; the next press brings that hand-made look back.
    <Fact>
    Public Sub HandChangedLookBecomesThePreviousOne()
        Schemes(BackgroundTypeEnum.kGradientBackgroundType, "Millennium", "Presentation", "Niebo")
        Press()
        CType(_app.ColorSchemes("Niebo"), ColorScheme).Activate()

        Assert.Equal("Presentation", Press())
        Assert.True(MySettings.Default.BgToggle_IsWhiteMode)
        Assert.Equal("Niebo", MySettings.Default.BgToggle_PreviousSchemeName)
        Assert.Equal(CInt(BackgroundTypeEnum.kOneColorBackgroundType), MySettings.Default.BgToggle_PreviousBackgroundTypeValue)

        Assert.Equal("Niebo", Press())
        Assert.Equal(BackgroundTypeEnum.kOneColorBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
    End Sub

    ' An exact presentation name (any case) wins over one that only contains it, wherever it stands; without
    ' an exact one the first containing "prezent"/"present" serves.
    <Fact>
    Public Sub PresentationSchemeIsFoundExactFirstThenByPart()
        Schemes(BackgroundTypeEnum.kGradientBackgroundType, "Millennium", "Moja prezentacja", "PRESENTATION")
        Assert.Equal("PRESENTATION", Press())

        Dim other As New Inventor.Application()
        For Each n In {"Millennium", "Stara Presentation", "Moja prezentacja"}
            other.ColorSchemes.AddItem(New ColorScheme() With {.Name = n})
        Next
        CType(other.ColorSchemes(1), ColorScheme).Activate()
        MySettings.Default.BgToggle_IsWhiteMode = False
        Call New ThisRule_BACKGROUND(other).Start()
        Assert.Equal("Stara Presentation", CStr(CType(other.ActiveColorScheme, ColorScheme).Name))
    End Sub

    ' Without a presentation scheme the scheme stays, the background goes one-colour, and the next press saves
    ' again instead of restoring (the active name never looks like presentation).
    <Fact>
    Public Sub WithoutPresentationSchemeEachPressSavesAgain()
        Schemes(BackgroundTypeEnum.kGradientBackgroundType, "Millennium", "Niebo")

        Assert.Equal("Millennium", Press())
        Assert.Equal(BackgroundTypeEnum.kOneColorBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
        Assert.Equal(CInt(BackgroundTypeEnum.kGradientBackgroundType), MySettings.Default.BgToggle_PreviousBackgroundTypeValue)

        Assert.Equal("Millennium", Press())
        Assert.True(MySettings.Default.BgToggle_IsWhiteMode)
        Assert.Equal(CInt(BackgroundTypeEnum.kOneColorBackgroundType), MySettings.Default.BgToggle_PreviousBackgroundTypeValue)
    End Sub

    ' A restore whose stored scheme is blank or gone leaves the scheme as it is but still brings the
    ' background back and clears the flag.
    <Theory>
    <InlineData("")>
    <InlineData("Usunięty")>
    Public Sub RestoreWithoutStoredSchemeStillRestoresBackground(stored As String)
        Schemes(BackgroundTypeEnum.kOneColorBackgroundType, "Prezentacja", "Millennium")
        MySettings.Default.BgToggle_IsWhiteMode = True
        MySettings.Default.BgToggle_PreviousSchemeName = stored
        MySettings.Default.BgToggle_PreviousBackgroundTypeValue = CInt(BackgroundTypeEnum.kGradientBackgroundType)

        Assert.Equal("Prezentacja", Press())
        Assert.Equal(BackgroundTypeEnum.kGradientBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
        Assert.False(MySettings.Default.BgToggle_IsWhiteMode)
    End Sub

    ' Without an active scheme the press does nothing and keeps the settings as they were.
    <Fact>
    Public Sub NoActiveSchemeChangesNothing()
        _app.ColorSchemes.AddItem(New ColorScheme() With {.Name = "Prezentacja"})
        _app.ColorSchemes.BackgroundType = BackgroundTypeEnum.kGradientBackgroundType

        Call New ThisRule_BACKGROUND(_app).Start()

        Assert.Null(_app.ActiveColorScheme)
        Assert.Equal(BackgroundTypeEnum.kGradientBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
        Assert.False(MySettings.Default.BgToggle_IsWhiteMode)
    End Sub
End Class
