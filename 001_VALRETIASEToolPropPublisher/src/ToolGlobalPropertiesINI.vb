' Loads a tool's options from an INI file into typed public properties, filling in a built-in
' default wherever an entry is missing. Each option key is a "Section\Entry" constant; the
' constructor opens the file and calls ReadGlobalOptions, which reads every scalar option through
' a ReadOptionEntry overload and every numbered group through AddOptionEntry directly.
' AddOptionEntry splits the key, reads it with GetProfileValueByType, and records the result in
' _OptionsList. The runtime type of each default decides how the entry is read, and the overload
' chosen by the target property's type decides how the result is converted. All reads share the
' single _GlobalProfile, which is switched to read-only once loading ends.
Option Strict Off
Option Explicit On

Imports AMS.Profile

''' <summary>
''' Holds one snapshot of the INI options: scalar settings as properties, and numbered INI groups as
''' lists whose positions follow the group numbers.
''' </summary>
Class ToolGlobalPropertiesINI
	
	
#Region "Definitions"
	
	'global section
    Private Class OptionEntry

        ''' <summary>
        ''' SectionName and EntryName are filled by AddOptionEntry from the two halves of the
        ''' "Section\Entry" key, not by the constructor.
        ''' </summary>
        Public SectionName As String
        Public EntryName As String
        ''' <summary>
        ''' The runtime type follows the default passed to AddOptionEntry, because that default
        ''' picks the read branch in GetProfileValueByType; an Integer default such as 0 yields an
        ''' Int32 value.
        ''' </summary>
        Public Value As Object 'default variabletype is System.String
        ''' <summary>
        ''' Set by comparing the value just read with the default; it stays False when that
        ''' comparison throws, for example when the two types cannot be compared.
        ''' </summary>
        Public IsDefault As Boolean = False 'is Value the default Value from the INI Dialog

        ''' <summary>
        ''' The Name argument is not kept here; AddOptionEntry sets the section and entry fields
        ''' after construction.
        ''' </summary>
        Public Sub New(ByVal Name As String)
        End Sub

    End Class
	''' <summary>
	''' Every key constant below has the form "Section\Entry" with exactly one backslash, which
	''' AddOptionEntry and OptionExists split into section and entry name.
	''' </summary>
	Const CONF_SECT_GLOBAL As String = "ToolOptions"
	Const CONF_VERSION As String = "Version"
	''' <summary>
	''' Written under ToolOptions\Version only when ReadGlobalOptions runs with SaveDefaults True.
	''' </summary>
	Const CONF_THIS_VERSION As String = "V102"
	
	'sub section
    Const CONF_ENABLE_LOG As String = "ToolOptions\EnableLogging"
    Const CONF_ENABLE_PHYSICAL As String = "ToolOptions\EnablePhysicalCalculation"
    Const CONF_ENABLE_SHEETMETAL As String = "ToolOptions\EnableSheetMetalCalculation"
    Const CONF_ENABLE_ASSEMBLY As String = "ToolOptions\EnableAssemblyCalculation"
    Const CONF_ENABLE_DRAFT As String = "ToolOptions\EnableDraftCalculation"
    Const CONF_ENABLE_VARIABLES As String = "ToolOptions\EnableVariablePublish"
    Const CONF_ENABLE_MAPPING As String = "ToolOptions\EnablePropertyMapping"
    Const CONF_ENABLE_DIALOG As String = "ToolOptions\EnablePropertyDialog"
    Const CONF_SE_UNITS As String = "ToolOptions\UseSolidEdgeUnits"
    Const CONF_DO_SPLIT As String = "ToolOptions\SplitNumberAndUnit"
    Const CONF_ROUND_VALUES As String = "ToolOptions\RoundNumbers"
    Const CONF_LENGTH_UNIT As String = "ToolOptions\LengthUnit"
    Const CONF_MASS_UNIT As String = "ToolOptions\MassUnit"
    Const CONF_VOLUME_UNIT As String = "ToolOptions\VolumeUnit"
    Const CONF_SURFACE_UNIT As String = "ToolOptions\SurfaceUnit"
    Const CONF_VELOCITY_UNIT As String = "ToolOptions\VelocityUnit"
    Const CONF_TIME_UNIT As String = "ToolOptions\TimeUnit"

	''' <summary>
	''' Section names such as this one are not used in lookups; the section always comes from the
	''' prefix of the full key constant.
	''' </summary>
	Const CONF_SECT_PHYS As String = "PhysicalOptions"
    Const CONF_MASS_PROP_NAME As String = "PhysicalOptions\MassPropertyName"
    Const CONF_MASS_PROP_NUM_NAME As String = "PhysicalOptions\MassPropertyNumberName"
    Const CONF_MASS_PROP_UOM_NAME As String = "PhysicalOptions\MassPropertyUnitName"
    Const CONF_VOLUME_PROP_NAME As String = "PhysicalOptions\VolumePropertyName"
    Const CONF_VOLUME_PROP_NUM_NAME As String = "PhysicalOptions\VolumePropertyNumberName"
    Const CONF_VOLUME_PROP_UOM_NAME As String = "PhysicalOptions\VolumePropertyUnitName"
    Const CONF_SURFACE_VAR_NAME As String = "PhysicalOptions\SurfaceVariableName"
    Const CONF_SURFACE_PROP_NAME As String = "PhysicalOptions\SurfacePropertyName"
    Const CONF_SURFACE_PROP_NUM_NAME As String = "PhysicalOptions\SurfacePropertyNumberName"
    Const CONF_SURFACE_PROP_UOM_NAME As String = "PhysicalOptions\SurfacePropertyUnitName"
	
	Const CONF_SECT_SHEET_METL As String = "SheetMetalOptions"
    Const CONF_BENDS_VAR_NAME As String = "SheetMetalOptions\BendsVariableName"
    Const CONF_BENDS_PROP_NAME As String = "SheetMetalOptions\BendsPropertyName"
    Const CONF_BENDS_PROP_NUM_NAME As String = "SheetMetalOptions\BendsPropertyNumberName"
    Const CONF_MAX_BEND_VAR_NAME As String = "SheetMetalOptions\MaxBendLengthVariableName"
    Const CONF_MAX_BEND_PROP_NAME As String = "SheetMetalOptions\MaxBendLengthPropertyName"
    Const CONF_MAX_BEND_PROP_NUM_NAME As String = "SheetMetalOptions\MaxBendLengthPropertyNumberName"
    Const CONF_MAX_BEND_PROP_UOM_NAME As String = "SheetMetalOptions\MaxBendLengthPropertyUnitName"
    Const CONF_CUT_LENGTH_VAR_NAME As String = "SheetMetalOptions\CutLengthVariableName"
    Const CONF_CUT_LENGTH_PROP_NAME As String = "SheetMetalOptions\CutLengthPropertyName"
    Const CONF_CUT_LENGTH_PROP_NUM_NAME As String = "SheetMetalOptions\CutLengthPropertyNumberName"
    Const CONF_CUT_LENGTH_PROP_UOM_NAME As String = "SheetMetalOptions\CutLengthPropertyUnitName"
    Const CONF_CUT_VELOCITY_VAR_NAME As String = "SheetMetalOptions\CutVelocityVariableName"
    Const CONF_CUT_VELOCITY_PROP_NAME As String = "SheetMetalOptions\CutVelocityPropertyName"
    Const CONF_CUT_VELOCITY_FORMULA As String = "SheetMetalOptions\CutVelocityFormula"
    Const CONF_CUT_VELOCITY_PROP_NUM_NAME As String = "SheetMetalOptions\CutVelocityPropertyNumberName"
    Const CONF_CUT_VELOCITY_PROP_UOM_NAME As String = "SheetMetalOptions\CutVelocityPropertyUnitName"
    Const CONF_CUT_TIME_VAR_NAME As String = "SheetMetalOptions\CutTimeVariableName"
    Const CONF_CUT_TIME_PROP_NAME As String = "SheetMetalOptions\CutTimePropertyName"
    Const CONF_CUT_TIME_FORMULA As String = "SheetMetalOptions\CutTimeFormula"
    Const CONF_CUT_TIME_PROP_NUM_NAME As String = "SheetMetalOptions\CutTimePropertyNumberName"
    Const CONF_CUT_TIME_PROP_UOM_NAME As String = "SheetMetalOptions\CutTimePropertyUnitName"
    Const CONF_THICKNESS_UNIT As String = "SheetMetalOptions\ThicknessUnit"
    Const CONF_FLAT_PROP_ENABLE As String = "SheetMetalOptions\EnableSheetMetalPublishFlatDimension"
    Const CONF_THICKNESS_PROP_NAME As String = "SheetMetalOptions\ThicknessPropertyName"
    Const CONF_BENDRADIUS_PROP_NAME As String = "SheetMetalOptions\BendRadiusPropertyName"
    Const CONF_THICKNESS_PROP_NUM_NAME As String = "SheetMetalOptions\ThicknessPropertyNumberName"
    Const CONF_THICKNESS_PROP_UOM_NAME As String = "SheetMetalOptions\ThicknessPropertyUnitName"
    Const CONF_BENDRADIUS_PROP_NUM_NAME As String = "SheetMetalOptions\BendRadiusPropertyNumberName"
    Const CONF_BENDRADIUS_PROP_UOM_NAME As String = "SheetMetalOptions\BendRadiusPropertyUnitName"
    Const CONF_FLAT_X_PROP_NAME As String = "SheetMetalOptions\FlatXPropertyName"
    Const CONF_FLAT_Y_PROP_NAME As String = "SheetMetalOptions\FlatYPropertyName"
    Const CONF_FLAT_X_PROP_NUM_NAME As String = "SheetMetalOptions\FlatXPropertyNumberName"
    Const CONF_FLAT_Y_PROP_NUM_NAME As String = "SheetMetalOptions\FlatYPropertyNumberName"
	
	Const CONF_SECT_ASM As String = "AssemblyOptions"
    Const CONF_ASM_RECAL_DIALOG As String = "AssemblyOptions\RecalculationDialog"
    Const CONF_SUM_SURFACE_MODE As String = "AssemblyOptions\SumSurfaceMode"
    Const CONF_SUM_VOLUME_MODE As String = "AssemblyOptions\SumVolumeMode"
    Const CONF_SUM_MASS_MODE As String = "AssemblyOptions\SumMassMode"
    Const CONF_SUM_ERROR_MODE As String = "AssemblyOptions\SumErrorMode"
    Const CONF_SUM_SKIP_PARTS_PROP As String = "AssemblyOptions\SkipRecalculateParProp"
    Const CONF_SUM_SKIP_PARTS_PROP_VAL As String = "AssemblyOptions\SkipRecalculateParPropValue"
	
	Const CONF_SECT_DRAFT As String = "DraftOptions"
    Const CONF_DRAFT_MAIN_SCALE_VARIABLE_NAME As String = "DraftOptions\DraftMainScale"
    Const CONF_DRAFT_MAIN_SCALE_PROP_NAME As String = "DraftOptions\DraftMainScaleFactor"
    Const CONF_DRAFT_MAIN_SCALE_LONG_PROP_NAME As String = "DraftOptions\DraftMainScaleText"
    Const CONF_DRAFT_SHEET_SCALE_UPDATE As String = "DraftOptions\DraftSheetScaleUpdate"
    Const CONF_DRAFT_SHEET_SIZE As String = "DraftOptions\DraftSheetSize"

	''' <summary>
	''' UserVariable keys get a digit 0 to 9 appended at read time, giving UserVariable0 through
	''' UserVariable9.
	''' </summary>
	Const CONF_SECT_VARS As String = "UserVarOptions"
    Const CONF_USER_VARNAME As String = "UserVarOptions\UserVariable"

	''' <summary>
	''' The PropertyName through PropertyOption keys below get a group number appended, starting at
	''' 1, for example PropertyName1 and PropertyAlias1.
	''' </summary>
	Const CONF_SECT_DIALOG As String = "PropDialog"
    Const CONF_PROPS_SPECIAL_CUSTOMER As String = "PropDialog\Firma"
    Const CONF_PROPS_SHOW_FAVORITE_MATERIALS As String = "PropDialog\ShowFavoriteMaterials"
    Const CONF_PROPS_LABEL_WIDTH As String = "PropDialog\TitleWidth"
    Const CONF_PROPS_VALUE_WIDTH As String = "PropDialog\FieldWidth"
    Const CONF_PROPS_VALUE_COLOR_STD As String = "PropDialog\FieldColorStd"
    Const CONF_PROPS_VALUE_COLOR_MAND As String = "PropDialog\FieldColorMandatory"
    Const CONF_PROPS_NAME As String = "PropDialog\PropertyName"
    Const CONF_PROPS_ALIAS As String = "PropDialog\PropertyAlias"
    Const CONF_PROPS_MAND As String = "PropDialog\PropertyMadatory"
    Const CONF_PROPS_DEFAULT As String = "PropDialog\PropertyDefault"
    Const CONF_PROPS_FILENAME As String = "PropDialog\PropertyFilenameConnect"
    Const CONF_PROPS_OPTION As String = "PropDialog\PropertyOption"
    ''' <summary>
    ''' A single space, used as the default for every PropertyOption and UserVariable entry, so an
    ''' absent entry reads back as " " rather than as an empty string.
    ''' </summary>
    Const CONF_PROPS_OPTION_STD As String = " "
    Const CONF_PROPS_OPTION_NO_ASM As String = "NOASM"
    Const CONF_PROPS_OPTION_NO_DFT As String = "NODFT"
    Const CONF_PROPS_OPTION_MAT As String = "MATERIAL"

	''' <summary>
	''' KeyProperty, Mapping and NoDialogWhenKeyMatch are also numbered from 1, and the KeyProperty
	''' number decides how many groups are read.
	''' </summary>
	Const CONF_SECT_MAPPINGS As String = "Mappings"
    Const CONF_MAPPINGS_KEY_PROP As String = "Mappings\KeyProperty"
    Const CONF_MAPPINGS_MAPPING As String = "Mappings\Mapping"
    Const CONF_MAPPINGS_MATCH_NO_DIALOG As String = "Mappings\NoDialogWhenKeyMatch"
	
	''' <summary>
	''' User entries are numbered User1, User2 and so on; SeparatorCharacter and StandardUsername
	''' are plain keys.
	''' </summary>
	Const CONF_SECT_USERS As String = "UserTable"
    Const CONF_USER_SEPERATOR As String = "UserTable\SeparatorCharacter"
    Const CONF_USER_STD_USER As String = "UserTable\StandardUsername"
    Const CONF_USER_Field As String = "UserTable\User"

	
