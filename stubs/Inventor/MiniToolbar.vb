' Stand-in for Autodesk Inventor's API: the in-canvas mini toolbar (Apply/Cancel buttons and check
' boxes), written from the add-in's calls. There is no screen: a host or a test presses its buttons with
' ClickApply/ClickCancel and toggles a check box with Click.
Namespace Inventor

    Public Delegate Sub MiniToolbarSink_OnApplyEventHandler()
    Public Delegate Sub MiniToolbarSink_OnCancelEventHandler()
    Public Delegate Sub MiniToolbarCheckBoxSink_OnClickEventHandler()

    Partial Public Class CommandManager
        Public Function CreateMiniToolbar() As MiniToolbar
            Return New MiniToolbar()
        End Function
    End Class

    Partial Public Class MiniToolbar
        Public ReadOnly Property Controls As New MiniToolbarControls()
        Public Property ShowOK As Boolean = True
        Public Property ShowApply As Boolean
        Public Property ShowCancel As Boolean = True
        Public Property Visible As Boolean
        Public Property Deleted As Boolean

        Public Event OnApply As MiniToolbarSink_OnApplyEventHandler
        Public Event OnCancel As MiniToolbarSink_OnCancelEventHandler

        Public Sub Delete()
            Visible = False
            Deleted = True
        End Sub

        Public Sub ClickApply()
            RaiseEvent OnApply()
        End Sub

        Public Sub ClickCancel()
            RaiseEvent OnCancel()
        End Sub
    End Class

    Partial Public Class MiniToolbarControls
        Inherits StubCollection

        Public Function AddCheckBox(internalName As String, displayName As String, toolTipText As String, checked As Boolean,
                                    Optional standardIcon As Object = Nothing, Optional largeIcon As Object = Nothing) As MiniToolbarCheckBox
            Dim box As New MiniToolbarCheckBox() With {.Checked = checked}
            box.SetValue("InternalName", internalName)
            box.SetValue("DisplayName", displayName)
            box.SetValue("ToolTipText", toolTipText)
            Items.Add(box)
            Return box
        End Function
    End Class

    Partial Public Class MiniToolbarCheckBox
        Public Event OnClick As MiniToolbarCheckBoxSink_OnClickEventHandler

        ' The user toggles the box.
        Public Sub Click()
            Checked = Not CBool(If(Checked, False))
            RaiseEvent OnClick()
        End Sub
    End Class
End Namespace
