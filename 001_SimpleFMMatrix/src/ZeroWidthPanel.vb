' Reports zero width and centres each child on its own left edge, so children extend half left and
' half right. Its height is the available height, or the tallest child when height is
' unconstrained.
Imports System.Windows.Controls
Imports System.Windows

Public Class ZeroWidthPanel
    Inherits Panel

    Protected Overrides Function MeasureOverride(
    ByVal s As Size) As Size

        Dim fakeSize As New Size(Double.PositiveInfinity, s.Height)

        For Each c As UIElement In Me.Children.Cast(Of UIElement)
            c.Measure(fakeSize)
        Next c

        If Not Double.IsInfinity(s.Height) Then Return New Size(0, s.Height)

        ' With no children, DefaultIfEmpty makes the height 0 rather than throwing.
        Return New Size(0, Me.Children.Cast(Of UIElement).
                                    Select(Function(u) u.DesiredSize.Height).DefaultIfEmpty().Max())
    End Function

    Protected Overrides Function ArrangeOverride(
    ByVal s As Size) As Size

        For Each c As UIElement In Me.Children.Cast(Of UIElement)
            ' A child 40 wide is placed from -20 to 20 and stretched to the full arranged height.
            c.Arrange(New Rect(-c.DesiredSize.Width / 2, 0,
                               c.DesiredSize.Width, s.Height))
        Next c

        Return s
    End Function

End Class
