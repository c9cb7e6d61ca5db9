' Draws temporary colored lines on the active sheet of a Solid Edge draft document and remembers
' each one so it can be removed later. Every drawing method does nothing unless the shared
' EnableTestLines flag is set. Each new line gets its color from LineColor and is appended to one
' shared list. ClearLines deletes every remembered line and empties the list, so lines stay on the
' sheet until it runs.
Option Strict Off
Option Explicit On

Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports VALRETIA.Framework.Geometry

Friend Class TestLineHelper

    ''' <summary>
    ''' Shared across all calls and documents, this holds every line drawn since the last ClearLines
    ''' and is the only record used to delete them.
    ''' </summary>
    Private Shared MyLines As New List(Of Line2d)
    Friend Shared EnableTestLines As Boolean = False
    ''' <summary>
    ''' Applied to Style.LinearColor of each new line and passed through unchanged.
    ''' </summary>
    Friend Shared LineColor As Integer = 255

    ''' <summary>
    ''' Draws from the sheet origin (0,0) to the point, which shows where the point lies relative to
    ''' the origin. A Nothing point draws nothing.
    ''' </summary>
    Friend Shared Sub ShowLine(ByVal DraftDoc As DraftDocument, ByVal point As Point2D)

        If EnableTestLines Then


            If Not point Is Nothing Then
                Dim NewLine As Line2d = DraftDoc.ActiveSheet.Lines2d.AddBy2Points(0, 0, point.x, point.y)
                NewLine.Style.LinearColor = LineColor
                MyLines.Add(NewLine)
            End If
        End If
    End Sub

    Friend Shared Sub ShowLine(ByVal DraftDoc As DraftDocument, ByVal point1 As Point2D, ByVal point2 As Point2D)

        If EnableTestLines Then
            ' If either point is Nothing, no line is drawn; the empty Then branch is that skip
            ' case.
            If point1 Is Nothing Or point2 Is Nothing Then
            Else
                Dim NewLine As Line2d = DraftDoc.ActiveSheet.Lines2d.AddBy2Points(point1.x, point1.y, point2.x, point2.y)
                NewLine.Style.LinearColor = LineColor
                MyLines.Add(NewLine)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the same origin-based line as the point overload, but from raw coordinates, so there
    ''' is nothing to check for Nothing.
    ''' </summary>
    Friend Shared Sub ShowLine(ByVal DraftDoc As DraftDocument, ByVal x As Double, ByVal y As Double)
        If EnableTestLines Then
            Dim NewLine As Line2d = DraftDoc.ActiveSheet.Lines2d.AddBy2Points(0, 0, x, y)
            NewLine.Style.LinearColor = LineColor
            MyLines.Add(NewLine)
        End If
    End Sub

    ''' <summary>
    ''' Draws the four edges in turn from the lower-left corner (right, up, left, down). Each edge
    ''' is a separate line tracked for ClearLines, and Rect is not checked for Nothing.
    ''' </summary>
    Friend Shared Sub ShowBox(ByVal DraftDoc As DraftDocument, ByVal Rect As Area2D)
        If EnableTestLines Then


            With DraftDoc.ActiveSheet.Lines2d
                Dim NewLine As Line2d
                NewLine = .AddBy2Points(Rect.LowerLeftPoint.x, Rect.LowerLeftPoint.y, Rect.LowerRightPoint.x, Rect.LowerRightPoint.y)
                NewLine.Style.LinearColor = LineColor
                MyLines.Add(NewLine)
                NewLine = .AddBy2Points(Rect.LowerRightPoint.x, Rect.LowerRightPoint.y, Rect.UpperRightPoint.x, Rect.UpperRightPoint.y)
                NewLine.Style.LinearColor = LineColor
                MyLines.Add(NewLine)
                NewLine = .AddBy2Points(Rect.UpperRightPoint.x, Rect.UpperRightPoint.y, Rect.UpperLeftPoint.x, Rect.UpperLeftPoint.y)
                NewLine.Style.LinearColor = LineColor
                MyLines.Add(NewLine)
                NewLine = .AddBy2Points(Rect.UpperLeftPoint.x, Rect.UpperLeftPoint.y, Rect.LowerLeftPoint.x, Rect.LowerLeftPoint.y)

                NewLine.Style.LinearColor = LineColor
                MyLines.Add(NewLine)
            End With
        End If
    End Sub

    Friend Shared Sub ShowBox(ByVal DraftDoc As DraftDocument, ByVal Rect As Area2D, ByVal Angle As Double)

        If EnableTestLines Then


            ' A zero angle falls back to the axis-aligned overload and skips the rotation.
            If Angle = 0 Then
                ShowBox(DraftDoc, Rect)

            Else

                With DraftDoc.ActiveSheet.Lines2d

                    Dim NewLine As Line2d

                    Dim p1 As Point2D, p2 As Point2D

                    ' Each corner is rotated with RotatePoint. Each edge starts at the previous
                    ' edge's end point, so the four edges join into a closed outline that ends
                    ' back at the rotated lower-left corner.
                    p1 = Rect.LowerLeftPoint.RotatePoint(Angle)

                    p2 = Rect.LowerRightPoint.RotatePoint(Angle)

                    NewLine = .AddBy2Points(p1.x, p1.y, p2.x, p2.y)

                    NewLine.Style.LinearColor = LineColor

                    MyLines.Add(NewLine)

                    p1 = p2
                    p2 = Rect.UpperRightPoint.RotatePoint(Angle)
                    NewLine = .AddBy2Points(p1.x, p1.y, p2.x, p2.y)

                    NewLine.Style.LinearColor = LineColor

                    MyLines.Add(NewLine)
                    p1 = p2
                    p2 = Rect.UpperLeftPoint.RotatePoint(Angle)
                    NewLine = .AddBy2Points(p1.x, p1.y, p2.x, p2.y)

                    NewLine.Style.LinearColor = LineColor

                    MyLines.Add(NewLine)
                    p1 = p2
                    p2 = Rect.LowerLeftPoint.RotatePoint(Angle)
                    NewLine = .AddBy2Points(p1.x, p1.y, p2.x, p2.y)

                    NewLine.Style.LinearColor = LineColor

                    MyLines.Add(NewLine)
                End With

            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs regardless of EnableTestLines, so lines drawn while the flag was on can still be
    ''' removed after it is turned off.
    ''' </summary>
    Friend Shared Sub ClearLines(ByVal DraftDoc As DraftDocument)
        For Each myline As Line2d In MyLines
            Try
                ' A failed Delete is ignored so the remaining lines still get deleted.
                myline.Delete()
            Catch ex As Exception

            End Try
        Next
        ' The list is cleared after the loop rather than during it, because changing a list while
        ' For Each walks it throws.
        MyLines.Clear()
    End Sub

End Class
