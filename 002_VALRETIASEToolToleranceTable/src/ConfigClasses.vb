' Loads and saves the tool's preferences through ProgramOptions, using a private XML file under
' the user's application data folder and an optional global XML file in a folder passed to the
' constructor. The constructor sets both option types to XML files and then calls InitProfiles.
' InitProfiles reads the private file first, then reads the global file if it exists. When the
' global file's version differs from the tool's version, the file is upgraded and the result is
' written to an "Upgrade" folder under application data. DimTolList collects tolerance entries in
' a sorted list and drops duplicate keys.
Imports VALRETIA.Framework.Config
Imports VALRETIA.SolidEdge.Basic

Friend Class MyProgramOptions
    Private _Options As ProgramOptions
    Private _privateConfig As ToolPrivatePreferences
    Private _GlobalConfig As TolTablePreferences
    ''' <summary>
    ''' Set True only while a global file exists and its version matches the tool's version; a
    ''' version mismatch resets it to False.
    ''' </summary>
    Private _GlobalPrefFound As Boolean = False
    ''' <summary>
    ''' True when InitializeGlobal reported failure while reading the global file.
    ''' </summary>
    Private _GlobalPrefError As Boolean = False
    Private _GlobalPath As String
    Private Const MY_NAME As String = "ClsTab"
    Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"
    Private Const PRIVATE_CONFIG_FILE_NAME As String = "ClsTab.xml"
    ''' <summary>
    ''' The option types must be set before InitProfiles runs, because it initializes from them. An
    ''' empty GPath means no global file is looked for.
    ''' </summary>
    Sub New(ByVal GPath As String)
        _Options = New ProgramOptions(MY_NAME)
        _Options.GlobalOptType = ProgramOptions.OptTypeGlobal.XMLPrefsFile
        _Options.PrivateOptType = ProgramOptions.OptTypePrivate.XMLPrefsFile
        GlobalPath = GPath
        InitProfiles()
    End Sub

    Friend Property GlobalPath() As String
        Get
            Return _GlobalPath
        End Get
        Set(ByVal value As String)
            _GlobalPath = value
        End Set
    End Property
    Friend Property PrivateConfig() As ToolPrivatePreferences
        Get
            Return _privateConfig
        End Get
        Set(ByVal value As ToolPrivatePreferences)
            ' Swaps the previously registered private option for the new one, so _Options does not
            ' hold both. If the new value is Nothing, only the field changes and the old option
            ' stays registered.
            Dim Old As ToolPrivatePreferences
            Old = _privateConfig
            _privateConfig = value
            If Not _Options Is Nothing And Not _privateConfig Is Nothing Then
                _Options.RemovePrivateOption(Old)
                _Options.AddPrivateOption(_privateConfig)
            End If
        End Set
    End Property

    Friend ReadOnly Property GlobalConfig() As TolTablePreferences
        Get
            Return _GlobalConfig
        End Get
    End Property
    Friend ReadOnly Property HasGlobalPrefs() As Boolean
        Get
            Return _GlobalPrefFound
        End Get
    End Property
    ''' <summary>
    ''' Gives the framework's error text if reading failed. If the global file was missing or had
    ''' the wrong version, it gives a localized message naming the expected global file. Otherwise
    ''' it gives an empty string.
    ''' </summary>
    Friend ReadOnly Property GlobalPrefsError() As String
        Get
            Dim Msg As String
            Dim R As Integer
            If _GlobalPrefError Then
                Msg = _Options.GlobalError
            ElseIf Not _GlobalPrefFound Then
                Msg = VALRETIATool.ToolNls.GetNLString("MessageText.NoPreferenceFile", R, _
                                                                         _Options.GlobalFileName)
            Else
                Msg = ""
            End If
            Return Msg
        End Get
    End Property
    Friend ReadOnly Property GlobalPrefsFilename() As String
        Get
            Return _Options.GlobalFileName
        End Get
    End Property
    Friend ReadOnly Property PrivatePrefsFilename() As String
        Get
            Return _Options.PrivateFileName
        End Get
    End Property
    ''' <summary>
    ''' Resolves to &lt;ApplicationData&gt;\VALRETIA\VALRETIA_Tools\Upgrade, the same folder that
    ''' UpgradeGlobalPrefs writes to.
    ''' </summary>
    Friend ReadOnly Property GlobalPrefsUserPath() As String
        Get
            Return System.IO.Path.Combine(System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData),
                                          PRIVATE_CONFIG_FILE_SUB_PATH), "Upgrade")
        End Get
    End Property
    Public ReadOnly Property GlobalConfigFilename() As String
        Get
            Return PRIVATE_CONFIG_FILE_NAME
        End Get
    End Property
    Public Sub ReadMyUserChanges()
        _Options.ReadUserChanges()
        ' If the private preferences could not be initialized, the file is deleted. It is then
        ' initialized again and reread, so the user continues from a fresh file instead of the
        ' unusable one.
        If Not _Options.PrivateInitialized Then
            System.IO.File.Delete(_Options.PrivateFileName)
            _Options.InitializePrivate()
            _Options.ReadUserChanges()
        End If
    End Sub

    Public Sub SaveMyUserChanges()
        _Options.SaveUserChanges()
    End Sub

    ''' <summary>
    ''' Writes NewOpt as a global file in the upgrade folder. A file already there is first renamed
    ''' with ".Bak" plus the version, for example ClsTab.xml.Bak1, which replaces any older backup
    ''' with that same suffix. If the folder cannot be created, a message is shown and nothing is
    ''' written.
    ''' </summary>
    Public Sub SaveToUserUpgradePath(ByVal NewOpt As TolTablePreferences, ByVal NewVersion As Integer)
        Dim UserPath As String = ""
        Dim Options As ProgramOptions


        UserPath = GlobalPrefsUserPath
        If System.IO.Directory.Exists(UserPath) = False Then
            Try
                System.IO.Directory.CreateDirectory(UserPath)
            Catch sysEx As Exception
                MsgBox(sysEx.Message, MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
        End If
        ' Uses a separate ProgramOptions so that changing the global file name here leaves
        ' _Options pointing at the original global file.
        Options = New ProgramOptions(MY_NAME)
        Options.GlobalOptType = _Options.GlobalOptType
        Options.GlobalFileName = System.IO.Path.Combine(UserPath, GlobalConfigFilename)
        Options.AddGlobalOption(NewOpt)
        If System.IO.File.Exists(Options.GlobalFileName) = True Then
            Dim BackupFilename As String
            BackupFilename = Options.GlobalFileName + ".Bak" + NewVersion.ToString
            If System.IO.File.Exists(BackupFilename) = True Then System.IO.File.Delete(BackupFilename)
            System.IO.File.Move(Options.GlobalFileName, BackupFilename)
        End If
        Options.InitializeGlobal(True)
    End Sub

    Private Sub InitProfiles()
        PrivateConfig = New ToolPrivatePreferences
        ' The private path is built by plain string concatenation, unlike the Path.Combine calls
        ' used for the upgrade folder.
        _Options.PrivatePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) + "\" + PRIVATE_CONFIG_FILE_SUB_PATH
        _Options.InitializePrivate()
        If Not GlobalPath = "" Then
            _Options.GlobalFileName = GlobalPath + "\" + GlobalConfigFilename
            If System.IO.File.Exists(_Options.GlobalFileName) = True Then
                _GlobalConfig = New TolTablePreferences
                _Options.AddGlobalOption(_GlobalConfig)
                ' Set before reading, so the version check below runs even when InitializeGlobal
                ' reports an error.
                _GlobalPrefFound = True
                _GlobalPrefError = Not (_Options.InitializeGlobal(False))
                If _GlobalPrefFound AndAlso _GlobalConfig.FilePrefsVersion <> _GlobalConfig.ToolPrefsVersion Then
                    _GlobalPrefFound = False
                    ' The outdated option is unregistered before upgrading. On success, the
                    ' upgraded option that UpgradeGlobalPrefs registered is fetched back from
                    ' _Options by its type.
                    _Options.RemoveGlobalOption(_GlobalConfig)
                    If UpgradeGlobalPrefs(_GlobalConfig.FilePrefsVersion, _
                                          _GlobalConfig.ToolPrefsVersion) Then
                        _GlobalConfig = DirectCast(_Options.GetGlobalOptionByType(GetType(TolTablePreferences)), TolTablePreferences)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps one version per loop pass. For example, with FromVersion 0 and ToVersion 1, the loop
    ''' runs once: it reads the file as TolTablePreferences0, converts it, and saves it with backup
    ''' suffix 1. A start of 1 or higher throws NotImplementedException. The function returns False
    ''' only if the folder cannot be created.
    ''' </summary>
    Private Function UpgradeGlobalPrefs(ByVal FromVersion As Integer, ByVal ToVersion As Integer) As Boolean
        Dim UserPrefPath As String
        Dim UserPrefFilename As String
        Dim TempFilename As String
        Dim RC As Integer
        Dim OldOpt As TolTablePreferences0
        Dim NewOpt As TolTablePreferences = Nothing
        Dim retval As Boolean

        UserPrefPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        TempFilename = ""
        retval = False
        UserPrefPath = System.IO.Path.Combine(UserPrefPath, PRIVATE_CONFIG_FILE_SUB_PATH)
        UserPrefPath = System.IO.Path.Combine(UserPrefPath, "Upgrade")
        If System.IO.Directory.Exists(UserPrefPath) = False Then
            Try
                System.IO.Directory.CreateDirectory(UserPrefPath)
            Catch sysEx As Exception
                MsgBox(sysEx.Message, MsgBoxStyle.Exclamation)
                ' retval is still False here, so the caller keeps its current option and skips
                ' fetching the upgraded one.
                Exit Function
            End Try
        End If
        UserPrefFilename = System.IO.Path.Combine(UserPrefPath, PRIVATE_CONFIG_FILE_NAME)
        TempFilename = _Options.GlobalFileName
        For LoopVar As Integer = FromVersion To (ToVersion - 1)
            Select Case LoopVar
                Case 0
                    OldOpt = New TolTablePreferences0
                    NewOpt = New TolTablePreferences
                    If UpgradeGlobalFromPreviousVersion(OldOpt, TempFilename, NewOpt) Then
                        SaveToUserUpgradePath(NewOpt, LoopVar + 1)
                    End If
                Case 1
                    Throw New NotImplementedException("No Options Version 2 defined")
                Case Else
                    Throw New NotImplementedException("Unknown Options Version")
            End Select
        Next
        ' Only the last converted option is registered. The message gives the upgraded file's path
        ' and the folder of the original global file.
        If Not NewOpt Is Nothing Then _Options.AddGlobalOption(NewOpt)
        MsgBox(VALRETIATool.ToolNls.GetNLString("MessageText.WrongPreferenceVersion", RC, _
                                                                 UserPrefFilename, System.IO.Path.GetDirectoryName(TempFilename)), _
               MsgBoxStyle.Exclamation)

        retval = True
        Return retval
    End Function

    ''' <summary>
    ''' Reads the old file with its own ProgramOptions, so _Options is not touched. NewOpt is filled
    ''' only when GlobalInitialized shows the read succeeded; the return value of InitializeGlobal
    ''' is not used.
    ''' </summary>
    Private Function UpgradeGlobalFromPreviousVersion(ByVal OldOpt As TolTablePreferences0,
                                                      ByVal OldOptFile As String,
                                                      ByRef NewOpt As TolTablePreferences) As Boolean
        Dim Opt As ProgramOptions
        Dim Retval As Boolean

        Opt = New VALRETIA.Framework.Config.ProgramOptions(MY_NAME)
        Opt.GlobalOptType = ProgramOptions.OptTypeGlobal.XMLPrefsFile
        Opt.GlobalFileName = OldOptFile
        Opt.AddGlobalOption(OldOpt)
        Opt.InitializeGlobal(False)
        If Opt.GlobalInitialized Then
            NewOpt.UpgradeFromPreviousVersion(OldOpt)
            Retval = True
        Else
            Retval = False
        End If
        Return Retval
    End Function

End Class

Friend Class DimTolList
    Friend TolList As SortedList(Of String, SEDimTolInfoEx)
    Friend Sub New()
        TolList = New SortedList(Of String, SEDimTolInfoEx)
    End Sub
    ''' <summary>
    ''' A Nothing input is ignored. A Value of 0.025 gives Val 25 and a key such as
    ''' "0000000025.0000:&lt;upper&gt;:&lt;lower&gt;:&lt;system&gt;". For non-negative values, the
    ''' zero padding makes string order match numeric order in the SortedList.
    ''' </summary>
    Friend Sub Add(ByVal TolInfo As SEDimTolInfoEx)
        Dim Key As String
        Dim Val As Single
        With TolInfo
            If Not TolInfo Is Nothing Then
                Key = ""
                ' Scales the value by 1000 and stores it as Single before formatting.
                Val = CSng(.Value * 1000)
                If .HasTolerance Then
                    Key = Format(Val, "0000000000.0000") + ":" + .UpperTolString + ":" + .LowerTolString + ":" + .SystemName
                ElseIf .HasClass Then
                    Key = Format(Val, "0000000000.0000") + ":" + .Class + ":" + .SystemName
                End If
                ' On a duplicate key the first entry added is kept and later ones are dropped.
                If Not TolList.ContainsKey(Key) Then TolList.Add(Key, TolInfo)
            End If
        End With

    End Sub
End Class
