' Stand-in for Autodesk Inventor's API: the events the add-in subscribes to, and a way for a host
' or a test to raise them.
Namespace Inventor
    ''' <summary>
    ''' Each Raise method fires its event to every subscribed handler and fills in what the caller
    ''' leaves out: RaiseSelect reports a graphics-window selection with no view position, and
    ''' RaiseTerminateCommand passes an empty context.
    ''' </summary>
    Public Delegate Sub KeyboardEventsSink_OnKeyPressEventHandler(KeyASCII As Integer)
    Public Delegate Sub SelectEventsSink_OnSelectEventHandler(JustSelectedEntities As ObjectsEnumerator, SelectionDevice As SelectionDeviceEnum, ModelPosition As Point, ViewPosition As Point2d, View As View)
    Public Delegate Sub SelectEventsSink_OnPreSelectEventHandler(ByRef PreSelectEntity As Object, ByRef DoHighlight As Boolean, ByRef MorePreSelectEntities As ObjectCollection, SelectionDevice As SelectionDeviceEnum, ModelPosition As Point, ViewPosition As Point2d, View As View)
    Public Delegate Sub InteractionEventsSink_OnTerminateEventHandler()

    Partial Public Class KeyboardEvents
        Public Event OnKeyPress As KeyboardEventsSink_OnKeyPressEventHandler
        Public Sub RaiseKeyPress(keyAscii As Integer)
            RaiseEvent OnKeyPress(keyAscii)
        End Sub
    End Class

    Partial Public Class SelectEvents
        Public Event OnSelect As SelectEventsSink_OnSelectEventHandler
        Public Event OnPreSelect As SelectEventsSink_OnPreSelectEventHandler
        Public Sub RaiseSelect(entities As ObjectsEnumerator, modelPosition As Point, view As View)
            RaiseEvent OnSelect(entities, SelectionDeviceEnum.kGraphicsWindowSelection, modelPosition, Nothing, view)
        End Sub
    End Class

    Public Delegate Sub UserInputEventsSink_OnTerminateCommandEventHandler(CommandName As String, Context As NameValueMap)

    Partial Public Class UserInputEvents
        Public Event OnTerminateCommand As UserInputEventsSink_OnTerminateCommandEventHandler
        Public Sub RaiseTerminateCommand(commandName As String)
            RaiseEvent OnTerminateCommand(commandName, New NameValueMap())
        End Sub
    End Class

    Partial Public Class InteractionEvents
        Public Event OnTerminate As InteractionEventsSink_OnTerminateEventHandler
        Public Sub RaiseTerminate()
            RaiseEvent OnTerminate()
        End Sub
    End Class
End Namespace
