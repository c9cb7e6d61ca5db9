''' <summary>
''' Keeps the tool's command definitions and one running CommandHandler at a time. StartCommand ends
''' any started command, then creates a new handler, resets the shared tolerance table and starts
''' the chosen definition. TerminateCommand ends the running command. In both methods, the running
''' handler is moved to _PreviousCommand and cleared before its TerminateCommand runs, so
''' CurrentCommand already reports Nothing during termination. GetActivation decides, for each
''' command, whether it applies to the active Solid Edge document.
''' </summary>
Friend Class ToolCommands
    Private _ToolCmdDefinitionsArr(MY_TOOL_COMMAND_COUNT - 1) As CommandDefinition
    Private _RunningCommand As CommandHandler = Nothing
    Private _PreviousCommand As CommandHandler = Nothing

    Public Sub New()
        InitCommandList(_ToolCmdDefinitionsArr, Me)

    End Sub


    Friend ReadOnly Property CurrentCommand() As CommandHandler
        Get


            ' A handler that exists but has not started, or has already ended, counts as no
            ' current command.
            If _RunningCommand IsNot Nothing Then
                If _RunningCommand.IsStarted Then
                    Return _RunningCommand
                Else
                    Return Nothing

                End If
            Else
                Return Nothing

            End If
        End Get

    End Property
    Public Property SolidEdgeMaintenacePack As Integer
    Public Property HelpFile As String

    Public Property TestActivation As Boolean
    Public Sub StartCommand(ByVal CmdID As Integer)
        SolidEdgeMaintenacePack = GetSEMPVersion(VALRETIATool.SEApplication)
        ' Valid ids are 0 to MY_TOOL_COMMAND_COUNT - 1, that is 0, 1 and 2; any other id shows a
        ' message and starts nothing.
        If CmdID < 0 Or CmdID > _ToolCmdDefinitionsArr.Count - 1 Then
            MsgBox("command not implemented " & CmdID.ToString)
            Exit Sub
        End If
        ' order hast to be respected
        If Not _RunningCommand Is Nothing Then
            If _RunningCommand.IsStarted Then
                If _RunningCommand.CmdDefinition.DoDialog And Not _RunningCommand.Dialog Is Nothing Then _RunningCommand.Dialog.Hide()
                _PreviousCommand = _RunningCommand
                _RunningCommand = Nothing
                _PreviousCommand.TerminateCommand()
            End If
        End If

        ' A fresh handler and a fresh five-column table are created on every start, even when the
        ' handler's StartCommand then returns False.
        _RunningCommand = New CommandHandler(Me)
        TolTabelle.SETable = New SE_Table()
        TolTabelle.SETable.ColumnCount = 5
        _RunningCommand.StartCommand(_ToolCmdDefinitionsArr(CmdID))

    End Sub
    Public Sub TerminateCommand()
        If Not _RunningCommand Is Nothing Then
            If _RunningCommand.IsStarted Then
                ' Warns when the previously ended handler still reports itself as started, then
                ' replaces it anyway.
                If Not _PreviousCommand Is Nothing Then
                    If _PreviousCommand.IsStarted Then
                        MsgBox("Error command is still running")
                    End If
                End If
                _PreviousCommand = _RunningCommand
                _RunningCommand = Nothing
                _PreviousCommand.TerminateCommand()
            End If
        End If

    End Sub

    Public Function GetActivation(CmdId As Integer, SEAppl As SolidEdgeFramework_VALRETIA.Application) As Integer
        ' Non-draft documents give 0. In a draft, EraseTable always gives 1, and the other
        ' commands give 1 only in the working section and 0 elsewhere; -1 if reading the document
        ' fails.
        If SEAppl.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
            Try
                If CmdId = ECommandId.EraseTable Then Return 1
                ' Disable commands which not working inside an active fragment section
                Dim DraftDocument As SolidEdgeDraft_VALRETIA.DraftDocument = CType(SEAppl.ActiveDocument, SolidEdgeDraft_VALRETIA.DraftDocument)
                If DraftDocument.ActiveSectionType = SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection Then Return 1
                Return 0
            Catch ex As System.Exception
                Return -1
            End Try
        Else
            Return 0
        End If
    End Function

 End Class
