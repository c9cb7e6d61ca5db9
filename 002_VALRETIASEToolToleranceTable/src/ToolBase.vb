' Holds the tool's shared constants, sets up its command table, and provides Win32 helpers that
' place the dialog either floating on the desktop or parented to the Solid Edge window.
' InitCommandList fills the CommandDefinition array that ToolCommands uses, indexed by ECommandId.
' For a docked form, SetFormMode stores the gap between the requested and the actual position in
' the module fields TopDelta and LeftDelta. GetCurrentLocation adds that gap back, so it relies on
' an earlier SetFormMode call. The other helpers wrap Solid Edge calls (status bar, version,
' object type), swallow exceptions and return a fallback value.
Imports System.Runtime.InteropServices

Friend Module ToolBase

    Public Const MY_SE_VERSION As Integer = 223
    Public Const MY_SE_MAX_VERSION As Integer = 223
    Public Const MY_SE_VERSION_STR = "223"
    Public Const MY_TOOL_INDEX As Integer = 4
    Public Const MY_SHORT_NAME As String = "ClsTab"
    Public Const MY_NAME As String = "Tolerance Table"
    Public Const MY_DESC As String = "Generate table of dimension tolerances on the drawing"
    Public Const MY_TOOL_UID As String = "{E09F1CA6-8902-413e-A2F4-EEC3C46D4392}"

    Friend Const GLOBAL_PREF_CLASS_CAT As String = "VALRETIAToolGlobalPreferences"

    Public Const MY_TOOL_DEFAULT_LANGUAGE As String = "en-US"
    Public Const LOG_FILE_NAME As String = "ClsTab.log"
    ''' <summary>
    ''' Sizes the ToolCommands array and the loop in InitCommandList, so it has to cover every
    ''' ECommandId value used as an index there.
    ''' </summary>
    Public Const MY_TOOL_COMMAND_COUNT As Integer = 3
    Public Const TABLE_LAYER_NAMES As String = "Passmaß;Passmass"
    Public Const TABLE_GROUP_NAMES As String = "ToleranceTable;Passmass-Tabelle"

    Public Const TRAN_CATEGORY As String = "ClsTab_HEADERS"
    Public Const TRAN_SECOND_HEADER As String = "TRANSLATE"

    ''' <summary>
    ''' Default dialog position, used whenever a stored position fails the screen or window check,
    ''' which reports failure as 0,0.
    ''' </summary>
    Public Const FORM_DEF_X As Integer = 10
    Public Const FORM_DEF_Y As Integer = 120

    <StructLayout(LayoutKind.Sequential)> _
        Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Gap between the requested and the resulting docked position. SetFormMode sets it and
    ''' GetCurrentLocation adds it back, and all forms that use this module share it.
    ''' </summary>
    Private TopDelta As Integer
    Private LeftDelta As Integer

    Private Declare Auto Function SetParent Lib "user32.dll" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
    Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer

    Public Enum ECommandId
        RefreshTable = 0
        TableProperties
        EraseTable

    End Enum

    ''' <summary>
    ''' TCInfos needs at least MY_TOOL_COMMAND_COUNT slots, and each slot gets a fresh definition
    ''' whose index equals its ECommandId. Only TableProperties has a dialog (FrmMain); the other
    ''' two commands run once and terminate.
    ''' </summary>
    Public Sub InitCommandList(ByVal TCInfos() As CommandDefinition, ByVal TCommands As ToolCommands)

        For i As Integer = 0 To MY_TOOL_COMMAND_COUNT - 1
            TCInfos(i) = New CommandDefinition(i)
        Next

        TCommands.TestActivation = True


        TCInfos(ECommandId.RefreshTable).ToolSteps = New Command0Steps
        TCInfos(ECommandId.RefreshTable).RunAndTerminate = True


        TCInfos(ECommandId.TableProperties).ToolSteps = New Command1Steps
        TCInfos(ECommandId.TableProperties).RunAndTerminate = False
        TCInfos(ECommandId.TableProperties).DoDialog = True
        TCInfos(ECommandId.TableProperties).DoMouseEvents = False
        TCInfos(ECommandId.TableProperties).DialogType = GetType(FrmMain)

        TCInfos(ECommandId.EraseTable).ToolSteps = New Command2Steps
        TCInfos(ECommandId.EraseTable).RunAndTerminate = True



    End Sub

    Private _logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Every DummyLogging method is empty, so calls through g_logging have no effect; actual log
    ''' output goes through _logger.
    ''' </summary>
    Friend g_logging As New DummyLogging

    Friend Class DummyLogging
        Friend LoggingModule As String
        Friend Sub IndentLog()

        End Sub
        Friend Sub UnindentLog()

        End Sub
        Friend Sub WriteLog(ByVal msg As String)

        End Sub
        Friend Sub WriteLog(ByVal m As String, ByVal l As Integer, ByVal msg As String)

        End Sub
        Friend Sub WriteLog(ByVal l As Integer, ByVal msg As String)

        End Sub
    End Class

    ''' <summary>
    ''' For a floating form, it can save the current position, then unparents the form and checks
    ''' the position against all screens. For a docked form, it parents the form to the Solid Edge
    ''' window and checks the position against that window: before the move when Change is False,
    ''' after it when Change is True. Any failed check substitutes 10,120. FrmLeft and FrmTop are
    ''' ByRef and end up holding the position used.
    ''' </summary>
    Public Sub SetFormMode(ByRef ThisForm As System.Windows.Forms.Form, ByVal SEAppl As SolidEdgeFramework_VALRETIA.Application, ByVal Change As Boolean, ByVal FrmFloating As Boolean, ByRef FrmLeft As Integer, ByRef FrmTop As Integer)
        _logger.Info(GetFormDpiInfo(ThisForm))
        'If the form is not floating ,set the owner to SE, otherwise unparent the form
        If FrmFloating Then
            If Change Then   'if change,save the current position before changing mode
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If
            SetParent(ThisForm.Handle, 0)
            GetFormScreenPosition(FrmLeft, FrmTop)
            ' Exactly 0,0 is the failure marker from the check, so a genuine 0,0 position is also
            ' replaced by the default.
            If (FrmLeft = 0) And (FrmTop = 0) Then
                FrmLeft = FORM_DEF_X 'if out of SE window, set to def. position
                FrmTop = FORM_DEF_Y
            End If

            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft

        ElseIf Not SEAppl Is Nothing Then
            If Change Then   'if change,save the current position before changing mode
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If
            SetParent(ThisForm.Handle, SEAppl.hWnd)
            If Not Change Then  'not Change can be in situations where SE hWnd is not 0 or changed
                'reset left and top from the window
                GetFormAppPosition(SEAppl, FrmLeft, FrmTop)
                If (FrmLeft = 0) And (FrmTop = 0) Then
                    FrmLeft = FORM_DEF_X 'if out of SE window, set to def. position
                    FrmTop = FORM_DEF_Y
                End If
            End If


            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft
            ' Records how far the form's reported position differs from the one just set; for
            ' example, setting Top to 120 and reading back 100 gives a TopDelta of 20.
            TopDelta = FrmTop - ThisForm.Top
            LeftDelta = FrmLeft - ThisForm.Left



            If Change Then   'if change, set to the new location  
                ' The adjusted position is checked against the Solid Edge window before it is
                ' applied to the form and copied back to the caller.
                Dim TempTop As Integer = FrmTop + TopDelta
                Dim TempLeft As Integer = FrmLeft + LeftDelta
                GetFormAppPosition(SEAppl, TempLeft, TempTop)
                If (TempLeft = 0) And (TempTop = 0) Then
                    TempLeft = FORM_DEF_X 'if out of SE window, set to def. position
                    TempTop = FORM_DEF_Y
                End If
                ThisForm.Top = TempTop
                ThisForm.Left = TempLeft
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If
        End If
    End Sub
    Public Sub RemoveFormFromParent(ByRef ThisForm As Windows.Forms.Form)
        If Not ThisForm Is Nothing Then
            SetParent(ThisForm.Handle, 0)
        End If
    End Sub
    ''' <summary>
    ''' Returns the position in the same terms that SetFormMode takes: docked forms get the deltas
    ''' added back, and floating forms need no correction.
    ''' </summary>
    Public Sub GetCurrentLocation(ByRef ThisForm As Windows.Forms.Form, ByVal FrmFloating As Boolean, ByRef FrmLeft As Integer, ByRef FrmTop As Integer)

        If FrmFloating Then
            FrmTop = ThisForm.Top
            FrmLeft = ThisForm.Left
        Else
            FrmTop = ThisForm.Top + TopDelta
            FrmLeft = ThisForm.Left + LeftDelta

        End If
    End Sub
    ''' <summary>
    ''' Converts the Win32 edges to a Rectangle: Left 100 and Right 600 give a width of 500. A
    ''' failed call yields an empty rectangle, which GetFormAppPosition treats as no window.
    ''' </summary>
    Public Function GetWindowRectangle(ByVal WinHandle As Integer) As Rectangle

        Dim Res As Integer
        Dim WinRect As RECT

        Res = GetWindowRect(WinHandle, WinRect)
        If Res = 0 Then
            Return New System.Drawing.Rectangle 'if no window for this handle, return 0
        Else
            Return New System.Drawing.Rectangle(WinRect.Left, WinRect.Top, WinRect.Right - WinRect.Left, WinRect.Bottom - WinRect.Top)

        End If

    End Function
    ''' <summary>
    ''' The flag becomes True when any screen contains the point; if no screen does, the position is
    ''' reset to 0,0, so the caller falls back to the default.
    ''' </summary>
    Private Sub GetFormScreenPosition(ByRef xPos As Integer, ByRef yPos As Integer)
        Dim OutOfScreen As Boolean
        Dim ThisPoint As New System.Drawing.Point(xPos, yPos)

        OutOfScreen = False
        For Each Scr As Screen In Screen.AllScreens
            _logger.Info(Scr.ToString())
            If Scr.Bounds.Contains(ThisPoint) Then
                OutOfScreen = True

            End If
        Next
        If Not OutOfScreen Then
            xPos = 0
            yPos = 0
        End If
    End Sub
    ''' <summary>
    ''' Used only for logging; the Graphics object is disposed even if reading the DPI throws.
    ''' </summary>
    Private Function GetFormDpiInfo(ThisForm As System.Windows.Forms.Form) As String
        Dim GraphicsObject As System.Drawing.Graphics
        Dim dpix As Double
        Dim dpiy As Double
        GraphicsObject = ThisForm.CreateGraphics()
        Try

            dpix = GraphicsObject.DpiX
            dpiy = GraphicsObject.DpiY
        Finally
            GraphicsObject.Dispose()

        End Try
        Return "Display resolution: x=" & dpix.ToString & ", y=" & dpiy.ToString
    End Function
    ''' <summary>
    ''' Offsets the position by 4 and 65 and by the window's top-left corner. It then tests the
    ''' result against the window, whose width and height are each reduced by FORM_DEF_X when larger
    ''' than it. Example: a window at 0,0 sized 1000x800 becomes 990x790; position 100,50 maps to
    ''' 104,115 and is kept, while 1000,50 maps to 1004,115 and is reset to 0,0.
    ''' </summary>
    Private Sub GetFormAppPosition(ByRef oApp As SolidEdgeFramework_VALRETIA.Application, ByRef xPos As Integer, ByRef yPos As Integer)
        Dim AppRect As System.Drawing.Rectangle
        Dim ThisPoint As System.Drawing.Point

        ' find the left top of the form
        AppRect = GetWindowRectangle(oApp.hWnd)
        ThisPoint = New Point(xPos + 4 + AppRect.Left, yPos + 65 + AppRect.Top)
        If AppRect.Width = 0 And AppRect.Height = 0 Then
            xPos = 0
            yPos = 0
        Else
            If (AppRect.Width > FORM_DEF_X) Then AppRect.Width = AppRect.Width - FORM_DEF_X
            If (AppRect.Height > FORM_DEF_X) Then AppRect.Height = AppRect.Height - FORM_DEF_X
            If Not AppRect.Contains(ThisPoint) Then
                xPos = 0
                yPos = 0
            End If
        End If

        AppRect = Nothing
        ThisPoint = Nothing
    End Sub
    ''' <summary>
    ''' Returns the third dot-separated field of the version as an integer, or -1 when there are
    ''' fewer than three fields or the field is not numeric.
    ''' </summary>
    Friend Function GetSEMPVersion(ByVal Appl As SolidEdgeFramework_VALRETIA.Application) As Integer
        Dim VerString() As String

        VerString = Appl.Version.Split(New Char() {"."c})

        If VerString.Length >= 3 Then
            Try
                Return CInt(VerString(2))
            Catch ex As Exception
                Return -1
            End Try
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Failures to set the status bar are ignored.
    ''' </summary>
    Friend Sub SetStatusBar(ByRef SEAppl As SolidEdgeFramework_VALRETIA.Application, ByVal text As String)
        Try
            SEAppl.StatusBar = text
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when reading the status bar fails.
    ''' </summary>
    Friend Function GetStatusBar(ByRef SEAppl As SolidEdgeFramework_VALRETIA.Application) As String
        Dim ReturnString As String = ""
        Try
            ReturnString = SEAppl.StatusBar
        Catch ex As Exception
        End Try
        Return ReturnString

    End Function

    ''' <summary>
    ''' If the last folder of Startpath is named tools (in any case), the Languages folder is
    ''' expected beside it; otherwise it is expected inside Startpath. For example, ...\Tools gives
    ''' ...\Languages, and ...\bin gives ...\bin\Languages.
    ''' </summary>
    Friend Function GetLanguageSource(ByVal Startpath As String) As String
        Dim LanguagePath As String = ""
        ' Return the language Source Directory, ExeFile Is located in the Tools Directory
        Dim ToolDir As New IO.DirectoryInfo(Startpath)
        Dim ExeDir As String

        If ToolDir.Name.ToLower = "tools" Then
            ExeDir = ToolDir.Parent.FullName
        Else
            ExeDir = ToolDir.FullName ' Startpath from Visual Studio Development
        End If

        ExeDir = ExeDir & "\Languages"

        LanguagePath = ExeDir
        ToolDir = Nothing

        Return LanguagePath
    End Function

    Friend Function RegistryPath() As String
        ' With the current constants this gives VALRETIA\SE Tools\Version 223\Tools\ClsTab.
        Return "VALRETIA\SE Tools\Version " & MY_SE_VERSION & "\Tools\" & MY_SHORT_NAME
    End Function

    ''' <summary>
    ''' Reads the object's Type property late-bound through reflection; any failure, including a
    ''' missing property, returns 0.
    ''' </summary>
    Friend Function GetSEObjectCOMType(ByRef SEObject As Object) As Integer
        ' Some times we get object without Type
        Try
            GetSEObjectCOMType = SEObject.GetType().InvokeMember("Type", Reflection.BindingFlags.GetProperty, Nothing, SEObject, Nothing)

        Catch ex As System.Exception
            GetSEObjectCOMType = 0
        End Try
    End Function

    Friend Sub ReleaseCOM(ByVal this As Object)

        ' SE has a problem with user controls releasing them correctly.  This can cause
        ' a delayed crash.  The only solution I have found is to release all user
        ' controls with direct references to a SE COM object.
        If this Is Nothing = False AndAlso Marshal.IsComObject(this) Then
            Marshal.ReleaseComObject(this)
            this = Nothing
        End If

    End Sub

End Module
