' A dialog for editing the attributes of a tolerance table, which it can draw on or delete from
' the active sheet. The attributes are loaded from the current command's steps when the form
' becomes visible and are bound to UcMain1. Toolbar buttons redraw, delete, save or reset them.
' The flags NewTableGenerated, TableDeleted and TableChanged record what happened during the
' session, so Abort can undo it and OK can apply it. FormTabAttributes must be set by the first
' show before any button handler runs, and closing clears it so the next show reloads.
Option Explicit On
Option Infer Off

Partial Friend Class FrmMain

        Private TopDelta As Integer = 0
        Private LeftDelta As Integer = 0
        ''' <summary>
        ''' Set once InitializeForm has run.
        ''' </summary>
        Private initialized As Boolean = False
        ''' <summary>
        ''' Set by UpdateSheet when it draws while no table is on the sheet; Abort then deletes the
        ''' table instead of restoring it.
        ''' </summary>
        Private NewTableGenerated As Boolean = False
        ''' <summary>
        ''' Set by deleting and cleared by a toolbar redraw; OK skips drawing while this is set and
        ''' no table is on the sheet.
        ''' </summary>
        Private TableDeleted As Boolean = False
        ''' <summary>
        ''' Abort restores the stored attributes only when a toolbar redraw or delete has set this.
        ''' </summary>
        Private TableChanged As Boolean = False
        ''' <summary>
        ''' The attributes being edited; Nothing means not loaded yet, and the VisibleChanged
        ''' handler fills it on that condition.
        ''' </summary>
        Private FormTabAttributes As TolTableProperties = Nothing

        Public Sub New()
            InitializeComponent()
            ' Load fires once per form instance, but Hide keeps the form, so VisibleChanged is
            ' what reloads the attributes on each later show.
            AddHandler Me.VisibleChanged, AddressOf frmMain_VisibleChanged
        End Sub

        ''' <summary>
        ''' When the dialog appears it takes the settings that the command prepared and shows them.
        ''' </summary>
        Private Sub frmMain_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            ' VisibleChanged also fires on Hide; the Nothing check limits reloading to the first
            ' show after a close, so edits in progress are never overwritten.
            If Visible AndAlso FormTabAttributes Is Nothing Then
                ' CType throws if the command's steps are not a Command1Steps.
                FormTabAttributes = CType(MyCommands.CurrentCommand.CmdDefinition.ToolSteps, Command1Steps).DisplayedTabAttributes
                InitializeForm(MyCommands.CurrentCommand)
            End If
        End Sub

#Region "Form-Ereignisse"

        Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim nlsError As Integer
            ' GetNLString reports a failed lookup through nlsError, and a value above zero
            ' switches to the fixed fallback title.
            Me.Text = ToolNls.GetNLString("Cmd2.CmdToolTip", nlsError)
            If nlsError > 0 Then
                Me.Text = "Tolerance Table"
            End If

            '---get access option from private prefs file
            MyCommands.CurrentCommand.CmdDefinition.DialogFloating = ToolOptions.PrivateConfig.SettingsFormFloating
            ' The pin button mirrors the stored floating option.
            WindowFloat.Checked = MyCommands.CurrentCommand.CmdDefinition.DialogFloating

            MenuStrip1.ShowItemToolTips = True

            ' Image 1 with the WindowBind tip goes with the floating state, and image 0 with
            ' WindowUnBind goes with the docked state; WindowFloat_Click repeats the same mapping.
            If WindowFloat.Checked Then
                WindowFloat.Image = ImagesPin.Images(1)
                WindowFloat.ToolTipText = ToolNls.GetNLString("ToolTips.WindowBind", nlsError)
                WindowFloat.BackColor = Color.White
            Else
                WindowFloat.Image = ImagesPin.Images(0)
                WindowFloat.ToolTipText = ToolNls.GetNLString("ToolTips.WindowUnBind", nlsError)
                WindowFloat.BackColor = Color.White
            End If

            '---resize and set text
            SetFormMode(Me, SEApplication, False, MyCommands.CurrentCommand.CmdDefinition.DialogFloating, ToolOptions.PrivateConfig.SettingsFormLeft, ToolOptions.PrivateConfig.SettingsFormTop)
        End Sub

        Private Sub WindowFloat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WindowFloat.Click
            Dim nlsError As Integer
            With ToolOptions.PrivateConfig
                ' The button's checked state becomes the command's floating option.
                MyCommands.CurrentCommand.CmdDefinition.DialogFloating = Me.WindowFloat.Checked
                If WindowFloat.Checked Then
                    WindowFloat.Image = ImagesPin.Images(1)
                    WindowFloat.ToolTipText = ToolNls.GetNLString("ToolTips.WindowBind", nlsError)
                    WindowFloat.BackColor = Color.White
                Else
                    WindowFloat.Image = ImagesPin.Images(0)
                    WindowFloat.ToolTipText = ToolNls.GetNLString("ToolTips.WindowUnBind", nlsError)
                    WindowFloat.BackColor = Color.White
                End If

                ' Saving the option to the private config lets the next Load start in the same
                ' mode.
                .SettingsFormFloating = MyCommands.CurrentCommand.CmdDefinition.DialogFloating

                ' Unlike Load, this call passes True as the third argument.
                SetFormMode(Me, SEApplication, True, MyCommands.CurrentCommand.CmdDefinition.DialogFloating, .SettingsFormLeft, .SettingsFormTop)
            End With

        End Sub


#End Region

#Region "Sonstiges"
        Private Sub ToolBar1_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
            ' The toolbar button's Tag selects the action: 1 redraw, 2 delete, 3 and 4 save
            ' preferences, 5 reset.
            Select Case e.Button.Tag
                Case 1
                    ' Column widths and heights are corrected against the header texts before
                    ' every draw, and OK does the same.
                    CorrectColWidthAndHeight(FormTabAttributes, SETable.HeaderTexts)
                    Visible = True 'diese Reihenfolge ist wichtig, sonst wird Form später nach vorne geholt
                    TableDeleted = False
                    ' After a reset (case 5) SelectPosChanged is True, so the table is placed at a
                    ' calculated position; otherwise the existing table's position is searched for
                    ' and kept.
                    If FormTabAttributes.SelectPosChanged Then
                        UpdateSheet(False, TolTableProperties.ETablePositionOption.CalculatedPosition)

                    Else
                        UpdateSheet(False, TolTableProperties.ETablePositionOption.FindExistingTablePosition)
                    End If
                    TableChanged = True
                Case 2
                    Visible = True
                    ' The delete branch of UpdateSheet ignores the position option.
                    UpdateSheet(True, TolTableProperties.ETablePositionOption.CalculatedPosition)
                    TableDeleted = True
                    TableChanged = True

                Case 3
                    ' This call passes True, while OK passes False. The status labels are re-read
                    ' afterwards, so they reflect the sheet's options after the save.
                    SavePassTabAttributes(FormTabAttributes.TablePreferences, True)
                    UpdadeSheetInfoLables()
                Case 4
                    ' This only writes the preferences with their FilePrefsVersion; the sheet is
                    ' not touched.
                    ToolOptions.SaveToUserUpgradePath(FormTabAttributes.TablePreferences, FormTabAttributes.TablePreferences.FilePrefsVersion)

                Case 5
                    ' A reset takes the global preferences when they exist; otherwise it takes a
                    ' fresh TolTablePreferences.
                    If ToolOptions.HasGlobalPrefs Then
                        FormTabAttributes = New TolTableProperties(ToolOptions.GlobalConfig)
                    Else
                        FormTabAttributes = New TolTableProperties(New TolTablePreferences)
                    End If
                    InitializeForm(MyCommands.CurrentCommand)
                    ' This is set after InitializeForm, so the next redraw or OK places the reset
                    ' table at a calculated position.
                    FormTabAttributes.SelectPosChanged = True
            End Select

        End Sub

        Private Sub Abort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonAbort.Click
            ' A table created in this session is deleted again.
            If NewTableGenerated Then
                UpdateSheet(True, TolTableProperties.ETablePositionOption.CalculatedPosition)
            Else 'restore previous table state
                ' Example: an existing table is deleted with button 2, which sets TableDeleted and
                ' TableChanged while NewTableGenerated stays False. The stored attributes are then
                ' redrawn at the previous position. If no toolbar action ran, TableChanged is
                ' False and the sheet is left as it is.
                If IsTableOnSheet = True Or TableDeleted Then
                    If TableChanged Then
                        'restore previous tab attributes
                        Dim cmd As Command1Steps = CType(MyCommands.CurrentCommand.CmdDefinition.ToolSteps, Command1Steps)
                        FormTabAttributes = cmd.StoredTabAttributes
                        UpdateSheet(False, TolTableProperties.ETablePositionOption.RestorePreviousPosition)
                    End If
                End If
            End If
            Me.Hide()
            ' Clearing the attributes after Hide makes the next show reload them.
            FormTabAttributes = Nothing
            MyCommands.CurrentCommand.TerminateCommand()
        End Sub

        Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
            ' Example: after a delete, IsTableOnSheet is False and TableDeleted is True, so
            ' nothing is drawn or saved and the table stays deleted.
            If IsTableOnSheet = True Or Not TableDeleted Then
                CorrectColWidthAndHeight(FormTabAttributes, SETable.HeaderTexts)
                If FormTabAttributes.SelectPosChanged Then
                    UpdateSheet(False, TolTableProperties.ETablePositionOption.CalculatedPosition)
                Else
                    UpdateSheet(False, TolTableProperties.ETablePositionOption.FindExistingTablePosition)
                End If
                SavePassTabAttributes(FormTabAttributes.TablePreferences, False)
            End If
            Me.Hide()
            FormTabAttributes = Nothing
            MyCommands.CurrentCommand.TerminateCommand()
        End Sub

        ''' <summary>
        ''' FormTabAttributes must already be set, because it is dereferenced further down; the UI
        ''' is bound to it last.
        ''' </summary>
        Private Sub InitializeForm(ByVal TCInfo As CommandHandler)
            Dim nlsError As Integer
            Dim TheNls As VALRETIA.Framework.Text.NLS = ToolNls
            With TheNls
                TBBDelete.ToolTipText = .GetNLString("FormMain.ToolBarBtnDeleteTT", nlsError)
                TBBRefresh.ToolTipText = .GetNLString("FormMain.ToolBarBtnRefreshTT", nlsError)
                TBBSaveBackground.ToolTipText = .GetNLString("FormMain.ToolBarBtnToBkgTT", nlsError)

                ' The user config path is passed as an extra argument to the text lookup.
                TBBSaveUser.ToolTipText = .GetNLString("FormMain.ToolBarBtnToUserTT", nlsError, IO.Path.Combine(ToolOptions.GlobalPrefsUserPath, ToolOptions.GlobalConfigFilename))
                TBBRestorePrefs.ToolTipText = .GetNLString("FormMain.ToolBarBtnRestoreTT", nlsError)

                TBBSaveUser.Enabled = True
                TBBSaveUser.Visible = True
                UpdadeSheetInfoLables()

                ButtonOK.Text = .GetNLString("FormMain.ButtonOK", nlsError)
                ButtonAbort.Text = .GetNLString("FormMain.ButtonAbort", nlsError)
            End With



            ' Sheet info is refreshed on each initialisation, including after a reset.
            FormTabAttributes.SheetInfoWPF = GetDraftInfo()

            ' Delete is only offered when a table exists on the sheet.
            TBBDelete.Enabled = IsTableOnSheet

            '-- store Tab Attributes in UI
            UcMain1.DataContext = FormTabAttributes

            initialized = True
        End Sub

        ''' <summary>
        ''' Each label is green when options were found for its sheet and gray otherwise.
        ''' </summary>
        Private Sub UpdadeSheetInfoLables()
            TSStatusLabelSheet.Text = SheetName
            TSStatusLabelBackgroudSheet.Text = BackgroudSheetName
            If FoundSheetOptions Then
                TSStatusLabelSheet.ForeColor = Color.Green
            Else
                TSStatusLabelSheet.ForeColor = Color.Gray
            End If
            If FoundBackgroundSheetOptions Then
                TSStatusLabelBackgroudSheet.ForeColor = Color.Green
            Else
                TSStatusLabelBackgroudSheet.ForeColor = Color.Gray
            End If
        End Sub

        Public Sub UpdateSheet(ByVal DeleteTable As Boolean, ByVal PositionOption As TolTableProperties.ETablePositionOption)
            ' The toolbar and OK are disabled while the sheet is being changed and enabled again
            ' at the end.
            ToolBar1.Enabled = False
            ButtonOK.Enabled = False
            If DeleteTable Then
                Delete_PasTab(MyCommands.CurrentCommand)
                ClearWorkingPassTabAttributes()
                ' NewTableGenerated stays as it is, so Abort still tells a table made in this
                ' session, which it leaves deleted, from an existing one, which it restores.
                TableDeleted = True
                TBBDelete.Enabled = False
            Else
                ' This is checked before drawing, because afterwards a table would always be on
                ' the sheet.
                If Not IsTableOnSheet Then
                    NewTableGenerated = True ' Neue Tabelle merken
                End If
                ' The position reaches the drawing routine through TolTabelle rather than as an
                ' argument, so it must be set before PasTab_Zeichnen runs.
                TolTabelle.PositionOption = PositionOption
                PasTab_Zeichnen(FormTabAttributes, ProgressBar1)
                TBBDelete.Enabled = True
            End If
            ' The active window is updated so the change shows at once.
            SEApplication.ActiveWindow.update()
            UpdadeSheetInfoLables()
            ToolBar1.Enabled = True
            ButtonOK.Enabled = True
        End Sub
#End Region

        Private Sub Mouse_MouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal pWindowDispatch As Object, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object)
            'Redirect to Step handler with value of sShift
            If MyCommands.CurrentCommand.CmdDefinition.ToolSteps.DoStepMouseClick(sButton, sShift, dX, dY, dZ, lKeyPointType, pGraphicDispatch) = CommandSteps.CommandStepsResult.AbortCommand Then
                MyCommands.CurrentCommand.TerminateCommand()
            End If
        End Sub

    End Class
