' Stores and checks an admin password for a library file, which is opened as a zip archive holding
' a "security.json" entry that serializes LibrarySecurityConfig. The public shared methods each
' re-read that entry through ReadConfig; the two setters change the loaded config and hand it to
' WriteConfig, which saves it through LibraryRepository.UpdateLibrary. Passwords are kept as a
' PBKDF2-SHA256 hash, a random salt and the iteration count used. LibraryManifest is a separate
' JSON record with lowercase key names.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' A new instance gets a fresh GUID as LibraryId, while a deserialized one keeps the stored id
''' whenever the JSON contains it.
''' </summary>
Public Class LibrarySecurityConfig
    Public Property SchemaVersion As Integer = 1
    Public Property LibraryId As String = Guid.NewGuid().ToString("D")
    Public Property AdminPassword As LibraryPasswordHash
    Public Property AdminSessionMinutes As Integer = 30
End Class

''' <summary>
''' The iteration count is stored next to the hash so that verification repeats the count used when
''' the hash was created, not the current ITERATIONS constant.
''' </summary>
Public Class LibraryPasswordHash
    Public Property Algorithm As String = "PBKDF2-HMAC-SHA256"
    Public Property Iterations As Integer
    Public Property Salt As String
    Public Property Hash As String
End Class

Public NotInheritable Class LibrarySecurity
    Private Const SECURITY_FILE As String = "security.json"
    ''' <summary>
    ''' Applies only to hashes made from now on; hashes already stored keep their own Iterations
    ''' value.
    ''' </summary>
    Private Const ITERATIONS As Integer = 200000
    Private Const SALT_BYTES As Integer = 16
    Private Const HASH_BYTES As Integer = 32

    Private Sub New()
    End Sub

    Public Shared Function IsPasswordConfigured(libraryPath As String) As Boolean
        Dim cfg = ReadConfig(libraryPath)
        ' Both salt and hash must be non-blank; the iteration count is not checked here.
        Return cfg IsNot Nothing AndAlso cfg.AdminPassword IsNot Nothing _
            AndAlso Not String.IsNullOrWhiteSpace(cfg.AdminPassword.Hash) _
            AndAlso Not String.IsNullOrWhiteSpace(cfg.AdminPassword.Salt)
    End Function

    Public Shared Function GetAdminSessionMinutes(libraryPath As String) As Integer
        Dim cfg = ReadConfig(libraryPath)
        ' A missing config or a value of zero or less gives 30; otherwise the value is capped at
        ' 480, so 45 stays 45 and 1000 becomes 480.
        If cfg Is Nothing OrElse cfg.AdminSessionMinutes <= 0 Then Return 30
        Return Math.Max(1, Math.Min(480, cfg.AdminSessionMinutes))
    End Function

    Public Shared Function VerifyAdminPassword(libraryPath As String, password As String) As Boolean
        ' An empty password is rejected before the library file is opened.
        If String.IsNullOrEmpty(password) Then Return False
        Dim cfg = ReadConfig(libraryPath)
        If cfg Is Nothing OrElse cfg.AdminPassword Is Nothing Then Return False
        Dim salt = Convert.FromBase64String(cfg.AdminPassword.Salt)
        Dim expected = Convert.FromBase64String(cfg.AdminPassword.Hash)
        ' The stored iteration count is used, so the derived bytes match only if the password,
        ' salt and count are all the same as when the hash was set.
        Dim actual = ComputeHash(password, salt, cfg.AdminPassword.Iterations)
        Return FixedTimeEquals(expected, actual)
    End Function

    Public Shared Sub SetAdminPassword(libraryPath As String, password As String)
        If String.IsNullOrWhiteSpace(password) Then Throw New InvalidOperationException("Hasło nie może być puste.")
        Dim cfg = ReadConfig(libraryPath)
        ' If the config is missing or unreadable, a fresh one is created with a new LibraryId, and
        ' that id is what gets saved.
        If cfg Is Nothing Then cfg = New LibrarySecurityConfig()
        Dim salt = CreateSalt()
        Dim hash = ComputeHash(password, salt, ITERATIONS)
        cfg.AdminPassword = New LibraryPasswordHash With {
            .Iterations = ITERATIONS,
            .Salt = Convert.ToBase64String(salt),
            .Hash = Convert.ToBase64String(hash)
        }
        WriteConfig(libraryPath, cfg)
    End Sub

    Public Shared Sub RemoveAdminPassword(libraryPath As String)
        Dim cfg = ReadConfig(libraryPath)
        ' The entry is written even when no password was set, so afterwards the archive always
        ' holds a security entry.
        If cfg Is Nothing Then cfg = New LibrarySecurityConfig()
        cfg.AdminPassword = Nothing
        WriteConfig(libraryPath, cfg)
    End Sub

    ''' <summary>
    ''' A missing file, no security entry, a corrupt archive or bad JSON yields Nothing, which the
    ''' callers treat as no password configured; I/O and access errors are passed to the caller.
    ''' </summary>
    Private Shared Function ReadConfig(libraryPath As String) As LibrarySecurityConfig
        Try
            If String.IsNullOrWhiteSpace(libraryPath) OrElse Not File.Exists(libraryPath) Then Return Nothing
            Using za = ZipFile.Open(libraryPath, ZipArchiveMode.Read)
                Dim entry = za.GetEntry(SECURITY_FILE)
                If entry Is Nothing Then Return Nothing
                Using sr As New StreamReader(entry.Open(), Encoding.UTF8)
                    ' JSON text of "null" also deserializes to Nothing, the same result as a
                    ' missing entry.
                    Return JsonConvert.DeserializeObject(Of LibrarySecurityConfig)(sr.ReadToEnd())
                End Using
            End Using
        Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException)
            Return Nothing
        End Try
    End Function

    Private Shared Sub WriteConfig(libraryPath As String, cfg As LibrarySecurityConfig)
        If String.IsNullOrWhiteSpace(libraryPath) Then Throw New InvalidOperationException("Brak ścieżki biblioteki.")
        If cfg Is Nothing Then cfg = New LibrarySecurityConfig()
        ' The bytes are built before UpdateLibrary is called, so the callback only has to store
        ' them under SECURITY_FILE.
        Dim content = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(cfg, Formatting.Indented))
        LibraryRepository.UpdateLibrary(libraryPath, Sub(ctx) ctx.AddOrReplaceBytes(content, SECURITY_FILE))
    End Sub

    Private Shared Function CreateSalt() As Byte()
        ' VB array bounds are inclusive, so SALT_BYTES - 1 gives exactly 16 bytes.
        Dim bytes(SALT_BYTES - 1) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return bytes
    End Function

    Private Shared Function ComputeHash(password As String, salt As Byte(), iterationCount As Integer) As Byte()
        Using pbkdf2 As New Rfc2898DeriveBytes(password, salt, iterationCount, HashAlgorithmName.SHA256)
            Return pbkdf2.GetBytes(HASH_BYTES)
        End Using
    End Function

    Private Shared Function FixedTimeEquals(a As Byte(), b As Byte()) As Boolean
        ' A difference in length returns at once; the byte-by-byte comparison below takes the same
        ' time only for arrays of equal length.
        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
        Dim diff As Integer = 0
        For i As Integer = 0 To a.Length - 1
            ' OR keeps every differing bit and the loop has no early exit; for example 0x5A
            ' against 0x5B leaves diff at 0x01, so the result is False.
            diff = diff Or (a(i) Xor b(i))
        Next
        Return diff = 0
    End Function
End Class

''' <summary>
''' The JsonProperty names give the file lowercase keys; the hash and the timestamp are kept as
''' strings rather than as parsed types.
''' </summary>
Public Class LibraryManifest
    <JsonProperty("schema")>
    Public Property Schema As Integer = 1

    <JsonProperty("libraryFile")>
    Public Property LibraryFile As String

    <JsonProperty("sha256")>
    Public Property Sha256 As String

    <JsonProperty("sizeBytes")>
    Public Property SizeBytes As Long

    <JsonProperty("updatedUtc")>
    Public Property UpdatedUtc As String
End Class
