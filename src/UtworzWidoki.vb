' Creates the drawing views for a part, assembly or sheet-metal document on one sheet and adds A/B
' section views cut through chosen hole geometry. Each creation routine stores the view it places
' as the main view and records that view's width, height and depth in fields.
' UtworzPrzekrojeSimple reads the stored main view and its depth, so one of the creation routines
' must run first. The depth is compared with the height of section A to decide whether an extra
' side view is needed. Every view name is appended to ListaWidokow, and every section view and its
' sketch to ListaPrzekrojow and SectionSketches.
Imports System.Runtime.InteropServices
Imports Inventor

Partial Public Class UtworzWidoki
    Private ReadOnly _inventor As Application
    Private ReadOnly _oSheet As Sheet
    Private ReadOnly _oPartDoc As Inventor.Document
    ''' <summary>
    ''' Depth of the main view along its viewing direction, taken from the height or width of a
    ''' projected view; it stays at its default when TworzenieWidokuBazowegoAssembly is the only
    ''' routine run.
    ''' </summary>
    Private _glebokoscWidokuGlownego As Double
    Private _szerokoscWidokuGlownego As Double
    Private _wysokoscWidokuGlownego As Double
    Private _glebokoscWidokuGlownegoZagietaBlacha As Double
    Private _szerokoscWidokuGlownegoZagietaBlacha As Double
    Private _wysokoscWidokuGlownegoZagietaBlacha As Double
    ''' <summary>
    ''' Reset at the start of UtworzPrzekrojeSimple and set only when section A is built along the X
    ''' axis.
    ''' </summary>
    Private _gabarytZNaPrzekrojuA As Double = 0.0R
    ''' <summary>
    ''' True when section A turned out shallower than the main view's depth by more than the
    ''' tolerance.
    ''' </summary>
    Private _wymaganyWidokBocznyDlaGabarytuZ As Boolean = False
    Private Const SECTION_LABEL_OFFSET As Double = 1.7R
    Private _viewGlowny As DrawingView
    Private _viewZagiety As DrawingView
    Private ReadOnly DoUsuniecia As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Names of created views in creation order; nothing in this file removes entries.
    ''' </summary>
    Public ListaWidokow As New List(Of String)

    Private Const ViewDeleteLogFile As String = "RoboViewDelete_log.txt"
    Private Const ViewDeleteLogFolder As String = "ROBODRAW"

    ''' <summary>
    ''' Any exception from the logger is swallowed, so logging can never interrupt view creation.
    ''' </summary>
    Private Sub LogViewDelete(text As String)
        Try
            RoboLog.LogLineToFileIf(RoboLog.ENABLE_VIEW_DELETE_LOG, ViewDeleteLogFile, text, ViewDeleteLogFolder)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns "NULL" for a missing view, or a placeholder when reading Name throws, so log lines
    ''' can always be built.
    ''' </summary>
    Private Function SafeName(view As DrawingView) As String
        If view Is Nothing Then Return "NULL"
        Try
            Return view.Name
        Catch
            Return "<VIEW?>"
        End Try
    End Function

    Private Function SafeDocName(doc As Document) As String
        If doc Is Nothing Then Return "NULL"
        Try
            Return doc.DisplayName
        Catch
            Return "<DOC?>"
        End Try
    End Function

    ''' <summary>
    ''' Joins the ids in sorted order, e.g. {"b","a"} gives "a, b"; null gives "NULL" and an empty
    ''' set gives "-".
    ''' </summary>
    Private Function HoleSetToLog(setIds As HashSet(Of String)) As String
        If setIds Is Nothing Then Return "NULL"
        If setIds.Count = 0 Then Return "-"
        Return String.Join(", ", setIds.OrderBy(Function(x) x))
    End Function

    ''' <summary>
    ''' Drops null and whitespace entries and joins the rest in input order; gives "-" when the
    ''' input is null or nothing is left.
    ''' </summary>
    Private Function NamesToLog(names As IEnumerable(Of String)) As String
        If names Is Nothing Then Return "-"
        Dim sortedUnique As List(Of String) = names.
        Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
        ToList()

        If sortedUnique.Count = 0 Then Return "-"
        Return String.Join(", ", sortedUnique)
    End Function

    ''' <summary>
    ''' Keys are compared case-insensitively, as in the other name-keyed dictionaries of this class.
    ''' </summary>
    Public Property SectionProtectionDiameterByIntentKey As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

    Public Property SectionCutoutMetaByIntentKey As New Dictionary(Of String, SectionCutoutMeta)(StringComparer.OrdinalIgnoreCase)

    Private _detectedCutouts As New List(Of RoboCutoutDetector.RoboCutoutFeature3D)
    Private _detectedCutoutsProvided As Boolean = False

    ''' <summary>
    ''' The setter never stores Nothing: assigning Nothing installs an empty list and clears
    ''' DetectedCutoutsProvided, so callers can tell "not supplied" apart from "supplied but empty".
    ''' </summary>
    Public Property DetectedCutouts As List(Of RoboCutoutDetector.RoboCutoutFeature3D)
        Get
            Return _detectedCutouts
        End Get
        Set(value As List(Of RoboCutoutDetector.RoboCutoutFeature3D))
            _detectedCutoutsProvided = value IsNot Nothing
            If value Is Nothing Then
                _detectedCutouts = New List(Of RoboCutoutDetector.RoboCutoutFeature3D)
            Else
                _detectedCutouts = value
            End If
        End Set
    End Property

    Public ReadOnly Property DetectedCutoutsProvided As Boolean
        Get
            Return _detectedCutoutsProvided
        End Get
    End Property

    Public Property OtworyDoPrzekroju As List(Of GeometryIntent)

    Public Property OtworyPozaZakresem As List(Of GeometryIntent)

    Public SectionSketches As New List(Of DrawingSketch)
    Public ListaPrzekrojow As New List(Of SectionDrawingView)
    Private ReadOnly _rzutyPomocnicze As New List(Of DrawingView)
    ''' <summary>
    ''' These aux and moved-section maps are keyed by view name, ignoring case.
    ''' </summary>
    Private ReadOnly _komorkiRzutowPomocniczych As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _widokiChronionePrzezAux As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _rodziceRzutowPomocniczych As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _komorkiPrzeniesionychPrzekrojow As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _auxMarkeryDoDosuniecia As New List(Of AuxMarkerDoDosuniecia)

    Private Const SECTION_CUTOUT_VIRTUAL_HOLE_DIAMETER_MODEL As Double = 1.0R
    Private Const SECTION_CUTOUT_STACK_STEP_MODEL As Double = 1.0R
    Private Const SECTION_CUTOUT_VIRTUAL_WINDOW_GAP_MODEL As Double = 1.0R
    Private Const SECTION_CUTOUT_BRIDGE_DIAMETER_MODEL As Double = 0.5R

    Private _polprzekrojWalkaCActive As Boolean = False
    Private _polprzekrojWalkaCBaseView As DrawingView = Nothing
    Private ReadOnly _polprzekrojWalkaCPath As New List(Of Point2d)

    Public ReadOnly Property GlebokoscWidokuGlownego As Double
        Get
            Return _glebokoscWidokuGlownego
        End Get
    End Property

    Public ReadOnly Property SzerokoscWidokuGlownego As Double
        Get
            Return _szerokoscWidokuGlownego
        End Get
    End Property

    Public ReadOnly Property WysokoscWidokuGlownego As Double
        Get
            Return _wysokoscWidokuGlownego
        End Get
    End Property

    Public ReadOnly Property WidokGlowny As DrawingView
        Get
            Return _viewGlowny
        End Get
    End Property

    Public ReadOnly Property WidokZagiety As DrawingView
        Get
            Return _viewZagiety
        End Get
    End Property

    Public ReadOnly Property GlebokoscWidokuZagiety As Double
        Get
            Return _glebokoscWidokuGlownegoZagietaBlacha
        End Get
    End Property

    Public ReadOnly Property SzerokoscWidokuZagiety As Double
        Get
            Return _szerokoscWidokuGlownegoZagietaBlacha
        End Get
    End Property

    Public ReadOnly Property WysokoscWidokuZagiety As Double
        Get
            Return _wysokoscWidokuGlownegoZagietaBlacha
        End Get
    End Property

    ''' <summary>
    ''' Both hole lists start empty rather than Nothing, so UtworzPrzekrojeSimple returns early
    ''' instead of failing when no holes were assigned.
    ''' </summary>
    Public Sub New(inventorApp As Application, oSheet As Sheet, oPartDoc As Document)
        _inventor = inventorApp
        _oSheet = oSheet
        _oPartDoc = oPartDoc

        OtworyDoPrzekroju = New List(Of GeometryIntent)
        OtworyPozaZakresem = New List(Of GeometryIntent)
    End Sub

    ''' <summary>
    ''' Places the base view at (0,120) at scale 1, then four projected views one full view width or
    ''' height away from its centre: right, left, above and below.
    ''' </summary>
    Public Sub TworzWidoki(Optional IsAutoStart As Boolean = False)
        Dim startPoint As Point2d = _inventor.TransientGeometry.CreatePoint2d(0, 120)
        _viewGlowny = _oSheet.DrawingViews.AddBaseView(_oPartDoc, startPoint, 1, Inventor.ViewOrientationTypeEnum.kCurrentViewOrientation, Inventor.DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        _viewGlowny.Name = "WIDOK1"
        ListaWidokow.Add(_viewGlowny.Name)

        Dim RPpoints As Point2d = _inventor.TransientGeometry.CreatePoint2d(_viewGlowny.Center.X + _viewGlowny.Width, _viewGlowny.Center.Y)
        Dim viewRP As DrawingView
        ' If placement fails, the point is offset by 12 through pointStr and the call is retried
        ' once; a second failure propagates to the caller.
        Try
            viewRP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, RPpoints, 32258)
        Catch
            Dim pointStr = RPpoints : pointStr.X += 12
            viewRP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, RPpoints, 32258)
        End Try
        viewRP.Name = "WIDOK PRAWY"
        ListaWidokow.Add(viewRP.Name)

        Dim LPpoints As Point2d = _inventor.TransientGeometry.CreatePoint2d(_viewGlowny.Center.X - _viewGlowny.Width, _viewGlowny.Center.Y)
        Dim viewLP As DrawingView
        Try
            viewLP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, LPpoints, 32258)
        Catch
            Dim pointStr = LPpoints : pointStr.X += 12
            viewLP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, LPpoints, 32258)
        End Try
        viewLP.Name = "WIDOK LEWY"
        ListaWidokow.Add(viewLP.Name)

        Dim GPpoints As Point2d = _inventor.TransientGeometry.CreatePoint2d(_viewGlowny.Center.X, _viewGlowny.Center.Y + _viewGlowny.Height)
        Dim viewGP As DrawingView
        Try
            viewGP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, GPpoints, 32258)
        Catch
            Dim pointStr = GPpoints : pointStr.Y += 12
            viewGP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, GPpoints, 32258)
        End Try
        viewGP.Name = "WIDOK GÓRA"
        ListaWidokow.Add(viewGP.Name)

        Dim DPPoints As Point2d = _inventor.TransientGeometry.CreatePoint2d(_viewGlowny.Center.X, _viewGlowny.Center.Y - _viewGlowny.Height)
        Dim viewDP As DrawingView
        Try
            viewDP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, DPPoints, 32258)
        Catch
            Dim pointStr = DPPoints : pointStr.Y -= 12
            viewDP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, DPPoints, 32258)
        End Try
        viewDP.Name = "WIDOK DÓŁ"
        ListaWidokow.Add(viewDP.Name)

        ' Depth is read from the right view's width because that view looks across the main view's
        ' depth; width and height come from the base view itself.
        _glebokoscWidokuGlownego = viewRP.Width
        _szerokoscWidokuGlownego = _viewGlowny.Width
        _wysokoscWidokuGlownego = _viewGlowny.Height

    End Sub

    ''' <summary>
    ''' Requires _oPartDoc to be an assembly, because the implicit cast fails otherwise; it places
    ''' only a shaded base view and leaves the depth field unchanged.
    ''' </summary>
    Public Sub TworzenieWidokuBazowegoAssembly()

        Dim assemblyDoc As AssemblyDocument = _oPartDoc
        Dim repManager As DesignViewRepresentationsManager = assemblyDoc.ComponentDefinition.RepresentationsManager
        Dim repView As DesignViewRepresentation = repManager.ActiveDesignViewRepresentation
        Dim viewName As String = repView.Name


        ' These options tie the view to the assembly's active design view representation, so the
        ' drawing follows later changes to it.
        Dim nameValues As NameValueMap = _inventor.TransientObjects.CreateNameValueMap

        nameValues.Add("DesignViewRepresentation", viewName)
        nameValues.Add("DesignViewAssociative", True)


        Dim startPoint As Point2d = _inventor.TransientGeometry.CreatePoint2d(0, 120)

        ' If the base view cannot be created with the representation options, it is created again
        ' without them.
        Try
            _viewGlowny = _oSheet.DrawingViews.AddBaseView(_oPartDoc, startPoint, 1, Inventor.ViewOrientationTypeEnum.kCurrentViewOrientation, Inventor.DrawingViewStyleEnum.kShadedDrawingViewStyle, , , nameValues)

        Catch
            _viewGlowny = _oSheet.DrawingViews.AddBaseView(_oPartDoc, startPoint, 1, Inventor.ViewOrientationTypeEnum.kCurrentViewOrientation, Inventor.DrawingViewStyleEnum.kShadedDrawingViewStyle)
        End Try
        _viewGlowny.Name = "WIDOK1"
        ' The width and height are read only after this wait, so they reflect the updated view.
        CzekajNaAktualizacjeWidoku(_viewGlowny, "WIDOK1", 120)
        ListaWidokow.Add(_viewGlowny.Name)

        _szerokoscWidokuGlownego = _viewGlowny.Width
        _wysokoscWidokuGlownego = _viewGlowny.Height
    End Sub
    ''' <summary>
    ''' The SheetMetalFoldedModel=False option makes the base view show the flat pattern; userCam,
    ''' when given, sets an arbitrary orientation.
    ''' </summary>
    Public Sub TworzWidokRozwinietyBlachy(Optional userCam As Camera = Nothing)
        Dim tranGeo As TransientGeometry = _inventor.TransientGeometry
        Dim nameValues As NameValueMap = _inventor.TransientObjects.CreateNameValueMap
        nameValues.Add("SheetMetalFoldedModel", False)

        Dim startPoint As Point2d = tranGeo.CreatePoint2d(0, 100)
        Try
            If userCam IsNot Nothing Then
                _viewGlowny = _oSheet.DrawingViews.AddBaseView(_oPartDoc, startPoint, 1, Inventor.ViewOrientationTypeEnum.kArbitraryViewOrientation, Inventor.DrawingViewStyleEnum.kHiddenLineDrawingViewStyle, , userCam, nameValues)
            Else
                _viewGlowny = _oSheet.DrawingViews.AddBaseView(_oPartDoc, startPoint, 1, Inventor.ViewOrientationTypeEnum.kDefaultViewOrientation, Inventor.DrawingViewStyleEnum.kHiddenLineDrawingViewStyle, , Nothing, nameValues)
            End If
        Catch
            _viewGlowny = _oSheet.DrawingViews.AddBaseView(_oPartDoc, startPoint, 1, Inventor.ViewOrientationTypeEnum.kFlatPivotRightViewOrientation, Inventor.DrawingViewStyleEnum.kHiddenLineDrawingViewStyle, , Nothing, nameValues)
        End Try
        _viewGlowny.Name = "WIDOK1"
        ListaWidokow.Add(_viewGlowny.Name)

        _viewGlowny.ShowLabel = True
        _viewGlowny.Label.FormattedText = "<Br/>ROZWINIĘCIE BLACHY (<DrawingViewScale/>)"
        _szerokoscWidokuGlownego = _viewGlowny.Width
        _wysokoscWidokuGlownego = _viewGlowny.Height

        ' The thickness view sits below the base view by 1.25 times its height, rounded; e.g. a
        ' height of 40 puts its centre at (0, 50).
        Dim DPPoints As Point2d = tranGeo.CreatePoint2d(startPoint.X, startPoint.Y - System.Math.Round(_viewGlowny.Height * 1.25, 0))
        Dim viewDP As DrawingView
        Try
            viewDP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, DPPoints, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle, _viewGlowny.Scale)
        Catch
            Dim pointStr = DPPoints : pointStr.Y -= 12
            viewDP = _oSheet.DrawingViews.AddProjectedView(_viewGlowny, DPPoints, DrawingViewStyleEnum.kHiddenLineDrawingViewStyle, _viewGlowny.Scale)
        End Try
        viewDP.Name = "WIDOK BLACHA GRUBOSC"
        ListaWidokow.Add(viewDP.Name)

        ' The height of the view below the flat pattern is taken as the depth.
        _glebokoscWidokuGlownego = viewDP.Height

        ' Fails if the document is not sheet metal; leaving flat-pattern edit afterwards returns
        ' the model to its folded state.
        Dim sheetMetalDef = CType(_oPartDoc.ComponentDefinition, SheetMetalComponentDefinition)
        If sheetMetalDef.HasFlatPattern Then sheetMetalDef.FlatPattern.ExitEdit()

    End Sub
    ''' <summary>
    ''' No retries here, so any placement failure propagates; the caller must supply a PartDocument,
    ''' because of the cast further down.
    ''' </summary>
    Public Sub TworzWidokiZagietejBlachy()
        Dim tranGeo As TransientGeometry = _inventor.TransientGeometry

        Dim startPoint As Point2d = tranGeo.CreatePoint2d(42, 100)

        Dim viewBrBG As DrawingView
        viewBrBG = _oSheet.DrawingViews.AddBaseView(_oPartDoc, startPoint, 1, Inventor.ViewOrientationTypeEnum.kCurrentViewOrientation, Inventor.DrawingViewStyleEnum.kHiddenLineDrawingViewStyle)
        viewBrBG.Name = "BLACHA PO GIECIU"
        ListaWidokow.Add(viewBrBG.Name)
        _viewZagiety = viewBrBG

        _viewZagiety.ShowLabel = True
        _szerokoscWidokuGlownegoZagietaBlacha = viewBrBG.Width
        _wysokoscWidokuGlownegoZagietaBlacha = viewBrBG.Height


        ' Places the projected view 4 units beyond the base view's right edge; e.g. centre X 42
        ' and width 30 give X = 42 + 15 + 4 = 61.
        Dim BrPRpoints As Point2d = tranGeo.CreatePoint2d(viewBrBG.Center.X + viewBrBG.Width / 2 + 4, viewBrBG.Center.Y)
        Dim viewBrPR As DrawingView
        viewBrPR = _oSheet.DrawingViews.AddProjectedView(viewBrBG, BrPRpoints, 32258)
        viewBrPR.Name = "WIDOK BLACHA PRAWY"
        ListaWidokow.Add(viewBrPR.Name)

        ' Mirrors the right-view offset: 4 units below the base view's bottom edge.
        Dim BrDPPoints As Point2d = tranGeo.CreatePoint2d(viewBrBG.Center.X, viewBrBG.Center.Y - viewBrBG.Height / 2 - 4)
        Dim viewBrDP As DrawingView
        viewBrDP = _oSheet.DrawingViews.AddProjectedView(viewBrBG, BrDPPoints, 32258)
        viewBrDP.Name = "WIDOK BLACHA DÓŁ"
        ListaWidokow.Add(viewBrDP.Name)
        ' The height of the view below is used as the depth of the folded part.
        _glebokoscWidokuGlownegoZagietaBlacha = viewBrDP.Height

        Dim partDef = CType(_oPartDoc, PartDocument)

        ' Rotates the part's first model window to an isometric view and fits it, then reactivates
        ' the drawing so later calls act on the drawing again.
        Dim viewFrontZagietaBlacha = partDef.Views.Item(1)

        Dim Camera1 = viewFrontZagietaBlacha.Camera
        Camera1.ViewOrientationType = Inventor.ViewOrientationTypeEnum.kIsoTopRightViewOrientation
        Camera1.Fit()
        Camera1.Apply()
        Dim dwgDOC As DrawingDocument = _oSheet.Parent
        dwgDOC.Activate()

    End Sub

    ''' <summary>
    ''' Builds section A along X from OtworyDoPrzekroju and section B along Y from
    ''' OtworyPozaZakresem; either or both may be created.
    ''' </summary>
    Public Sub UtworzPrzekrojeSimple()
        Dim viewStart As DrawingView = _viewGlowny
        Dim tranGeo As TransientGeometry = _inventor.TransientGeometry
        
        ' The Z results are reset before the early returns, so values from a previous run never
        ' remain when no section is made.
        _gabarytZNaPrzekrojuA = 0.0R
        _wymaganyWidokBocznyDlaGabarytuZ = False

        If viewStart Is Nothing Then Return
        If (OtworyDoPrzekroju Is Nothing OrElse OtworyDoPrzekroju.Count = 0) AndAlso (OtworyPozaZakresem Is Nothing OrElse OtworyPozaZakresem.Count = 0) Then Return

        If OtworyDoPrzekroju IsNot Nothing AndAlso OtworyDoPrzekroju.Count > 0 Then
            CreateSectionViewFromIntents(
            sectionName:="A",
            axis:=SectionBuildAxis.X,
            sourceIntents:=OtworyDoPrzekroju,
            baseView:=viewStart,
            tg:=tranGeo,
            tolerance:=TOLERANCJA_GABARYTU_Z_Z_PRZEKROJU,
            marginSectionLine:=0.9,
            marginLabel:=2.7
        )
        End If

        If OtworyPozaZakresem IsNot Nothing AndAlso OtworyPozaZakresem.Count > 0 Then
            CreateSectionViewFromIntents(
            sectionName:="B",
            axis:=SectionBuildAxis.Y,
            sourceIntents:=OtworyPozaZakresem,
            baseView:=viewStart,
            tg:=tranGeo,
            tolerance:=TOLERANCJA_GABARYTU_Z_Z_PRZEKROJU,
            marginSectionLine:=0.9,
            marginLabel:=2.7
        )
        End If

    End Sub

    ''' <summary>
    ''' Steps: build the polyline, make the dimensioned sketch, place the section view, then name
    ''' it, wait for it, record Z and set the label. Any step that yields too little (fewer than two
    ''' points, no sketch) stops quietly.
    ''' </summary>
    Private Sub CreateSectionViewFromIntents(sectionName As String, axis As SectionBuildAxis, sourceIntents As List(Of GeometryIntent), baseView As DrawingView, tg As TransientGeometry, tolerance As Double, marginSectionLine As Double, marginLabel As Double)
        If sourceIntents Is Nothing OrElse sourceIntents.Count = 0 Then Return
        If baseView Is Nothing Then Return

        Dim sectionPoints = BuildSectionPolylinePoints(axis, sourceIntents, baseView, tg, tolerance, marginSectionLine)
        If sectionPoints Is Nothing OrElse sectionPoints.Count < 2 Then Return

        Dim dimensionedSectionSketch As DrawingSketch = CreateDimensionedSectionSketchAB(baseView, sectionPoints, axis, sectionName)
        If dimensionedSectionSketch Is Nothing Then Return

        Dim sectionPos = GetInitialSectionViewPosition(axis, baseView, tg)
        ' The section uses the base view's scale string.
        Dim sectionDrawingView = _oSheet.DrawingViews.AddSectionView(baseView, dimensionedSectionSketch, sectionPos, DrawingViewStyleEnum.kHiddenLineRemovedDrawingViewStyle, baseView.ScaleString, True, , True, True)
        ' The cut direction is reversed right after creation.
        sectionDrawingView.ReverseDirection()
        sectionDrawingView.Name = sectionName
        ' The wait comes before ZarejestrujGabarytZNaPrzekrojuA reads the view's Height, so the
        ' recorded size reflects the finished view.
        CzekajNaAktualizacjeWidoku(sectionDrawingView, "przekrój " & sectionName, 120)
        ZarejestrujGabarytZNaPrzekrojuA(sectionName, axis, sectionDrawingView)
        SectionSketches.Add(dimensionedSectionSketch)
        ListaPrzekrojow.Add(sectionDrawingView)

        ' Centerlines and the label are applied after the view is registered in the lists; a
        ' failure here still leaves it in ListaPrzekrojow.
        sectionDrawingView.SetAutomatedCenterlineSettings()
        UstawEtykietePrzekroju(sectionDrawingView, tg, marginLabel)

    End Sub

    ''' <summary>
    ''' Acts only for section "A" on the X axis, and only when a positive depth was recorded by an
    ''' earlier view-creation routine.
    ''' </summary>
    Private Sub ZarejestrujGabarytZNaPrzekrojuA(sectionName As String, axis As SectionBuildAxis, sectionView As SectionDrawingView)

        If sectionView Is Nothing Then Return

        If _glebokoscWidokuGlownego <= 0.0R Then
            Return
        End If

        If Not String.Equals(sectionName, "A", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If axis <> SectionBuildAxis.X Then
            Return
        End If

        _gabarytZNaPrzekrojuA = sectionView.Height
        ' A side view is required when the section is shallower than the depth minus the
        ' tolerance; e.g. with a depth of 50 and a section height of 45, the flag is set whenever
        ' the tolerance is below 5.
        _wymaganyWidokBocznyDlaGabarytuZ = _gabarytZNaPrzekrojuA < (_glebokoscWidokuGlownego - TOLERANCJA_GABARYTU_Z_Z_PRZEKROJU)

        If RoboLog.ENABLE_VIEW_DELETE_LOG Then
            LogViewDelete("Z SIDE GUARD CHECK | section=A" &
                          " | sectionAHeight=" & Math.Round(_gabarytZNaPrzekrojuA, 4).ToString &
                          " | sideZ=" & Math.Round(_glebokoscWidokuGlownego, 4).ToString &
                          " | tolerance=" & TOLERANCJA_GABARYTU_Z_Z_PRZEKROJU.ToString &
                          " | requireSideGuard=" & _wymaganyWidokBocznyDlaGabarytuZ.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing view or fewer than two points; otherwise it returns the new
    ''' sketch on baseView, with lines drawn through the points in order and constrained by the
    ''' helpers.
    ''' </summary>
    Private Function CreateSectionSketch(baseView As DrawingView, sectionPoints As List(Of Point2d)) As DrawingSketch
        If baseView Is Nothing Then Return Nothing

        If sectionPoints Is Nothing OrElse sectionPoints.Count < 2 Then Return Nothing

        Dim sketch As DrawingSketch = baseView.Sketches.Add()

        ' The sketch must be in edit mode for lines to be added.
        sketch.Edit()
        Try
            Dim linesList As New List(Of SketchLine)
            linesList = GeometriaHelper.DrawLine(sectionPoints, sketch, linesList)

            GeometriaHelper.DodanieWiazanSzkicu(linesList, sketch)

        Finally

            ' ExitEdit runs in Finally so the sketch never stays in edit mode; its own failure is
            ' swallowed, so an exception from drawing still propagates.
            Try
                sketch.ExitEdit()
            Catch
            End Try

        End Try

        Return sketch
    End Function


End Class
