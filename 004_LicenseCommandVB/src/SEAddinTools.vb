Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports VALRETIA.Framework.Text
Imports VALRETIATool.VALRETIAToolInterfaces1

''' <summary>
''' The VALRETIA SE tools installed beside the host, keyed by tool index, with the installed
''' Solid Edge version, its language and the global preference path.
''' </summary>
Friend Class SEAddinTools
    Inherits SortedList(Of Integer, SEAddinToolInfo)

    ''' <summary>Where a Solid Edge installation records itself, one key per main version.</summary>
    Private Const SE_INSTALL_KEY As String = "SOFTWARE\Unigraphics Solutions\Solid Edge"
    Private Const TOOLS_KEY As String = "Software\VALRETIA\SE Tools\Version "
    Private Const GLOBAL_PATH_VALUE As String = "GlobalPath"

    Private _ToolPath As String = ""

    Public ReadOnly Property SEMainVersion As Integer
    Public ReadOnly Property SEVersion As String = ""
    Public ReadOnly Property Culture As String
    Public ReadOnly Property CultureResult As String = ""
    Public ReadOnly Property ToolErrors As String = ""

    Public Sub New()
        Using seKey As RegistryKey = Registry.LocalMachine.OpenSubKey(SE_INSTALL_KEY)
            If seKey IsNot Nothing Then
                For Each name As String In seKey.GetSubKeyNames()
                    Dim main As Integer
                    If name.StartsWith("Version ", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(name.Substring(8), main) AndAlso main > SEMainVersion Then
                        Using verKey As RegistryKey = seKey.OpenSubKey(name & "\CurrentVersion")
                            If verKey IsNot Nothing AndAlso verKey.GetValue("Version") IsNot Nothing Then
                                _SEMainVersion = main
                                _SEVersion = verKey.GetValue("Version").ToString()
                                _Culture = CultureFromLcid(verKey.GetValue("Language"))
                            End If
                        End Using
                    End If
                Next
            End If
        End Using
        If String.IsNullOrEmpty(_Culture) Then _Culture = If(CultureInfo.CurrentUICulture.Name = "", "en-US", CultureInfo.CurrentUICulture.Name)
    End Sub

    Private Shared Function CultureFromLcid(lcid As Object) As String
        Try
            Return CultureInfo.GetCultureInfo(CInt(lcid)).Name
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>The folder of the tool DLLs; "" when it does not exist.</summary>
    Public Property ToolPath As String
        Get
            Return _ToolPath
        End Get
        Set(value As String)
            _ToolPath = If(Directory.Exists(value), value, "")
        End Set
    End Property

    Public ReadOnly Property Tools As IList(Of SEAddinToolInfo)
        Get
            Return Values
        End Get
    End Property

    ''' <summary>
    ''' Reads the identity of every tool DLL in ToolPath through its IPBUToolInfo. DLLs that hold no
    ''' tool are skipped; load errors are collected in ToolErrors. The host add-in passes its
    ''' application and initializes the tools itself; this reads their identity only.
    ''' </summary>
    Public Sub LoadPBUSETools(seApplication As Object, seAddIn As Object, envCatId As Object, initializeTools As Boolean, nls As NLS)
        Clear()
        _ToolErrors = ""
        If nls IsNot Nothing Then
            If nls.LastError <> "" Then nls.Language = "en-US"
            _CultureResult = nls.Language
        End If
        If _ToolPath = "" Then Return
        For Each dllFile As String In Directory.GetFiles(_ToolPath, "*.dll")
            Try
                Dim asm As Assembly = Assembly.LoadFrom(dllFile)
                Dim infoType As Type = ToolInfoTypes(asm).FirstOrDefault()
                If infoType Is Nothing Then Continue For
                Dim info As IPBUToolInfo = CType(Activator.CreateInstance(infoType), IPBUToolInfo)
                If _CultureResult <> "" Then info.SetLanguage(_CultureResult)
                Dim tool As New SEAddinToolInfo With {
                    .ToolIndex = info.GetToolIndex(), .ToolShortName = info.GetToolShortName(), .ToolName = info.GetToolName(),
                    .ToolKey = info.GetToolKey(), .ToolSEVersion = info.GetToolSEVersion(), .SEMainVersion = SEMainVersion,
                    .AsmName = Path.GetFileName(dllFile), .FileVersion = FileVersionInfo.GetVersionInfo(dllFile).FileVersion}
                If ContainsKey(tool.ToolIndex) Then
                    _ToolErrors &= String.Format("{0}: tool index {1} already used by {2}", tool.AsmName, tool.ToolIndex, Item(tool.ToolIndex).AsmName) & vbNewLine
                Else
                    Add(tool.ToolIndex, tool)
                End If
            Catch ex As Exception
                _ToolErrors &= Path.GetFileName(dllFile) & ": " & ex.Message & vbNewLine
            End Try
        Next
    End Sub

    ''' <summary>The classes of a DLL that implement IPBUToolInfo; a type that cannot be loaded here is left out.</summary>
    Private Shared Function ToolInfoTypes(asm As Assembly) As IEnumerable(Of Type)
        Dim types As Type()
        Try
            types = asm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types
        End Try
        Return types.Where(Function(t)
                               Try
                                   Return t IsNot Nothing AndAlso GetType(IPBUToolInfo).IsAssignableFrom(t) AndAlso Not t.IsAbstract
                               Catch notLoadable As TypeLoadException
                                   Return False
                               End Try
                           End Function)
    End Function

    Public Sub SetAllToolLicenses(lics As VALRETIATools_Licenses)
        For Each tool As SEAddinToolInfo In Values
            tool.LicenseStatus = lics.TestLicense1(tool.ToolIndex, tool.ToolSEVersion, tool.ToolKey, Now)
        Next
    End Sub

    Public Function GetToolInfoByShortName(shortName As String) As SEAddinToolInfo
        Return Values.FirstOrDefault(Function(t) String.Equals(t.ToolShortName, shortName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function GetToolInfoByIndex(index As Integer) As SEAddinToolInfo
        Return If(ContainsKey(index), Item(index), Nothing)
    End Function

    ' Global preference path, stored for all users of this Solid Edge version.

    Public Sub SetGlobalPath(globalPath As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(TOOLS_KEY & SEMainVersion)
            key.SetValue(GLOBAL_PATH_VALUE, globalPath)
        End Using
    End Sub

    Public ReadOnly Property SavedGlobalPreferencesPath As String
        Get
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(TOOLS_KEY & SEMainVersion)
                If key Is Nothing Then Return ""
                Return CStr(key.GetValue(GLOBAL_PATH_VALUE, ""))
            End Using
        End Get
    End Property

    Public ReadOnly Property GlobalPathExists As Boolean
        Get
            Return SavedGlobalPreferencesPath <> "" AndAlso Directory.Exists(SavedGlobalPreferencesPath)
        End Get
    End Property

    Public ReadOnly Property GlobalPathIsOnNetwork As Boolean
        Get
            Return SavedGlobalPreferencesPath <> "" AndAlso VALRETIANetwork.IsNetworkPath(SavedGlobalPreferencesPath)
        End Get
    End Property

    ''' <summary>A network path that cannot be reached: the local copy is used instead.</summary>
    Public ReadOnly Property GlobalPathIsOffline As Boolean
        Get
            Return GlobalPathIsOnNetwork AndAlso Not GlobalPathExists
        End Get
    End Property

    ''' <summary>The user's local folder of the tools, where the offline copy of the preferences is kept.</summary>
    Private ReadOnly Property LocalPreferencesPath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VALRETIA", "VALRETIA_Tools")
        End Get
    End Property

    ''' <summary>The path the tools use: the saved one when it exists, else the local copy.</summary>
    Public ReadOnly Property GlobalPreferencesPath As String
        Get
            Return If(GlobalPathExists, SavedGlobalPreferencesPath, LocalPreferencesPath)
        End Get
    End Property

    ''' <summary>Hours since the local copy was last written.</summary>
    Public ReadOnly Property OfflineHours As Integer
        Get
            If Not Directory.Exists(LocalPreferencesPath) Then Return 0
            Return CInt(Math.Floor((Now - Directory.GetLastWriteTime(LocalPreferencesPath)).TotalHours))
        End Get
    End Property

End Class
