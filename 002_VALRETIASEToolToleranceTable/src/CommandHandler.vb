''' <summary>
''' The event half of CommandHandler: joins the Solid Edge command's events, and its mouse's for
''' commands that take mouse input, to the handlers in CommandSteps.vb.
''' </summary>
Partial Friend Class CommandHandler

    ''' <summary>
    ''' Joins Activate, Deactivate and Terminate on every call, while Idle, KeyPress and MouseClick
    ''' are joined only when their flag is set, so RemoveAllHandlers must get the same three flags
    ''' to undo exactly this set.
    ''' </summary>
    Private Sub AddAllHandlers(ByVal DoDialog As Boolean, ByVal DoMouseEvents As Boolean, ByVal DoKeyboardEvents As Boolean)
        AddHandler _SECommand.Activate, AddressOf Cmd_Activate
        AddHandler _SECommand.Deactivate, AddressOf Cmd_Deactivate
        AddHandler _SECommand.Terminate, AddressOf Cmd_Terminate
        If DoDialog Then AddHandler _SECommand.Idle, AddressOf Cmd_Idle
        If DoKeyboardEvents Then AddHandler _SECommand.KeyPress, AddressOf Cmd_KeyPress
        If DoMouseEvents Then
            ' The mouse object is kept in _SEMouse so that RemoveAllHandlers detaches its handler
            ' from the same object it was attached to.
            _SEMouse = _SECommand.Mouse
            AddHandler _SEMouse.MouseClick, AddressOf Mouse_MouseClick
        End If
    End Sub

    Private Sub RemoveAllHandlers(ByVal DoDialog As Boolean, ByVal DoMouseEvents As Boolean, ByVal DoKeyboardEvents As Boolean)
        RemoveHandler _SECommand.Activate, AddressOf Cmd_Activate
        RemoveHandler _SECommand.Deactivate, AddressOf Cmd_Deactivate
        RemoveHandler _SECommand.Terminate, AddressOf Cmd_Terminate
        If DoDialog Then RemoveHandler _SECommand.Idle, AddressOf Cmd_Idle
        If DoKeyboardEvents Then RemoveHandler _SECommand.KeyPress, AddressOf Cmd_KeyPress
        ' The Nothing test skips the mouse when it was never taken, and clearing _SEMouse
        ' afterwards makes a second call skip it as well.
        If DoMouseEvents AndAlso _SEMouse IsNot Nothing Then
            RemoveHandler _SEMouse.MouseClick, AddressOf Mouse_MouseClick
            _SEMouse = Nothing
        End If
    End Sub

End Class
