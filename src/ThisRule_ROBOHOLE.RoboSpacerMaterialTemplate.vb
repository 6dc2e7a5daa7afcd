' Keeps spacer part documents and a cached part template supplied with material assets from the
' active project's material library, and writes text values into user parameters.
' EnsureRoboSpacerPreparedTemplateForActiveLibrary copies a raw template to a per-library file in
' the cache folder, named from a token of the active library. It then calls
' EnsureRoboSpacerTemplatePreparedForActiveLibrary, which opens that file silently, copies in each
' library material it lacks, saves and closes it. Three fields (path, library key, write ticks)
' remember the last prepared template, so a repeat call with the same file, same library and
' unchanged timestamp skips the work. EnsureRoboSpacerMaterialExistsInDocument finds a material in
' a part, copying it from the active library if needed, and makes it active; lookups try a keyed
' Item first and then a case-insensitive scan of Name and DisplayName.
Imports System.Globalization

Imports System.IO.Compression

Partial Public Class ThisRule_ROBOHOLE
    Implements IRoboHoleExecutor

    ''' <summary>
    ''' Writes a text value into an existing user parameter by setting its expression to a quoted
    ''' string literal; returns False when the document, definition or parameter is missing, or when
    ''' an Inventor call throws, which is logged.
    ''' </summary>
    Private Function TrySetUserTextParameter(ByVal partDoc As Inventor.PartDocument, ByVal parameterName As String, ByVal valueText As String) As Boolean
        Try
            If partDoc Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(parameterName) Then Return False

            Dim partDef As Inventor.PartComponentDefinition = partDoc.ComponentDefinition
            If partDef Is Nothing Then Return False

            ' A parameter name that is not present ends either in the catch below or in the
            ' Nothing check, and both return False.
            Dim userParam As Inventor.Parameter = CType(partDef.Parameters.UserParameters.Item(parameterName), Inventor.Parameter)
            If userParam Is Nothing Then Return False

            ' Embedded quotes are doubled so the expression stays one literal: the value A"B
            ' becomes the expression "A""B", and a null value becomes "".
            Dim escapedValue As String = If(valueText, "").Replace("""", """""")
            userParam.Expression = """" & escapedValue & """"
            Return True
        Catch ex As Exception
            JoinLog("TrySetUserTextParameter | FAIL | param=" & parameterName & " | value=" & valueText & " | ex=" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Searches the part's local material assets; localMaterial is reset to Nothing on entry and
    ''' set only when a match is returned.
    ''' </summary>
    Private Function TryFindRoboSpacerMaterialAsset(ByVal partDoc As Inventor.PartDocument, ByVal materialName As String, ByRef localMaterial As Inventor.MaterialAsset) As Boolean
        localMaterial = Nothing
        Try
            If partDoc Is Nothing Then Return False

            materialName = (If(materialName, "")).Trim()
            If String.IsNullOrWhiteSpace(materialName) Then Return False

            ' A failed keyed lookup is swallowed so the scan still runs, for example when the
            ' request matches only an asset's display name.
            Try
                localMaterial = CType(partDoc.MaterialAssets.Item(materialName), Inventor.MaterialAsset)
                If localMaterial IsNot Nothing Then Return True
            Catch
            End Try

            ' Inventor collections are 1-based, hence 1 To Count.
            For i As Integer = 1 To partDoc.MaterialAssets.Count
                Dim asset As Inventor.MaterialAsset = Nothing

                Try
                    asset = CType(partDoc.MaterialAssets.Item(i), Inventor.MaterialAsset)
                Catch
                    asset = Nothing
                End Try

                If asset IsNot Nothing Then
                    Dim assetName As String = ""
                    Dim assetDisplayName As String = ""

                    ' Each property is read in its own guard, so an asset whose Name throws can
                    ' still match on DisplayName.
                    Try
                        assetName = (If(asset.Name, "")).Trim()
                    Catch
                        assetName = ""
                    End Try

                    Try
                        assetDisplayName = (If(asset.DisplayName, "")).Trim()
                    Catch
                        assetDisplayName = ""
                    End Try

                    ' The first asset matching either property wins; a request of " Steel " is
                    ' trimmed and then matches an asset named "STEEL".
                    If String.Equals(assetName, materialName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(assetDisplayName, materialName, StringComparison.OrdinalIgnoreCase) Then
                        localMaterial = asset
                        Return True
                    End If
                End If
            Next

            Return False
        Catch ex As Exception
            JoinLog("TryFindRoboSpacerMaterialAsset | FAIL | material=" & materialName & " | ex=" & ex.Message)
            localMaterial = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the application AssetLibrary matching the active project's material library: first a
    ''' keyed lookup by the library's Name, then a scan comparing Name or DisplayName. Returns
    ''' Nothing when there is no application, project, library or match.
    ''' </summary>
    Private Function ResolveActiveProjectMaterialLibraryForSpacer() As Inventor.AssetLibrary
        If ThisApplication Is Nothing Then Return Nothing

        Dim activeLibName As String = ""
        Dim activeLibDisp As String = ""

        Try
            Dim prj As Inventor.DesignProject = ThisApplication.DesignProjectManager.ActiveDesignProject
            If prj Is Nothing Then Return Nothing

            ' Held as Object, so Name and DisplayName are read late-bound through CallByName; a
            ' read that throws is caught and leaves that value empty.
            Dim [lib] As Object = Nothing
            Try
                [lib] = prj.ActiveMaterialLibrary
            Catch
                [lib] = Nothing
            End Try
            If [lib] Is Nothing Then Return Nothing

            Try
                activeLibName = CStr(CallByName([lib], "Name", CallType.Get)).Trim()
            Catch
                activeLibName = ""
            End Try

            Try
                activeLibDisp = CStr(CallByName([lib], "DisplayName", CallType.Get)).Trim()
            Catch
                activeLibDisp = ""
            End Try
        Catch
            Return Nothing
        End Try

        If Not String.IsNullOrWhiteSpace(activeLibName) Then
            Try
                Dim libByName As Inventor.AssetLibrary = ThisApplication.AssetLibraries.Item(activeLibName)
                If libByName IsNot Nothing Then Return libByName
            Catch
            End Try
        End If

        ' In the fallback scan each library is tested on name before display name, and the first
        ' library in enumeration order matching either is returned; blank active values are
        ' skipped so they never match a library with a blank name.
        Try
            For Each al As Inventor.AssetLibrary In ThisApplication.AssetLibraries
                If al Is Nothing Then Continue For

                Dim alName As String = ""
                Dim alDisp As String = ""
                Try
                    alName = CStr(If(CObj(al).Name, "").Trim())
                Catch
                    alName = ""
                End Try

                Try
                    alDisp = (If(al.DisplayName, "")).Trim()
                Catch
                    alDisp = ""
                End Try

                If Not String.IsNullOrWhiteSpace(activeLibName) Then
                    If String.Equals(alName, activeLibName, StringComparison.OrdinalIgnoreCase) Then Return al
                End If

                If Not String.IsNullOrWhiteSpace(activeLibDisp) Then
                    If String.Equals(alDisp, activeLibDisp, StringComparison.OrdinalIgnoreCase) Then Return al
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' The key is "Name|DisplayName" with pipes trimmed from both ends, so a missing part leaves no
    ''' stray separator: name "Lib" with an empty display name gives "Lib", and both empty gives "".
    ''' The preparation cache compares it to detect a change of active library.
    ''' </summary>
    Private Function BuildRoboSpacerMaterialLibraryKey(ByVal materialLibrary As Inventor.AssetLibrary) As String
        If materialLibrary Is Nothing Then Return ""

        Dim libName As String = ""
        Dim libDisp As String = ""

        Try
            libName = CStr(If(CObj(materialLibrary).Name, "").Trim())
        Catch
            libName = ""
        End Try

        Try
            libDisp = (If(materialLibrary.DisplayName, "")).Trim()
        Catch
            libDisp = ""
        End Try

        Return (libName & "|" & libDisp).Trim("|"c)
    End Function
    ''' <summary>
    ''' Produces the file-name token for the prepared template: Name, else DisplayName, passed
    ''' through SanitizeRoboSpacerFileToken and upper-cased. "NO_LIBRARY" is used when there is no
    ''' library, the token is empty after sanitizing, or anything throws, so all such cases share
    ''' one cached file.
    ''' </summary>
    Private Function ResolveRoboSpacerActiveLibraryTemplateToken() As String
        Try
            Dim activeLib As Inventor.AssetLibrary = ResolveActiveProjectMaterialLibraryForSpacer()
            If activeLib Is Nothing Then Return "NO_LIBRARY"

            Dim token As String = ""

            Try
                token = CStr(If(CObj(activeLib).Name, "").Trim())
            Catch
                token = ""
            End Try

            If String.IsNullOrWhiteSpace(token) Then
                Try
                    token = (If(activeLib.DisplayName, "")).Trim()
                Catch
                    token = ""
                End Try
            End If

            token = SanitizeRoboSpacerFileToken(token)
            If String.IsNullOrWhiteSpace(token) Then token = "NO_LIBRARY"

            ' Invariant upper-casing maps tokens differing only by case to the same file name.
            Return token.ToUpperInvariant()
        Catch
            Return "NO_LIBRARY"
        End Try
    End Function
    ''' <summary>
    ''' A token of MYLIB gives ROBOSPACER_MYLIB.ipt inside the cache folder; an unavailable cache
    ''' folder gives "".
    ''' </summary>
    Private Function GetRoboSpacerPreparedTemplatePathForActiveLibrary() As String
        Dim cacheRoot As String = GetRoboSpacerTemplateCacheFolderPath()
        If String.IsNullOrWhiteSpace(cacheRoot) Then Return ""

        Dim token As String = ResolveRoboSpacerActiveLibraryTemplateToken()
        Return IO.Path.Combine(cacheRoot, "ROBOSPACER_" & token & ".ipt")
    End Function
    ''' <summary>
    ''' Entry point for the template: checks that the raw file exists, derives the per-library
    ''' prepared path, ensures its folder, copies the raw file only when no prepared file exists
    ''' yet, then brings the prepared file's materials up to date. Returns the prepared path, or ""
    ''' after logging on any failure.
    ''' </summary>
    Private Function EnsureRoboSpacerPreparedTemplateForActiveLibrary(ByVal rawTemplatePath As String) As String
        Try
            rawTemplatePath = (If(rawTemplatePath, "")).Trim()

            If String.IsNullOrWhiteSpace(rawTemplatePath) Then
                JoinLog("EnsureRoboSpacerPreparedTemplateForActiveLibrary | rawTemplatePath empty")
                Return ""
            End If

            If Not IO.File.Exists(rawTemplatePath) Then
                JoinLog("EnsureRoboSpacerPreparedTemplateForActiveLibrary | raw template missing | " & rawTemplatePath)
                Return ""
            End If

            Dim preparedTemplatePath As String = GetRoboSpacerPreparedTemplatePathForActiveLibrary()
            If String.IsNullOrWhiteSpace(preparedTemplatePath) Then
                JoinLog("EnsureRoboSpacerPreparedTemplateForActiveLibrary | preparedTemplatePath empty")
                Return ""
            End If

            Dim preparedDir As String = IO.Path.GetDirectoryName(preparedTemplatePath)
            If Not EnsureDirectoryExistsSafe(preparedDir) Then Return ""

            If Not IO.File.Exists(preparedTemplatePath) Then
                ' Overwrite is False, and an existing prepared file is reused, so materials added
                ' to it by earlier preparations are kept.
                IO.File.Copy(rawTemplatePath, preparedTemplatePath, False)
                JoinLog("EnsureRoboSpacerPreparedTemplateForActiveLibrary | CREATED | template=" & preparedTemplatePath)
            Else
                JoinLog("EnsureRoboSpacerPreparedTemplateForActiveLibrary | REUSE | template=" & preparedTemplatePath)
            End If

            ' Runs for created and reused files alike, so a reused file still gains materials
            ' added to the library since; the field cache makes this cheap when nothing changed.
            If Not EnsureRoboSpacerTemplatePreparedForActiveLibrary(preparedTemplatePath) Then
                JoinLog("EnsureRoboSpacerPreparedTemplateForActiveLibrary | PREPARE FAILED | template=" & preparedTemplatePath)
                Return ""
            End If

            Return preparedTemplatePath
        Catch ex As Exception
            JoinLog("EnsureRoboSpacerPreparedTemplateForActiveLibrary | FAIL | ex=" & ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same two-stage lookup as the document search, run against the library's MaterialAssets;
    ''' libraryMaterial stays Nothing unless a match is returned.
    ''' </summary>
    Private Function TryFindRoboSpacerMaterialAssetInLibrary(ByVal materialLibrary As Inventor.AssetLibrary, ByVal materialName As String, ByRef libraryMaterial As Inventor.MaterialAsset) As Boolean
        libraryMaterial = Nothing

        Try
            If materialLibrary Is Nothing Then Return False

            materialName = (If(materialName, "")).Trim()
            If String.IsNullOrWhiteSpace(materialName) Then Return False

            Try
                libraryMaterial = CType(materialLibrary.MaterialAssets.Item(materialName), Inventor.MaterialAsset)
                If libraryMaterial IsNot Nothing Then Return True
            Catch
            End Try

            For i As Integer = 1 To materialLibrary.MaterialAssets.Count
                Dim oAsset As Inventor.MaterialAsset = Nothing

                Try
                    oAsset = CType(materialLibrary.MaterialAssets.Item(i), Inventor.MaterialAsset)
                Catch
                    oAsset = Nothing
                End Try

                If oAsset IsNot Nothing Then
                    Dim assetName As String = ""
                    Dim assetDisplayName As String = ""

                    Try
                        assetName = (If(oAsset.Name, "")).Trim()
                    Catch
                        assetName = ""
                    End Try

                    Try
                        assetDisplayName = (If(oAsset.DisplayName, "")).Trim()
                    Catch
                        assetDisplayName = ""
                    End Try

                    If String.Equals(assetName, materialName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(assetDisplayName, materialName, StringComparison.OrdinalIgnoreCase) Then
                        libraryMaterial = oAsset
                        Return True
                    End If
                End If
            Next

            Return False
        Catch ex As Exception
            JoinLog("TryFindRoboSpacerMaterialAssetInLibrary | FAIL | material=" & materialName & " | ex=" & ex.Message)
            libraryMaterial = Nothing
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the template hidden, copies in every active-library material it lacks, saves when
    ''' anything was added, and records the result in the cache fields. Returns True without work
    ''' when no active library resolves.
    ''' </summary>
    Private Function EnsureRoboSpacerTemplatePreparedForActiveLibrary(ByVal templatePath As String) As Boolean
        Try
            templatePath = (If(templatePath, "")).Trim()

            If String.IsNullOrWhiteSpace(templatePath) Then
                JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | templatePath empty")
                Return False
            End If

            If Not IO.File.Exists(templatePath) Then
                JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | template missing | " & templatePath)
                Return False
            End If

            Dim activeLib As Inventor.AssetLibrary = ResolveActiveProjectMaterialLibraryForSpacer()
            If activeLib Is Nothing Then
                JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | active material library = Nothing | skip")
                ' With no library there is nothing to copy; returning True lets the caller still
                ' use the template.
                Return True
            End If

            Dim libraryKey As String = BuildRoboSpacerMaterialLibraryKey(activeLib)
            ' The file's last write time is part of the cache check, so an edited or replaced
            ' template forces a rescan; 0 is used when it cannot be read.
            Dim templateWriteTicks As Long = 0

            Try
                templateWriteTicks = IO.File.GetLastWriteTimeUtc(templatePath).Ticks
            Catch
                templateWriteTicks = 0
            End Try

            ' A cache hit needs all three to agree: path (ignoring case), library key (ignoring
            ' case) and write ticks.
            If String.Equals(_roboSpacerPreparedTemplatePath, templatePath, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(_roboSpacerPreparedLibraryKey, libraryKey, StringComparison.OrdinalIgnoreCase) AndAlso
           _roboSpacerPreparedTemplateWriteTicks = templateWriteTicks Then

                JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | CACHE HIT | key=" & libraryKey & " | file=" & templatePath)
                Return True
            End If

            ' The previous SilentOperation value is restored in the Finally block, whichever path
            ' leaves the method.
            Dim prevSilent As Boolean = False
            Dim tplDoc As Inventor.PartDocument = Nothing
            Dim scannedCount As Integer = 0
            Dim addedCount As Integer = 0

            Try
                Try
                    prevSilent = ThisApplication.SilentOperation
                Catch
                End Try

                Try
                    ThisApplication.SilentOperation = True
                Catch
                End Try

                ' The second argument False opens the template without a visible window.
                tplDoc = TryCast(ThisApplication.Documents.Open(templatePath, False), Inventor.PartDocument)
                If tplDoc Is Nothing Then
                    JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | cannot open template")
                    Return False
                End If

                ' DisplayName is preferred as the material name and Name is the fallback;
                ' materials with neither are skipped and not counted as scanned.
                For Each srcMat As Inventor.Asset In activeLib.MaterialAssets
                    If srcMat Is Nothing Then Continue For

                    Dim materialName As String = ""

                    Try
                        materialName = (If(srcMat.DisplayName, "")).Trim()
                    Catch
                        materialName = ""
                    End Try

                    If String.IsNullOrWhiteSpace(materialName) Then
                        Try
                            materialName = (If(srcMat.Name, "")).Trim()
                        Catch
                            materialName = ""
                        End Try
                    End If

                    If String.IsNullOrWhiteSpace(materialName) Then Continue For
                    scannedCount += 1

                    Dim existingAsset As Inventor.Asset = Nothing
                    ' Materials already present under that name or display name are skipped and
                    ' not counted as added.
                    If TryFindRoboSpacerMaterialAsset(tplDoc, materialName, existingAsset) Then Continue For

                    Dim copiedAsset As Inventor.Asset = Nothing

                    Try
                        copiedAsset = srcMat.CopyTo(tplDoc, False)
                    Catch ex As Exception
                        JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | CopyTo FAIL | material=" & materialName & " | ex=" & ex.Message)
                        copiedAsset = Nothing
                    End Try

                    ' When CopyTo throws or returns Nothing, a rescan decides: if the material is
                    ' now present it counts as added, otherwise it is logged and skipped.
                    If copiedAsset Is Nothing Then
                        If Not TryFindRoboSpacerMaterialAsset(tplDoc, materialName, existingAsset) Then
                            JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | copy unresolved | material=" & materialName)
                            Continue For
                        End If
                    End If

                    addedCount += 1
                Next

                ' Update and save happen only when something was added; Update2 and Save2 are
                ' tried first, with plain Update and Save as fallbacks.
                If addedCount > 0 Then
                    Try
                        tplDoc.Update2(True)
                    Catch
                        Try
                            tplDoc.Update()
                        Catch
                        End Try
                    End Try

                    Try
                        tplDoc.Save2(True)
                    Catch
                        Try
                            tplDoc.Save()
                        Catch exSave As Exception
                            JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | SAVE FAIL | file=" & templatePath & " | ex=" & exSave.Message)
                            ' This return comes before the cache fields are set, so the next call
                            ' prepares the template again.
                            Return True
                        End Try
                    End Try
                End If

                ' Write ticks are re-read after any save so the cache matches the file as saved
                ' and the next unchanged call is a hit; if the read fails, the earlier ticks are
                ' kept.
                Dim newTicks As Long = 0

                Try
                    newTicks = IO.File.GetLastWriteTimeUtc(templatePath).Ticks
                Catch
                    newTicks = templateWriteTicks
                End Try

                _roboSpacerPreparedTemplatePath = templatePath
                _roboSpacerPreparedLibraryKey = libraryKey
                _roboSpacerPreparedTemplateWriteTicks = newTicks

                JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | OK | scanned=" & scannedCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | added=" & addedCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                " | key=" & libraryKey &
                " | file=" & templatePath)

                Return True
            Finally
                Try
                    If tplDoc IsNot Nothing Then tplDoc.Close(True)
                Catch
                End Try

                Try
                    ThisApplication.SilentOperation = prevSilent
                Catch
                End Try
            End Try
        Catch ex As Exception
            JoinLog("EnsureRoboSpacerTemplatePreparedForActiveLibrary | FAIL | ex=" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Makes the named material active on the part. A local hit is activated at once; otherwise the
    ''' material is found in the active library, copied in, looked up again locally and activated.
    ''' Each failed step is logged and returns False, and localMaterial is Nothing unless a local
    ''' asset was found.
    ''' </summary>
    Private Function EnsureRoboSpacerMaterialExistsInDocument(ByVal partDoc As Inventor.PartDocument, ByVal materialName As String, ByRef localMaterial As Inventor.MaterialAsset) As Boolean
        localMaterial = Nothing

        Try
            If partDoc Is Nothing Then Return False

            materialName = (If(materialName, "")).Trim()
            If String.IsNullOrWhiteSpace(materialName) Then Return False

            ' A local hit whose activation throws returns False without trying the library.
            If TryFindRoboSpacerMaterialAsset(partDoc, materialName, localMaterial) Then
                Try
                    partDoc.ActiveMaterial = CType(localMaterial, Inventor.Asset)
                    JoinLog("EnsureRoboSpacerMaterialExistsInDocument | DOC HIT + ACTIVATED | material=" & materialName &
                        " | localName=" & localMaterial.Name &
                        " | localDisplayName=" & localMaterial.DisplayName)
                    Return True
                Catch exActivate As Exception
                    JoinLog("EnsureRoboSpacerMaterialExistsInDocument | DOC ACTIVATE FAIL | material=" & materialName & " | ex=" & exActivate.Message)
                    Return False
                End Try
            End If

            Dim activeLib As Inventor.AssetLibrary = ResolveActiveProjectMaterialLibraryForSpacer()
            If activeLib Is Nothing Then
                JoinLog("EnsureRoboSpacerMaterialExistsInDocument | active material library = Nothing")
                Return False
            End If

            Dim libraryMaterial As Inventor.MaterialAsset = Nothing
            If Not TryFindRoboSpacerMaterialAssetInLibrary(activeLib, materialName, libraryMaterial) Then
                JoinLog("EnsureRoboSpacerMaterialExistsInDocument | material not found in active library | material=" & materialName)
                Return False
            End If

            Try
                ' The value CopyTo returns is not used; the rescan below obtains the local copy
                ' through the same name matching.
                libraryMaterial.CopyTo(partDoc)
            Catch exCopy As Exception
                JoinLog("EnsureRoboSpacerMaterialExistsInDocument | CopyTo FAIL | material=" & materialName & " | ex=" & exCopy.Message)
                Return False
            End Try

            ' Reset first so a failed rescan leaves localMaterial as Nothing.
            localMaterial = Nothing
            If Not TryFindRoboSpacerMaterialAsset(partDoc, materialName, localMaterial) Then
                JoinLog("EnsureRoboSpacerMaterialExistsInDocument | NOT FOUND AFTER COPY | material=" & materialName)
                Return False
            End If

            Try
                partDoc.ActiveMaterial = CType(localMaterial, Inventor.Asset)
                JoinLog("EnsureRoboSpacerMaterialExistsInDocument | COPY RESCAN HIT + ACTIVATED | material=" & materialName &
                    " | localName=" & localMaterial.Name &
                    " | localDisplayName=" & localMaterial.DisplayName)
                Return True
            Catch exActivateCopy As Exception
                JoinLog("EnsureRoboSpacerMaterialExistsInDocument | COPY RESCAN ACTIVATE FAIL | material=" & materialName & " | ex=" & exActivateCopy.Message)
                Return False
            End Try

        Catch ex As Exception
            JoinLog("EnsureRoboSpacerMaterialExistsInDocument | FAIL | material=" & materialName & " | ex=" & ex.Message)
            localMaterial = Nothing
            Return False
        End Try
    End Function
End Class
