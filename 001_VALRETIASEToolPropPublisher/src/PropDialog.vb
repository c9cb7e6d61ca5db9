''' <summary>
''' Shows an editable grid of document properties and writes edits back into
''' SE_PropMapping.PropertiesIntern. InitForm builds the grid once from SE_AskProperties.PropFields,
''' with a label in column 0 and an input in column 1 on the row whose index equals the field's
''' position. Every later method finds a field's control with GetControlFromPosition(1, index).
''' FillFormValues enables, colours and fills these controls for drafts, assemblies or other
''' documents, and loads material tables into the shared CboMaterial. The buttons push values back
''' through UpdatePropListFromForm, or refill rows from draft-view values, the file name or the
''' property mapping.
''' </summary>
Friend Class PropDialog

    ''' <summary>
    ''' InitForm runs only while this is False, and PropDialog_Load sets it right after, so the grid
    ''' rows are created once per instance while FillFormValues runs on every Load.
    ''' </summary>
    Private IsFormInialized As Boolean = False
#Region "Properties"

    ''' <summary>
    ''' Nothing until InitForm parses them from SE_AskProperties.DialogData; FillFormValues applies
    ''' them as BackColor of mandatory and ordinary fields.
    ''' </summary>
    Private MandColor As System.Drawing.Color = Nothing
    Private StdColor As System.Drawing.Color = Nothing
    Private CboMaterialList As System.Windows.Forms.ComboBox
    Private CboMaterial As System.Windows.Forms.ComboBox
    Private MaterialButton As System.Windows.Forms.Button
    ''' <summary>
    ''' Used by CboMaterial_DrawItem for every entry, independent of the combo's own Font, because
    ''' the combo is owner drawn.
    ''' </summary>
    Private myFont As New Font("Arial", 10, FontStyle.Regular)

    ''' <summary>
    ''' Filled by FillMaterialTableNames and read by FillMaterialNames and the context menu handler,
    ''' so FillMaterialTableNames must run before those two use it.
    ''' </summary>
    Private MatTableNames As List(Of String) = Nothing

    ''' <summary>
    ''' Passed to the material lookups in SE_AskProperties; the other application calls in this
    ''' class go through Tool_Commons.g_SEApp instead.
    ''' </summary>
    Public Property SEAppl As SolidEdgeFramework_VALRETIA.Application

    ''' <summary>
    ''' Read in BtnGetFromFilename_Click for EnablePropertyMapping, which decides whether the
    ''' mapping is tried before the plain name from the file.
    ''' </summary>
    Public Property GConfigMain As ToolGlobalPropertiesMain

    Public Property GConfigExt As ToolGlobalPropertiesExtended

#End Region

