' Implements the IPBUTool add-in contract as a tool with no commands of its own. Its work happens
' in handlers for the host application's document and command events. InitializeToolEx must run
' first: it sets up logging, the shared NLS language object and the shared MyProgramOptions, and
' it subscribes to application events only when the host's major version matches. The save, print,
' open, close and command handlers then call SetPropertiesAndVariables,
' SetPropertiesAndVariablesDoc and UnlockSubstructureCalculation. They steer those calls through
' the flags DoDialog, DoPropMapping, IsFirstSave and the ShowDialog flags, and they track
' per-document material state in DocumentChanges, keyed by lower-case full name. TerminateTool
' saves user option changes and drops the shared options and application references.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Collections.ObjectModel
Imports VALRETIATool

''' <summary>
''' The event handlers below are wired through WithEvents on m_EdgeAppEvents, so they fire only
''' after InitializeToolEx has assigned that field.
''' </summary>
Public Class VALRETIATool
    Implements VALRETIAToolInterfaces1.IPBUTool

    '****************************LOG4NET
    Dim logger As log4net.ILog = Nothing

    ''' <summary>
    ''' Command count reported while _CommandTexts is Nothing, so the host sees no commands from
    ''' this tool.
    ''' </summary>
    Private Const MY_TOOL_COMMAND_COUNT As Integer = 0

    ''' <summary>
    ''' True only when the settings loaded without error and the host version check passed;
    ''' InitializeToolEx returns this value.
    ''' </summary>
    Private _IsInitialized As Boolean = False
    ''' <summary>
    ''' True when no application was passed or when the major version matches; StartCommand does
    ''' nothing unless it is set, and events are subscribed only when it is set.
    ''' </summary>
    Private _CommandsUnlocked As Boolean = False
    Private _HelpFile As String = ""
    ''' <summary>
    ''' Declared WithEvents, so assigning it in InitializeToolEx attaches every Handles
    ''' m_EdgeAppEvents method below, and releasing it in TerminateTool ends that source.
    ''' </summary>
    Private WithEvents m_EdgeAppEvents As SolidEdgeFramework_VALRETIA.ISEApplicationEvents_Event
    Private _CommandTexts As String = Nothing
    ''' <summary>
    ''' Cached link state; it is refreshed on activation and open, and AfterDocOpen compares it
    ''' against ETCMode.TeamcenterOn.
    ''' </summary>
    Private _TCConnection As SE_Teamcenter.ETCMode

    Private _BiDM_ON As Boolean = False
    Private _culture As String = ""

    ''' <summary>
    ''' Shared, so the options outlive a single instance: a later InitializeTool call with an empty
    ''' path can reuse them until TerminateTool sets them to Nothing.
    ''' </summary>
    Private Shared _ToolOptions As MyProgramOptions

    ''' <summary>
    ''' Shared NLS object, created on the first InitializeToolEx call and reused by later instances;
    ''' message texts are looked up through it.
    ''' </summary>
    Private Shared _Nls As VALRETIA.Framework.Text.NLS = Nothing

    Friend Shared ReadOnly Property MyNls() As VALRETIA.Framework.Text.NLS
        Get
            Return _Nls
        End Get
    End Property

    Friend Shared ReadOnly Property ToolOptions() As MyProgramOptions
        Get
            Return _ToolOptions
        End Get
    End Property

    Friend LanguagesPath As String = ""

#Region " Private Structures "

    ''' <summary>
    ''' Pairs an environment id with command indexes; GetEnvironmentCommands returns Nothing, so no
    ''' collection of this kind reaches the host from there.
    ''' </summary>
    Private Structure strucEnvCommands
        Friend EnvCatid As String
        Friend CommandIdxs As Collection(Of Integer)
    End Structure

