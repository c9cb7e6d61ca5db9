''' <summary>
''' Holds the settings for one tool command and carries out the three command actions on the active
''' Solid Edge draft sheet. CommandDefinition stores a command's ID, its CommandSteps object and its
''' mouse, keyboard and dialog flags. Command0Steps draws the tolerance table, Command2Steps deletes
''' it, and Command1Steps opens a dialog and loads the table attributes for it. Each
''' InitFunctionSteps runs the base initialisation first and returns its result unless that result
''' is ContinueCommand. Each step class then acts only when the active document is a draft and the
''' sheet passes IsSheetAllowedForPMTable. Each TerminateFunction clears the status bar,
''' deactivates, releases objects and then calls the base TerminateFunction.
''' </summary>
Friend Class CommandDefinition
    ''' <summary>
    ''' Set only through the constructor and exposed read-only through CommandID.
    ''' </summary>
    Private _CommandID As Integer = 0
    Friend Sub New(ByVal id As Integer)
        _CommandID = id
    End Sub
    Friend ReadOnly Property CommandID() As Integer
        Get
            Return _CommandID
        End Get
    End Property

    Friend Property ToolSteps() As CommandSteps
    Friend Property RunAndTerminate As Boolean = True

    ''' <summary>
    ''' The event and dialog flags default to False, while RunAndTerminate defaults to True.
    ''' </summary>
    Friend Property DoMouseEvents As Boolean = False
    Friend Property DoKeyboardEvents As Boolean = False

    Friend Property DoDialog As Boolean = False
    Friend Property DialogType As Type = Nothing
    Friend Property DialogFloating As Boolean = False

End Class
Friend Class Command0Steps
    Inherits CommandSteps

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As CommandHandler) As CommandStepsResult
        Dim res As CommandStepsResult
        res = MyBase.InitFunctionSteps(TCInfo)
        ' A base result other than ContinueCommand is passed straight back, and nothing is drawn.
        If res <> CommandStepsResult.ContinueCommand Then
            Return res
        End If


        ' For any document other than a draft, the command just returns ContinueCommand.
        If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            InitObjects()
            If IsSheetAllowedForPMTable() Then
                Dim eAttSource As EPasTabSaveLocation
                Dim storedTabPrefs = GetSavedPassTabAttributes(eAttSource)

                Dim storedTabAttributes As TolTableProperties
                ' Attributes read from the preferences file come from the global config if there
                ' is one, or from default preferences otherwise. They are then fitted to the
                ' current header texts and row height. Attributes saved with the sheet are used
                ' unchanged.
                If eAttSource = EPasTabSaveLocation.PreferencesFile Then
                    If ToolOptions.HasGlobalPrefs Then
                        storedTabAttributes = New TolTableProperties(ToolOptions.GlobalConfig)
                    Else
                        storedTabAttributes = New TolTableProperties(New TolTablePreferences)
                    End If
                    CorrectColWiths(storedTabAttributes, SETable.HeaderTexts)
                    CorrectRowHeight(storedTabAttributes)
                Else
                    storedTabAttributes = New TolTableProperties(storedTabPrefs)
                End If
                ' The table is redrawn at the position of a table already on the sheet, not at a
                ' new position.
                PositionOption = TolTableProperties.ETablePositionOption.FindExistingTablePosition
                PasTab_Zeichnen(storedTabAttributes, Nothing)

                ' The attributes just used for drawing are saved back, so the next run finds them.
                SavePassTabAttributes(storedTabAttributes.TablePreferences, False)
            End If

            _StatusText = ""
            ToolBase.SetStatusBar(SEApplication, _StatusText)
        End If

        Return CommandStepsResult.ContinueCommand
    End Function

    Friend Overrides Sub TerminateFunction()
        _StatusText = ""
        ToolBase.SetStatusBar(SEApplication, _StatusText)
        ' The command is deactivated and its objects are released before the base termination
        ' runs.
        MyBase.DeactivateFunction()
        ReleaseObjects()
        MyBase.TerminateFunction()
    End Sub

End Class

