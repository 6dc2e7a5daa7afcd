' Stand-in for Autodesk Inventor's API: the mini toolbar's buttons, combo boxes, dropdowns, labels,
' separators and value editors that ROBO HOLE's toolbar builds, written from the add-in's calls. There
' is no screen: a host or a test fires a control's event with Click / SelectItem / Change.
Namespace Inventor

    Public Delegate Sub MiniToolbarButtonSink_OnClickEventHandler()
    Public Delegate Sub MiniToolbarComboBoxSink_OnSelectEventHandler(ListItem As MiniToolbarListItem)
    Public Delegate Sub MiniToolbarDropdownSink_OnSelectEventHandler(ListItem As MiniToolbarListItem)
    Public Delegate Sub MiniToolbarValueEditorSink_OnChangeEventHandler()

    Public Enum ValueUnitsTypeEnum
        kLengthUnits = 0
    End Enum

    Partial Public Class MiniToolbarControls
        Private Function Place(Of T As MiniToolbarControl)(control As T, internalName As String, displayName As String, toolTipText As String) As T
            control.SetValue("InternalName", internalName)
            control.SetValue("DisplayName", displayName)
            control.SetValue("ToolTipText", toolTipText)
            control.Visible = True
            Items.Add(control)
            Return control
        End Function

        Public Function AddButton(internalName As String, displayName As String, toolTipText As String,
                                  Optional standardIcon As Object = Nothing, Optional largeIcon As Object = Nothing) As MiniToolbarButton
            ' The standardIcon and largeIcon arguments are ignored in this stub, as in AddLabel
            ' and AddValueEditor, while Inventor shows the given icon on the control.
            Return Place(New MiniToolbarButton(), internalName, displayName, toolTipText)
        End Function

        Public Function AddComboBox(internalName As String, Optional showIcon As Boolean = False, Optional showText As Boolean = True,
                                    Optional width As Integer = 0) As MiniToolbarComboBox
            ' The showIcon, showText and width arguments are ignored in this stub, where Inventor
            ' lays the combo box out by them.
            Return Place(New MiniToolbarComboBox(), internalName, "", "")
        End Function

        Public Function AddDropdown(internalName As String, Optional showIcon As Boolean = True, Optional showText As Boolean = False,
                                    Optional hasMRUBehavior As Boolean = True, Optional isSplitButton As Boolean = False) As MiniToolbarDropdown
            ' The showIcon, showText, hasMRUBehavior and isSplitButton arguments are ignored in
            ' this stub, while in Inventor they set how the dropdown shows and behaves.
            Return Place(New MiniToolbarDropdown(), internalName, "", "")
        End Function

        Public Function AddLabel(internalName As String, displayName As String, toolTipText As String,
                                 Optional standardIcon As Object = Nothing, Optional largeIcon As Object = Nothing) As MiniToolbarControl
            Return Place(New MiniToolbarControl(), internalName, displayName, toolTipText)
        End Function

        ''' <summary>
        ''' A separator and a new line are both a plain, unnamed control in this stub, so nothing
        ''' tells them apart, while Inventor draws a divider for the one and starts a new row of
        ''' controls for the other.
        ''' </summary>
        Public Function AddSeparator() As MiniToolbarControl
            Return Place(New MiniToolbarControl(), "", "", "")
        End Function

        Public Function AddNewLine() As MiniToolbarControl
            Return Place(New MiniToolbarControl(), "", "", "")
        End Function

        Public Function AddValueEditor(internalName As String, toolTipText As String, unitsType As ValueUnitsTypeEnum, expression As String,
                                       Optional displayName As String = "", Optional width As Integer = 0,
                                       Optional standardIcon As Object = Nothing, Optional largeIcon As Object = Nothing) As MiniToolbarValueEditor
            ' The unitsType argument is not used in this stub: the expression is always read as a
            ' length (see Expression), while Inventor reads it in the units type given.
            Dim editor = Place(New MiniToolbarValueEditor(), internalName, displayName, toolTipText)
            editor.Expression = expression
            Return editor
        End Function
    End Class

    Public Class MiniToolbarListItem
        Inherits StubObject
        Public Property Text As String
        Public Property ToolTipText As String
        Public Property InternalName As String
        Public Property Index As Integer
    End Class

    Partial Public Class MiniToolbarButton
        Inherits MiniToolbarControl
        Public Property Pressed As Boolean
        Public Event OnClick As MiniToolbarButtonSink_OnClickEventHandler

        Public Sub Click()
            RaiseEvent OnClick()
        End Sub
    End Class

    Partial Public Class MiniToolbarComboBox
        Private ReadOnly _items As New List(Of MiniToolbarListItem)()
        Private _selectedIndex As Integer
        Public Event OnSelect As MiniToolbarComboBoxSink_OnSelectEventHandler

        Public Function AddItem(text As String, toolTipText As String, Optional internalName As String = "") As MiniToolbarListItem
            Dim item As New MiniToolbarListItem() With {.Text = text, .ToolTipText = toolTipText, .InternalName = internalName, .Index = _items.Count + 1}
            _items.Add(item)
            Return item
        End Function

        Public Sub Clear()
            _items.Clear()
            _selectedIndex = 0
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(index As Integer) As MiniToolbarListItem
            Return _items(index - 1)
        End Function

        ' 1-based; 0 while nothing is selected.
        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                If value < 1 OrElse value > _items.Count Then Throw New ArgumentOutOfRangeException(NameOf(value))
                _selectedIndex = value
            End Set
        End Property

        Public ReadOnly Property SelectedItem As MiniToolbarListItem
            Get
                Return If(_selectedIndex >= 1, _items(_selectedIndex - 1), Nothing)
            End Get
        End Property

        ' The user picks an item.
        Public Sub SelectItem(index As Integer)
            SelectedIndex = index
            RaiseEvent OnSelect(TryCast(SelectedItem, MiniToolbarListItem))
        End Sub
    End Class

    Partial Public Class MiniToolbarDropdown
        Inherits MiniToolbarControl
        Private ReadOnly _items As New List(Of MiniToolbarListItem)()
        Public Property SelectedItem As MiniToolbarListItem
        Public Event OnSelect As MiniToolbarDropdownSink_OnSelectEventHandler

        Public Function AddItem(text As String, toolTipText As String, Optional internalName As String = "") As MiniToolbarListItem
            Dim item As New MiniToolbarListItem() With {.Text = text, .ToolTipText = toolTipText, .InternalName = internalName, .Index = _items.Count + 1}
            _items.Add(item)
            Return item
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ' The user picks an item.
        Public Sub SelectItem(index As Integer)
            SelectedItem = _items(index - 1)
            RaiseEvent OnSelect(SelectedItem)
        End Sub
    End Class

    Partial Public Class MiniToolbarValueEditor
        Private _expression As String

        ' The expression typed (kept as typed), and its length in database units (cm) as Value; a bare
        ' number is in mm. An expression that is no length leaves Value as it was.
        Public Property Expression As String
            Get
                Return _expression
            End Get
            Set(value As String)
                Try
                    Me.Value = New UnitsOfMeasure().GetValueFromExpression(value, UnitsTypeEnum.kDefaultDisplayLengthUnits)
                Catch ex As FormatException
                End Try
                _expression = value
            End Set
        End Property
        Public Event OnChange As MiniToolbarValueEditorSink_OnChangeEventHandler

        ' The user types a new expression.
        Public Sub Change(newExpression As String)
            Expression = newExpression
            RaiseEvent OnChange()
        End Sub
    End Class
End Namespace
