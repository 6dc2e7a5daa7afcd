' Stand-in for Autodesk Inventor's API: commands, buttons, the ribbon and interaction sessions,
' written from the add-in's calls. There is no screen: a host presses a button with Execute and gives
' what the user picks through CommandManager.PickAnswers, for a Pick and for a running interaction
' session alike; the host's message loop (UserInterfaceManager.DoEvents) hands them to the session.
Namespace Inventor

    Public Delegate Sub ButtonDefinitionSink_OnExecuteEventHandler(Context As NameValueMap)

    Public Enum ButtonDisplayEnum
        kDisplayTextInLearningMode = 0
    End Enum

    Partial Public Class CommandManager
        Inherits StubObject

        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
            ControlDefinitions = New ControlDefinitions()
            UserInputEvents = New UserInputEvents()
            ' Inventor's own commands the add-in runs by name. Each counts its runs; placing a
            ' component, closing the file, copying and pasting views and updating copied model iProperties act
            ' on the active document.
            For Each name In {"AppCancelCmd", "AppContextual_CancelCmd", "AppMeasureCmd",
                              "AppViewCubeHomeCmd", "AppZoomSelectedCmd", "AssemblyBonusTools_AlphaSortComponentsCmd",
                              "DrawingArrangeDimensionsCmd"}
                ControlDefinitions.Register(New ControlDefinition() With {.InternalName = name})
            Next
            ControlDefinitions.Register(New ControlDefinition() With {.InternalName = "AppFileCloseCmd", .Action = AddressOf CloseActive})
            ControlDefinitions.Register(New ControlDefinition() With {.InternalName = "AppCopyCmd", .Action = AddressOf CopySelectedViews})
            ControlDefinitions.Register(New ControlDefinition() With {.InternalName = "AppPasteCmd", .Action = AddressOf PasteViews})
            ' Return to the top: there is somewhere to return from only while a component is edited.
            ControlDefinitions.Register(New ControlDefinition() With {.InternalName = "AppReturnTopCmd", .Action = AddressOf ReturnToTop,
                .EnabledWhen = Function() _app.ActiveDocument IsNot Nothing AndAlso _app.ActiveEditDocument IsNot _app.ActiveDocument})
            ControlDefinitions.Register(New ControlDefinition() With {.InternalName = "AssemblyPlaceComponentCmd", .Action = AddressOf PlacePostedFile})
            ControlDefinitions.Register(New ControlDefinition() With {.InternalName = "UpdateCopiedModeliPropertiesCmd", .Action = AddressOf UpdateCopiedModelProperties})
        End Sub

        Public ReadOnly Property ControlDefinitions As ControlDefinitions
        Public ReadOnly Property UserInputEvents As UserInputEvents

        ' What a user would pick, in order; an empty queue answers like ESC.
        Public ReadOnly Property PickAnswers As New Queue(Of Object)

        Public Function Pick(filter As SelectionFilterEnum, prompt As String) As Object
            Return If(PickAnswers.Count > 0, PickAnswers.Dequeue(), Nothing)
        End Function

        Public Function CreateInteractionEvents() As InteractionEvents
            Return New InteractionEvents() With {.Manager = Me}
        End Function

        ' The session started last and still running: the one the user's picks go to.
        Friend RunningInteraction As InteractionEvents

        ' The file name waits for the next command that takes one.
        Public Sub PostPrivateEvent(eventType As PrivateEventTypeEnum, data As Object)
            _postedFileName = CStr(data)
        End Sub
        Private _postedFileName As String

        Private Sub ReturnToTop()
            _app.ActiveEditDocument = _app.ActiveDocument
        End Sub

        Private Sub CloseActive()
            Dim doc = TryCast(_app.ActiveDocument, Document)
            If doc IsNot Nothing Then doc.Close()
        End Sub

        ' Copy takes the selected views of the active drawing's active sheet; paste puts copies of them
        ' on the active sheet of the active drawing (a view's parent stays its parent among them).
        Private Sub CopySelectedViews()
            Dim drawing = TryCast(_app.ActiveDocument, DrawingDocument)
            If drawing Is Nothing Then Return
            _copiedViews = drawing.SelectSet.Cast(Of Object)().OfType(Of DrawingView)().Where(Function(v) v.Sheet Is drawing.ActiveSheet).ToList()
        End Sub
        Private _copiedViews As New List(Of DrawingView)

        Private Sub PasteViews()
            Dim drawing = TryCast(_app.ActiveDocument, DrawingDocument)
            If drawing Is Nothing Then Return
            Dim copies As New Dictionary(Of DrawingView, DrawingView)
            For Each v In _copiedViews
                copies(v) = v.CopyTo(drawing.ActiveSheet)
            Next
            For Each kv In copies
                If kv.Key.ParentView IsNot Nothing AndAlso copies.ContainsKey(kv.Key.ParentView) Then kv.Value.ParentView = copies(kv.Key.ParentView)
            Next
        End Sub

        ' The posted file goes into the active assembly at the origin.
        Private Sub PlacePostedFile()
            Dim fileName = _postedFileName
            _postedFileName = Nothing
            Dim asm = TryCast(_app.ActiveEditDocument, AssemblyDocument)
            If asm Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Return
            asm.ComponentDefinition.Occurrences.Add(fileName, New Matrix())
        End Sub

        ' The active drawing's custom iProperties that its model has too take the model's values
        ' (the model is the one its first sheet's first view shows).
        Private Sub UpdateCopiedModelProperties()
            Dim drawing = TryCast(_app.ActiveDocument, DrawingDocument)
            If drawing Is Nothing OrElse drawing.Sheets.Count = 0 OrElse drawing.Sheets(1).DrawingViews.Count = 0 Then Return
            Dim model = drawing.Sheets(1).DrawingViews(1).ReferencedDocument
            If model Is Nothing Then Return
            Dim own = drawing.PropertySets("Inventor User Defined Properties")
            For Each p As [Property] In model.PropertySets("Inventor User Defined Properties")
                Dim copied = own.Cast(Of [Property])().FirstOrDefault(Function(x) String.Equals(x.Name, p.Name, StringComparison.OrdinalIgnoreCase))
                If copied IsNot Nothing AndAlso Not Equals(copied.Value, p.Value) Then copied.Value = p.Value
            Next
        End Sub
    End Class

    Public Class ControlDefinitions
        Inherits StubCollection

        ' By internal name; an unknown name throws.
        Default Public Shadows ReadOnly Property Item(index As Object) As ControlDefinition
            Get
                Return DirectCast(MyBase.Item(index), ControlDefinition)
            End Get
        End Property

        Friend Sub Register(def As ControlDefinition)
            Items.Add(def)
        End Sub

        Public Function AddButtonDefinition(displayName As String, internalName As String, classification As CommandTypesEnum,
                                            Optional clientId As Object = Nothing, Optional descriptionText As String = "",
                                            Optional toolTipText As String = "", Optional standardIcon As Object = Nothing,
                                            Optional largeIcon As Object = Nothing,
                                            Optional buttonDisplay As ButtonDisplayEnum = ButtonDisplayEnum.kDisplayTextInLearningMode) As ButtonDefinition
            If Items.Cast(Of ControlDefinition)().Any(Function(d) String.Equals(d.InternalName, internalName, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("A control definition named " & internalName & " exists already.")
            End If
            Dim b As New ButtonDefinition() With {.InternalName = internalName, .DisplayName = displayName,
                .DescriptionText = descriptionText, .ToolTipText = toolTipText, .StandardIcon = standardIcon, .LargeIcon = largeIcon}
            Items.Add(b)
            Return b
        End Function
    End Class

    Partial Public Class ControlDefinition
        Public Property InternalName As String = ""
        Public Property DisplayName As String = ""
        Public Property DescriptionText As String = ""
        Public Property ToolTipText As String = ""
        Public Property ExecutionCount As Integer
        Friend Action As Action
        Friend EnabledWhen As Func(Of Boolean)

        ' A command of Inventor's own may be enabled only in some states.
        Public Property Enabled As Boolean
            Get
                Return If(EnabledWhen Is Nothing, _enabled, EnabledWhen())
            End Get
            Set(value As Boolean)
                _enabled = value
            End Set
        End Property
        Private _enabled As Boolean = True

        Public Sub Execute()
            Execute2(True)
        End Sub

        Public Overridable Sub Execute2(synchronous As Boolean)
            If Not Enabled Then Return
            ExecutionCount += 1
            If Action IsNot Nothing Then Action()
        End Sub
    End Class

    Partial Public Class ButtonDefinition
        Public Event OnExecute As ButtonDefinitionSink_OnExecuteEventHandler
        Public Property Pressed As Boolean
        Public Property StandardIcon As Object
        Public Property LargeIcon As Object

        ' A press of the button: its handlers run with an empty context.
        Public Overrides Sub Execute2(synchronous As Boolean)
            MyBase.Execute2(synchronous)
            If Enabled Then RaiseEvent OnExecute(New NameValueMap())
        End Sub
    End Class

    Public Class UserInterfaceManager
        Inherits StubObject

        Private ReadOnly _app As Application

        Public Sub New(app As Application)
            _app = app
            Ribbons = New Ribbons()
            For Each name In {"ZeroDoc", "Part", "Assembly", "Drawing"}
                Ribbons.AddItem(New Ribbon() With {.InternalName = name})
            Next
        End Sub

        Public ReadOnly Property Ribbons As Ribbons

        ' WinForms windows and timers of the add-in get their messages handled; then the running
        ' interaction session gets the user's next answer, if one is waiting: Nothing is Esc (the
        ' session stops), anything else is picked.
        Public Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
            Dim commands = _app.CommandManager
            Dim session = commands.RunningInteraction
            If session Is Nothing OrElse Not session.Running OrElse commands.PickAnswers.Count = 0 Then Return
            Dim answer = commands.PickAnswers.Dequeue()
            If answer Is Nothing Then
                session.Stop()
            Else
                session.SelectEvents.RaiseSelect(New ObjectsEnumerator({answer}), Nothing, Nothing)
            End If
        End Sub
    End Class

    Public Class Ribbons
        Inherits StubCollection
        Default Public Shadows ReadOnly Property Item(index As Object) As Ribbon
            Get
                Return DirectCast(MyBase.Item(index), Ribbon)
            End Get
        End Property
    End Class

    Partial Public Class Ribbon
        Public Property InternalName As String = ""
        Public ReadOnly Property RibbonTabs As New RibbonTabs()
    End Class

    ' Items of the ribbon are added after the one named as target (or before it), else at the end.
    Friend Module RibbonPlacement
        Friend Sub Place(items As List(Of Object), item As Object, targetInternalName As String, insertBefore As Boolean)
            Dim at = -1
            If Not String.IsNullOrEmpty(targetInternalName) Then
                at = items.FindIndex(Function(o) String.Equals(CStr(CallByName(o, "InternalName", CallType.Get)), targetInternalName, StringComparison.OrdinalIgnoreCase))
            End If
            If at < 0 Then
                If insertBefore Then items.Insert(0, item) Else items.Add(item)
            Else
                items.Insert(If(insertBefore, at, at + 1), item)
            End If
        End Sub
    End Module

    Public Class RibbonTabs
        Inherits StubCollection
        Default Public Shadows ReadOnly Property Item(index As Object) As RibbonTab
            Get
                Return DirectCast(MyBase.Item(index), RibbonTab)
            End Get
        End Property

        Public Function Add(displayName As String, internalName As String, clientId As String, Optional targetTabInternalName As String = "",
                            Optional insertBeforeTargetTab As Boolean = False, Optional contextual As Boolean = False) As RibbonTab
            Dim t As New RibbonTab() With {.DisplayName = displayName, .InternalName = internalName, .ClientId = clientId}
            Place(Items, t, targetTabInternalName, insertBeforeTargetTab)
            Return t
        End Function
    End Class

    Partial Public Class RibbonTab
        Public Property DisplayName As String = ""
        Public Property InternalName As String = ""
        Public Property ClientId As String = ""
        Public ReadOnly Property RibbonPanels As New RibbonPanels()
    End Class

    Public Class RibbonPanels
        Inherits StubCollection
        Default Public Shadows ReadOnly Property Item(index As Object) As RibbonPanel
            Get
                Return DirectCast(MyBase.Item(index), RibbonPanel)
            End Get
        End Property

        Public Function Add(displayName As String, internalName As String, clientId As String, Optional targetPanelInternalName As String = "",
                            Optional insertBeforeTargetPanel As Boolean = False) As RibbonPanel
            Dim p As New RibbonPanel() With {.DisplayName = displayName, .InternalName = internalName, .ClientId = clientId}
            Place(Items, p, targetPanelInternalName, insertBeforeTargetPanel)
            Return p
        End Function
    End Class

    Partial Public Class RibbonPanel
        Public Property DisplayName As String = ""
        Public Property InternalName As String = ""
        Public Property ClientId As String = ""
        Public ReadOnly Property CommandControls As New CommandControls()
    End Class

    Public Class CommandControls
        Inherits StubCollection
        Default Public Shadows ReadOnly Property Item(index As Object) As CommandControl
            Get
                Return DirectCast(MyBase.Item(index), CommandControl)
            End Get
        End Property

        Public Function AddButton(buttonDefinition As ButtonDefinition, Optional useLargeIcon As Boolean = False, Optional showText As Boolean = True,
                                  Optional targetControlInternalName As String = "", Optional insertBeforeTargetControl As Boolean = False) As CommandControl
            Dim c As New CommandControl() With {.ControlDefinition = buttonDefinition, .InternalName = buttonDefinition.InternalName,
                .UseLargeIcon = useLargeIcon, .ShowText = showText}
            Place(Items, c, targetControlInternalName, insertBeforeTargetControl)
            Return c
        End Function
    End Class

    Partial Public Class CommandControl
        Public Property InternalName As String = ""
        Public Property Visible As Boolean = True
        Public Property ControlDefinition As ControlDefinition
        Public Property UseLargeIcon As Boolean
        Public Property ShowText As Boolean
    End Class

    ' A selection session: Start runs it (the application's running session from then on), Stop ends
    ' it and raises OnTerminate.
    Partial Public Class InteractionEvents
        Public Sub New()
            SelectEvents = New SelectEvents()
            KeyboardEvents = New KeyboardEvents()
        End Sub

        Public Property SelectEvents As SelectEvents
        Public Property KeyboardEvents As KeyboardEvents
        Public Property InteractionDisabled As Boolean
        Public Property StatusBarText As String = ""
        Public Property Running As Boolean
        Friend Manager As CommandManager

        Public Sub Start()
            Running = True
            If Manager IsNot Nothing Then Manager.RunningInteraction = Me
        End Sub

        Public Sub [Stop]()
            If Not Running Then Return
            Running = False
            If Manager IsNot Nothing AndAlso Manager.RunningInteraction Is Me Then Manager.RunningInteraction = Nothing
            RaiseTerminate()
        End Sub
    End Class
End Namespace
