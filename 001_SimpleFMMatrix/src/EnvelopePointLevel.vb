' Provides a thumb whose vertical drags set a level Value from 0 to 1, mirrored into two star
' GridLengths a template can use to size rows. Validation rejects values that are outside 0 to 1
' or not finite, and the change callback rewrites UpperLength and LowerLength on each change of
' Value. Drags are measured from the Value saved at DragStarted and scaled by the thumb's own
' height.
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Controls the level of Envelope Point Maximum is 1.
''' </summary>
Public Class EnvelopePointLevel : Inherits Thumb

    ''' <summary>
    ''' Defaults of 1* over 0* match the default Value of 0; the change callback does not run for a
    ''' default, so these must stay in step with it.
    ''' </summary>
    Public Shared ReadOnly UpperLengthProperty As DependencyProperty = DependencyProperty.Register( _
     "UpperLength", GetType(GridLength), GetType(EnvelopePointLevel), New FrameworkPropertyMetadata(New GridLength(1.0, GridUnitType.Star)))
    ''' <summary>Upper Length.</summary>
    Public Property UpperLength As GridLength
        Get
            Return GetValue(UpperLengthProperty)
        End Get
        Set(value As GridLength)
            SetValue(UpperLengthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LowerLengthProperty As DependencyProperty = DependencyProperty.Register( _
      "LowerLength", GetType(GridLength), GetType(EnvelopePointLevel), New FrameworkPropertyMetadata(New GridLength(0.0, GridUnitType.Star)))
    ''' <summary>Lower Length.</summary>
    Public Property LowerLength As GridLength
        Get
            Return GetValue(LowerLengthProperty)
        End Get
        Set(value As GridLength)
            SetValue(LowerLengthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register( _
        "Value", GetType(Double), GetType(EnvelopePointLevel), New FrameworkPropertyMetadata(0.0, Sub(d, e) CType(d, EnvelopePointLevel).OnValueChanged(CDbl(e.OldValue), CDbl(e.NewValue))), Function(o) TypeOf o Is Double AndAlso ValidateValue(CDbl(o)))
    ''' <summary>获取或设置一个值，表示包络点的电平。(0 to 1)</summary>
    <Category("FMMatrix")>
    Public Property Value As Double
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returning False makes WPF reject the assignment with an ArgumentException instead of storing
    ''' the value.
    ''' </summary>
    Private Shared Function ValidateValue(ByVal d As Double) As Boolean
        Return Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d) AndAlso d >= 0.0 AndAlso d <= 1.0
    End Function

    ''' <summary>
    ''' Example: Value 0.25 gives Upper 0.75* and Lower 0.25*, so the lower row takes a quarter of
    ''' the height. An override that skips this base call leaves the lengths unchanged.
    ''' </summary>
    Protected Overridable Sub OnValueChanged(ByVal oldValue As Double, ByVal newValue As Double)
        UpperLength = New GridLength(1.0 - newValue, GridUnitType.Star)
        LowerLength = New GridLength(newValue, GridUnitType.Star)
    End Sub

    Private origValue As Double
    Sub New()
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(EnvelopePointLevel), New FrameworkPropertyMetadata(GetType(EnvelopePointLevel)))
    End Sub

    Private Sub EnvelopePointLevel_DragStarted(ByVal sender As Object, ByVal e As DragStartedEventArgs) Handles Me.DragStarted
        Me.origValue = Me.Value
    End Sub

    Private Sub EnvelopePointLevel_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles Me.DragDelta
        ' Negated because screen Y grows downward, so dragging up raises the level; dividing by
        ' ActualHeight makes a drag across the full height move Value by 1. Example: height 200,
        ' dragged 50 pixels up from 0.4 gives 0.65. The clamps keep the value inside what
        ' ValidateValue accepts.
        Dim TmpValue As Double = -e.VerticalChange / Me.ActualHeight + Me.origValue
        If TmpValue < 0 Then TmpValue = 0
        If TmpValue > 1 Then TmpValue = 1
        Me.Value = TmpValue
    End Sub
End Class
