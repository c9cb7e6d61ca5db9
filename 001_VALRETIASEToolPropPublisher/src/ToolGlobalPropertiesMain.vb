' Holds tool-wide preferences for editing in a property grid. Each property's attributes give the
' grid its category, display name, description and default, and the constructor sets matching
' starting values. The Boolean Enable flags, LoggingLevel and RoundNumbers are plain
' auto-properties with no checks. Each unit property instead checks new text against the
' descriptions of a matching ToolOptionsValues enum through ExtensionsEnum.HasEnumDescription, and
' stores a fixed fallback unit when the check fails. Its getter therefore only ever returns its
' initial value, an accepted value or that fallback.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports VALRETIA.Base
<Category("VALRETIAToolGlobalPreferences")> _
<DisplayName("Preferences Main")> _
<DefaultProperty("DataSourceForGeneralData")> _
Public Class ToolGlobalPropertiesMain 'for settings that apply to ALL SE files
    ''' <summary>
    ''' Only the initializer ever assigns this field, so ToolPrefsVersion always reads 0; callers
    ''' cannot change it, unlike the writable FilePrefsVersion.
    ''' </summary>
    Private _ToolPrefsVersion As Integer = 0
       
    ''' <summary>
    ''' A plain read/write auto-property; nothing shown stops a caller or the grid from changing it,
    ''' whatever its description says.
    ''' </summary>
    <Category("Class")> _
    <Description("Version of these preferences = 0, do NOT change")> _
    <DisplayName("FilePrefsVersion")> _
    Public Property FilePrefsVersion As Integer = 0

    ''' <summary>
    ''' Browsable(False) keeps this version number out of the property grid, while code can still
    ''' read it.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property ToolPrefsVersion As Integer
        Get
            Return _ToolPrefsVersion
        End Get
    End Property
    ''' <summary>
    ''' DefaultValue attributes do not set values themselves; the grid only uses them to mark
    ''' changed values in bold and to reset. These assignments must stay equal to those attributes,
    ''' or a fresh object shows as modified and Reset gives a different value than construction.
    ''' </summary>
    Public Sub New()
        LoggingLevel = 0
        EnableCalculationInReadOnlyDocument = True
        EnablePhysical = True              'calculate physical values
        EnableSheetMetal = False         'calc. additional values
        EnableAssembly = False          'calc. additional values
        EnableDraft = False
        EnableVariables = False    'publish real (numeric) Variables
        EnablePropertyMapping = False
        EnableDialog = False
        UseSolidEdgeUnits = False
        SplitNumberAndUnit = True
        ' Per its description, -1 means no rounding and 1-10 decimal places, but the setter
        ' accepts any integer.
        RoundNumbers = 6
    End Sub


    ''' <summary>
    ''' Shown as EnableLogging although it is an Integer level; values outside 0..4 are stored
    ''' unchanged.
    ''' </summary>
    <Category("Main")> _
    <Description("Level of logging output (0=minimum .. 4=maximum")> _
    <DisplayName("EnableLogging")> _
    <DefaultValue(0)> _
    Public Property LoggingLevel As Integer
    <Category("Main")> _
    <Description("Process variables and properties even if document is read only." & vbCrLf & "(in previous versions this was the default)")> _
    <DefaultValue(True)> _
    Public Property EnableCalculationInReadOnlyDocument As Boolean

    <Category("Main")> _
    <Description("Process Variables and create properties for mass, volume und surface." & vbCrLf & "See [PhysicalOptions]")> _
    <DisplayName("EnablePhysicalCalculation")> _
    <DefaultValue(True)> _
    Public Property EnablePhysical As Boolean

    <Category("Main")> _
    <Description("Create extra variables and properties in Sheet Metal. Some of the values need a flat pattern model." & vbCrLf & "See [SheetMetalOptions] and [SheetMetalExtraOptions]")> _
    <DisplayName("EnableSheetMetalCalculation")> _
    <DefaultValue(False)> _
     Public Property EnableSheetMetal As Boolean

    <Category("Main")> _
    <Description("Create  variables and properties in Asm files for mass, volume and surface." & vbCrLf & "See [AssemblyOptions]")> _
    <DisplayName("EnableAssemblyCalculation")> _
    <DefaultValue(False)> _
    Public Property EnableAssembly As Boolean

    <Category("Main")> _
    <Description("Create extra variables and properties in Draft files." & vbCrLf & "See [DraftOptions]")> _
    <DisplayName("EnableDraftCalculation")> _
    <DefaultValue(False)> _
    Public Property EnableDraft As Boolean
    <Category("Main")> _
     <Description("Create properties from existing Variables/Dimensions to Number (real number) and Unit (text) Properties, Variable can also be published." & vbCrLf & "Process for all document types." & vbCrLf & "See [UserVarOptions]")> _
    <DisplayName("EnableVariablePublish")> _
     <DefaultValue(False)> _
    Public Property EnableVariables As Boolean

    'different settings for SE files
    <Category("Main")> _
    <Description("Mapping (combining of property values)." & vbCrLf & "See [MappingOptions]")> _
    <DisplayName("EnablePropertyMapping")> _
    <DefaultValue(False)> _
    Public Property EnablePropertyMapping As Boolean
    <Category("Main")> _
    <Description("Show property dialog before file save." & vbCrLf & "See [PropDialogOptions],[User Translations]")> _
    <DisplayName("EnablePropertyDialog")> _
    <DefaultValue(False)> _
    Public Property EnableDialog As Boolean
    ''' <summary>
    ''' No DisplayName, so the grid shows the property name itself.
    ''' </summary>
    <Category("Main")> _
    <Description("=False" & vbCrLf & "  use Units defined here. Units are the same for all files." & vbCrLf & "  only useful with SplitNumberAndUnit = True" & vbCrLf & "=True " & vbCrLf & "  use units of measure (UOM) from Solid Edge file - units of measure can vary from file to file")> _
    <DefaultValue(False)> _
    Public Property UseSolidEdgeUnits As Boolean
    ''' <summary>
    ''' Per its description, the number and unit property names come from other settings.
    ''' </summary>
    <Category("Main")> _
     <Description("= True" & vbCrLf & "  values will be written to custom properties for number and for unit of measure (UOM)" & vbCrLf & "  both names can be defined, look for ..NumberName und ...UnitName" & vbCrLf & "= False, no properties will be created.")> _
    <DefaultValue(True)> _
    Public Property SplitNumberAndUnit As Boolean
    <Category("Main")> _
     <Description("General rounding of values written to Properties" & vbCrLf & "=-1 no rounding, =1-10 number of decimal places, rounded")> _
    <DefaultValue(6)> _
    Public Property RoundNumbers As Integer

    ''' <summary>
    ''' unit for length = m
    ''' </summary>
    Private _LengthUnit As String = "m"
    ''' <summary>
    ''' unit for mass = kg
    ''' </summary>
    Private _MassUnit As String = "kg"
    ''' <summary>
    ''' unit for volume = mm^3
    ''' </summary>
    Private _VolumeUnit As String = "mm^3"
    ''' <summary>
    ''' unit for area = mm^2
    ''' </summary>
    Private _SurfaceUnit As String = "mm^2"
    ''' <summary>
    ''' unit for velocity = mm/s
    ''' </summary>
    Private _VelocityUnit As String = "mm/s"
    ''' <summary>
    ''' unit for time = s
    ''' </summary>
    Private _TimeUnit As String = "s"

    <Category("Units")> _
    <Description("Possible length values: mm, cm, m")> _
    Public Property LengthUnit() As String
        Get
            Return _LengthUnit
        End Get
        Set(ByVal Value As String)
            ' e is only declared and passed along; its type selects the LengthUnits enum whose
            ' descriptions the text is checked against.
            Dim e As ToolOptionsValues.LengthUnits
            If ExtensionsEnum.HasEnumDescription(e, Value) Then
                _LengthUnit = Value
            Else
                ' A rejected value replaces the previous one instead of being ignored. For
                ' example, with "cm" stored, assigning text that no LengthUnits description
                ' accepts leaves "m", not "cm".
                _LengthUnit = "m"
            End If
        End Set
    End Property

    <Category("Units")> _
    <Description("Possible mass values: kg, g ")> _
    Public Property MassUnit() As String
        Get
            Return _MassUnit
        End Get
        Set(ByVal Value As String)
            ' Same pattern as LengthUnit, checked against the MassUnits descriptions.
            Dim e As ToolOptionsValues.MassUnits
            If ExtensionsEnum.HasEnumDescription(e, Value) Then
                _MassUnit = Value
            Else
                ' A rejected mass unit resets to "kg", dropping any earlier accepted value such as
                ' "g".
                _MassUnit = "kg"
            End If
        End Set
    End Property

    <Category("Units")> _
    <Description("Possible volume values: mm^3, cm^3, dm^3, m^3")> _
    Public Property VolumeUnit() As String
        Get
            Return _VolumeUnit
        End Get
        Set(ByVal Value As String)
            ' Checked against the VolumeUnits descriptions; the text, including "^3", must be
            ' accepted as written.
            Dim e As ToolOptionsValues.VolumeUnits
            If ExtensionsEnum.HasEnumDescription(e, Value) Then
                _VolumeUnit = Value
            Else
                ' Fallback matches the field initializer, so a rejected set returns the property
                ' to its starting state.
                _VolumeUnit = "mm^3"
            End If
        End Set
    End Property

    <Category("Units")> _
    <Description("Possible area values: mm^2, cm^2, m^2")> _
    Public Property SurfaceUnit() As String
        Get
            Return _SurfaceUnit
        End Get
        Set(ByVal Value As String)
            ' Checked against the SurfaceUnits descriptions.
            Dim e As ToolOptionsValues.SurfaceUnits
            If ExtensionsEnum.HasEnumDescription(e, Value) Then
                _SurfaceUnit = Value
            Else
                ' A rejected area unit falls back to "mm^2", the same as the initial value.
                _SurfaceUnit = "mm^2"
            End If
        End Set
    End Property


    <Category("Units")> _
    <Description("Possible velocity values:  mm/s, mm/min, m/s, m/min")> _
    Public Property VelocityUnit() As String
        Get
            Return _VelocityUnit
        End Get
        Set(ByVal Value As String)
            ' Checked against the VelocityUnits descriptions; compound units like "m/min" are
            ' matched as whole strings.
            Dim e As ToolOptionsValues.VelocityUnits
            If ExtensionsEnum.HasEnumDescription(e, Value) Then
                _VelocityUnit = Value
            Else
                ' A rejected velocity unit falls back to "mm/s".
                _VelocityUnit = "mm/s"
            End If
        End Set
    End Property

    <Category("Units")> _
    <Description("Possible time values: s, min")> _
    Public Property TimeUnit() As String
        Get
            Return _TimeUnit
        End Get
        Set(ByVal Value As String)
            ' Checked against the TimeUnits descriptions.
            Dim e As ToolOptionsValues.TimeUnits
            If ExtensionsEnum.HasEnumDescription(e, Value) Then
                _TimeUnit = Value
            Else
                ' A rejected time unit falls back to "s", so TimeUnit never holds text that failed
                ' the check.
                _TimeUnit = "s"
            End If
        End Set
    End Property

End Class
