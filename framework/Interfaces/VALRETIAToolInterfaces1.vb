Imports System.Collections.ObjectModel

Namespace VALRETIATool.VALRETIAToolInterfaces1

    ''' <summary>
    ''' Menu state a tool reports to the host for one of its commands.
    ''' </summary>
    Public Enum VALRETIAMenuState
        ZPBU_GRAYED = 0
        ZPBU_ENABLED = 1
    End Enum

    ''' <summary>
    ''' Identity and localized texts of a tool; the host reads them before it loads the tool itself.
    ''' </summary>
    Public Interface IPBUToolInfo
        Function GetLanguage() As String
        Sub SetLanguage(Language As String)
        Function GetToolShortName() As String
        Function GetToolName() As String
        Function GetToolDescription() As String
        Function GetToolIndex() As Integer
        Function GetToolKey() As String
        Function GetToolSEVersion() As Integer
    End Interface

    ''' <summary>
    ''' A tool that the host add-in initializes, asks for its commands and starts.
    ''' </summary>
    Public Interface IPBUTool
        Function InitializeTool(Language As String, ByRef SEApplication As Object) As Boolean
        Function InitializeToolEx(Language As String, ByRef SEApplication As Object, GlobalPath As String) As Boolean
        Function TerminateTool() As Boolean
        Function GetCommandCount() As Integer
        Function GetCommandText(i As Short) As String
        Function GetCommandDescription(i As Short) As String
        Function GetCommandStatusBar(i As Short) As String
        Function GetCommandGroup(i As Short) As String
        Function GetCommandIconFile(i As Short) As String
        Function GetCommandStyle(i As Short) As Integer
        Function GetHelpContext(i As Short) As Integer
        Function GetHelpFile(i As Short) As String
        Sub SetHelpFile(HelpFile As String)
        Sub StartCommand(CmdIndex As Short, ByRef SEDocument As Object)
        Function GetUpdatedUICommand(i As Short) As Integer
        Function GetEnvironmentCommands(EnvCatid As String) As Collection(Of Integer)
    End Interface

End Namespace
