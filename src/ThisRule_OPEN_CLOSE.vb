' Works on the active assembly only. For the top assembly and every referenced subassembly,
' constraints named with "OTW" or "ZAM" are suppressed or released according to the mode.
' Purchased parts get their opening parameters set as text, and the top assembly is rebuilt once
' at the end. All progress display goes through three wrappers that do nothing when the spinner is
' turned off.
Imports Inventor
Imports System.Windows.Forms
Imports Color = System.Windows.Media.Color

''' <summary>
''' Przełącza tryb „Open / Close / Neutral”: wycisza wiązania OTW / ZAM
''' w złożeniach i ustawia częściom kupowanym parametr
''' <c>OTWARCIE</c> / <c>LORBETOR_OTWARCIE</c>.
''' <remarks>
'''   Parametr otrzymuje wartości tekstowe:
'''   - "Otwarty"      – dla Open,
'''   - "Zamknięty"    – dla Close,
'''   - "" (pusty)     – dla Neutral.
''' </remarks>
''' </summary>
Public Class ThisRule_OPEN_CLOSE

    Public Enum StateMode
        Open
        Close
        Neutral
    End Enum

    Private ReadOnly _invApp As Inventor.Application
    Private ReadOnly _mode As StateMode
    Private ReadOnly spinnerManager As New SpinnerManagerWithoutWPFWindow()
    ''' <summary>
    ''' When False, `StartSpinner`, `StopSpinner` and `UpdateSpinner` return immediately, so the
    ''' rule runs without any progress display.
    ''' </summary>
    Private ReadOnly _showSpinner As Boolean

    ' ------------------------------------------------------------------ ctor
    Public Sub New(ByVal app As Inventor.Application,
                   ByVal mode As StateMode,
                   Optional showSpinner As Boolean = True)
        _invApp = app
        _mode = mode
        _showSpinner = showSpinner
    End Sub

    ' ----------------------------------------------------------------- API
    Public Sub Start()
        Try
            ' `TryCast` yields Nothing for parts and drawings, which ends the run with an error
            ' message.
            Dim asmDoc = TryCast(_invApp.ActiveDocument, AssemblyDocument)
            If asmDoc Is Nothing Then
                StartSpinner("Błędny kontekst…")
                StopSpinner(Color.FromRgb(200, 0, 0), "Bieżący dokument nie jest złożeniem.")
                Return
            End If

            Dim modeText = ModeLabel(_mode)
            StartSpinner("Ustawianie trybu: " & modeText & "…")

            UstawTryb(asmDoc)
            StopSpinner(Color.FromRgb(0, 180, 0), "Gotowe: " & modeText & ".")

        Catch ex As Exception
            ' Every outcome, including an exception thrown partway through, is reported through a
            ' start-and-stop pair of spinner calls.
            StartSpinner("Błąd krytyczny…")
            StopSpinner(Color.FromRgb(200, 0, 0), "Błąd: " & ex.Message)
        End Try
    End Sub

    ' Step 1 and 2 of Start, between its spinner calls: the constraints of the assembly and of every
    ' subassembly, and the purchased parts' parameters; then the rebuild.
    Private Sub UstawTryb(ByVal asmDoc As AssemblyDocument)
        ' === 1. Przetwarzanie głównego złożenia ===
        UpdateConstraints(asmDoc)

        ' === 2. Przetwarzanie WSZYSTKICH części z każdego podzłożenia ===
        For Each refDoc As Inventor.Document In asmDoc.AllReferencedDocuments

            UpdateSpinner("Aktualizuję: " & refDoc.DisplayName & "…")

            If TypeOf refDoc Is PartDocument Then
                Dim partDoc = CType(refDoc, PartDocument)
                ' Only parts with a purchased BOM structure have parameters changed; all other
                ' parts are skipped.
                If partDoc.ComponentDefinition.BOMStructure = BOMStructureEnum.kPurchasedBOMStructure Then
                    ' The previous `SilentOperation` value is put back in Finally, even if a
                    ' parameter assignment throws.
                    Dim wasSilent = _invApp.SilentOperation
                    Try
                        _invApp.SilentOperation = True
                        Dim uParams As UserParameters = partDoc.ComponentDefinition.Parameters.UserParameters
                        For Each uParam In uParams
                            ' "TEST" is matched case-sensitively and set to False in every mode,
                            ' unlike the two opening parameters, which are matched ignoring case.
                            If uParam.Name = "TEST" Then
                                uParam.Value = False
                            ElseIf String.Equals(CStr(uParam.Name), "OTWARCIE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(uParam.Name), "LORBETOR_OTWARCIE", StringComparison.OrdinalIgnoreCase) Then
                                Select Case _mode
                                    Case StateMode.Open
                                        uParam.Value = "Otwarty"
                                    Case StateMode.Close
                                        uParam.Value = "Zamknięty"
                                    Case StateMode.Neutral
                                        uParam.Value = ""
                                End Select
                            End If
                        Next
                    Finally
                        _invApp.SilentOperation = wasSilent
                    End Try
                End If
            ElseIf TypeOf refDoc Is AssemblyDocument Then
                UpdateConstraints(CType(refDoc, AssemblyDocument))
            End If
        Next

        ' A single rebuild of the top assembly after all referenced documents have been changed.
        asmDoc.Update2(True)
    End Sub

    ' -----------------------------------------------------------------------
    Private Sub UpdateConstraints(ByVal doc As AssemblyDocument)
        ' For example, "OTW_1" is released in Open and suppressed in Close and Neutral. A name
        ' containing both "OTW" and "ZAM" is suppressed in all three modes. Names containing
        ' neither are not touched.
        For Each c As AssemblyConstraint In doc.ComponentDefinition.Constraints
            Dim n As String = c.Name
            Dim hasOTW As Boolean = n.IndexOf("OTW", StringComparison.OrdinalIgnoreCase) >= 0
            Dim hasZAM As Boolean = n.IndexOf("ZAM", StringComparison.OrdinalIgnoreCase) >= 0
            If hasOTW OrElse hasZAM Then
                Select Case _mode
                    Case StateMode.Open : c.Suppressed = hasZAM
                    Case StateMode.Close : c.Suppressed = hasOTW
                    Case StateMode.Neutral : c.Suppressed = True
                End Select
            End If
        Next
    End Sub
    Private Function ModeLabel(ByVal m As StateMode) As String
        Select Case m
            Case StateMode.Open : Return "OTWARTY"
            Case StateMode.Close : Return "ZAMKNIĘTY"
            ' `Neutral` reaches `Case Else`.
            Case Else : Return "WYŁĄCZONE WIĄZANIA"
        End Select
    End Function

    Private Sub StartSpinner(ByVal text As String)
        If Not _showSpinner Then Return
        spinnerManager.StartForInventor(_invApp, text)
    End Sub
    Private Sub StopSpinner(ByVal color As Color, ByVal text As String)
        If Not _showSpinner Then Return
        spinnerManager.StopForInventor(color, text)
    End Sub
    Private Sub UpdateSpinner(ByVal text As String)
        If Not _showSpinner Then Return
        spinnerManager.UpdateStatus(text)
    End Sub
End Class
