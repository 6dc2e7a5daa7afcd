Option Strict On
Option Explicit On

Imports System
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports System.Collections.Generic

''' <summary>
''' All state is shared across the process. Only InitFromCache fills _data. GetAllLicenses writes
''' the server reply to SharedSettings but leaves _data alone, so InitFromCache must run after a
''' fetch before the query and message methods see the new values.
''' </summary>
Public Class LicenseCacheManager
    ' cache w pamięci (RAM)
    Private Shared _data As Dictionary(Of String, String)

    ''' <summary>
    ''' Inicjalizacja cache z ostatniego JSON-a z SharedSettings.
    ''' </summary>
    Public Shared Sub InitFromCache(loginId As String)
        ' A blank login resets the cache to empty, so a previous user's entries do not stay in
        ' memory.
        If String.IsNullOrWhiteSpace(loginId) Then
            _data = New Dictionary(Of String, String)
            Exit Sub
        End If

        ' This key must match the one GetAllLicenses writes, or the cached reply is never found.
        Dim key = "CachedJson::" & loginId
        Dim json = SharedSettings.Get(key, "")

        If String.IsNullOrWhiteSpace(json) Then
            _data = New Dictionary(Of String, String)
            Exit Sub
        End If

        Try
            ' Expects a flat JSON object that maps each feature key to expiry text. Malformed
            ' JSON, or JSON that cannot map to string pairs, throws and ends in an empty cache. A
            ' literal null deserializes to Nothing, which the next line handles.
            _data = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(json)
            If _data Is Nothing Then _data = New Dictionary(Of String, String)
        Catch
            _data = New Dictionary(Of String, String)
        End Try
    End Sub

    ' ============ API PUBLIC ============

    Public Shared Function GetLicenseDate(featureKey As String) As Date?
        ' Returns Nothing in three cases: the cache was never initialized, the key is absent, or
        ' its value does not parse as a date.
        If _data Is Nothing OrElse Not _data.ContainsKey(featureKey) Then Return Nothing

        Dim raw As String = _data(featureKey)
        Dim d As Date

        If TryParseExpiry(raw, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts the login id as JSON and stores the raw reply and today's date. It then stores an
    ''' offline grace date. Any exception is swallowed, including the exception GetResponse throws
    ''' for HTTP error statuses, so the caller gets no signal of failure and earlier settings stay
    ''' as they were.
    ''' </summary>
    Public Shared Sub GetAllLicenses(loginId As String, endpoint As String)
        If String.IsNullOrWhiteSpace(loginId) Then Exit Sub
        If String.IsNullOrWhiteSpace(endpoint) Then Exit Sub

        Try
            Dim request = DirectCast(WebRequest.Create(endpoint), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"

            ' Doubled braces in the interpolated string produce literal braces, so the body is an
            ' object with the single property loginUserId.
            Dim json = $"{{""loginUserId"":""{loginId}""}}"
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(json)
            request.ContentLength = bytes.Length

            Using stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using

            Using resp = DirectCast(request.GetResponse(), HttpWebResponse)
                Using reader = New StreamReader(resp.GetResponseStream())
                    Dim responseText = reader.ReadToEnd()

                    ' Both settings are saved before the reply is parsed. A reply that fails to
                    ' deserialize still counts as today's check, and InitFromCache will later turn
                    ' it into an empty cache.
                    SharedSettings.Set("LastCheck::" & loginId, Date.Today.ToString("yyyy-MM-dd"))
                    SharedSettings.Set("CachedJson::" & loginId, responseText)

                    Dim dict = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(responseText)
                    If dict Is Nothing Then dict = New Dictionary(Of String, String)

                    ' ====== OBLICZ GRACE WG NAJWCZEŚNIEJSZEJ LICENCJI LUB 7 DNI ======

                    Dim earliestExpiry As Date? = Nothing

                    ' Finds the earliest expiry with plain Date.TryParse. Values that do not parse
                    ' are ignored, and if none parse, earliestExpiry stays Nothing.
                    For Each kv In dict
                        Dim d As Date
                        If Date.TryParse(kv.Value, d) Then
                            If earliestExpiry Is Nothing OrElse d < earliestExpiry.Value Then
                                earliestExpiry = d
                            End If
                        End If
                    Next

                    Dim graceUntil As Date

                    ' Suppose the earliest expiry is three days away: grace ends on that day. If
                    ' it is ten days away, or nothing parsed, grace ends seven days from today. An
                    ' expiry already in the past gives a grace date in the past.
                    If earliestExpiry IsNot Nothing AndAlso earliestExpiry.Value < Date.Today.AddDays(7) Then
                        ' jeżeli najbliższa licencja wygasa w okresie 7 dni - grace do dnia jej wygaśnięcia
                        graceUntil = earliestExpiry.Value
                    Else
                        ' w przeciwnym wypadku grace = +7 dni
                        graceUntil = Date.Today.AddDays(7)
                    End If

                    SharedSettings.Set("OfflineGraceUntil::" & loginId, graceUntil.ToString("yyyy-MM-dd"))

                End Using
            End Using

        Catch ex As Exception
            ' cicho
        End Try
    End Sub

    ''' <summary>
    ''' Limits fetching to once per calendar day per login, but only after a fetch that got a reply,
    ''' since only that writes LastCheck. A missing or unparsable LastCheck always triggers a fetch.
    ''' </summary>
    Public Shared Sub GetAllLicensesIfNeeded(loginId As String, endpoint As String)
        If String.IsNullOrWhiteSpace(loginId) Then Exit Sub

        Dim lastStr = SharedSettings.Get("LastCheck::" & loginId, "")
        Dim lastDate As Date

        If Date.TryParse(lastStr, lastDate) Then
            If lastDate.Date = Date.Today Then Exit Sub
        End If

        GetAllLicenses(loginId, endpoint)
    End Sub

    ' ============ WARNING / UPRAWNIENIA ============

    Public Class LicenseAlert
        Public Property ShouldShow As Boolean
        Public Property Title As String
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Works on _data, so InitFromCache should have run for this login. Expired entries always
    ''' appear in the alert, while active ones appear only when they expire within warnDays days,
    ''' inclusive.
    ''' </summary>
    Public Shared Function BuildDailyAlert(loginId As String, Optional warnDays As Integer = 7) As LicenseAlert

        Dim hasAny As Boolean = False
        Dim hasAnyActive As Boolean = False

        Dim expiredList As New List(Of String)
        Dim soonList As New List(Of String)

        ' Also replaces the shared _data with an empty dictionary when it was never initialized.
        If _data Is Nothing Then _data = New Dictionary(Of String, String)

        ' Keys are sorted case-insensitively so the listed lines come out in stable alphabetical
        ' order.
        For Each kv In _data _
        .OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)

            Dim key = kv.Key
            Dim d As Date

            ' Values that do not parse are skipped entirely, so they count toward neither hasAny
            ' nor hasAnyActive.
            If Not TryParseExpiry(kv.Value, d) Then Continue For

            hasAny = True

            ' Compares date parts only, so a licence is still active on its expiry day.
            If d.Date < Date.Today Then
                expiredList.Add($"{key} (wygasła {d:yyyy-MM-dd})")
            Else
                hasAnyActive = True
                ' Both operands are midnight values, so TotalDays is a whole number. Something
                ' expiring today gives 0 and, with warnDays 7, is listed; one eight days away is
                ' not.
                Dim remaining = (d.Date - Date.Today).TotalDays
                If remaining <= warnDays Then
                    soonList.Add($"{key} (zostało {CInt(remaining)} dni, do {d:yyyy-MM-dd})")
                End If
            End If
        Next

        ' brak aktywnych → pełne ostrzeżenie + ID
        If Not hasAnyActive Then

            ' hasAny separates "every parsed entry is expired" from "no entry had a parsable
            ' date", including the empty cache.
            Dim baseMsg = If(hasAny, "Wszystkie licencje są wygasłe.", "Nie znaleziono żadnych licencji dla tego ID.")
            Dim fullMsg = baseMsg & vbCrLf & vbCrLf &
                          "ID: " & loginId & vbCrLf & vbCrLf &
                          "Wyślij ten identyfikator na:" & vbCrLf &
                          "licencje@dostawca.example"

            ' Appends one line per expired key after the contact text.
            If expiredList.Count > 0 Then
                fullMsg &= vbCrLf & vbCrLf & "Wygasłe:" & vbCrLf & " - " & String.Join(vbCrLf & " - ", expiredList)
            End If

            Return New LicenseAlert With {
                .ShouldShow = True,
                .Title = "Licencja TELDENEX",
                .Message = fullMsg
            }
        End If

        ' są aktywne, ale coś się kończy lub ktoś wygasł
        If expiredList.Count > 0 OrElse soonList.Count > 0 Then

            ' Reached only when at least one licence is active. Each non-empty section is followed
            ' by a blank line.
            Dim sb As New StringBuilder
            sb.AppendLine("Informacja o licencji:").AppendLine()

            If expiredList.Count > 0 Then
                sb.AppendLine("Wygasłe:").AppendLine(" - " & String.Join(vbCrLf & " - ", expiredList)).AppendLine()
            End If

            If soonList.Count > 0 Then
                sb.AppendLine("Kończą się wkrótce:").AppendLine(" - " & String.Join(vbCrLf & " - ", soonList)).AppendLine()
            End If

            sb.AppendLine("ID: " & loginId).AppendLine()
            sb.AppendLine("Kontakt: licencje@dostawca.example")

            Return New LicenseAlert With {
                .ShouldShow = True,
                .Title = "Licencja TELDENEX",
                .Message = sb.ToString()
            }
        End If

        ' wszystko OK
        Return New LicenseAlert With {.ShouldShow = False}

    End Function

    ''' <summary>
    ''' Counts raw entries, including ones whose values do not parse as dates.
    ''' </summary>
    Public Shared Function HasAnyLicenseEntries() As Boolean
        Return _data IsNot Nothing AndAlso _data.Count > 0
    End Function

    Public Shared Function HasAnyActiveLicense() As Boolean
        If _data Is Nothing OrElse _data.Count = 0 Then Return False

        For Each kv In _data
            Dim d As Date
            If TryParseExpiry(kv.Value, d) Then
                ' An entry expiring today counts as active, the same rule IsFeatureActive uses.
                If Not d.Date < Date.Today Then Return True
            End If
        Next

        Return False
    End Function

    Public Shared Function IsFeatureActive(featureKey As String) As Boolean
        Dim d = GetLicenseDate(featureKey)
        ' False for missing, unparsable or past dates; true through the expiry day itself.
        Return d.HasValue AndAlso d.Value.Date >= Date.Today
    End Function

    ' ============ Helpers ============

    Private Shared Function TryParseExpiry(raw As String, ByRef d As Date) As Boolean
        ' Null, empty or whitespace-only text is treated as having no date.
        If String.IsNullOrWhiteSpace(raw) Then Return False

        Dim s = raw.Trim()
        ' The exact formats use the invariant culture, so they parse the same on every locale.
        ' RoundtripKind keeps a trailing Z as a UTC value.
        Dim formats = {"yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ssZ",
                       "yyyy-MM-ddTHH:mm:ss.fffZ", "o"}

        If Date.TryParseExact(s, formats, CultureInfo.InvariantCulture,
                           DateTimeStyles.AllowLeadingWhite Or
                           DateTimeStyles.AllowTrailingWhite Or
                           DateTimeStyles.AllowInnerWhite Or
                           DateTimeStyles.RoundtripKind, d) Then
            Return True
        End If

        ' Falls back to a current-culture parse, so text in a locale-specific form can still be
        ' accepted.
        Return Date.TryParse(s, d)
    End Function

    ''' <summary>
    ''' Unlike BuildDailyAlert, this lists every key. Values that do not parse appear as lines with
    ''' no date instead of being skipped.
    ''' </summary>
    Public Shared Function BuildLicenseStatusMessage(loginId As String) As String
        If _data Is Nothing Then _data = New Dictionary(Of String, String)

        Dim sb As New StringBuilder
        sb.AppendLine("ID: " & loginId).AppendLine()

        If _data.Count = 0 Then
            sb.AppendLine("Brak danych licencyjnych w lokalnym cache.")
            sb.AppendLine("Kliknij 'Pobierz z serwera', aby odświeżyć licencje.")
            Return sb.ToString()
        End If

        For Each kv In _data.OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
            Dim key = kv.Key
            Dim rawValue = kv.Value
            Dim d As Date

            If Not TryParseExpiry(rawValue, d) Then
                sb.AppendLine("• " & key & " — brak daty / brak przypisanej licencji")
            Else
                If d.Date < Date.Today Then
                    sb.AppendLine("• " & key & " — wygasła: " & d.ToString("yyyy-MM-dd"))
                Else
                    ' Whole days from today to the expiry day: 0 on the expiry day itself.
                    Dim remaining = (d.Date - Date.Today).TotalDays
                    sb.AppendLine("• " & key & " — ważna do: " & d.ToString("yyyy-MM-dd") & " (" & CInt(remaining).ToString() & " dni)")
                End If
            End If
        Next

        Return sb.ToString()
    End Function
End Class
