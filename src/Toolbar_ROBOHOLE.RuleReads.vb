Imports Inventor

Partial Public Class Toolbar_ROBOHOLE

#Region "RULE_READS"

    ' What ThisRule_ROBOHOLE reads from the toolbar when it builds a request.

    Friend ReadOnly Property SelectedPattern As RoboHolePattern
        Get
            Return _selectedPattern
        End Get
    End Property

    Friend ReadOnly Property SelectedFasolkaText As String
        Get
            Return SafeSelectedComboText(_comboBoxFasolka)
        End Get
    End Property

    Friend ReadOnly Property SelectedFasolkaKlucz As Boolean
        Get
            Return FasolkaKlucz
        End Get
    End Property

    Friend ReadOnly Property MakeThreadFromRanges As Boolean
        Get
            ' A missing checkbox and an unchecked one both read as False.
            Return _checkboxMakeThreadFromRanges IsNot Nothing AndAlso CBool(_checkboxMakeThreadFromRanges.Checked)
        End Get
    End Property

    ''' <summary>
    ''' The slot width chosen in the toolbar, in mm: the combo's, or with INNA the one typed in the
    ''' editor (which holds cm).
    ''' </summary>
    Friend ReadOnly Property SlotWidthMm As Double
        Get
            Dim chosen = SafeSelectedComboText(_comboBoxSlotWidth)
            ' Any combo text other than INNA is parsed with Val, which reads leading digits and
            ' stops at the first non-numeric character, so "8 mm" gives 8 and text with no leading
            ' digits gives 0.
            If chosen <> "" AndAlso chosen <> "INNA" Then Return Val(chosen)
            ' With INNA or nothing chosen, a missing editor gives width 0.
            If _valueEditorCustomWidth Is Nothing Then Return 0.0
            ' The editor value is in cm, so 0.6 gives 6 mm.
            Return CDbl(_valueEditorCustomWidth.Value) * 10.0
        End Get
    End Property

    Friend ReadOnly Property WzAutoPitch As Boolean
        Get
            Return _checkboxWzAutoPitch IsNot Nothing AndAlso CBool(_checkboxWzAutoPitch.Checked)
        End Get
    End Property

    Friend ReadOnly Property WzFitMounting As Boolean
        Get
            Return _checkboxWzFitMounting IsNot Nothing AndAlso CBool(_checkboxWzFitMounting.Checked)
        End Get
    End Property

    Friend ReadOnly Property UseJoinThreadInsert As Boolean
        Get
            ' The thread insert is used only when the current connection supports it and the
            ' toolbar option is on. An unsupported connection reads False whatever the option
            ' says.
            Return IsToolbarThreadInsertSupportedConnection() AndAlso WzUseThreadInsert
        End Get
    End Property

    Friend ReadOnly Property UseJoinRegulation As Boolean
        Get
            ' Regulation is gated the same way: the connection must support it and the option must
            ' be on.
            Return IsToolbarRegulationSupportedConnection() AndAlso WzUseRegulation
        End Get
    End Property

    Friend ReadOnly Property SelectedJoinNutWasherBindingDisplayName As String
        Get
            Return SelectedBindingText(_comboBoxJoinNutWasherBinding)
        End Get
    End Property

    Friend ReadOnly Property SelectedJoinSpacerMaterialName As String
        Get
            Return SafeSelectedComboText(_comboBoxJoinSpacerMaterial)
        End Get
    End Property

#End Region

End Class
