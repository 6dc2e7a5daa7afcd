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

    Private Shared Function Press(app As Inventor.Application) As String
        Call New ThisRule_BACKGROUND(app).Start()
        Return CStr(CType(app.ActiveColorScheme, ColorScheme).Name)
    End Function

    ' From Inventor's sky scheme on a gradient, one press switches to the presentation scheme on one colour and
    ' keeps the old look in the settings; the next one brings the old scheme and background back.
    <Fact>
    Public Sub StartTogglesPresentationAndBack()
        Assert.Equal("Prezentacja", Press(_app))
        Assert.Equal(BackgroundTypeEnum.kOneColorBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
        Assert.True(MySettings.Default.BgToggle_IsWhiteMode)
        Assert.Equal("Niebo", MySettings.Default.BgToggle_PreviousSchemeName)
        Assert.Equal(CInt(BackgroundTypeEnum.kGradientBackgroundType), MySettings.Default.BgToggle_PreviousBackgroundTypeValue)

        Assert.Equal("Niebo", Press(_app))
        Assert.Equal(BackgroundTypeEnum.kGradientBackgroundType, CType(_app.ColorSchemes.BackgroundType, BackgroundTypeEnum))
        Assert.False(MySettings.Default.BgToggle_IsWhiteMode)
    End Sub

    ' In an Inventor whose presentation scheme is named otherwise (German) the scheme stays, the background
    ' goes one-colour, and the next press saves again instead of restoring.
    <Fact>
    Public Sub WithoutPresentationSchemeEachPressSavesAgain()
        Dim culture = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("de-DE")
            Dim german As New Inventor.Application()

            Assert.Equal("Himmel", Press(german))
            Assert.Equal(BackgroundTypeEnum.kOneColorBackgroundType, CType(german.ColorSchemes.BackgroundType, BackgroundTypeEnum))
            Assert.Equal(CInt(BackgroundTypeEnum.kGradientBackgroundType), MySettings.Default.BgToggle_PreviousBackgroundTypeValue)

            Assert.Equal("Himmel", Press(german))
            Assert.True(MySettings.Default.BgToggle_IsWhiteMode)
            Assert.Equal(CInt(BackgroundTypeEnum.kOneColorBackgroundType), MySettings.Default.BgToggle_PreviousBackgroundTypeValue)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = culture
        End Try
    End Sub
End Class
