' Builds a two-dimensional bounding area from Solid Edge draft objects by passing the points they
' report into the inherited Area2D, and tests lines against that area. Each object constructor
' returns early on Nothing and swallows any exception from the COM call. A failed read therefore
' leaves an area with fewer or no points instead of throwing. IsLineInside relies on
' IsPointInsideOrOnBorder for both endpoints, and AddLine grows an existing area along one axis
' only.
Imports SolidEdgeFramework_VALRETIA

Friend Class SEArea
    Inherits Framework.Geometry.Area2D

    Sub New()
        MyBase.New()
    End Sub

    Sub New(area As Framework.Geometry.Area2D)
        MyBase.New()
        AddArea(area)
    End Sub

    Sub New(xmin As Double, ymin As Double, xmax As Double, ymax As Double)
        MyBase.New()
        AddPoint(xmin, ymin)
        AddPoint(xmax, ymax)
    End Sub

    Sub New(thisBlockOccurrnce As SolidEdgeDraft_VALRETIA.BlockOccurrence)
        MyBase.New()
        If thisBlockOccurrnce Is Nothing Then Exit Sub
        Try


            Dim x1, y1, x2, y2 As Double
            ' Range reports two corners through ByRef arguments, and both are added so the area
            ' spans the block occurrence.
            thisBlockOccurrnce.Range(x1, y1, x2, y2)
            MyBase.AddPoint(x1, y1)
            MyBase.AddPoint(x2, y2)

        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

    Sub New(thisGroup As SolidEdgeFrameworkSupport_VALRETIA.Group)
        MyBase.New()
        If thisGroup Is Nothing Then Exit Sub
        Try
            Dim x1, y1, x2, y2 As Double
            thisGroup.Range(x1, y1, x2, y2)
            MyBase.AddPoint(x1, y1)
            MyBase.AddPoint(x2, y2)
        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

    Sub New(thisTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox)
        MyBase.New()
        If thisTextBox Is Nothing Then Exit Sub
        Try
            Dim x1, y1, x2, y2, z As Double
            Dim kptype As SolidEdgeFramework_VALRETIA.KeyPointType
            Dim index As Integer
            ' Key points 0 and 4 are read and only their x and y are added; z, the key point type
            ' and the index are filled in but not used.
            thisTextBox.GetKeyPoint(0, x1, y1, z, kptype, index)
            MyBase.AddPoint(x1, y1)
            thisTextBox.GetKeyPoint(4, x2, y2, z, kptype, index)
            MyBase.AddPoint(x2, y2)

        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

    Sub New(thisBalloon As SolidEdgeFrameworkSupport_VALRETIA.Balloon)
        MyBase.New()
        If thisBalloon Is Nothing Then Exit Sub
        Try
            Dim x1, y1, x2, y2 As Double
            thisBalloon.Range(x1, y1, x2, y2)
            MyBase.AddPoint(x1, y1)
            MyBase.AddPoint(x2, y2)
        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

    Sub New(thisLine2d As SolidEdgeFrameworkSupport_VALRETIA.Line2d)
        MyBase.New()
        If thisLine2d Is Nothing Then Exit Sub
        Try
            Dim x1, y1, x2, y2 As Double
            thisLine2d.Range(x1, y1, x2, y2)
            MyBase.AddPoint(x1, y1)
            MyBase.AddPoint(x2, y2)
            ' A horizontal or vertical line has a range that is flat in one direction. For
            ' example, a line from (5,0) to (5,10) gives Width 0, so points at x 4.99999 and
            ' 5.00001 are added to give the area a small non-zero extent around the first corner.
            If Not (IsValidArea) Then
                If Width = 0 Then
                    MyBase.AddPoint(x1 - 0.00001, y1)
                    MyBase.AddPoint(x1 + 0.00001, y1)
                End If
                If Height = 0 Then
                    MyBase.AddPoint(x1, y1 - 0.00001)
                    MyBase.AddPoint(x1, y1 + 0.00001)
                End If
            End If
        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether the base class considers the point inside. isOnBorder is True only for an
    ''' inside point whose x is within CompTolerance of XMin or XMax, or whose y is within it of
    ''' YMin or YMax. For an outside point, isOnBorder stays False.
    ''' </summary>
    Function IsPointInsideOrOnBorder(x As Double, y As Double, ByRef isOnBorder As Boolean) As Boolean
        isOnBorder = False
        Dim result As Boolean = MyBase.IsPointInside(New Framework.Geometry.Point2D(x, y))
        If result Then
            Dim OnX As Boolean = Framework.Math.MathExt.EqualWithTolerance(x, MyBase.XMin, Framework.Geometry.GeometryBase.CompTolerance)
            If Not OnX Then
                OnX = Framework.Math.MathExt.EqualWithTolerance(x, MyBase.XMax, Framework.Geometry.GeometryBase.CompTolerance)
            End If
            Dim OnY As Boolean = Framework.Math.MathExt.EqualWithTolerance(y, MyBase.YMin, Framework.Geometry.GeometryBase.CompTolerance)
            If Not OnY Then
                OnY = Framework.Math.MathExt.EqualWithTolerance(y, MyBase.YMax, Framework.Geometry.GeometryBase.CompTolerance)
            End If
            isOnBorder = OnX Or OnY

        End If
        Return result

    End Function

    Function IsLineInside(thisLine As SolidEdgeFrameworkSupport_VALRETIA.Line2d) As Boolean
        Dim result As Boolean = False

        Dim x1, y1, x2, y2 As Double
        thisLine.GetStartPoint(x1, y1)
        thisLine.GetEndPoint(x2, y2)
        Dim isStartOnBorder, isEndOnBorder As Boolean

        ' Both endpoints must pass. The line then counts as inside unless both endpoints lie on
        ' the border, so a line lying along an edge is rejected while one touching the border at a
        ' single end is accepted.
        If IsPointInsideOrOnBorder(x1, y1, isStartOnBorder) And IsPointInsideOrOnBorder(x2, y2, isEndOnBorder) Then
            result = True
            result = Not (isStartOnBorder And isEndOnBorder)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Extends the area along one axis using the first corner of the line's range. A horizontal
    ''' line adds (XMin, y1), so only the y extent can grow; any other line adds (x1, YMin), so only
    ''' the x extent can grow.
    ''' </summary>
    Sub AddLine(thisLine As SolidEdgeFrameworkSupport_VALRETIA.Line2d, IsHorizontal As Boolean)
        If thisLine Is Nothing Then Exit Sub
        Try
            Dim x1, y1, x2, y2 As Double
            thisLine.Range(x1, y1, x2, y2)
            If IsHorizontal Then
                MyBase.AddPoint(MyBase.XMin, y1)
            Else
                MyBase.AddPoint(x1, MyBase.YMin)
            End If
        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

End Class
