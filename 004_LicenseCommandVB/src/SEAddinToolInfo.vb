Imports Microsoft.Win32

''' <summary>
''' One installed tool as the host sees it: its identity read through IPBUToolInfo, its file,
''' its licence state and the enabled flag stored per tool.
''' </summary>
Friend Class SEAddinToolInfo

    Friend Enum ELicenseStatus
        LicenseNotFound
        LicenseOK
        LicenseDateFail
        LicenseVersionFail
        LicenseInvalid
    End Enum

    Private Const ENABLED_VALUE As String = "Enabled"

    Public Property ToolIndex As Integer
    Public Property ToolShortName As String = ""
    Public Property ToolName As String = ""
    Public Property ToolKey As String = ""
    Public Property ToolSEVersion As Integer
    Public Property FileVersion As String = ""
    Public Property AsmName As String = ""
    Public Property LicenseStatus As ELicenseStatus = ELicenseStatus.LicenseNotFound
    ''' <summary>The Solid Edge main version installed on this computer.</summary>
    Public Property SEMainVersion As Integer

    ''' <summary>The tool number, which is also the index of its licence.</summary>
    Public ReadOnly Property ToolKeyIndex As Integer
        Get
            Return ToolIndex
        End Get
    End Property

    ''' <summary>Tools with a licence index need a licence; index 0 is undefined.</summary>
    Public ReadOnly Property NeedsLicense As Boolean
        Get
            Return ToolIndex > 0
        End Get
    End Property

    Public ReadOnly Property HasValidVersion As Boolean
        Get
            Return ToolSEVersion = 0 Or ToolSEVersion = SEMainVersion
        End Get
    End Property

    ''' <summary>The tool's own key, beside the licences: "Software\VALRETIA\SE Tools\Version N\Tools\ShortName".</summary>
    Private ReadOnly Property ToolRegistryKey As String
        Get
            Return "Software\VALRETIA\SE Tools\Version " & SEMainVersion & "\Tools\" & ToolShortName
        End Get
    End Property

    ''' <summary>The stored flag; a tool that needs a licence is off until it is switched on.</summary>
    Public ReadOnly Property Enabled As Boolean
        Get
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(ToolRegistryKey)
                If key Is Nothing OrElse key.GetValue(ENABLED_VALUE) Is Nothing Then Return Not NeedsLicense
                Return CInt(key.GetValue(ENABLED_VALUE)) <> 0
            End Using
        End Get
    End Property

    Public Sub SetEnabled(enable As Boolean)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ToolRegistryKey)
            key.SetValue(ENABLED_VALUE, If(enable, 1, 0), RegistryValueKind.DWord)
        End Using
    End Sub

End Class
