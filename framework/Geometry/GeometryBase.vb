Namespace VALRETIA.Framework.Geometry

    ''' <summary>
    ''' Base of the 2D geometry classes; CompTolerance is the distance below which two coordinates
    ''' count as equal (in the drawing's units, metres for Solid Edge).
    ''' </summary>
    Public MustInherit Class GeometryBase

        Public Shared Property CompTolerance As Double = 0.000001

    End Class

End Namespace