#Region "Form events and methods"

    ''' <summary>
    ''' Stores the current window position into PrivateConfig before SaveMyUserChanges, so the next
    ''' SetFormMode call in Load reopens the dialog there, then sets both OLE timeouts of g_SEApp to
    ''' 10000 after Load raised them to 600000.
    ''' </summary>
    Private Sub PropDialog_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        DialogPosition.GetCurrentLocation(Me, True,
                                         VALRETIATool.ToolOptions.PrivateConfig.Form1Left,
                                         VALRETIATool.ToolOptions.PrivateConfig.Form1Top)
        VALRETIATool.ToolOptions.SaveMyUserChanges()
        Dim val As Object = 10000
        Tool_Commons.g_SEApp.SetOLERequestPendingTimeout(val)
        Tool_Commons.g_SEApp.SetOLEServerBusyTimeout(val)
    End Sub
    ''' <summary>
    ''' Order matters: the timeouts are raised before InitForm and FillFormValues run their lookups,
    ''' the grid is built once, the window is placed from the saved coordinates, and only then are
    ''' values filled. A failing timeout call is swallowed by the empty Catch, so the dialog still
    ''' opens.
    ''' </summary>
    Private Sub PropDialog_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        Tool_Commons.g_Logging.IndentLog()
        Tool_Commons.g_Logging.WriteLog("DIAL", 3, "Form load begin")
        ' Keeps the dialog above the application window while it is open.
        Me.TopMost = True

        If Not Tool_Commons.g_SEApp Is Nothing Then
            Try
                Dim val As Object = 600000
                Tool_Commons.g_SEApp.SetOLERequestPendingTimeout(val)
                Tool_Commons.g_SEApp.SetOLEServerBusyTimeout(val)
            Catch ex As Exception
            End Try
        End If
        If Not IsFormInialized Then
            InitForm()
            IsFormInialized = True
        End If

        DialogPosition.SetFormMode(Me, Tool_Commons.g_SEApp, False, True,
                                    VALRETIATool.ToolOptions.PrivateConfig.Form1Left,
                                    VALRETIATool.ToolOptions.PrivateConfig.Form1Top)

        FillFormValues()

        Tool_Commons.g_Logging.WriteLog("DIAL", 3, "Form load end")
        Tool_Commons.g_Logging.UnindentLog()
    End Sub
    ''' <summary>
    ''' Each activation persists user options through SaveMyUserChanges, the same call FormClosing
    ''' makes.
    ''' </summary>
    Private Sub PropDialog_Activated(sender As Object, e As System.EventArgs) Handles MyBase.Activated
        Tool_Commons.g_Logging.WriteLog("DIAL", 3, "Form Activated")
        VALRETIATool.ToolOptions.SaveMyUserChanges()
    End Sub
    ''' <summary>
    ''' Puts the caret into the first focusable input by scanning column 1 from row 0; disabled rows
    ''' cannot take focus and are skipped. A TextBox found gets all its text selected so typing
    ''' replaces the value, and the scan stops at the first hit.
    ''' </summary>
    Private Sub PropDialog_Shown(sender As Object, e As System.EventArgs) Handles MyBase.Shown
        Dim i As Integer
        Me.Focus()

        Tool_Commons.g_Logging.WriteLog("DIAL", 3, "Form shown")

        For i = 0 To Me.InnerTableLayout.RowCount - 1
            Dim dataControl As Control = Me.InnerTableLayout.GetControlFromPosition(1, i)
            If dataControl IsNot Nothing AndAlso dataControl.CanFocus Then
                dataControl.Focus()
                Dim txtCtrl As TextBox = TryCast(dataControl, TextBox)
                If txtCtrl IsNot Nothing Then
                    txtCtrl.SelectionStart = 0
                    txtCtrl.SelectionLength = txtCtrl.Text.Length
                End If
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds the layout from SE_AskProperties.PropFields and DialogData: colours, localized
    ''' captions, width, one row per field plus a spare last row, and the positions of LblMatTabs
    ''' and BtnGetFromFilename in column 2. It creates controls but fills no values.
    ''' </summary>
    Private Sub InitForm()
        Tool_Commons.g_Logging.IndentLog()
        Tool_Commons.g_Logging.WriteLog("DIAL", 3, "InitForm")


        'if a colorstring starts with &H it is a hex value, get it with FromArgb(... , else FromName(...)
        If SE_AskProperties.DialogData.MandColor.StartsWith("&H") Then
            ' A string like "&H0000FF" is parsed by CInt as hex to 255; And &HFFFFFF keeps only
            ' the RGB part, and adding &HFF000000 (a negative Integer) sets the alpha byte to 255,
            ' giving opaque blue 0xFF0000FF. Any other text is taken as a colour name such as
            ' "Yellow".
            MandColor = System.Drawing.Color.FromArgb((CInt(SE_AskProperties.DialogData.MandColor) And &HFFFFFF) + &HFF000000)
        Else
            MandColor = System.Drawing.Color.FromName(SE_AskProperties.DialogData.MandColor)
        End If
        If SE_AskProperties.DialogData.StdColor.StartsWith("&H") Then
            StdColor = System.Drawing.Color.FromArgb((CInt(SE_AskProperties.DialogData.StdColor) And &HFFFFFF) + &HFF000000)
        Else
            StdColor = System.Drawing.Color.FromName(SE_AskProperties.DialogData.StdColor)
        End If

        'check if we have to show the FromFilename button
        Me.BtnGetFromFilename.Visible = False

        Dim iCode As Integer = 0

        MyBase.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.Title", iCode)

        ' Form width is both column widths plus a fixed 70, e.g. widths 150 and 250 give 470.
        Me.Width = SE_AskProperties.DialogData.nFieldWidth1 + SE_AskProperties.DialogData.nFieldWidth2 + 70

        Me.BtnOK.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.CommandOK", iCode)
        Me.BtnCancel.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.CommandCancel", iCode)
        Me.BtnFrom3D.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.CommandFrom3D", iCode)

        Me.ToolTip1.SetToolTip(Me.BtnFrom3D, VALRETIATool.MyNls.GetNLString("PropertyDialog.CmdGetFrom3D_TTip", iCode))
        Me.ToolTip1.SetToolTip(Me.BtnGetFromFilename, VALRETIATool.MyNls.GetNLString("PropertyDialog.CmdGetFromFilename_TTip", iCode))

        ' One row per field plus one extra row at the end; row index i equals the field index,
        ' which FillFormValues, UpdateFormValues, UpdatePropListFromForm and the button handlers
        ' rely on.
        Me.InnerTableLayout.RowCount = SE_AskProperties.PropFields.Count + 1
        Me.InnerTableLayout.ColumnCount = 3

        'Adjust table widths to fields
        Me.InnerTableLayout.ColumnStyles(0).SizeType = SizeType.Absolute
        ' Columns 0 and 1 get fixed widths for labels and inputs; column 2 keeps its designer
        ' style and holds LblMatTabs or BtnGetFromFilename.
        Me.InnerTableLayout.ColumnStyles(0).Width = SE_AskProperties.DialogData.nFieldWidth1

        Me.InnerTableLayout.ColumnStyles(1).SizeType = SizeType.Absolute
        Me.InnerTableLayout.ColumnStyles(1).Width = SE_AskProperties.DialogData.nFieldWidth2


        Dim newText As Control
        Dim newLabel As Label
        Dim NextCellPosition As New TableLayoutPanelCellPosition
        Dim i As Integer
        ' Starts at the button height plus 2 so BtnGetFromFilename fits a row, and grows to a text
        ' box's height if that is taller; rows set before the growth keep the smaller height.
        Dim myRowHeight As Integer = Me.BtnGetFromFilename.Height + 2


        i = 0
        ' i advances together with fieldIndex, so every label and input lands on the row matching
        ' its field.
        For fieldIndex As Integer = 0 To SE_AskProperties.PropFields.Count - 1
            newLabel = New Label
            newLabel.Text = SE_AskProperties.PropFields(fieldIndex).DisplayName

            ' The material field uses the single shared CboMaterial, created on first use with
            ' owner drawing and its two handlers, and LblMatTabs moves to column 2 of this row. In
            ' drafts and assemblies the combo is emptied and disabled.
            If SE_AskProperties.PropFields(fieldIndex).IsMaterial Then
                NextCellPosition.Row = i
                NextCellPosition.Column = 2

                InnerTableLayout.SetCellPosition(LblMatTabs, NextCellPosition)

                If CboMaterial Is Nothing Then
                    CboMaterial = New ComboBox
                    CboMaterial.DrawMode = DrawMode.OwnerDrawFixed
                    AddHandler CboMaterial.SelectedIndexChanged, AddressOf CboMaterial_SelectedIndexChanged
                    AddHandler CboMaterial.DrawItem, AddressOf CboMaterial_DrawItem
                End If
                If SE_AskProperties.DialogData.bIsDraft Or SE_AskProperties.DialogData.bIsASM Then
                    newText = CboMaterial
                    CboMaterial.Text = ""
                    CboMaterial.Enabled = False
                    LblMatTabs.Enabled = False
                Else
                    newText = CboMaterial
                    CboMaterial.Enabled = True
                    LblMatTabs.Enabled = True
                End If
            Else
                Dim tmpTextBox As New TextBox
                newText = tmpTextBox

                If myRowHeight < tmpTextBox.Height Then
                    myRowHeight = tmpTextBox.Height
                Else

                End If

            End If

            ' Tab order follows row order, starting at 10 for row 0.
            newText.TabIndex = 10 + i

            ' RowStyles may hold fewer entries than rows: missing styles are appended, fixed
            ' height for field rows and percent for the spare last row, while existing ones are
            ' overwritten with the current fixed height.
            If i >= Me.InnerTableLayout.RowStyles.Count Then
                'We need to add a new row
                If i < Me.InnerTableLayout.RowCount - 1 Then
                    Me.InnerTableLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, myRowHeight))
                Else
                    Me.InnerTableLayout.RowStyles.Add(New RowStyle(SizeType.Percent))
                End If
            Else
                'Adjust RowHeight() to fields
                Me.InnerTableLayout.RowStyles(i).Height = myRowHeight
                Me.InnerTableLayout.RowStyles(i).SizeType = SizeType.Absolute
            End If


            Me.InnerTableLayout.Controls.Add(newLabel, 0, i)
            Me.InnerTableLayout.Controls.Add(newText, 1, i)

            newLabel.Dock = DockStyle.Fill
            newLabel.TextAlign = ContentAlignment.MiddleLeft

            ' Anchoring left and right stretches the input across column 1 while keeping its
            ' natural height.
            newText.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right

            ' BtnGetFromFilename moves to the row of a field with FilenameConnect; if several
            ' fields have it, the button ends on the last one, and its click handler finds the
            ' target field from that row.
            If SE_AskProperties.PropFields(fieldIndex).FilenameConnect Then
                'we found one
                NextCellPosition.Row = i
                NextCellPosition.Column = 2

                Me.InnerTableLayout.SetCellPosition(BtnGetFromFilename, NextCellPosition)
                BtnGetFromFilename.Visible = True
            End If


            i = i + 1
        Next

        'Calculate overall form height from the RowStyles and the RowCount
        Me.Height = CInt(TableLayoutPanel1.RowStyles(1).Height + TableLayoutPanel1.RowStyles(2).Height + TableLayoutPanel1.RowStyles(2).Height _
            + (Me.InnerTableLayout.RowCount + 1) * (Me.InnerTableLayout.RowStyles(0).Height + Me.InnerTableLayout.Padding.Top + Me.InnerTableLayout.Padding.Bottom))

        'Define the overall form  minimum size
        Dim minSize As New System.Drawing.Size(Me.Width, Me.Height)
        ' The height above adds row heights from TableLayoutPanel1 to (RowCount + 1) times the
        ' first inner row height plus top and bottom padding; with 5 fields RowCount is 6, so the
        ' inner part counts 7 rows. Width and height become the minimum, so the dialog can grow
        ' but not shrink below them.
        Me.MinimumSize = minSize

        Tool_Commons.g_Logging.WriteLog("DIAL", 3, "Init Form done")
        Tool_Commons.g_Logging.UnindentLog()

    End Sub

    ''' <summary>
    ''' Fills and enables the controls built by InitForm. A field is disabled with the form's
    ''' background when marked NoAsm in an assembly or NoDft in a draft; otherwise required fields
    ''' get MandColor and others StdColor. The first enabled row gets focus at the end.
    ''' </summary>
    Private Sub FillFormValues()
        Dim iCode As Integer

        Dim firstVisibleRow As Integer = -1
        Me.BtnFrom3D.Visible = SE_AskProperties.DialogData.bIsDraft
        Me.BtnFrom3D.Enabled = SE_AskProperties.DialogData.HasDrawingView

        For i = 0 To SE_AskProperties.PropFields.Count - 1
            Dim dataField As SE_AskProperties.PropertyField = SE_AskProperties.PropFields(i)
            Dim dataControl As Control = Me.InnerTableLayout.GetControlFromPosition(1, i)

            If dataField.NoAsm And SE_AskProperties.DialogData.bIsASM Then
                dataControl.Enabled = False

                dataControl.BackColor = Me.BackColor

            ElseIf dataField.NoDft And SE_AskProperties.DialogData.bIsDraft Then
                dataControl.Enabled = False

                dataControl.BackColor = Me.BackColor
            Else
                dataControl.Enabled = True

                If firstVisibleRow < 0 Then firstVisibleRow = i

                If dataField.ValueRequired Then
                    'highlight mandatory fields
                    dataControl.BackColor = Me.MandColor
                Else
                    'change back to standard color
                    dataControl.BackColor = Me.StdColor
                End If

            End If
            ' Assemblies show an empty combo, drafts show the model's material text without a
            ' list, and other documents load the table menu and material list and enable combo and
            ' label. The context menu is attached to the grid only when LblMatTabs ends up
            ' enabled.
            If dataField.IsMaterial Then
                LblMatTabs.Enabled = False
                CboMaterial.Enabled = False

                If SE_AskProperties.DialogData.bIsASM Then
                    CboMaterial.SelectedIndex = -1
                    CboMaterial.Text = ""
                Else
                    If SE_AskProperties.DialogData.bIsDraft Then
                        CboMaterial.SelectedIndex = -1
                        CboMaterial.Text = dataField.DVModelValue
                    Else

                        CboMaterial.Enabled = True
                        LblMatTabs.Enabled = True
                        'get combo with all the materials file in...
                        'First get Material tables
                        FillMaterialTableNames(ContextMenuMaterialTables, SE_AskProperties.MatTablesCurrentIndex)
                        ' FillMaterialTableNames may reset MatTablesCurrentIndex to 0 through its
                        ' ByRef parameter, which keeps the MatTableNames index below in range.
                        ContextMenuMaterialTables.ShowCheckMargin = True
                        If MatTableNames.Count > 0 Then
                            Me.ToolTip1.SetToolTip(Me.LblMatTabs, VALRETIATool.MyNls.GetNLString("PropertyDialog.MatTable_TTip", iCode, MatTableNames(SE_AskProperties.MatTablesCurrentIndex)))
                        Else
                            Me.ToolTip1.SetToolTip(Me.LblMatTabs, VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials", iCode))
                        End If
                        'Second get Material list for material table[iMatTablesIndex]
                        FillMaterialNames(CboMaterial)
                    End If
                End If
                If LblMatTabs.Enabled Then
                    InnerTableLayout.ContextMenuStrip = ContextMenuMaterialTables
                Else
                    InnerTableLayout.ContextMenuStrip = Nothing
                End If
            Else
                ' Enabled inputs show the stored property value; in drafts an empty value falls
                ' back to DVModelValue, otherwise to DefaultValue if one is set. Disabled inputs
                ' show DVModelValue.
                If dataControl.Enabled Then
                    Dim prop As PropertyElement = SE_PropMapping.PropertiesIntern.ReadProperty(Nothing,
                                                                                               dataField.PropCol,
                                                                                               dataField.PropName)
                    dataControl.Text = prop.Value
                    If SE_AskProperties.DialogData.bIsDraft Then
                        'For drawings / views, if property is empty, prefill from current document in draft/view.
                        If dataControl.Text = "" Then
                            dataControl.Text = dataField.DVModelValue
                        End If
                    Else
                        ' E.g. stored "" with DefaultValue "A" shows "A"; stored "B" stays "B"
                        ' whatever the default.
                        If dataControl.Text = "" And dataField.DefaultValue <> "" Then
                            'set default value as value
                            dataControl.Text = dataField.DefaultValue
                        End If
                    End If
                Else
                    dataControl.Text = dataField.DVModelValue
                End If
            End If
        Next

        Me.LblFileInfo.Text = SE_AskProperties.DialogData.sCurrentFile

        ' The localized text takes the file's author and the calculated author as its two
        ' arguments.
        Me.LblUserInfo.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.UserInfo", iCode,
                                                        SE_AskProperties.DialogData.sFileAutorName,
                                                        SE_AskProperties.DialogData.sCalculatedAutorName)

        ' firstVisibleRow is still -1 when every row was disabled, and then focus is left alone.
        If firstVisibleRow >= 0 Then
            Dim ctrl As Control = Me.InnerTableLayout.GetControlFromPosition(1, firstVisibleRow)
            ctrl.Focus()
        End If


    End Sub
    ''' <summary>
    ''' Refreshes non-material inputs from PropertiesIntern; rows whose property is not marked
    ''' Changed keep the text they show. Called after BtnGetFromFilename_Click has stored the new
    ''' value and loaded customer values.
    ''' </summary>
    Private Sub UpdateFormValues()
        Dim i As Integer

        For i = 0 To SE_AskProperties.PropFields.Count - 1
            Dim dataField As SE_AskProperties.PropertyField = SE_AskProperties.PropFields(i)
            Dim dataControl As Control = Me.InnerTableLayout.GetControlFromPosition(1, i)

            If dataField.IsMaterial Then
            Else
                Dim prop As PropertyElement = SE_PropMapping.PropertiesIntern.ReadProperty(Nothing,
                                                                                                dataField.PropCol,
                                                                                                dataField.PropName)
                If (Not prop Is Nothing) Then
                    If prop.Changed Then
                        dataControl.Text = prop.Value
                    End If
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns False if any required field is empty, but does not stop at the first gap: every
    ''' enabled field is visited, other fields are still written, and with DoMessageBox True one
    ''' message box appears per empty required field. Fields with FieldEnabled False are skipped.
    ''' </summary>
    Private Function UpdatePropListFromForm(ByVal DoMessageBox As Boolean) As Boolean
        'Fill the possibly changed data back to the underlying class

        UpdatePropListFromForm = True
        For i = 0 To SE_AskProperties.PropFields.Count - 1
            Dim dataField As SE_AskProperties.PropertyField = SE_AskProperties.PropFields(i)
            Dim iCode As Integer

            If dataField.FieldEnabled Then 'make sure the field is not TreeIgnored
                If dataField.IsMaterial Then
                    ' The value comes from sNewMaterial, which BtnOK_Click sets from CboMaterial
                    ' before calling this; when it is Nothing the material property is left
                    ' unchanged.
                    If Not (SE_AskProperties.DialogData.bIsASM And SE_AskProperties.DialogData.bIsDraft) And Not SE_AskProperties.sNewMaterial Is Nothing Then
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(dataField.PropCol, dataField.PropName, SE_AskProperties.sNewMaterial)
                    End If
                Else
                    Dim dataControl As Control = Me.InnerTableLayout.GetControlFromPosition(1, i)
                    If Not dataControl.Text Is Nothing Then
                        ' An empty required field is not written, so the stored value keeps its
                        ' previous content.
                        If dataControl.Text = "" And dataField.ValueRequired Then
                            UpdatePropListFromForm = False
                            If DoMessageBox Then
                                MsgBox(VALRETIATool.MyNls.GetNLString("PropertyDialog.MandatoryNotFilled", iCode,
                                                                 dataField.DisplayName),
                                       MsgBoxStyle.Exclamation, Me.Text)

                            End If

                        Else
                            SE_PropMapping.PropertiesIntern.SetPropertyValue(dataField.PropCol, dataField.PropName, dataControl.Text)
                        End If
                    Else
                    End If
                End If
            End If

        Next

    End Function

