' Turns horizontal mouse drags into a duration Value held between 1/512 and 10, with HZoom setting
' how many pixels make one unit. DragStarted records the starting Value and the pointer's screen
' X, and DragDelta reads the pointer's screen X again, divides the distance by 2 ^ HZoom and adds
' it to the recorded Value.
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

''' <summary>Controls the length of Envelope Phase Maximum is 10 minutes.</summary>
Public Class EnvelopePhaseDuration
    Inherits Thumb


    ''' <summary>
    ''' Lower clamp of 1/512 (about 0.00195), which keeps a dragged duration above zero.
    ''' </summary>
    Private Const MinDuration As Double = 1 / 2 ^ 9

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register( _
        "Value", GetType(Double), GetType(EnvelopePhaseDuration), New FrameworkPropertyMetadata(1.0))
    ''' <summary>Controls the length of Envelope Phase Maximum is 10 minutes.</summary>
    <Category("FMMatrix")>
    Public Property Value() As Double
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property


    Public Shared ReadOnly HZoomProperty As DependencyProperty = DependencyProperty.Register( _
        "HZoom", GetType(Double), GetType(EnvelopePhaseDuration), New FrameworkPropertyMetadata(1.0))
    ''' <summary>获取或设置一个值，表示标尺放大级别。(1 to log2(MinValue)-1)</summary>
    <Category("FMMatrix")>
    Public Property HZoom() As Double
        Get
            Return GetValue(HZoomProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(HZoomProperty, value)
        End Set
    End Property

    Private origValue As Double
    Private origX As Double

    Sub New()
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(EnvelopePhaseDuration), New FrameworkPropertyMetadata(GetType(EnvelopePhaseDuration)))
    End Sub

    Private Sub EnvelopePhaseDuration_DragStarted(ByVal sender As Object, ByVal e As DragStartedEventArgs) Handles Me.DragStarted
        Me.origValue = Me.Value
        ' Screen coordinates give a reference point that does not shift if the thumb moves or
        ' resizes while Value changes during the drag.
        Me.origX = Me.PointToScreen(Mouse.GetPosition(Me)).X
    End Sub

    Private Sub EnvelopePhaseDuration_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles Me.DragDelta
        Dim CurrentX As Double = Me.PointToScreen(Mouse.GetPosition(Me)).X
        ' Example: HZoom 8 means 256 pixels per unit, so dragging 128 pixels right from Value 1
        ' gives 1.5; dragging 300 pixels left gives a negative result, clamped to 1/512.
        Dim TmpValue As Double = (CurrentX - Me.origX) / (2 ^ Me.HZoom) + Me.origValue
        If TmpValue < MinDuration Then TmpValue = MinDuration
        If TmpValue > 10 Then TmpValue = 10
        Me.Value = TmpValue
    End Sub

End Class
