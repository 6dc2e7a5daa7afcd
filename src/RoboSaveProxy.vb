' Gives a user form static entry points into RoboSaveManager and RoboSaveGuard, first packing the
' loose string arguments into a SaveConfig. ExecuteSave turns any exception into a message box and
' a failed result with BladZapisu set, while CheckBomOnly lets exceptions reach the caller.
' ExecuteSaveManual runs ExecuteSave between starting and stopping a spinner in Inventor. It ends
' the spinner with a red or green status text picked from the result flags. The guard and
' mass-draw scope members pass straight through to RoboSaveGuard, so they read and change its
' shared state.
Imports Inventor
Imports System.IO.Compression
''' <summary>
''' Bezpieczny punkt wejścia dla UserForm.
''' </summary>
Public NotInheritable Class RoboSaveProxy
    ''' <summary>
    ''' The private constructor blocks instances, since every member here is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function ExecuteSave(app As Inventor.Application, workPath As String, folderRysunkow As String, materialMapString As String, additionalSuffixes As String) As RoboSaver.WynikAktualizacji
        Try
            Dim cfg As New SaveConfig With {
                .WorkPath = workPath,
                .FolderRysunkow = folderRysunkow,
                .MaterialMapString = materialMapString,
                .AdditionalSuffixes = additionalSuffixes
            }
            Return RoboSaveManager.ExecuteSave(app, cfg)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("ROBO_SAVE ERROR (ExecuteSave): " & ex.Message)
            Return New RoboSaver.WynikAktualizacji() With {.IsValid = False, .BladZapisu = True}
        End Try
    End Function

    ''' <summary>
    ''' There is no Try block here, so failures while building the config or running the check
    ''' propagate to the caller.
    ''' </summary>
    Public Shared Function CheckBomOnly(app As Inventor.Application, workPath As String, folderRysunkow As String, materialMapString As String, additionalSuffixes As String) As RoboSaver.WynikAktualizacji
        Dim cfg As New SaveConfig With {
            .WorkPath = workPath,
            .FolderRysunkow = folderRysunkow,
            .MaterialMapString = materialMapString,
            .AdditionalSuffixes = additionalSuffixes
        }
        Return RoboSaveManager.CheckBomOnly(app, cfg)
    End Function

    Public Shared Sub SaveOnly(ByVal doc As Inventor.Document)
        RoboSaveManager.SaveOnly(doc)
    End Sub

    Public Shared Function ExecuteSaveManual(app As Inventor.Application, workPath As String, folderRysunkow As String, materialMapString As String, additionalSuffixes As String) As RoboSaver.WynikAktualizacji
        Dim WynikManual As RoboSaver.WynikAktualizacji
        Dim spinnerManager = New SpinnerManagerWithoutWPFWindow()
        Try
            spinnerManager.StartForInventor(app, "ROBO SAVE - trwa zapis rysunku...")
            WynikManual = ExecuteSave(app, workPath, folderRysunkow, materialMapString, additionalSuffixes)
            ' The flags are tested in this order: missing BOM file, then missing BOM entry, then
            ' save error. The first true flag picks the red message, and only when all three are
            ' false does the spinner end in green.
            If WynikManual.BrakBom Then
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Brak pliku BOM")
            ElseIf WynikManual.BrakWBom Then
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Brak pozycji w BOM")
            ElseIf WynikManual.BladZapisu Then
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd zapisu rysunku")
            Else
                spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(0, 180, 0), "ROBO SAVE zakończony pomyślnie")
            End If
        Catch ex As Exception
            spinnerManager.StopForInventor(System.Windows.Media.Color.FromRgb(200, 0, 0), "Błąd ROBO SAVE: " & ex.Message)
            Return New RoboSaver.WynikAktualizacji() With {.IsValid = False, .BladZapisu = True}
        End Try
        Return WynikManual
    End Function

    Public Shared Function TryEnter() As Boolean
        Return RoboSaveGuard.TryEnter()
    End Function

    Public Shared Sub ExitGuard()
        RoboSaveGuard.ExitGuard()
    End Sub

    ''' <summary>
    ''' Setting this writes directly to the guard's shared flag, so the change affects every later
    ''' caller of RoboSaveGuard.
    ''' </summary>
    Public Shared Property Blocked As Boolean
        Get
            Return RoboSaveGuard.Blocked
        End Get
        Set(value As Boolean)
            RoboSaveGuard.Blocked = value
        End Set
    End Property

    Public Shared Sub BeginMassDrawScope()
        RoboSaveGuard.BeginMassDrawScope()
    End Sub

    Public Shared Sub EndMassDrawScope()
        RoboSaveGuard.EndMassDrawScope()
    End Sub

    Public Shared ReadOnly Property IsMassDrawScopeActive As Boolean
        Get
            Return RoboSaveGuard.IsMassDrawScopeActive
        End Get
    End Property
End Class