#End Region
	
#Region "Fields"

    ''' <summary>
    ''' Filled by ReadGlobalOptions. If the INI file did not exist, every property keeps its type
    ''' default (False, 0 or Nothing) and every list property stays Nothing.
    ''' </summary>
    Public Property EnableLogging() As Integer
    Public Property EnablePhysicalCalculation() As Boolean
    Public Property EnableSheetMetalCalculation() As Boolean
    Public Property EnableAssemblyCalculation() As Boolean
    Public Property EnableDraftCalculation() As Boolean
    Public Property EnableVariablePublish() As Boolean
    Public Property EnablePropertyMapping() As Boolean
    Public Property EnablePropertyDialog() As Boolean
    Public Property UseSolidEdgeUnits() As Boolean
    Public Property SplitNumberAndUnit() As Boolean
    ''' <summary>
    ''' Read as an Integer with a default of 6.
    ''' </summary>
    Public Property RoundNumbers() As Integer
    Public Property LengthUnit() As String
    Public Property MassUnit() As String
    Public Property VolumeUnit() As String
    Public Property SurfaceUnit() As String
    Public Property VelocityUnit() As String
    Public Property TimeUnit() As String
    Public Property MassPropertyName() As String
    Public Property MassPropertyNumberName() As String
    Public Property MassPropertyUnitName() As String
    Public Property VolumePropertyName() As String
    Public Property VolumePropertyNumberName() As String
    Public Property VolumePropertyUnitName() As String
    Public Property SurfaceVariableName() As String
    Public Property SurfacePropertyName() As String
    Public Property SurfacePropertyNumberName() As String
    Public Property SurfacePropertyUnitName() As String
    Public Property BendsVariableName() As String
    Public Property BendsPropertyName() As String
    Public Property BendsPropertyNumberName() As String
    Public Property MaxBendLengthVariableName() As String
    Public Property MaxBendLengthPropertyName() As String
    Public Property MaxBendLengthPropertyNumberName() As String
    Public Property MaxBendLengthPropertyUnitName() As String
    Public Property CutLengthVariableName() As String
    Public Property CutLengthPropertyName() As String
    Public Property CutLengthPropertyNumberName() As String
    Public Property CutLengthPropertyUnitName() As String
    Public Property CutVelocityVariableName() As String
    Public Property CutVelocityPropertyName() As String
    Public Property CutVelocityFormula() As String
    Public Property CutVelocityPropertyNumberName() As String
    Public Property CutVelocityPropertyUnitName() As String
    Public Property CutTimeVariableName() As String
    Public Property CutTimePropertyName() As String
    Public Property CutTimeFormula() As String
    Public Property CutTimePropertyNumberName() As String
    Public Property CutTimePropertyUnitName() As String
    Public Property ThicknessUnit() As String
    Public Property EnableSheetMetalPublishFlatDimension() As Boolean
    Public Property ThicknessPropertyName() As String
    Public Property BendRadiusPropertyName() As String
    Public Property ThicknessPropertyNumberName() As String
    Public Property ThicknessPropertyUnitName() As String
    Public Property BendRadiusPropertyNumberName() As String
    Public Property BendRadiusPropertyUnitName() As String
    Public Property FlatXPropertyName() As String
    Public Property FlatYPropertyName() As String
    Public Property FlatXPropertyNumberName() As String
    Public Property FlatYPropertyNumberName() As String
    Public Property RecalculationDialog() As Boolean
    Public Property SumMassMode() As Boolean
    Public Property SumVolumeMode() As Boolean
    ''' <summary>
    ''' Unlike SumMassMode and SumVolumeMode, this and SumErrorMode are read as Integers with a
    ''' default of 0.
    ''' </summary>
    Public Property SumSurfaceMode() As Integer
    Public Property SumErrorMode() As Integer
    Public Property SkipRecalculateParProp() As String
    Public Property SkipRecalculateParPropValue() As String
    Public Property DraftMainScaleVariableName() As String
    Public Property DraftMainScaleFactorPropertyName() As String
    Public Property DraftMainScalePropertyName() As String
    Public Property DraftSheetScaleUpdate() As Integer
    Public Property DraftSheetSizePropertyName() As String
    ''' <summary>
    ''' Always holds ten entries once loaded, one per UserVariable0 to UserVariable9, each " " when
    ''' the key is absent.
    ''' </summary>
    Public Property UserVarOptions() As List(Of String)
    Public Property Customer() As String
    Public Property ShowFavoriteMaterials() As Boolean
    Public Property TitleWidth() As Integer
    Public Property FieldWidth() As Integer
    Public Property FieldColorStd() As String
    Public Property FieldColorMandatory() As String
    ''' <summary>
    ''' These six lists are parallel: each loop pass adds exactly one item to each, so index n-1 in
    ''' every list belongs to INI group n.
    ''' </summary>
    Public Property PropertyName() As List(Of String)
    Public Property PropertyAlias() As List(Of String)
    Public Property PropertyMandatory() As List(Of String)
    Public Property PropertyDefault() As List(Of String)
    Public Property PropertyFilenameConnect() As List(Of Boolean)
    Public Property propertyOption() As List(Of String)
    ''' <summary>
    ''' KeyProperty, Mapping and NoDialogWhenKeyMatch are parallel in the same way, indexed by
    ''' mapping group number minus one.
    ''' </summary>
    Public Property KeyProperty() As List(Of String)
    Public Property Mapping() As List(Of String)
    Public Property NoDialogWhenKeyMatch() As List(Of Boolean)
    Public Property SeparatorCharacter() As String
    Public Property StandardUsername() As String
    Public Property User() As List(Of String)


	''' <summary>
	''' Created only when the file exists, and shared by every read helper below, so those helpers
	''' must not run before the constructor has assigned it.
	''' </summary>
	Private _GlobalProfile As Ini
    ''' <summary>
    ''' Keyed by the full "Section\Entry" key; the first OptionEntry stored for a key is kept, and
    ''' later reads of that key leave it in place.
    ''' </summary>
    Private _OptionsList As New SortedList(Of String, OptionEntry)   'List of all processed options

#End Region
	
#Region "Methods"
	
	''' <summary>
	''' With no file at FilePath, nothing is read and the object keeps its type defaults; otherwise
	''' all options are loaded with SaveDefaults False, so nothing is written to the file.
	''' </summary>
	Public Sub New(ByVal FilePath As String)
		MyBase.New()
		
		'First read the global options for the INI only here.
		'On each call of the Options macro this will be read again!
		If System.IO.File.Exists(FilePath) Then
			' Empties the option record before a new load, so entries from an earlier read cannot
			' mix with the new ones.
			If _OptionsList.Count > 0 Then
				_OptionsList.Clear()
			End If
			_GlobalProfile = New Ini(FilePath)
			ReadGlobalOptions(_GlobalProfile, False)
		End If
		
	End Sub
	
	''' <summary>
	''' Reads every option in a fixed order into its property. When SaveDefaults is True, the
	''' version key and any missing numbered group entries are written with their defaults before
	''' being read back. Scalar options go through ReadOptionEntry, which always passes CreateValue
	''' False, so SaveDefaults never writes scalar options.
	''' </summary>
	Private Sub ReadGlobalOptions(ByVal GlobalProf As Profile, ByVal SaveDefaults As Boolean)
        'read the global option section here
		Dim myEntry As OptionEntry
		Dim i As Integer
		
		' The Integer default 0 selects the Int32 read path, and the Integer overload of
		' ReadOptionEntry converts with CInt.
		ReadOptionEntry(CONF_ENABLE_LOG, 0, EnableLogging)
		' The version is written before the remaining reads, while the profile is still writable.
		If SaveDefaults Then
			_GlobalProfile.SetValue(CONF_SECT_GLOBAL, CONF_VERSION, CONF_THIS_VERSION)
		End If
		' The Boolean defaults True or False select the Boolean read path; the Boolean overload
		' then converts with CBool.
		ReadOptionEntry(CONF_ENABLE_PHYSICAL, True, EnablePhysicalCalculation)
		ReadOptionEntry(CONF_ENABLE_SHEETMETAL, False, EnableSheetMetalCalculation)
		ReadOptionEntry(CONF_ENABLE_ASSEMBLY, False, EnableAssemblyCalculation)
		ReadOptionEntry(CONF_ENABLE_DRAFT, False, EnableDraftCalculation)
		ReadOptionEntry(CONF_ENABLE_VARIABLES, False, EnableVariablePublish)
		ReadOptionEntry(CONF_ENABLE_MAPPING, False, EnablePropertyMapping)
		ReadOptionEntry(CONF_ENABLE_DIALOG, False, EnablePropertyDialog)

		ReadOptionEntry(CONF_SE_UNITS, False, UseSolidEdgeUnits)
		ReadOptionEntry(CONF_DO_SPLIT, False, SplitNumberAndUnit)
		ReadOptionEntry(CONF_ROUND_VALUES, 6, RoundNumbers)
		' A String default selects the String read path, and the String overload takes the result
		' with DirectCast, so a non-String result leaves the property unchanged.
		ReadOptionEntry(CONF_LENGTH_UNIT, "mm", LengthUnit)
		ReadOptionEntry(CONF_MASS_UNIT, "kg", MassUnit)
		ReadOptionEntry(CONF_VOLUME_UNIT, "mm^3", VolumeUnit)
		ReadOptionEntry(CONF_SURFACE_UNIT, "mm^2", SurfaceUnit)
		ReadOptionEntry(CONF_VELOCITY_UNIT, "mm/s", VelocityUnit)
		ReadOptionEntry(CONF_TIME_UNIT, "s", TimeUnit)

		'physics options
		ReadOptionEntry(CONF_SURFACE_VAR_NAME, "Surface", SurfaceVariableName)
		ReadOptionEntry(CONF_MASS_PROP_NAME, "Mass", MassPropertyName)
		ReadOptionEntry(CONF_VOLUME_PROP_NAME, "Volume", VolumePropertyName)
		ReadOptionEntry(CONF_SURFACE_PROP_NAME, "Surface", SurfacePropertyName)

		ReadOptionEntry(CONF_MASS_PROP_NUM_NAME, "MassNumber", MassPropertyNumberName)
		ReadOptionEntry(CONF_MASS_PROP_UOM_NAME, "MassUnit", MassPropertyUnitName)
		ReadOptionEntry(CONF_VOLUME_PROP_NUM_NAME, "VolumeNumber", VolumePropertyNumberName)
		ReadOptionEntry(CONF_VOLUME_PROP_UOM_NAME, "VolumeUnit", VolumePropertyUnitName)
		ReadOptionEntry(CONF_SURFACE_PROP_NUM_NAME, "SurfaceNumber", SurfacePropertyNumberName)
		ReadOptionEntry(CONF_SURFACE_PROP_UOM_NAME, "SurfaceUnit", SurfacePropertyUnitName)

		'sheetmetal options
		ReadOptionEntry(CONF_THICKNESS_UNIT, "mm", ThicknessUnit)
		ReadOptionEntry(CONF_FLAT_PROP_ENABLE, False, EnableSheetMetalPublishFlatDimension)

		' These default property names are stored as written, including their non-ASCII letters,
		' and are used whenever the key is absent.
		ReadOptionEntry(CONF_THICKNESS_PROP_NAME, "Materialstärke", ThicknessPropertyName)
		ReadOptionEntry(CONF_BENDRADIUS_PROP_NAME, "Biegeradius", BendRadiusPropertyName)
		ReadOptionEntry(CONF_FLAT_X_PROP_NAME, "Abwicklung_x_Schnittgröße", FlatXPropertyName)
		ReadOptionEntry(CONF_FLAT_Y_PROP_NAME, "Abwicklung_y_Schnittgröße", FlatYPropertyName)
		
		ReadOptionEntry(CONF_THICKNESS_PROP_NUM_NAME, "MaterialstärkeNumber", ThicknessPropertyNumberName)
		ReadOptionEntry(CONF_THICKNESS_PROP_UOM_NAME, "MaterialstärkeUnit", ThicknessPropertyUnitName)
		ReadOptionEntry(CONF_BENDRADIUS_PROP_NUM_NAME, "BiegeradiusNumber", BendRadiusPropertyNumberName)
		ReadOptionEntry(CONF_BENDRADIUS_PROP_UOM_NAME, "BiegeradiusUnit", BendRadiusPropertyUnitName)
		ReadOptionEntry(CONF_FLAT_X_PROP_NUM_NAME, "Abwicklung_x_SchnittgrößeNumber", FlatXPropertyNumberName)
		ReadOptionEntry(CONF_FLAT_Y_PROP_NUM_NAME, "Abwicklung_y_SchnittgrößeNumber", FlatYPropertyNumberName)
		
		ReadOptionEntry(CONF_BENDS_VAR_NAME, "Bends", BendsVariableName)
		ReadOptionEntry(CONF_MAX_BEND_VAR_NAME, "MaxBendLength", MaxBendLengthVariableName)
		ReadOptionEntry(CONF_CUT_LENGTH_VAR_NAME, "CutLength", CutLengthVariableName)
		ReadOptionEntry(CONF_CUT_VELOCITY_VAR_NAME, "CutVelocity", CutVelocityVariableName)
		ReadOptionEntry(CONF_CUT_TIME_VAR_NAME, "CutTime", CutTimeVariableName)
		' The tripled quotes make the default text include its own surrounding double-quote
		' characters, so the stored default is the formula wrapped in quotes.
		ReadOptionEntry(CONF_CUT_VELOCITY_FORMULA, """Materialstärke * 5.8""", CutVelocityFormula)
		ReadOptionEntry(CONF_CUT_TIME_FORMULA, """CutLength / CutVelocity""", CutTimeFormula)
		ReadOptionEntry(CONF_BENDS_PROP_NAME, "Bends", BendsPropertyName)
		ReadOptionEntry(CONF_MAX_BEND_PROP_NAME, "MaxBendLength", MaxBendLengthPropertyName)
		ReadOptionEntry(CONF_CUT_LENGTH_PROP_NAME, "CutLength", CutLengthPropertyName)
		ReadOptionEntry(CONF_CUT_VELOCITY_PROP_NAME, "CutVelocity", CutVelocityPropertyName)
		ReadOptionEntry(CONF_CUT_TIME_PROP_NAME, "CutTime", CutTimePropertyName)
		
		ReadOptionEntry(CONF_BENDS_PROP_NUM_NAME, "BendsNumber", BendsPropertyNumberName)
		ReadOptionEntry(CONF_MAX_BEND_PROP_NUM_NAME, "MaxBendLengthNumber", MaxBendLengthPropertyNumberName)
		ReadOptionEntry(CONF_MAX_BEND_PROP_UOM_NAME, "MaxBendLengthUnit", MaxBendLengthPropertyUnitName)
		ReadOptionEntry(CONF_CUT_LENGTH_PROP_NUM_NAME, "CutLengthNumber", CutLengthPropertyNumberName)
		ReadOptionEntry(CONF_CUT_LENGTH_PROP_UOM_NAME, "CutLengthUnit", CutLengthPropertyUnitName)
		ReadOptionEntry(CONF_CUT_VELOCITY_PROP_NUM_NAME, "CutVelocityNumber", CutVelocityPropertyNumberName)
		ReadOptionEntry(CONF_CUT_VELOCITY_PROP_UOM_NAME, "CutVelocityUnit", CutVelocityPropertyUnitName)
		ReadOptionEntry(CONF_CUT_TIME_PROP_NUM_NAME, "CutTimeNumber", CutTimePropertyNumberName)
		ReadOptionEntry(CONF_CUT_TIME_PROP_UOM_NAME, "CutTimeUnit", CutTimePropertyUnitName)
		
		' assembly options
		ReadOptionEntry(CONF_ASM_RECAL_DIALOG, False, RecalculationDialog)
		ReadOptionEntry(CONF_SUM_ERROR_MODE, 0, SumErrorMode)
		ReadOptionEntry(CONF_SUM_MASS_MODE, True, SumMassMode)
		ReadOptionEntry(CONF_SUM_VOLUME_MODE, False, SumVolumeMode)
		ReadOptionEntry(CONF_SUM_SURFACE_MODE, 0, SumSurfaceMode)
		' Like all other string defaults, these are returned as is when the key is missing.
		ReadOptionEntry(CONF_SUM_SKIP_PARTS_PROP, "Teamcenter-Elementtyp", SkipRecalculateParProp)
		ReadOptionEntry(CONF_SUM_SKIP_PARTS_PROP_VAL, "Standard", SkipRecalculateParPropValue)
		
		' draft options
		ReadOptionEntry(CONF_DRAFT_MAIN_SCALE_VARIABLE_NAME, "MainScale", DraftMainScaleVariableName)
		ReadOptionEntry(CONF_DRAFT_MAIN_SCALE_PROP_NAME, "MainScaleFactor", DraftMainScaleFactorPropertyName)
		ReadOptionEntry(CONF_DRAFT_MAIN_SCALE_LONG_PROP_NAME, "MainScale", DraftMainScalePropertyName)
		' Integer default 1, read through the Int32 path and converted with CInt.
		ReadOptionEntry(CONF_DRAFT_SHEET_SCALE_UPDATE, 1, DraftSheetScaleUpdate)
		ReadOptionEntry(CONF_DRAFT_SHEET_SIZE, "SheetSize", DraftSheetSizePropertyName)
		
		UserVarOptions = New List(Of String)
		Dim k As Integer = 0
		' Exactly ten keys are read, UserVariable0 to UserVariable9, whether or not they exist.
		' Under Option Strict Off, each Object value is converted to String when added.
		For k = 0 To 9
			myEntry = AddOptionEntry(CONF_USER_VARNAME & k.ToString, CONF_PROPS_OPTION_STD, SaveDefaults)
			UserVarOptions.Add(myEntry.Value)
		Next
		
		'property dialog options
		ReadOptionEntry(CONF_PROPS_SPECIAL_CUSTOMER, "", Customer)
		ReadOptionEntry(CONF_PROPS_SHOW_FAVORITE_MATERIALS, False, ShowFavoriteMaterials)
		' Plain Integer defaults; a stored text such as "2.5" would pass CInt and be rounded to 2
		' using banker's rounding.
		ReadOptionEntry(CONF_PROPS_LABEL_WIDTH, 1400, TitleWidth)
		ReadOptionEntry(CONF_PROPS_VALUE_WIDTH, 3600, FieldWidth)
		' The colors are kept as text; no conversion to a color value happens here.
		ReadOptionEntry(CONF_PROPS_VALUE_COLOR_STD, "&H00FFFF80", FieldColorStd)
		ReadOptionEntry(CONF_PROPS_VALUE_COLOR_MAND, "&H00FFFFFF", FieldColorMandatory)
		
		' i counts the group number; it is incremented before use, so the first key probed ends in
		' 1.
		i = 0
		PropertyName = New List(Of String)
		PropertyAlias = New List(Of String)
		PropertyMandatory = New List(Of String)
		PropertyDefault = New List(Of String)
		PropertyFilenameConnect = New List(Of Boolean)
		propertyOption = New List(Of String)
			
		Dim j As Boolean
		' Only the PropertyName key decides whether a group exists. Example: PropertyName1 to
		' PropertyName3 present and PropertyName4 absent gives three passes that read and a fourth
		' that reads nothing and ends the loop. Any PropertyName5 is then never read, so numbering
		' must be contiguous.
		Do
			i = i + 1
			j = OptionExists(CONF_PROPS_NAME & i.ToString)
			' Group 1 is always read, even when PropertyName1 is absent, so each list ends up with
			' at least one item, filled from the defaults.
			If j Or (Not j And i = 1) Then
				' The other keys of a group are read independently, so a missing Alias or Default
				' for an existing group falls back to its own default without ending the loop.
				myEntry = AddOptionEntry(CONF_PROPS_NAME & i.ToString, "Custom|<Name>", SaveDefaults)
				PropertyName.Add(myEntry.Value)
				myEntry = AddOptionEntry(CONF_PROPS_ALIAS & i.ToString, "<DisplayName>", SaveDefaults)
				PropertyAlias.Add(myEntry.Value)
				' The Integer default 0 makes this an Int32 read; Option Strict Off then converts
				' the value to String for the String list.
				myEntry = AddOptionEntry(CONF_PROPS_MAND & i.ToString, 0, SaveDefaults)
				PropertyMandatory.Add(myEntry.Value)
				myEntry = AddOptionEntry(CONF_PROPS_DEFAULT & i.ToString, "", SaveDefaults)
				PropertyDefault.Add(myEntry.Value)
				' A Boolean default, so the read goes through the Boolean path and the value is
				' added to the Boolean list.
				myEntry = AddOptionEntry(CONF_PROPS_FILENAME & i.ToString, False, SaveDefaults)
				PropertyFilenameConnect.Add(myEntry.Value)
				myEntry = AddOptionEntry(CONF_PROPS_OPTION & i.ToString, CONF_PROPS_OPTION_STD, SaveDefaults)
				propertyOption.Add(myEntry.Value)
			End If
		Loop While j

		' The default separator ";" is the same character used inside the default User entry
		' "WindowsUser;Username".
		ReadOptionEntry(CONF_USER_SEPERATOR, ";", SeparatorCharacter)
		ReadOptionEntry(CONF_USER_STD_USER, "N.N", StandardUsername)
		
		i = 0
		User = New List(Of String)
		
		' Same probing rule as the property loop: stops at the first missing User number, and
		' always yields at least one entry.
		Do
			i = i + 1
			j = OptionExists(CONF_USER_Field & i.ToString)
			If j Or (Not j And i = 1) Then
				myEntry = AddOptionEntry(CONF_USER_Field & i.ToString, "WindowsUser;Username", SaveDefaults)
				User.Add(myEntry.Value)
			End If
		Loop While j
		
		i = 0
		Mapping = New List(Of String)
		KeyProperty = New List(Of String)
		NoDialogWhenKeyMatch = New List(Of Boolean)
		
		' Probes KeyProperty numbers. The NoDialogWhenKeyMatch and Mapping entries of an existing
		' group fall back to their defaults on their own.
		Do
			i = i + 1
			j = OptionExists(CONF_MAPPINGS_KEY_PROP & i.ToString)
			If j Or (Not j And i = 1) Then
				myEntry = AddOptionEntry(CONF_MAPPINGS_KEY_PROP & i.ToString, "Custom|CADENASNORM", SaveDefaults)
				KeyProperty.Add(myEntry.Value)
				myEntry = AddOptionEntry(CONF_MAPPINGS_MATCH_NO_DIALOG & i.ToString, False, SaveDefaults)
				NoDialogWhenKeyMatch.Add(myEntry.Value)
				' The tripled quotes put literal double-quote characters around the default
				' mapping text.
				myEntry = AddOptionEntry(CONF_MAPPINGS_MAPPING & i.ToString, """Zieleigenschaft:<Eigenschaft>text...<Eigenschaft>...""", SaveDefaults)
				Mapping.Add(myEntry.Value)
			End If
		Loop While j

		' Set last, after any SaveDefaults writes above, so that all writing through this profile
		' is finished before it is marked read-only.
		_GlobalProfile.ReadOnly = True
		
	End Sub
	
    ''' <summary>
    ''' Reads one option and records it. When CreateValue is True and the entry is missing, the
    ''' default is written first, so an existing value is never overwritten. The returned entry
    ''' always holds what GetProfileValueByType yields for the key and default.
    ''' </summary>
    Private Function AddOptionEntry(ByVal OptionName As String, ByVal DefaultVal As Object, ByVal CreateValue As Boolean) As OptionEntry
        Dim myEntry As OptionEntry
        ' OptionName must contain a backslash: with none, OptionPath(1) does not exist and
        ' indexing it throws. Any text after a second backslash is ignored.
        Dim OptionPath() As String = OptionName.Split(New Char() {"\"})

        If CreateValue Then
            ' HasEntry guards the write, so only absent entries receive a default.
            If Not _GlobalProfile.HasEntry(OptionPath(0), OptionPath(1)) Then
                SetProfileValueByType(_GlobalProfile, OptionPath(0), OptionPath(1), DefaultVal)
            End If
        End If
		
        myEntry = New OptionEntry(OptionName)
        ' The default's runtime type chooses the read path. For example, "mm" is a String and goes
        ' straight to the profile, while 6 is an Int32.
        myEntry.Value = GetProfileValueByType(_GlobalProfile, OptionPath(0), OptionPath(1), DefaultVal)
        myEntry.SectionName = OptionPath(0)
        myEntry.EntryName = OptionPath(1)
		
        Try
            ' Under Option Strict Off, this compares late-bound. For example, a read value "mm"
            ' against the default "mm" gives True, and "cm" against it gives False.
            myEntry.IsDefault = (myEntry.Value = DefaultVal) 'ist der aktuell eingelesene Wert gleich dem Standartwert?
        Catch ex As Exception
            'myEntry.IsDefault sets to False by default
        End Try
		
        'Überprüfen, ob Entry schon in der Liste war. Wenn nicht neu eintragen
        If Not _OptionsList.ContainsKey(OptionName) Then
            ' Kept only for the first read of a key, so a repeated call returns a new entry while
            ' the record still holds the first one.
            _OptionsList.Add(OptionName, myEntry) 'Nicht anfügen!!! es wird löschen in der GUI nicht korrekt ausgeführt
        End If
		
        Return myEntry
    End Function
	
	
    ''' <summary>
    ''' Chosen for Boolean properties. Because a property is passed ByRef, VB copies it in and
    ''' writes it back after the call, so a failed CBool leaves it at its previous value.
    ''' </summary>
    Private Sub ReadOptionEntry(ByVal OptionName As String, ByVal DefaultVal As Object, ByRef OptionValue As Boolean)
        Dim myEntry As OptionEntry

        myEntry = AddOptionEntry(OptionName, DefaultVal, False)
        Try
            OptionValue = CBool(myEntry.Value)
        Catch ex As Exception
            'OptionValue doesn't get set and holds it value
        End Try
    End Sub
	
	
	
    ''' <summary>
    ''' Chosen for Integer properties; CInt accepts numeric text, and a value that cannot convert
    ''' leaves the property at its prior value.
    ''' </summary>
    Private Sub ReadOptionEntry(ByVal OptionName As String, ByVal DefaultVal As Object, ByRef OptionValue As Integer)
        Dim myEntry As OptionEntry

        myEntry = AddOptionEntry(OptionName, DefaultVal, False)
        Try
            OptionValue = CInt(myEntry.Value)
        Catch ex As Exception
            'OptionValue doesn't get set and holds it value
        End Try
    End Sub
	
    ''' <summary>
    ''' Chosen for String properties. DirectCast succeeds only when the value is already a String;
    ''' any other type throws and is swallowed, leaving the property as it was.
    ''' </summary>
    Private Sub ReadOptionEntry(ByVal OptionName As String, ByVal DefaultVal As Object, ByRef OptionValue As String)
        Dim myEntry As OptionEntry

        myEntry = AddOptionEntry(OptionName, DefaultVal, False)
        Try
            OptionValue = DirectCast(myEntry.Value, String)
        Catch ex As Exception
            'OptionValue doesn't get set and holds it value
        End Try
    End Sub

    ''' <summary>
    ''' Tells whether the section and entry named by a "Section\Entry" key exist in the profile; the
    ''' numbered-group loops use it to find where each group list ends.
    ''' </summary>
    Private Function OptionExists(ByVal OptionName As String) As Boolean
        Dim OptionPath() As String = OptionName.Split(New Char() {"\"})

        ' A key without a backslash is reported as absent instead of throwing, unlike in
        ' AddOptionEntry.
        If OptionPath.Length >= 2 Then
            Return _GlobalProfile.HasEntry(OptionPath(0), OptionPath(1))
        Else
            Return False
        End If

    End Function

	    
    ''' <summary>Reads values of various types</summary>
    ''' <param name="DefaultValue">If the value cannot be read, this value is returned</param>
    ''' <remarks>Numeric values are assumed to be invariant. This function fixes a bug in Framework VALRETIA</remarks>
    Private Function GetProfileValueByType(ByVal TheProfile As Profile, _
                                           ByVal ProfileSect As String, _
                                           ByVal ProfileEntry As String, _
                                           ByVal DefaultValue As Object) As Object


        ' Stays Nothing when a Double or DateTime text fails to parse, since only a successful
        ' parse assigns it.
        Dim ret As Object = Nothing
        ' Allows a sign, surrounding whitespace, a decimal point and thousands separators. For
        ' example, " 1,234.5 " parses to 1234.5 under the en-US culture used below.
        Const NumberStyle As System.Globalization.NumberStyles = _
            System.Globalization.NumberStyles.AllowDecimalPoint _
            Or System.Globalization.NumberStyles.AllowLeadingWhite _
            Or System.Globalization.NumberStyles.AllowTrailingWhite _
            Or System.Globalization.NumberStyles.AllowLeadingSign _
            Or System.Globalization.NumberStyles.AllowTrailingSign _
            Or System.Globalization.NumberStyles.AllowThousands

        ' DefaultValue must not be Nothing, because its type name is needed to choose a branch. VB
        ' integer literals are Int32, so a Double default must be written with a decimal point,
        ' such as 0.0.
        Select Case DefaultValue.GetType.ToString
            ' These three types are read by the profile's own typed GetValue, which also receives
            ' the default.
            Case "System.String", "System.Int32", "System.Boolean"
                'Just let profile do the work
                ret = TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue)

            ' Doubles are read as raw text and parsed with a fixed en-US culture, so a stored
            ' "1.5" means one and a half whatever the machine's regional settings.
            Case "System.Double"
                Dim culInvariant As New System.Globalization.CultureInfo("en-US")
                Dim val As Object
                val = TheProfile.GetValue(ProfileSect, ProfileEntry)
                ' A missing entry returns the default without attempting to parse.
                If val Is Nothing Then
                    ret = DefaultValue
                Else
                    Dim dnumtemp As Double = 0
                    If Double.TryParse(val.ToString, NumberStyle, culInvariant, dnumtemp) Then
                        ret = dnumtemp
                    End If
                End If
            ' Dates are parsed with the same fixed culture, matching the en-US general format that
            ' SetProfileValueByType writes.
            Case "System.DateTime"
                Dim culInvariant As New System.Globalization.CultureInfo("en-US")
                Dim val As Object
                val = TheProfile.GetValue(ProfileSect, ProfileEntry)
                If val Is Nothing Then
                    ret = DefaultValue
                Else
                    Dim datetemp As New DateTime(1900, 1, 1)
                    If DateTime.TryParse(val.ToString, culInvariant, System.Globalization.DateTimeStyles.None, datetemp) Then
                        ret = datetemp
                    End If
                End If
            ' Error 5 is raised for any other default type, so callers may only pass String,
            ' Int32, Boolean, Double or DateTime defaults.
            Case Else
                Err.Raise(5, , "Value Type not supported: " & DefaultValue.GetType.ToString)
        End Select

        Return ret

    End Function

    ''' <summary>
    ''' Saves numerical values culture invariant
    ''' </summary>
    ''' <remarks>This function fixes a bug in Framework VALRETIA</remarks>
    Private Sub SetProfileValueByType(ByVal TheProfile As Profile, _
                                      ByVal ProfileSect As String, _
                                      ByVal ProfileEntry As String, _
                                      ByVal Value As Object)

        ' The same fixed culture as the read side, so that values written here parse back
        ' identically in GetProfileValueByType.
        Dim culInvariant As New System.Globalization.CultureInfo("en-US")
        Dim val As Object

        ' Value must not be Nothing, since its type name selects the branch; this is the
        ' counterpart of the type switch in GetProfileValueByType.
        Select Case Value.GetType.ToString
            Case "System.String", "System.Int32", "System.Boolean"
                'Just let profile do the work
                TheProfile.SetValue(ProfileSect, ProfileEntry, Value)

            Case "System.Double"
                ' The "G" format writes the shortest general form with a period as the decimal
                ' point and no thousands separator. For example, 1234.5 becomes "1234.5".
                val = String.Format(culInvariant, "{0:G}", Value)
                TheProfile.SetValue(ProfileSect, ProfileEntry, val)
            Case "System.DateTime"
                ' Writes the date in en-US general date and time form, so that the en-US parse on
                ' the read side accepts it.
                val = String.Format(culInvariant, "{0:G}", Value)
                TheProfile.SetValue(ProfileSect, ProfileEntry, val)
            ' Unsupported types raise error 5, the same rule as on the read side.
            Case Else
                Err.Raise(5, , "Value Type not supported: " & Value.GetType.ToString)
        End Select


    End Sub

#End Region
	
End Class
