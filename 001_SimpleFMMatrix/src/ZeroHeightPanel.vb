' Reports zero height, so it takes no vertical room, and centres each child on its own top edge,
' so children overflow half above and half below. Its width is the available width, or the widest
' child when width is unconstrained.
Imports System.Windows.Controls
Imports System.Windows

Public Class ZeroHeightPanel
    Inherits Panel

    Protected Overrides Function MeasureOverride(
    ByVal s As Size) As Size

        ' Unlimited height lets each child report its natural height, which ArrangeOverride then
        ' uses to centre it.
        Dim fakeSize As New Size(s.Width, Double.PositiveInfinity)

        For Each c As UIElement In Me.Children.Cast(Of UIElement)
            c.Measure(fakeSize)
        Next c

        If Not Double.IsInfinity(s.Width) Then Return New Size(s.Width, 0)

        ' DefaultIfEmpty turns the Max of an empty panel into 0 instead of an exception.
        Return New Size(Me.Children.Cast(Of UIElement).
                                    Select(Function(u) u.DesiredSize.Width).DefaultIfEmpty().Max(), 0)
    End Function

    Protected Overrides Function ArrangeOverride(
    ByVal s As Size) As Size

        For Each c As UIElement In Me.Children.Cast(Of UIElement)
            c.Arrange(New Rect(New Point(0, -c.DesiredSize.Height / 2),
                               New Size(s.Width, c.DesiredSize.Height)))
        Next c

        Return s
    End Function

End Class
