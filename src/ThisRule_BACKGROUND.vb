' Toggles the viewport between a presentation look (a scheme whose name suggests presentation,
' with a one-color background) and the scheme and background that were active before. `Start`
' keeps its toggle flag and the previous scheme name and background in application settings, so
' the toggle survives between runs. `CaptureCurrentState`, `ApplyWhiteModeForCurrentDocument` and
' `RestoreCapturedState` do the same job in memory only: capture once, apply as often as needed,
' then restore, which also clears the snapshot. Nearly every call into the application is wrapped
' in Try, so a failing step is skipped and the rest still runs.
Imports Inventor
Imports Microsoft.Win32

Public Class ThisRule_BACKGROUND

    Private ReadOnly _inventor As Inventor.Application
    ''' <summary>
    ''' Only meaningful while `_stateCaptured` is True. An empty value makes `RestoreCapturedState`
    ''' skip scheme activation but still restore the background.
    ''' </summary>
    Private _capturedSchemeName As String = ""
    Private _capturedBgType As BackgroundTypeEnum = BackgroundTypeEnum.kGradientBackgroundType
    ''' <summary>
    ''' Set by `CaptureCurrentState` and cleared by `RestoreCapturedState`. Repeated captures
    ''' therefore keep the first snapshot, and a restore without a capture does nothing.
    ''' </summary>
    Private _stateCaptured As Boolean = False

    Public Sub New(ByVal app As Inventor.Application)
        _inventor = app
    End Sub

    Public Sub Start()
        If _inventor Is Nothing Then Return

        Dim activeScheme As ColorScheme = Nothing
        Try
            activeScheme = _inventor.ActiveColorScheme
        Catch
            Return
        End Try

        If activeScheme Is Nothing Then Return

        Dim currentActiveName As String = ""
        Try
            currentActiveName = activeScheme.Name
        Catch
            currentActiveName = ""
        End Try

        Dim currentBgType As BackgroundTypeEnum = BackgroundTypeEnum.kGradientBackgroundType
        Try
            currentBgType = _inventor.ColorSchemes.BackgroundType
        Catch
        End Try

        Dim isWhiteMode As Boolean = False
        Dim previousSchemeName As String = ""
        ' Fallback stored value used when the setting cannot be read; it is cast back to
        ' `BackgroundTypeEnum` on restore.
        Dim previousBgTypeValue As Integer = 52738

        Try
            isWhiteMode = My.Settings.BgToggle_IsWhiteMode
        Catch
        End Try

        Try
            previousSchemeName = My.Settings.BgToggle_PreviousSchemeName
        Catch
            previousSchemeName = ""
        End Try

        Try
            previousBgTypeValue = My.Settings.BgToggle_PreviousBackgroundTypeValue
        Catch
            previousBgTypeValue = 52738
        End Try

        Dim currentNameLooksPresentation As Boolean = IsPresentationLikeName(currentActiveName)
        Dim currentBgLooksColor As Boolean = (currentBgType = BackgroundTypeEnum.kOneColorBackgroundType)

        ' All three must hold to switch back. If the user has left the presentation scheme by hand
        ' while the flag is still True, the name test fails, so the code falls through and records
        ' the current state as the new "previous" before entering white mode again.
        Dim shouldRestoreBlack As Boolean = (isWhiteMode AndAlso currentNameLooksPresentation AndAlso currentBgLooksColor)

        If shouldRestoreBlack Then
            ' With no stored name the scheme is left as it is, but the background below is still
            ' restored.
            If Not String.IsNullOrWhiteSpace(previousSchemeName) Then
                Dim prevScheme As ColorScheme = FindSchemeByName(previousSchemeName)
                If Not prevScheme Is Nothing Then
                    Try
                        prevScheme.Activate()
                    Catch
                    End Try
                End If
            End If

            Try
                ' If the stored integer is not accepted as a background type, a gradient
                ' background is set instead.
                _inventor.ColorSchemes.BackgroundType = CType(previousBgTypeValue, BackgroundTypeEnum)
            Catch
                Try
                    _inventor.ColorSchemes.BackgroundType = BackgroundTypeEnum.kGradientBackgroundType
                Catch
                End Try
            End Try

            Try
                ' Clearing the flag makes the next `Start` enter white mode again.
                My.Settings.BgToggle_IsWhiteMode = False
                My.Settings.Save()
            Catch
            End Try

            Return
        End If

        ' Stores the values read at the top of the method, before anything is changed, so they
        ' describe the non-presentation state.
        Try
            My.Settings.BgToggle_PreviousSchemeName = currentActiveName
            My.Settings.BgToggle_PreviousBackgroundTypeValue = CType(currentBgType, Integer)
            My.Settings.BgToggle_IsWhiteMode = True
            My.Settings.Save()
        Catch
        End Try

        ' When no presentation-like scheme exists, only the background changes. The next `Start`
        ' then sees a name that does not match and records the current state again instead of
        ' restoring.
        Dim schemePresentation As ColorScheme = FindPresentationScheme()
        If Not schemePresentation Is Nothing Then
            Try
                schemePresentation.Activate()
            Catch
            End Try
        End If

        Try
            _inventor.ColorSchemes.BackgroundType = BackgroundTypeEnum.kOneColorBackgroundType
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tries exact, case-insensitive names in order ("Prezentacja" first, then "Presentation").
    ''' Then returns the first scheme in the collection whose lowercased name contains "prezent" or
    ''' "present". Returns Nothing if nothing matches or if reading the collection throws.
    ''' </summary>
    Private Function FindPresentationScheme() As ColorScheme
        Dim candidates() As String = {
            "Prezentacja",
            "Presentation"
        }

        For i As Integer = 0 To candidates.Length - 1
            Dim schemeExact As ColorScheme = FindSchemeByName(candidates(i))
            If Not schemeExact Is Nothing Then
                Return schemeExact
            End If
        Next

        Try
            Dim count As Integer = _inventor.ColorSchemes.Count
            ' The color scheme collection is indexed from 1 to Count.
            For i As Integer = 1 To count
                Dim scheme As ColorScheme = _inventor.ColorSchemes(i)
                If scheme Is Nothing Then Continue For

                Dim nm As String = ""
                Try
                    nm = scheme.Name
                Catch
                    nm = ""
                End Try

                If String.IsNullOrWhiteSpace(nm) Then Continue For

                Dim low As String = nm.ToLowerInvariant()
                If low.Contains("prezent") OrElse low.Contains("present") Then
                    Return scheme
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first scheme in collection order whose name equals the argument, ignoring case.
    ''' A blank argument returns Nothing without touching the collection. An unreadable name is
    ''' treated as "" and cannot match.
    ''' </summary>
    Private Function FindSchemeByName(ByVal nameToFind As String) As ColorScheme
        If String.IsNullOrWhiteSpace(nameToFind) Then Return Nothing

        Try
            Dim count As Integer = _inventor.ColorSchemes.Count
            For i As Integer = 1 To count
                Dim scheme As ColorScheme = _inventor.ColorSchemes(i)
                If scheme Is Nothing Then Continue For

                Dim nm As String = ""
                Try
                    nm = scheme.Name
                Catch
                    nm = ""
                End Try

                If String.Equals(nm, nameToFind, StringComparison.OrdinalIgnoreCase) Then
                    Return scheme
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    Private Function IsPresentationLikeName(ByVal schemeName As String) As Boolean
        If String.IsNullOrWhiteSpace(schemeName) Then Return False

        Dim low As String = schemeName.ToLowerInvariant()
        ' For example, "Prezentacja" becomes "prezentacja", which contains "prezent", and "My
        ' Presentation" contains "present"; both give True.
        Return low.Contains("prezent") OrElse low.Contains("present")
    End Function

    ''' <summary>
    ''' Only the first call after construction or after a restore records anything. A scheme name
    ''' that cannot be read is stored as "", and a background that cannot be read is stored as
    ''' gradient.
    ''' </summary>
    Public Sub CaptureCurrentState()

        If _inventor Is Nothing Then Return

        If _stateCaptured Then Return

        Try
            Dim activeScheme As ColorScheme = _inventor.ActiveColorScheme
            If Not activeScheme Is Nothing Then
                Try
                    _capturedSchemeName = activeScheme.Name
                Catch
                    _capturedSchemeName = ""
                End Try
            End If
        Catch
            _capturedSchemeName = ""
        End Try

        Try
            _capturedBgType = _inventor.ColorSchemes.BackgroundType
        Catch
            _capturedBgType = BackgroundTypeEnum.kGradientBackgroundType
        End Try

        _stateCaptured = True
    End Sub

    ''' <summary>
    ''' Does not depend on a capture. To get the old look back afterwards, `CaptureCurrentState`
    ''' must be called before this.
    ''' </summary>
    Public Sub ApplyWhiteModeForCurrentDocument()
        If _inventor Is Nothing Then Return

        Dim schemePresentation As ColorScheme = FindPresentationScheme()

        If Not schemePresentation Is Nothing Then
            Try
                schemePresentation.Activate()
            Catch
            End Try
        End If

        Try
            _inventor.ColorSchemes.BackgroundType = BackgroundTypeEnum.kOneColorBackgroundType
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Activates the captured scheme by name. It then sets the captured background, falling back to
    ''' gradient if that assignment throws.
    ''' </summary>
    Public Sub RestoreCapturedState()
        If _inventor Is Nothing Then Return
        If Not _stateCaptured Then Return

        If Not String.IsNullOrWhiteSpace(_capturedSchemeName) Then
            Dim scheme As ColorScheme = FindSchemeByName(_capturedSchemeName)
            If Not scheme Is Nothing Then
                Try
                    scheme.Activate()
                Catch
                End Try
            End If
        End If

        Try
            _inventor.ColorSchemes.BackgroundType = _capturedBgType
        Catch
            Try
                _inventor.ColorSchemes.BackgroundType = BackgroundTypeEnum.kGradientBackgroundType
            Catch
            End Try
        End Try

        ' Resetting the snapshot lets the next `CaptureCurrentState` take a fresh one.
        _stateCaptured = False
        _capturedSchemeName = ""
        _capturedBgType = BackgroundTypeEnum.kGradientBackgroundType
    End Sub

End Class
