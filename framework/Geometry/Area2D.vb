Namespace VALRETIA.Framework.Geometry

    ''' <summary>
    ''' Axis-parallel bounding box that grows with each added point; empty until the first point.
    ''' </summary>
    Public Class Area2D
        Inherits GeometryBase

        ''' <summary>
        ''' Until the first point the four bounds stay 0, so XMin to YMax and the corner points of
        ''' an empty area read as 0.
        ''' </summary>
        Private _IsEmpty As Boolean = True
        Private _XMin, _XMax, _YMin, _YMax As Double

        Public Sub New()
        End Sub

        Public Sub AddPoint(x As Double, y As Double)
            If _IsEmpty Then
                ' The first point sets all four bounds. That keeps a box at (5, 7) from being
                ' stretched to the initial zeros.
                _XMin = x : _XMax = x : _YMin = y : _YMax = y
                _IsEmpty = False
            Else
                ' Points (1, 4) then (3, 2) give X 1..3 and Y 2..4, so Width 2 and Height 2.
                _XMin = System.Math.Min(_XMin, x) : _XMax = System.Math.Max(_XMax, x)
                _YMin = System.Math.Min(_YMin, y) : _YMax = System.Math.Max(_YMax, y)
            End If
        End Sub

        ''' <summary>Grows this area to hold the other one; an empty or missing area adds nothing.</summary>
        Public Sub AddArea(area As Area2D)
            If area Is Nothing OrElse area._IsEmpty Then Exit Sub
            ' Two opposite corners are enough, because AddPoint only ever widens the bounds.
            AddPoint(area._XMin, area._YMin)
            AddPoint(area._XMax, area._YMax)
        End Sub

        ''' <summary>False while the area is empty or has no width or no height.</summary>
        Public ReadOnly Property IsValidArea As Boolean
            Get
                ' A single point, or points on one line, leave the area non-empty but invalid. No
                ' tolerance applies here, so a width of 1E-9 still counts as valid.
                Return Not _IsEmpty AndAlso Width > 0 AndAlso Height > 0
            End Get
        End Property

        Public ReadOnly Property XMin As Double
            Get
                Return _XMin
            End Get
        End Property

        Public ReadOnly Property XMax As Double
            Get
                Return _XMax
            End Get
        End Property

        Public ReadOnly Property YMin As Double
            Get
                Return _YMin
            End Get
        End Property

        Public ReadOnly Property YMax As Double
            Get
                Return _YMax
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return _XMax - _XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return _YMax - _YMin
            End Get
        End Property

        ''' <summary>True when the point lies inside or on the border (within CompTolerance).</summary>
        Public Function IsPointInside(p As Point2D) As Boolean
            If _IsEmpty OrElse p Is Nothing Then Return False
            ' Each side is widened by CompTolerance. With X 0..1 and the default 0.000001, x =
            ' 1.0000005 is inside and x = 1.00001 is outside.
            Return p.X >= _XMin - CompTolerance AndAlso p.X <= _XMax + CompTolerance AndAlso
                   p.Y >= _YMin - CompTolerance AndAlso p.Y <= _YMax + CompTolerance
        End Function

        Public ReadOnly Property LowerLeftPoint As Point2D
            Get
                ' Each call returns a new Point2D, so changing its X or Y does not move the area.
                Return New Point2D(_XMin, _YMin)
            End Get
        End Property

        Public ReadOnly Property LowerRightPoint As Point2D
            Get
                Return New Point2D(_XMax, _YMin)
            End Get
        End Property

        Public ReadOnly Property UpperLeftPoint As Point2D
            Get
                Return New Point2D(_XMin, _YMax)
            End Get
        End Property

        Public ReadOnly Property UpperRightPoint As Point2D
            Get
                Return New Point2D(_XMax, _YMax)
            End Get
        End Property

    End Class

End Namespace
