' Stand-in for Autodesk Inventor's API: the types and members the add-in uses, grown from its callers.
' Plain in-memory objects; members with no behaviour of their own hold what a caller or a test sets.
Namespace Inventor

    Partial Public Class AngularGeneralDimension
        Inherits DrawingDimension
    End Class

    Partial Public Class Application
        Inherits StubObject
        ' Inventor's schemes are there from the start, one of them active.
        Public Overridable Property ActiveColorScheme As Object
            Get
                If Not HasValue("ColorSchemes") Then SetValue("ColorSchemes", New ColorSchemes(Me))
                Return GetValue("ActiveColorScheme")
            End Get
            Set(value As Object)
                SetValue("ActiveColorScheme", value)
            End Set
        End Property
        Public Overridable Property ActiveEditObject As Object
            Get
                Return GetValue("ActiveEditObject")
            End Get
            Set(value As Object)
                SetValue("ActiveEditObject", value)
            End Set
        End Property
        ' The view in the active document's window (made, with its camera, when first asked for).
        Public Overridable Property ActiveView As View
            Get
                If ActiveDocument Is Nothing Then Return DirectCast(GetValue("ActiveView"), View)
                If ActiveDocument.Window Is Nothing Then
                    ' A window made here is always 1280 by 720; in Inventor the view's size is
                    ' that of its real graphics window.
                    ActiveDocument.Window = New View() With {.Width = 1280, .Height = 720}
                    ActiveDocument.Window.SetValue("Camera", New Camera())
                End If
                Return ActiveDocument.Window
            End Get
            Set(value As View)
                ' In Inventor ActiveView can only be read; here it can be set, and with no active
                ' document the value is kept on the application instead.
                If ActiveDocument Is Nothing Then SetValue("ActiveView", value) Else ActiveDocument.Window = value
            End Set
        End Property
        Public Overridable ReadOnly Property ColorSchemes As ColorSchemes
            Get
                If Not HasValue("ColorSchemes") Then SetValue("ColorSchemes", New ColorSchemes(Me))
                Return GetValue("ColorSchemes")
            End Get
        End Property
        ' What a user would choose in the file dialogs, in order; an empty queue answers like Cancel.
        Public ReadOnly Property FileDialogAnswers As New Queue(Of String)
        Public Overridable Sub CreateFileDialog(ByRef dialog As FileDialog)
            dialog = New FileDialog() With {.Answers = FileDialogAnswers}
        End Sub
        Public Overridable Property DisplayAlerts As Object
            Get
                Return GetValue("DisplayAlerts")
            End Get
            Set(value As Object)
                SetValue("DisplayAlerts", value)
            End Set
        End Property
        Public Overridable Property DisplayOptions As Object
            Get
                Return GetValue("DisplayOptions")
            End Get
            Set(value As Object)
                SetValue("DisplayOptions", value)
            End Set
        End Property
        Public Overridable Property Hwnd As Object
            Get
                Return GetValue("Hwnd")
            End Get
            Set(value As Object)
                SetValue("Hwnd", value)
            End Set
        End Property
        Public Overridable Function Quit(ParamArray args As Object()) As Object
            Return Invoke("Quit", args)
        End Function
        Public Overridable Property SoftwareVersion As SoftwareVersion
            Get
                If Not HasValue("SoftwareVersion") Then SetValue("SoftwareVersion", New SoftwareVersion())
                Return GetValue("SoftwareVersion")
            End Get
            Set(value As SoftwareVersion)
                SetValue("SoftwareVersion", value)
            End Set
        End Property
        Public Overridable Property TransientBRep As Object
            Get
                If Not HasValue("TransientBRep") Then SetValue("TransientBRep", New TransientBRep())
                Return GetValue("TransientBRep")
            End Get
            Set(value As Object)
                SetValue("TransientBRep", value)
            End Set
        End Property
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
        Public Overridable Property Workbooks As Object
            Get
                Return GetValue("Workbooks")
            End Get
            Set(value As Object)
                SetValue("Workbooks", value)
            End Set
        End Property
    End Class

    Partial Public Class ApplicationAddIn
        Inherits StubObject
        Public Overridable Property automation As Object
            Get
                Return GetValue("automation")
            End Get
            Set(value As Object)
                SetValue("automation", value)
            End Set
        End Property
    End Class

    Partial Public Class ApplicationEvents
        Inherits StubObject
    End Class

    Partial Public Class Arc2d
        Inherits StubObject
        Public Overridable Function Center(ParamArray args As Object()) As Object
            Return Invoke("Center", args)
        End Function
        Public Overridable Property EndPoint As Object
            Get
                Return GetValue("EndPoint")
            End Get
            Set(value As Object)
                SetValue("EndPoint", value)
            End Set
        End Property
        Public Overridable Function Radius(ParamArray args As Object()) As Object
            Return Invoke("Radius", args)
        End Function
        Public Overridable Property StartPoint As Object
            Get
                Return GetValue("StartPoint")
            End Get
            Set(value As Object)
                SetValue("StartPoint", value)
            End Set
        End Property
    End Class

    Partial Public Class Arc3d
        Inherits StubObject
        Public Overridable Property Center As Point
            Get
                Return GetValue("Center")
            End Get
            Set(value As Point)
                SetValue("Center", value)
            End Set
        End Property
        Public Overridable Property EndPoint As Point
            Get
                Return GetValue("EndPoint")
            End Get
            Set(value As Point)
                SetValue("EndPoint", value)
            End Set
        End Property
        Public Overridable Property Normal As Object
            Get
                Return GetValue("Normal")
            End Get
            Set(value As Object)
                SetValue("Normal", value)
            End Set
        End Property
        Public Overridable Property Radius As Double
            Get
                Return GetValue("Radius")
            End Get
            Set(value As Double)
                SetValue("Radius", value)
            End Set
        End Property
        Public Overridable Property StartPoint As Point
            Get
                Return GetValue("StartPoint")
            End Get
            Set(value As Point)
                SetValue("StartPoint", value)
            End Set
        End Property
    End Class

    Partial Public Class AssemblyComponentDefinition
        Inherits ComponentDefinition
        Public Overridable Property ClientGraphicsCollection As Object
            Get
                Return GetValue("ClientGraphicsCollection")
            End Get
            Set(value As Object)
                SetValue("ClientGraphicsCollection", value)
            End Set
        End Property
    End Class

    Partial Public Class AssemblyConstraint
        Inherits StubObject
    End Class

    Partial Public Class AssemblyDocument
        Inherits Document
        Public Overridable Property ModelingSettings As Object
            Get
                Return GetValue("ModelingSettings")
            End Get
            Set(value As Object)
                SetValue("ModelingSettings", value)
            End Set
        End Property
    End Class

    Partial Public Class Asset
        Inherits StubCollection
        Public Overridable Function CopyTo(ParamArray args As Object()) As Object
            Return Invoke("CopyTo", args)
        End Function
        Public Overridable Property DisplayName As Object
            Get
                Return GetValue("DisplayName")
            End Get
            Set(value As Object)
                SetValue("DisplayName", value)
            End Set
        End Property
        Public Overridable Function Duplicate(ParamArray args As Object()) As Object
            Return Invoke("Duplicate", args)
        End Function
        Public Overridable Property LocalType As Object
            Get
                Return GetValue("LocalType")
            End Get
            Set(value As Object)
                SetValue("LocalType", value)
            End Set
        End Property
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
    End Class

    Partial Public Class AssetLibrary
        Inherits StubObject
        Public Overridable Property Name As String
            Get
                Return GetValue("Name")
            End Get
            Set(value As String)
                SetValue("Name", value)
            End Set
        End Property
        Public Overridable Function AppearanceAssets(ParamArray args As Object()) As Object
            Return Invoke("AppearanceAssets", args)
        End Function
        Public Overridable Property DisplayName As Object
            Get
                Return GetValue("DisplayName")
            End Get
            Set(value As Object)
                SetValue("DisplayName", value)
            End Set
        End Property
        Public Overridable Function MaterialAssets(ParamArray args As Object()) As Object
            Return Invoke("MaterialAssets", args)
        End Function
    End Class

    Partial Public Class AssetValue
        Inherits StubObject
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
        Public Overridable Property ValueType As Object
            Get
                Return GetValue("ValueType")
            End Get
            Set(value As Object)
                SetValue("ValueType", value)
            End Set
        End Property
    End Class

    Partial Public Class AttributeSet
        Inherits StubObject
    End Class

    Partial Public Class AttributeSets
        Inherits StubCollection
    End Class

    Partial Public Class AutomatedCenterlineSettings
        Inherits StubObject
        Public Overridable Property ApplyToBends As Object
            Get
                Return GetValue("ApplyToBends")
            End Get
            Set(value As Object)
                SetValue("ApplyToBends", value)
            End Set
        End Property
        Public Overridable Property ApplyToCircularPatterns As Object
            Get
                Return GetValue("ApplyToCircularPatterns")
            End Get
            Set(value As Object)
                SetValue("ApplyToCircularPatterns", value)
            End Set
        End Property
        Public Overridable Property ApplyToCylinders As Object
            Get
                Return GetValue("ApplyToCylinders")
            End Get
            Set(value As Object)
                SetValue("ApplyToCylinders", value)
            End Set
        End Property
        Public Overridable Property ApplyToFillets As Object
            Get
                Return GetValue("ApplyToFillets")
            End Get
            Set(value As Object)
                SetValue("ApplyToFillets", value)
            End Set
        End Property
        Public Overridable Property ApplyToHoles As Object
            Get
                Return GetValue("ApplyToHoles")
            End Get
            Set(value As Object)
                SetValue("ApplyToHoles", value)
            End Set
        End Property
        Public Overridable Property ApplyToPunches As Object
            Get
                Return GetValue("ApplyToPunches")
            End Get
            Set(value As Object)
                SetValue("ApplyToPunches", value)
            End Set
        End Property
        Public Overridable Property ApplyToRectangularPatterns As Object
            Get
                Return GetValue("ApplyToRectangularPatterns")
            End Get
            Set(value As Object)
                SetValue("ApplyToRectangularPatterns", value)
            End Set
        End Property
        Public Overridable Property ApplyToRevolutions As Object
            Get
                Return GetValue("ApplyToRevolutions")
            End Get
            Set(value As Object)
                SetValue("ApplyToRevolutions", value)
            End Set
        End Property
        Public Overridable Property ApplyToSketches As Object
            Get
                Return GetValue("ApplyToSketches")
            End Get
            Set(value As Object)
                SetValue("ApplyToSketches", value)
            End Set
        End Property
        Public Overridable Property ApplyToWorkFeatures As Object
            Get
                Return GetValue("ApplyToWorkFeatures")
            End Get
            Set(value As Object)
                SetValue("ApplyToWorkFeatures", value)
            End Set
        End Property
        Public Overridable Property ProjectionNormalAxis As Object
            Get
                Return GetValue("ProjectionNormalAxis")
            End Get
            Set(value As Object)
                SetValue("ProjectionNormalAxis", value)
            End Set
        End Property
        Public Overridable Property ProjectionParallelAxis As Object
            Get
                Return GetValue("ProjectionParallelAxis")
            End Get
            Set(value As Object)
                SetValue("ProjectionParallelAxis", value)
            End Set
        End Property
    End Class

    Partial Public Class BOM
        Inherits StubObject
    End Class

    Partial Public Class BOMRow
        Inherits StubObject
    End Class

    Public Enum BOMStructureEnum
        kBOMStructureVaries = 1
        kDefaultBOMStructure = 2
        kInseparableBOMStructure = 3
        kNormalBOMStructure = 4
        kPhantomBOMStructure = 5
        kPurchasedBOMStructure = 6
        kReferenceBOMStructure = 7
        kVariesBOMStructure = 8
    End Enum

    Partial Public Class BOMView
        Inherits StubObject
    End Class

    Public Enum BOMViewTypeEnum
        kModelDataBOMViewType = 0
        kPartsOnlyBOMViewType = 1
        kStructuredBOMViewType = 2
    End Enum

    Public Enum BackgroundTypeEnum
        kGradientBackgroundType = 1
        kOneColorBackgroundType = 2
    End Enum

    Partial Public Class Balloon
        Inherits StubObject
        Public Overridable Property BalloonValueSets As Object
            Get
                Return GetValue("BalloonValueSets")
            End Get
            Set(value As Object)
                SetValue("BalloonValueSets", value)
            End Set
        End Property
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Property Position As Object
            Get
                Return GetValue("Position")
            End Get
            Set(value As Object)
                SetValue("Position", value)
            End Set
        End Property
        Public Overridable Property Style As Object
            Get
                Return GetValue("Style")
            End Get
            Set(value As Object)
                SetValue("Style", value)
            End Set
        End Property
    End Class

    Partial Public Class BalloonValueSet
        Inherits StubObject
        Public Overridable Property OverrideValue As Object
            Get
                Return GetValue("OverrideValue")
            End Get
            Set(value As Object)
                SetValue("OverrideValue", value)
            End Set
        End Property
        Public Overridable Property Value As Object
            Get
                Return GetValue("Value")
            End Get
            Set(value As Object)
                SetValue("Value", value)
            End Set
        End Property
    End Class

    Public Enum BaseFeatureOutputTypeEnum
        kSurfaceType = 1
    End Enum

    Partial Public Class BendNote
        Inherits StubObject
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class BendNotes
        Inherits StubObject
        Public Overridable Function Add(ParamArray args As Object()) As Object
            Return Invoke("Add", args)
        End Function
    End Class

    Public Enum BooleanTypeEnum
        kBooleanTypeDifference = 1
        kBooleanTypeIntersect = 2
        kBooleanTypeUnion = 3
    End Enum

    Partial Public Class Border
        Inherits StubObject
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class Box
        Inherits StubObject
    End Class

    Partial Public Class Box2d
        Inherits StubObject
    End Class

    Partial Public Class BrowserFolder
        Inherits StubObject
    End Class

    Partial Public Class BrowserNode
        Inherits StubObject
    End Class

    Partial Public Class BrowserPane
        Inherits StubObject
    End Class

    Partial Public Class ButtonDefinition
        Inherits ControlDefinition
    End Class


    Partial Public Class Camera
        Inherits StubObject
        ' A new camera looks at the origin from +Z, Y up.
        Public Sub New()
            Target = New Point(0, 0, 0) : Eye = New Point(0, 0, 1) : UpVector = New UnitVector(0, 1, 0)
        End Sub
        ' No renderer: a plain white picture of the asked size, in the format the file's extension names.
        Public Overridable Sub SaveAsBitmap(fileName As String, width As Integer, height As Integer, Optional topColor As Object = Nothing, Optional bottomColor As Object = Nothing)
            Dim format As Global.System.Drawing.Imaging.ImageFormat
            Select Case IO.Path.GetExtension(fileName).ToLowerInvariant()
                Case ".jpg", ".jpeg" : format = Global.System.Drawing.Imaging.ImageFormat.Jpeg
                Case ".bmp" : format = Global.System.Drawing.Imaging.ImageFormat.Bmp
                Case ".gif" : format = Global.System.Drawing.Imaging.ImageFormat.Gif
                Case Else : format = Global.System.Drawing.Imaging.ImageFormat.Png
            End Select
            ' The topColor and bottomColor arguments are ignored, so the picture is always white;
            ' in Inventor they set the background colours of the saved picture.
            Using picture As New Global.System.Drawing.Bitmap(width, height)
                Using g = Global.System.Drawing.Graphics.FromImage(picture)
                    g.Clear(Global.System.Drawing.Color.White)
                End Using
                picture.Save(fileName, format)
            End Using
        End Sub
        Public Overridable Function Apply(ParamArray args As Object()) As Object
            Return Invoke("Apply", args)
        End Function
        Public Overridable Property Eye As Point
            Get
                Return GetValue("Eye")
            End Get
            Set(value As Point)
                SetValue("Eye", value)
            End Set
        End Property
        Public Overridable Function Fit(ParamArray args As Object()) As Object
            Return Invoke("Fit", args)
        End Function
        ' The width and height of the model space the view shows.
        Public Overridable Sub GetExtents(ByRef width As Double, ByRef height As Double)
            ' With no extents set through SetExtents, both come back as 1.0 whatever the camera
            ' shows; Inventor reports the size of the model area actually in view.
            Dim e = If(TryCast(GetValue("Extents"), Double()), {1.0, 1.0})
            width = e(0) : height = e(1)
        End Sub
        Public Overridable Sub SetExtents(width As Double, height As Double)
            SetValue("Extents", {width, height})
        End Sub
        Public Overridable Property Target As Point
            Get
                Return GetValue("Target")
            End Get
            Set(value As Point)
                SetValue("Target", value)
            End Set
        End Property
        Public Overridable Property UpVector As Object
            Get
                Return GetValue("UpVector")
            End Get
            Set(value As Object)
                SetValue("UpVector", value)
            End Set
        End Property
        Public Overridable Property ViewOrientationType As Object
            Get
                Return GetValue("ViewOrientationType")
            End Get
            Set(value As Object)
                SetValue("ViewOrientationType", value)
            End Set
        End Property
    End Class

    Partial Public Class Centerlines
        Inherits StubCollection
        Public Overridable Function Add(ParamArray args As Object()) As Object
            Return Invoke("Add", args)
        End Function
    End Class

    Partial Public Class Centerline
        Inherits StubObject
        Public Overridable Property EndPoint As Point2d
            Get
                Return GetValue("EndPoint")
            End Get
            Set(value As Point2d)
                SetValue("EndPoint", value)
            End Set
        End Property
        Public Overridable Property StartPoint As Point2d
            Get
                Return GetValue("StartPoint")
            End Get
            Set(value As Point2d)
                SetValue("StartPoint", value)
            End Set
        End Property
        Public Overridable Property Visible As Boolean
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Boolean)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class Centermark
        Inherits StubObject
        Public Overridable Property AttachedEntity As Object
            Get
                Return GetValue("AttachedEntity")
            End Get
            Set(value As Object)
                SetValue("AttachedEntity", value)
            End Set
        End Property
        Public Overridable Property ExtensionPointFour As Object
            Get
                Return GetValue("ExtensionPointFour")
            End Get
            Set(value As Object)
                SetValue("ExtensionPointFour", value)
            End Set
        End Property
        Public Overridable Property ExtensionPointOne As Object
            Get
                Return GetValue("ExtensionPointOne")
            End Get
            Set(value As Object)
                SetValue("ExtensionPointOne", value)
            End Set
        End Property
        Public Overridable Property ExtensionPointThree As Object
            Get
                Return GetValue("ExtensionPointThree")
            End Get
            Set(value As Object)
                SetValue("ExtensionPointThree", value)
            End Set
        End Property
        Public Overridable Property ExtensionPointTwo As Object
            Get
                Return GetValue("ExtensionPointTwo")
            End Get
            Set(value As Object)
                SetValue("ExtensionPointTwo", value)
            End Set
        End Property
        Public Overridable Property Position As Object
            Get
                Return GetValue("Position")
            End Get
            Set(value As Object)
                SetValue("Position", value)
            End Set
        End Property
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class ChamferNote
        Inherits StubObject
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class Circle
        Inherits StubObject
        Public Overridable Property Center As Object
            Get
                Return GetValue("Center")
            End Get
            Set(value As Object)
                SetValue("Center", value)
            End Set
        End Property
        Public Overridable Property Normal As Object
            Get
                Return GetValue("Normal")
            End Get
            Set(value As Object)
                SetValue("Normal", value)
            End Set
        End Property
        Public Overridable Property Radius As Object
            Get
                Return GetValue("Radius")
            End Get
            Set(value As Object)
                SetValue("Radius", value)
            End Set
        End Property
    End Class

    Partial Public Class Circle2d
        Inherits StubObject
        Public Overridable Function Center(ParamArray args As Object()) As Object
            Return Invoke("Center", args)
        End Function
        Public Overridable Function Radius(ParamArray args As Object()) As Object
            Return Invoke("Radius", args)
        End Function
    End Class

    Partial Public Class CircularPatternFeature
        Inherits PartFeature
        Public Overridable Function ParentFeatures(ParamArray args As Object()) As Object
            Return Invoke("ParentFeatures", args)
        End Function
    End Class

    Partial Public Class ClientGraphics
        Inherits StubObject
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
    End Class

    Partial Public Class Color
        Inherits StubObject
    End Class

    Partial Public Class ColorAssetValue
        Inherits AssetValue
        Public Overridable Property HasConnectedTexture As Object
            Get
                Return GetValue("HasConnectedTexture")
            End Get
            Set(value As Object)
                SetValue("HasConnectedTexture", value)
            End Set
        End Property
        Public Overridable Property Value As Object
            Get
                Return GetValue("Value")
            End Get
            Set(value As Object)
                SetValue("Value", value)
            End Set
        End Property
    End Class

    ' The application's colour schemes; activating one makes it the application's active scheme.
    ' Inventor's are those of its language: the stand-in's is Polish, German when the user interface is.
    ' The sky scheme is active, on a gradient background.
    Partial Public Class ColorSchemes
        Inherits StubCollection
        Friend ReadOnly App As Application
        Public Sub New(app As Application)
            Me.App = app
            Dim names = If(Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "de", {"Himmel", "Präsentation"}, {"Niebo", "Prezentacja"})
            For Each n In names
                AddItem(New ColorScheme() With {.Name = n})
            Next
            DirectCast(Item(1), ColorScheme).Activate()
            BackgroundType = BackgroundTypeEnum.kGradientBackgroundType
        End Sub
        Public Overrides Function AddItem(value As Object) As Object
            Dim scheme = TryCast(value, ColorScheme)
            If scheme IsNot Nothing Then scheme.Owner = Me
            Return MyBase.AddItem(value)
        End Function
        Public Overridable Property BackgroundType As Object
            Get
                Return GetValue("BackgroundType")
            End Get
            Set(value As Object)
                SetValue("BackgroundType", value)
            End Set
        End Property
    End Class

    Partial Public Class ColorScheme
        Inherits StubObject
        Friend Owner As ColorSchemes
        Public Overridable Sub Activate()
            ' A scheme not added through a ColorSchemes has no Owner, and then Activate does
            ' nothing; every scheme in Inventor belongs to the application's collection and can
            ' always be made active.
            If Owner IsNot Nothing Then Owner.App.ActiveColorScheme = Me
        End Sub
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
    End Class

    Partial Public Class CommandControl
        Inherits StubObject
    End Class

    Public Enum CommandTypesEnum
        kUnknownPlaceholder = 0
        kNonShapeEditCmdType = 1
    End Enum

    Partial Public Class ComponentDefinition
        Inherits StubObject
        ' The box round a part's solid bodies (a surface body adds nothing) or an assembly's occurrences, in cm.
        Public Overridable Property RangeBox As Object
            Get
                ' A box that was set is returned as it stands; Inventor's RangeBox is read-only
                ' and always computed from the model's geometry.
                If HasValue("RangeBox") Then Return GetValue("RangeBox")
                Dim asm = TryCast(Me, AssemblyComponentDefinition), box As New Box() With {.IsEmpty = True}
                Dim ranges = If(asm IsNot Nothing, asm.Occurrences.Cast(Of ComponentOccurrence)().Where(Function(o) Not o.Suppressed).Select(Function(o) o.RangeBox),
                                DirectCast(SurfaceBodies(), IEnumerable).OfType(Of SurfaceBody)().Where(Function(b) CBool(b.IsSolid)).Select(Function(b) DirectCast(b.RangeBox, Box)))
                For Each r In ranges.Where(Function(x) Not x.IsEmpty)
                    box.Extend(r.MinPoint) : box.Extend(r.MaxPoint)
                Next
                Return box
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
        Public Overridable Function Sketches(ParamArray args As Object()) As Object
            Return Invoke("Sketches", args)
        End Function
        Public Overridable Function SurfaceBodies(ParamArray args As Object()) As Object
            Return Invoke("SurfaceBodies", args)
        End Function
        Public Overridable Function UserCoordinateSystems(ParamArray args As Object()) As Object
            Return Invoke("UserCoordinateSystems", args)
        End Function
    End Class

    Partial Public Class ComponentOccurrence
        Inherits StubObject
        Public Overridable Property Adaptive As Object
            Get
                Return GetValue("Adaptive")
            End Get
            Set(value As Object)
                SetValue("Adaptive", value)
            End Set
        End Property
        Public Overridable Property ParentOccurrence As Object
            Get
                Return GetValue("ParentOccurrence")
            End Get
            Set(value As Object)
                SetValue("ParentOccurrence", value)
            End Set
        End Property
    End Class

    Partial Public Class ComponentOccurrences
        Inherits StubCollection
    End Class

    Partial Public Class ComponentOccurrencesEnumerator
        Inherits StubCollection
    End Class

    Partial Public Class Cone
        Inherits StubObject
        Public Overridable Property AxisVector As UnitVector
            Get
                Return GetValue("AxisVector")
            End Get
            Set(value As UnitVector)
                SetValue("AxisVector", value)
            End Set
        End Property
        Public Overridable Property BasePoint As Point
            Get
                Return GetValue("BasePoint")
            End Get
            Set(value As Point)
                SetValue("BasePoint", value)
            End Set
        End Property
        Public Overridable Property HalfAngle As Object
            Get
                Return GetValue("HalfAngle")
            End Get
            Set(value As Object)
                SetValue("HalfAngle", value)
            End Set
        End Property
        Public Overridable Property IsExpanding As Object
            Get
                Return GetValue("IsExpanding")
            End Get
            Set(value As Object)
                SetValue("IsExpanding", value)
            End Set
        End Property
        Public Overridable Property Radius As Object
            Get
                Return GetValue("Radius")
            End Get
            Set(value As Object)
                SetValue("Radius", value)
            End Set
        End Property
    End Class

    Partial Public Class ContentFamily
        Inherits StubObject
        Public Overridable Property DisplayName As Object
            Get
                Return GetValue("DisplayName")
            End Get
            Set(value As Object)
                SetValue("DisplayName", value)
            End Set
        End Property
        Public Overridable Property InternalName As Object
            Get
                Return GetValue("InternalName")
            End Get
            Set(value As Object)
                SetValue("InternalName", value)
            End Set
        End Property
        Public Overridable Property TableColumns As Object
            Get
                Return GetValue("TableColumns")
            End Get
            Set(value As Object)
                SetValue("TableColumns", value)
            End Set
        End Property
    End Class

    Partial Public Class ContentTableColumn
        Inherits StubObject
        Public Overridable Property InternalName As Object
            Get
                Return GetValue("InternalName")
            End Get
            Set(value As Object)
                SetValue("InternalName", value)
            End Set
        End Property
    End Class

    Partial Public Class ContentTableColumns
        Inherits StubCollection
    End Class

    Partial Public Class ControlDefinition
        Inherits StubObject
    End Class

    Partial Public Class Curve2dEvaluator
        Inherits StubObject
        Public Overridable Function GetEndPoints(ParamArray args As Object()) As Object
            Return Invoke("GetEndPoints", args)
        End Function
        Public Overridable Sub GetLengthAtParam(FromParam As Double, ToParam As Double, ByRef Length As Double)
            Dim r = Invoke("GetLengthAtParam", New Object() {FromParam, ToParam})
            ' If no result was set for this call, Length keeps whatever the caller passed in;
            ' Inventor always fills it in.
            If r IsNot Nothing Then Length = CDbl(r)
        End Sub
        Public Overridable Sub GetParamAtLength(FromParam As Double, Length As Double, ByRef Param As Double)
            Dim r = Invoke("GetParamAtLength", New Object() {FromParam, Length})
            ' If no result was set, Param keeps the caller's value rather than being computed as
            ' in Inventor.
            If r IsNot Nothing Then Param = CDbl(r)
        End Sub
        Public Overridable Sub GetParamExtents(ByRef MinParam As Double, ByRef MaxParam As Double)
            Dim r = TryCast(Invoke("GetParamExtents", New Object() {}), Double())
            ' If no {min, max} array was set, both arguments keep the caller's values; Inventor
            ' always returns the curve's parameter range.
            If r IsNot Nothing Then MinParam = r(0) : MaxParam = r(1)
        End Sub
        Public Overridable Function GetPointAtParam(ParamArray args As Object()) As Object
            Return Invoke("GetPointAtParam", args)
        End Function
        Public Overridable Property RangeBox As Object
            Get
                If HasValue("RangeBox") OrElse Curve Is Nothing Then Return GetValue("RangeBox")
                Return Curve.Extent()
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Public Enum Curve2dTypeEnum
        kCircleCurve2d = 1
        kCircularArcCurve2d = 2
        kEllipseFullCurve2d = 3
        kEllipticalArcCurve2d = 4
        kLineCurve2d = 5
        kLineSegmentCurve2d = 6
    End Enum

    Partial Public Class CurveEvaluator
        Inherits StubObject
        ' Inventor fills its ByRef arguments: a test sets "GetParamExtents" to {min, max} and
        ' "GetPointAtParam" to a Func of {params} giving x, y, z per parameter.
        Public Overridable Sub GetParamExtents(ByRef MinParam As Double, ByRef MaxParam As Double)
            Dim r = TryCast(Invoke("GetParamExtents", New Object() {}), Double())
            ' If no {min, max} array was set, both arguments are left as the caller passed them;
            ' Inventor always fills them in.
            If r IsNot Nothing Then MinParam = r(0) : MaxParam = r(1)
        End Sub
        Public Overridable Sub GetPointAtParam(ByRef Params As Double(), ByRef Points As Double())
            Dim r = TryCast(Invoke("GetPointAtParam", New Object() {Params}), Double())
            ' If nothing was set, or the result is not a Double array, Points is left unchanged
            ' rather than filled in as Inventor does.
            If r IsNot Nothing Then Points = r
        End Sub
    End Class

    Public Enum AppearanceSourceTypeEnum
        kPartAppearance = 1
    End Enum

    Public Enum AssetValueTypeEnum
        kAssetValueTypeColor = 1
        kAssetValueTypeFloat = 2
    End Enum

    Public Enum DimensionOrientationEnum
        kHorizontalDim = 1
        kVerticalDim = 2
    End Enum

    Public Enum HorizontalTextAlignmentEnum
        kAlignTextCenter = 1
    End Enum

    Public Enum VerticalTextAlignmentEnum
        kAlignTextUpper = 1
    End Enum

    Public Enum CurveTypeEnum
        kBSplineCurve2d = 1
        kCircleArcCurve = 2
        kCircleCurve = 3
        kCircleCurve2d = 4
        kCircularArcCurve = 5
        kCircularArcCurve2d = 6
        kEllipseFullCurve = 7
        kEllipseFullCurve2d = 8
        kEllipticalArcCurve2d = 9
        kLineCurve2d = 10
        kLineSegmentCurve = 11
        kLineSegmentCurve2d = 12
    End Enum

    Partial Public Class Cylinder
        Inherits StubObject
        Public Overridable Property AxisVector As UnitVector
            Get
                Return GetValue("AxisVector")
            End Get
            Set(value As UnitVector)
                SetValue("AxisVector", value)
            End Set
        End Property
        Public Overridable Property BasePoint As Point
            Get
                Return GetValue("BasePoint")
            End Get
            Set(value As Point)
                SetValue("BasePoint", value)
            End Set
        End Property
        Public Overridable Property Radius As Double
            Get
                Return GetValue("Radius")
            End Get
            Set(value As Double)
                SetValue("Radius", value)
            End Set
        End Property
    End Class

    Partial Public Class DataMedium
        Inherits StubObject
    End Class

    Partial Public Class DeleteFaceFeature
        Inherits PartFeature
        Public Overridable Property HealthStatus As Object
            Get
                Return GetValue("HealthStatus")
            End Get
            Set(value As Object)
                SetValue("HealthStatus", value)
            End Set
        End Property
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
    End Class

    Partial Public Class DerivedPartComponent
        Inherits StubObject
        Public Overridable Property Definition As Object
            Get
                Return GetValue("Definition")
            End Get
            Set(value As Object)
                SetValue("Definition", value)
            End Set
        End Property
    End Class

    Partial Public Class DerivedPartUniformScaleDef
        Inherits StubObject
        Public Overridable Function Mirror(ParamArray args As Object()) As Object
            Return Invoke("Mirror", args)
        End Function
    End Class

    Partial Public Class DesignProject
        Inherits StubObject
    End Class

    Partial Public Class DesignProjectManager
        Inherits StubObject
    End Class

    Partial Public Class DesignViewRepresentation
        Inherits StubObject
    End Class

    Partial Public Class DesignViewRepresentations
        Inherits StubCollection
    End Class

    Partial Public Class DesignViewRepresentationsManager
        Inherits RepresentationsManager
    End Class

    Partial Public Class DiameterDimConstraint
        Inherits StubObject
        Public Overridable Property Parameter As Object
            Get
                Return GetValue("Parameter")
            End Get
            Set(value As Object)
                SetValue("Parameter", value)
            End Set
        End Property
    End Class

    Partial Public Class DiameterGeneralDimension
        Inherits DrawingDimension
        Public Overridable Property HideValue As Object
            Get
                Return GetValue("HideValue")
            End Get
            Set(value As Object)
                SetValue("HideValue", value)
            End Set
        End Property
        Public Overridable Property Text As Object
            Get
                Return GetValue("Text")
            End Get
            Set(value As Object)
                SetValue("Text", value)
            End Set
        End Property
    End Class

    Public Enum DimensionTypeEnum
        kHorizontalDim = 1
        kHorizontalDimensionType = 2
        kSymmetricDimensionType = 3
        kVerticalDim = 4
        kVerticalDimensionType = 5
    End Enum

    Partial Public Class DirectEditFeature
        Inherits PartFeature
        Public Overridable Function DirectEditOperations(ParamArray args As Object()) As Object
            Return Invoke("DirectEditOperations", args)
        End Function
    End Class

    Partial Public Class DirectEditOperation
        Inherits StubObject
        Public Overridable Function Faces(ParamArray args As Object()) As Object
            Return Invoke("Faces", args)
        End Function
    End Class

    Partial Public Class Document
        Inherits _Document
        Public Overridable Function AppearanceAssets(ParamArray args As Object()) As Object
            Return Invoke("AppearanceAssets", args)
        End Function
    End Class

    Partial Public Class DocumentDescriptor
        Inherits StubObject
    End Class

    ''' <summary>
    ''' These numbers are the stub's own and differ from Inventor's DocumentTypeEnum values, so only
    ''' compare by member name, never by a stored or hard-coded number.
    ''' </summary>
    Public Enum DocumentTypeEnum
        kUnknownDocumentObject = 0
        kAssemblyDocumentObject = 1
        kDrawingDocumentObject = 2
        kPartDocumentObject = 3
    End Enum

    Partial Public Class DrawingBOMRow
        Inherits StubObject
        Public Overridable Property BOMRow As Object
            Get
                Return GetValue("BOMRow")
            End Get
            Set(value As Object)
                SetValue("BOMRow", value)
            End Set
        End Property
    End Class

    Partial Public Class DrawingCurve
        Inherits StubObject
        Public Overridable Function Type(ParamArray args As Object()) As Object
            Return Invoke("Type", args)
        End Function
        Public Overridable Property CenterPoint As Point2d
            Get
                Return GetValue("CenterPoint")
            End Get
            Set(value As Point2d)
                SetValue("CenterPoint", value)
            End Set
        End Property
        Public Overridable Function CurveType(ParamArray args As Object()) As Object
            Return Invoke("CurveType", args)
        End Function
        Public Overridable Property EdgeType As Object
            Get
                Return GetValue("EdgeType")
            End Get
            Set(value As Object)
                SetValue("EdgeType", value)
            End Set
        End Property
        Public Overridable Property EndPoint As Point2d
            Get
                Return GetValue("EndPoint")
            End Get
            Set(value As Point2d)
                SetValue("EndPoint", value)
            End Set
        End Property
        Public Overridable Property Evaluator2D As Object
            Get
                Return GetValue("Evaluator2D")
            End Get
            Set(value As Object)
                SetValue("Evaluator2D", value)
            End Set
        End Property
        Public Overridable Property MidPoint As Point2d
            Get
                Return GetValue("MidPoint")
            End Get
            Set(value As Point2d)
                SetValue("MidPoint", value)
            End Set
        End Property
        Public Overridable Property ModelGeometry As Object
            Get
                Return GetValue("ModelGeometry")
            End Get
            Set(value As Object)
                SetValue("ModelGeometry", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Property ProjectedCurveType As Object
            Get
                Return GetValue("ProjectedCurveType")
            End Get
            Set(value As Object)
                SetValue("ProjectedCurveType", value)
            End Set
        End Property
        Public Overridable Property Segments As DrawingCurveSegments
            Get
                Return GetValue("Segments")
            End Get
            Set(value As DrawingCurveSegments)
                SetValue("Segments", value)
            End Set
        End Property
        Public Overridable Property StartPoint As Point2d
            Get
                Return GetValue("StartPoint")
            End Get
            Set(value As Point2d)
                SetValue("StartPoint", value)
            End Set
        End Property
    End Class

    Partial Public Class DrawingCurveSegments
        Inherits StubCollection
    End Class

    Partial Public Class DrawingCurveSegment
        Inherits StubObject
        Public Overridable Property EndPoint As Point2d
            Get
                Return GetValue("EndPoint")
            End Get
            Set(value As Point2d)
                SetValue("EndPoint", value)
            End Set
        End Property
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Property StartPoint As Point2d
            Get
                Return GetValue("StartPoint")
            End Get
            Set(value As Point2d)
                SetValue("StartPoint", value)
            End Set
        End Property
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    ' A drawing curve's projected type: the same values as Curve2dTypeEnum, which ProjectedCurveType holds.
    Public Enum DrawingCurveTypeEnum
        kLineCurve = 5
        kLineSegmentCurve = 6
        kCircleCurve = 1
        kCircularArcCurve = 2
    End Enum

    Partial Public Class DrawingCurvesEnumerator
        Inherits StubCollection
    End Class

    Partial Public Class DrawingDimension
        Inherits StubObject
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Property Tolerance As Object
            Get
                If GetValue("Tolerance") Is Nothing Then SetValue("Tolerance", New Tolerance())
                Return GetValue("Tolerance")
            End Get
            Set(value As Object)
                SetValue("Tolerance", value)
            End Set
        End Property
        Public Overridable Function CenterText(ParamArray args As Object()) As Object
            Return Invoke("CenterText", args)
        End Function
        Public Overridable Property Text As Object
            Get
                If GetValue("Text") Is Nothing Then SetValue("Text", New TextBox())
                Return GetValue("Text")
            End Get
            Set(value As Object)
                SetValue("Text", value)
            End Set
        End Property
    End Class

    Partial Public Class DisplayOptions
        Inherits StubObject
        Public Overridable Property Show3DIndicator As Boolean
            Get
                Return CBool(If(GetValue("Show3DIndicator"), True))
            End Get
            Set(value As Boolean)
                SetValue("Show3DIndicator", value)
            End Set
        End Property
    End Class

    Partial Public Class DrawingSettings
        Inherits StubObject
        Public Overridable Property AutomatedCenterlineSettings As AutomatedCenterlineSettings = New AutomatedCenterlineSettings()
    End Class

    Partial Public Class DrawingDocument
        Inherits Document
        Public Overridable Property DrawingSettings As DrawingSettings = New DrawingSettings()
        Public Overridable Property StylesManager As StylesManager = New StylesManager()
    End Class

    Public Enum DrawingEdgeTypeEnum
        kBendDownEdge = 1
        kBendUpEdge = 2
        kThreadEdge = 3
    End Enum

    Partial Public Class DrawingNotes
        Inherits StubObject
        Public Overridable Function BendNotes(ParamArray args As Object()) As Object
            Return Invoke("BendNotes", args)
        End Function
        Public Overridable Function ChamferNotes(ParamArray args As Object()) As Object
            Return Invoke("ChamferNotes", args)
        End Function
        Public Overridable Function GeneralNotes(ParamArray args As Object()) As Object
            Return Invoke("GeneralNotes", args)
        End Function
        Public Overridable Function LeaderNotes(ParamArray args As Object()) As Object
            Return Invoke("LeaderNotes", args)
        End Function
        Public Overridable Function PunchNotes(ParamArray args As Object()) As Object
            Return Invoke("PunchNotes", args)
        End Function
    End Class

    Public Enum DrawingSheetSizeEnum
        kA0DrawingSheetSize = 1
        kA1DrawingSheetSize = 2
        kA2DrawingSheetSize = 3
        kA3DrawingSheetSize = 4
        kA4DrawingSheetSize = 5
    End Enum

    Partial Public Class DrawingSketch
        Inherits Sketch
        Public Overridable Property Color As Object
            Get
                Return GetValue("Color")
            End Get
            Set(value As Object)
                SetValue("Color", value)
            End Set
        End Property
        Public Overridable Property DimensionConstraints As Object
            Get
                Return GetValue("DimensionConstraints")
            End Get
            Set(value As Object)
                SetValue("DimensionConstraints", value)
            End Set
        End Property
        Public Overridable Function Edit(ParamArray args As Object()) As Object
            Return Invoke("Edit", args)
        End Function
        Public Overridable Function ExitEdit(ParamArray args As Object()) As Object
            Return Invoke("ExitEdit", args)
        End Function
        Public Overridable Property GeometricConstraints As Object
            Get
                Return GetValue("GeometricConstraints")
            End Get
            Set(value As Object)
                SetValue("GeometricConstraints", value)
            End Set
        End Property
        Public Overridable Function MoveSketchObjects(ParamArray args As Object()) As Object
            Return Invoke("MoveSketchObjects", args)
        End Function
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Function SheetToSketchSpace(ParamArray args As Object()) As Object
            Return Invoke("SheetToSketchSpace", args)
        End Function
        Public Overridable Property SketchArcs As Object
            Get
                Return GetValue("SketchArcs")
            End Get
            Set(value As Object)
                SetValue("SketchArcs", value)
            End Set
        End Property
        Public Overridable Property SketchCircles As Object
            Get
                Return GetValue("SketchCircles")
            End Get
            Set(value As Object)
                SetValue("SketchCircles", value)
            End Set
        End Property
        Public Overridable Function SketchEntities(ParamArray args As Object()) As Object
            Return Invoke("SketchEntities", args)
        End Function
        Public Overridable Function SketchLines(ParamArray args As Object()) As Object
            Return Invoke("SketchLines", args)
        End Function
        Public Overridable Function SketchPoints(ParamArray args As Object()) As Object
            Return Invoke("SketchPoints", args)
        End Function
        Public Overridable Function SketchToSheetSpace(ParamArray args As Object()) As Object
            Return Invoke("SketchToSheetSpace", args)
        End Function
        Public Overridable Function Solve(ParamArray args As Object()) As Object
            Return Invoke("Solve", args)
        End Function
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class DrawingView
        Inherits StubObject
        Public Overridable Function ReverseDirection(ParamArray args As Object()) As Object
            Return Invoke("ReverseDirection", args)
        End Function
        Public Overridable Function CreateOriginIndicator(ParamArray args As Object()) As Object
            Return Invoke("CreateOriginIndicator", args)
        End Function
        Public Overridable Property Aligned As Object
            Get
                Return GetValue("Aligned")
            End Get
            Set(value As Object)
                SetValue("Aligned", value)
            End Set
        End Property
        Public Overridable Property Camera As Camera
            Get
                Return GetValue("Camera")
            End Get
            Set(value As Camera)
                SetValue("Camera", value)
            End Set
        End Property
        Public Overridable Function DrawingCurves(ParamArray args As Object()) As DrawingCurvesEnumerator
            Return Invoke("DrawingCurves", args)
        End Function
        Public Overridable Function DrawingViewToSheetSpace(ParamArray args As Object()) As Object
            Return Invoke("DrawingViewToSheetSpace", args)
        End Function
        Public Overridable Property HasOriginIndicator As Object
            Get
                Return CBool(If(GetValue("HasOriginIndicator"), False))
            End Get
            Set(value As Object)
                SetValue("HasOriginIndicator", value)
            End Set
        End Property
        Public Overridable Property Label As Object
            Get
                Return GetValue("Label")
            End Get
            Set(value As Object)
                SetValue("Label", value)
            End Set
        End Property
        Public Overridable Function ModelToSheetSpace(ParamArray args As Object()) As Object
            Return Invoke("ModelToSheetSpace", args)
        End Function
        Public Overridable Property OriginIndicator As Object
            Get
                Return GetValue("OriginIndicator")
            End Get
            Set(value As Object)
                SetValue("OriginIndicator", value)
            End Set
        End Property
        Public Overridable Function SetAutomatedCenterlineSettings(ParamArray args As Object()) As Object
            Return Invoke("SetAutomatedCenterlineSettings", args)
        End Function
        Public Overridable Property ShowLabel As Object
            Get
                Return GetValue("ShowLabel")
            End Get
            Set(value As Object)
                SetValue("ShowLabel", value)
            End Set
        End Property
        Public Overridable Function Sketches(ParamArray args As Object()) As Object
            Return Invoke("Sketches", args)
        End Function
    End Class

    Partial Public Class DrawingViewLabel
        Inherits StubObject
    End Class

    Public Enum DrawingViewStyleEnum
        kFromBaseDrawingViewStyle = 32258
        kHiddenLineDrawingViewStyle = 1
        kHiddenLineRemovedDrawingViewStyle = 2
        kShadedDrawingViewStyle = 3
    End Enum

    Public Enum DrawingViewTypeEnum
        kAuxiliaryDrawingViewType = 10503
        kStandardDrawingViewType = 0
        kDetailDrawingViewType = 1
        kProjectedDrawingViewType = 10504
        kSectionDrawingViewType = 3
        kSimpleDrawingViewType = 4
    End Enum

    Partial Public Class DrawingViews
        Inherits StubCollection
    End Class

    Partial Public Class Edge
        Inherits StubObject
        Public Overridable Function Type(ParamArray args As Object()) As Object
            Return Invoke("Type", args)
        End Function
        Public Overridable Function EdgeUses(ParamArray args As Object()) As Object
            Return Invoke("EdgeUses", args)
        End Function
        Public Overridable Property Evaluator As Object
            Get
                ' An edge with no Geometry gets no evaluator here, and the property returns
                ' Nothing; Inventor gives every edge an evaluator.
                If GetValue("Evaluator") Is Nothing AndAlso Geometry IsNot Nothing Then SetValue("Evaluator", New CurveEvaluator(Me))
                Return GetValue("Evaluator")
            End Get
            Set(value As Object)
                SetValue("Evaluator", value)
            End Set
        End Property
        Public Overridable ReadOnly Property Faces As Faces
            Get
                Return DirectCast(GetValue("Faces"), Faces)
            End Get
        End Property
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable ReadOnly Property GeometryType As CurveTypeEnum
            Get
                ' With nothing set this gives 0, which is not a member of CurveTypeEnum; Inventor
                ' reports the edge's real curve type.
                Return CType(If(GetValue("GeometryType"), 0), CurveTypeEnum)
            End Get
        End Property
        Public Overridable Function GetSourceEdge(ParamArray args As Object()) As Object
            Return Invoke("GetSourceEdge", args)
        End Function
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Property StartVertex As Object
            Get
                Return GetValue("StartVertex")
            End Get
            Set(value As Object)
                SetValue("StartVertex", value)
            End Set
        End Property
        Public Overridable Property StopVertex As Object
            Get
                Return GetValue("StopVertex")
            End Get
            Set(value As Object)
                SetValue("StopVertex", value)
            End Set
        End Property
        Public Overridable Property TransientKey As Integer
            Get
                ' Edges without a key set all report 0 here, so keys cannot tell them apart; in
                ' Inventor each edge in a body has its own key.
                Return CInt(If(GetValue("TransientKey"), 0))
            End Get
            Set(value As Integer)
                SetValue("TransientKey", value)
            End Set
        End Property
    End Class

    Partial Public Class EdgeLoop
        Inherits StubObject
        Public Overridable Function Edges(ParamArray args As Object()) As Object
            Return Invoke("Edges", args)
        End Function
        Public Overridable Property IsOuterEdgeLoop As Object
            Get
                Return GetValue("IsOuterEdgeLoop")
            End Get
            Set(value As Object)
                SetValue("IsOuterEdgeLoop", value)
            End Set
        End Property
    End Class

    Partial Public Class EdgeProxy
        Inherits Edge
        Public Overridable Property ContainingOccurrence As Object
            Get
                Return GetValue("ContainingOccurrence")
            End Get
            Set(value As Object)
                SetValue("ContainingOccurrence", value)
            End Set
        End Property
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Property NativeObject As Object
            Get
                Return GetValue("NativeObject")
            End Get
            Set(value As Object)
                SetValue("NativeObject", value)
            End Set
        End Property
    End Class

    Partial Public Class EdgeUse
        Inherits StubObject
        Public Overridable Property EdgeLoop As Object
            Get
                Return GetValue("EdgeLoop")
            End Get
            Set(value As Object)
                SetValue("EdgeLoop", value)
            End Set
        End Property
    End Class

    Partial Public Class EllipseFull
        Inherits StubObject
        Public Overridable Property Center As Object
            Get
                Return GetValue("Center")
            End Get
            Set(value As Object)
                SetValue("Center", value)
            End Set
        End Property
        Public Overridable Property MajorAxisVector As Object
            Get
                Return GetValue("MajorAxisVector")
            End Get
            Set(value As Object)
                SetValue("MajorAxisVector", value)
            End Set
        End Property
        Public Overridable Property MinorMajorRatio As Object
            Get
                Return GetValue("MinorMajorRatio")
            End Get
            Set(value As Object)
                SetValue("MinorMajorRatio", value)
            End Set
        End Property
        Public Overridable Property Normal As Object
            Get
                Return GetValue("Normal")
            End Get
            Set(value As Object)
                SetValue("Normal", value)
            End Set
        End Property
    End Class

    Partial Public Class EqualRadiusConstraint
        Inherits StubObject
        Public Overridable Property EntityOne As Object
            Get
                Return GetValue("EntityOne")
            End Get
            Set(value As Object)
                SetValue("EntityOne", value)
            End Set
        End Property
        Public Overridable Property EntityTwo As Object
            Get
                Return GetValue("EntityTwo")
            End Get
            Set(value As Object)
                SetValue("EntityTwo", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The numbers differ from Inventor's own EventTimingEnum values; only the member names carry
    ''' across.
    ''' </summary>
    Public Enum EventTimingEnum
        kBefore = 0
        kAfter = 1
    End Enum

    Partial Public Class Face
        Inherits StubObject
        Public Overridable Property Appearance As Object
            Get
                Return GetValue("Appearance")
            End Get
            Set(value As Object)
                SetValue("Appearance", value)
            End Set
        End Property
        Public Overridable Property AppearanceSourceType As Object
            Get
                Return GetValue("AppearanceSourceType")
            End Get
            Set(value As Object)
                SetValue("AppearanceSourceType", value)
            End Set
        End Property
        Public Overridable Property CreatedByFeature As Object
            Get
                Return GetValue("CreatedByFeature")
            End Get
            Set(value As Object)
                SetValue("CreatedByFeature", value)
            End Set
        End Property
        Public Overridable ReadOnly Property EdgeLoops As EdgeLoops
            Get
                If GetValue("EdgeLoops") Is Nothing Then Return EdgeLoops.OfFace(Me)
                Return DirectCast(GetValue("EdgeLoops"), EdgeLoops)
            End Get
        End Property
        Public Overridable Function Edges(ParamArray args As Object()) As Object
            Return Invoke("Edges", args)
        End Function
        Public Overridable Property Evaluator As Object
            Get
                If GetValue("Evaluator") Is Nothing Then SetValue("Evaluator", New SurfaceEvaluator(Me))
                Return GetValue("Evaluator")
            End Get
            Set(value As Object)
                SetValue("Evaluator", value)
            End Set
        End Property
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Function GetClosestPointTo(ParamArray args As Object()) As Object
            Return Invoke("GetClosestPointTo", args)
        End Function
        Public Overridable Function GetSourceFace(ParamArray args As Object()) As Object
            Return Invoke("GetSourceFace", args)
        End Function
        Public Overridable Property InternalName As Object
            Get
                Return GetValue("InternalName")
            End Get
            Set(value As Object)
                SetValue("InternalName", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Property PointOnFace As Object
            Get
                Return GetValue("PointOnFace")
            End Get
            Set(value As Object)
                SetValue("PointOnFace", value)
            End Set
        End Property
        Public Overridable Property SurfaceBody As Object
            Get
                Return GetValue("SurfaceBody")
            End Get
            Set(value As Object)
                SetValue("SurfaceBody", value)
            End Set
        End Property
        Public Overridable ReadOnly Property SurfaceType As SurfaceTypeEnum
            Get
                ' With nothing set this gives 0, which is not a member of SurfaceTypeEnum;
                ' Inventor reports the face's real surface type.
                Return CType(If(GetValue("SurfaceType"), 0), SurfaceTypeEnum)
            End Get
        End Property
        Public Overridable Property TransientKey As Integer
            Get
                ' Faces without a key set all share 0 here, unlike Inventor, where each face in a
                ' body has its own key.
                Return CInt(If(GetValue("TransientKey"), 0))
            End Get
            Set(value As Integer)
                SetValue("TransientKey", value)
            End Set
        End Property
        Public Overridable Function Vertices(ParamArray args As Object()) As Object
            If Not HasValue("Vertices") Then Return VerticesOf(TryCast(GetValue("Edges"), IEnumerable))
            Return Invoke("Vertices", args)
        End Function
    End Class

    Partial Public Class FaceCollection
        Inherits StubCollection
    End Class

    Partial Public Class FaceProxy
        Inherits Face
        Public Overridable Property ContainingOccurrence As Object
            Get
                Return GetValue("ContainingOccurrence")
            End Get
            Set(value As Object)
                SetValue("ContainingOccurrence", value)
            End Set
        End Property
        Public Overridable Function Edges(ParamArray args As Object()) As Object
            Return Invoke("Edges", args)
        End Function
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Property InternalName As Object
            Get
                Return GetValue("InternalName")
            End Get
            Set(value As Object)
                SetValue("InternalName", value)
            End Set
        End Property
        Public Overridable Property NativeObject As Object
            Get
                Return GetValue("NativeObject")
            End Get
            Set(value As Object)
                SetValue("NativeObject", value)
            End Set
        End Property
    End Class

    Partial Public Class Faces
        Inherits StubCollection
    End Class

    Partial Public Class FileDialog
        Inherits StubObject
        Public Overridable Property CancelError As Object
            Get
                Return GetValue("CancelError")
            End Get
            Set(value As Object)
                SetValue("CancelError", value)
            End Set
        End Property
        Public Overridable Property DialogTitle As Object
            Get
                Return GetValue("DialogTitle")
            End Get
            Set(value As Object)
                SetValue("DialogTitle", value)
            End Set
        End Property
        Public Overridable Property FileName As Object
            Get
                Return GetValue("FileName")
            End Get
            Set(value As Object)
                SetValue("FileName", value)
            End Set
        End Property
        Public Overridable Property Filter As Object
            Get
                Return GetValue("Filter")
            End Get
            Set(value As Object)
                SetValue("Filter", value)
            End Set
        End Property
        Public Overridable Property InitialDirectory As Object
            Get
                Return GetValue("InitialDirectory")
            End Get
            Set(value As Object)
                SetValue("InitialDirectory", value)
            End Set
        End Property
        Friend Answers As Queue(Of String)
        ' The user's next choice; a cancel leaves no name and, with CancelError on, throws.
        Public Overridable Function ShowOpen(ParamArray args As Object()) As Object
            FileName = If(Answers IsNot Nothing AndAlso Answers.Count > 0, Answers.Dequeue(), "")
            If FileName = "" AndAlso CBool(If(CancelError, False)) Then Throw New System.Runtime.InteropServices.COMException("Cancelled")
            Return Nothing
        End Function
    End Class

    Partial Public Class FileDescriptor
        Inherits StubObject
    End Class

    Partial Public Class FileDescriptorsEnumerator
        Inherits StubCollection
    End Class

    Partial Public Class FilletFeature
        Inherits PartFeature
    End Class

    Partial Public Class FloatAssetValue
        Inherits AssetValue
        Public Overridable Property Value As Object
            Get
                Return GetValue("Value")
            End Get
            Set(value As Object)
                SetValue("Value", value)
            End Set
        End Property
    End Class

    Partial Public Class GeneralNote
        Inherits StubObject
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Property FittedTextHeight As Object
            Get
                Return GetValue("FittedTextHeight")
            End Get
            Set(value As Object)
                SetValue("FittedTextHeight", value)
            End Set
        End Property
        Public Overridable Property FittedTextWidth As Object
            Get
                Return GetValue("FittedTextWidth")
            End Get
            Set(value As Object)
                SetValue("FittedTextWidth", value)
            End Set
        End Property
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class GeometryIntent
        Inherits StubObject
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Property Intent As Object
            Get
                Return GetValue("Intent")
            End Get
            Set(value As Object)
                SetValue("Intent", value)
            End Set
        End Property
        Public Overridable Property PointIntentType As Object
            Get
                Return GetValue("PointIntentType")
            End Get
            Set(value As Object)
                SetValue("PointIntentType", value)
            End Set
        End Property
        Public Overridable Property PointOnSheet As Point2d
            Get
                Return GetValue("PointOnSheet")
            End Get
            Set(value As Point2d)
                SetValue("PointOnSheet", value)
            End Set
        End Property
    End Class

    Public Enum HandlingCodeEnum
        kEventNotHandled = 0
        kEventHandled = 1
        kEventCanceled = 2
    End Enum

    Public Enum HealthStatusEnum
        kHealthy = 1
        kBeyondStopNodeHealth = 2
    End Enum

    Partial Public Class HighlightSet
        Inherits StubObject
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Function AddItem(ParamArray args As Object()) As Object
            Return Invoke("AddItem", args)
        End Function
        Public Overridable Function Clear(ParamArray args As Object()) As Object
            Return Invoke("Clear", args)
        End Function
        Public Overridable Property Color As Object
            Get
                Return GetValue("Color")
            End Get
            Set(value As Object)
                SetValue("Color", value)
            End Set
        End Property
    End Class

    Partial Public Class HoleClearanceInfo
        Inherits StubObject
    End Class

    Partial Public Class HoleFeature
        Inherits PartFeature
        Public Overridable Property CBoreDepth As Parameter
            Get
                Return GetValue("CBoreDepth")
            End Get
            Set(value As Parameter)
                SetValue("CBoreDepth", value)
            End Set
        End Property
        Public Overridable Property CBoreDiameter As Parameter
            Get
                Return GetValue("CBoreDiameter")
            End Get
            Set(value As Parameter)
                SetValue("CBoreDiameter", value)
            End Set
        End Property
        Public Overridable Property CSinkAngle As Parameter
            Get
                Return GetValue("CSinkAngle")
            End Get
            Set(value As Parameter)
                SetValue("CSinkAngle", value)
            End Set
        End Property
        Public Overridable Property CSinkDiameter As Parameter
            Get
                Return GetValue("CSinkDiameter")
            End Get
            Set(value As Parameter)
                SetValue("CSinkDiameter", value)
            End Set
        End Property
        Public Overridable Property Extent As Object
            Get
                Return GetValue("Extent")
            End Get
            Set(value As Object)
                SetValue("Extent", value)
            End Set
        End Property
        Public Overridable Property ExtentType As Object
            Get
                Return GetValue("ExtentType")
            End Get
            Set(value As Object)
                SetValue("ExtentType", value)
            End Set
        End Property
        Public Overridable Function Faces(ParamArray args As Object()) As Object
            Return Invoke("Faces", args)
        End Function
        Public Overridable Property HealthStatus As Object
            Get
                Return GetValue("HealthStatus")
            End Get
            Set(value As Object)
                SetValue("HealthStatus", value)
            End Set
        End Property
        Public Overridable Property HoleDiameter As Parameter
            Get
                Return GetValue("HoleDiameter")
            End Get
            Set(value As Parameter)
                SetValue("HoleDiameter", value)
            End Set
        End Property
        Public Overridable Property HoleType As HoleTypeEnum
            Get
                ' With nothing set this gives 0, which is not a member of HoleTypeEnum; Inventor
                ' always reports the hole's real type.
                Return CType(If(GetValue("HoleType"), 0), HoleTypeEnum)
            End Get
            Set(value As HoleTypeEnum)
                SetValue("HoleType", value)
            End Set
        End Property
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Function SetDistanceExtent(ParamArray args As Object()) As Object
            Return Invoke("SetDistanceExtent", args)
        End Function
        Public Overridable Property SpotFaceDepth As Parameter
            Get
                Return GetValue("SpotFaceDepth")
            End Get
            Set(value As Parameter)
                SetValue("SpotFaceDepth", value)
            End Set
        End Property
        Public Overridable Property SpotFaceDiameter As Parameter
            Get
                Return GetValue("SpotFaceDiameter")
            End Get
            Set(value As Parameter)
                SetValue("SpotFaceDiameter", value)
            End Set
        End Property
        Public Overridable Property Suppressed As Object
            Get
                Return GetValue("Suppressed")
            End Get
            Set(value As Object)
                SetValue("Suppressed", value)
            End Set
        End Property
        Public Overridable Property TapInfo As Object
            Get
                Return GetValue("TapInfo")
            End Get
            Set(value As Object)
                SetValue("TapInfo", value)
            End Set
        End Property
        Public Overridable Property Tapped As Object
            Get
                Return GetValue("Tapped")
            End Get
            Set(value As Object)
                SetValue("Tapped", value)
            End Set
        End Property
    End Class

    Public Enum HolePropertyEnum
        kDescriptionHoleProperty = 1
        kHoleTagHoleProperty = 2
        kHoleThreadInfoHolePropertyType = 3
        kXDimHoleProperty = 4
        kXLocationHoleProperty = 5
        kYDimHoleProperty = 6
        kYLocationHoleProperty = 7
    End Enum

    Partial Public Class HoleTableRows
        Inherits StubCollection
        Public Overridable Function Add(ParamArray args As Object()) As Object
            Return Invoke("Add", args)
        End Function
    End Class

    Partial Public Class HoleTable
        Inherits StubObject
        Public Overridable Property Application As Object
            Get
                Return GetValue("Application")
            End Get
            Set(value As Object)
                SetValue("Application", value)
            End Set
        End Property
        Public Overridable Property ArrangeByPosition As Object
            Get
                Return GetValue("ArrangeByPosition")
            End Get
            Set(value As Object)
                SetValue("ArrangeByPosition", value)
            End Set
        End Property
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Function Export(ParamArray args As Object()) As Object
            Return Invoke("Export", args)
        End Function
        Public Overridable Property GroupHoleTypes As Object
            Get
                Return GetValue("GroupHoleTypes")
            End Get
            Set(value As Object)
                SetValue("GroupHoleTypes", value)
            End Set
        End Property
        Public Overridable Function HoleTableColumns(ParamArray args As Object()) As Object
            Return Invoke("HoleTableColumns", args)
        End Function
        Public Overridable Property HoleTableRows As HoleTableRows
            Get
                Return GetValue("HoleTableRows")
            End Get
            Set(value As HoleTableRows)
                SetValue("HoleTableRows", value)
            End Set
        End Property
        Public Overridable Property Layer As Object
            Get
                Return GetValue("Layer")
            End Get
            Set(value As Object)
                SetValue("Layer", value)
            End Set
        End Property
        Public Overridable Function MatchCustomHoles(ParamArray args As Object()) As Object
            Return Invoke("MatchCustomHoles", args)
        End Function
        Public Overridable Property ParentView As Object
            Get
                Return GetValue("ParentView")
            End Get
            Set(value As Object)
                SetValue("ParentView", value)
            End Set
        End Property
        Public Overridable Property Position As Object
            Get
                Return GetValue("Position")
            End Get
            Set(value As Object)
                SetValue("Position", value)
            End Set
        End Property
        Public Overridable Property PreserveTagging As Object
            Get
                Return GetValue("PreserveTagging")
            End Get
            Set(value As Object)
                SetValue("PreserveTagging", value)
            End Set
        End Property
        Public Overridable Property RangeBox As Object
            Get
                If HasValue("RangeBox") Then Return GetValue("RangeBox")
                Return Extent()
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
        Public Overridable Property ReformatOnCustomHoleMatch As Object
            Get
                Return GetValue("ReformatOnCustomHoleMatch")
            End Get
            Set(value As Object)
                SetValue("ReformatOnCustomHoleMatch", value)
            End Set
        End Property
        Public Overridable Property RowMergeType As Object
            Get
                Return GetValue("RowMergeType")
            End Get
            Set(value As Object)
                SetValue("RowMergeType", value)
            End Set
        End Property
        Public Overridable Property SequentialNumbering As Object
            Get
                Return GetValue("SequentialNumbering")
            End Get
            Set(value As Object)
                SetValue("SequentialNumbering", value)
            End Set
        End Property
        Public Overridable Property Style As Object
            Get
                Return GetValue("Style")
            End Get
            Set(value As Object)
                SetValue("Style", value)
            End Set
        End Property
        Public Overridable Property Title As Object
            Get
                Return GetValue("Title")
            End Get
            Set(value As Object)
                SetValue("Title", value)
            End Set
        End Property
    End Class

    Partial Public Class HoleTableCell
        Inherits StubObject
        Public Overridable Property FormattedText As Object
            Get
                Return GetValue("FormattedText")
            End Get
            Set(value As Object)
                SetValue("FormattedText", value)
            End Set
        End Property
    End Class

    Partial Public Class HoleTableColumn
        Inherits StubObject
        Public Overridable Function PropertyType(ParamArray args As Object()) As Object
            Return Invoke("PropertyType", args)
        End Function
        Public Overridable Function Reposition(ParamArray args As Object()) As Object
            Return Invoke("Reposition", args)
        End Function
    End Class

    Partial Public Class HoleTableRow
        Inherits StubCollection
        Public Overridable Property Height As Object
            Get
                Return GetValue("Height")
            End Get
            Set(value As Object)
                SetValue("Height", value)
            End Set
        End Property
        Public Overridable Property HoleTag As Object
            Get
                Return GetValue("HoleTag")
            End Get
            Set(value As Object)
                SetValue("HoleTag", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Property ReferencedHole As Object
            Get
                Return GetValue("ReferencedHole")
            End Get
            Set(value As Object)
                SetValue("ReferencedHole", value)
            End Set
        End Property
    End Class

    Partial Public Class HoleTag
        Inherits StubObject
        Public Overridable Property ShowLeader As Object
            Get
                Return GetValue("ShowLeader")
            End Get
            Set(value As Object)
                SetValue("ShowLeader", value)
            End Set
        End Property
        Public Overridable Property Leader As Object
            Get
                Return GetValue("Leader")
            End Get
            Set(value As Object)
                SetValue("Leader", value)
            End Set
        End Property
        Public Overridable Property Position As Object
            Get
                Return GetValue("Position")
            End Get
            Set(value As Object)
                SetValue("Position", value)
            End Set
        End Property
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
        Public Overridable Property Text As Object
            Get
                Return GetValue("Text")
            End Get
            Set(value As Object)
                SetValue("Text", value)
            End Set
        End Property
    End Class

    Partial Public Class HoleTapInfo
        Inherits StubObject
        Public Overridable Property ThreadDepth As Object
            Get
                Return GetValue("ThreadDepth")
            End Get
            Set(value As Object)
                SetValue("ThreadDepth", value)
            End Set
        End Property
    End Class

    Partial Public Class HoleThreadNote
        Inherits DrawingDimension
        Public Overridable Property ArrowheadsInside As Object
            Get
                Return GetValue("ArrowheadsInside")
            End Get
            Set(value As Object)
                SetValue("ArrowheadsInside", value)
            End Set
        End Property
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Property DimensionLine As Object
            Get
                Return GetValue("DimensionLine")
            End Get
            Set(value As Object)
                SetValue("DimensionLine", value)
            End Set
        End Property
        Public Overridable Property FormattedHoleThreadNote As Object
            Get
                Return GetValue("FormattedHoleThreadNote")
            End Get
            Set(value As Object)
                SetValue("FormattedHoleThreadNote", value)
            End Set
        End Property
        Public Overridable Property HideValue As Object
            Get
                Return GetValue("HideValue")
            End Get
            Set(value As Object)
                SetValue("HideValue", value)
            End Set
        End Property
        Public Overridable Property LeaderFromCenter As Object
            Get
                Return GetValue("LeaderFromCenter")
            End Get
            Set(value As Object)
                SetValue("LeaderFromCenter", value)
            End Set
        End Property
        Public Overridable Property SingleDimensionLine As Object
            Get
                Return GetValue("SingleDimensionLine")
            End Get
            Set(value As Object)
                SetValue("SingleDimensionLine", value)
            End Set
        End Property
        Public Overridable Property Text As Object
            Get
                Return GetValue("Text")
            End Get
            Set(value As Object)
                SetValue("Text", value)
            End Set
        End Property
        Public Overridable Property UseDefaultFormat As Object
            Get
                Return GetValue("UseDefaultFormat")
            End Get
            Set(value As Object)
                SetValue("UseDefaultFormat", value)
            End Set
        End Property
        Public Overridable Property UsePartUnits As Object
            Get
                Return GetValue("UsePartUnits")
            End Get
            Set(value As Object)
                SetValue("UsePartUnits", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The stub uses its own numbers here, not Inventor's HoleTypeEnum values, so compare only by
    ''' member name.
    ''' </summary>
    Public Enum HoleTypeEnum
        kCounterBoreHole = 1
        kCounterSinkHole = 2
        kDrilledHole = 3
        kSpotFaceHole = 4
    End Enum

    Public Enum IOMechanismEnum
        kFileBrowseIOMechanism = 1
    End Enum

    Partial Public Class InsertConstraint
        Inherits AssemblyConstraint
        Public Overridable ReadOnly Property AxesOpposed As Boolean
            Get
                Return CBool(GetValue("AxesOpposed"))
            End Get
        End Property
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable ReadOnly Property Distance As Parameter
            Get
                Return DirectCast(GetValue("Distance"), Parameter)
            End Get
        End Property
        Public Overridable ReadOnly Property EntityOne As Object
            Get
                Return GetValue("EntityOne")
            End Get
        End Property
        Public Overridable ReadOnly Property EntityTwo As Object
            Get
                Return GetValue("EntityTwo")
            End Get
        End Property
    End Class

    Partial Public Class InteractionEvents
        Inherits StubObject
    End Class

    Partial Public Class InterferenceResult
        Inherits StubObject
        Public Overridable Property InterferenceBody As Object
            Get
                Return GetValue("InterferenceBody")
            End Get
            Set(value As Object)
                SetValue("InterferenceBody", value)
            End Set
        End Property
        Public Overridable Property OccurrenceOne As Object
            Get
                Return GetValue("OccurrenceOne")
            End Get
            Set(value As Object)
                SetValue("OccurrenceOne", value)
            End Set
        End Property
        Public Overridable Property OccurrenceTwo As Object
            Get
                Return GetValue("OccurrenceTwo")
            End Get
            Set(value As Object)
                SetValue("OccurrenceTwo", value)
            End Set
        End Property
        Public Overridable Property Volume As Object
            Get
                Return GetValue("Volume")
            End Get
            Set(value As Object)
                SetValue("Volume", value)
            End Set
        End Property
    End Class

    Partial Public Class InterferenceResults
        Inherits StubCollection
    End Class

    Partial Public Class KeyboardEvents
        Inherits StubObject
    End Class

    Partial Public Class Leader
        Inherits StubObject
        Public Overridable Function AllNodes(ParamArray args As Object()) As Object
            Return Invoke("AllNodes", args)
        End Function
        Public Overridable Property HasRootNode As Object
            Get
                Return GetValue("HasRootNode")
            End Get
            Set(value As Object)
                SetValue("HasRootNode", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
    End Class

    Partial Public Class LeaderNode
        Inherits StubObject
        Public Overridable Property Position As Object
            Get
                Return GetValue("Position")
            End Get
            Set(value As Object)
                SetValue("Position", value)
            End Set
        End Property
    End Class

    Partial Public Class LeaderNote
        Inherits StubObject
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class Line
        Inherits StubObject
    End Class

    Partial Public Class LineSegment
        Inherits StubObject
        Public Overridable Property Direction As Object
            Get
                Return GetValue("Direction")
            End Get
            Set(value As Object)
                SetValue("Direction", value)
            End Set
        End Property
        Public Overridable Function DistanceTo(ParamArray args As Object()) As Object
            Return Invoke("DistanceTo", args)
        End Function
        Public Overridable Property StartPoint As Object
            Get
                Return GetValue("StartPoint")
            End Get
            Set(value As Object)
                SetValue("StartPoint", value)
            End Set
        End Property
    End Class

    Partial Public Class LineSegment2d
        Inherits StubObject
    End Class

    Partial Public Class LinearGeneralDimension
        Inherits DrawingDimension
        Public Overridable Property HideValue As Object
            Get
                Return GetValue("HideValue")
            End Get
            Set(value As Object)
                SetValue("HideValue", value)
            End Set
        End Property
        Public Overridable Property Text As Object
            Get
                Return GetValue("Text")
            End Get
            Set(value As Object)
                SetValue("Text", value)
            End Set
        End Property
    End Class

    Partial Public Class MaterialAsset
        Inherits Asset
        ' Copies the material into the part's own materials (its MaterialAssets); a material of that name it has already is its copy.
        Public Overrides Function CopyTo(ParamArray args As Object()) As Object
            Dim assets = DirectCast(DirectCast(args(0), PartDocument).MaterialAssets, StubCollection)
            ' A second argument (Inventor's ReplaceExisting) is ignored, and a match is found by
            ' Name alone; an existing material of that name is returned unchanged and is never
            ' replaced.
            Return If(assets.Cast(Of MaterialAsset)().FirstOrDefault(Function(m) Equals(m.Name, Name)), assets.AddItem(New MaterialAsset() With {.Name = Name, .DisplayName = DisplayName}))
        End Function
        Public Overridable Property DisplayName As Object
            Get
                Return GetValue("DisplayName")
            End Get
            Set(value As Object)
                SetValue("DisplayName", value)
            End Set
        End Property
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
    End Class

    Partial Public Class Matrix
        Inherits StubObject
    End Class

    Partial Public Class Matrix2d
        Inherits StubObject
    End Class

    Partial Public Class MiniToolbar
        Inherits StubObject
    End Class

    Partial Public Class MiniToolbarCheckBox
        Inherits MiniToolbarControl
        Public Overridable Property Checked As Object
            Get
                Return GetValue("Checked")
            End Get
            Set(value As Object)
                SetValue("Checked", value)
            End Set
        End Property
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class MiniToolbarComboBox
        Inherits MiniToolbarControl
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class MiniToolbarControl
        Inherits StubObject
        Public Overridable ReadOnly Property InternalName As String
            Get
                Return CStr(GetValue("InternalName"))
            End Get
        End Property
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class MiniToolbarValueEditor
        Inherits MiniToolbarControl
        ' A length in database units (cm); setting it shows it in mm as the Expression.
        Public Overridable Property Value As Object
            Get
                Return GetValue("Value")
            End Get
            Set(value As Object)
                SetValue("Value", value)
                If IsNumeric(value) Then _expression = New UnitsOfMeasure().GetStringFromValue(CDbl(value), UnitsTypeEnum.kMillimeterLengthUnits)
            End Set
        End Property
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class MirrorFeature
        Inherits PartFeature
        Public Overridable Function ParentFeatures(ParamArray args As Object()) As Object
            Return Invoke("ParentFeatures", args)
        End Function
    End Class

    Partial Public Class MouseEvents
        Inherits StubObject
    End Class

    Partial Public Class NameValueMap
        Inherits StubCollection
    End Class

    Partial Public Class NonParametricBaseFeature
        Inherits PartFeature
        Public Overridable Property Adaptive As Object
            Get
                Return GetValue("Adaptive")
            End Get
            Set(value As Object)
                SetValue("Adaptive", value)
            End Set
        End Property
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Function Faces(ParamArray args As Object()) As Object
            Return Invoke("Faces", args)
        End Function
        Public Overridable Property HealthStatus As Object
            Get
                Return GetValue("HealthStatus")
            End Get
            Set(value As Object)
                SetValue("HealthStatus", value)
            End Set
        End Property
        Public Overridable Property IsAssociative As Object
            Get
                Return GetValue("IsAssociative")
            End Get
            Set(value As Object)
                SetValue("IsAssociative", value)
            End Set
        End Property
        Public Overridable Property Suppressed As Object
            Get
                Return GetValue("Suppressed")
            End Get
            Set(value As Object)
                SetValue("Suppressed", value)
            End Set
        End Property
        Public Overridable Function SurfaceBodies(ParamArray args As Object()) As Object
            Return Invoke("SurfaceBodies", args)
        End Function
    End Class

    Partial Public Class NonParametricBaseFeatureDefinition
        Inherits StubObject
        Public Overridable Property IsAssociative As Object
            Get
                Return GetValue("IsAssociative")
            End Get
            Set(value As Object)
                SetValue("IsAssociative", value)
            End Set
        End Property
        Public Overridable Property BRepEntities As Object
            Get
                Return GetValue("BRepEntities")
            End Get
            Set(value As Object)
                SetValue("BRepEntities", value)
            End Set
        End Property
        Public Overridable Property OutputType As Object
            Get
                Return GetValue("OutputType")
            End Get
            Set(value As Object)
                SetValue("OutputType", value)
            End Set
        End Property
    End Class

    Partial Public Class NonParametricBaseFeatures
        Inherits StubCollection
    End Class

    Partial Public Class ObjectCollection
        Inherits StubCollection
    End Class

    ''' <summary>
    ''' The members are numbered 1 to 14 here, which are not Inventor's ObjectTypeEnum values, so a
    ''' test of Type must use the member names.
    ''' </summary>
    Public Enum ObjectTypeEnum
        kCircularPatternFeatureObject = 1
        kDirectEditFeatureObject = 2
        kDrawingCurveObject = 3
        kEdgeObject = 4
        kGenericFeatureObject = 5
        kHoleFeatureObject = 6
        kMirrorFeatureObject = 7
        kRectangularPatternFeatureObject = 8
        kReferenceFeatureObject = 9
        kSketchDrivenPatternFeatureObject = 10
        kThreadFeatureObject = 11
        kEmbossFeatureObject = 12
        kExtrudeFeatureObject = 13
        kFaceObject = 14
    End Enum

    Partial Public Class ObjectsEnumerator
        Inherits StubCollection
    End Class

    Partial Public Class OffsetDimConstraint
        Inherits StubObject
        Public Overridable Property Parameter As Object
            Get
                Return GetValue("Parameter")
            End Get
            Set(value As Object)
                SetValue("Parameter", value)
            End Set
        End Property
    End Class

    ' A member of an ordinate set: the dimension on one of the set's intents.
    Partial Public Class OrdinateDimension
        Inherits DrawingDimension
        Friend Sub New(intent As Object)
            SetValue("Intent", intent)
        End Sub
    End Class

    Partial Public Class OrdinateDimensionSet
        Inherits StubObject
        Public Overridable Function AddMember(ParamArray args As Object()) As Object
            Return Invoke("AddMember", args)
        End Function
        Public Overridable Property AlignMembers As Object
            Get
                Return GetValue("AlignMembers")
            End Get
            Set(value As Object)
                SetValue("AlignMembers", value)
            End Set
        End Property
        Public Overridable ReadOnly Property DimensionType As DimensionTypeEnum
            Get
                ' If no type was set, this gives 0, which is not a member of DimensionTypeEnum.
                Return CType(GetValue("DimensionType"), DimensionTypeEnum)
            End Get
        End Property
        Public Overridable Property DirectionReversed As Object
            Get
                Return GetValue("DirectionReversed")
            End Get
            Set(value As Object)
                SetValue("DirectionReversed", value)
            End Set
        End Property
        ' A member on each intent the set stands on.
        Public Overridable ReadOnly Property Members As IEnumerable
            Get
                ' Each read builds new OrdinateDimension objects, so two reads never give the same
                ' objects and anything set on a member is lost; in Inventor, Members returns the
                ' set's existing dimensions every time.
                Return DirectCast(GetValue("Members"), IEnumerable).Cast(Of Object)().Select(Function(i) New OrdinateDimension(i)).ToList()
            End Get
        End Property
        Public Overridable Property PositiveBothDirections As Object
            Get
                Return GetValue("PositiveBothDirections")
            End Get
            Set(value As Object)
                SetValue("PositiveBothDirections", value)
            End Set
        End Property
        Public Overridable Property Precision As Object
            Get
                Return GetValue("Precision")
            End Get
            Set(value As Object)
                SetValue("Precision", value)
            End Set
        End Property
        Public Overridable Property ShowDirection As Object
            Get
                Return GetValue("ShowDirection")
            End Get
            Set(value As Object)
                SetValue("ShowDirection", value)
            End Set
        End Property
    End Class

    Partial Public Class OrientedBox
        Inherits StubObject
        Public Overridable Property CornerPoint As Object
            Get
                Return GetValue("CornerPoint")
            End Get
            Set(value As Object)
                SetValue("CornerPoint", value)
            End Set
        End Property
        Public Overridable Property DirectionOne As Object
            Get
                Return GetValue("DirectionOne")
            End Get
            Set(value As Object)
                SetValue("DirectionOne", value)
            End Set
        End Property
        Public Overridable Property DirectionThree As Object
            Get
                Return GetValue("DirectionThree")
            End Get
            Set(value As Object)
                SetValue("DirectionThree", value)
            End Set
        End Property
        Public Overridable Property DirectionTwo As Object
            Get
                Return GetValue("DirectionTwo")
            End Get
            Set(value As Object)
                SetValue("DirectionTwo", value)
            End Set
        End Property
        ' Its corner and its three edges as vectors, their lengths the box's sides.
        Public Overridable Sub GetOrientedBoxData(ByRef corner As Point, ByRef one As Vector, ByRef two As Vector, ByRef three As Vector)
            corner = CornerPoint : one = DirectionOne : two = DirectionTwo : three = DirectionThree
        End Sub
    End Class

    Public Enum PageOrientationTypeEnum
        kLandscapePageOrientation = 1
        kPortraitPageOrientation = 2
    End Enum

    Partial Public Class Parameter
        Inherits StubObject
        Public Overridable ReadOnly Property Tolerance As Tolerance
            Get
                If GetValue("Tolerance") Is Nothing Then SetValue("Tolerance", New Tolerance())
                Return DirectCast(GetValue("Tolerance"), Tolerance)
            End Get
        End Property
    End Class

    Partial Public Class PartComponentDefinition
        Inherits ComponentDefinition
        Public Overridable Function Features(ParamArray args As Object()) As Object
            Return Invoke("Features", args)
        End Function
        Public Overridable Function IsContentMember(ParamArray args As Object()) As Object
            Return Invoke("IsContentMember", args)
        End Function
        ' The part's material; its Material iProperty names it.
        Public Overridable Property Material As Object
            Get
                Return GetValue("Material")
            End Get
            Set(value As Object)
                SetValue("Material", value)
                Document?.PropertySets("Design Tracking Properties")("Material").SetQuietly(If(TryCast(value, MaterialAsset)?.DisplayName, ""))
            End Set
        End Property
        Public Overridable Property ReferenceComponents As Object
            Get
                Return GetValue("ReferenceComponents")
            End Get
            Set(value As Object)
                SetValue("ReferenceComponents", value)
            End Set
        End Property
        Public Overridable Function Sketches(ParamArray args As Object()) As Object
            Return Invoke("Sketches", args)
        End Function
        Public Overridable Function Sketches3D(ParamArray args As Object()) As Object
            Return Invoke("Sketches3D", args)
        End Function
        Public Overridable Function SurfaceBodies(ParamArray args As Object()) As Object
            Return Invoke("SurfaceBodies", args)
        End Function
        Public Overridable Function WorkSurfaces(ParamArray args As Object()) As Object
            Return Invoke("WorkSurfaces", args)
        End Function
    End Class

    Partial Public Class PartDocument
        Inherits Document
        Public Overridable Property RequiresUpdate As Boolean
            Get
                Return CBool(If(GetValue("RequiresUpdate"), False))
            End Get
            Set(value As Boolean)
                SetValue("RequiresUpdate", value)
            End Set
        End Property
        ' The part's material: its definition's.
        Public Overridable Property ActiveMaterial As Object
            Get
                Return ComponentDefinition.Material
            End Get
            Set(value As Object)
                ComponentDefinition.Material = value
            End Set
        End Property
        Public Overridable Property Assets As Object
            Get
                Return GetValue("Assets")
            End Get
            Set(value As Object)
                SetValue("Assets", value)
            End Set
        End Property
        ' A part can be changed unless its file is read-only.
        Public Overridable Property IsModifiable As Boolean = True
        Public Overridable Property MaterialAssets As Object
            Get
                Return GetValue("MaterialAssets")
            End Get
            Set(value As Object)
                SetValue("MaterialAssets", value)
            End Set
        End Property
        Public Overridable Property ModelingSettings As Object
            Get
                Return GetValue("ModelingSettings")
            End Get
            Set(value As Object)
                SetValue("ModelingSettings", value)
            End Set
        End Property
        Public Overridable Property Views As Object
            Get
                Return GetValue("Views")
            End Get
            Set(value As Object)
                SetValue("Views", value)
            End Set
        End Property
    End Class

    Partial Public Class PartFeature
        Inherits StubObject
        Public Overridable Property AttributeSets As Object
            Get
                If GetValue("AttributeSets") Is Nothing Then SetValue("AttributeSets", New AttributeSets())
                Return GetValue("AttributeSets")
            End Get
            Set(value As Object)
                SetValue("AttributeSets", value)
            End Set
        End Property
        Public Overridable Property Adaptive As Object
            Get
                Return GetValue("Adaptive")
            End Get
            Set(value As Object)
                SetValue("Adaptive", value)
            End Set
        End Property
        Public Overridable Property HealthStatus As Object
            Get
                Return GetValue("HealthStatus")
            End Get
            Set(value As Object)
                SetValue("HealthStatus", value)
            End Set
        End Property
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Property Suppressed As Object
            Get
                Return GetValue("Suppressed")
            End Get
            Set(value As Object)
                SetValue("Suppressed", value)
            End Set
        End Property
        Public Overridable Function Type(ParamArray args As Object()) As Object
            Return Invoke("Type", args)
        End Function
    End Class

    Public Enum PartFeatureExtentDirectionEnum
        kNegativeExtentDirection = 1
        kPositiveExtentDirection = 2
    End Enum

    Public Enum PartFeatureExtentEnum
        kDistanceExtent = 1
        kThroughAllExtent = 2
    End Enum

    Partial Public Class PartFeatures
        Inherits StubCollection
    End Class

    Partial Public Class PartsList
        Inherits StubObject
        Public Overridable Property DataTextStyle As Object
            Get
                Return GetValue("DataTextStyle")
            End Get
            Set(value As Object)
                SetValue("DataTextStyle", value)
            End Set
        End Property
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Function PartsListColumns(ParamArray args As Object()) As Object
            Return Invoke("PartsListColumns", args)
        End Function
        Public Overridable Function PartsListRows(ParamArray args As Object()) As Object
            Return Invoke("PartsListRows", args)
        End Function
        Public Overridable Property Position As Object
            Get
                Return GetValue("Position")
            End Get
            Set(value As Object)
                SetValue("Position", value)
            End Set
        End Property
        Public Overridable Property RangeBox As Object
            Get
                If HasValue("RangeBox") Then Return GetValue("RangeBox")
                Return Extent()
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
        Public Overridable Function Sort(ParamArray args As Object()) As Object
            Return Invoke("Sort", args)
        End Function
    End Class

    Partial Public Class PartsListColumn
        Inherits StubObject
        Public Overridable Property PropertyType As Object
            Get
                Return GetValue("PropertyType")
            End Get
            Set(value As Object)
                SetValue("PropertyType", value)
            End Set
        End Property
        Public Overridable Property Width As Object
            Get
                Return GetValue("Width")
            End Get
            Set(value As Object)
                SetValue("Width", value)
            End Set
        End Property
    End Class

    Public Enum PartsListLevelEnum
        kStructured = 1
    End Enum

    Partial Public Class PartsListRow
        Inherits StubCollection
        Public Overridable Property Ballooned As Object
            Get
                Return GetValue("Ballooned")
            End Get
            Set(value As Object)
                SetValue("Ballooned", value)
            End Set
        End Property
        Public Overridable Function ReferencedFiles(ParamArray args As Object()) As Object
            Return Invoke("ReferencedFiles", args)
        End Function
        Public Overridable Function ReferencedRows(ParamArray args As Object()) As Object
            Return Invoke("ReferencedRows", args)
        End Function
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class PartsLists
        Inherits StubCollection
        Public Overridable Function Add(ViewOrModel As Object, PlacementPoint As Object, Optional Level As Object = Nothing, Optional NumberingScheme As Object = Nothing, Optional NumberOfSections As Object = Nothing, Optional WrapLeft As Object = Nothing) As Object
            Return Invoke("Add", New Object() {ViewOrModel, PlacementPoint, Level, NumberingScheme, NumberOfSections, WrapLeft})
        End Function
    End Class

    Partial Public Class PlanarSketch
        Inherits Sketch
        Public Overridable Property PlanarEntityGeometry As Object
            Get
                Return GetValue("PlanarEntityGeometry")
            End Get
            Set(value As Object)
                SetValue("PlanarEntityGeometry", value)
            End Set
        End Property
        Public Overridable Property SketchArcs As Object
            Get
                Return GetValue("SketchArcs")
            End Get
            Set(value As Object)
                SetValue("SketchArcs", value)
            End Set
        End Property
        Public Overridable Property Adaptive As Object
            Get
                Return GetValue("Adaptive")
            End Get
            Set(value As Object)
                SetValue("Adaptive", value)
            End Set
        End Property
        Public Overridable Function AddByProjectingEntity(ParamArray args As Object()) As Object
            Return Invoke("AddByProjectingEntity", args)
        End Function
        Public Overridable Property DeferUpdates As Object
            Get
                Return GetValue("DeferUpdates")
            End Get
            Set(value As Object)
                SetValue("DeferUpdates", value)
            End Set
        End Property
        Public Overridable Property DimensionConstraints As Object
            Get
                Return GetValue("DimensionConstraints")
            End Get
            Set(value As Object)
                SetValue("DimensionConstraints", value)
            End Set
        End Property
        Public Overridable Property GeometricConstraints As Object
            Get
                Return GetValue("GeometricConstraints")
            End Get
            Set(value As Object)
                SetValue("GeometricConstraints", value)
            End Set
        End Property
        Public Overridable Property HealthStatus As Object
            Get
                Return GetValue("HealthStatus")
            End Get
            Set(value As Object)
                SetValue("HealthStatus", value)
            End Set
        End Property
        Public Overridable Function ModelToSketchSpace(ParamArray args As Object()) As Object
            Return Invoke("ModelToSketchSpace", args)
        End Function
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
        Public Overridable Property PlanarEntity As Object
            Get
                Return GetValue("PlanarEntity")
            End Get
            Set(value As Object)
                SetValue("PlanarEntity", value)
            End Set
        End Property
        Public Overridable Property Profiles As Object
            Get
                Return GetValue("Profiles")
            End Get
            Set(value As Object)
                SetValue("Profiles", value)
            End Set
        End Property
        Public Overridable Function SketchCircles(ParamArray args As Object()) As Object
            Return Invoke("SketchCircles", args)
        End Function
        Public Overridable Property SketchLines As Object
            Get
                Return GetValue("SketchLines")
            End Get
            Set(value As Object)
                SetValue("SketchLines", value)
            End Set
        End Property
        Public Overridable Property SketchPoints As Object
            Get
                Return GetValue("SketchPoints")
            End Get
            Set(value As Object)
                SetValue("SketchPoints", value)
            End Set
        End Property
        Public Overridable Function SketchToModelSpace(ParamArray args As Object()) As Object
            Return Invoke("SketchToModelSpace", args)
        End Function
        Public Overridable Function Solve(ParamArray args As Object()) As Object
            Return Invoke("Solve", args)
        End Function
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
    End Class

    Partial Public Class Plane
        Inherits StubObject
        Public Overridable Property Normal As Object
            Get
                Return GetValue("Normal")
            End Get
            Set(value As Object)
                SetValue("Normal", value)
            End Set
        End Property
        Public Overridable Property RootPoint As Object
            Get
                Return GetValue("RootPoint")
            End Get
            Set(value As Object)
                SetValue("RootPoint", value)
            End Set
        End Property
    End Class

    Partial Public Class Point
        Inherits StubObject
    End Class

    Partial Public Class Point2d
        Inherits StubObject
    End Class

    Public Enum PointIntentEnum
        kCenterPointIntent = 1
        kCircularBottomPointIntent = 2
        kCircularLeftPointIntent = 3
        kCircularRightPointIntent = 4
        kCircularTopPointIntent = 5
        kEndPointIntent = 6
        kMidPointIntent = 7
        kStartPointIntent = 8
    End Enum

    Public Enum PrintRangeEnum
        kPrintAllSheets = 1
    End Enum

    Public Enum PrivateEventTypeEnum
        kFileNameEvent = 1
    End Enum

    Partial Public Class Profile
        Inherits StubCollection
    End Class

    Partial Public Class ProfileEntity
        Inherits StubObject
        Public Overridable Property SketchEntity As Object
            Get
                Return GetValue("SketchEntity")
            End Get
            Set(value As Object)
                SetValue("SketchEntity", value)
            End Set
        End Property
    End Class

    Partial Public Class ProfilePath
        Inherits StubCollection
        Public Overridable Property Closed As Object
            Get
                Return GetValue("Closed")
            End Get
            Set(value As Object)
                SetValue("Closed", value)
            End Set
        End Property
    End Class

    Partial Public Class [Property]
        Inherits StubObject
    End Class

    Partial Public Class PropertySet
        Inherits StubCollection
    End Class

    Partial Public Class PropertySets
        Inherits StubCollection
    End Class

    Public Enum PropertyTypeEnum
        kBaseQuantityPartsListProperty = 1
        kFileProperty = 2
        kItemQuantityPartsListProperty = 3
        kMassPartsListProperty = 4
        kMaterialPartsListProperty = 5
        kTotalQuantityPartsListProperty = 6
        kUnitQuantityPartsListProperty = 7
    End Enum

    Partial Public Class PunchNote
        Inherits StubObject
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class RadiusDimConstraint
        Inherits StubObject
        Public Overridable Property Parameter As Object
            Get
                Return GetValue("Parameter")
            End Get
            Set(value As Object)
                SetValue("Parameter", value)
            End Set
        End Property
    End Class

    Partial Public Class RectangularPatternFeature
        Inherits PartFeature
        Public Overridable Function ParentFeatures(ParamArray args As Object()) As Object
            Return Invoke("ParentFeatures", args)
        End Function
    End Class

    Partial Public Class ReferenceFeature
        Inherits PartFeature
        Public Overridable Property ReferenceComponent As Object
            Get
                Return GetValue("ReferenceComponent")
            End Get
            Set(value As Object)
                SetValue("ReferenceComponent", value)
            End Set
        End Property
    End Class

    Partial Public Class RepresentationsManager
        Inherits StubObject
    End Class

    Partial Public Class Ribbon
        Inherits StubObject
    End Class

    Partial Public Class RibbonPanel
        Inherits StubObject
    End Class

    Partial Public Class RibbonTab
        Inherits StubObject
    End Class

    Public Enum RowMergeTypeEnum
        kNoRowMerge = 1
    End Enum

    Partial Public Class SectionDrawingView
        Inherits DrawingView
    End Class

    Partial Public Class SelectEvents
        Inherits StubObject
        Public Overridable Function AddSelectionFilter(ParamArray args As Object()) As Object
            Return Invoke("AddSelectionFilter", args)
        End Function
        Public Overridable Function ClearSelectionFilter(ParamArray args As Object()) As Object
            Return Invoke("ClearSelectionFilter", args)
        End Function
        Public Overridable Property Enabled As Object
            Get
                Return GetValue("Enabled")
            End Get
            Set(value As Object)
                SetValue("Enabled", value)
            End Set
        End Property
        Public Overridable Function ResetSelections(ParamArray args As Object()) As Object
            Return Invoke("ResetSelections", args)
        End Function
        Public Overridable Property SingleSelectEnabled As Object
            Get
                Return GetValue("SingleSelectEnabled")
            End Get
            Set(value As Object)
                SetValue("SingleSelectEnabled", value)
            End Set
        End Property
    End Class

    Partial Public Class SelectSet
        Inherits StubCollection
    End Class

    Public Enum SelectionDeviceEnum
        kGraphicsWindowSelection = 1
    End Enum

    ''' <summary>
    ''' These numbers are not Inventor's SelectionFilterEnum values; only the member names match.
    ''' </summary>
    Public Enum SelectionFilterEnum
        kPartEdgeLinearFilter = 10
        kAllEntitiesFilter = 1
        kDrawingDimensionFilter = 2
        kDrawingViewFilter = 3
        kPartEdgeCircularFilter = 4
        kPartFaceFilter = 5
        kPartFacePlanarFilter = 6
        kPartVertexFilter = 7
        kSketchCurveCircularFilter = 8
        kSketchPointFilter = 9
    End Enum

    Partial Public Class Sheet
        Inherits StubObject
        Public Overridable Property Balloons As Object
            Get
                Return GetValue("Balloons")
            End Get
            Set(value As Object)
                SetValue("Balloons", value)
            End Set
        End Property
        ' The frame follows the sheet's size, 1 cm inside its edges, unless one is set.
        Public Overridable Property Border As Object
            Get
                If HasValue("Border") Then Return GetValue("Border")
                ' With none set, a new Border is built on each read, so a sheet here is never
                ' without one; in Inventor a sheet that has no border gives Nothing.
                Return New Border() With {.RangeBox = New Box2d() With {.MinPoint = New Point2d(1, 1), .MaxPoint = New Point2d(Width - 1, Height - 1)}}
            End Get
            Set(value As Object)
                SetValue("Border", value)
            End Set
        End Property
        Public Overridable Function Centerlines(ParamArray args As Object()) As Centerlines
            Return Invoke("Centerlines", args)
        End Function
        Public Overridable Function Centermarks(ParamArray args As Object()) As Object
            Return Invoke("Centermarks", args)
        End Function
        Public Overridable Function CreateGeometryIntent(ParamArray args As Object()) As GeometryIntent
            Return Invoke("CreateGeometryIntent", args)
        End Function
        Public Overridable Function DrawingDimensions(ParamArray args As Object()) As Object
            Return Invoke("DrawingDimensions", args)
        End Function
        Public Overridable Property DrawingNotes As Object
            Get
                Return GetValue("DrawingNotes")
            End Get
            Set(value As Object)
                SetValue("DrawingNotes", value)
            End Set
        End Property
        Public Overridable ReadOnly Property HoleTables As HoleTables
            Get
                Return GetValue("HoleTables")
            End Get
        End Property
        Public Overridable ReadOnly Property PartsLists As PartsLists
            Get
                Return GetValue("PartsLists")
            End Get
        End Property
        Public Overridable Function Sketches(ParamArray args As Object()) As Object
            Return Invoke("Sketches", args)
        End Function
        Public Overridable Function Update(ParamArray args As Object()) As Object
            Return Invoke("Update", args)
        End Function
    End Class

    Partial Public Class SheetMetalComponentDefinition
        Inherits PartComponentDefinition
    End Class

    Partial Public Class Sketch
        Inherits StubObject
        Public Overridable Function SheetToSketchSpace(ParamArray args As Object()) As Object
            Return Invoke("SheetToSketchSpace", args)
        End Function
        Public Overridable Property SketchLines As Object
            Get
                Return GetValue("SketchLines")
            End Get
            Set(value As Object)
                SetValue("SketchLines", value)
            End Set
        End Property
    End Class

    Partial Public Class SketchArc
        Inherits SketchEntity
        Public Overridable Property EndSketchPoint As Object
            Get
                Return GetValue("EndSketchPoint")
            End Get
            Set(value As Object)
                SetValue("EndSketchPoint", value)
            End Set
        End Property
        Public Overridable Property StartSketchPoint As Object
            Get
                Return GetValue("StartSketchPoint")
            End Get
            Set(value As Object)
                SetValue("StartSketchPoint", value)
            End Set
        End Property
        Public Overridable Property CenterSketchPoint As Object
            Get
                Return GetValue("CenterSketchPoint")
            End Get
            Set(value As Object)
                SetValue("CenterSketchPoint", value)
            End Set
        End Property
        Public Overridable Function Constraints(ParamArray args As Object()) As Object
            Return Invoke("Constraints", args)
        End Function
        Public Overridable Property Construction As Object
            Get
                Return GetValue("Construction")
            End Get
            Set(value As Object)
                SetValue("Construction", value)
            End Set
        End Property
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Property Radius As Object
            Get
                Return GetValue("Radius")
            End Get
            Set(value As Object)
                SetValue("Radius", value)
            End Set
        End Property
    End Class

    Partial Public Class SketchCircle
        Inherits SketchEntity
        Public Overridable Function CenterSketchPoint(ParamArray args As Object()) As Object
            Return Invoke("CenterSketchPoint", args)
        End Function
        Public Overridable Property Construction As Object
            Get
                Return GetValue("Construction")
            End Get
            Set(value As Object)
                SetValue("Construction", value)
            End Set
        End Property
        Public Overridable Function Radius(ParamArray args As Object()) As Object
            Return Invoke("Radius", args)
        End Function
    End Class

    Partial Public Class SketchDrivenPatternFeature
        Inherits PartFeature
        Public Overridable Function ParentFeatures(ParamArray args As Object()) As Object
            Return Invoke("ParentFeatures", args)
        End Function
    End Class

    Partial Public Class SketchEntity
        Inherits StubObject
        Public Overridable Property Construction As Object
            Get
                Return GetValue("Construction")
            End Get
            Set(value As Object)
                SetValue("Construction", value)
            End Set
        End Property
    End Class

    Partial Public Class SketchLine
        Inherits SketchEntity
        Public Overridable Property Construction As Object
            Get
                Return GetValue("Construction")
            End Get
            Set(value As Object)
                SetValue("Construction", value)
            End Set
        End Property
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Property EndSketchPoint As Object
            Get
                Return GetValue("EndSketchPoint")
            End Get
            Set(value As Object)
                SetValue("EndSketchPoint", value)
            End Set
        End Property
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Property Length As Object
            Get
                Return GetValue("Length")
            End Get
            Set(value As Object)
                SetValue("Length", value)
            End Set
        End Property
        Public Overridable Property LineWeight As Object
            Get
                Return GetValue("LineWeight")
            End Get
            Set(value As Object)
                SetValue("LineWeight", value)
            End Set
        End Property
        Public Overridable Property OverrideColor As Object
            Get
                Return GetValue("OverrideColor")
            End Get
            Set(value As Object)
                SetValue("OverrideColor", value)
            End Set
        End Property
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
        Public Overridable Property StartSketchPoint As Object
            Get
                Return GetValue("StartSketchPoint")
            End Get
            Set(value As Object)
                SetValue("StartSketchPoint", value)
            End Set
        End Property
    End Class

    Partial Public Class SketchPoint
        Inherits SketchEntity
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
        Public Overridable Property Geometry As Object
            Get
                Return GetValue("Geometry")
            End Get
            Set(value As Object)
                SetValue("Geometry", value)
            End Set
        End Property
        Public Overridable Property InsertionPoint As Object
            Get
                Return GetValue("InsertionPoint")
            End Get
            Set(value As Object)
                SetValue("InsertionPoint", value)
            End Set
        End Property
        Public Overridable Function Merge(ParamArray args As Object()) As Object
            Return Invoke("Merge", args)
        End Function
        Public Overridable Property Parent As Object
            Get
                Return GetValue("Parent")
            End Get
            Set(value As Object)
                SetValue("Parent", value)
            End Set
        End Property
    End Class

    Partial Public Class SketchPointProxy
        Inherits SketchPoint
    End Class

    Partial Public Class SketchedSymbol
        Inherits StubObject
        ' The symbol's own name; its definition's name unless one is set.
        Public Overridable Property Name As String
            Get
                Return If(CStr(GetValue("Name")), Definition?.Name)
            End Get
            Set(value As String)
                SetValue("Name", value)
            End Set
        End Property
        ' What a text box of its definition's sketch shows on this symbol: its text, without formatting tags.
        Public Overridable Function GetResultText(textBox As TextBox) As String
            ' Prompted entries are not looked up: the result comes only from the text box's
            ' FormattedText with its tags stripped, so a value this symbol was given for a
            ' prompted entry does not show, unlike Inventor's result for the placed symbol.
            Return TextBoxes.Shown(textBox.FormattedText)
        End Function
        Public Overridable Property Position As Point2d
            Get
                Return GetValue("Position")
            End Get
            Set(value As Point2d)
                SetValue("Position", value)
            End Set
        End Property
        Public Overridable Property Rotation As Object
            Get
                Return GetValue("Rotation")
            End Get
            Set(value As Object)
                SetValue("Rotation", value)
            End Set
        End Property
        Public Overridable Property Scale As Double
            Get
                Return If(GetValue("Scale"), 1.0)
            End Get
            Set(value As Double)
                SetValue("Scale", value)
            End Set
        End Property
    End Class

    Partial Public Class SketchedSymbolDefinition
        Inherits StubObject
    End Class

    Public Enum SolutionNatureEnum
        kNotOnEntitySolution = 1
    End Enum

    Partial Public Class SurfaceBodies
        Inherits StubCollection
    End Class

    Partial Public Class SurfaceBody
        Inherits StubObject
        Public Overridable Property Vertices As Object
            Get
                Return If(GetValue("Vertices"), VerticesOf(Edges))
            End Get
            Set(value As Object)
                SetValue("Vertices", value)
            End Set
        End Property
        Public Overridable Function IsPointInside(ParamArray args As Object()) As Object
            Return Invoke("IsPointInside", args)
        End Function
        Public Overridable ReadOnly Property Edges As Edges
            Get
                If GetValue("Edges") Is Nothing Then SetValue("Edges", New Edges())
                Return DirectCast(GetValue("Edges"), Edges)
            End Get
        End Property
        Public Overridable ReadOnly Property Faces As Faces
            Get
                If GetValue("Faces") Is Nothing Then SetValue("Faces", New Faces())
                Return DirectCast(GetValue("Faces"), Faces)
            End Get
        End Property
        Public Overridable Property IsSolid As Object
            Get
                Return GetValue("IsSolid")
            End Get
            Set(value As Object)
                SetValue("IsSolid", value)
            End Set
        End Property
        Public Overridable Property Name As Object
            Get
                Return GetValue("Name")
            End Get
            Set(value As Object)
                SetValue("Name", value)
            End Set
        End Property
        Public Overridable Property RangeBox As Object
            Get
                Return If(GetValue("RangeBox"), PiecesBox)
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
        Public Overridable Property Visible As Object
            Get
                Return GetValue("Visible")
            End Get
            Set(value As Object)
                SetValue("Visible", value)
            End Set
        End Property
        Public Overridable Function Volume(ParamArray args As Object()) As Object
            Return Invoke("Volume", args)
        End Function
    End Class

    Partial Public Class SurfaceEvaluator
        Inherits StubObject
        Public Overridable Property Area As Double
            Get
                If Not HasValue("Area") AndAlso _face IsNot Nothing Then Return EdgeLoops.AreaOf(_face)
                Return GetValue("Area")
            End Get
            Set(value As Double)
                SetValue("Area", value)
            End Set
        End Property
        ' Inventor fills its ByRef argument: x, y, z per u, v pair.
        Public Overridable Sub GetPointAtParam(ByRef Params As Double(), ByRef Points As Double())
            If Not HasValue("GetPointAtParam") AndAlso _face IsNot Nothing Then Points = PointsAt(Params) : Return
            Dim r = TryCast(Invoke("GetPointAtParam", New Object() {Params}), Double())
            If r IsNot Nothing Then Points = r
        End Sub
        Public Overridable Function IsParamOnFace(ParamArray args As Object()) As Object
            If Not HasValue("IsParamOnFace") AndAlso _face IsNot Nothing Then Return ParamOnFace(DirectCast(args(0), Double()))
            Return Invoke("IsParamOnFace", args)
        End Function
        Public Overridable Property ParamRangeRect As Object
            Get
                If Not HasValue("ParamRangeRect") AndAlso _face IsNot Nothing Then Return ParamRange()
                Return GetValue("ParamRangeRect")
            End Get
            Set(value As Object)
                SetValue("ParamRangeRect", value)
            End Set
        End Property
    End Class

    Public Enum SurfaceTypeEnum
        kConeSurface = 1
        kCylinderSurface = 2
        kPlaneSurface = 3
        kSphereSurface = 4
        kTorusSurface = 5
    End Enum

    Partial Public Class TextBox
        Inherits StubObject
        Public Overridable Property FittedTextHeight As Object
            Get
                Return GetValue("FittedTextHeight")
            End Get
            Set(value As Object)
                SetValue("FittedTextHeight", value)
            End Set
        End Property
        Public Overridable Property FittedTextWidth As Object
            Get
                Return GetValue("FittedTextWidth")
            End Get
            Set(value As Object)
                SetValue("FittedTextWidth", value)
            End Set
        End Property
        Public Overridable Property FormattedText As Object
            Get
                Return GetValue("FormattedText")
            End Get
            Set(value As Object)
                SetValue("FormattedText", value)
            End Set
        End Property
        Public Overridable Property Origin As Object
            Get
                Return GetValue("Origin")
            End Get
            Set(value As Object)
                SetValue("Origin", value)
            End Set
        End Property
        Public Overridable Property RangeBox As Object
            Get
                Return GetValue("RangeBox")
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class TextStyle
        Inherits StubObject
        Public Overridable Property Font As Object
            Get
                Return GetValue("Font")
            End Get
            Set(value As Object)
                SetValue("Font", value)
            End Set
        End Property
        Public Overridable Property FontSize As Object
            Get
                Return GetValue("FontSize")
            End Get
            Set(value As Object)
                SetValue("FontSize", value)
            End Set
        End Property
        Public Overridable Property WidthScale As Object
            Get
                Return GetValue("WidthScale")
            End Get
            Set(value As Object)
                SetValue("WidthScale", value)
            End Set
        End Property
    End Class

    Partial Public Class ThreadFeature
        Inherits PartFeature
        Public Overridable Function Name(ParamArray args As Object()) As Object
            Return Invoke("Name", args)
        End Function
        Public Overridable Property Suppressed As Object
            Get
                Return GetValue("Suppressed")
            End Get
            Set(value As Object)
                SetValue("Suppressed", value)
            End Set
        End Property
        Public Overridable Property ThreadInfo As Object
            Get
                Return GetValue("ThreadInfo")
            End Get
            Set(value As Object)
                SetValue("ThreadInfo", value)
            End Set
        End Property
    End Class

    Partial Public Class TitleBlock
        Inherits StubObject
        Public Overridable Property RangeBox As Object
            Get
                If HasValue("RangeBox") Then Return GetValue("RangeBox")
                Return SketchRange(Definition?.Sketch, Sheet)
            End Get
            Set(value As Object)
                SetValue("RangeBox", value)
            End Set
        End Property
    End Class

    Partial Public Class TitleBlockDefinition
        Inherits StubObject
    End Class

    ' A dimension's tolerance keeps the kind and the values it was last set to.
    Partial Public Class Tolerance
        Inherits StubObject
        Public Overridable Function SetToDefault(ParamArray args As Object()) As Object
            SetValue("ToleranceType", ToleranceTypeEnum.kDefaultTolerance)
            Return Nothing
        End Function
        Public Overridable Function SetToDeviation(ParamArray args As Object()) As Object
            SetValue("ToleranceType", ToleranceTypeEnum.kDeviationTolerance)
            Upper = args(0)
            Lower = args(1)
            Return Nothing
        End Function
        Public Overridable Function SetToFits(ParamArray args As Object()) As Object
            SetValue("ToleranceType", args(0))
            HoleTolerance = args(1)
            ShaftTolerance = args(2)
            Return Nothing
        End Function
        Public Overridable Function SetToSymmetric(ParamArray args As Object()) As Object
            SetValue("ToleranceType", ToleranceTypeEnum.kSymmetricTolerance)
            Upper = args(0)
            Lower = -CDbl(args(0))
            Return Nothing
        End Function
        Public Overridable Property HoleTolerance As Object
            Get
                Return GetValue("HoleTolerance")
            End Get
            Set(value As Object)
                SetValue("HoleTolerance", value)
            End Set
        End Property
        Public Overridable Property Lower As Object
            Get
                Return GetValue("Lower")
            End Get
            Set(value As Object)
                SetValue("Lower", value)
            End Set
        End Property
        Public Overridable Property ShaftTolerance As Object
            Get
                Return GetValue("ShaftTolerance")
            End Get
            Set(value As Object)
                SetValue("ShaftTolerance", value)
            End Set
        End Property
        Public Overridable Function ToleranceType(ParamArray args As Object()) As Object
            Return Invoke("ToleranceType", args)
        End Function
        Public Overridable Property Upper As Object
            Get
                Return GetValue("Upper")
            End Get
            Set(value As Object)
                SetValue("Upper", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The numbers here are the stub's own rather than Inventor's ToleranceTypeEnum values, so
    ''' compare only by member name.
    ''' </summary>
    Public Enum ToleranceTypeEnum
        kBasicTolerance = 1
        kDefaultTolerance = 2
        kDeviationTolerance = 3
        kLimitsFitsLinearTolerance = 4
        kLimitsFitsShowSizeTolerance = 5
        kLimitsFitsShowTolerance = 6
        kLimitsFitsStackedTolerance = 7
        kLimitsLinearTolerance = 8
        kLimitsStackedTolerance = 9
        kMaxTolerance = 10
        kMinTolerance = 11
        kReferenceTolerance = 12
        kSymmetricTolerance = 13
    End Enum

    Partial Public Class Torus
        Inherits StubObject
        Public Overridable Property AxisVector As UnitVector
            Get
                Return GetValue("AxisVector")
            End Get
            Set(value As UnitVector)
                SetValue("AxisVector", value)
            End Set
        End Property
        Public Overridable Property CenterPoint As Point
            Get
                Return GetValue("CenterPoint")
            End Get
            Set(value As Point)
                SetValue("CenterPoint", value)
            End Set
        End Property
        Public Overridable Property MajorRadius As Double
            Get
                Return GetValue("MajorRadius")
            End Get
            Set(value As Double)
                SetValue("MajorRadius", value)
            End Set
        End Property
        Public Overridable Property MinorRadius As Double
            Get
                Return GetValue("MinorRadius")
            End Get
            Set(value As Double)
                SetValue("MinorRadius", value)
            End Set
        End Property
    End Class

    Partial Public Class Transaction
        Inherits StubObject
    End Class

    Public Enum TransactionStateEnum
        kUncommittedState = 36865
        kDoneState = 36866
        kUndoneState = 36867
    End Enum

    Partial Public Class TransactionManager
        Inherits StubObject
    End Class

    Partial Public Class TransientBRep
        Inherits StubObject
    End Class

    Partial Public Class TransientGeometry
        Inherits StubObject
    End Class

    Partial Public Class TransientObjects
        Inherits StubObject
    End Class

    Partial Public Class TranslationContext
        Inherits StubObject
    End Class

    Partial Public Class TranslatorAddIn
        Inherits ApplicationAddIn
    End Class

    Partial Public Class TwoPointDistanceDimConstraint
        Inherits StubObject
        Public Overridable Property Parameter As Object
            Get
                Return GetValue("Parameter")
            End Get
            Set(value As Object)
                SetValue("Parameter", value)
            End Set
        End Property
    End Class

    Partial Public Class UnitVector
        Inherits StubObject
    End Class

    Partial Public Class UnitsOfMeasure
        Inherits StubObject
    End Class

    Public Enum UnitsTypeEnum
        kDatabaseLengthUnits = 1
        kDefaultDisplayLengthUnits = 2
        kMillimeterLengthUnits = 3
    End Enum

    Partial Public Class UserInputEvents
        Inherits StubObject
    End Class

    Partial Public Class UserParameters
        Inherits StubCollection
    End Class

    Partial Public Class Vector
        Inherits StubObject
    End Class

    Partial Public Class Vector2d
        Inherits StubObject
    End Class

    Partial Public Class Vertex
        Inherits StubObject
        Public Overridable Property Point As Object
            Get
                Return GetValue("Point")
            End Get
            Set(value As Object)
                SetValue("Point", value)
            End Set
        End Property
    End Class

    Partial Public Class VertexProxy
        Inherits Vertex
        Public Overridable Property Point As Object
            Get
                Return GetValue("Point")
            End Get
            Set(value As Object)
                SetValue("Point", value)
            End Set
        End Property
    End Class

    Partial Public Class View
        Inherits StubObject
        Public Overridable Function SetCurrentAsFront(ParamArray args As Object()) As Object
            Return Invoke("SetCurrentAsFront", args)
        End Function
        Public Overridable Function Fit(ParamArray args As Object()) As Object
            Return Invoke("Fit", args)
        End Function
        Public Overridable Function Update(ParamArray args As Object()) As Object
            Return Invoke("Update", args)
        End Function
        Public Overridable Function Camera(ParamArray args As Object()) As Object
            Return Invoke("Camera", args)
        End Function
        Public Overridable Property HWND As Integer
            Get
                Return GetValue("HWND")
            End Get
            Set(value As Integer)
                SetValue("HWND", value)
            End Set
        End Property
        Public Overridable Property Height As Object
            Get
                Return GetValue("Height")
            End Get
            Set(value As Object)
                SetValue("Height", value)
            End Set
        End Property
        Public Overridable Property Width As Object
            Get
                Return GetValue("Width")
            End Get
            Set(value As Object)
                SetValue("Width", value)
            End Set
        End Property
    End Class

    Public Enum ViewOrientationTypeEnum
        kArbitraryViewOrientation = 1
        kCurrentViewOrientation = 2
        kDefaultViewOrientation = 3
        kFlatPivotRightViewOrientation = 4
        kIsoTopRightViewOrientation = 5
    End Enum

    Partial Public Class VirtualComponentDefinition
        Inherits StubObject
        Public Overridable Property BOMStructure As Object
            Get
                Return GetValue("BOMStructure")
            End Get
            Set(value As Object)
                SetValue("BOMStructure", value)
            End Set
        End Property
    End Class

    Partial Public Class WorkPlane
        Inherits StubObject
        Public Overridable Property HealthStatus As Object
            Get
                Return GetValue("HealthStatus")
            End Get
            Set(value As Object)
                SetValue("HealthStatus", value)
            End Set
        End Property
    End Class

    Partial Public Class WorkPoint
        Inherits StubObject
        Public Overridable Property AttributeSets As Object
            Get
                Return GetValue("AttributeSets")
            End Get
            Set(value As Object)
                SetValue("AttributeSets", value)
            End Set
        End Property
    End Class

    Partial Public Class WorkPointProxy
        Inherits WorkPoint
        Public Overridable Property NativeObject As Object
            Get
                Return GetValue("NativeObject")
            End Get
            Set(value As Object)
                SetValue("NativeObject", value)
            End Set
        End Property
    End Class

    Partial Public Class WorkPoints
        Inherits StubCollection
    End Class

    Partial Public Class _Document
        Inherits StubObject
    End Class

    Public Enum ContainmentEnum
        kInsideContainment = 1
        kOutsideContainment = 2
        kOnContainment = 3
    End Enum

    Public Enum ValueTypeEnum
        kStringType = 1
    End Enum

    Partial Public Class ExtrudeFeature
        Inherits PartFeature
        Public Sub New()
            SetValue("Type", ObjectTypeEnum.kExtrudeFeatureObject)
        End Sub
        Public ReadOnly Property Definition As New ExtrudeDefinition(Me)
    End Class

    ' An extrusion's definition: the profile it was made from.
    Public Class ExtrudeDefinition
        Inherits StubObject
        Private ReadOnly _feature As ExtrudeFeature
        Friend Sub New(feature As ExtrudeFeature)
            _feature = feature
        End Sub
        Public Property Profile As Object
            Get
                Return _feature.GetValue("Profile")
            End Get
            Set(value As Object)
                _feature.SetValue("Profile", value)
            End Set
        End Property
    End Class

    Public Enum PartFeatureOperationEnum
        kCutOperation = 1
    End Enum


    ' ROBO CLEANER / ROBO END members (helper cleaner-end).
    Partial Public Class PartFeature
        Public Overridable Function Delete(ParamArray args As Object()) As Object
            Return Invoke("Delete", args)
        End Function
    End Class


    Partial Public Class AssemblyDocument
        Public Overridable Property FilePath As Object
            Get
                Return GetValue("FilePath")
            End Get
            Set(value As Object)
                SetValue("FilePath", value)
            End Set
        End Property
    End Class

    Partial Public Class Document
        Public Overridable Property BrowserPanes As Object
            Get
                Return GetValue("BrowserPanes")
            End Get
            Set(value As Object)
                SetValue("BrowserPanes", value)
            End Set
        End Property
    End Class

    Partial Public Class Application
    End Class

    Public Class SoftwareVersion
        ''' <summary>
        ''' Both values are fixed unless a test sets them, and they never depend on any installed
        ''' Inventor; in Inventor these properties are read-only and describe the running
        ''' application.
        ''' </summary>
        Public Property DisplayVersion As String = "2024"
        Public Property Major As Integer = 28
    End Class

    Public Enum FileFormatEnum
        kCSVFileFormat = 1
        kMicrosoftExcelFormat = 0
    End Enum
    Public Enum ExitTypeEnum
        kExitToParent = 1
    End Enum

End Namespace
