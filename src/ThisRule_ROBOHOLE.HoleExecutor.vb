Imports Inventor
Imports System.Globalization

Partial Public Class ThisRule_ROBOHOLE

#Region "HOLE_EXECUTOR"

    ' IRoboHoleExecutor: diameters come in database units (cm), depths in mm, as the pattern
    ' classes and the projection code pass them.

    Private Const ROBOHOLE_THREAD_TYPE As String = "ISO Metric profile"
    Private Const ROBOHOLE_THREAD_CLASS As String = "6H"

    ' On side A of a FIT join the size is the fitted screw's diameter (Ø8 as M8): POD ŚRUBĘ FIT and
    ' PRZELOT FIT get its fitted clearance hole, GWINT FIT a thread under a fitted counterbore of
    ' that diameter, as deep as the diameter until the selected row sets it.
    Public Sub WykonajOtwZClearanceInfo(targetDef As PartComponentDefinition, pts As ObjectCollection, screwSize As String, holeType As String) Implements IRoboHoleExecutor.WykonajOtwZClearanceInfo
        Dim fittedMm As Double
        If IsJoinFittedSideA(fittedMm, screwSize, RoboJoinConnectionKind.PodSrubeFit, RoboJoinConnectionKind.PrzelotFit) Then
            ExecuteFittedClearanceThroughHole(targetDef, pts, fittedMm / 10.0, FitOrH7(_joinCurrentPrimaryFitName), screwSize)
            Return
        End If
        ExecuteClearanceHole(targetDef, pts, screwSize, holeType)
    End Sub

    Public Sub WykonajOtwGwintowanyPrzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, screwSize As String) Implements IRoboHoleExecutor.WykonajOtwGwintowanyPrzechodni
        Dim fittedMm As Double
        If IsJoinFittedSideA(fittedMm, screwSize, RoboJoinConnectionKind.GwintFit) Then
            ExecuteTappedThroughHoleWithFittedCounterbore(targetDef, JoinPointsOnFaceTowardSideB(targetDef, pts), screwSize, fittedMm, fittedMm, FitOrH7(_joinCurrentCounterboreFitName))
            Return
        End If
        ExecuteTappedThroughHole(targetDef, pts, screwSize)
    End Sub

    Public Sub WykonajOtwGwintowanyNieprzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, screwSize As String, depth As Double) Implements IRoboHoleExecutor.WykonajOtwGwintowanyNieprzechodni
        Dim fittedMm As Double
        If IsJoinFittedSideA(fittedMm, screwSize, RoboJoinConnectionKind.GwintFit) Then
            ExecuteTappedBlindHoleWithFittedCounterbore(targetDef, JoinPointsOnFaceTowardSideB(targetDef, pts), screwSize, depth, fittedMm, fittedMm, FitOrH7(_joinCurrentCounterboreFitName))
            Return
        End If
        ExecuteTappedBlindHole(targetDef, pts, screwSize, depth)
    End Sub

    Private Function IsJoinFittedSideA(ByRef fittedMm As Double, screwSize As String, ParamArray kinds As RoboJoinConnectionKind()) As Boolean
        Return HasJoinExecutionContext() AndAlso JoinCurrentLogicalSide = RoboJoinLogicalSide.SideA AndAlso kinds.Contains(JoinCurrentConnectionKind) AndAlso
               TryParseJoinDiameterMm(screwSize, fittedMm) AndAlso fittedMm > 0.0
    End Function

    ' GWINT FIT's shoulder screw comes in from B, so side A's fitted counterbore opens on A's face
    ' toward B, the face a ray from the picked face's point leaves A by; the points go there.
    Private Function JoinPointsOnFaceTowardSideB(def As PartComponentDefinition, pts As ObjectCollection) As ObjectCollection
        Dim sk = DirectCast(DirectCast(pts(1), SketchPoint).Parent, PlanarSketch)
        Dim n = DirectCast(sk.PlanarEntityGeometry, Plane).Normal
        Dim into = ThisApplication.TransientGeometry.CreateUnitVector(-n.X, -n.Y, -n.Z)
        Dim hits As ObjectsEnumerator = Nothing, at As ObjectsEnumerator = Nothing
        def.SurfaceBodies(1).FindUsingRay(sk.SketchToModelSpace(DirectCast(pts(1), SketchPoint).Geometry), into, 0.0001, hits, at)
        Dim exitFace = hits.Cast(Of Face)().First(Function(f) TypeOf f.Geometry Is Plane AndAlso DirectCast(f.Geometry, Plane).Normal.DotProduct(into) > 0.999)
        Dim onExit = def.Sketches.Add(exitFace)
        Dim moved = ThisApplication.TransientObjects.CreateObjectCollection()
        For Each p As SketchPoint In pts
            moved.Add(onExit.SketchPoints.Add(onExit.ModelToSketchSpace(sk.SketchToModelSpace(p.Geometry)), True))
        Next
        Return moved
    End Function

    Private Shared Function FitOrH7(fit As String) As String
        Return If(String.IsNullOrWhiteSpace(fit), "H7", fit)
    End Function

    Public Sub WykonajOtwZwyklyPrzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double) Implements IRoboHoleExecutor.WykonajOtwZwyklyPrzechodni
        ExecutePlainThroughHole(targetDef, pts, diameterInternal)
    End Sub

    Public Sub WykonajOtwZwyklyNieprzechodni(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double, depth As Double) Implements IRoboHoleExecutor.WykonajOtwZwyklyNieprzechodni
        ExecutePlainBlindHole(targetDef, pts, diameterInternal, depth)
    End Sub

    Public Sub WykonajOtwZwyklyPrzechodniZPasowaniem(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double, fit As String) Implements IRoboHoleExecutor.WykonajOtwZwyklyPrzechodniZPasowaniem
        ExecutePlainThroughHoleWithFit(targetDef, pts, diameterInternal, fit)
    End Sub

    Public Sub WykonajOtwZwyklyNieprzechodniZPasowaniem(targetDef As PartComponentDefinition, pts As ObjectCollection, diameterInternal As Double, depth As Double, fit As String) Implements IRoboHoleExecutor.WykonajOtwZwyklyNieprzechodniZPasowaniem
        ExecutePlainBlindHoleWithFit(targetDef, pts, diameterInternal, depth, fit)
    End Sub

    ' ---- hole features: holes go into the part, against the placement sketch's normal (the
    ' positive direction, as the join code extends these holes) ----

    Private Const HOLE_DIRECTION As PartFeatureExtentDirectionEnum = PartFeatureExtentDirectionEnum.kPositiveExtentDirection

    Private Function ExecutePlainThroughHole(def As PartComponentDefinition, pts As ObjectCollection, diameterCm As Double) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 OrElse diameterCm <= 0.0 Then Return Nothing
        Dim hf As HoleFeature = def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, diameterCm, HOLE_DIRECTION)
        RegisterJoinPlainThroughHolesFromObjectCollection(hf, pts)
        Return hf
    End Function

    Private Function ExecutePlainThroughHoleWithFit(def As PartComponentDefinition, pts As ObjectCollection, diameterCm As Double, fit As String) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 OrElse diameterCm <= 0.0 Then Return Nothing
        Dim hf As HoleFeature = def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, diameterCm, HOLE_DIRECTION)
        ApplyHoleFit(hf, hf?.HoleDiameter, fit)
        RegisterJoinFittedThroughHolesFromObjectCollection(hf, pts, fit)
        Return hf
    End Function

    ''' <summary>
    ''' The fitted through hole of a fitted screw (PRZELOT FIT, POD ŚRUBĘ FIT): made with capture
    ''' suppressed and registered as the screw's fitted clearance hole, not as a dowel hole.
    ''' </summary>
    Private Function ExecuteFittedClearanceThroughHole(def As PartComponentDefinition, pts As ObjectCollection, diameterCm As Double, fit As String, screwSize As String) As HoleFeature
        Dim oldSuppress As Boolean = _suppressJoinCapture
        Dim hf As HoleFeature
        Try
            _suppressJoinCapture = True
            hf = ExecutePlainThroughHoleWithFit(def, pts, diameterCm, fit)
        Finally
            _suppressJoinCapture = oldSuppress
        End Try
        RegisterJoinFittedClearanceThroughHolesFromObjectCollection(hf, pts, screwSize, fit)
        Return hf
    End Function

    Private Function ExecutePlainBlindHole(def As PartComponentDefinition, pts As ObjectCollection, diameterCm As Double, depthMm As Double) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 OrElse diameterCm <= 0.0 OrElse depthMm <= 0.0 Then Return Nothing
        Dim hf As HoleFeature = def.Features.HoleFeatures.AddDrilledByDistanceExtent(pts, diameterCm, depthMm / 10.0, HOLE_DIRECTION)
        RegisterJoinPlainBlindHolesFromObjectCollection(hf, pts, depthMm)
        Return hf
    End Function

    Private Function ExecutePlainBlindHoleWithFit(def As PartComponentDefinition, pts As ObjectCollection, diameterCm As Double, depthMm As Double, fit As String) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 OrElse diameterCm <= 0.0 OrElse depthMm <= 0.0 Then Return Nothing
        Dim hf As HoleFeature = def.Features.HoleFeatures.AddDrilledByDistanceExtent(pts, diameterCm, depthMm / 10.0, HOLE_DIRECTION)
        ApplyHoleFit(hf, hf?.HoleDiameter, fit)
        RegisterJoinFittedBlindHolesFromObjectCollection(hf, pts, depthMm, fit)
        Return hf
    End Function

    Private Function ExecuteTappedThroughHole(def As PartComponentDefinition, pts As ObjectCollection, threadDesignation As String) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 Then Return Nothing
        Dim tap = CreateTapInfoSafe(def, threadDesignation, True, Nothing)
        If tap Is Nothing Then Return Nothing
        Dim hf As HoleFeature = def.Features.HoleFeatures.AddDrilledByThroughAllExtent(pts, tap, HOLE_DIRECTION)
        RegisterJoinTappedThroughHolesFromObjectCollection(hf, pts, threadDesignation)
        RememberJoinCreatedThreadFeature(hf)
        Return hf
    End Function

    ''' <summary>
    ''' The drill runs the limits' ThreadBlindExtraDrillMm past the thread, e.g. a 12 mm M8 thread
    ''' in a 15 mm hole with the shipped 3 mm.
    ''' </summary>
    Private Function ExecuteTappedBlindHole(def As PartComponentDefinition, pts As ObjectCollection, threadDesignation As String, threadDepthMm As Double) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 OrElse threadDepthMm <= 0.0 Then Return Nothing
        Dim tap = CreateTapInfoSafe(def, threadDesignation, False, FormatLengthMmInvariant(threadDepthMm))
        If tap Is Nothing Then Return Nothing
        Dim hf As HoleFeature = def.Features.HoleFeatures.AddDrilledByDistanceExtent(pts, tap, (threadDepthMm + RoboHoleLimitPolicy.ThreadBlindExtraDrillMm) / 10.0, HOLE_DIRECTION)
        RegisterJoinTappedBlindHolesFromObjectCollection(hf, pts, threadDepthMm, threadDesignation)
        RememberJoinCreatedThreadFeature(hf)
        Return hf
    End Function

    ''' <summary>
    ''' A tapped hole under a fitted counterbore (GWINT FIT): the counterbore's diameter carries
    ''' the fit.
    ''' </summary>
    Private Function ExecuteTappedThroughHoleWithFittedCounterbore(def As PartComponentDefinition, pts As ObjectCollection, threadDesignation As String,
                                                                  cboreDiameterMm As Double, cboreDepthMm As Double, fit As String) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 OrElse cboreDiameterMm <= 0.0 OrElse cboreDepthMm <= 0.0 Then Return Nothing
        Dim tap = CreateTapInfoSafe(def, threadDesignation, True, Nothing)
        If tap Is Nothing Then Return Nothing
        Dim hf = def.Features.HoleFeatures.AddCBoreByThroughAllExtent(pts, tap, HOLE_DIRECTION, cboreDiameterMm / 10.0, cboreDepthMm / 10.0)
        ApplyHoleFit(hf, hf?.CBoreDiameter, fit)
        RegisterJoinFittedTappedThroughHolesFromObjectCollection(hf, pts, threadDesignation, fit)
        RememberJoinCreatedThreadFeature(hf)
        Return hf
    End Function

    Private Function ExecuteTappedBlindHoleWithFittedCounterbore(def As PartComponentDefinition, pts As ObjectCollection, threadDesignation As String, threadDepthMm As Double,
                                                                cboreDiameterMm As Double, cboreDepthMm As Double, fit As String) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 OrElse threadDepthMm <= 0.0 OrElse cboreDiameterMm <= 0.0 OrElse cboreDepthMm <= 0.0 Then Return Nothing
        Dim tap = CreateTapInfoSafe(def, threadDesignation, False, FormatLengthMmInvariant(threadDepthMm))
        If tap Is Nothing Then Return Nothing
        ' The hole depth is measured from the placement face, so it includes the counterbore.
        Dim totalMm = cboreDepthMm + threadDepthMm + RoboHoleLimitPolicy.ThreadBlindExtraDrillMm
        Dim hf = def.Features.HoleFeatures.AddCBoreByDistanceExtent(pts, tap, totalMm / 10.0, HOLE_DIRECTION, cboreDiameterMm / 10.0, cboreDepthMm / 10.0)
        ApplyHoleFit(hf, hf?.CBoreDiameter, fit)
        RegisterJoinFittedTappedBlindHolesFromObjectCollection(hf, pts, threadDesignation, threadDepthMm, fit)
        RememberJoinCreatedThreadFeature(hf)
        Return hf
    End Function

    ''' <summary>
    ''' A through clearance hole for a screw from the DIN catalogue: IMBUS adds the counterbore of
    ''' a socket head screw, STOŻEK the countersink of a countersunk screw, BRAK neither.
    ''' </summary>
    Private Function ExecuteClearanceHole(def As PartComponentDefinition, pts As ObjectCollection, screwSize As String, headType As String) As HoleFeature
        If def Is Nothing OrElse pts Is Nothing OrElse pts.Count = 0 Then Return Nothing
        Dim head = If(headType, "").Trim().ToUpperInvariant()
        Dim fastenerType As String
        Select Case head
            Case "STOŻEK", "STOZEK"
                fastenerType = "Wkręt z łbem stożkowym gniazdowym DIN EN ISO 10642"
            Case Else
                fastenerType = "Wkręt z łbem walcowym gniazdowym DIN EN ISO 4762"
        End Select
        Dim clearance = CreateClearanceInfoSafe(def, "DIN", fastenerType, screwSize)
        If clearance Is Nothing Then Return Nothing
        Dim holes = def.Features.HoleFeatures
        Dim hf As HoleFeature
        Select Case head
            Case "IMBUS"
                hf = holes.AddCBoreByThroughAllExtent(pts, clearance, HOLE_DIRECTION)
            Case "STOŻEK", "STOZEK"
                hf = holes.AddCSinkByThroughAllExtent(pts, clearance, HOLE_DIRECTION)
            Case Else
                hf = holes.AddDrilledByThroughAllExtent(pts, clearance, HOLE_DIRECTION)
        End Select
        JoinLog("ExecuteClearanceHole | spec=" & screwSize & " | head=" & head & " | feature=" & SafeGetHoleFeatureName(hf))
        RegisterJoinClearanceHolesFromObjectCollection(hf, pts, headType, screwSize)
        Return hf
    End Function

    ''' <summary>
    ''' A threaded hole made while a join runs is remembered for the later rewrite of its side (the
    ''' thread insert of side A or B, POD ŚRUBĘ FIT side B); each hook checks its own side and kind.
    ''' </summary>
    Private Sub RememberJoinCreatedThreadFeature(hf As HoleFeature)
        If hf Is Nothing OrElse Not HasJoinExecutionContext() Then Exit Sub
        RememberJoinThreadInsertSideACreatedFeature(hf)
        RememberJoinThreadInsertSideBCreatedFeature(hf)
        RememberJoinPodSrubeFitSideBCreatedFeature(hf)
    End Sub

    Private Sub ApplyHoleFit(hf As HoleFeature, diameterParameter As Parameter, fit As String)
        If hf Is Nothing OrElse diameterParameter Is Nothing OrElse String.IsNullOrWhiteSpace(fit) Then Exit Sub
        Try
            diameterParameter.Tolerance.SetToFits(ToleranceTypeEnum.kLimitsFitsShowTolerance, fit.Trim().ToUpperInvariant(), "")
        Catch ex As Exception
            JoinLog("ApplyHoleFit | fit=" & fit & " | feature=" & SafeGetHoleFeatureName(hf) & " | " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tap info for an ISO metric thread, or Nothing when Inventor refuses the designation.
    ''' threadDepthExpr is used only for a thread that is not full depth.
    ''' </summary>
    Private Function CreateTapInfoSafe(def As PartComponentDefinition, threadDesignation As String, fullDepth As Boolean, threadDepthExpr As String) As HoleTapInfo
        Dim designation = NormalizeMetricThreadDesignationForInventor(threadDesignation)
        Try
            If fullDepth OrElse String.IsNullOrWhiteSpace(threadDepthExpr) Then
                Return def.Features.HoleFeatures.CreateTapInfo(True, ROBOHOLE_THREAD_TYPE, designation, ROBOHOLE_THREAD_CLASS, True)
            End If
            Return def.Features.HoleFeatures.CreateTapInfo(True, ROBOHOLE_THREAD_TYPE, designation, ROBOHOLE_THREAD_CLASS, False, threadDepthExpr)
        Catch ex As Exception
            JoinLog("CreateTapInfoSafe | designation=" & designation & " | full=" & fullDepth.ToString() & " | " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clearance-hole info from Inventor's fastener catalogue (Inventor 2020.1 and later); on an
    ''' older Inventor or an unknown size the user is told and Nothing is returned.
    ''' </summary>
    Private Function CreateClearanceInfoSafe(def As PartComponentDefinition, standard As String, fastenerType As String, size As String) As HoleClearanceInfo
        Dim normalizedSize = If(size, "").Trim().ToUpperInvariant()
        Dim x = normalizedSize.IndexOf("X"c)
        If x > 0 Then normalizedSize = normalizedSize.Substring(0, x)
        Try
            Return def.Features.HoleFeatures.CreateClearanceInfo(standard, fastenerType, normalizedSize)
        Catch ex As Exception
            JoinLog("CreateClearanceInfoSafe | " & standard & " | " & fastenerType & " | " & normalizedSize & " | " & ex.Message)
            MsgBox(MSG_CLEARANCEINFO_NOT_SUPPORTED, MsgBoxStyle.Exclamation, "ROBO HOLE")
            Return Nothing
        End Try
    End Function

#End Region

#Region "HOLE_TEXT_HELPERS"

    Private Shared Function FormatLengthMmInvariant(valueMm As Double) As String
        Return valueMm.ToString("0.###", CultureInfo.InvariantCulture) & " mm"
    End Function

    ''' <summary>
    ''' The nominal diameter of a metric designation, e.g. 8 for "M8x1.25"; 0 when there is none.
    ''' </summary>
    Private Shared Function TryParseMetricNominalMm(spec As String) As Double
        Dim m = System.Text.RegularExpressions.Regex.Match(If(spec, "").Trim().ToUpperInvariant(), "^M\s*(\d+(?:[.,]\d+)?)")
        If Not m.Success Then Return 0.0
        Dim value As Double
        If Double.TryParse(m.Groups(1).Value.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        Return 0.0
    End Function

    ''' <summary>
    ''' Inventor's thread table wants "M8x1.25": a bare "M8" gets its ISO coarse pitch, a comma or
    ''' a capital X is mended; anything else comes back trimmed.
    ''' </summary>
    Private Shared Function NormalizeMetricThreadDesignationForInventor(raw As String) As String
        Dim text = If(raw, "").Trim()
        Dim m = System.Text.RegularExpressions.Regex.Match(text.ToUpperInvariant(), "^M\s*(\d+(?:[.,]\d+)?)\s*(?:X\s*(\d+(?:[.,]\d+)?))?$")
        If Not m.Success Then Return text
        Dim nominal = m.Groups(1).Value.Replace(","c, "."c)
        Dim pitch = m.Groups(2).Value.Replace(","c, "."c)
        If pitch = "" Then
            Dim coarse As New Dictionary(Of String, String) From {
                {"1.6", "0.35"}, {"2", "0.4"}, {"2.5", "0.45"}, {"3", "0.5"}, {"4", "0.7"}, {"5", "0.8"}, {"6", "1"},
                {"8", "1.25"}, {"10", "1.5"}, {"12", "1.75"}, {"14", "2"}, {"16", "2"}, {"20", "2.5"}, {"24", "3"}, {"30", "3.5"}}
            If Not coarse.TryGetValue(nominal, pitch) Then Return "M" & nominal
        End If
        Return "M" & nominal & "x" & pitch
    End Function

    ''' <summary>
    ''' A length expression (e.g. "12 mm", "1.2 cm", "12") in mm; a bare number is read in the
    ''' document's length units. An expression Inventor cannot read gives 0.
    ''' </summary>
    Private Function ParseDepthExprToMm(expr As String, uom As UnitsOfMeasure, label As String) As Double
        If String.IsNullOrWhiteSpace(expr) OrElse uom Is Nothing Then Return 0.0
        Try
            Dim cm = CDbl(uom.GetValueFromExpression(expr, UnitsTypeEnum.kDefaultDisplayLengthUnits))
            Return cm * 10.0
        Catch ex As Exception
            JoinLog("ParseDepthExprToMm | " & label & " | expr=" & expr & " | " & ex.Message)
            Return 0.0
        End Try
    End Function

    Private Shared Sub SetJoinParameterMm(p As Parameter, valueMm As Double)
        If p Is Nothing Then Exit Sub
        p.Expression = FormatLengthMmInvariant(valueMm)
    End Sub

    Private Shared Function SafeGetHoleFeatureName(hf As HoleFeature) As String
        If hf Is Nothing Then Return ""
        Try
            Return hf.Name
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function FindJoinHoleFeatureByName(def As PartComponentDefinition, featureName As String) As HoleFeature
        If def Is Nothing OrElse String.IsNullOrWhiteSpace(featureName) Then Return Nothing
        For Each hf As HoleFeature In def.Features.HoleFeatures
            If String.Equals(SafeGetHoleFeatureName(hf), featureName, StringComparison.OrdinalIgnoreCase) Then Return hf
        Next
        Return Nothing
    End Function

#End Region

End Class
