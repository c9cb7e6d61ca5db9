Namespace VALRETIA.Framework.Geometry

    ''' <summary>
    ''' X and Y can be set, so a point handed out is not protected from changes by its receiver.
    ''' </summary>
    Public Class Point2D
        Inherits GeometryBase

        Public Property X As Double
        Public Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        ''' <summary>Returns this point rotated about the origin by angle (radians, counter-clockwise).</summary>
        Public Function RotatePoint(angle As Double) As Point2D
            Dim C As Double = System.Math.Cos(angle)
            Dim S As Double = System.Math.Sin(angle)
            ' (1, 0) turned by Pi/2 gives about (0, 1); rounding leaves X near 6E-17 instead of 0.
            ' The original point is not changed.
            Return New Point2D(X * C - Y * S, X * S + Y * C)
        End Function

    End Class

End Namespace