Friend Class Command2Steps
    Inherits CommandSteps

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As CommandHandler) As CommandStepsResult
        Dim res As CommandStepsResult
        res = MyBase.InitFunctionSteps(TCInfo)
        If res <> CommandStepsResult.ContinueCommand Then
            Return res
        End If

        If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            InitObjects()
            If IsSheetAllowedForPMTable() Then
                ' The table is deleted before the working attributes are cleared, so the delete
                ' still has the current settings.
                Delete_PasTab(TCInfo)
                ClearWorkingPassTabAttributes()
                Try
                    ' The sheet window is refreshed to show the removal. Any failure, such as an
                    ' active window that is not a SheetWindow, is ignored.
                    CType(SEApplication.ActiveWindow, SolidEdgeDraft_VALRETIA.SheetWindow).Update()
                Catch ex As Exception
                End Try
            Else
                ' On a sheet that is not allowed, no table is deleted, but any attributes stored
                ' on the sheet are still cleared.
                ClearSheetPassTabAttributes()
            End If

            _StatusText = ""
            ToolBase.SetStatusBar(SEApplication, _StatusText)
        End If

        Return CommandStepsResult.ContinueCommand
    End Function

    Friend Overrides Sub TerminateFunction()
        _StatusText = ""
        ToolBase.SetStatusBar(SEApplication, _StatusText)
        MyBase.DeactivateFunction()
        ReleaseObjects()
        MyBase.TerminateFunction()
    End Sub

End Class

Friend Class Command1Steps
    Inherits CommandSteps

    ''' <summary>
    ''' StoredTabAttributes keeps the settings as loaded. DisplayedTabAttributes is a separate copy
    ''' that may carry the corrected column widths and row height.
    ''' </summary>
    Friend Property StoredTabAttributes As TolTableProperties
    Friend Property DisplayedTabAttributes As TolTableProperties

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As CommandHandler) As CommandStepsResult
        Dim res As CommandStepsResult
        res = MyBase.InitFunctionSteps(TCInfo)

        ' The dialog is created before the base result is checked, so it exists even when the
        ' command then returns early. If construction fails, the error is swallowed and Dialog is
        ' left unset.
        If TCInfo.CmdDefinition.DoDialog Then
            Try
                TCInfo.Dialog = New FrmMain
            Catch ex As Exception
            End Try
        End If

        If res <> CommandStepsResult.ContinueCommand Then
            Return res
        End If

        If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            InitObjects()
            If IsSheetAllowedForPMTable() Then
                Dim eAttSource As EPasTabSaveLocation
                Dim storedTabPrefs = GetSavedPassTabAttributes(eAttSource)

                If eAttSource = EPasTabSaveLocation.PreferencesFile Then
                    If ToolOptions.HasGlobalPrefs Then
                        StoredTabAttributes = New TolTableProperties(ToolOptions.GlobalConfig)
                    Else
                        StoredTabAttributes = New TolTableProperties(New TolTablePreferences)
                    End If
                    ' The displayed copy is built from the stored preferences, so the width and
                    ' height corrections never change StoredTabAttributes.
                    DisplayedTabAttributes = New TolTableProperties(StoredTabAttributes.TablePreferences)
                    CorrectColWiths(DisplayedTabAttributes, SETable.HeaderTexts)
                    CorrectRowHeight(DisplayedTabAttributes)
                Else
                    StoredTabAttributes = New TolTableProperties(storedTabPrefs)
                    DisplayedTabAttributes = New TolTableProperties(storedTabPrefs)

                    Dim oSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
                    Try
                        oSheet = CType(SEApplication.ActiveDocument, SolidEdgeDraft_VALRETIA.DraftDocument).ActiveSheet
                        ' The area of the existing table is recorded. Errors are ignored, and the
                        ' sheet's COM reference is always released in Finally.
                        SETable.GetExistingTableArea(oSheet)
                    Catch ex As Exception
                    Finally
                        ToolBase.ReleaseCOM(oSheet)
                    End Try

                End If
            Else
                MsgBox("BG Sheet not allowed")
                ' Unlike the other two commands, this one aborts on a sheet that is not allowed.
                Return CommandStepsResult.AbortCommand
            End If
        End If

        Return CommandStepsResult.ContinueCommand
    End Function

    Friend Overrides Sub TerminateFunction()
        _StatusText = ""
        ToolBase.SetStatusBar(SEApplication, _StatusText)
        StoredTabAttributes = Nothing
        DisplayedTabAttributes = Nothing
        MyBase.DeactivateFunction()

        ' The dialog is detached from its parent and the application is given two idle passes.
        ' Only then is the form closed, disposed and its reference cleared.
        If CurrentCommand.CmdDefinition.DoDialog Then
            ToolBase.RemoveFormFromParent(CurrentCommand.Dialog)
            SEApplication.DoIdle()
            SEApplication.DoIdle()
            CType(CurrentCommand.Dialog, FrmMain).Close()
            CType(CurrentCommand.Dialog, FrmMain).Dispose()
            CurrentCommand.Dialog = Nothing
        End If

        ReleaseObjects()
        MyBase.TerminateFunction()
    End Sub

End Class
