' Builds a table of text boxes on a draft sheet, and can also find, measure and delete such a
' table. The table has one header line, optionally a second language line under each header, and
' any number of data rows. Callers set up columns through ColumnCount and Headers, add rows with
' AddRow, set StartX/StartY and ReferencePointPosition, then call DrawTable. DrawTable either
' draws onto one named layer or collects the boxes into a named group, optionally once per
' language. Every draw path first removes the previous table, lets InitTableDraw turn the
' reference corner into a start position and step, and places cells through ZeichneKopfzeile and
' ZeichneDatenZeile. GetExistingTableArea followed by GetTableStartFromCurrentArea lets a redraw
' reuse the corner of a table already on the sheet.
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports VALRETIA.Framework.Math
Imports VALRETIA.Framework.Geometry

''' <summary>
''' COM objects taken from the sheet are handed to ToolBase.ReleaseCOM when a method is done with
''' them. Several drawing steps swallow exceptions, so one failing box leaves the rest of the table
''' in place.
''' </summary>
Friend Class SE_Table

#Region "private enums"
    ''' <summary>
    ''' Names the corner of the table that StartX/StartY denotes. It sets the drawing direction in
    ''' InitTableDraw, the corner read back in GetTableStartFromCurrentArea, and which header side
    ''' counts as the near side. Undefined is drawn like BottomRight.
    ''' </summary>
    Public Enum ETablePosition
        Undefined = 0
        BottomLeft = 1
        TopLeft = 2
        TopRight = 3
        BottomRight = 4
    End Enum
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Assigning ColumnCount = 1 runs the setter, which creates the default header Header1 with
    ''' width 0.01. The underscore assignments write the backing fields of the auto-implemented
    ''' height properties directly. Both name lists start with a single entry, so LayerName and
    ''' GroupName return that whole string until their setters split a new value.
    ''' </summary>
    Public Sub New()
        'set defaults
        HeaderDisplay = EHeaderDisplayType.HeaderTop
        UseSecondHeaderLine = False
        AllowTableMove = False
        ColumnCount = 1
        _HeaderHeight = 0.0035
        _SecondHeaderHeight = 0.0025
        _RowHeight = 0.0035
        _SingleLangLayerNames = New List(Of String)({"Passmaß;Passmass"})
        _MultiLangGroupNames = New List(Of String)({"ToleranceTable;Passmass-Tabelle"})

    End Sub
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' When True, DrawTable and FindTableOnSheet work with the layer named by LayerName. When False
    ''' they work with the group named by GroupName.
    ''' </summary>
    Public Property DrawOnLayer As Boolean = False

    ''' <summary>
    ''' Reference corner coordinates of the table; which corner they mean is given by
    ''' ReferencePointPosition.
    ''' </summary>
    Public Property StartX As Double

    Public Property StartY As Double

    Public Property ReferencePointPosition As ETablePosition

    ''' <summary>
    ''' Copied to the Locatable flag of each group created by DrawTableAsGroup.
    ''' </summary>
    Public Property AllowTableMove As Boolean

    ''' <summary>
    ''' Bounding area of an existing table as read by GetExistingTableArea.
    ''' GetTableStartFromCurrentArea takes one of its corners as the new start.
    ''' </summary>
    Public Property CurrentTableRectangle As SEArea

    'Headers Definition
    Public ReadOnly Property Width() As Double
        Get
            ' Sums the widths of shown headers only, so hidden columns take no horizontal space.
            ' With the single default column the result is 0.01.
            Width = 0

            For Each header In _Headers
                If header.Show Then Width += header.Width
            Next
        End Get
    End Property

    ''' <summary>
    ''' Total height for a given row count: the header height plus the second header height when
    ''' that line is used (both skipped when headers are hidden), plus one RowHeight per row. With
    ''' the defaults and 3 rows: 0.0035 + 3 × 0.0035 = 0.014; enabling the second line adds 0.0025.
    ''' Uses RowHeight, not each row's own Height.
    ''' </summary>
    Default Public ReadOnly Property Height(ByVal RowCount As Integer) As Double
        Get
            Height = 0
            If Not HeaderDisplay = EHeaderDisplayType.HideHeader Then
                Height += HeaderHeight
                If UseSecondHeaderLine Then Height += SecondHeaderHeight
            End If
            'at the end, add all the rows...
            Height += RowCount * RowHeight
        End Get
    End Property

    ''' <summary>
    ''' Keeps _Headers in step with the column count. Shrinking removes headers from the end and
    ''' growing appends default headers, so _columnCount equals Headers.Count as long as columns
    ''' change only through this setter.
    ''' </summary>
    Public Property ColumnCount() As Integer
        Get
            Return _columnCount
        End Get
        Set(ByVal value As Integer)
            If value <> _columnCount Then
                ' Existing rows are dropped because AddRow gives each row exactly one cell per
                ' column at the time it is added. Kept rows would no longer match the new header
                ' count.
                _Rows.Clear() 'wenn die Spaltenzahl geändert wird, lösche die Rows
                If _columnCount > value Then
                    While _columnCount > value
                        _columnCount -= 1
                        ' The decrement comes first so _columnCount is the zero-based index of the
                        ' header being removed; going from 4 to 2 removes indexes 3 and 2.
                        _Headers.RemoveAt(_columnCount)
                    End While
                ElseIf _columnCount < value Then
                    While _columnCount < value
                        _columnCount += 1
                        ' A new header's index is its zero-based position. Growing from 1 to 3
                        ' adds Header2 (index 1) and Header3 (index 2), each 0.01 wide, shown, and
                        ' aligned by the current DefaultHorizontalAlignment.
                        Dim NewInfo As New HeaderInfo(_columnCount - 1)

                        NewInfo.Key = "Header" & CStr(_columnCount)
                        NewInfo.Text = NewInfo.Key
                        NewInfo.TextHAlign = DefaultHorizontalAlignment
                        NewInfo.SecondText = ""
                        NewInfo.SecondTextHAlign = DefaultHorizontalAlignment
                        NewInfo.Width = 0.01
                        NewInfo.Show = True
                        _Headers.Add(NewInfo)
                    End While
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy; add or remove columns through ColumnCount.
    ''' </summary>
    Public ReadOnly Property Headers As List(Of HeaderInfo)
        Get
            Return _Headers
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh list of the primary header texts on each read, in column order, hidden
    ''' columns included.
    ''' </summary>
    Public ReadOnly Property HeaderTexts As List(Of String)
        Get
            HeaderTexts = New List(Of String)
            For Each header In Headers
                HeaderTexts.Add(header.Text)
            Next
        End Get
    End Property

    ''' <summary>
    ''' When True, headers are drawn by TextBox2Languages with Text and SecondText stacked, and the
    ''' header band gains SecondHeaderHeight. DrawMultiLanguageTable also uses it to decide whether
    ''' secondary languages fill Text or SecondText.
    ''' </summary>
    Public Property UseSecondHeaderLine As Boolean

    ''' <summary>
    ''' Selects DrawMultiLanguageTable in group mode. In layer mode it makes DrawTable show an error
    ''' box and draw nothing.
    ''' </summary>
    Public Property DoMultipleLanguages As Boolean

    ''' <summary>
    ''' Languages drawn after PrimaryLanguage; an entry equal to PrimaryLanguage is skipped.
    ''' </summary>
    Public Property SecondaryLanguageList As List(Of String)

    Public Property PrimaryLanguage As String

    ''' <summary>
    ''' HideHeader only removes the header from Height. The drawing methods treat it like a header
    ''' on the far side and still draw the header after the rows.
    ''' </summary>
    Public Property HeaderDisplay As EHeaderDisplayType

    Public Property HeaderHeight As Double

    Public Property SecondHeaderHeight As Double

    ''' <summary>
    ''' Font size factor for the secondary text in TextBox2Languages; the primary text keeps factor
    ''' 1.
    ''' </summary>
    Public Property SecondTextScale As Double

    Public Property SecondLanguage As String

    ''' <summary>
    ''' Serves as the step between lines in the drawing methods and the initial offset in
    ''' InitTableDraw. AddRow copies it into each new row's Height, which then sets that row's box
    ''' height.
    ''' </summary>
    Public Property RowHeight As Double

    ''' <summary>
    ''' Assigned to the Text and SecondText alignment of headers created by the ColumnCount setter;
    ''' changing it later leaves existing headers as they are.
    ''' </summary>
    Public Property DefaultHorizontalAlignment As TextHorizontalAlignmentConstants = TextHorizontalAlignmentConstants.msoTextHorizontalAlignmentLeft

    ''' <summary>
    ''' Inset applied on every side when a box is created; also used as the border offset.
    ''' </summary>
    Public Property Padding As Double

    Public Property Font As String

    Public Property FontSize As Double

    Public Property FontColor As String

    Public Property LineWidth As Double

    Public Property LineColor As String

    'Row Definition
    Public ReadOnly Property Rows As List(Of RowInfo)
        Get
            ' Live list; rows are added by AddRow and cleared by ClearRows or by a ColumnCount
            ' change.
            Return _Rows
        End Get
    End Property

    ''' <summary>
    ''' The getter returns only the first stored name, which is the layer drawn on. The setter
    ''' splits on semicolons and stores all parts, and DeleteTable clears each of them. Setting
    ''' "A;B" makes LayerName return "A" while deletion visits both A and B.
    ''' </summary>
    Public Property LayerName As String
        Get
            Return _SingleLangLayerNames(0)
        End Get
        Set(ByVal Value As String)
            Dim pLayerNames() As String = Value.Split(";"c)
            ' String.Split yields at least one element, so any non-null value replaces the list.
            If pLayerNames.Count > 0 Then _SingleLangLayerNames = pLayerNames.ToList
        End Set
    End Property

    ''' <summary>
    ''' Works the same way as LayerName: the first part is the group created and looked up, and
    ''' DeleteTable removes every part.
    ''' </summary>
    Public Property GroupName As String
        Get
            Return _MultiLangGroupNames(0)
        End Get
        Set(ByVal Value As String)
            Dim pGroupNames() As String = Value.Split(";"c)
            If pGroupNames.Count > 0 Then _MultiLangGroupNames = pGroupNames.ToList
        End Set
    End Property

    ''' <summary>
    ''' Reports whether a table already exists. In layer mode it checks that LayerName exists and
    ''' holds elements; otherwise, or when that layer is missing, it searches the sheet groups for
    ''' GroupName, ignoring case. Any exception ends the check, and the function returns False, its
    ''' default value.
    ''' </summary>
    Public Function FindTableOnSheet(ThisSheet As Sheet) As Boolean

        Dim ThisSheetLayer As Layer = Nothing
        Dim pLayers As New SE_Layers(Of MyDraftLayer)(ThisSheet)

        If ThisSheet Is Nothing Then
            FindTableOnSheet = False
            Exit Function
        End If

        Try
            ' LookupByName runs only in layer mode; otherwise ThisSheetLayer stays Nothing and the
            ' group search runs instead.
            If DrawOnLayer Then ThisSheetLayer = pLayers.LookupByName(ThisSheet, LayerName)
            If Not ThisSheetLayer Is Nothing Then
                FindTableOnSheet = Not ThisSheetLayer.IsEmpty
            Else
                Dim oGroups As SolidEdgeFrameworkSupport_VALRETIA.Groups = ThisSheet.Groups
                Dim oGroup As SolidEdgeFrameworkSupport_VALRETIA.Group = Nothing

                ' The group collection is indexed from 1.
                For i As Integer = 1 To oGroups.Count
                    oGroup = oGroups.Item(i)
                    'find the table group
                    If oGroup.UserDefinedName.ToLower = GroupName.ToLower Then
                        FindTableOnSheet = True
                        Exit For
                    End If
                    ' Each non-matching group is released before the next Item call. On a match
                    ' the loop exits, and the matched group is released after the loop.
                    ToolBase.ReleaseCOM(oGroup)
                Next
                ToolBase.ReleaseCOM(oGroup)
                ToolBase.ReleaseCOM(oGroups)
            End If
        Catch ex As Exception
        Finally
            pLayers = Nothing
            ToolBase.ReleaseCOM(ThisSheetLayer)
        End Try
    End Function

    ''' <summary>
    ''' Keeps the headers and column count; only rows are removed.
    ''' </summary>
    Public Sub ClearRows()
        _Rows.Clear()
    End Sub

    ''' <summary>
    ''' Creates a row whose index is its position in Rows, with one empty cell per current column.
    ''' Each cell takes its header's alignment, and the row height is the current RowHeight. The row
    ''' is returned so the caller can fill its cells.
    ''' </summary>
    Public Function AddRow() As RowInfo

        Dim newRow As New RowInfo(_Rows.Count)

        For i As Integer = 0 To ColumnCount - 1
            newRow.RowCells.Add(New RowCell)
            newRow.RowCells(i).TextHAlign = Headers(i).TextHAlign
        Next
        newRow.Height = RowHeight
        _Rows.Add(newRow)
        AddRow = newRow

    End Function

    ''' <summary>
    ''' Stores the bounds of the group named by the first group name, or an empty area when no such
    ''' group exists.
    ''' </summary>
    Public Sub GetExistingTableArea(ThisSheet As Sheet)
        ' read existing table if any on sheet
        CurrentTableRectangle = ReadExistingTableArea(ThisSheet)
    End Sub

    ''' <summary>
    ''' Moves StartX/StartY to the corner of CurrentTableRectangle that ReferencePointPosition
    ''' names, so a redraw starts where the existing table sits; nothing changes when the area is
    ''' invalid. Example: TopRight with an area spanning X 0.1–0.3 and Y 0.05–0.2 gives a start of
    ''' (0.3, 0.2).
    ''' </summary>
    Public Sub GetTableStartFromCurrentArea()
        Dim cX, cY As Double

        If CurrentTableRectangle.IsValidArea Then
            Select Case ReferencePointPosition
                Case ETablePosition.TopLeft
                    cX = CurrentTableRectangle.XMin
                    cY = CurrentTableRectangle.YMax
                Case ETablePosition.TopRight
                    cX = CurrentTableRectangle.XMax
                    cY = CurrentTableRectangle.YMax
                Case ETablePosition.BottomLeft
                    cX = CurrentTableRectangle.XMin
                    cY = CurrentTableRectangle.YMin
                Case ETablePosition.BottomRight
                    cX = CurrentTableRectangle.XMax
                    cY = CurrentTableRectangle.YMin
                ' Undefined keeps the current start.
                Case Else
                    cX = StartX
                    cY = StartY
            End Select
            ' The new start is assigned only if either coordinate differs from the current one by
            ' more than the 0.0001 tolerance.
            If MathExt.EqualWithTolerance(StartX, cX, 0.0001) = False Or MathExt.EqualWithTolerance(StartY, cY, 0.0001) = False Then
                StartX = cX
                StartY = cY
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes both forms of the table. First it deletes the text boxes on every candidate layer
    ''' name, and the layer itself once it is empty. Then it deletes the text boxes and the group
    ''' for every candidate group name. Both draw paths call it before drawing.
    ''' </summary>
    Public Sub DeleteTable(ByRef ThisSheet As Sheet)

        Dim tmpLayer As Layer
        Dim SpecLayers As SE_Layers(Of MyDraftLayer)
        Dim oElements As TextBoxes

        If ThisSheet Is Nothing Then Exit Sub
        tmpLayer = Nothing
        SpecLayers = New SE_Layers(Of MyDraftLayer)(ThisSheet)


        oElements = ThisSheet.TextBoxes
        'Delete on all possible layers...
        For Each oLayer In _SingleLangLayerNames
            ToolBase.ReleaseCOM(tmpLayer)
            ' The previous layer is released before the next lookup reuses the variable.
            tmpLayer = SpecLayers.LookupByName(ThisSheet, oLayer)
            If Not tmpLayer Is Nothing Then
                Try
                    tmpLayer.Show = True
                    ClearLayerTable(oElements, tmpLayer)
                    ' Errors for a single layer are swallowed so the remaining names and the
                    ' groups are still processed.
                    If tmpLayer.IsEmpty Then tmpLayer.Delete()
                Catch ex As Exception
                End Try
            End If
        Next

        ToolBase.ReleaseCOM(oElements)

        'Delete Group (for multilanguage)
        Dim oGroups As SolidEdgeFrameworkSupport_VALRETIA.Groups = ThisSheet.Groups
        Dim oGroup As SolidEdgeFrameworkSupport_VALRETIA.Group = Nothing

        For Each oGroupName As String In _MultiLangGroupNames
            For i As Integer = 1 To oGroups.Count
                oGroup = oGroups.Item(i)
                'find the table group
                If oGroup.UserDefinedName.ToLower = oGroupName.ToLower Then
                    oGroup.Locatable = True
                    oElements = oGroup.TextBoxes
                    If oElements.Count > 0 Then
                        ' Deletes from the last item to the first so removing an item does not
                        ' shift the items still to be visited.
                        For ii As Integer = oElements.Count To 1 Step -1
                            oElements.Item(ii).Delete()
                        Next
                    End If
                    ToolBase.ReleaseCOM(oElements)

                    Try
                        ' After a match, whether the delete succeeds or fails, the search for this
                        ' name stops. oGroup is cleared so the deleted group is not handed on for
                        ' release.
                        oGroup.Delete()
                        oGroup = Nothing
                        Exit For
                    Catch ex As Exception
                        Exit For
                    End Try
                End If
                ToolBase.ReleaseCOM(oGroup)
            Next
            ToolBase.ReleaseCOM(oGroup)
        Next


        ToolBase.ReleaseCOM(oGroups)
        ToolBase.ReleaseCOM(oElements)
        ToolBase.ReleaseCOM(tmpLayer)
        tmpLayer = Nothing

    End Sub

    ''' <summary>
    ''' Dispatches on DrawOnLayer and DoMultipleLanguages and returns the drawn languages,
    ''' comma-separated. The layer path always returns an empty string, and layer mode with multiple
    ''' languages only shows an error box.
    ''' </summary>
    Public Function DrawTable(ByRef ThisSheet As Sheet) As String

        If DrawOnLayer Then
            'on layer: no multilanguage table
            If DoMultipleLanguages = False Then
                DrawTableOnLayer(ThisSheet)
                Return ""
            Else
                MsgBox("Multiple languages not possible on one layer", MsgBoxStyle.Critical)
                Return ""
            End If
        Else
            'try group with multiplelanguages
            If DoMultipleLanguages Then
                Return DrawMultiLanguageTable(ThisSheet)
            Else
                Return DrawGroupTable(ThisSheet)
            End If
        End If

    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Draws the single-language group with an empty language, so no language layer is touched.
    ''' Returns PrimaryLanguage only when DrawTableAsGroup reports True.
    ''' </summary>
    Private Function DrawGroupTable(ByRef ThisSheet As Sheet) As String

        DrawGroupTable = ""
        If DrawTableAsGroup(ThisSheet, "", False, False, False, False) Then
            Return PrimaryLanguage
        End If
    End Function

    ''' <summary>
    ''' Draws the primary language with headers and rows, then each secondary language as headers
    ''' only, on its own layer. It collects the languages whose draw call returned True. Example:
    ''' primary "de" and list "de","en","fr", where besides de only en succeeds, gives "de,en"; the
    ''' repeated "de" is skipped.
    ''' </summary>
    Private Function DrawMultiLanguageTable(ByRef ThisSheet As Sheet) As String

        Dim bTranslationFound As Boolean
        Dim pList As String = ""

        'First, all Labels from primary language, use layer "HEADERS"
        bTranslationFound = SetHeaderTexts(VALRETIATool.MyTranslations, PrimaryLanguage, True)

        ' With a second header line, the primary draw uses no separate header layer. Without it,
        ' headers go onto the primary language layer, which is created if missing.
        If UseSecondHeaderLine Then
            'HEADERS are on own layer
            If DrawTableAsGroup(ThisSheet, PrimaryLanguage, bTranslationFound, False, False, False) Then
                pList = PrimaryLanguage
            End If
        Else
            'HEADERS are on first line of table
            If DrawTableAsGroup(ThisSheet, PrimaryLanguage, bTranslationFound, False, True, True) Then
                pList = PrimaryLanguage
            End If
        End If

        For Each oLang In SecondaryLanguageList
            If oLang.Equals(PrimaryLanguage) Then Continue For

            ' Without a second header line, the secondary language fills Text like a primary one.
            ' With it, Text is cleared and the translation goes to SecondText, so
            ' TextBox2Languages draws it in the secondary band.
            bTranslationFound = SetHeaderTexts(VALRETIATool.MyTranslations, oLang, Not UseSecondHeaderLine)
            ' HeaderOnly = True skips the data rows, but the row loop still advances y, so the
            ' header lands where it sits in the primary table.
            If DrawTableAsGroup(ThisSheet, oLang, bTranslationFound, True, False, False) Then
                If pList <> "" Then pList += ","
                pList += oLang
            End If

        Next

        Return pList

    End Function

    ''' <summary>
    ''' ' Draw table as group
    ''' </summary>
    ''' <param name="ThisSheet"></param>
    ''' <param name="Language"></param>
    ''' <param name="TranslationFound"></param>
    ''' <param name="HeaderOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DrawTableAsGroup(ThisSheet As Sheet, Language As String, TranslationFound As Boolean, HeaderOnly As Boolean, HeaderOnOwnLayer As Boolean, ForceLayerCreate As Boolean) As Boolean
        ' Delete existing table
        ' change current layer
        ' create new Group
        Dim ThisSheetLayers As SE_Layers(Of MyDraftLayer)
        ' Three setups come before drawing. An empty Language deletes the table and creates a new
        ' group. The primary language deletes the table, ensures its layer (creating it only with
        ' ForceLayerCreate, failing when headers need their own layer) and creates the group. A
        ' secondary language activates or creates its layer and looks up the existing group by
        ' GroupName. The result is FoundTranslation, set in the language branches from
        ' TranslationFound.
        Dim FoundTranslation As Boolean = False
        Dim xs, ys, y_delta As Double
        Dim x_positive As Boolean
        Dim oAdded_Headers As Boolean = False

        Dim oGroups As SolidEdgeFrameworkSupport_VALRETIA.Groups = Nothing
        Dim oGroup As SolidEdgeFrameworkSupport_VALRETIA.Group = Nothing

        'on sheet create new tolerance table...
        If ThisSheet Is Nothing Then
            DrawTableAsGroup = False
            Exit Function
        End If
        ThisSheetLayers = New SE_Layers(Of MyDraftLayer)(ThisSheet)

        'deselect all objects...
        ThisSheet.Application.ActiveSelectSet.RemoveAll()

        If Language = "" Then 'primary language but headers on own layer

            DeleteTable(ThisSheet)
            oGroups = ThisSheet.Groups
            Try
                ' If the group cannot be created, the draw ends with False and nothing is drawn.
                oGroup = oGroups.Add(GroupName)
                oGroup.Locatable = AllowTableMove
            Catch ex As Exception
                oGroup = Nothing
                Return False
            End Try

        Else 'on selected language layers delete exisiting tolerance table and create new one


            ' The current layer state is saved so PopLayers can restore it after the language
            ' layer has been activated.
            ThisSheetLayers.PushLayers()
            'If we add a secondary language, we don't care about the number of rows in primary language
            If Language = PrimaryLanguage Then
                'Check, if table has to be deleted, then draw on primary language layer
                DeleteTable(ThisSheet)
                'instead of primary language layers, take the header layer....
                If Not ThisSheetLayers.ActivateLayer(ThisSheet, Language) Then
                    If ForceLayerCreate Then
                        ThisSheetLayers.Add(ThisSheet, Language)
                    Else
                        If HeaderOnOwnLayer Then
                            Return False
                        End If
                    End If
                End If
                If TranslationFound = False Then FoundTranslation = True
                ' Layers are restored before the group is added and saved again right after.
                ThisSheetLayers.PopLayers(ThisSheet)
                'everytime for the primary language, delete older group
                oGroups = ThisSheet.Groups

                Try
                    oGroup = oGroups.Add(GroupName)
                    oGroup.Locatable = AllowTableMove
                Catch ex As Exception
                    oGroup = Nothing
                    Return False
                End Try


                ThisSheetLayers.PushLayers()
                ' With headers on their own layer, the language layer is made active for the
                ' header drawn next.
                If HeaderOnOwnLayer Then ThisSheetLayers.ActivateLayer(ThisSheet, Language)

            Else
                'first check, if the translation is available
                If ThisSheetLayers.ActivateLayer(ThisSheet, Language) = False Then
                    If ForceLayerCreate Then
                        ThisSheetLayers.Add(ThisSheet, Language)
                        If ThisSheetLayers.ActivateLayer(ThisSheet, Language) = False Then Return False
                    Else
                        Return False
                    End If
                End If

                If TranslationFound = False Then FoundTranslation = True

                'Find primary language group
                oGroups = ThisSheet.Groups
                ' Boxes of a secondary language are added to the group found here by GroupName
                ' instead of to a new group.
                For i As Integer = 1 To oGroups.Count
                    oGroup = oGroups.Item(i)
                    'find the table group
                    If oGroup.UserDefinedName.ToLower = GroupName.ToLower Then
                        Exit For
                    End If
                    ToolBase.ReleaseCOM(oGroup)
                Next
            End If
        End If

        xs = StartX
        ys = StartY
        ' xs and ys become the position of the first line, and y_delta the signed step between
        ' lines; see InitTableDraw.
        InitTableDraw(xs, ys, x_positive, y_delta)

        ' The header is drawn before the rows when it sits at the reference side: on top with a
        ' top corner, or at the bottom with a bottom corner. Otherwise it is drawn after the rows,
        ' at the far end. Example: TopLeft, StartY 0.2, RowHeight 0.0035 puts the header at y
        ' 0.1965 and the first row at 0.193; a second header line moves the rows a further
        ' SecondHeaderHeight lower, to 0.1905.
        If (HeaderDisplay = EHeaderDisplayType.HeaderTop And (ReferencePointPosition = ETablePosition.TopLeft Or ReferencePointPosition = ETablePosition.TopRight)) Or
            (HeaderDisplay = EHeaderDisplayType.HeaderBottom And (ReferencePointPosition = ETablePosition.BottomLeft Or ReferencePointPosition = ETablePosition.BottomRight)) Then

            If HeaderOnOwnLayer Then ThisSheetLayers.ActivateLayer(ThisSheet, Language)
            ZeichneKopfzeile(ThisSheet, oGroup, xs, ys, x_positive)
            ys = ys + y_delta
            If UseSecondHeaderLine Then
                ys += Math.Sign(y_delta) * (SecondHeaderHeight)
            End If
        Else
            oAdded_Headers = True
        End If

        ' When rows are drawn and headers have their own layer, the saved layer is restored so the
        ' rows go onto the layer that was active before.
        If HeaderOnOwnLayer And HeaderOnly = False Then
            'first all headers, then all rows
            ThisSheetLayers.PopLayers(ThisSheet)

        End If

        For Each ThisRow In _Rows
            If HeaderOnly = False Then
                'Create Group for all Data Elements
                ZeichneDatenZeile(ThisSheet, oGroup, ThisRow, xs, ys, x_positive)
            End If
            ys = ys + y_delta
        Next
        'immer die Kopfzeile zeichnen
        If oAdded_Headers = True Then
            ' The layer state may already have been restored above, so it is saved again before
            ' the header layer is activated for a header at the far end.
            If Not ThisSheetLayers.LayersPushed Then
                ThisSheetLayers.PushLayers()
            End If
            If HeaderOnOwnLayer Then
                ThisSheetLayers.ActivateLayer(ThisSheet, Language)
            End If
            ZeichneKopfzeile(ThisSheet, oGroup, xs, ys, x_positive)
        End If

        ThisSheetLayers.PopLayers(ThisSheet)

        ToolBase.ReleaseCOM(oGroups)
        ToolBase.ReleaseCOM(oGroup)

        DrawTableAsGroup = FoundTranslation

    End Function

    ''' <summary>
    ''' Draws a single-language table onto LayerName without a group. The layer is activated (or
    ''' created and activated) and its text boxes cleared. Header and rows are then placed as in
    ''' DrawTableAsGroup. Finally the layer is made non-locatable and the previous layer state is
    ''' restored.
    ''' </summary>
    Private Sub DrawTableOnLayer(ByVal ThisSheet As Sheet)

        Dim oSheetLayers As SE_Layers(Of MyDraftLayer)

        Dim oTextBoxes As TextBoxes
        Dim x_start, y_start, y_delta As Double
        Dim bHeaderX_Positiv As Boolean
        Dim bHeaderNotFirst As Boolean

        'on sheet create new tolerance table...
        If ThisSheet Is Nothing Then Exit Sub
        oSheetLayers = New SE_Layers(Of MyDraftLayer)(ThisSheet)
        oTextBoxes = Nothing
        bHeaderNotFirst = False

        oSheetLayers.PushLayers()
        If oSheetLayers.ActivateLayer(ThisSheet, LayerName) Then
            Dim oLayer As Layer
            oTextBoxes = ThisSheet.TextBoxes
            oLayer = oSheetLayers.LookupByName(ThisSheet, LayerName)
            ' Only boxes on this layer are deleted; other layers on the sheet keep their content.
            ClearLayerTable(oTextBoxes, oLayer)

            ToolBase.ReleaseCOM(oTextBoxes)
            ToolBase.ReleaseCOM(oLayer)
        Else
            oSheetLayers.Add(ThisSheet, LayerName)
            oSheetLayers.ActivateLayer(ThisSheet, LayerName)
        End If

        x_start = StartX
        y_start = StartY
        InitTableDraw(x_start, y_start, bHeaderX_Positiv, y_delta)

        ' The choice of drawing the header before or after the rows follows the same rule as
        ' DrawTableAsGroup.
        If (HeaderDisplay = EHeaderDisplayType.HeaderTop And (ReferencePointPosition = ETablePosition.TopLeft Or ReferencePointPosition = ETablePosition.TopRight)) Or
            (HeaderDisplay = EHeaderDisplayType.HeaderBottom And (ReferencePointPosition = ETablePosition.BottomLeft Or ReferencePointPosition = ETablePosition.BottomRight)) Then

            ' Passing Nothing as the group makes the drawing routines skip grouping, so the boxes
            ' stay loose on the layer.
            ZeichneKopfzeile(ThisSheet, Nothing, x_start, y_start, bHeaderX_Positiv)
            y_start = y_start + y_delta
            If UseSecondHeaderLine Then
                y_start += Math.Sign(y_delta) * (SecondHeaderHeight)
            End If
        Else
            bHeaderNotFirst = True
        End If


        For Each aRow In _Rows
            ZeichneDatenZeile(ThisSheet, Nothing, aRow, x_start, y_start, bHeaderX_Positiv)
            y_start = y_start + y_delta
        Next

        'immer eine Kopfzeile
        If bHeaderNotFirst Then
            ZeichneKopfzeile(ThisSheet, Nothing, x_start, y_start, bHeaderX_Positiv)
        End If

        'End of drawing the table, get the layer and set the locatable attribute

        Dim tempLayer As Layer
        tempLayer = oSheetLayers.LookupByName(ThisSheet, LayerName)
        tempLayer.Locatable = False
        oSheetLayers.PopLayers(ThisSheet)

        ToolBase.ReleaseCOM(tempLayer)
        ToolBase.ReleaseCOM(oTextBoxes)

    End Sub

    ''' <summary>
    ''' Turns ReferencePointPosition into the drawing direction and the position of the first line.
    ''' Boxes extend upward from their y, so top corners start one RowHeight below StartY and step
    ''' down, while bottom corners start at StartY and step up. Example: BottomRight with StartY 0.2
    ''' and RowHeight 0.0035 leaves yStart at 0.2, sets YDelta to 0.0035 and XDirection to False.
    ''' </summary>
    Private Sub InitTableDraw(ByRef xStart As Double, ByRef yStart As Double, ByRef XDirection As Boolean, ByRef YDelta As Double)
        'Initialize the table -> the y-coordinate for the uppermost or lowermost element and move the drawing position if necessary

        Select Case ReferencePointPosition
            Case ETablePosition.TopLeft
                XDirection = True
                YDelta = -RowHeight
                yStart = yStart - RowHeight
            Case ETablePosition.TopRight
                XDirection = False
                YDelta = -RowHeight
                yStart = yStart - RowHeight
            Case ETablePosition.BottomLeft
                XDirection = True
                YDelta = RowHeight
            Case ETablePosition.Undefined, ETablePosition.BottomRight
                XDirection = False
                YDelta = RowHeight
            ' Any other value leaves all four ByRef arguments as passed.
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Fills the headers from the translation section for Lang. As primary, the translation goes
    ''' into Text and SecondText is cleared; otherwise it goes into SecondText and Text is cleared.
    ''' Returns True when at least one header got a non-empty translation, so one translated column
    ''' is enough.
    ''' </summary>
    Private Function SetHeaderTexts(ByVal TransDict As LangTranslations, Lang As String, IsPrimary As Boolean) As Boolean

        Dim FoundTranslation As Boolean = False

        If IsPrimary Then
            'Set just the primary translation text, clear the possible secondarytext
            For header As Integer = 0 To ColumnCount - 1
                Headers(header).Text = TransDict.GetTranslation("ClsTab_HEADERS", Lang, Headers(header).Key)
                'if the word is not empty, consider a translation as found
                If Not String.IsNullOrEmpty(Headers(header).Text) Then FoundTranslation = True

                Headers(header).SecondText = ""
            Next
        Else
            'Clear the primary and set just the secondary translation text
            For header As Integer = 0 To ColumnCount - 1
                Headers(header).Text = ""
                Headers(header).SecondText = TransDict.GetTranslation("ClsTab_HEADERS", Lang, Headers(header).Key)
                'if the word is not empty, consider a translation as found
                If Not String.IsNullOrEmpty(Headers(header).SecondText) Then FoundTranslation = True
            Next
        End If

        Return FoundTranslation

    End Function

    ''' <summary>
    ''' Merges the areas of all text boxes in the group named by the first group name, ignoring
    ''' case. Returns Nothing for a missing sheet and an empty SEArea when no group matches.
    ''' </summary>
    Private Function ReadExistingTableArea(ByVal ThisSheet As Sheet) As SEArea

        If ThisSheet Is Nothing Then ReadExistingTableArea = Nothing : Exit Function
        Dim oGroups As SolidEdgeFrameworkSupport_VALRETIA.Groups = ThisSheet.Groups

        Dim oGroup As SolidEdgeFrameworkSupport_VALRETIA.Group = Nothing
        Dim oTexts As TextBoxes = Nothing
        Dim NewArea As New SEArea

        For i As Integer = 1 To oGroups.Count
            Try

                ' The Finally releases the group on every pass, including the early Exit Function
                ' after a match.
                oGroup = oGroups.Item(i)
                'find the table group in primary language!!!!
                If oGroup.UserDefinedName.ToLower = _MultiLangGroupNames(0).ToLower Then
                    Try
                        oTexts = oGroup.TextBoxes
                        For j As Integer = 1 To oTexts.Count
                            NewArea.AddArea(New SEArea(oTexts.Item(j)))
                        Next
                    Finally
                        ToolBase.ReleaseCOM(oTexts)
                    End Try
                    ' The collection is released here because Exit Function skips the release
                    ' after the loop.
                    ToolBase.ReleaseCOM(oGroups)
                    ReadExistingTableArea = NewArea
                    Exit Function
                End If
            Finally
                ToolBase.ReleaseCOM(oGroup)
            End Try
        Next
        ToolBase.ReleaseCOM(oGroups)
        ReadExistingTableArea = New SEArea
    End Function


    ''' <summary>
    ''' Draws, for each shown header, one box of HeaderHeight, or a stacked pair with a frame when
    ''' the second header line is used, and adds them to ElementsGroup when one is given. In the
    ''' negative direction columns are placed from last to first, ending at XPos. Example: widths
    ''' 0.01 and 0.02 with XPos 0.1 put column 1 at 0.08–0.1 and column 0 at 0.07–0.08. Header boxes
    ''' use left alignment regardless of TextHAlign.
    ''' </summary>
    Private Sub ZeichneKopfzeile(ByVal ThisSheet As Sheet, ByVal ElementsGroup As SolidEdgeFrameworkSupport_VALRETIA.Group, ByVal XPos As Double, ByVal YPos As Double, ByVal XPositiveDirection As Boolean)
        'Creates the headers beginning with the element on xpos. If XPositiveDirection is True, the elements start with the element on XPos
        'else they end with the element on XPos (table is drawn horizontally)
        Dim SETextBoxes As TextBoxes = ThisSheet.TextBoxes
        Dim x, y As Double
        Dim tempSE_Elements As New List(Of SolidEdgeFrameworkSupport_VALRETIA.TextBox)

        x = XPos : y = YPos

        If XPositiveDirection Then
            For i As Integer = 0 To ColumnCount - 1
                If Headers(i).Show Then
                    If UseSecondHeaderLine = True Then
                        Dim pList = TextBox2Languages(SETextBoxes, x, y, Headers(i).Text, Headers(i).SecondText, Headers(i).Width, HeaderHeight,
                                   SecondHeaderHeight, TextHorizontalAlignmentConstants.msoTextHorizontalAlignmentLeft)
                        tempSE_Elements.AddRange(pList)
                    Else
                        tempSE_Elements.Add(TextNormal(SETextBoxes, x, y, Headers(i).Text, Headers(i).Width, HeaderHeight, TextHorizontalAlignmentConstants.msoTextHorizontalAlignmentLeft))
                    End If
                    x = x + Headers(i).Width
                End If
            Next
        Else
            For i As Integer = ColumnCount - 1 To 0 Step -1
                If Headers(i).Show Then
                    ' Subtracting before drawing makes XPos the right edge of the last column.
                    x = x - Headers(i).Width
                    If UseSecondHeaderLine = True Then
                        Dim pList = TextBox2Languages(SETextBoxes, x, y, Headers(i).Text, Headers(i).SecondText, Headers(i).Width, HeaderHeight,
                                   SecondHeaderHeight, TextHorizontalAlignmentConstants.msoTextHorizontalAlignmentLeft)
                        tempSE_Elements.AddRange(pList)
                    Else
                        tempSE_Elements.Add(TextNormal(SETextBoxes, x, y, Headers(i).Text, Headers(i).Width, HeaderHeight, TextHorizontalAlignmentConstants.msoTextHorizontalAlignmentLeft))
                    End If
                End If
            Next
        End If

        ' Errors while grouping or releasing are ignored, so drawn boxes stay on the sheet even if
        ' they were not grouped.
        Try
            If ElementsGroup IsNot Nothing AndAlso tempSE_Elements.Count > 0 Then
                ' The selection set is emptied before grouping; the boxes are then passed as an
                ' array together with their count.
                CType(ThisSheet.Document, DraftDocument).SelectSet.RemoveAll()
                Dim oTextboxes(tempSE_Elements.Count - 1) As SolidEdgeFrameworkSupport_VALRETIA.TextBox
                For i As Integer = 0 To tempSE_Elements.Count - 1
                    oTextboxes(i) = tempSE_Elements(i)
                Next
                ElementsGroup.AddToGroup(tempSE_Elements.Count, oTextboxes)
                For i As Integer = 0 To tempSE_Elements.Count - 1
                    ' The array slots are cleared before each box is handed to
                    ' ToolBase.ReleaseCOM.
                    oTextboxes(i) = Nothing
                Next
            End If

            For Each myElement As SolidEdgeFrameworkSupport_VALRETIA.TextBox In tempSE_Elements
                ToolBase.ReleaseCOM(myElement)
            Next
            tempSE_Elements.Clear()
        Catch ex As Exception
        End Try
        ToolBase.ReleaseCOM(SETextBoxes)
    End Sub

    ''' <summary>
    ''' Places cells like ZeichneKopfzeile, but the loop runs over the row's own cells while widths
    ''' and visibility come from Headers by index. Box height is Row.Height, alignment is the cell's
    ''' TextHAlign, and IsHalf cells are created with TextHalbe.
    ''' </summary>
    Private Sub ZeichneDatenZeile(ByVal ThisSheet As Sheet, ByVal ElementsGroup As SolidEdgeFrameworkSupport_VALRETIA.Group, ByVal Row As RowInfo, ByVal XPos As Double, ByVal YPos As Double, ByVal XPositiveDirection As Boolean)
        'Draws one Datarow
        'First the cells are created beginning with the element on XPos. If XPositiveDirection is True, the elements start with the element on XPos
        'else they end with the element on XPos (table is drawn horizontally), the row has the height RowHeight
        Dim SETextBoxes As TextBoxes = ThisSheet.TextBoxes


        Dim x, y As Double
        Dim tempSE_Elements As New List(Of SolidEdgeFrameworkSupport_VALRETIA.TextBox)

        x = XPos : y = YPos

        If XPositiveDirection Then
            For i As Integer = 0 To Row.RowCells.Count - 1
                If Headers(i).Show Then
                    If Row.RowCells(i).IsHalf Then
                        tempSE_Elements.Add(TextHalbe(SETextBoxes, x, y, Row.RowCells(i).Text, Headers(i).Width, Row.Height, Row.RowCells(i).TextHAlign))
                    Else
                        tempSE_Elements.Add(TextNormal(SETextBoxes, x, y, Row.RowCells(i).Text, Headers(i).Width, Row.Height, Row.RowCells(i).TextHAlign))
                    End If
                    x = x + Headers(i).Width
                End If
            Next
        Else
            For i As Integer = Row.RowCells.Count - 1 To 0 Step -1
                If Headers(i).Show Then
                    x = x - Headers(i).Width
                    If Row.RowCells(i).IsHalf Then
                        tempSE_Elements.Add(TextHalbe(SETextBoxes, x, y, Row.RowCells(i).Text, Headers(i).Width, Row.Height, Row.RowCells(i).TextHAlign))
                    Else
                        tempSE_Elements.Add(TextNormal(SETextBoxes, x, y, Row.RowCells(i).Text, Headers(i).Width, Row.Height, Row.RowCells(i).TextHAlign))
                    End If
                End If
            Next
        End If

        Try
            ' Grouping follows the same steps as for the header.
            If ElementsGroup IsNot Nothing AndAlso tempSE_Elements.Count > 0 Then
                CType(ThisSheet.Document, DraftDocument).SelectSet.RemoveAll()
                Dim oTextboxes(tempSE_Elements.Count - 1) As SolidEdgeFrameworkSupport_VALRETIA.TextBox
                For i As Integer = 0 To tempSE_Elements.Count - 1
                    oTextboxes(i) = tempSE_Elements(i)
                Next
                ElementsGroup.AddToGroup(tempSE_Elements.Count, oTextboxes)
                For i As Integer = 0 To tempSE_Elements.Count - 1
                    oTextboxes(i) = Nothing
                Next
            End If

            For Each myElement As SolidEdgeFrameworkSupport_VALRETIA.TextBox In tempSE_Elements
                ToolBase.ReleaseCOM(myElement)
            Next
            tempSE_Elements.Clear()
        Catch ex As Exception
        End Try
        ToolBase.ReleaseCOM(SETextBoxes)
    End Sub

    ''' <summary>
    ''' Deletes every sheet text box whose layer name equals TableLayer's name, walking from the end
    ''' so deletions do not shift unvisited indexes. A missing or empty layer is left alone.
    ''' </summary>
    Private Sub ClearLayerTable(ByRef TableTextBoxes As TextBoxes, ByRef TableLayer As Layer)
        If TableLayer Is Nothing Then Exit Sub
        If TableLayer.IsEmpty Then Exit Sub
        Dim LayName As String = TableLayer.Name

        For i As Integer = TableTextBoxes.Count To 1 Step -1
            If TableTextBoxes.Item(i).Layer = LayName Then
                TableTextBoxes.Item(i).Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates a bordered box inset by Padding on all sides, applies font, size and alignment, then
    ''' sets its height to the full Height. Y acts as the lower edge: with Y 0.1, Height 0.0035 and
    ''' Padding 0.0005 the corners lie at y 0.1005 and 0.103. If the box cannot be created the
    ''' result is Nothing; a later failure returns the box with the settings made so far.
    ''' </summary>
    Private Function TextNormal(ByVal oTextBoxes As TextBoxes, ByVal X As Double, ByVal Y As Double, ByVal Text As String, ByVal Width As Double, ByVal Height As Double, ByVal HAlign As TextHorizontalAlignmentConstants) As SolidEdgeFrameworkSupport_VALRETIA.TextBox
        'Creates one standard text box with the textvalue Text.
        'Width is the box width, Height the box height. X is the left x coordinate for the box, Y the upper y coordinate
        Dim oTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim oTextEdit As TextEdit = Nothing

        Try

            'Create a new text box 
            oTextBox = oTextBoxes.AddByTwoPoints(X + Padding, Y + Padding, 0.0, X + Width - Padding, Y + Height - Padding, 0.0)
            oTextEdit = oTextBox.Edit

            oTextBox.Text = Text
            oTextBox.BorderLineStyle = "Continuous"
            oTextBox.BorderLineWidth = LineWidth
            oTextBox.BorderType = TextBorderTypeConstants.msoTextBorderTypeBox
            oTextBox.BorderOffset = Padding

            oTextEdit.TextSize = FontSize
            oTextEdit.Font = Font
            oTextEdit.HorizontalAlignment = HAlign

            SetTextEditDefaults(oTextEdit)

            oTextBox.Height = Height

        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(oTextEdit)
        End Try
        TextNormal = oTextBox

    End Function

    ''' <summary>
    ''' Creates up to three boxes over the x range X+Padding to X+Width−Padding. The upper and lower
    ''' text boxes are each created only when their text is non-empty, and a bordered frame spanning
    ''' both only when PrimaryText is non-empty. For top corners the primary text sits above Y and
    ''' the secondary below; for other corners the secondary text takes the band from Y upward, with
    ''' the primary above it. The secondary text is scaled by SecondTextScale.
    ''' </summary>
    Private Function TextBox2Languages(ByRef oTextBoxes As TextBoxes, ByVal X As Double, ByVal Y As Double, ByVal PrimaryText As String, ByVal SecondaryText As String, ByVal Width As Double, ByVal PrimaryHeight As Double, ByVal SecondaryHeight As Double, ByVal HAlign As TextHorizontalAlignmentConstants) As List(Of SolidEdgeFrameworkSupport_VALRETIA.TextBox)

        'Draws two texts, one above the other a frame around

        Dim ResTextbox As New List(Of SolidEdgeFrameworkSupport_VALRETIA.TextBox)
        Dim TextBorderBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim tempTextbox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim tempTextEdit As TextEdit = Nothing
        Dim tempTextbox2 As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim tempTextEdit2 As TextEdit = Nothing

        Dim TopText As String = PrimaryText
        Dim LowText As String = SecondaryText
        Dim TopScale As Double = 1.0
        Dim LowScale As Double = _SecondTextScale

        'define boundaries for all textboxes
        Dim x1 As Double = X + _Padding
        Dim x2 As Double = X + Width - Padding
        Dim y1 As Double
        Dim y2 As Double
        Dim y3 As Double

        'shift texts if necessary
        If ReferencePointPosition = ETablePosition.TopLeft Or ReferencePointPosition = ETablePosition.TopRight Then
            ' First Language is Above
            TopText = PrimaryText
            LowText = SecondaryText
            ' Example for top corners: Y 0.1, PrimaryHeight 0.0035, SecondaryHeight 0.0025,
            ' Padding 0.0005 give y1 0.103, y2 0.1 and y3 0.098, so the secondary band lies below
            ' Y.
            y1 = Y + PrimaryHeight - Padding
            y2 = Y
            y3 = y2 - SecondaryHeight + Padding

            TopScale = 1.0
            LowScale = _SecondTextScale
        Else
            TopText = SecondaryText
            LowText = PrimaryText
            ' With the same values for other corners, y1 is 0.1005, y2 0.1025 and y3 0.1055; the
            ' first box created holds the secondary text in the lower band.
            y1 = Y + Padding
            y2 = Y + SecondaryHeight
            y3 = y2 + PrimaryHeight - Padding

            TopScale = SecondTextScale
            LowScale = 1.0
        End If

        Try
            'create language on top of box (one textbox  with higher font size)
            If Not String.IsNullOrEmpty(TopText) Then
                tempTextbox = oTextBoxes.AddByTwoPoints(x1, y1, 0.0, x2, y2, 0.0)
                ResTextbox.Add(tempTextbox)
                tempTextEdit = tempTextbox.Edit

                tempTextEdit.TextSize = FontSize * TopScale
                tempTextEdit.Font = Font
                tempTextEdit.HorizontalAlignment = HAlign

                tempTextbox.Text = TopText
                SetTextEditDefaults(tempTextEdit)

            End If

            'second language below the first
            If Not String.IsNullOrEmpty(LowText) Then
                tempTextbox2 = oTextBoxes.AddByTwoPoints(x1, y2, 0.0, x2, y3, 0.0)
                ResTextbox.Add(tempTextbox2)
                tempTextEdit2 = tempTextbox2.Edit
                tempTextEdit2.TextSize = FontSize * LowScale
                tempTextEdit2.Font = Font
                tempTextEdit2.HorizontalAlignment = HAlign

                tempTextbox2.Text = LowText
                SetTextEditDefaults(tempTextEdit2)

            End If

            'create border box around both textboxes
            If Not String.IsNullOrEmpty(PrimaryText) Then
                ' Only the frame carries a border. With an empty PrimaryText, as in headers of
                ' secondary languages, no frame is drawn.
                TextBorderBox = oTextBoxes.AddByTwoPoints(x1, y1, 0.0, x2, y3, 0.0)
                ResTextbox.Add(TextBorderBox)
                TextBorderBox.BorderLineStyle = "Continuous"
                TextBorderBox.BorderLineWidth = LineWidth
                TextBorderBox.BorderType = TextBorderTypeConstants.msoTextBorderTypeBox
                TextBorderBox.BorderOffset = Padding
            End If
        Finally
            ' Only the text edits are released here; the boxes go back to the caller for grouping
            ' and release.
            ToolBase.ReleaseCOM(tempTextEdit)
            ToolBase.ReleaseCOM(tempTextEdit2)
        End Try

        Return ResTextbox

    End Function

    ''' <summary>
    ''' Builds the same box as TextNormal but with half the font size, e.g. FontSize 2 gives 1. The
    ''' box dimensions stay unchanged.
    ''' </summary>
    Private Function TextHalbe(ByVal SETextBoxes As TextBoxes, ByVal X As Double, ByVal Y As Double, ByVal Text As String, ByVal Width As Double, ByVal Height As Double, ByVal HAlign As TextHorizontalAlignmentConstants) As SolidEdgeFrameworkSupport_VALRETIA.TextBox
        'Creates one text box, half normal height
        'Width is the box width, Height the box height. X is the left x coordinate for the box, Y the upper y coordinate
        Dim oTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim textEdit As TextEdit = Nothing

        Try

            'Create a new text box 
            oTextBox = SETextBoxes.AddByTwoPoints(X + Padding, Y + Padding, 0.0, X + Width - Padding, Y + Height - Padding, 0.0)
            textEdit = oTextBox.Edit

            oTextBox.Text = Text
            oTextBox.BorderLineStyle = "Continuous"
            oTextBox.BorderLineWidth = LineWidth
            oTextBox.BorderType = TextBorderTypeConstants.msoTextBorderTypeBox
            oTextBox.BorderOffset = Padding

            textEdit.TextSize = FontSize / 2
            textEdit.Font = Font
            textEdit.HorizontalAlignment = HAlign

            SetTextEditDefaults(textEdit)

            oTextBox.Height = Height

        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(textEdit)
        End Try
        TextHalbe = oTextBox

    End Function

    ''' <summary>
    ''' Applied to every text edit the table creates: zero spacing before and after, and single line
    ''' spacing.
    ''' </summary>
    Private Sub SetTextEditDefaults(textEdit As TextEdit)
        textEdit.BeforeSpacing = 0.0
        textEdit.AfterSpacing = 0.0
        textEdit.LineSpacing = 1.0
        textEdit.LineSpacingType = TextLineSpacingTypeConstants.msoTextLineSpacingSingle
    End Sub