#End Region

#Region "MaterialCombobox"

    ''' <summary>
    ''' Rebuilds the material-table menu and stores the list in MatTableNames. Each entry's Tag
    ''' holds its list index, read back by ContextMenuMaterialTables_ItemClicked, and only the entry
    ''' at CurrentIndex is checked. An out-of-range index is reset to 0, e.g. 3 tables and index 5
    ''' gives 0, and the change reaches the caller because it is ByRef. With no tables a single "no
    ''' materials" entry is added.
    ''' </summary>
    Public Sub FillMaterialTableNames(ByVal CtxMenu As ContextMenuStrip, ByRef CurrentIndex As Integer)
        CtxMenu.Items.Clear()
        MatTableNames = SE_AskProperties.GetMaterialTables(SEAppl)
        If MatTableNames.Count > 0 Then
            'initial pass - Material tables will be added to the dropdown menu
            '--------------
            'Adds Material Table Names
            If CurrentIndex >= MatTableNames.Count Then
                CurrentIndex = 0
            End If
            For i = 0 To MatTableNames.Count - 1
                CtxMenu.Items.Add(MatTableNames.Item(i))

                Dim menuItm As ToolStripMenuItem = CtxMenu.Items(i)

                menuItm.Checked = (i = (CurrentIndex))
                menuItm.RightToLeft = Windows.Forms.RightToLeft.Inherit
                menuItm.Tag = i

            Next
        Else
            If CurrentIndex >= MatTableNames.Count Then
                CurrentIndex = 0
            End If
            Dim iCode As Integer
            CtxMenu.Items.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials", iCode))

        End If
    End Sub
    ''' <summary>
    ''' Fills cboList with the materials of table MatTablesCurrentIndex and preselects sOldMaterial.
    ''' With zero tables the combo holds one disabled "no materials" entry and the method returns
    ''' before BeginUpdate, so no EndUpdate is needed.
    ''' </summary>
    Public Sub FillMaterialNames(ByVal cboList As ComboBox)
        'Initial pass - materials are dropped in combobox when active file is an asm or a part. Uses MatTableNames.Current
        '-------------

        cboList.Items.Clear()
        Dim iCode As Integer
        If MatTableNames.Count = 0 Then
            cboList.Items.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials", iCode))
            cboList.SelectedIndex = 0
            cboList.Enabled = False
            Return
        End If

        ' Nothing from GetMaterialNames yields a single "no materials" entry instead of a list.
        Dim myMatNames As List(Of String) = SE_AskProperties.GetMaterialNames(SEAppl, MatTableNames, SE_AskProperties.MatTablesCurrentIndex)
        cboList.BeginUpdate()
        If myMatNames Is Nothing Then
            cboList.Items.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials", iCode))
        Else
            'Adds Material list Names
            cboList.Items.AddRange(myMatNames.ToArray)
        End If
        'Adds material settings as specified in the spreadsheet
        Dim i As Integer = cboList.FindStringExact(SE_AskProperties.sOldMaterial)
        ' An exact match selects the entry in black; otherwise the old name stays as free text in
        ' red with no selection, so BtnOK_Click later sees SelectedIndex -1 and sets
        ' NewMatNotInTable.
        If i >= 0 Then
            cboList.SelectedIndex = i
            cboList.ForeColor = Color.Black
        Else
            cboList.SelectedIndex = -1
            cboList.Text = SE_AskProperties.sOldMaterial
            cboList.ForeColor = Color.Red
        End If

        ' In the first table a list of two entries or fewer is locked, as is an empty list; e.g.
        ' table 0 with "A" and "B" disables the combo, table 1 with the same two stays enabled.
        If (SE_AskProperties.MatTablesCurrentIndex = 0 And cboList.Items.Count <= 2) Or cboList.Items.Count = 0 Then
            cboList.Enabled = False
        End If
        cboList.EndUpdate()
    End Sub

