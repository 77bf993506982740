' Provides a draggable thumb whose vertical drags set a Slope value held between -5 and 5, next to
' two geometry properties a template can draw. DragStarted saves the current Slope, and each
' DragDelta rebuilds Slope from that saved value plus the vertical movement times Increment, so a
' drag is measured from where it began. Curve and ClosedCurve are only stored; nothing here
' computes them.
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Windows

''' <summary>envelope phase ="active", curve = path parameters, slope = value</summary>
''' <remarks>Frequency (Hz) ~ Value (0-1) ^ 2 * MinFrequency * FrequencyRatio ^ (Slope * (2 ^ VRange))</remarks>
Public Class EnvelopePhaseCurve
    Inherits Thumb


    Public Shared ReadOnly CurveProperty As DependencyProperty = DependencyProperty.Register( _
        "Curve", GetType(Geometry), GetType(EnvelopePhaseCurve), New FrameworkPropertyMetadata(Nothing))
    ''' <summary>获取或设置一个值，表示非重复部分的曲线路径。此项由Slope同时控制。</summary>
    <Category("FMMatrix")>
    Public Property Curve() As Geometry
        Get
            Return GetValue(CurveProperty)
        End Get
        Set(ByVal value As Geometry)
            SetValue(CurveProperty, value)
        End Set
    End Property


    Public Shared ReadOnly ClosedCurveProperty As DependencyProperty = DependencyProperty.Register( _
        "ClosedCurve", GetType(Geometry), GetType(EnvelopePhaseCurve), New FrameworkPropertyMetadata(Nothing))
    ''' <summary>获取或设置一个值，表示重复部分的区域。</summary>
    <Category("FMMatrix")>
    Public Property ClosedCurve() As Geometry
        Get
            Return GetValue(ClosedCurveProperty)
        End Get
        Set(ByVal value As Geometry)
            SetValue(ClosedCurveProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Starts at 0; the -5 to 5 range is applied only in the drag handler, as the registration has
    ''' no coerce or validate callback.
    ''' </summary>
    Public Shared ReadOnly SlopeProperty As DependencyProperty = DependencyProperty.Register( _
        "Slope", GetType(Double), GetType(EnvelopePhaseCurve), New FrameworkPropertyMetadata(0.0))
    ''' <summary>获取或设置一个值，表示曲线的倾斜度。这由Curve=自由曲线与ClosedCurve=锁定曲线 控制</summary>
    <Category("FMMatrix")>
    Public Property Slope() As Double
        Get
            Return GetValue(SlopeProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(SlopeProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Scales pixels of vertical drag into Slope units; at the default 1.0 each pixel moves Slope
    ''' by one, and a negative value reverses the drag direction.
    ''' </summary>
    Public Shared ReadOnly IncrementProperty As DependencyProperty = DependencyProperty.Register( _
        "Increment", GetType(Double), GetType(EnvelopePhaseCurve), New FrameworkPropertyMetadata(1.0))
    ''' <summary>获取或设置一个值，指示外观需要与属性Slope的关联。</summary>
    <Category("FMMatrix")>
    Public Property Increment() As Double
        Get
            Return GetValue(IncrementProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(IncrementProperty, value)
        End Set
    End Property

    Private origSlope As Double

    Sub New()
    End Sub

    ''' <summary>
    ''' Points the default style lookup at this type, so WPF applies a style keyed to
    ''' EnvelopePhaseCurve instead of the plain Thumb look.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(EnvelopePhaseCurve), New FrameworkPropertyMetadata(GetType(EnvelopePhaseCurve)))
    End Sub

    Private Sub EnvelopePhaseCurve_DragStarted(ByVal sender As Object, ByVal e As DragStartedEventArgs) Handles Me.DragStarted
        Me.origSlope = Me.Slope
    End Sub

    Private Sub EnvelopePhaseCurve_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles Me.DragDelta
        ' Example: origSlope 1.5, Increment 0.5, dragged 4 pixels down gives 1.5 + 4 * 0.5 = 3.5;
        ' 10 pixels down gives 6.5, clamped to 5. Dragging down raises Slope because screen Y
        ' grows downward.
        Dim TmpValue As Double = e.VerticalChange * Me.Increment + Me.origSlope
        If TmpValue > 5 Then TmpValue = 5
        If TmpValue < -5 Then TmpValue = -5
        Me.Slope = TmpValue
    End Sub

End Class