#End Region

#Region "Table Cells"

    ''' <summary>
    ''' Describes one column. Key is the translation lookup key and the initial text, Text and
    ''' SecondText are the two header lines, Width applies to every cell of the column, and Show
    ''' decides whether the column is drawn at all.
    ''' </summary>
    Friend Class HeaderInfo


#Region "contructor"
        Public Sub New(ByVal i As Integer)
            ' The index is fixed at creation as the header's position in Headers.
            _index = i
        End Sub
#End Region

#Region "property"

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get

        End Property

        Public Property Key As String
        Public Property Text As String
        Public Property TextHAlign As TextHorizontalAlignmentConstants

        Public Property SecondText As String
        Public Property SecondTextHAlign As TextHorizontalAlignmentConstants

        Public Property Width As Double
        Public Property Show As Boolean


#End Region

#Region "Overloads Runs"
        Public Overrides Function ToString() As String
            ' Returns the backing field of Text, so it shows the current header text.
            Return _Text
        End Function
#End Region

#Region "private fields"

        Private _index As Integer
#End Region

    End Class

    ''' <summary>
    ''' One table line. RowCells holds one cell per column as of the moment AddRow created it, and
    ''' Height is the drawn box height for that row.
    ''' </summary>
    Friend Class RowInfo
#Region "constructor"
        Public Sub New(ByVal i As Integer)
            _index = i
            RowCells = New List(Of RowCell)
        End Sub
#End Region

#Region "private fields"

        Private _index As Integer

#End Region

#Region "property"

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property
        Public Property RowCells() As List(Of RowCell)
        Public Property Height() As Double

#End Region

#Region "Overloads Runs"
        Public Overrides Function ToString() As String
            Return "Cells (" + RowCells.Count.ToString + ")"
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Holds the text and alignment of one cell; IsHalf makes it draw with TextHalbe at half font
    ''' size. AddRow replaces the left default alignment with the column header's alignment.
    ''' </summary>
    Friend Class RowCell

#Region "constructor"
        Public Sub New()
            IsHalf = False
            TextHAlign = TextHorizontalAlignmentConstants.msoTextHorizontalAlignmentLeft
        End Sub
#End Region

#Region "property"

        Public Property Text As String
        Public Property IsHalf As Boolean
        Public Property TextHAlign As TextHorizontalAlignmentConstants

#End Region

    End Class

#End Region

#Region "shared fields"

    ''' <summary>
    ''' HeaderTop and HeaderBottom decide, together with ReferencePointPosition, whether the header
    ''' is drawn before or after the rows.
    ''' </summary>
    Public Enum EHeaderDisplayType
        HideHeader = 0
        HeaderTop = 1
        HeaderBottom = 2
    End Enum

#End Region

#Region "private fields"

    ''' <summary>
    ''' Candidate layer names; the first is used for drawing and lookup, and DeleteTable clears all
    ''' of them.
    ''' </summary>
    Private _SingleLangLayerNames As List(Of String)
    ''' <summary>
    ''' Candidate group names, used the same way as the layer names; ReadExistingTableArea matches
    ''' only the first.
    ''' </summary>
    Private _MultiLangGroupNames As List(Of String)

    ''' <summary>
    ''' Starts at 0, so the constructor's ColumnCount = 1 creates the first header.
    ''' </summary>
    Private _columnCount As Integer

    ''' <summary>
    ''' Created at declaration so the constructor's ColumnCount assignment can add headers to it.
    ''' </summary>
    Private _Headers As New List(Of HeaderInfo)
    Private _Rows As New List(Of RowInfo)

#End Region

End Class
