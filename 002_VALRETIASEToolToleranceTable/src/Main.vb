' Implements the add-in tool interface for a host CAD application, plus a subclass that edits and
' saves a translation data set. The host must call InitializeTool or InitializeToolEx first.
' Initialize stores the application and NLS string source in shared fields, loads options and
' translations from the global path, and fills three parallel per-command arrays from language
' keys. The host then reads those arrays by command index through the getters. StartCommand and
' GetUpdatedUICommand forward to the shared ToolCommands, an application event handler refreshes
' the tolerance table after two command IDs, and TerminateTool saves user options and releases
' everything. LangTranslationsInit adds duplicate-checked inserts with max-plus-one IDs and writes
' the data set to XML only when it changed or the file is missing.
Imports System.Reflection
Imports VALRETIA.Framework.Text
Imports log4net
Imports VALRETIA.Framework.IO
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Collections.ObjectModel
Imports SEFW = SolidEdgeFramework_VALRETIA

Public Class VALRETIATool
  Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool

#Region "Data"
  Private _logger As ILog = Nothing
  ''' <summary>
  ''' Set only at the end of Initialize and cleared by TerminateTool; SetHelpFile relies on it to
  ''' know that _MyCommands exists.
  ''' </summary>
  Private _IsInitialized As Boolean = False
  ''' <summary>
  ''' Gates StartCommand and GetUpdatedUICommand. It is True when there is no application, otherwise
  ''' it comes from the version check, and it is forced False when the global preferences are
  ''' missing.
  ''' </summary>
  Private _CommandsUnlocked As Boolean = False

  Private _HelpFile As String = ""
  ''' <summary>
  ''' New String(2) gives three slots (0 to 2); slot i of every per-command array describes command
  ''' i, so all six arrays must stay the same length.
  ''' </summary>
  Private _CommandTexts() As String = New String(2) {}
  Private _CommandToolTips() As String = New String(2) {}
  Private _CommandStatusTexts() As String = New String(2) {}
  Private _CommandGroups() As String = New String(2) {}
  Private _CommandIcons() As String = New String(2) {}
  Private _CommandStyles() As Integer = New Integer(2) {}
  ''' <summary>
  ''' Replaced in Initialize by a one-element array, so only one environment is ever registered.
  ''' </summary>
  Private _Environments() As StrucEnvCommands = New StrucEnvCommands(2) {}

  ''' <summary>
  ''' Shared fields are common to all tool instances and are reached by other classes through the
  ''' Friend properties below.
  ''' </summary>
  Private Shared _SEApplication As SEFW.Application
  Private Shared _SolidAddin As SolidEdgeAddin
  Private Shared _SolidEdgeVersion As Integer
  Private Shared _SolidEdgeMPack As Integer
  Private Shared _MyCommands As ToolCommands
  Private Shared _Nls As NLS
  Private Shared _ToolOptions As MyProgramOptions
  Private Shared _Translations As LangTranslations

  Private _culture As String
#End Region

#Region "Directories"
  Friend Shared ReadOnly Property SEApplication As SEFW.Application
    Get
      Return _SEApplication
    End Get
  End Property


  Friend Shared ReadOnly Property SolidEdgeMPack As Integer
    Get
      Return _SolidEdgeMPack
    End Get
  End Property


  Friend Shared ReadOnly Property ToolNls As NLS
    Get
      Return _Nls
    End Get
  End Property

  Friend Shared ReadOnly Property ToolOptions As MyProgramOptions
    Get
      Return _ToolOptions
    End Get
  End Property

  Friend Shared ReadOnly Property MyCommands As ToolCommands
    Get
      Return _MyCommands
    End Get
  End Property

  Friend Shared ReadOnly Property MyTranslations As LangTranslations
    Get
      Return _Translations
    End Get
  End Property

#End Region


