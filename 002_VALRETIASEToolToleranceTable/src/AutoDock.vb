Imports SolidEdgeDraft_VALRETIA
Imports VALRETIA.SETool.ToleranceTable.SolidEdge.Extensions

''' <summary>
''' Finds a free place for the table on the sheet: it starts at the chosen corner with that
''' corner's edge offsets and moves along the sheet edge, away from the corner, past every
''' drawing view, text box and line it would cover. Elements on the table's own layers do not count.
''' </summary>
Friend Module AutoDock

    Friend Sub GetAutoDockPosition(ByVal ThisSheet As Sheet, ByVal TabAttributes As TolTableProperties, ByRef PosX As Double, ByRef PosY As Double, ByVal TableHeight As Double, ByVal TableWidth As Double)
        Dim prefs As TolTablePreferences = TabAttributes.TablePreferences
        Dim sheetSetup = ThisSheet.SheetSetup
        Dim dirX As Integer = 1  ' the table reaches from PosX to the right (1) or to the left (-1)
        Dim dirY As Integer = 1  ' and from PosY up (1) or down (-1)
        Dim gap As Double        ' the corner's edge offset, kept to what the table moves past
        Select Case TabAttributes.SelectPosWPF
            Case TolTablePreferences.ETablePosition.TopLeft
                PosX = prefs.LeftT : PosY = sheetSetup.SheetHeight - prefs.TopL : dirY = -1 : gap = prefs.LeftT
            Case TolTablePreferences.ETablePosition.TopRight
                PosX = sheetSetup.SheetWidth - prefs.RightT : PosY = sheetSetup.SheetHeight - prefs.TopR : dirX = -1 : dirY = -1 : gap = prefs.RightT
            Case TolTablePreferences.ETablePosition.BottomRight
                PosX = sheetSetup.SheetWidth - prefs.RightB : PosY = prefs.BottomR : dirX = -1 : gap = prefs.RightB
            Case Else
                PosX = prefs.LeftB : PosY = prefs.BottomL : gap = prefs.LeftB
        End Select

        Dim occupied As List(Of SEArea) = OccupiedAreas(ThisSheet, prefs.TableLayerNames)
        Dim startX As Double = PosX
        Do
            Dim table As New SEArea(PosX, PosY, PosX + dirX * TableWidth, PosY + dirY * TableHeight)
            Dim blocking As SEArea = occupied.FirstOrDefault(Function(a) Overlaps(a, table))
            If blocking Is Nothing Then Return
            PosX = If(dirX > 0, blocking.XMax, blocking.XMin) + dirX * gap
            ' No free place along the edge: the table stays at the corner.
            If PosX < 0 Or PosX > sheetSetup.SheetWidth Then
                PosX = startX
                Return
            End If
        Loop
    End Sub

    Private Function Overlaps(ByVal a As SEArea, ByVal b As SEArea) As Boolean
        Return a.XMin < b.XMax And a.XMax > b.XMin And a.YMin < b.YMax And a.YMax > b.YMin
    End Function

    Private Function OccupiedAreas(ByVal ThisSheet As Sheet, ByVal TableLayerNames As String) As List(Of SEArea)
        Dim tableLayers As New List(Of String)
        For Each layerName As String In TableLayerNames.Split(";"c)
            Dim layer = ThisSheet.Layers.LookupByName(layerName)
            If layer IsNot Nothing Then tableLayers.Add(layer.Name)
        Next
        Dim areas As New List(Of SEArea)
        For Each view As DrawingView In ThisSheet.EnumerateDrawingViews()
            Dim x1, y1, x2, y2 As Double
            view.Range(x1, y1, x2, y2)
            areas.Add(New SEArea(x1, y1, x2, y2))
        Next
        For i As Integer = 1 To ThisSheet.TextBoxes.Count
            If Not tableLayers.Contains(ThisSheet.TextBoxes.Item(i).Layer) Then areas.Add(New SEArea(ThisSheet.TextBoxes.Item(i)))
        Next
        For i As Integer = 1 To ThisSheet.Lines2d.Count
            If Not tableLayers.Contains(ThisSheet.Lines2d.Item(i).Layer) Then areas.Add(New SEArea(ThisSheet.Lines2d.Item(i)))
        Next
        areas.RemoveAll(Function(a) Not a.IsValidArea And a.Width = 0 And a.Height = 0)
        Return areas
    End Function

End Module