#End Region
#Region "Form Button events"
    ''' <summary>
    ''' The material is copied into SE_AskProperties first because UpdatePropListFromForm reads
    ''' sNewMaterial; the text is stored either way and NewMatNotInTable tells whether it came from
    ''' the list.
    ''' </summary>
    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        Dim AllFieldsFilled As Boolean

        'Update Material information
        If Not CboMaterial Is Nothing Then
            If CboMaterial.SelectedIndex = -1 Then   'the material is not in the list
                SE_AskProperties.sNewMaterial = CboMaterial.Text
                SE_AskProperties.NewMatNotInTable = True
            Else
                SE_AskProperties.sNewMaterial = CboMaterial.Text
                SE_AskProperties.NewMatNotInTable = False
            End If
        End If

        AllFieldsFilled = UpdatePropListFromForm(True)
        ' AllFieldsFilled is True only when every required field is filled. Otherwise the dialog stays open
        ' after the message boxes, and Solid Edge is activated in both cases.
        If AllFieldsFilled Then
            Me.Hide()
            Me.Close()
        End If
        Tool_Commons.g_SEApp.Activate()
    End Sub
    ''' <summary>
    ''' Closes without UpdatePropListFromForm, so typed values are not written, but values already
    ''' stored by BtnFrom3D_Click or BtnGetFromFilename_Click remain in PropertiesIntern.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.Hide()
        Me.Close()
        Tool_Commons.g_SEApp.Activate()

    End Sub
    ''' <summary>
    ''' Overwrites every field not marked NoDft with its DVModelValue, both in PropertiesIntern and
    ''' in the row's control; the button is shown only for drafts.
    ''' </summary>
    Private Sub BtnFrom3D_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnFrom3D.Click
        Dim i As Integer
        Dim txtCtl As TextBox

        For i = 0 To SE_AskProperties.PropFields.Count - 1
            Dim dataField As SE_AskProperties.PropertyField = SE_AskProperties.PropFields(i)
            If (Not dataField.NoDft) Then
                SE_PropMapping.PropertiesIntern.SetPropertyValue(dataField.PropCol, dataField.PropName, dataField.DVModelValue)
                txtCtl = InnerTableLayout.GetControlFromPosition(1, i)
                txtCtl.Text = dataField.DVModelValue


            End If
        Next
    End Sub
    ''' <summary>
    ''' Stores current input without message boxes first, so typed values are in PropertiesIntern
    ''' before the mapping runs. The target is the row holding BtnGetFromFilename; with mapping
    ''' enabled and MapIndex 0 or more, CalculateMapping supplies the value, falling back to
    ''' sNameFromFile when it returns Nothing.
    ''' </summary>
    Private Sub BtnGetFromFilename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnGetFromFilename.Click
        UpdatePropListFromForm(False)


        Dim NextCellPosition As TableLayoutPanelCellPosition = InnerTableLayout.GetPositionFromControl(BtnGetFromFilename)
        Dim dataControl As TextBox = InnerTableLayout.GetControlFromPosition(1, NextCellPosition.Row)

        If GConfigMain.EnablePropertyMapping And SE_AskProperties.PropFields(NextCellPosition.Row).MapIndex >= 0 Then

            Dim newValue As String = SE_PropMapping.CalculateMapping(SE_AskProperties.PropFields(NextCellPosition.Row).MapIndex, Nothing)
            If newValue Is Nothing Then
                dataControl.Text = SE_AskProperties.DialogData.sNameFromFile
            Else
                dataControl.Text = newValue

            End If
        Else
            dataControl.Text = SE_AskProperties.DialogData.sNameFromFile
        End If

        SE_PropMapping.PropertiesIntern.SetPropertyValue(SE_AskProperties.PropFields(NextCellPosition.Row).PropCol,
                                                         SE_AskProperties.PropFields(NextCellPosition.Row).PropName,
                                                         dataControl.Text)

        ' After storing the value, customer values for sCustomer are loaded and UpdateFormValues
        ' shows the properties that are now marked Changed.
        SE_AskProperties.GetCustomValues(SE_AskProperties.DialogData.sCustomer)
        UpdateFormValues()

    End Sub

