''' <summary>
''' Accepts only a boxed Double that is neither NaN nor infinite and also passes the caller's
''' predicate, in the shape of a dependency-property validation callback.
''' </summary>
Module Util
    Public Function IsValidDoubleValue(
    ByVal v As Object, ByVal furtherCheck As Func(Of Double, Boolean)) As Boolean

        If TypeOf (v) IsNot Double Then Return False
        Dim vd As Double = DirectCast(v, Double)

        If Double.IsNaN(vd) OrElse
            Double.IsInfinity(vd) OrElse
            Not furtherCheck(vd) Then Return False

        Return True
    End Function
End Module
