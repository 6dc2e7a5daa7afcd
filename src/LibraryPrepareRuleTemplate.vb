' Supplies the STEROWANIE rule text from a text file embedded in the assembly.
' BuildSterowanieRuleText throws if the resource is missing or blank, then normalizes line endings
' to CRLF and trims the text.
Option Strict Off
Option Explicit On

Public NotInheritable Class LibraryPrepareRuleTemplate

    ''' <summary>
    ''' Nazwa pliku zasobu osadzonego w dll.
    ''' Musi istnieć jako Embedded Resource w projekcie.
    ''' </summary>
    Private Const RuleResourceFileName As String = "STEROWANIE_UNIWERSALNE_V1.txt"

    ''' <summary>
    ''' Private constructor prevents instances, since all members are shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Zwraca aktualny tekst reguły STEROWANIE.
    ''' Źródło prawdy: plik tekstowy osadzony w dll.
    ''' Nie ma już żadnego fallbacku do starej wbudowanej wersji.
    ''' </summary>
    Public Shared Function BuildSterowanieRuleText() As String
        Dim ruleText As String = ReadEmbeddedTextResource(RuleResourceFileName)

        If String.IsNullOrWhiteSpace(ruleText) Then
            Throw New InvalidOperationException(
                "Nie znaleziono zasobu z regułą STEROWANIE: " & RuleResourceFileName & vbCrLf &
                "Sprawdź, czy plik jest dodany do projektu jako Embedded Resource.")
        End If

        Return NormalizeRuleText(ruleText)
    End Function

    Private Shared Function ReadEmbeddedTextResource(fileName As String) As String
        Dim asm = System.Reflection.Assembly.GetExecutingAssembly()
        Dim resourceName As String = Nothing

        ' The first resource whose name ends with the file name, ignoring case, is used.
        For Each name In asm.GetManifestResourceNames()
            If name.EndsWith("." & fileName, StringComparison.OrdinalIgnoreCase) _
               OrElse name.EndsWith(fileName, StringComparison.OrdinalIgnoreCase) Then
                resourceName = name
                Exit For
            End If
        Next

        If String.IsNullOrWhiteSpace(resourceName) Then
            Return Nothing
        End If

        Using stream = asm.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then Return Nothing
            ' Reads as UTF-8 unless a byte order mark indicates another encoding.
            Using reader = New IO.StreamReader(stream, System.Text.Encoding.UTF8, True)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Private Shared Function NormalizeRuleText(text As String) As String
        If text Is Nothing Then Return ""
        ' CRLF is collapsed first so it is not doubled. For example, "a CRLF b CR c LF" becomes "a
        ' CRLF b CRLF c" after the trim.
        Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf).Trim()
    End Function

End Class