#End Region

#Region "Drawing and Clicking MaterialDropDown"

    Private Sub CboMaterial_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs)
        ' Entries starting with "--" are drawn in coral without a selection background. In the
        ' first table, picking one is undone by CboMaterial_SelectedIndexChanged. Without a
        ' selection (index -1) there is no entry to draw.
        If e.Index < 0 Then Return
        If IsItemDisabled(CboMaterial.Items(e.Index).ToString()) Then
            e.Graphics.DrawString(CboMaterial.Items(e.Index).ToString, myFont, Brushes.Coral, e.Bounds)
        Else
            e.DrawBackground()
            e.Graphics.DrawString(CboMaterial.Items(e.Index).ToString, myFont, Brushes.Black, e.Bounds)
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Only in table 0 can a "--" entry not be chosen: selecting it resets SelectedIndex to -1,
    ''' which raises this event again with SelectedItem Nothing, where IsItemDisabled returns False
    ''' and nothing more happens.
    ''' </summary>
    Private Sub CboMaterial_SelectedIndexChanged(sender As Object, e As System.EventArgs)
        If SE_AskProperties.MatTablesCurrentIndex = 0 And IsItemDisabled(CboMaterial.SelectedItem) Then
            CboMaterial.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Nothing counts as enabled, so an empty selection is never reset; any item whose text starts
    ''' with "--" counts as disabled.
    ''' </summary>
    Private Function IsItemDisabled(ByVal CboItem As Object) As Boolean
        If CboItem Is Nothing Then
            Return False

        Else
            Return CboItem.ToString.StartsWith("--")

        End If
    End Function

    ''' <summary>
    ''' Reads the table index from the clicked item's Tag, moves the check mark to that item alone,
    ''' stores it as MatTablesCurrentIndex and reloads CboMaterial for that table; the tooltip then
    ''' shows the plain table name. With no tables nothing is reloaded.
    ''' </summary>
    Private Sub ContextMenuMaterialTables_ItemClicked(sender As Object, e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ContextMenuMaterialTables.ItemClicked
        Dim Index As Integer = CType(CType(e.ClickedItem, ToolStripMenuItem).Tag, Integer)
        For i = 0 To ContextMenuMaterialTables.Items.Count - 1
            CType(ContextMenuMaterialTables.Items(i), ToolStripMenuItem).Checked = (i = Index)
        Next
        SE_AskProperties.MatTablesCurrentIndex = Index
        If MatTableNames.Count > 0 Then
            Me.ToolTip1.SetToolTip(Me.LblMatTabs, MatTableNames(SE_AskProperties.MatTablesCurrentIndex))
            FillMaterialNames(Me.CboMaterial)
        End If
    End Sub

#End Region
End Class
