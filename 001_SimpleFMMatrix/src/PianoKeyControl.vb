' Lays out and handles input for one piano key. White keys take a fixed 17x60 slot. Black keys
' report zero width and place their template child at 11x36, centred on XShift so they overlap the
' white keys beside them. A left-button press captures the mouse and sets IsPressed, and the
' release undoes both, so a template can react to IsPressed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class PianoKeyControl
    Inherits Control

    ''' <summary>
    ''' AffectsMeasure makes a change between white and black re-run MeasureOverride, and the
    ''' callback passes the old and new values to the overridable hook.
    ''' </summary>
    Public Shared ReadOnly IsBlackKeyProperty As DependencyProperty =
        DependencyProperty.Register("IsBlackKey", GetType(Boolean), GetType(PianoKeyControl),
                                    New FrameworkPropertyMetadata(False,
                                       FrameworkPropertyMetadataOptions.AffectsMeasure,
                                       Sub(d As DependencyObject, e As DependencyPropertyChangedEventArgs) _
                                           DirectCast(d, PianoKeyControl).OnIsBlackKeyChanged(
                                               DirectCast(e.OldValue, Boolean), DirectCast(e.NewValue, Boolean))),
                                    Function(o As Object) True)
    ''' <summary>
    ''' AffectsArrange means moving XShift re-runs ArrangeOverride only, with no new measure pass.
    ''' </summary>
    Public Shared ReadOnly XShiftProperty As DependencyProperty =
        DependencyProperty.Register("XShift", GetType(Double), GetType(PianoKeyControl),
                                    New FrameworkPropertyMetadata(0.0,
                                       FrameworkPropertyMetadataOptions.AffectsArrange))
    Public Shared ReadOnly IsPressedProperty As DependencyProperty =
        DependencyProperty.Register("IsPressed", GetType(Boolean), GetType(PianoKeyControl),
                                    New FrameworkPropertyMetadata(False))

    Shared Sub New()
        ' The control looks up a default style keyed by its own type, which is where its template
        ' child comes from.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(PianoKeyControl),
                                                 New FrameworkPropertyMetadata(GetType(PianoKeyControl)))
    End Sub

    Public Property IsBlackKey As Boolean
        Get
            Return DirectCast(GetValue(IsBlackKeyProperty), Boolean)
        End Get
        Set(ByVal v As Boolean)
            SetValue(IsBlackKeyProperty, v)
        End Set
    End Property

    ''' <summary>
    ''' The hook does nothing here, and derived keys may override it to react to a change of key
    ''' type.
    ''' </summary>
    Protected Overridable Sub OnIsBlackKeyChanged(
    ByVal oldValue As Boolean, ByVal newValue As Boolean)

    End Sub

    Public Property XShift As Double
        Get
            Return DirectCast(GetValue(XShiftProperty), Double)
        End Get
        Set(ByVal v As Double)
            SetValue(XShiftProperty, v)
        End Set
    End Property

    Public Property IsPressed As Boolean
        Get
            Return DirectCast(GetValue(IsPressedProperty), Boolean)
        End Get
        Set(ByVal v As Boolean)
            SetValue(IsPressedProperty, v)
        End Set
    End Property

    Protected Overrides Function MeasureOverride(
    ByVal constraint As Size) As Size

        ' A black key is 6 narrower and 24 shorter than a white one, which gives 11x36.
        Dim measureSize As Size =
            If(Not IsBlackKey,
               New Size(17, 60),
               New Size(17 - 6, 60 - 24))

        ' A black key asks for zero width so that it takes no horizontal room from the white keys
        ' in a stacking parent, while still reporting the full 60 height.
        Dim desiredSize As Size =
            If(Not IsBlackKey,
               New Size(17, 60),
               New Size(0, 60))

        ' Only the first visual child, the template root, is measured and arranged.
        If VisualChildrenCount > 0 Then
            TryCast(GetVisualChild(0), UIElement)?.Measure(measureSize)
        End If

        Return desiredSize
    End Function

    Protected Overrides Function ArrangeOverride(
    ByVal arrangeBounds As Size) As Size

        Dim arrangeRect As Rect =
            If(Not IsBlackKey,
               New Rect(0, 0, 17, 60),
               New Rect(XShift - 5.5, 0, 17 - 6, 60 - 24))

        Dim desiredSize As Size =
            If(Not IsBlackKey,
               New Size(17, 60),
               New Size(0, 60))

        If VisualChildrenCount > 0 Then
            TryCast(GetVisualChild(0), UIElement)?.Arrange(arrangeRect)
        End If

        Return desiredSize
    End Function

    Protected Overrides Sub OnMouseLeftButtonDown(
    ByVal e As System.Windows.Input.MouseButtonEventArgs)

        MyBase.OnMouseLeftButtonDown(e)

        ' Capture ensures the button-up still arrives if the pointer leaves the key, so IsPressed
        ' does not stay True.
        CaptureMouse()
        IsPressed = True
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(
    ByVal e As System.Windows.Input.MouseButtonEventArgs)

        MyBase.OnMouseLeftButtonUp(e)

        ReleaseMouseCapture()
        IsPressed = False
    End Sub

End Class
