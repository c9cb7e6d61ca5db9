' Describes the tolerance table tool to its host through IPBUToolInfo. It returns a fixed short
' name, index, key and Solid Edge version, plus a tool name and description in the current
' language. GetLanguage or SetLanguage creates the shared NLS object and then calls SetMyLanguage.
' SetMyLanguage loads the language file, falls back to en-US on error and replaces the name and
' description with localized strings. GetNLS hands the same shared NLS object to other code and
' returns Nothing until one of the language methods has run.
Imports VALRETIA.SETool.ToleranceTable.Globals
Imports VALRETIA.SETool.ToleranceTable.ToolFunctions
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeConstants_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports VALRETIA
Imports VALRETIATool
Imports System.Windows.Forms

Public Class VALRETIAToolInfo
    Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo
    
    ''' <summary>
    ''' These English defaults stay in use until SetMyLanguage replaces them, and they are restored
    ''' whenever a lookup fails.
    ''' </summary>
    Dim _ToolName As String = "Tolerance Table"
    Dim _ToolDescription As String = "Generate table of dimension tolerances on the drawing"

    ''' <summary>
    ''' _Nls is Shared and so used by every instance, while _culture belongs to each instance.
    ''' </summary>
    Private Shared _Nls As Framework.Text.NLS
    Private _culture As String
    Public Function GetLanguage() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetLanguage
        ' Only the first call loads en-US; later calls return the stored culture without
        ' reloading.
        If _Nls Is Nothing Then
            _Nls = New Framework.Text.NLS()
            _culture = Me.SetMyLanguage("en-US")
        End If
        Return _culture
    End Function

    Public Sub SetLanguage(ByVal Language As String) Implements VALRETIAToolInterfaces1.IPBUToolInfo.SetLanguage
        If _Nls Is Nothing Then
            _Nls = New Framework.Text.NLS()
        End If
        _culture = Me.SetMyLanguage(Language)
    End Sub

    Public Function GetToolShortName() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolShortName
        Return "ClsTab"
    End Function

    Public Function GetToolName() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolName
        Return _ToolName
    End Function

    Public Function GetToolDescription() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolDescription
        Return _ToolDescription
    End Function

    Public Function GetToolIndex() As Integer Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolIndex
        Return 4
    End Function

    Public Function GetToolKey() As String Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolKey
        Return "{E09F1CA6-8902-413e-A2F4-EEC3C46D4392}"
    End Function

    Public Function GetToolSEVersion() As Integer Implements VALRETIAToolInterfaces1.IPBUToolInfo.GetToolSEVersion
        Return 223
    End Function


    ''' <summary>
    ''' Set the language and read the tool's localized strings
    ''' </summary>
    Private Function SetMyLanguage(ByVal Culture As String) As String
        Dim res As String
        Dim NlsError As Integer

        _Nls.LangFilePath = ""
        _Nls.AppName = "ClsTab"
        _Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        _Nls.Language = Culture
        ' The result is the language that NLS reports after the assignment.
        res = _Nls.Language
        ' On a load error, a request such as "de-DE" shows the error and retries "en-US". It then
        ' returns "en-US", or "" if that load also fails. A failed "en-US" request is reported
        ' once and not retried.
        If _Nls.LastError <> "" Then
            MsgBox("Language file error: " & _Nls.LastError, MsgBoxStyle.Exclamation, "Tolerance Table")
            If Culture <> "en-US" Then
                _Nls.Language = "en-US"
                If _Nls.LastError <> "" Then
                    MsgBox("Language file error: " & _Nls.LastError, MsgBoxStyle.Exclamation, "Tolerance Table")
                    res = ""
                Else
                    res = "en-US"
                End If
            End If
        End If

        _ToolName = _Nls.GetNLString("VALRETIATool.ToolName", NlsError)
        ' NlsError above zero means the key could not be resolved, so the English default is
        ' restored.
        If NlsError > 0 Then
            _ToolName = "Tolerance Table"
        End If
        _ToolDescription = _Nls.GetNLString("VALRETIATool.ToolDesc", NlsError)
        If NlsError > 0 Then
            _ToolDescription = "Generate table of dimension tolerances on the drawing"
        End If
        Return res
    End Function
    ''' <summary>
    ''' RC values 1 to 3 produce specific messages, and any other nonzero RC shows an empty message
    ''' box. FoundError is set to True on any nonzero RC and left untouched when RC is 0.
    ''' </summary>
    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Tip As String, ByRef FoundError As Boolean)
        Dim ErrText As String = ""

        If RC <> 0 Then
            Select Case RC
                Case 1
                    ErrText = "Key: " & Tip & " not found"
                Case 2
                    ErrText = "Substitute error: " & Tip
                Case 3
                    ErrText = "Value error: " & Tip
            End Select
            MsgBox(ErrText, MsgBoxStyle.Exclamation, "Tolerance Table")
            FoundError = True
        End If
    End Sub
    ''' <summary>
    ''' Callers get the same shared instance that SetMyLanguage configured, or Nothing before either
    ''' language method has run.
    ''' </summary>
    Friend Shared Function GetNLS() As VALRETIA.Framework.Text.NLS
        Return _Nls
    End Function
End Class