#End Region

    Private _SEApplication As SolidEdgeFramework_VALRETIA.Application

    Private _connectionPoint As System.Runtime.InteropServices.ComTypes.IConnectionPoint
    Private _cookie As Integer

    ''' <summary>
    ''' Delegates with an empty GlobalPath, so it succeeds only under the empty-path condition
    ''' described in InitializeToolEx.
    ''' </summary>
    Public Function InitializeTool(ByVal Language As String, ByRef SEApplication As Object) As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.InitializeTool

        Return InitializeToolEx(Language, SEApplication, "")

    End Function

    ''' <summary>
    ''' Order matters: logging and the application reference come first so later steps can log, then
    ''' NLS so preference errors can be shown as text, then options, and events last once everything
    ''' is loaded.
    ''' </summary>
    Public Function InitializeToolEx(ByVal Language As String, ByRef SEApplication As Object, ByVal GlobalPath As String) As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.InitializeToolEx
        Dim WithError As Boolean = False
        InitializeToolEx = False
        Dim sToolXMLKey As String = ""

        Dim errBufferLenght As Integer
        ' The logger is named after the declaring type of this method, so all tool log lines share
        ' one logger name.
        logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        g_Logging = New Log_Helper(logger)
        _SEApplication = TryCast(SEApplication, SolidEdgeFramework_VALRETIA.Application)
        g_SEApp = _SEApplication

        If _SEApplication Is Nothing Then
            _CommandsUnlocked = True
        Else
            ' Commands and event handlers are enabled only when the version check for major
            ' version 223 passes; on a mismatch _IsInitialized ends up False.
            _CommandsUnlocked = CheckSEVersion(_SEApplication, 223)
            If _CommandsUnlocked Then
                m_EdgeAppEvents = CType(_SEApplication.ApplicationEvents, SolidEdgeFramework_VALRETIA.ISEApplicationEvents_Event)
            End If
        End If

        ' Created once and kept across instances, so a second initialization only reconfigures the
        ' existing object.
        If _Nls Is Nothing Then
            _Nls = New VALRETIA.Framework.Text.NLS
        End If

        ' An empty language defaults to en-US; SetMyLanguage may still fall back to en-US if the
        ' requested culture fails to load.
        If Language = "" Then
            _culture = "en-US"
        Else
            _culture = Language
        End If

        ' SetMyLanguage returns the active language; an empty result is treated as a load failure
        ' and blocks initialization.
        If SetMyLanguage(_culture) = "" Then
            WithError = True
        End If

        g_Logging.WriteLog("TOOL", LogLevels.General, "Init Property Publisher")

        If GlobalPath <> "" Then
            ' A non-empty GlobalPath always builds fresh options, replacing any shared ones from
            ' an earlier call.
            _ToolOptions = New MyProgramOptions(GlobalPath)
            If Not _ToolOptions.HasGlobalPrefs Then
                ' A missing global preference file is only reported here; the HasGlobalPrefs check
                ' below is what turns it into a failed initialization.
                MsgBox(_Nls.GetNLString("Messages.ErrorPreferenceFile", errBufferLenght, _ToolOptions.GlobalPrefsError), MsgBoxStyle.Exclamation, "AdvProp")
            End If

        Else
            ' To get past this point with an empty GlobalPath, SEApplication must be Nothing and
            ' an earlier call must have set the shared _ToolOptions, which is then used.
            If Not SEApplication Is Nothing Or _ToolOptions Is Nothing Then Return False
        End If

        g_Logging.WriteLog("TOOL", LogLevels.General, "global options : " + _ToolOptions.GlobalPath)

        ' GetToolConfiguration runs only when global preferences exist; otherwise the tool reports
        ' failure instead of working with incomplete settings.
        If _ToolOptions.HasGlobalPrefs() Then
            GetToolConfiguration(_ToolOptions, sToolXMLKey)
        Else
            WithError = True
        End If
        ' Both conditions are required: for example, loaded settings on a host with a different
        ' major version give False, and no events fire.
        _IsInitialized = (Not WithError) And _CommandsUnlocked


        If _IsInitialized Then
            'Property Publisher works with all teamcenter versions
            SE_Teamcenter.SEVersion = 223
            ' Exceptions from the option call are swallowed so initialization still completes;
            ' when the call throws, the ConnectDMEvents call inside this block is skipped.
            Try
                Call _SEApplication.Get_Set_UseBiDM_SEOption(True, _BiDM_ON)
                'Connect events that are used only for TC SE Version 223
                ConnectDMEvents()
            Catch ex As Exception
            End Try

            ' Queries the current link state once at start, so handlers have a value before any
            ' document event refreshes it.
            _TCConnection = SE_Teamcenter.GetTCState(_SEApplication)
            g_Logging.WriteLog("TOOL", LogLevels.General, "Teamcenter : " + _TCConnection.ToString)
            'Connect events that are used for all TC SE Versions
            ConnectDMEvents()
        End If

        Return _IsInitialized

    End Function

    ''' <summary>
    ''' Options are saved before the shared reference is cleared; clearing it makes later empty-path
    ''' initializations fail until a path is supplied again.
    ''' </summary>
    Public Function TerminateTool() As Boolean Implements VALRETIAToolInterfaces1.IPBUTool.TerminateTool

        If _ToolOptions IsNot Nothing Then _ToolOptions.SaveMyUserChanges()
        'Disconnect events that are used only for TC SE Version 223
        DisconnectDMEvents()
        _ToolOptions = Nothing
        g_SEApp = Nothing
        ' Releases the COM event source held by m_EdgeAppEvents; this happens after
        ' DisconnectDMEvents so teardown runs in reverse order of setup.
        ToolBase.ReleaseCOM(m_EdgeAppEvents)
        _SEApplication = Nothing
    End Function

    Public Function GetCommandCount() As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandCount

        ' Returns the constant 0 while _CommandTexts is Nothing; otherwise the value is the
        ' string's character count.
        If _CommandTexts Is Nothing Then
            Return MY_TOOL_COMMAND_COUNT
        Else
            Return _CommandTexts.Length
        End If

    End Function

    ''' <summary>
    ''' This and the following command getters return empty or zero values for every index, matching
    ''' the zero command count.
    ''' </summary>
    Public Function GetCommandText(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandText
        Return ""

    End Function

    Public Function GetCommandDescription(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandDescription
        Return ""
    End Function

    Public Function GetCommandStatusBar(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandStatusBar
        Return ""

    End Function

    Public Function GetCommandGroup(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandGroup
        Return ""
    End Function

    Public Function GetCommandIconFile(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandIconFile
        Return ""
    End Function

    Public Function GetCommandStyle(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetCommandStyle
        Return 0
    End Function

    Public Function GetHelpContext(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpContext
        ' The index is widened to Integer before adding, so index 0 gives context 1, and 32767
        ' gives 32768 without overflow.
        Return i + 1
    End Function

    Public Function GetHelpFile(ByVal i As Short) As String Implements VALRETIAToolInterfaces1.IPBUTool.GetHelpFile
        ' The same file is returned for every index; it is whatever SetHelpFile last stored, and
        ' empty by default.
        Return _HelpFile
    End Function

    Public Sub SetHelpFile(ByVal HelpFile As String) Implements VALRETIAToolInterfaces1.IPBUTool.SetHelpFile
        _HelpFile = HelpFile
    End Sub

    Public Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object) Implements VALRETIAToolInterfaces1.IPBUTool.StartCommand

        ' Shows a message only when commands are unlocked, the index is negative and no document
        ' was passed; in every other case the call does nothing.
        If _CommandsUnlocked = True Then
            If CmdIndex < 0 Then
                If SEDocument Is Nothing Then
                    MsgBox("Keine Referenz auf SE Dokument")
                Else
                End If
            End If
        End If

    End Sub

    Public Function GetUpdatedUICommand(ByVal i As Short) As Integer Implements VALRETIAToolInterfaces1.IPBUTool.GetUpdatedUICommand
        ' Reports 1 for every index, whatever the index.
        Return 1

    End Function

    Public Function GetEnvironmentCommands(ByVal EnvCatid As String) As System.Collections.ObjectModel.Collection(Of Integer) Implements VALRETIAToolInterfaces1.IPBUTool.GetEnvironmentCommands
        Return Nothing

    End Function


    Private Sub ConnectDMEvents()

    End Sub

    Private Sub DisconnectDMEvents()

    End Sub

    ''' <summary>
    ''' Return a boolean value indicating whether the application's version corresponds with the specified one
    ''' </summary>
    ''' <param name="Application">The SE application to check</param>
    ''' <param name="TestVersion">The version to be tested</param>
    ''' <returns>True / False indicating the result</returns>
    ''' <remarks></remarks>
    Private Function CheckSEVersion(ByVal Application As SolidEdgeFramework_VALRETIA.Application, ByVal TestVersion As Integer) As Boolean
        Dim SEVer() As String
        Dim correctversion As Boolean = False

        If TestVersion <> 0 Then
            If Application Is Nothing Then
                correctversion = False
            Else
                ' Only the text before the first dot is compared; for example, a version string
                ' "223.00.05" yields 223. A non-numeric first part makes CInt throw.
                SEVer = Application.Version.Split(CChar("."))
                correctversion = CInt(SEVer(0)) = TestVersion
            End If
        Else
            ' A TestVersion of 0 accepts any application, including Nothing.
            correctversion = True
        End If

        Return correctversion
    End Function

    Private Function SetMyLanguage(ByVal Culture As String) As String

        'NLS initialization
        _Nls.LangFilePath = ""
        _Nls.AppName = "AdvProp"
        'init language files
        _Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)

        _Nls.Language = Culture

        ' Any load error for the requested culture falls back to en-US; the returned value is the
        ' language finally in effect.
        If _Nls.LastError <> "" Then
            _Nls.Language = "en-US"
        End If

        Return _Nls.Language

    End Function

    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Tip As String, ByRef FoundError As Boolean)

        Dim ErrorMessage As String = ""

        ' RC 0 means success and shows nothing. Codes 1 to 3 build a specific message, and any
        ' other non-zero code shows an empty message box; FoundError is only ever set to True, so
        ' it accumulates across calls.
        If RC <> 0 Then
            If RC = 1 Then
                ErrorMessage = "Key: " & Tip & " not found"
            ElseIf RC = 2 Then
                ErrorMessage = "Substitute error: " & Tip
            ElseIf RC = 3 Then
                ErrorMessage = "Value error: " & Tip
            End If

            MsgBox(ErrorMessage, MsgBoxStyle.Exclamation, "AdvProp")
            FoundError = True
        End If

    End Sub


    Private Sub AppEvents_BeforeDocumentSave(ByVal theDocument As Object) Handles m_EdgeAppEvents.BeforeDocumentSave

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If doc IsNot Nothing Then

            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeDocumentSave  " & doc.Name)

            ' A new file name marks the save as a first save, while repeated saves of the same
            ' document keep the flag that AfterDocumentSave cleared.
            If doc.Name <> LastFilename Then
                IsFirstSave = True
                LastFilename = doc.Name
            End If

            ' Dialog and mapping are enabled just for this call; both flags are reset after the
            ' If, even when the object is not a document.
            DoDialog = True
            DoPropMapping = True
            SetPropertiesAndVariablesDoc(doc, False)
            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished BeforeDocumentSave " + doc.Name)
        End If
        DoDialog = False
        DoPropMapping = False

    End Sub

    Private Sub AppEvents_AfterDocumentSave(ByVal theDocument As Object) Handles m_EdgeAppEvents.AfterDocumentSave
        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If doc Is Nothing Then
            Return
        End If

        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterDocumentSave " + doc.Name)

        ' Runs after the save is done; clearing IsFirstSave means that later saves of the same
        ' name are not treated as first saves.
        UnlockSubstructureCalculation(doc)
        IsFirstSave = False
        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished AfterDocumentSave " + doc.Name)

    End Sub


    Private Sub AppEvents_AfterNewDocumentOpen(ByVal theDocument As Object) Handles m_EdgeAppEvents.AfterNewDocumentOpen

        If theDocument Is Nothing Then
            Return
        End If


        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterNewDocumentOpen " + doc.Name)
        ' Only part and sheet-metal documents, in both ordinary and sync form, get properties set
        ' on creation; other document types are logged only.
        If doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument _
            Or doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Or doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
            SetPropertiesAndVariablesDoc(doc, True)
        End If
        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished AfterNewDocumentOpen " + doc.Name)
    End Sub

    Private Sub AppEvents_BeforeDocumentPrint(ByVal theDocument As Object, ByVal DC As Integer, ByRef MtoDC As Double, ByRef Rect As Integer) Handles m_EdgeAppEvents.BeforeDocumentPrint

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        ' Print sets properties with False and then unlocks the substructure calculation, the same
        ' pair of steps used after physical properties and upload commands.
        If Not theDocument Is Nothing Then
            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeDocumentPrint " + doc.Name)
            SetPropertiesAndVariablesDoc(doc, False)
            UnlockSubstructureCalculation(doc)
            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished BeforeDocumentPrint " + doc.Name)
        End If

    End Sub

    ''' <summary>
    ''' geht nur bei Commands ohne dialog
    ''' </summary>
    ''' <param name="theCommandID"></param>
    ''' <remarks></remarks>
    Private Sub AppEvents_AfterCommandRun(theCommandID As Long) Handles m_EdgeAppEvents.AfterCommandRun
        ' Both guards are needed before ActiveDocument is read; with no open documents there is no
        ' active document to cast.
        If _SEApplication Is Nothing Then
            Return
        End If
        If _SEApplication.Documents.Count = 0 Then
            Return
        End If
        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(_SEApplication.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        Select Case theCommandID

            ' Runs after the command the log calls PartToolsPhysicalProperties, refreshes
            ' properties with True, and then releases the COM reference to the active document.
            Case 25038
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: PartToolsPhysicalProperties")
                SetPropertiesAndVariables(_SEApplication, True)
                UnlockSubstructureCalculation(doc)
                ToolBase.ReleaseCOM(doc)
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished AfterCommandRun: PartToolsPhysicalProperties")
            ' These three commands clear ShowDialogAfterDocOpen after running; BeforeCommandRun
            ' set it, so only documents opened while they run get the dialog in AfterDocOpen.
            Case 10350
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: Create In Place: " & doc.Name)
                ShowDialogAfterDocOpen = False 'code1589

            Case 11325
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: delete material: " & doc.Name)

                ' Adds an entry with an empty material name if the document was not yet tracked,
                ' so the two assignments below always find a key.
                If Not DocumentChanges.ContainsKey(doc.FullName.ToLower) Then
                    DocumentChanges.Add(doc.FullName.ToLower, New DocumentChangeInfo(""))
                End If

                DocumentChanges(doc.FullName.ToLower).MaterialDeleted = True
                DocumentChanges(doc.FullName.ToLower).MaterialName = ""


            Case 40256
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: Move Parts: " & doc.Name)
                ShowDialogAfterDocOpen = False 'code1589

            Case 65080
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: Save Tube: " & doc.Name)
                ShowDialogAfterDocOpen = False 'code1589

            ' These three commands clear ShowDialogBeforeDocSave, which BeforeCommandRun set for
            ' the same IDs, bracketing the command's run.
            Case 40122
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: Publish Frame: " & doc.Name)
                ShowDialogBeforeDocSave = False 'code1589

            Case 40292
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: Publish Virtual Parts: " & doc.Name)
                ShowDialogBeforeDocSave = False 'code1589

            Case 40140
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: Save Simplification: " & doc.Name)
                ShowDialogBeforeDocSave = False 'code1589

            Case 33138

                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterCommandRun: Upload: " & CStr(theCommandID))
                ' Upload turns mapping on before refreshing properties with False; this handler
                ' does not reset DoPropMapping itself.
                DoPropMapping = True
                SetPropertiesAndVariables(_SEApplication, False)
                UnlockSubstructureCalculation(doc)
                ToolBase.ReleaseCOM(doc)
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished AfterCommandRun: Upload: " & CStr(theCommandID))

        End Select

    End Sub

    Private Sub AppEvents_BeforeCommandRun(theCommandID As Long) Handles m_EdgeAppEvents.BeforeCommandRun
        If _SEApplication Is Nothing Then
            Return
        End If
        If _SEApplication.Documents.Count = 0 Then
            Return
        End If
        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(_SEApplication.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        '*************************************************************************
        Select Case theCommandID

            ' The commands logged as FileProperties refresh properties with mapping on before
            ' their dialog opens, so the dialog shows the updated values.
            Case 10146, 40001
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: FileProperties - " & CStr(theCommandID))
                DoPropMapping = True
                SetPropertiesAndVariables(_SEApplication, False)
                UnlockSubstructureCalculation(doc)
                ToolBase.ReleaseCOM(doc)
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished BeforeCommandRun: " & CStr(theCommandID))

            ' The commands logged as Variables refresh properties without setting mapping;
            ' DoPropMapping is still False from the reset at the end of the previous run of this
            ' handler.
            Case 25036, 10504
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: Variables - " & CStr(theCommandID))
                SetPropertiesAndVariables(_SEApplication, False)
                UnlockSubstructureCalculation(doc)
                ToolBase.ReleaseCOM(doc)
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished BeforeCommandRun: " & CStr(theCommandID))
            Case 57602
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: File Close: " & doc.Name & " - " & doc.Path)
                ' Only a document with no path, one that has never been saved, gets properties set
                ' on close; saved documents are left as they are.
                If doc.Path = "" Then
                    SetPropertiesAndVariables(_SEApplication, True)
                    UnlockSubstructureCalculation(doc)
                    ToolBase.ReleaseCOM(doc)
                End If
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "Finished BeforeCommandRun: " & CStr(theCommandID))
            ' Sets the flag that AfterDocOpen checks while the command runs; AfterCommandRun
            ' clears it again.
            Case 10350
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: Create In Place: " & doc.Name)
                ShowDialogAfterDocOpen = True
            Case 40256
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: Move Parts: " & doc.Name)
                ShowDialogAfterDocOpen = True
            Case 65080
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: Save Tube: " & doc.Name)
                ShowDialogAfterDocOpen = True
            Case 40122
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: Publish Frame: " & doc.Name)
                ShowDialogBeforeDocSave = True
            Case 40292
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: Publish Virtual Parts: " & doc.Name)
                ShowDialogBeforeDocSave = True

            Case 40140
                g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeCommandRun: Save Simplification: " & doc.Name)
                ShowDialogBeforeDocSave = True

        End Select
        ' Both flags are reset after every command ID, including IDs that match no case, so a flag
        ' left on cannot leak into the next event.
        DoDialog = False
        DoPropMapping = False

    End Sub

    Private Sub AppEvents_AfterDocChange(ByVal theDocument As Object) Handles m_EdgeAppEvents.AfterActiveDocumentChange

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If theDocument IsNot Nothing Then
            ' write property only before the first save (must not be executed afterwards or while saving a copy)
            IsFirstSave = doc.Path = ""
            LastFilename = doc.Name
            ' Only saved documents are registered, with their current material name, so a later
            ' material comparison has a starting value.
            If Not DocumentChanges.ContainsKey(doc.FullName.ToLower) And Not String.IsNullOrEmpty(doc.Path) Then
                DocumentChanges.Add(doc.FullName.ToLower, New DocumentChangeInfo(GetMaterialName(doc, _ToolOptions)))
            End If
            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterActiveDocumentChange: FirstSave= " & IsFirstSave & ", " & LastFilename)
        Else
            LastFilename = ""
        End If

        ' Runs on every activation, including when no document is active, so _TCConnection follows
        ' the current state.
        _TCConnection = SE_Teamcenter.GetTCState(_SEApplication)

    End Sub

    ''' <summary>
    ''' Update the materialtable and get the material from the document
    ''' </summary>
    ''' <param name="theDocument"></param>
    ''' <remarks></remarks>
    Private Sub AppEvents_AfterDocOpen(theDocument As Object) Handles m_EdgeAppEvents.AfterDocumentOpen
        If theDocument Is Nothing Then
            Return
        End If
        Dim owneddoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If owneddoc Is Nothing Then
            Return
        End If
        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "AfterDocumentOpen " + owneddoc.Name)
        _TCConnection = SE_Teamcenter.GetTCState(_SEApplication)
        ' A document is registered once with its material name at open; re-opening keeps the entry
        ' but clears MaterialDeleted below.
        If Not DocumentChanges.ContainsKey(owneddoc.FullName.ToLower) Then
            DocumentChanges.Add(owneddoc.FullName.ToLower, New DocumentChangeInfo(GetMaterialName(owneddoc, _ToolOptions)))
        End If
        DocumentChanges(owneddoc.FullName.ToLower).MaterialDeleted = False


        If ToolOptions.GlobalConfigMain.EnablePropertyMapping Then
            Dim Tryatopen As Boolean = True
            ' With the link on, mapping at open is attempted only when the file has a revision ID
            ' and the first status entry is empty. For example, a file whose first status is
            ' non-empty is skipped, and a file with no revision ID is skipped too, because
            ' Tryatopen stays False.
            If SE_PropMapping.DoMaterialMappingAtOpen = True Then
                If _TCConnection >= SE_Teamcenter.ETCMode.TeamcenterOn Then
                    g_Logging.WriteLog("EVNT", LogLevels.Dialog, LogLevels.General, "Teamcenter ON")
                    Tryatopen = False
                    Dim ixfKey As New SE_Teamcenter.IxfInfo(owneddoc.FullName)
                    g_Logging.WriteLog("EVNT", LogLevels.Dialog, LogLevels.General, "File Info=" & ixfKey.ItemID & "/" & ixfKey.RevisionID & ", status=" & ixfKey.RevisionStatus)
                    If Not ixfKey.RevisionID Is Nothing Then
                        If ixfKey.RevisionStatusList(0) = "" Then
                            Tryatopen = True
                        Else
                            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "(TC) Do not process, status=" & ixfKey.RevisionStatus)
                        End If
                    End If
                End If
                If Tryatopen Then
                    SE_PropMapping.SetMaterialAtDocumentOpen(owneddoc)
                End If
            End If
        End If

        'Write property

        If ShowDialogAfterDocOpen Then 'dialog706
            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "After Document Open In Place Created " & owneddoc.Name)
            DoDialog = True
            DoPropMapping = True
            SetPropertiesAndVariablesDoc(owneddoc, False)
            ShowDialogAfterDocOpen = False
            DoDialog = False
            DoPropMapping = False
        End If

    End Sub

    Private Sub AppEvents_BeforeDocClose(theDocument As Object) Handles m_EdgeAppEvents.BeforeDocumentClose
        If theDocument Is Nothing Then
            Return
        End If
        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        If doc Is Nothing Then
            Return
        End If

        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "BeforeDocumentClose " + doc.Name)
        ' Removing the entry on close means a re-opened file starts again with its material name
        ' read at open.
        If DocumentChanges.ContainsKey(doc.FullName.ToLower) Then
            DocumentChanges.Remove(doc.FullName.ToLower)
        End If
    End Sub


    Public Sub BiDM_IsPreCPDEventSupported(ByRef pvbPreCPDEventSupported As Boolean)

        ' Always reports support, so the host raises BiDM_BeforeCPDDisplay.
        pvbPreCPDEventSupported = True
        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "IsPreCPDEventSupported: " & pvbPreCPDEventSupported)

    End Sub

    Public Sub BiDM_BeforeCPDDisplay(pCPDInitializer As Object, eCPDMode As SolidEdgeFramework_VALRETIA.eCPDMode)


        Dim propertySets As Object() = New Object(-1) {}
        Dim eachSet As Object = Nothing
        Dim columnData As Object(,) = Nothing
        Dim propertiesCount As Integer

        g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, String.Format("BeforeCPDDisplay: {0}", eCPDMode))

        ' Late-bound calls on the initializer fill propertySets with document names and then
        ' eachSet with a two-dimensional property table.
        pCPDInitializer.GetDocuments(propertySets)

        For Each documentName As String In propertySets
            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, "CPD file: " + documentName)
        Next documentName

        ' Property info is read only for the first document returned, even when several are logged
        ' above.
        pCPDInitializer.GetPropertiesInfo(propertySets(0), eachSet)

        propertiesCount = eachSet.GetLength(0)
        ' The array is sized from the row count of eachSet, with three columns; for example, 5
        ' rows give a 5 by 3 array, indexes 0 to 4 and 0 to 2.
        columnData = New Object(propertiesCount - 1, 2) {}

        For Index = 0 To propertiesCount - 1
            columnData(Index, 0) = eachSet(Index, 0)
            columnData(Index, 1) = eachSet(Index, 1)
            columnData(Index, 2) = eachSet(Index, 2)

            ' The third column is converted with CBool for logging, so each row's flag appears in
            ' the log as True or False.
            g_Logging.WriteLog("EVNT", LogLevels.Event_PLC, LogLevels.General, String.Format("CPD info: {0}:{1} ({2})", columnData(Index, 0), columnData(Index, 1), CBool(columnData(Index, 2))))

        Next Index


    End Sub

End Class
