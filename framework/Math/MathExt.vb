Namespace VALRETIA.Framework.Math

    Public NotInheritable Class MathExt

        Private Sub New()
        End Sub

        ''' <summary>True when a and b differ by no more than tol.</summary>
        Public Shared Function EqualWithTolerance(a As Double, b As Double, tol As Double) As Boolean
            Return System.Math.Abs(a - b) <= tol
        End Function

    End Class

End Namespace
