' Runs a tool command in Solid Edge as a sequence of steps. CommandHandler builds and starts the
' Solid Edge command from a CommandDefinition, and its Cmd_ and Mouse_ handlers pass activation,
' deactivation, idle, key and mouse events on to the definition's CommandSteps object.
' CommandSteps is the overridable base for that per-command logic; its defaults only track the
' current step and hide or show the command dialog. InitFunctionSteps must run before
' DeactivateFunction or ReactivateFunction, because it stores the handler they read. A step that
' returns AbortCommand ends the command, and Cmd_Terminate then tears down the steps, the dialog,
' the status bar and the handlers.
Imports System.Runtime.InteropServices

Friend MustInherit Class CommandSteps

    ' Step option Dropdownbox (DoStepKeyPress)
    ' Take careful notice when there is a select Option Form
    ' Step 1 Take a selection
    ' Step 2 Do the action

    Friend Enum CommandStepStates
        ''' <summary>
        ''' Only the idle state is defined here; the step numbers themselves are plain integers held
        ''' in _CurrentStep.
        ''' </summary>
        STEP_Idle = 0

    End Enum

    'Which should be the End command
    Friend Enum CommandStepsResult
        ''' <summary>
        ''' AbortCommand makes CommandHandler end the command, either by setting Done or by calling
        ''' TerminateCommand; ContinueCommand leaves it running.
        ''' </summary>
        AbortCommand = 0
        ContinueCommand = 1
    End Enum

    ' declare current step
    Private _CurrentStep As Integer = 0
    ''' <summary>
    ''' Set by InitFunctionSteps and cleared by TerminateFunction; DeactivateFunction and
    ''' ReactivateFunction dereference it, so they need it to be set.
    ''' </summary>
    Private _CurrentCommand As CommandHandler = Nothing
    ''' <summary>
    ''' Status text kept for derived step classes; the base class never reads it.
    ''' </summary>
    Protected _StatusText As String = ""

    ''' <summary>
    ''' Upper bound accepted by SetStep; with the default of 0, the only valid step is 0.
    ''' </summary>
    Private _MaxStep As Integer = 0
    ''' <summary>
    ''' Read by CommandHandler.FormToTop: while this is True, the idle handler neither shows nor
    ''' hides the dialog.
    ''' </summary>
    Private _FormHiddenBySteps As Boolean
    Protected Sub New()
        Me.MaxStep = 0
    End Sub

    Friend ReadOnly Property CommandStep() As Integer
        Get
            Return _CurrentStep
        End Get
    End Property

    Friend ReadOnly Property CurrentCommand() As CommandHandler
        Get
            Return _CurrentCommand
        End Get
    End Property

    Friend Property MaxStep() As Integer
        Get
            Return _MaxStep
        End Get
        Set(ByVal value As Integer)
            _MaxStep = value
        End Set
    End Property

    Friend Property FormHiddenBySteps() As Boolean
        Get
            Return _FormHiddenBySteps
        End Get
        Set(ByVal value As Boolean)
            _FormHiddenBySteps = value
        End Set
    End Property

    ''' <summary>
    ''' Called by Cmd_Activate on a command's first activation, and on every activation of
    ''' run-and-terminate commands. Overrides should call the base so that _CurrentCommand is
    ''' stored. An override may return AbortCommand to end the command before its dialog is shown.
    ''' </summary>
    Friend Overridable Function InitFunctionSteps(ByVal CurrentCommand As CommandHandler) As CommandStepsResult
        _CurrentCommand = CurrentCommand
        Return CommandStepsResult.ContinueCommand
    End Function

    ''' <summary>
    ''' Hides the dialog when the command is deactivated; any error from Hide, including a missing
    ''' form, is swallowed.
    ''' </summary>
    Friend Overridable Sub DeactivateFunction()
        If _CurrentCommand.CmdDefinition.DoDialog Then
            Try
                _CurrentCommand.Dialog.Hide()
            Catch ex As System.Exception : End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirror of DeactivateFunction. Cmd_Activate calls it instead of InitFunctionSteps when a
    ''' deactivated command becomes active again, so step state survives the interruption.
    ''' </summary>
    Friend Overridable Sub ReactivateFunction()
        If _CurrentCommand.CmdDefinition.DoDialog Then
            Try
                _CurrentCommand.Dialog.Show()
            Catch ex As System.Exception : End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs first in Cmd_Terminate; after it, the deactivate and reactivate helpers can no longer
    ''' be used.
    ''' </summary>
    Friend Overridable Sub TerminateFunction()
        _CurrentCommand = Nothing
    End Sub

    ''' <summary>
    ''' Out-of-range steps reset to 0 instead of being clamped: with MaxStep 2, SetStep(2) gives 2,
    ''' but SetStep(3) or SetStep(-1) gives 0. The base class ignores the status message.
    ''' </summary>
    Friend Overridable Function SetStep(ByVal NewStep As Integer, ByVal AddStatusMessage As String) As CommandStepsResult
        If NewStep >= 0 And NewStep <= _MaxStep Then
            _CurrentStep = NewStep
        Else
            _CurrentStep = 0
        End If
        Return CommandStepsResult.ContinueCommand
    End Function

    ''' <summary>
    ''' The default ignores the click and keeps the command running; Mouse_MouseClick terminates the
    ''' command only when this returns AbortCommand.
    ''' </summary>
    Friend Overridable Function DoStepMouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object) As CommandStepsResult
        Return CommandStepsResult.ContinueCommand
    End Function

    'Methods which are called by the Form OK, Cancel etc
    Friend Overridable Function DoStepKeyPress(ByVal KeyAscii As Short) As CommandStepsResult
        ' KeyAscii arrives by value here, so an override cannot change the key that Cmd_KeyPress
        ' received by reference.
        Return CommandStepsResult.ContinueCommand
    End Function

End Class

Partial Friend Class CommandHandler



    ''' <summary>
    ''' Copied from the definition in StartCommand; it is 0 until then.
    ''' </summary>
    Private _CommandID As Integer = 0
    Private _Parent As ToolCommands
    Private _CmdDefinition As CommandDefinition
    ''' <summary>
    ''' Created in StartCommand and set to Nothing in Cmd_Terminate; setting its Done to True is how
    ''' the command is ended.
    ''' </summary>
    Private _SECommand As SolidEdgeFramework_VALRETIA.Command
    Private _SEMouse As SolidEdgeFramework_VALRETIA.Mouse
    Private _Dialog As System.Windows.Forms.Form
    ''' <summary>
    ''' ToolCommands checks this flag to decide whether this handler is still the live command.
    ''' </summary>
    Private _IsStarted As Boolean = False
    ''' <summary>
    ''' True between Cmd_Deactivate and the next Cmd_Activate. While set, activation calls
    ''' ReactivateFunction instead of InitFunctionSteps, and the idle handler does nothing.
    ''' </summary>
    Private _IsDeactivated As Boolean = False

    ''' <summary>
    ''' Private, so every handler is created with a parent ToolCommands.
    ''' </summary>
    Private Sub New()
    End Sub
    Friend Sub New(ByVal parent As ToolCommands)
        _Parent = parent
    End Sub

    Friend ReadOnly Property CommandID() As Integer ' ToolBase.ECommandId
        Get
            Return _CommandID
        End Get
    End Property

    Friend ReadOnly Property Parent() As ToolCommands
        Get
            Return _Parent
        End Get
    End Property

    Friend ReadOnly Property CmdDefinition() As CommandDefinition
        Get
            Return _CmdDefinition
        End Get
    End Property

    Friend Property Dialog() As System.Windows.Forms.Form
        Get
            Return _Dialog
        End Get
        Set(ByVal value As System.Windows.Forms.Form)
            _Dialog = value
        End Set
    End Property

    Friend ReadOnly Property SEMouse() As SolidEdgeFramework_VALRETIA.Mouse
        Get
            Return _SEMouse
        End Get
    End Property
    Friend Property IsStarted() As Boolean
        Get
            Return _IsStarted
        End Get
        Set(ByVal value As Boolean)
            _IsStarted = value
        End Set
    End Property
    Friend Property IsDeactivated() As Boolean
        Get
            Return _IsDeactivated
        End Get
        Set(ByVal value As Boolean)
            _IsDeactivated = value
        End Set
    End Property


    ''' <summary>
    ''' Returns False when the definition is missing or no Solid Edge application exists; in the
    ''' second case the ID and definition are already stored and the user options already read.
    ''' CreateCommand gets 1 only for run-and-terminate commands without a dialog, and 2 otherwise.
    ''' AddAllHandlers is always called before Start.
    ''' </summary>
    Public Function StartCommand(ByVal TCInfo As CommandDefinition) As Boolean
        If TCInfo Is Nothing Then
            Return False
        End If
        Me._CommandID = TCInfo.CommandID
        _CmdDefinition = TCInfo

        ToolOptions.ReadMyUserChanges()
        If VALRETIATool.SEApplication Is Nothing Then

            Return False
        End If
        _IsDeactivated = False
        IsStarted = True   'Bool start

        If _CmdDefinition.DoDialog Then

            _SECommand = VALRETIATool.SEApplication.CreateCommand(2)
            AddAllHandlers(_CmdDefinition.DoDialog, _CmdDefinition.DoMouseEvents, _CmdDefinition.DoKeyboardEvents)
            _SECommand.Start()
        Else
            If _CmdDefinition.RunAndTerminate Then
                _SECommand = VALRETIATool.SEApplication.CreateCommand(1)
            Else
                _SECommand = VALRETIATool.SEApplication.CreateCommand(2)
            End If
            AddAllHandlers(_CmdDefinition.DoDialog, _CmdDefinition.DoMouseEvents, _CmdDefinition.DoKeyboardEvents)

            _SECommand.Start()
        End If

        Return True
    End Function

    ''' <summary>
    ''' For dialog commands, Dialog has to be set, because it is hidden without a null check. User
    ''' options are saved before Done is set.
    ''' </summary>
    Public Sub TerminateCommand()
        If _CmdDefinition.DoDialog Then
            If _CmdDefinition.DoDialog Then
                Me.Dialog.Hide()
            End If
        Else
            If _CmdDefinition.RunAndTerminate Then

            End If
        End If

        IsStarted = False
        ToolOptions.SaveMyUserChanges()
        _SECommand.Done = True
    End Sub

    ''' <summary>
    ''' Acts only on a floating dialog that the steps have not hidden and that is not deactivated.
    ''' Setting TopMost to True and then False brings the form to the front without leaving it
    ''' always on top.
    ''' </summary>
    Public Sub FormToTop(ByVal Hide As Boolean)
        If Dialog Is Nothing Then Return
        If _CmdDefinition.DialogFloating = False Then Return
        If _CmdDefinition.ToolSteps.FormHiddenBySteps = True Or _IsDeactivated = True Then Return

        If Hide Then
            Dialog.Hide()
        Else
            Dialog.Show()
            Dialog.TopMost = True
            Dialog.TopMost = False
        End If

    End Sub
    'Command Events call
    Private Sub Cmd_Activate()
        Try
            If _CmdDefinition.DoDialog Then
                If _IsDeactivated = False Then

                    ' On the first activation of a dialog command, the steps are initialised, and
                    ' an abort ends the command at once, so the dialog is never shown.
                    If _CmdDefinition.ToolSteps.InitFunctionSteps(Me) = CommandSteps.CommandStepsResult.AbortCommand Then
                        _SECommand.Done = True
                        Return

                    End If

                    If _CmdDefinition.DoDialog And Not Dialog Is Nothing Then
                        Dialog.Show()

                    End If
                Else
                    ' Returning to a deactivated dialog command resumes it without initialising
                    ' the steps again.
                    _CmdDefinition.ToolSteps.ReactivateFunction()
                End If
            Else
                If _CmdDefinition.RunAndTerminate Then
                    ' Run-and-terminate commands do all their work in InitFunctionSteps, which
                    ' runs on every activation.
                    Dim result As CommandSteps.CommandStepsResult = _CmdDefinition.ToolSteps.InitFunctionSteps(Me) ' Do First step


                Else
                    If _IsDeactivated = False Then

                        If (_CmdDefinition.ToolSteps.InitFunctionSteps(Me) = CommandSteps.CommandStepsResult.AbortCommand) Then
                            _SECommand.Done = True
                            Return
                        End If
                    Else
                        _CmdDefinition.ToolSteps.ReactivateFunction()
                    End If

                End If
            End If

            ' Not reached after an abort, since those paths return early; any exception also skips
            ' it and is shown in a message box.
            _IsDeactivated = False

        Catch ex As System.Exception
            MsgBox(ex.Message)

        End Try

    End Sub
    Private Sub Cmd_Deactivate()
        ' The steps hide the dialog before the flag is set, so FormToTop will not show it again
        ' while the command is deactivated.
        _CmdDefinition.ToolSteps.DeactivateFunction()
        _IsDeactivated = True
    End Sub
    Private Sub Cmd_Terminate()
        ' The steps are told first, so their _CurrentCommand is cleared before the dialog and the
        ' handlers go away.
        _CmdDefinition.ToolSteps.TerminateFunction()


        ' Hiding the dialog, clearing the status bar and removing handlers share one try block; a
        ' failure skips the rest of the block, but the cleanup after it still runs.
        Try
            If _CmdDefinition.DoDialog Then
                If (Not Dialog Is Nothing) Then
                    Dialog.Hide()
                End If
            End If
            ToolBase.SetStatusBar(VALRETIATool.SEApplication, "")
            RemoveAllHandlers(_CmdDefinition.DoDialog, _CmdDefinition.DoMouseEvents, _CmdDefinition.DoKeyboardEvents)

        Catch ex As System.Exception
        End Try
        ' Dropping the command reference, saving options and resetting both flags happen even if
        ' the block above failed.
        _SECommand = Nothing

        ToolOptions.SaveMyUserChanges()
        _IsDeactivated = False
        IsStarted = False
    End Sub
    Private Sub Cmd_Idle(ByVal lCount As Integer, ByRef pbMore As Boolean)
        If _IsDeactivated = True Then Return
        ' Runs on every idle event and keeps a floating dialog in step with the Solid Edge window:
        ' WindowState 1 hides the dialog, and any other value shows and raises it.
        If VALRETIATool.SEApplication.WindowState = 1 Then
            FormToTop(True)
        Else
            FormToTop(False)

        End If
    End Sub
    Private Sub Cmd_KeyPress(ByRef KeyAscii As Short)
        ' Keys go to the steps; AbortCommand ends the command through TerminateCommand.
        If _CmdDefinition.ToolSteps.DoStepKeyPress(KeyAscii) = CommandSteps.CommandStepsResult.AbortCommand Then TerminateCommand()
    End Sub

    'Mouse Events
    Private Sub Mouse_MouseClick(ByVal sButton As Short, ByVal sShift As Short, ByVal dX As Double, ByVal dY As Double, _
     ByVal dZ As Double, ByVal pWindowDispatch As Object, ByVal lKeyPointType As Integer, ByVal pGraphicDispatch As Object)
        Dim Result As CommandSteps.CommandStepsResult
        ' The window dispatch argument is not passed on; only buttons, shift state, coordinates,
        ' key-point type and the graphic object reach the steps.
        Result = _CmdDefinition.ToolSteps.DoStepMouseClick(sButton, sShift, dX, dY, dZ, lKeyPointType, pGraphicDispatch)
        If Result = CommandSteps.CommandStepsResult.AbortCommand Then TerminateCommand()

    End Sub

End Class
