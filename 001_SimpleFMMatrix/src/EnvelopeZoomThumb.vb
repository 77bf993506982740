' Provides a thumb that adjusts a zoom Value between 2 and 14 by dragging, starting from 8. Each
' DragDelta adds the drag distance since DragStarted, divided by 100, to the Value saved then.
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Windows

''' <summary>ADSR縮尺調整, min = 2, max = 14 (2 ^ 14)(6.8h)</summary>
''' <remarks>most flexibe slider I ever designed</remarks>
Public Class EnvelopeZoomThumb
    Inherits Thumb

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register( _
         "Value", GetType(Double), GetType(EnvelopeZoomThumb), New FrameworkPropertyMetadata(8.0))
    ''' <summary>ADSR縮尺調整, min = 2, max = 14 (2 ^ 14)(6.8h)</summary>
    Public Property Value As Double
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property
    Private origValue As Double
    Sub New()
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(EnvelopeZoomThumb), New FrameworkPropertyMetadata(GetType(EnvelopeZoomThumb)))
    End Sub

    Private Sub EnvelopeZoomThumb_DragStarted(ByVal sender As Object, ByVal e As DragStartedEventArgs) Handles Me.DragStarted
        Me.origValue = Me.Value
    End Sub

    Private Sub EnvelopeZoomThumb_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles Me.DragDelta
        ' Right and up both raise Value, so a down-right diagonal cancels out. Example: from 8,
        ' dragged 150 right and 50 up (VerticalChange -50) gives 8 + 200 / 100 = 10.
        Dim TmpValue As Double = Me.origValue + (e.HorizontalChange - e.VerticalChange) / 100
        If TmpValue < 2 Then TmpValue = 2
        If TmpValue > 14 Then TmpValue = 14
        Me.Value = TmpValue
    End Sub


End Class
