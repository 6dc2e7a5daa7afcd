' Cuts holes at sketch points in a part: threaded or clearance holes at the hole points and fitted
' dowel holes at the dowel points, all through the supplied IRoboHoleExecutor. Execute checks its
' inputs, gathers the non-null points, reads fastener settings from WzSettings with defaults, and
' converts the depth and dowel expressions with the part's units. It then calls the executor once
' per non-empty point set and updates the document. Any exception is caught and shown in a message
' box, and the method returns False.
Option Strict On
Option Explicit On

Imports Inventor

Public Class RoboHolePattern_FromSketch

    Private ReadOnly _inv As Inventor.Application
    Private ReadOnly _exec As IRoboHoleExecutor

    Public Sub New(invApp As Inventor.Application, executor As IRoboHoleExecutor)
        _inv = invApp
        _exec = executor
    End Sub

    ''' <summary>
    ''' Only the Clearance mode is tested in Execute; every other mode takes the threaded branches.
    ''' </summary>
    Private Shared Function ResolveFastHoleExecutionMode(family As String) As RoboHoleFastHoleExecutionMode
        Return RoboHoleFastHoleExecutionModeResolver.FromLegacyFastenerFamily(family)
    End Function

    ''' <summary>
    ''' Returns True only after at least one executor call and a successful document update. Missing
    ''' inputs, an empty point set and any exception all return False.
    ''' </summary>
    Public Function Execute(
        targetDef As Inventor.PartComponentDefinition,
        faceProxy As Inventor.FaceProxy,
        wz As WzSettings,
        prm As RoboHolePatternParams,
        holePoints As List(Of Inventor.SketchPoint),
        dowelPoints As List(Of Inventor.SketchPoint)
    ) As Boolean

        Try
            If targetDef Is Nothing Then
                Throw New Exception("FROM SKETCH: targetDef = Nothing.")
            End If

            If faceProxy Is Nothing Then
                Throw New Exception("FROM SKETCH: faceProxy = Nothing.")
            End If

            If _exec Is Nothing Then
                Throw New Exception("FROM SKETCH: brak executor (IRoboHoleExecutor).")
            End If

            ' A null prm is replaced by a new default instance, so UseDowels and the depth
            ' expressions take that instance's values.
            If prm Is Nothing Then prm = New RoboHolePatternParams()

            ' ===============================
            ' USTAWIENIA Z FORMY
            ' ===============================
            Dim useDowels As Boolean = prm.UseDowels

            ' ===============================
            ' DOCS
            ' ===============================
            Dim targetDoc As PartDocument = DirectCast(targetDef.Document, PartDocument)
            Dim uom As UnitsOfMeasure = targetDoc.UnitsOfMeasure

            ' ===============================
            ' ZBIORY PUNKTÓW
            ' ===============================
            Dim tr = _inv.TransientObjects

            ' Uwaga: punkty są z zewnątrz (szkic). Na tym etapie kopiujemy je 1:1.
            Dim holes As ObjectCollection = tr.CreateObjectCollection()
            Dim dowels As ObjectCollection = tr.CreateObjectCollection()

            If holePoints IsNot Nothing Then
                For Each sp In holePoints
                    If sp Is Nothing Then Continue For
                    holes.Add(sp)
                Next
            End If

            ' Without UseDowels the dowel points are ignored, dowels stays empty and no dowel work
            ' runs.
            If useDowels AndAlso dowelPoints IsNot Nothing Then
                For Each sp In dowelPoints
                    If sp Is Nothing Then Continue For
                    dowels.Add(sp)
                Next
            End If

            ' This check runs before any setting is read or converted, and it reports through a
            ' message box rather than an exception.
            If holes.Count = 0 AndAlso dowels.Count = 0 Then
                MsgBox("FROM SKETCH: brak punktów do wykonania.", vbExclamation)
                Return False
            End If

            ' ===============================
            ' PARAMETRY Z USTAWIEŃ
            ' ===============================
            Dim fastenerFamily As String = If(wz?.FastenerFamily, "GWINT").Trim().ToUpperInvariant()
            Dim screwSize As String = If(String.IsNullOrWhiteSpace(wz?.ScrewSize), "M8", wz.ScrewSize).Trim().ToUpperInvariant()
            Dim rawHoleType As String = If(wz?.Gniazdo, "BRAK")
            Dim holeType As String = NormalizeFromSketchHoleType(rawHoleType)
            Dim isThrough As Boolean = If(wz Is Nothing, True, wz.Through)
            Dim fastHoleExecutionMode As RoboHoleFastHoleExecutionMode = ResolveFastHoleExecutionMode(fastenerFamily)
            Dim isClearanceMode As Boolean = (fastHoleExecutionMode = RoboHoleFastHoleExecutionMode.Clearance)

            ' ===============================
            ' PRZELICZENIA (tylko gwint nieprzechodni)
            ' ===============================
            Dim depthGMm As Double = 0.0
            Dim depthKMm As Double = 0.0

            ' A thread depth is needed only for blind threaded holes, because clearance and
            ' through holes ignore it; needDowel likewise means blind dowel holes.
            Dim needThread As Boolean = (holes.Count > 0) AndAlso (Not isClearanceMode) AndAlso (Not isThrough)
            Dim needDowel As Boolean = (dowels.Count > 0) AndAlso (Not isThrough)

            If needThread Then
                Dim expr As String = If(String.IsNullOrWhiteSpace(prm.TapDepthExpr), "10 mm", prm.TapDepthExpr)
                ' GetValueFromExpression yields database length units (centimetres), which are
                ' then converted to mm; the default "10 mm" gives 1.0 and then 10.
                Dim valCm As Double = CDbl(uom.GetValueFromExpression(expr, UnitsTypeEnum.kDefaultDisplayLengthUnits))
                depthGMm = uom.ConvertUnits(valCm, UnitsTypeEnum.kDatabaseLengthUnits, UnitsTypeEnum.kMillimeterLengthUnits)
                If depthGMm <= 0 Then Throw New Exception("FROM SKETCH: wartość ↓GWINT musi być > 0.")
            End If

            Dim dowelDiameterCm As Double = 0.0
            Dim DowelFit As String = "H7"

            ' The dowel diameter is resolved whenever dowel points exist, including through holes,
            ' because both dowel executor calls need it.
            If dowels.Count > 0 Then

                Dim spec As String = If(wz?.DowelSize, "Ø8 H7")
                Dim parsed = WzSettingsHelper.ParseDowelSpec(spec)

                Dim dowelDiaMm As Double = parsed.Item1
                DowelFit = If(String.IsNullOrWhiteSpace(parsed.Item2),
                             "H7",
                             parsed.Item2.Trim().ToUpperInvariant())

                If dowelDiaMm <= 0 Then
                    Throw New Exception("FROM SKETCH: średnica kołka musi być > 0.")
                End If

                ' The diameter goes in as an invariant-culture mm expression and stays in
                ' centimetres: Ø8 gives "8 mm" and then 0.8. Unlike the depths, it is not
                ' converted back to mm.
                Dim expr As String = dowelDiaMm.ToString(System.Globalization.CultureInfo.InvariantCulture) & " mm"
                Dim valCm As Double = CDbl(uom.GetValueFromExpression(expr, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))

                dowelDiameterCm = valCm

                If dowelDiameterCm <= 0 Then
                    Throw New Exception("FROM SKETCH: nie udało się przeliczyć średnicy kołka.")
                End If

                If needDowel Then

                    Dim expr2 As String = If(String.IsNullOrWhiteSpace(prm.DowelDepthExpr),
                                           "10 mm",
                                           prm.DowelDepthExpr)

                    Dim valCm2 As Double = CDbl(uom.GetValueFromExpression(expr2, Inventor.UnitsTypeEnum.kDefaultDisplayLengthUnits))

                    depthKMm = uom.ConvertUnits(valCm2, Inventor.UnitsTypeEnum.kDatabaseLengthUnits, Inventor.UnitsTypeEnum.kMillimeterLengthUnits)

                    If depthKMm <= 0 Then
                        Throw New Exception("FROM SKETCH: wartość ↓KOŁEK musi być > 0.")
                    End If

                End If
            End If

            Dim createdAny As Boolean = False

            ' ===============================
            ' WYKONANIE GWINTOWANYCH
            ' ===============================
            If holes.Count > 0 Then

                ' Clearance mode passes the screw size and seat type and ignores isThrough.
                ' Otherwise isThrough chooses a through or blind thread, and the blind thread gets
                ' depthGMm.
                If isClearanceMode Then
                    _exec.WykonajOtwZClearanceInfo(targetDef, holes, screwSize, holeType)
                Else
                    If isThrough Then
                        _exec.WykonajOtwGwintowanyPrzechodni(targetDef, holes, screwSize)
                    Else
                        _exec.WykonajOtwGwintowanyNieprzechodni(targetDef, holes, screwSize, depthGMm)
                    End If
                End If

                createdAny = True
            End If

            ' ===============================
            ' WYKONANIE KOŁKÓW
            ' ===============================
            If dowels.Count > 0 Then
                ' Dowels share the isThrough flag with the holes. The blind variant gets depthKMm
                ' in mm while the diameter stays in cm.
                If isThrough Then
                    _exec.WykonajOtwZwyklyPrzechodniZPasowaniem(targetDef, dowels, dowelDiameterCm, DowelFit)
                Else
                    _exec.WykonajOtwZwyklyNieprzechodniZPasowaniem(targetDef, dowels, dowelDiameterCm, depthKMm, DowelFit)
                End If
                createdAny = True
            End If

            targetDoc.Update()

            Return createdAny

        Catch ex As Exception
            ' An error whose text contains the not-supported phrase is shown unchanged as a
            ' warning. Every other error is shown as critical, prefixed with the method name.
            If IsClearanceInfoNotSupportedMessage(ex.Message) Then
                MsgBox(ex.Message, vbExclamation, "ROBOHOLE")
            Else
                MsgBox("Błąd w RoboHolePattern_FromSketch.Execute: " & ex.Message, vbCritical, "ROBOHOLE")
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Null, empty or unrecognised values all become BRAK, and both cone spellings map to the
    ''' accented one.
    ''' </summary>
    Private Function NormalizeFromSketchHoleType(raw As String) As String
        Dim u As String = If(raw, "").Trim().ToUpperInvariant()

        Select Case u
            Case "IMBUS"
                Return "IMBUS"
            Case "STOŻEK", "STOZEK"
                Return "STOŻEK"
            Case Else
                Return "BRAK"
        End Select
    End Function

    ''' <summary>
    ''' Case-insensitive substring test on the exception message.
    ''' </summary>
    Private Function IsClearanceInfoNotSupportedMessage(msg As String) As Boolean
        If String.IsNullOrWhiteSpace(msg) Then Return False
        Return msg.IndexOf("obsługiwana od wersji Inventor 2020.1", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Class