#Region "VALRETIAToolInterfaces"

  ''' <summary>
  ''' Passes an empty global path, so no options or translations are loaded; Initialize then returns
  ''' False whenever an application reference was resolved.
  ''' </summary>
  Public Function InitializeTool(Language As String, ByRef SEApplication As Object) As Boolean Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.InitializeTool
    If SEApplication Is Nothing Then
      Return Initialize(Language, Nothing, Nothing, "")
    Else
      Return Initialize(Language, Nothing, TryCast(SEApplication, SEFW.Application), "")
    End If
  End Function


  ''' <summary>
  ''' The same as InitializeTool, but a non-empty GlobalPath lets Initialize load global preferences
  ''' and the translation file from that folder.
  ''' </summary>
  Public Function InitializeToolEx(Language As String, ByRef SEApplication As Object, GlobalPath As String) As Boolean Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.InitializeToolEx
    If SEApplication Is Nothing Then
      Return Initialize(Language, Nothing, Nothing, GlobalPath)
    Else
      Return Initialize(Language, Nothing, TryCast(SEApplication, SEFW.Application), GlobalPath)
    End If
  End Function


  ''' <summary>
  ''' Runs the whole setup in order: application and version, command lock, language, options and
  ''' translations, command texts, environment table. It returns True only if every language key was
  ''' read and commands are unlocked.
  ''' </summary>
  Private Function Initialize(language As String, seAddin As SEFW.AddIn, seAppl As Object, globalPath As String) As Boolean
    Dim RC As Integer
    Dim HasLangError As Boolean = False

    _logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' TryCast yields Nothing for a non-application object; the later DirectCast throws in that
    ' case, and the empty Catch keeps the Nothing.
    _SEApplication = TryCast(seAppl, SEFW.Application)
    If seAddin IsNot Nothing Then
      _SolidAddin = New MyAddin(seAddin)
    Else
      _SolidAddin = New SolidEdgeAddin(_SEApplication)
    End If
    ' The SolidEdgeAddin overload swallows exceptions, so on failure the version fields keep their
    ' previous values.
    GetAppVersion(_SolidAddin)
    Try
      _SEApplication = DirectCast(seAppl, SEFW.Application)
    Catch ex As System.Exception
    End Try
    If _SEApplication Is Nothing Then
      _CommandsUnlocked = True
    Else
      ' Because TestVersion is nonzero, CheckSEVersion requires an exact major version; a version
      ' string beginning "223." passes and any other major version fails.
      _CommandsUnlocked = CheckSEVersion(_SEApplication, 223, 223)

      If _CommandsUnlocked Then
        ' Assigning the WithEvents field attaches EdgeAppEvents_AfterCommandRun. This happens only
        ' when commands are unlocked, so a locked tool never refreshes the table.
        _EdgeAppEvents = DirectCast(_SEApplication.ApplicationEvents, SEFW.ISEApplicationEvents_Event)
      End If
    End If


    ' The shared NLS instance is created once and reused by later initializations; TerminateTool
    ' sets it to Nothing, so the next Initialize creates a fresh one.
    If _Nls Is Nothing Then
      _Nls = New NLS()
    End If

    If language = "" Then
      _culture = "en-US"
    Else
      _culture = language
    End If

    ' SetMyLanguage returns the language NLS actually accepted; an empty result marks a language
    ' error, which alone makes Initialize return False.
    If SetMyLanguage(_culture) = "" Then
      HasLangError = True
    End If

    If globalPath <> "" Then
      _ToolOptions = New MyProgramOptions(globalPath)

      ' Missing global preferences lock all commands, but initialization continues so that the
      ' command texts are still available to the host.
      If Not _ToolOptions.HasGlobalPrefs Then
        _CommandsUnlocked = False
        MsgBox(
          _Nls.GetNLString("MessageText.ErrorPreferenceFile", RC,
                            {_ToolOptions.GlobalPrefsError}),
           vbExclamation, "ClsTab")
      End If


      ' A missing translation file is only logged and reported; it does not change the return
      ' value.
      _Translations = ToolTranslations.InitTranslationFile(_ToolOptions.GlobalPath, "ClsTab_HEADERS")

      If _Translations Is Nothing Then
        _logger.ErrorFormat("Translations file Translations.xml not found in {0}", _ToolOptions.GlobalPath)
        MsgBox(
          _Nls.GetNLString("MessageText.NoPreferenceFile", RC,
                            {System.IO.Path.Combine(_ToolOptions.GlobalPath, "Translations.xml")}),
           vbExclamation, "ClsTab")

      End If

    Else
      ' SEApplication here is the shared property, so this returns False when an application was
      ' set but no global path was given.
      If SEApplication IsNot Nothing Then
        Return False
      End If
    End If
    ' Each read overwrites RC, so ShowLangFileError must run right after every read; moving it
    ' would report the wrong key or miss a failure.
    _CommandTexts(0) = _Nls.GetNLString("Cmd1.CmdText", RC)
    ShowLangFileError(RC, "Cmd1.CmdText", HasLangError)
    _CommandToolTips(0) = _Nls.GetNLString("Cmd1.CmdToolTip", RC)
    ShowLangFileError(RC, "Cmd1.CmdToolTip", HasLangError)
    _CommandStatusTexts(0) = _Nls.GetNLString("Cmd1.CmdStatusText", RC)
    ShowLangFileError(RC, "Cmd1.CmdStatusText", HasLangError)
    _CommandGroups(0) = _Nls.GetNLString("Cmd1.CmdGroup", RC)
    ShowLangFileError(RC, "Cmd1.CmdGroup", HasLangError)
    _CommandIcons(0) = _Nls.GetNLString("Cmd1.CmdIcon", RC)
    ShowLangFileError(RC, "Cmd1.CmdIcon", HasLangError)
    _CommandStyles(0) = _Nls.GetNLInt("Cmd1.CmdStyle", RC)
    ShowLangFileError(RC, "Cmd1.CmdStyle", HasLangError)

    _CommandTexts(1) = _Nls.GetNLString("Cmd2.CmdText", RC)
    ShowLangFileError(RC, "Cmd2.CmdText", HasLangError)
    _CommandToolTips(1) = _Nls.GetNLString("Cmd2.CmdToolTip", RC)
    ShowLangFileError(RC, "Cmd2.CmdToolTip", HasLangError)
    _CommandStatusTexts(1) = _Nls.GetNLString("Cmd2.CmdStatusText", RC)
    ShowLangFileError(RC, "Cmd2.CmdStatusText", HasLangError)
    _CommandGroups(1) = _Nls.GetNLString("Cmd2.CmdGroup", RC)
    ShowLangFileError(RC, "Cmd2.CmdGroup", HasLangError)
    _CommandIcons(1) = _Nls.GetNLString("Cmd2.CmdIcon", RC)
    ShowLangFileError(RC, "Cmd2.CmdIcon", HasLangError)
    _CommandStyles(1) = _Nls.GetNLInt("Cmd2.CmdStyle", RC)
    ShowLangFileError(RC, "Cmd2.CmdStyle", HasLangError)

    _CommandTexts(2) = _Nls.GetNLString("Cmd3.CmdText", RC)
    ShowLangFileError(RC, "Cmd3.CmdText", HasLangError)
    _CommandToolTips(2) = _Nls.GetNLString("Cmd3.CmdToolTip", RC)
    ShowLangFileError(RC, "Cmd3.CmdToolTip", HasLangError)
    _CommandStatusTexts(2) = _Nls.GetNLString("Cmd3.CmdStatusText", RC)
    ShowLangFileError(RC, "Cmd3.CmdStatusText", HasLangError)
    _CommandGroups(2) = _Nls.GetNLString("Cmd3.CmdGroup", RC)
    ShowLangFileError(RC, "Cmd3.CmdGroup", HasLangError)
    _CommandIcons(2) = _Nls.GetNLString("Cmd3.CmdIcon", RC)
    ShowLangFileError(RC, "Cmd3.CmdIcon", HasLangError)
    _CommandStyles(2) = _Nls.GetNLInt("Cmd3.CmdStyle", RC)
    ShowLangFileError(RC, "Cmd3.CmdStyle", HasLangError)

    ' The catid is lowercased when stored, and GetEnvironmentCommands lowercases its argument, so
    ' the lookup ignores case. All three commands belong to this one environment.
    _Environments = New StrucEnvCommands(0) {}
    _Environments(0).EnvCatid = "{08244193-B78D-11D2-9216-00C04F79BE98}".ToLower()
    _Environments(0).CommandIdxs = New Collection(Of Integer)() From {0, 1, 2}

    ' Created only when unlocked; otherwise _MyCommands stays Nothing.
    If _CommandsUnlocked Then _MyCommands = New ToolCommands() With {.HelpFile = _HelpFile}

    ' Debug-Ausgabe ein/ausrücken
    VALRETIAIndentConverter.Indent = 2
    _logger.Debug("Start VALRETIA Tool")
    If _ToolOptions IsNot Nothing Then
      _logger.Debug("global options : " + _ToolOptions.GlobalConfigFilename)
      _logger.Debug("private options: " + _ToolOptions.PrivatePrefsFilename)
    End If
    ' Indent is set to 2 only around the debug lines above and reset to 0 afterwards.
    VALRETIAIndentConverter.Indent = 0


    ' For example, one missing key sets HasLangError, so the result is False even when commands
    ' are unlocked.
    _IsInitialized = Not HasLangError And _CommandsUnlocked

    Return _IsInitialized
  End Function

  Public Function TerminateTool() As Boolean Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.TerminateTool
    ' User changes are saved before references are released, because _ToolOptions is still needed
    ' here; without a global path no options were made.
    If _ToolOptions IsNot Nothing Then _ToolOptions.SaveMyUserChanges()

    ' Release object references.
    _CommandTexts = Nothing
    _CommandToolTips = Nothing
    _CommandStatusTexts = Nothing
    _CommandGroups = Nothing
    _CommandIcons = Nothing
    _CommandStyles = Nothing
    ' Each environment's command collection is dropped before the array itself is released.
    For i = 0 To _Environments.Length - 1
      _Environments(i).CommandIdxs = Nothing
    Next
    _Environments = Nothing
    _Nls = Nothing
    ' The event source is released before the application reference is cleared.
    ToolBase.ReleaseCOM(_EdgeAppEvents)
    _SEApplication = Nothing

    _MyCommands = Nothing
    ' After termination the arrays are Nothing, so GetCommandCount reports 0.
    _IsInitialized = False
    Return True
  End Function

  ''' <summary>
  ''' Returns 3 after construction, because the count comes from the length of _CommandTexts.
  ''' </summary>
  Public Function GetCommandCount() As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetCommandCount
    If _CommandTexts Is Nothing Then
      Return 0
    Else
      Return _CommandTexts.Length
    End If
  End Function

  ''' <summary>
  ''' This getter and the five like it index the arrays directly with no bounds check; an index
  ''' outside 0 to 2 throws IndexOutOfRangeException.
  ''' </summary>
  Public Function GetCommandText(i As Short) As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetCommandText
    Return _CommandTexts(i)
  End Function

  Public Function GetCommandDescription(i As Short) As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetCommandDescription
    Return _CommandToolTips(i)
  End Function

  Public Function GetCommandStatusBar(i As Short) As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetCommandStatusBar
    Return _CommandStatusTexts(i)
  End Function

  Public Function GetCommandGroup(i As Short) As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetCommandGroup
    Return _CommandGroups(i)
  End Function

  Public Function GetCommandIconFile(i As Short) As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetCommandIconFile
    Return _CommandIcons(i)
  End Function

  Public Function GetCommandStyle(i As Short) As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetCommandStyle
    Return _CommandStyles(i)
  End Function

  Public Function GetHelpContext(i As Short) As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetHelpContext
    ' Command index 0 gives context ID 1, index 2 gives 3.
    Return i + 1 ' Context ID for QuickInfo
  End Function

  Public Function GetHelpFile(i As Short) As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetHelpFile
    Return _HelpFile
  End Function

  ''' <summary>
  ''' The help file is stored at once but passed to _MyCommands only after successful
  ''' initialization, because before that the object may not exist; StartCommand copies it again
  ''' before each run.
  ''' </summary>
  Public Sub SetHelpFile(HelpFile As String) Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.SetHelpFile
    _HelpFile = HelpFile
    If _IsInitialized Then
      _MyCommands.HelpFile = _HelpFile
    End If
  End Sub

  Public Sub StartCommand(CmdIndex As Short, ByRef SEDocument As Object) Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.StartCommand
    ' Requests are ignored while locked or when the index is at or above MY_TOOL_COMMAND_COUNT.
    If Not _CommandsUnlocked OrElse CmdIndex >= MY_TOOL_COMMAND_COUNT Then Return

    If SEDocument Is Nothing Then
      ' The document is only checked for Nothing; just the command index is passed on.
      MsgBox("Keine Referenz auf SE Dokument")
      Return
    End If

    ' A ToolCommands object is created here if Initialize did not create one.
    If _MyCommands Is Nothing Then
      _MyCommands = New ToolCommands()
    End If

    _MyCommands.HelpFile = _HelpFile
    _MyCommands.StartCommand(CmdIndex)
  End Sub

  Public Function GetUpdatedUICommand(i As Short) As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetUpdatedUICommand
    ' Locked tools show every command grayed; otherwise the result is enabled unless ToolCommands
    ' asks to decide per command.
    If Not _CommandsUnlocked Then Return Global.VALRETIATool.VALRETIAToolInterfaces1.VALRETIAMenuState.ZPBU_GRAYED

    ' This asks MyCommands to get the updated command status.
    ' The default is VALRETIA_ENABLED.
    Dim RetVal As Integer = Global.VALRETIATool.VALRETIAToolInterfaces1.VALRETIAMenuState.ZPBU_ENABLED
    If _MyCommands.TestActivation Then
      RetVal = _MyCommands.GetActivation(i, _SEApplication)
    End If

    Return RetVal
  End Function

  ''' <summary>
  ''' Returns the command indices of the first environment whose stored catid equals the lowercased
  ''' argument, or Nothing when none matches.
  ''' </summary>
  Public Function GetEnvironmentCommands(EnvCatid As String) As Collection(Of Integer) Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUTool.GetEnvironmentCommands
    Dim RetVal As Collection(Of Integer) = Nothing
    For i = 0 To _Environments.Length - 1
      If EnvCatid.ToLower() = _Environments(i).EnvCatid Then
        RetVal = _Environments(i).CommandIdxs
        Exit For
      End If
    Next

    Return RetVal
  End Function

  ''' <summary>
  ''' Reads the version through the add-in wrapper; any exception leaves both fields unchanged.
  ''' </summary>
  Private Sub GetAppVersion(SEAddin As SolidEdgeAddin)
    Try
      _SolidEdgeVersion = SEAddin.SolidEdgeMainVersion
      _SolidEdgeMPack = SEAddin.SolidEdgeMaintenancePack
    Catch ex As System.Exception
    End Try
  End Sub


  Private Sub GetAppVersion(Application As SEFW.Application)
    Dim AppVersion() As String = Application.Version.Split("."c)
    _SolidEdgeVersion = -1
    _SolidEdgeMPack = -1
    If Application IsNot Nothing Then
      If AppVersion.Length >= 0 Then _SolidEdgeVersion = CInt(AppVersion(0))
      If AppVersion.Length >= 3 Then _SolidEdgeMPack = CInt(AppVersion(2))
    End If
  End Sub


  ''' <summary>
  ''' A nonzero TestVersion means an exact match is required. When it is 0, any major version up to
  ''' MaxVersion passes; for example, 220 passes with MaxVersion 223 and 224 fails. Failures are
  ''' logged as fatal, and a missing application fails.
  ''' </summary>
  Private Function CheckSEVersion(Application As SEFW.Application, TestVersion As Integer, MaxVersion As Integer) As Boolean
    Dim AppVersion As Integer = 0
    Dim OK As Boolean = False
    If Application Is Nothing Then Return OK
    AppVersion = CInt(Application.Version.Split("."c)(0))
    If TestVersion <> 0 Then
      OK = AppVersion = TestVersion

      If Not OK Then
        _logger.FatalFormat("Version of Solid Edge must be {0}", TestVersion)
      End If

    ElseIf AppVersion <= MaxVersion Then
      OK = True
    Else
      _logger.FatalFormat("Highest supported version of Solid Edge is {0}", MaxVersion)
    End If

    Return OK
  End Function

  Private Function SetMyLanguage(Culture As String) As String
    ' VALRETIA Sprachen
    _Nls.LangFilePath = ""
    _Nls.AppName = "ClsTab"
    _Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
    _Nls.Language = Culture

    ' Any load error for the requested culture falls back to en-US, so the returned value can
    ' differ from the Culture argument.
    If _Nls.LastError <> "" Then
      _Nls.Language = "en-US"
    End If
    Return _Nls.Language
  End Function


  ''' <summary>
  ''' RC 0 means the key was read. Codes 1 to 3 show a matching message, and any other nonzero code
  ''' shows an empty message box. Every nonzero code sets FoundError through ByRef, which is how
  ''' Initialize collects errors.
  ''' </summary>
  Private Sub ShowLangFileError(RC As Integer, Tip As String, ByRef FoundError As Boolean)
    Dim TX As String = ""
    If RC <> 0 Then
      If RC = 1 Then
        TX = "Key: " + Tip + " not found"
      ElseIf RC = 2 Then
        TX = "Substitute error: " + Tip
      ElseIf RC = 3 Then
        TX = "Value error: " + Tip
      End If

      MsgBox(TX, vbExclamation, "ClsTab")
      FoundError = True
    End If
  End Sub

  Private Sub EdgeAppEvents_AfterCommandRun(theCommandID As Integer) Handles _EdgeAppEvents.AfterCommandRun
    Dim executeCmd = False


    If theCommandID = 57083 Then ' Modell speichern
      executeCmd = True
    End If

    If theCommandID = 10260 Then ' Undo
      executeCmd = True
    End If
    ' Refreshes the shared tolerance table only after the two commands checked above; all other
    ' commands are ignored.
    If executeCmd Then
      _logger.DebugFormat("Refresh table after command = {0}", theCommandID)
      TolTabelle.RefreshTable()
    End If
  End Sub

  ''' <summary>
  ''' Declared WithEvents so that the Handles clause above binds once Initialize assigns it.
  ''' </summary>
  Private WithEvents _EdgeAppEvents As SEFW.ISEApplicationEvents_Event

  ''' <summary>
  ''' Pairs a lowercased environment catid with the indices of the commands the host shows in that
  ''' environment.
  ''' </summary>
  Private Structure StrucEnvCommands
    Friend EnvCatid As String
    Friend CommandIdxs As Collection(Of Integer)
  End Structure

#End Region

  Private SE_Teamcenter As Object
End Class

#Region "Subclassing for LanguageSupport"
''' <summary>
''' Adds editing and saving to LangTranslations. Languages and categories are stored in upper case
''' with new IDs of max plus one, and translations are rows keyed by category, language and keyword.
''' </summary>
Public Class LangTranslationsInit
  Inherits LangTranslations

  Public Sub New()
  End Sub

  Public Sub New(DataSetFile As String)
    MyBase.New(DataSetFile)
  End Sub


  Public Function SaveToXMLFile(CreateSchema As Boolean) As Boolean
    ' Writes to _SourceFile, which is set by the base class from the constructor file or by the
    ' last successful save.
    Return SaveToXMLFile(_SourceFile, CreateSchema)
  End Function

  ''' <summary>
  ''' Writes only when data changed or the target file is missing. On success it clears the change
  ''' flag and remembers the path; it returns False when nothing was written or when the write
  ''' throws.
  ''' </summary>
  Public Function SaveToXMLFile(DataSetFile As String, CreateSchema As Boolean) As Boolean
    Try
      If DataChanged Or (Not File.Exists(DataSetFile)) Then
        Dim mode As System.Data.XmlWriteMode = System.Data.XmlWriteMode.IgnoreSchema
        If CreateSchema Then
          mode = System.Data.XmlWriteMode.WriteSchema
        End If
        Dataset.WriteXml(DataSetFile, mode)
        _DataChanged = False
        _SourceFile = DataSetFile
        Return True
      End If
      Return False
    Catch ex As System.Exception
      Return False
    End Try
  End Function

  Public Function AddLanguage(LangLocal As String, LangLong As String) As Boolean
    ' Language names are compared and stored in upper case, so "de" and "DE" count as duplicates.
    Dim IDs = From L In Dataset.Tables(DT_LAN) Where L.Field(Of String)("LocalName") = LangLocal.ToUpper()

    If IDs.Count > 0 Then
      Return False
    End If

    ' Example: LangIDs 1, 2 and 4 give new ID 5; an empty table gives ID 1.
    Dim theNewId As Integer = (From L In Dataset.Tables(DT_LAN) Select L.Field(Of Integer)("LangID")).DefaultIfEmpty().Max + 1
    Dataset.Tables(DT_LAN).Rows.Add(theNewId, LangLocal.ToUpper(), LangLong)
    _DataChanged = True
    Return True
  End Function

  Public Function AddCategory(CatName As String) As Boolean
    ' For example, "Tolerance" is stored as "TOLERANCE"; with existing IDs 1 and 3 the new ID is
    ' 4, and an empty table gives 1.
    Dim IDs = From L In Dataset.Tables(DT_CAT) Where L.Field(Of String)("CategoryName") = CatName.ToUpper()

    If IDs.Count > 0 Then
      Return False
    End If

    Dim theNewId As Integer = (From L In Dataset.Tables(DT_CAT) Select L.Field(Of Integer)(DF_CAT_ID)).DefaultIfEmpty().Max() + 1
    Dataset.Tables(DT_CAT).Rows.Add(theNewId, CatName.ToUpper())
    _DataChanged = True
    Return True
  End Function

  Public Function AddCategoryTranslation(CatName As String, LangLocal As String, Value As String) As Boolean
    Return AddCategoryTranslation(CatName, LangLocal, Value, False)
  End Function

  ''' <summary>
  ''' A category's own translation is stored with CategoryID 0 and the uppercased category name as
  ''' keyword. A negative category index or a non-positive language index rejects the call. With
  ''' Overwrite, only the first matching row's text is replaced.
  ''' </summary>
  Public Function AddCategoryTranslation(CatName As String, LangLocal As String, Value As String, Overwrite As Boolean) As Boolean
    Dim CatId As Integer = CategoryIndex(CatName)
    Dim LangId As Integer = LanguageIndex(LangLocal)

    If CatId < 0 Or LangId <= 0 Then
      Return False
    End If

    Dim IDs = From L In Dataset.Tables(DT_TRAN) Where L.Field(Of Integer)("CategoryID") = 0 And
              L.Field(Of Integer)("LangID") = LangId And
              L.Field(Of String)("Keyword") = CatName.ToUpper()

    If IDs.Count > 0 Then
      If Overwrite Then
        IDs.ElementAtOrDefault(0).Item(DF_TRAN_TEXT) = Value
        _DataChanged = True
        Return True
      End If
      Return False
    End If

    Dataset.Tables(DT_TRAN).Rows.Add(0, LangId, CatName.ToUpper(), Value)
    _DataChanged = True
    Return True
  End Function

  Public Function AddTranslation(CatName As String, LangLocal As String, Key As String, Value As String) As Boolean
    Return AddTranslation(CatName, LangLocal, Key, Value, False)
  End Function

  ''' <summary>
  ''' Unlike category translations, this needs a positive category index, and the key is matched and
  ''' stored exactly as given, so "Gap" and "GAP" become separate rows.
  ''' </summary>
  Public Function AddTranslation(CatName As String, LangLocal As String, Key As String, Value As String,
            Overwrite As Boolean) As Boolean
    Dim CatId As Integer = CategoryIndex(CatName)
    Dim LangId As Integer = LanguageIndex(LangLocal)

    If CatId <= 0 Or LangId <= 0 Then
      Return False
    End If

    Dim IDs = From L In Dataset.Tables(DT_TRAN) Where L.Field(Of Integer)("CategoryID") = CatId And
              L.Field(Of Integer)("LangID") = LangId And
              L.Field(Of String)("Keyword") = Key

    If IDs.Count > 0 Then
      If Overwrite Then
        IDs.ElementAtOrDefault(0).Item(DF_TRAN_TEXT) = Value
        _DataChanged = True
        Return True
      End If
      Return False
    End If

    Dataset.Tables(DT_TRAN).Rows.Add(CatId, LangId, Key, Value)
    _DataChanged = True
    Return True
  End Function

  ''' <summary>
  ''' Builds an empty table named after the category with a key column and one string column per
  ''' language. The key column is the primary key, so adding a second row with the same key throws.
  ''' </summary>
  Private Function GetCatTranslationsTable(Cat As String, LangList As List(Of String)) As DataTable
    Dim table As New System.Data.DataTable
    table.TableName = Cat
    table.Columns.Add(New DataColumn(DF_TRAN_KEY, GetType(System.String)))
    For Each LangName As String In LangList
      table.Columns.Add(New DataColumn(LangName, GetType(System.String)))
    Next LangName

    table.PrimaryKey = {table.Columns(0)}
    table.AcceptChanges()
    Return table
  End Function

End Class
#End Region
