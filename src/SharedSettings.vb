Imports Newtonsoft.Json
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Class SharedSettings
    ''' <summary>
    ''' The cache file lives in the per-user local application data folder, and Save creates its
    ''' directory when it is missing.
    ''' </summary>
    Private Shared settingsPath As String = Path.Combine(
       Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
       "TELDENEX", "LicenseCache", "license_cache.json")
    ''' <summary>
    ''' Keys are compared case-sensitively by the default dictionary comparer, although the prefix
    ''' checks ignore case.
    ''' </summary>
    Private Shared settings As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Endpoint that ReportTampering posts to; the report is skipped when this is blank.
    ''' </summary>
    Private Shared FlowUrl As String = "https://flow.example/powerautomate/automations/direct/workflows/YOUR_WORKFLOW_ID/triggers/manual/paths/invoke?api-version=1&sp=%2Ftriggers%2Fmanual%2Frun&sv=1.0&sig=YOUR_SIGNATURE"

    ''' <summary>
    ''' Loads once, on first use of the class. A missing file, a null deserialization or any
    ''' exception leaves an empty store. If the hash check fails, tampering is reported and the
    ''' whole store, not only the license keys, is discarded.
    ''' </summary>
    Shared Sub New()
        Try
            If File.Exists(settingsPath) Then
                Dim settingsJson As String = File.ReadAllText(settingsPath)
                settings = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(settingsJson)

                If settings Is Nothing Then settings = New Dictionary(Of String, String)

                If Not ValidateHash(settings) Then
                    ReportTampering()
                    settings = New Dictionary(Of String, String)
                End If
            End If
        Catch
            settings = New Dictionary(Of String, String)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes Hash only when license-prefixed keys exist and removes a stale Hash otherwise, so
    ''' ValidateHash later accepts a file that has no license keys. The file is then overwritten in
    ''' full.
    ''' </summary>
    Public Shared Sub Save()
        Dim hasLicenseData = settings.Keys.Any(Function(k) k.StartsWith("OfflineGraceUntil::", StringComparison.OrdinalIgnoreCase) _
                                            OrElse k.StartsWith("CachedJson::", StringComparison.OrdinalIgnoreCase) _
                                            OrElse k.StartsWith("LastCheck::", StringComparison.OrdinalIgnoreCase))

        If hasLicenseData Then
            Dim hash = ComputeHash(settings)
            settings("Hash") = hash
        Else
            If settings.ContainsKey("Hash") Then
                settings.Remove("Hash")
            End If
        End If

        Dim dir = Path.GetDirectoryName(settingsPath)
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)

        ' The Hash key itself is outside the hash input because it matches none of the prefixes.
        Dim json = JsonConvert.SerializeObject(settings)
        File.WriteAllText(settingsPath, json)
    End Sub

    ''' <summary>
    ''' Returns defaultValue, by default an empty string, when the key is absent.
    ''' </summary>
    Public Shared Function [Get](key As String, Optional defaultValue As String = "") As String
        If settings.ContainsKey(key) Then Return settings(key)
        Return defaultValue
    End Function

    ''' <summary>
    ''' Each Set rewrites the whole file at once.
    ''' </summary>
    Public Shared Sub [Set](key As String, value As String)
        settings(key) = value
        Save()
    End Sub

    ''' <summary>
    ''' Only keys with the three license prefixes are hashed, sorted case-insensitively so that
    ''' insertion order does not matter, as "key=value|" pieces followed by two fixed suffixes, and
    ''' the result is SHA-256 in lowercase hex. Example: a single key LastCheck::a with value x
    ''' contributes "LastCheck::a=x|". Keys without these prefixes can change without affecting the
    ''' hash.
    ''' </summary>
    Private Shared Function ComputeHash(data As Dictionary(Of String, String)) As String
        Dim sb As New StringBuilder()
        Dim filteredKeys = data.Keys.Where(Function(k) k.StartsWith("OfflineGraceUntil::", StringComparison.OrdinalIgnoreCase) _
                                            OrElse k.StartsWith("CachedJson::", StringComparison.OrdinalIgnoreCase) _
                                            OrElse k.StartsWith("LastCheck::", StringComparison.OrdinalIgnoreCase)) _
                                        .OrderBy(Function(k) k, StringComparer.OrdinalIgnoreCase)

        For Each key In filteredKeys
            sb.Append(key).Append("=").Append(data(key)).Append("|")
        Next

        sb.Append("ROBO_SHARED.SharedSettings")

        sb.Append("YOUR_HASH_SALT")

        Dim bytes = Encoding.UTF8.GetBytes(sb.ToString())
        Dim hashString As String
        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(bytes)
            hashString = BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using

        Return hashString
    End Function

    ''' <summary>
    ''' A store with no license keys is always valid, one with license keys but no Hash is invalid,
    ''' and otherwise the stored hash must match a recomputation, ignoring case.
    ''' </summary>
    Private Shared Function ValidateHash(data As Dictionary(Of String, String)) As Boolean
        Dim hasLicenseData = data.Keys.Any(Function(k) k.StartsWith("OfflineGraceUntil::", StringComparison.OrdinalIgnoreCase) _
                                            OrElse k.StartsWith("CachedJson::", StringComparison.OrdinalIgnoreCase) _
                                            OrElse k.StartsWith("LastCheck::", StringComparison.OrdinalIgnoreCase))

        If Not hasLicenseData Then
            Return True
        End If

        If Not data.ContainsKey("Hash") Then
            Return False
        End If

        Dim savedHash = data("Hash")
        Dim currentHash = ComputeHash(data)
        Return String.Equals(savedHash, currentHash, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Sends a JSON POST with user, domain, machine, local time and reason; every failure,
    ''' including a network error, is swallowed so loading continues.
    ''' </summary>
    Private Shared Sub ReportTampering()
        Try
            If String.IsNullOrWhiteSpace(FlowUrl) Then Exit Sub
            Dim req = CType(System.Net.WebRequest.Create(FlowUrl), System.Net.HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            Dim payload = $"{{""loginUserId"":""{Environment.UserName}@{Environment.UserDomainName}"",""machineName"":""{Environment.MachineName}"",""timestamp"":""{DateTime.Now:yyyy-MM-dd HH:mm:ss}"",""reason"":""InvalidHash""}}"
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(payload)
            req.ContentLength = data.Length

            Using stream As System.IO.Stream = req.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
        Catch
        End Try
    End Sub

End Class
