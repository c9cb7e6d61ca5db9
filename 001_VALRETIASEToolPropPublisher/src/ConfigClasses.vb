Imports VALRETIA.Framework.Config

''' <summary>
''' Holds the shared preferences, read from AdvProp.xml in the global path (main, model and extended
''' options), and the per-user private preferences with the dialog position.
''' </summary>
Friend Class MyProgramOptions
    Private _Options As ProgramOptions
    Private _GlobalPrefFound As Boolean = False
    Private Const MY_NAME As String = "AdvProp"
    Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"

    Sub New(ByVal GPath As String)
        _Options = New ProgramOptions(MY_NAME)
        _Options.GlobalOptType = ProgramOptions.OptTypeGlobal.XMLPrefsFile
        _Options.PrivateOptType = ProgramOptions.OptTypePrivate.XMLPrefsFile
        GlobalPath = GPath
        _Options.AddPrivateOption(PrivateConfig)
        _Options.PrivatePath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), PRIVATE_CONFIG_FILE_SUB_PATH)
        _Options.InitializePrivate()
        ' The global options are filled in place; without the file they keep their defaults and
        ' HasGlobalPrefs stays False.
        _Options.GlobalFileName = System.IO.Path.Combine(GlobalPath, MY_NAME & ".xml")
        _Options.AddGlobalOption(GlobalConfigMain)
        _Options.AddGlobalOption(GlobalConfigModel)
        _Options.AddGlobalOption(GlobalConfigExtended)
        _GlobalPrefFound = _Options.InitializeGlobal(False)
    End Sub

    Friend Property GlobalPath As String
    Friend ReadOnly Property GlobalConfigMain As New ToolGlobalPropertiesMain
    Friend ReadOnly Property GlobalConfigModel As New ToolGlobalPropertiesModel
    Friend ReadOnly Property GlobalConfigExtended As New ToolGlobalPropertiesExtended
    Friend ReadOnly Property PrivateConfig As New ToolPrivatePreferences

    Friend ReadOnly Property HasGlobalPrefs() As Boolean
        Get
            Return _GlobalPrefFound
        End Get
    End Property

    ''' <summary>The reader's error (a missing file included), or "" when the file was read.</summary>
    Friend ReadOnly Property GlobalPrefsError() As String
        Get
            Return _Options.GlobalError
        End Get
    End Property

    Friend ReadOnly Property GlobalFilename() As String
        Get
            Return _Options.GlobalFileName
        End Get
    End Property

    Public Sub SaveMyUserChanges()
        _Options.SaveUserChanges()
    End Sub
End Class

''' <summary>
''' Per-user settings: the position of the property dialog.
''' </summary>
Public Class ToolPrivatePreferences
    <System.ComponentModel.Category("Form1")> _
    <System.ComponentModel.Description("Dialog left position")> _
    Public Property Form1Left As Integer = 1

    <System.ComponentModel.Category("Form1")> _
    <System.ComponentModel.Description("Dialog top position")> _
    Public Property Form1Top As Integer = 1
End Class
