' One editable line of the limits grid, with its group, caption, unit, inclusive range, hint and
' the policy keys it writes. The value is kept as text so the grid accepts any input and parsing
' happens on OK; only ValueText raises change notifications.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq

Namespace EVTAVO

    Public Class RoboHoleLimitUiRow
        Implements INotifyPropertyChanged

        Private _valueText As String = "" ' string to dla DataGrida. Łatwo sterować i nie wywala się na przecinku.

        Public Property GroupName As String = ""
        Public Property Caption As String = ""
        Public Property UnitText As String = ""
        Public Property MinValue As Double = 0.0
        Public Property MaxValue As Double = 0.0
        Public Property Description As String = ""
        Public Property PolicyKeys As List(Of String) = New List(Of String)()

        Public Property ValueText As String
            Get
                Return _valueText
            End Get
            Set(value As String)
                ' Returning early on an equal value keeps the event from firing when nothing
                ' changed.
                If _valueText = value Then Exit Property
                _valueText = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValueText)))
            End Set
        End Property

        Public ReadOnly Property AllowedText As String
            Get
                ' Used in the range error message, e.g. limits 0.1 and 10 give "0.1 - 10".
                Return MinValue.ToString("0.###", CultureInfo.InvariantCulture) & " - " & MaxValue.ToString("0.###", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property SharedText As String
            Get
                ' "wspólne" marks a row feeding more than one key, such as the three-key screw
                ' depth row; single-key rows show "proste".
                If PolicyKeys IsNot Nothing AndAlso PolicyKeys.Count > 1 Then
                    Return "wspólne"
                End If
                Return "proste"
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    End Class

End Namespace
