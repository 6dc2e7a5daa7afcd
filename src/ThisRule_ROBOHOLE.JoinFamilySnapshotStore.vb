' Loads fastener family snapshots from a JSON application setting into a per-instance cache, finds
' the snapshot that matches a binding row, and sorts catalog length matches against a
' min/preferred/max window. GetJoinFamilySnapshotStore sets its loaded flag before it parses
' anything, so an empty, unreadable or malformed setting leaves an empty store that later calls
' reuse without reading the setting again. FindJoinFamilySnapshotForBinding builds its lookup key
' with BuildJoinFamilySnapshotKey and searches that cached list.
' ResolveJoinCatalogWindowResolution records which window case applied.
' IsJoinCatalogWindowDecisionAccepted turns that case into a yes or no, and the summary builders
' format the results as single log lines.
Option Strict On
Imports System.Globalization
Imports System.Reflection
Imports Newtonsoft.Json

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Tries the member first as a public instance method call and then as a property get, passing
    ''' the same args both times. It returns True only when one of them yields a non-Nothing value.
    ''' Any exception from either attempt is swallowed, and result is left as Nothing.
    ''' </summary>
    Private Function TryInvokeJoinRowAccessor(ByVal target As Object, ByVal memberName As String, ByVal args() As Object, ByRef result As Object) As Boolean
        result = Nothing
        If target Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(memberName) Then Return False

        Try
            result = target.GetType().InvokeMember( _
                memberName, _
                BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.InvokeMethod, _
                Nothing, _
                target, _
                args)
            ' A method that exists but returns Nothing also falls through to the property attempt,
            ' so a Nothing result looks the same to callers as a missing member.
            If result IsNot Nothing Then Return True
        Catch
            result = Nothing
        End Try

        Try
            result = target.GetType().InvokeMember( _
                memberName, _
                BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.GetProperty, _
                Nothing, _
                target, _
                args)
            If result IsNot Nothing Then Return True
        Catch
            result = Nothing
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Builds a one-line count of the resolved fasteners. An item counts as ok only when it has a
    ''' catalog match and a positive catalog length. For example, three items where one is Nothing,
    ''' one has length 25 with a match and one has length 0 give "matches=3 | ok=1 | fail=2". Note
    ''' that matches is the total count, not the ok count.
    ''' </summary>
    Private Function BuildJoinResolvedFastenerCatalogSummary(ByVal resolvedFasteners As List(Of RoboJoinResolvedFastener)) As String
        If resolvedFasteners Is Nothing OrElse resolvedFasteners.Count = 0 Then
            Return "JOIN MODE: catalog matches=0"
        End If

        Dim okCount As Integer = 0
        Dim failCount As Integer = 0
        For Each item As RoboJoinResolvedFastener In resolvedFasteners
            If item Is Nothing Then
                failCount += 1
            ElseIf item.CatalogMatch IsNot Nothing AndAlso item.CatalogLengthMm > 0.0# Then
                okCount += 1
            Else
                failCount += 1
            End If
        Next

        Return "JOIN MODE: catalog matches=" & resolvedFasteners.Count.ToString() &
               " | ok=" & okCount.ToString() &
               " | fail=" & failCount.ToString()
    End Function

    ''' <summary>
    ''' Returns the cached store, building it on the first call. Once the flag is set, a Nothing
    ''' cache yields a fresh empty store on each call, and that store is not cached.
    ''' </summary>
    Private Function GetJoinFamilySnapshotStore() As FastenerFamilySnapshotStore
        If _joinFamilySnapshotStoreCacheLoaded Then
            If _joinFamilySnapshotStoreCache Is Nothing Then
                Return New FastenerFamilySnapshotStore()
            End If
            Return _joinFamilySnapshotStoreCache
        End If

        ' The flag is set before loading, so a failing load is attempted only once per instance.
        _joinFamilySnapshotStoreCacheLoaded = True
        _joinFamilySnapshotStoreCache = New FastenerFamilySnapshotStore()

        Try
            Dim rawJson As String = ""
            Try
                ' The If guards against a Nothing setting value, so Trim never runs on Nothing. A
                ' failed settings read is logged and treated the same as an empty value.
                rawJson = If(My.Settings.FastenerFamilySnapshotsJson, "").Trim()
            Catch ex As Exception
                JoinLog("GetJoinFamilySnapshotStore | Settings read ERROR: " & ex.Message)
                rawJson = ""
            End Try

            If String.IsNullOrWhiteSpace(rawJson) Then
                JoinLog("GetJoinFamilySnapshotStore | FastenerFamilySnapshotsJson empty")
                If _joinFamilySnapshotStoreCache.Families Is Nothing Then
                    _joinFamilySnapshotStoreCache.Families = New List(Of FastenerFamilySnapshotDto)()
                End If
                Return _joinFamilySnapshotStoreCache
            End If

            Dim loaded As FastenerFamilySnapshotStore = Nothing
            Try
                loaded = JsonConvert.DeserializeObject(Of FastenerFamilySnapshotStore)(rawJson)
            Catch ex As Exception
                JoinLog("GetJoinFamilySnapshotStore | deserialize ERROR: " & ex.Message)
                loaded = Nothing
            End Try

            ' A JSON value of null, or a failed deserialize, ends up as an empty store rather than
            ' Nothing. This keeps the Families access below valid.
            If loaded Is Nothing Then loaded = New FastenerFamilySnapshotStore()
            If loaded.Families Is Nothing Then loaded.Families = New List(Of FastenerFamilySnapshotDto)()

            ' Drops Nothing entries and entries with blank keys. It then removes duplicates by
            ' trimmed key, ignoring case, and keeps the first in file order. Finally it sorts by
            ' key, so the FirstOrDefault lookups later see a stable order. For example, keys
            ' "CID|a", "cid|A " and "" reduce to one entry, "CID|a".
            loaded.Families = loaded.Families _
                .Where(Function(x) x IsNot Nothing) _
                .Where(Function(x) Not String.IsNullOrWhiteSpace(If(x.SnapshotKey, "").Trim())) _
                .GroupBy(Function(x) x.SnapshotKey.Trim(), StringComparer.OrdinalIgnoreCase) _
                .Select(Function(g) g.First()) _
                .OrderBy(Function(x) x.SnapshotKey, StringComparer.OrdinalIgnoreCase) _
                .ToList()

            _joinFamilySnapshotStoreCache = loaded
            JoinLog("GetJoinFamilySnapshotStore | loaded families=" & _joinFamilySnapshotStoreCache.Families.Count.ToString())
        Catch ex As Exception
            JoinLog("GetJoinFamilySnapshotStore | ERROR: " & ex.Message)
            _joinFamilySnapshotStoreCache = New FastenerFamilySnapshotStore()
            _joinFamilySnapshotStoreCache.Families = New List(Of FastenerFamilySnapshotDto)()
        End Try

        Return _joinFamilySnapshotStoreCache
    End Function

    ''' <summary>
    ''' The key prefers the content identifier, then the internal name, then library plus full path.
    ''' Each part is trimmed. For example, a content id " 123 " gives "CID|123", and a binding with
    ''' neither id nor name, library "Lib" and no path gives "PATH|Lib|". Only a Nothing binding
    ''' gives an empty key.
    ''' </summary>
    Friend Shared Function BuildJoinFamilySnapshotKey(ByVal binding As FastenerBindingRow) As String
        If binding Is Nothing Then Return ""

        If Not String.IsNullOrWhiteSpace(binding.FamilyContentIdentifier) Then
            Return "CID|" & binding.FamilyContentIdentifier.Trim()
        End If

        If Not String.IsNullOrWhiteSpace(binding.FamilyInternalName) Then
            Return "INT|" & binding.FamilyInternalName.Trim()
        End If

        Return "PATH|" & If(binding.LibraryName, "").Trim() & "|" & If(binding.FamilyFullPath, "").Trim()
    End Function

    Private Function FindJoinFamilySnapshotForBinding(ByVal binding As FastenerBindingRow) As FastenerFamilySnapshotDto
        If binding Is Nothing Then Return Nothing

        ' Reads through the lazy cache, so the first lookup may trigger the settings load.
        Dim store As FastenerFamilySnapshotStore = GetJoinFamilySnapshotStore()
        If store Is Nothing Then Return Nothing
        If store.Families Is Nothing OrElse store.Families.Count = 0 Then Return Nothing

        Dim key As String = BuildJoinFamilySnapshotKey(binding)
        If String.IsNullOrWhiteSpace(key) Then
            JoinLog("FindJoinFamilySnapshotForBinding | empty key")
            Return Nothing
        End If

        ' A snapshot matches on its trimmed key, ignoring case. Otherwise it matches when both
        ' sides have a content identifier and those agree, so a snapshot stored under an INT or
        ' PATH key can still be found by content id. The first hit in key order wins.
        Dim found As FastenerFamilySnapshotDto = store.Families.FirstOrDefault(Function(x)
                                                       If x Is Nothing Then Return False
                                                       If Not String.IsNullOrWhiteSpace(x.SnapshotKey) AndAlso
                                                          String.Equals(x.SnapshotKey.Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return True
                                                       If Not String.IsNullOrWhiteSpace(x.FamilyContentIdentifier) AndAlso
                                                          Not String.IsNullOrWhiteSpace(binding.FamilyContentIdentifier) AndAlso
                                                          String.Equals(x.FamilyContentIdentifier.Trim(), binding.FamilyContentIdentifier.Trim(), StringComparison.OrdinalIgnoreCase) Then Return True
                                                       Return False
                                                   End Function)

        If found Is Nothing Then
            JoinLog("FindJoinFamilySnapshotForBinding | NOT FOUND | key=" & key & " | binding=" & binding.DisplayName)
            Return Nothing
        End If

        JoinLog("FindJoinFamilySnapshotForBinding | FOUND | key=" & key &
                " | rows=" & (If(found.Rows Is Nothing, 0, found.Rows.Count)).ToString() &
                " | cols=" & (If(found.Columns Is Nothing, 0, found.Columns.Count)).ToString())
        Return found
    End Function

    ''' <summary>
    ''' Usable means the snapshot has at least one column and at least one row. Callers can test
    ''' this separately from whether a snapshot was found.
    ''' </summary>
    Private Function IsJoinFamilySnapshotUsable(ByVal snap As FastenerFamilySnapshotDto) As Boolean
        If snap Is Nothing Then Return False
        If snap.Columns Is Nothing OrElse snap.Columns.Count = 0 Then Return False
        If snap.Rows Is Nothing OrElse snap.Rows.Count = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The window bounds are copied into the result first, so every return path reports them.
    ''' Matches that are Nothing or have a non-positive length are ignored in all three groups.
    ''' </summary>
    Private Function ResolveJoinCatalogWindowResolution(ByVal primaryMatches As List(Of RoboJoinCatalogMatch), ByVal minLengthMm As Double, ByVal preferredLengthMm As Double, ByVal maxLengthMm As Double) As RoboJoinCatalogWindowResolution
        Dim [out] As New RoboJoinCatalogWindowResolution() With {
            .MinLengthMm = minLengthMm,
            .PreferredLengthMm = preferredLengthMm,
            .MaxLengthMm = maxLengthMm
        }

        If primaryMatches Is Nothing OrElse primaryMatches.Count = 0 Then
            [out].Decision = RoboJoinCatalogWindowDecision.NoCandidateFound
            [out].DebugMessage = "primaryMatches empty"
            Return [out]
        End If

        ' Both bounds are inclusive. Ties on length go to the lower RowIndex.
        Dim insideCandidates As List(Of RoboJoinCatalogMatch) = primaryMatches _
            .Where(Function(x) x IsNot Nothing) _
            .Where(Function(x) x.LengthMm > 0.0#) _
            .Where(Function(x) x.LengthMm >= minLengthMm) _
            .Where(Function(x) x.LengthMm <= maxLengthMm) _
            .OrderBy(Function(x) x.LengthMm) _
            .ThenBy(Function(x) x.RowIndex) _
            .ToList()

        ' Sorted longest first, so First() is the nearest length below minLengthMm. For example,
        ' with min 20 and lengths 16 and 18, the best shorter match is 18.
        Dim shorterCandidates As List(Of RoboJoinCatalogMatch) = primaryMatches _
            .Where(Function(x) x IsNot Nothing) _
            .Where(Function(x) x.LengthMm > 0.0#) _
            .Where(Function(x) x.LengthMm < minLengthMm) _
            .OrderByDescending(Function(x) x.LengthMm) _
            .ThenBy(Function(x) x.RowIndex) _
            .ToList()

        ' Sorted shortest first, so First() is the nearest length above maxLengthMm. For example,
        ' with max 30 and lengths 35 and 40, the best longer match is 35.
        Dim longerCandidates As List(Of RoboJoinCatalogMatch) = primaryMatches _
            .Where(Function(x) x IsNot Nothing) _
            .Where(Function(x) x.LengthMm > 0.0#) _
            .Where(Function(x) x.LengthMm > maxLengthMm) _
            .OrderBy(Function(x) x.LengthMm) _
            .ThenBy(Function(x) x.RowIndex) _
            .ToList()

        If insideCandidates.Count > 0 Then
            ' The decision below checks this selected match, not the size of insideCandidates, so
            ' a Nothing selection falls through to the shorter and longer cases.
            [out].InsideMatch = SelectBestJoinCatalogMatchFromWindow(insideCandidates, preferredLengthMm)
        End If
        If shorterCandidates.Count > 0 Then
            [out].BestShorterMatch = shorterCandidates.First()
        End If
        If longerCandidates.Count > 0 Then
            [out].BestLongerMatch = longerCandidates.First()
        End If

        ' The cases are checked in order: inside, then both sides, then shorter only, then longer
        ' only. The nearest alternatives are still recorded when an inside match wins. For
        ' example, min 20, max 30 and lengths 18 and 35 give NoInsideWindow_BothSidesAvailable.
        If [out].InsideMatch IsNot Nothing Then
            [out].Decision = RoboJoinCatalogWindowDecision.ExactOrInsideWindow
            [out].DebugMessage = "Inside window."
            Return [out]
        End If

        If [out].BestShorterMatch IsNot Nothing AndAlso [out].BestLongerMatch IsNot Nothing Then
            [out].Decision = RoboJoinCatalogWindowDecision.NoInsideWindow_BothSidesAvailable
            [out].DebugMessage = "No inside-window candidate. Shorter and longer alternatives available."
            Return [out]
        End If

        If [out].BestShorterMatch IsNot Nothing Then
            [out].Decision = RoboJoinCatalogWindowDecision.NoInsideWindow_ShorterAvailable
            [out].DebugMessage = "No inside-window candidate. Shorter alternative available."
            Return [out]
        End If

        If [out].BestLongerMatch IsNot Nothing Then
            [out].Decision = RoboJoinCatalogWindowDecision.NoInsideWindow_LongerAvailable
            [out].DebugMessage = "No inside-window candidate. Longer alternative available."
            Return [out]
        End If

        ' This is reached only when every match was Nothing or had a non-positive length.
        [out].Decision = RoboJoinCatalogWindowDecision.NoCandidateFound
        [out].DebugMessage = "No candidate found."
        Return [out]
    End Function

    Private Function BuildJoinCatalogMatchShortText(ByVal match As RoboJoinCatalogMatch) As String
        If match Is Nothing Then Return "NONE"
        ' Uses the invariant culture with up to twelve optional decimals, so 30 prints as "30" and
        ' 25.5 as "25.5" with a dot separator whatever the machine locale.
        Return "row=" & match.RowIndex.ToString() & ",len=" & match.LengthMm.ToString("0.############", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Produces one log line per requested fastener. It handles a Nothing item and a missing window
    ''' resolution with short fixed texts instead of failing.
    ''' </summary>
    Private Function BuildJoinCatalogWindowResolutionSummary(ByVal item As RoboJoinResolvedFastener) As String
        If item Is Nothing Then Return "JOIN CATALOG WINDOW RESOLUTION | item=Nothing"

        Dim wr As RoboJoinCatalogWindowResolution = item.WindowResolution
        If wr Is Nothing Then
            Return "JOIN CATALOG WINDOW RESOLUTION | req=" & item.DebugName & " | res=Nothing"
        End If

        Return "JOIN CATALOG WINDOW RESOLUTION" &
               " | req=" & item.DebugName &
               " | min=" & wr.MinLengthMm.ToString("0.############", CultureInfo.InvariantCulture) &
               " | pref=" & wr.PreferredLengthMm.ToString("0.############", CultureInfo.InvariantCulture) &
               " | max=" & wr.MaxLengthMm.ToString("0.############", CultureInfo.InvariantCulture) &
               " | inside=" & BuildJoinCatalogMatchShortText(wr.InsideMatch) &
               " | shorter=" & BuildJoinCatalogMatchShortText(wr.BestShorterMatch) &
               " | longer=" & BuildJoinCatalogMatchShortText(wr.BestLongerMatch) &
               " | decision=" & wr.Decision.ToString() &
               " | msg=" & wr.DebugMessage
    End Function

    Private Function IsJoinCatalogWindowDecisionAccepted(ByVal wr As RoboJoinCatalogWindowResolution) As Boolean
        ' A missing resolution counts as accepted, so fasteners that never went through window
        ' resolution are not rejected here.
        If wr Is Nothing Then Return True

        ' Only an inside-window result is accepted. All three NoInsideWindow cases are rejected
        ' even when an alternative length was found.
        Select Case wr.Decision
            Case RoboJoinCatalogWindowDecision.ExactOrInsideWindow
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
