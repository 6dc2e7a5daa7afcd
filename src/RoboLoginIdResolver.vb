' Builds a login identifier for the current session. It prefers "A360:" plus the Inventor login
' user id when the application object gives a non-blank one. Otherwise it uses "HW:" plus a
' SHA-256 hex digest of the machine's registry MachineGuid, or of machine name and user name when
' that value is missing or unreadable.
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Public Module RoboLoginIdResolver

    Public Function GetEffectiveLoginId(invApp As Object) As String
        Dim a360Id = GetA360Id(invApp)
        If Not String.IsNullOrWhiteSpace(a360Id) Then
            Return a360Id
        End If

        Return GetHwId()
    End Function

    Public Function GetA360Id(invApp As Object) As String
        Dim rawUserId = TryGetInventorLoginUserId(invApp)
        If String.IsNullOrWhiteSpace(rawUserId) Then
            Return ""
        End If

        Return "A360:" & rawUserId.Trim()
    End Function

    Public Function GetHwId() As String
        Return "HW:" & GetHardwareIdHash()
    End Function

    Private Function TryGetInventorLoginUserId(invApp As Object) As String
        Try
            ' The application is late-bound through CallByName, so a missing property, a Nothing
            ' object or a failed string conversion all land in the Catch and yield an empty
            ' result, which sends GetEffectiveLoginId to the hardware id.
            Dim rawUserId = CStr(CallByName(invApp, "LoginUserId", CallType.Get))
            If String.IsNullOrWhiteSpace(rawUserId) Then
                Return ""
            End If

            Return rawUserId
        Catch
            Return ""
        End Try
    End Function

    Private Function GetHardwareIdHash() As String
        Dim rawHardwareId As String = ""

        Try
            ' A missing key, denied access or a non-string value is treated as blank and falls
            ' through to the name-based fallback.
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                If key IsNot Nothing Then
                    rawHardwareId = CStr(key.GetValue("MachineGuid", ""))
                End If
            End Using
        Catch
            rawHardwareId = ""
        End Try

        If String.IsNullOrWhiteSpace(rawHardwareId) Then
            rawHardwareId = Environment.MachineName & "|" & Environment.UserName
        End If

        ' Trimming and lowercasing first make case and surrounding spaces irrelevant to the hash.
        ' The digest is 32 bytes written as "x2", giving 64 lowercase hex characters.
        Return Sha256Hex(rawHardwareId.Trim().ToLowerInvariant())
    End Function

    Private Function Sha256Hex(text As String) As String
        Dim data = Encoding.UTF8.GetBytes(text)

        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(data)

            Dim builder As New StringBuilder(hash.Length * 2)
            For Each value As Byte In hash
                builder.Append(value.ToString("x2"))
            Next

            Return builder.ToString()
        End Using
    End Function

End Module
