Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Module SplitValueProperties

	''' <summary>
	''' Dim X(1) gives two elements (0 and 1). Every other table has one element, so any
	''' UnitSubIndex above 0 fails for them.
	''' </summary>
	Dim TLengthUnit(1) As ToolUnit
	Dim TMassUnit(0) As ToolUnit
	Dim TVolumeUnit(0) As ToolUnit
	Dim TSurfaceUnit(0) As ToolUnit
	Dim TVelocityUnit(0) As ToolUnit
	Dim TTimeUnit(0) As ToolUnit

	Friend DecimalPlaces As Integer

	''' <summary>Initialize the units for split element calculations from the global configuration options</summary>
	''' <param name="MyConfig">Actual configuration data</param>
	''' <history>
	''' </history>
	Public Sub InitConfiguration(ByVal MyConfig As MyProgramOptions)
		' The tables start out holding Nothing. This method must run before GetFactorAndUnit, or
		' reading .Factor there throws. Fresh objects also reset Factor to 0 on every reload.
		TLengthUnit(0) = New ToolUnit
		TLengthUnit(1) = New ToolUnit
		TMassUnit(0) = New ToolUnit
		TVolumeUnit(0) = New ToolUnit
		TSurfaceUnit(0) = New ToolUnit
		TVelocityUnit(0) = New ToolUnit
		TTimeUnit(0) = New ToolUnit

		DecimalPlaces = -1

		With MyConfig.GlobalConfigMain
			DecimalPlaces = .RoundNumbers
			'gesonders Thickness, weil immer am Ende der Liste
			GetUnit(seUnitOfMeasureTypeConstants.seMassUnits, .MassUnit)
			GetUnit(CInt(seUnitOfMeasureTypeConstants.seVolumeUnits), .VolumeUnit)
			GetUnit(CInt(seUnitOfMeasureTypeConstants.seSurfaceUnits), .SurfaceUnit)
			GetUnit(seUnitOfMeasureTypeConstants.seLinearDistanceUnits, .LengthUnit)
			' Slot 1 of the length table holds the thickness unit and slot 0 the general length
			' unit. Callers pick the slot through UnitSubIndex, so these two indexes must stay in
			' step with the callers.
			GetUnit(seUnitOfMeasureTypeConstants.seLinearDistanceUnits, MyConfig.GlobalConfigModel.ThicknessUnit, 1)
			GetUnit(CInt(seUnitOfMeasureTypeConstants.seLinearVelocityUnits), .VelocityUnit)
			GetUnit(CInt(seUnitOfMeasureTypeConstants.seTimeUnits), .TimeUnit)
		End With
	End Sub

	Public Sub GetUnit(SEUnitType As Integer, sConfigUnit As String, Optional UnitSubIndex As Int16 = 0)
		' Logged at trace level so each configured unit and its slot can be checked in the log.
		g_Logging.WriteLog("CONF", LoggingLevelConstants.seLogTrace, 0, "Unit Type: " & SEUnitType & " = " & sConfigUnit & "(" & UnitSubIndex & ")")
		Select Case SEUnitType
			Case seUnitOfMeasureTypeConstants.seLinearDistanceUnits
				' Only the upper bound is checked. An index past the table shows a modal message
				' and leaves the table unchanged, and configuration continues with the next unit.
				If UnitSubIndex < TLengthUnit.Count Then
					Dim LengthEnum As ToolOptionsValues.LengthUnits
					With TLengthUnit(UnitSubIndex)
						.Name = sConfigUnit
						.EnumValue = GetByEnumDescription(LengthEnum, sConfigUnit)
						' A description that matches none of these cases leaves Factor at its
						' default of 0. Every converted length then becomes 0 while the unit name
						' is still written.
						Select Case .EnumValue
							Case ToolOptionsValues.LengthUnits.mm
								.Factor = 1000
							Case ToolOptionsValues.LengthUnits.cm
								.Factor = 100
							Case ToolOptionsValues.LengthUnits.m
								.Factor = 1
						End Select
					End With
				Else
					MsgBox("kein Unit type " & SEUnitType & " mit Index " & UnitSubIndex)
				End If
			Case seUnitOfMeasureTypeConstants.seMassUnits
				If UnitSubIndex < TMassUnit.Count Then
					Dim MassEnum As ToolOptionsValues.MassUnits
					With TMassUnit(UnitSubIndex)
						.Name = sConfigUnit
						.EnumValue = GetByEnumDescription(MassEnum, sConfigUnit)
						Select Case .EnumValue
							Case ToolOptionsValues.MassUnits.kg
								.Factor = 1
							Case ToolOptionsValues.MassUnits.g
								.Factor = 1000
						End Select
					End With
				Else
					MsgBox("kein Unit type " & SEUnitType & " mit Index " & UnitSubIndex)
				End If
			Case seUnitOfMeasureTypeConstants.seVolumeUnits
				If UnitSubIndex < TVolumeUnit.Count Then
					Dim VolumeEnum As ToolOptionsValues.VolumeUnits
					With TVolumeUnit(UnitSubIndex)
						.Name = sConfigUnit
						.EnumValue = GetByEnumDescription(VolumeEnum, sConfigUnit)
						Select Case .EnumValue
							Case ToolOptionsValues.VolumeUnits.mm3
								' 1000 ^ 3 is evaluated as a Double, 1e9. A value of 0.002 times
								' this factor gives 2000000 before rounding.
								.Factor = 1000 ^ 3
							Case ToolOptionsValues.VolumeUnits.cm3
								.Factor = 1000 ^ 2
							Case ToolOptionsValues.VolumeUnits.dm3
								.Factor = 1000
							Case ToolOptionsValues.VolumeUnits.m3
								.Factor = 1
						End Select
					End With
				Else
					MsgBox("kein Unit type " & SEUnitType & " mit Index " & UnitSubIndex)
				End If
			Case seUnitOfMeasureTypeConstants.seSurfaceUnits
				If UnitSubIndex < TSurfaceUnit.Count Then
					Dim SurfaceEnum As ToolOptionsValues.SurfaceUnits
					With TSurfaceUnit(UnitSubIndex)
						.Name = sConfigUnit
						.EnumValue = GetByEnumDescription(SurfaceEnum, sConfigUnit)
						Select Case .EnumValue
							Case ToolOptionsValues.SurfaceUnits.mm2
								.Factor = 1000 ^ 2
							Case ToolOptionsValues.SurfaceUnits.cm2
								.Factor = 100 ^ 2
							Case ToolOptionsValues.SurfaceUnits.m2
								.Factor = 1
						End Select
					End With
				Else
					MsgBox("kein Unit type " & SEUnitType & " mit Index " & UnitSubIndex)
				End If
			Case seUnitOfMeasureTypeConstants.seLinearVelocityUnits
				If UnitSubIndex < TVelocityUnit.Count Then
					Dim VelocityEnum As ToolOptionsValues.VelocityUnits
					With TVelocityUnit(UnitSubIndex)
						.Name = sConfigUnit
						.EnumValue = GetByEnumDescription(VelocityEnum, sConfigUnit)
						Select Case .EnumValue
							Case ToolOptionsValues.VelocityUnits.mm_s
								.Factor = 1000
							Case ToolOptionsValues.VelocityUnits.mm_min
								.Factor = 60000
							Case ToolOptionsValues.VelocityUnits.m_s
								.Factor = 1
							Case ToolOptionsValues.VelocityUnits.m_min
								.Factor = 60
						End Select
					End With
				Else
					MsgBox("kein Unit type " & SEUnitType & " mit Index " & UnitSubIndex)
				End If
			Case seUnitOfMeasureTypeConstants.seTimeUnits
				If UnitSubIndex < TTimeUnit.Count Then
					Dim TimeEnum As ToolOptionsValues.TimeUnits
					With TTimeUnit(UnitSubIndex)
						.Name = sConfigUnit
						.EnumValue = GetByEnumDescription(TimeEnum, sConfigUnit)
						Select Case .EnumValue
							Case ToolOptionsValues.TimeUnits.s
								.Factor = 1
							Case ToolOptionsValues.TimeUnits.min
								.Factor = 1 / 60
						End Select
					End With
				Else
					MsgBox("kein Unit type " & SEUnitType & " mit Index " & UnitSubIndex)
				End If
			Case Else
				' A unit type with no table here is reported but not stored. GetFactorAndUnit then
				' returns False for it.
				MsgBox("Fehler: Einheit nicht unterstützt")
		End Select
	End Sub


	''' <summary>SetSplitProperties: Value will be calculated and set in the document file property or as variable in the variable table</summary>
	''' <param name="SplitElement">Split element definition</param>
	''' <param name="dValue">The value in Solid Edge internal units</param>
	''' <param name="oDoc">The SE Solid Edge document</param>
	''' <param name="oUOM">Solid Edge UnitsOfMeasure oUOM object</param>
	''' <param name="bUseSEUnits">True: Solid Edge units, False: configured units</param>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' </history>
	Public Sub SetSplitUnitProperties(ByVal SplitElement As VarSplitElement, ByVal dValue As Double, ByVal oDoc As Object, ByVal oUOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure, bUseSEUnits As Boolean, Optional ByVal UnitSubIndex As Integer = 0)
		Dim UnitString As String = ""
		' Local variable for the calculated value
		Dim dCalculatedValue As Double


		' Both guards return before IndentLog, so every IndentLog below has its matching
		' UnindentLog.
		If SplitElement Is Nothing Then Exit Sub
		If SplitElement.PropValRealName = "" Then Exit Sub
		g_Logging.IndentLog()
		g_Logging.LoggingModule = "SPLT"
		g_Logging.WriteLog("SPLT", LoggingLevelConstants.seLogStatusInfo, String.Format("Set Prop.: {0} , unit type: {1}, value: {2}, round: {3}", SplitElement.ToString(), SplitElement.UnitType, dValue, SplitElement.ValueRoundDecimals))


		' Calculating the new value
		dCalculatedValue = CalculateValueAndUnit(dValue, SplitElement, bUseSEUnits, oUOM, UnitSubIndex, UnitString)
		' Set property in document or variable
		VALRETIA.SolidEdge.Basic.SEProperties.SetDocCustomProperty(oDoc, SplitElement.PropValRealName, dCalculatedValue)
		' The unit text is stored in its own custom property next to the value.
		' RemoveSplitProperties deletes the same pair.
		VALRETIA.SolidEdge.Basic.SEProperties.SetDocCustomProperty(oDoc, SplitElement.PropUOMName, UnitString)

		g_Logging.WriteLog("SPLT", LoggingLevelConstants.seLogStatusInfo, String.Format("Set Prop.: {0}, Unit: {1}>, value: {2:0.#######} {3}", SplitElement.PropValRealName, SplitElement.PropUOMRealName, dCalculatedValue, UnitString))

		g_Logging.UnindentLog()
	End Sub

	''' <summary>RemoveSplitProperties entfernt die mit einem Splitelement gesetzten Eigenschaft, so dass diese bei Ausschließung zu keinem Fehler führt.</summary>
	''' <param name="SplitElement">Split element definition</param>
	''' <param name="oDoc">The SE Solid Edge document</param>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' </history>
	Public Sub RemoveSplitProperties(ByVal SplitElement As VarSplitElement, ByVal oDoc As Object)
		If SplitElement Is Nothing Then Exit Sub
		If SplitElement.PropValRealName = "" Then Exit Sub
		g_Logging.IndentLog()
		g_Logging.LoggingModule = "SPLT"
		g_Logging.WriteLog("SPLT", LoggingLevelConstants.seLogStatusInfo, String.Format("Remove prop.: {0} ", SplitElement.ToString))

		' The value property and the unit property are deleted by the same names
		' SetSplitUnitProperties writes, so the pair is always removed together.
		VALRETIA.SolidEdge.Basic.SEProperties.DeleteDocCustomProperty(oDoc, SplitElement.PropValRealName)
		VALRETIA.SolidEdge.Basic.SEProperties.DeleteDocCustomProperty(oDoc, SplitElement.PropUOMName)
		g_Logging.UnindentLog()
	End Sub

	''' <summary>CalculateValueAndUnit: Calculate value and UnitString based in given input.</summary>
	''' <param name="dValue">The value in Solid Edge internal units</param>
	''' <param name="SplitElement">Split element definition</param>
	''' <param name="UOM">Solid Edge UnitsOfMeasure interface</param>
	''' <returns>The calculated value</returns>
	''' <remarks>Based on the input over the calculation, round and format conversion, the new value or text will be returned.
	''' </remarks>
	''' <history>
	''' </history>
	Private Function CalculateValueAndUnit(ByVal dValue As Double, ByVal SplitElement As VarSplitElement, ByVal UseSEUnits As Boolean, ByVal UOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure, UnitSubIndex As Integer, ByRef UnitString As String) As Double
		Dim dUOMValue As Double
		Dim dCalculatedValue As Double
		Dim RoundDecim As Integer
		Dim LocalValueFactor As Double


		If UseSEUnits Then
			'Wert mit rounding und unit aus SE holen
			If UOM IsNot Nothing Then
				' In this branch Solid Edge's own formatting decides the rounding, so
				' ValueRoundDecimals is not applied.
				GetValueAndUnit(UOM.FormatUnit(SplitElement.UnitType, dValue).ToString, dUOMValue, UnitString)
				dCalculatedValue = dUOMValue
			Else
				' Without a UnitsOfMeasure object the value is 0 and the unit stays empty. The
				' document still receives both properties.
				dCalculatedValue = 0
			End If
		Else
			'Round and set unit in front
			If Not GetFactorAndUnit(SplitElement.UnitType, UnitSubIndex, LocalValueFactor, UnitString) Then
				g_Logging.WriteLog("SPLT", LoggingLevelConstants.seLogStatusInfo, "No unit defined with index: " & UnitSubIndex & ", unit type: " & SplitElement.UnitType)
				' On this exit the function returns the Double default of 0, and UnitString keeps
				' the caller's value. The caller therefore writes 0 and an empty unit.
				Exit Function
			End If
			' The raw value is multiplied, never divided, by the configured factor. For example,
			' 0.25 with Factor 1000 gives 250, which is then rounded to ValueRoundDecimals places.
			dUOMValue = dValue * LocalValueFactor

			RoundDecim = SplitElement.ValueRoundDecimals
			dCalculatedValue = CalcRound(dUOMValue, RoundDecim)
		End If

		Return dCalculatedValue
	End Function


	''' <summary>GetFactorAndUnit - Unitfactor to SE internal value from defined propertie unit </summary>
	''' <param name="UnitType">UnitType of the split element</param>
	''' <param name="ValueFactor">factor to the SE internal value</param>
	''' <param name="Unit">unit as string</param>
	''' <remarks></remarks>
	''' <history>
	''' </history>
	Private Function GetFactorAndUnit(UnitType As Integer, UnitSubIndex As Integer, ByRef ValueFactor As Double, ByRef Unit As String) As Boolean

		Select Case UnitType
			' An empty unit type passes the value through unchanged apart from rounding, with no
			' unit text.
			Case seUnitOfMeasureTypeConstants.seEmpty
				ValueFactor = 1
				Unit = ""
				Return True
			Case seUnitOfMeasureTypeConstants.seLinearDistanceUnits
				If UnitSubIndex < TLengthUnit.Count Then
					ValueFactor = TLengthUnit(UnitSubIndex).Factor
					Unit = TLengthUnit(UnitSubIndex).Name
					Return True
				Else
					Return False
				End If
			Case seUnitOfMeasureTypeConstants.seMassUnits
				If UnitSubIndex < TMassUnit.Count Then
					ValueFactor = TMassUnit(UnitSubIndex).Factor
					Unit = TMassUnit(UnitSubIndex).Name
					Return True
				Else
					Return False
				End If
			Case seUnitOfMeasureTypeConstants.seVolumeUnits
				If UnitSubIndex < TVolumeUnit.Count Then
					ValueFactor = TVolumeUnit(UnitSubIndex).Factor
					Unit = TVolumeUnit(UnitSubIndex).Name
					Return True
				Else
					Return False
				End If
			Case seUnitOfMeasureTypeConstants.seSurfaceUnits
				If UnitSubIndex < TSurfaceUnit.Count Then
					ValueFactor = TSurfaceUnit(UnitSubIndex).Factor
					Unit = TSurfaceUnit(UnitSubIndex).Name
					Return True
				Else
					Return False
				End If
			Case seUnitOfMeasureTypeConstants.seLinearVelocityUnits
				If UnitSubIndex < TVelocityUnit.Count Then
					ValueFactor = TVelocityUnit(UnitSubIndex).Factor
					Unit = TVelocityUnit(UnitSubIndex).Name
					Return True
				Else
					Return False
				End If
			Case seUnitOfMeasureTypeConstants.seTimeUnits
				If UnitSubIndex < TTimeUnit.Count Then
					ValueFactor = TTimeUnit(UnitSubIndex).Factor
					Unit = TTimeUnit(UnitSubIndex).Name
					Return True
				Else
					Return False
				End If
			Case Else
				Return False
		End Select
	End Function


	''' <summary>GetValueAndUnit - Seperate value from unit from the UOM string</summary>
	''' <param name="UOMString">string from SE UnitsOfMeasure FormatUnit instance</param>
	''' <param name="Value">value as double</param>
	''' <param name="Unit">unit as string</param>
	''' <remarks></remarks>
	''' <history>
	''' </history>
	Private Sub GetValueAndUnit(UOMString As String, ByRef Value As Double, ByRef Unit As String)
		Dim i As Integer
		Dim sValue As String

		g_Logging.IndentLog()
		g_Logging.LoggingModule = "SPLT"

		Unit = ""
		' The string is split at the first space only. "12.5 mm" gives 12.5 and "mm", and "12.5 kg
		' m" gives 12.5 and "kg m". With no space, the whole string is parsed and Unit stays "".
		i = InStr(1, UOMString, " ")
		If i > 0 Then
			sValue = Left(UOMString, i - 1)
			Unit = Mid(UOMString, i + 1)
		Else
			sValue = UOMString
		End If
		' TryParse uses the current culture's number format. On failure Value becomes 0 and no
		' error is raised.
		Double.TryParse(sValue, Value)

		g_Logging.WriteLog("SPLT", LoggingLevelConstants.seLogStatusInfo, "Get Value and Unit: " & UOMString & "==> Value: " & Value.ToString & " " & Unit)

		g_Logging.UnindentLog()
	End Sub

End Module

Class ToolUnit
	Public Property Name As String
	Public Property EnumValue As Integer
	Public Property Factor As Double

	Public Overrides Function ToString() As String
		Return String.Format("Name: {0}, Enum: {1}, Factor: {2}", Name, EnumValue, Factor)
	End Function
End Class

''' <summary>
''' Tool base values which change with each tool.
''' </summary>
''' <remarks></remarks>
''' <history>
''' 
''' </history>
Module ToolBase
	''' <summary>
	''' Use following constants for installation management.
	''' For SE versions use value of solidEdgeFramework.lib.ProductVersion casted as Integer.
	''' </summary>
	Public Const MY_SE_VERSION As Integer = 223
	''' <summary>
	''' This must hold the same number as MY_SE_VERSION. The registry sub path is built from this
	''' string, while RegistryPath and GetToolSEVersion use the integer.
	''' </summary>
	Public Const MY_SE_VERSION_STR As String = "223"
	''' <summary>
	''' Used as index in the registry to find the correct language and to create
	''' the log file.
	''' </summary>
	Public Const MY_TOOL_INDEX As Integer = 7
	''' <summary>
	''' Name of the construction tool as defined in the registry. (max. 31 characters)
	''' </summary>
	Public Const MY_SHORT_NAME As String = "AdvProp"
	''' <summary>
	''' Name of the tool as it will be displayd in the menu list.
	''' </summary>
	''' <remarks></remarks>
	Public Const MY_NAME As String = "Property Publisher"
	''' <summary>
	''' Description of the tool as it is displayd in the Add-In manager in Solid Edge.
	''' </summary>
	''' <remarks></remarks>
	Public Const MY_DESC As String = "Fill file properties and variables with values (Part, SheetMetal, Assembly, drawing, variables, combinations, dialog)"
	''' <summary>
	''' Number of commands implemented.
	''' </summary>
	''' <remarks></remarks>
	Public Const MY_TOOL_COMMAND_COUNT As Integer = 0

	Public Const MY_TOOL_UID As String = "{F7E6D44C-5109-4c97-A531-D690E1DCC603}"
	Friend Const GLOBAL_PREF_CLASS_CAT = "VALRETIAToolGlobalPreferences"

	''' <summary>
	''' When translating Property Publisher into another language enter this two letter
	''' language identify for the language here. Use "en-US" for English.
	''' </summary>
	''' <remarks></remarks>
	Public Const MY_TOOL_DEFAULT_LANGUAGE As String = "en-US"

	''' <summary>
	''' Do not change the following line after release, the language and the configuration information
	''' depends on this path. It is not used for path creation but only for the language file path.
	''' </summary>
	''' <remarks>"Software\VALRETIA\SE Tools\Version 16\Tools"</remarks>
	Private Const PRIVATE_REG_SUB_PATH = "Software\VALRETIA\SE Tools\Version " & MY_SE_VERSION_STR & "\Tools"
	''' <summary>
	''' Do not change the following line after release, the configuration file path.
	''' This is not used for path creation but only for the configuration file path.
	''' </summary>
	''' <remarks>"VALRETIA\VALRETIA_Tools"</remarks>
	Private Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "VALRETIA\VALRETIA_Tools"

	''' <summary>
	''' Change only the file name not the extension. The extension should remain .log
	''' </summary>
	''' <remarks></remarks>
	Public Const LOG_FILE_NAME As String = MY_SHORT_NAME & "Publish.log"

	''' <summary>
	''' Variable comment for updated or new variables. The comment must be unique for all installed
	''' tools. Use this comment for all routines which change the variable table.
	''' </summary>
	''' <remarks></remarks>
	Public Const VARIABLE_COMMENT As String = "VALRETIA " & MY_SHORT_NAME & "Publisher, published this variable"

	''' <summary>
	''' Variable comment for old (replaced variables). The comment must be unique for all installed
	''' tools.
	''' </summary>
	''' <remarks></remarks>
	Public Const VARIABLE_OLD_COMMENT As String = "VALRETIA " & MY_SHORT_NAME & "Publisher, old variable, do not use"

	Public Const VARIABLE_ERROR_VAR_COMMENT As String = "VALRETIA " & MY_SHORT_NAME & "Publisher, variable not defined: "

	''' <summary>
	''' Variable comment for invalid values. The comment must be unique for all installed
	''' tools.
	''' </summary>
	''' <remarks></remarks>
	Public Const VARIABLE_ERROR_COMMENT As String = "VALRETIA " & MY_SHORT_NAME & "Publisher, value not valid"


	''' <summary>
	''' Tool dependent custom properties
	''' </summary>
	''' <remarks></remarks>
	Public Const PHYS_VERSION_NUMBER As String = "__PAP_Phys_Version"

	''' <summary>
	''' SE custom property type marker, used for file properties of SE
	''' </summary>
	''' <remarks></remarks>
	Public Const SE_Proptype_Long As Integer = 3
	''' <summary>
	''' These codes match the OLE property-set VARTYPE values: 3 VT_I4, 5 VT_R8, 11 VT_BOOL, 30
	''' VT_LPSTR and 64 VT_FILETIME.
	''' </summary>
	Public Const SE_Proptype_Double As Integer = 5
	Public Const SE_Proptype_Boolean As Integer = 11
	Public Const SE_Proptype_String As Integer = 30
	Public Const SE_Proptype_Date As Integer = 64
	''' <summary>
	''' SE custom property type marker as string, used for modifying variables by messages in result script 
	''' </summary>
	''' <remarks></remarks>
	Public Const TYPE_NAME_Long As String = "Long"
	Public Const TYPE_NAME_Short As String = "Short"
	Public Const TYPE_NAME_Integer As String = "Integer"
	Public Const TYPE_NAME_Double As String = "Double"
	Public Const TYPE_NAME_Single As String = "Single"
	Public Const TYPE_NAME_Boolean As String = "Boolean"
	Public Const TYPE_NAME_String As String = "String"
	Public Const TYPE_NAME_Date As String = "Date"
	<DllImportAttribute("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
		Public Function SetParent(ByVal hWndChild As Int32, ByVal hWndNewParent As Int32) As Int32
	End Function

	''' <summary>
	''' Returns the correct language file path and adjusts the path for development and operation use.
	''' </summary>
	''' <remarks></remarks>
	Friend Function GetLanguageSource(Startpath As String) As String
		Dim sPath As String = ""
		' The language files are one folder above the actual /Tools folder
		Dim oLang As New System.IO.DirectoryInfo(Startpath)
		Dim sLangPath As String
		' The comparison ignores case. A start folder "C:\X\Tools" gives "C:\X\Languages", and any
		' other folder gets "\Languages" appended to itself.
		If oLang.Name.ToLower = "tools" Then
			sLangPath = oLang.Parent.FullName
		Else
			sLangPath = oLang.FullName
		End If


		sLangPath &= "\Languages"

		sPath = sLangPath

		oLang = Nothing

		Return sPath
	End Function

	''' <summary>
	''' Adjust the path and add the private registry path containing the configuration information
	''' </summary>
	''' <remarks></remarks>
	Friend Function RegistryPath() As String

		' Be careful with the device configuration, the configuration is located in the template
		' path and you must adjust this path when changing hte version.

		Return "VALRETIA\SE Tools\Version " & MY_SE_VERSION & "\Tools\" & MY_SHORT_NAME
	End Function

	Friend Sub ReleaseCOM(ByVal this As Object)
		' Release every COM object that is created.
		If this IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(this) Then
			' ReleaseComObject decrements the runtime callable wrapper's count. Passing an object
			' that is not a COM object throws ArgumentException.
			System.Runtime.InteropServices.Marshal.ReleaseComObject(this)
		End If
	End Sub


	''' <summary>
	''' GetSEObjectCOMType uses Reflection to late-bound get the 'Type' property of the COM Object.
	''' This is used because of the very slow DirectCast used for every property access of the Solid Edge
	''' objects. The return value is be enough for the code to decide which type is active.
	''' </summary>
	''' <param name="SEObject"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function GetSEObjectCOMType(ByRef SEObject As Object) As Integer
		Try
			' Late binding reads the COM "Type" property without casting to a specific Solid Edge
			' interface.
			Return CInt(SEObject.GetType().InvokeMember("Type", System.Reflection.BindingFlags.GetProperty, Nothing, SEObject, Nothing))
		Catch ex As Exception
			' Any failure, including a Nothing argument, returns 0. Callers cannot tell that apart
			' from an object whose Type is 0.
			Return 0
		End Try
	End Function


End Module
''' <summary>
''' Provide tool specific informations for the menu and the information in the AdD-In dialog box of 
''' Solid Edge.
''' </summary>
''' <remarks></remarks>
Public Class VALRETIAToolInfo
	Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo

	''' <summary>
	''' These defaults apply until SetMyLanguage replaces them with the translated texts.
	''' </summary>
	Private m_ToolName As String = ToolBase.MY_NAME
	Private m_ToolDescription As String = ToolBase.MY_DESC
	Private m_Nls As VALRETIA.Framework.Text.NLS
	Private m_culture As String

	''' <summary>
	''' Get the actual language assigned to this tool.
	''' </summary>
	''' <returns></returns>
	''' <remarks>
	''' Waring: When this function is called during registration of the DLL as COM object for Solid Edge
	''' the language file is not set. If you call the registration again after changing something in the
	''' language file the files are not read or changed. If you want to use a coustom language change the
	''' language file priority in the registration routine.
	''' </remarks>
	Public Function GetLanguage() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.GetLanguage
		' The language is loaded only on the first call. Later calls return the cached culture
		' even if the language files have changed since.
		If m_Nls Is Nothing Then
			m_Nls = New VALRETIA.Framework.Text.NLS
			m_culture = SetMyLanguage(ToolBase.MY_TOOL_DEFAULT_LANGUAGE)

		End If

		Return m_culture
	End Function

	''' <summary>
	''' Set the tool language to the specified one. The language file is located at
	''' the VALRETIATools path under the right setup.
	''' </summary>
	''' <remarks>
	''' This overload is not used in most cases.
	''' </remarks>
	Public Sub SetLanguage(ByVal Language As String) Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.SetLanguage
		' Unlike GetLanguage, this always reloads the language, reusing the existing NLS instance.
		If m_Nls Is Nothing Then
			m_Nls = New VALRETIA.Framework.Text.NLS
		End If
		m_culture = SetMyLanguage(Language)
	End Sub

	''' <summary>
	''' Get the short name (max. 31 characters) for this tool.
	''' This short name should be unique for all third party tool providers for one 
	''' specific Solid Edge version.
	''' </summary>
	''' <returns>Name of the tool to be used as file name and register name.</returns>
	''' <remarks>Rules for short name:
	''' - max. 31 characters
	''' - allowed characters: letters (a-z), digits (0-9), underscore (_)
	''' - should start with en expression of the VALRETIA company
	''' - should end with an expression for the actual version (15, r2, r3,...) if
	'''   the name is included in a Solid Edge command (in command.xml) file.
	''' </remarks>
	Public Function GetToolShortName() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.GetToolShortName

		Return ToolBase.MY_SHORT_NAME

	End Function

	''' <summary>
	''' Get the tool name.
	''' </summary>
	''' <returns>Name of the tool as it is displayed in the Add-In menu in Solid Edge.</returns>
	''' <remarks></remarks>
	Public Function GetToolName() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.GetToolName

		Return m_ToolName

	End Function

	''' <summary>
	''' Get the tool description.
	''' </summary>
	''' <returns>Description of the tool as it is displayed in the Add-In manager in Solid Edge.</returns>
	''' <remarks></remarks>
	Public Function GetToolDescription() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.GetToolDescription

		Return m_ToolDescription

	End Function

	''' <summary>
	''' Get the index for the tool.
	''' The index should be unique between tools. The best way is to get a valid one from VALRETIA.
	''' </summary>
	''' <returns>An integer for the tool index or 0 if the tool index is undefined.</returns>
	''' <remarks>This int is used to identify your tool over some Solid Edge API calls</remarks>
	Public Function GetToolIndex() As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.GetToolIndex

		Return ToolBase.MY_TOOL_INDEX

	End Function

	''' <summary>
	''' Get a unique id for your tool as string.
	''' This key will be used to identify your tool in the Solid Edge Toolbox folder. All especially
	''' handled options must be stored under this key in the following folder at the time of writing (V15):
	''' Microsoft/SolidEdge/Version150.0/ToolBox/{ToolKey}/YourOptionIdentifier
	''' This key must be unique. You can get a unique ID by calling the .NET: System.Guid.NewGuid().toString()
	''' or via the menu in Visual Studio .NET: Tools/CreateGUID
	''' You can get at any time a new GUID, but once Property Publisher is published together with
	''' Solid Edge, the tool key must not change.
	''' </summary>
	''' <returns>
	''' A unique tool key for your tool.
	''' </returns>
	''' <remarks>This same key will be used to be added to the Solid Edge Addins key</remarks>
	Public Function GetToolKey() As String Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.GetToolKey

		Return ToolBase.MY_TOOL_UID

	End Function

	''' <summary>
	''' Get the Solid Edge version which is implemented and supported by the third party development.
	''' The value 15 is equal to Version150.0 in the registry, made as Solid Edge Version 2007
	''' The value 16 shall be equal to Version160.0 in the registry, deliverd with NX5
	''' </summary>
	''' <returns>Solid Edge version as integer</returns>
	''' <remarks>This version value will be used to set the SE registry path (see above)</remarks>
	Public Function GetToolSEVersion() As Integer Implements Global.VALRETIATool.VALRETIAToolInterfaces1.IPBUToolInfo.GetToolSEVersion

		Return ToolBase.MY_SE_VERSION

	End Function

	''' <summary>
	''' Set the language and the message file path for the actual tool.
	''' </summary>
	''' <param name="Culture"></param>
	''' <returns>The assigned language.</returns>
	''' <remarks>
	''' If something is wrong, the the English language will be used.
	''' </remarks>
	Private Function SetMyLanguage(ByVal Culture As String) As String

		Dim Lang As String
		Dim RC As Integer

		m_Nls.LangFilePath = ""
		m_Nls.AppName = ToolBase.MY_SHORT_NAME
		' The language path is derived from the add-in's own folder, so Tools and Languages must
		' stay siblings, or Languages must sit inside that folder.
		m_Nls.LangFilePath = GetLanguageSource(My.Application.Info.DirectoryPath)

		m_Nls.Language = Culture
		Lang = m_Nls.Language
		If m_Nls.LastError <> "" Then
			MsgBox("Language file error: " & m_Nls.LastError, MsgBoxStyle.Exclamation, ToolBase.MY_NAME)
			' Try the default language
			If Culture <> "en-US" Then
				m_Nls.Language = "en-US"
				If m_Nls.LastError <> "" Then
					MsgBox("Language file error: " & m_Nls.LastError, MsgBoxStyle.Exclamation, ToolBase.MY_NAME)
					Lang = ""
				Else
					Lang = "en-US"
				End If
			End If

		End If
		Dim FoundError As Boolean
		m_ToolName = m_Nls.GetNLString("VALRETIATool.ToolName", RC)
		' A missing or faulty key (RC > 0) falls back to the built-in English constants, so name
		' and description are never left empty.
		If RC > 0 Then m_ToolName = ToolBase.MY_NAME
		m_ToolDescription = m_Nls.GetNLString("VALRETIATool.ToolDesc", RC)
		If RC > 0 Then m_ToolDescription = ToolBase.MY_DESC

		If FoundError Then
			Return ""
		End If

		Return Lang
	End Function


	''' <summary>
	''' Show an error message box about the language if a key was not found.
	''' </summary>
	''' <param name="RC">Return Value from the GetNLString function. 0 is ok, all other values indicates an error.</param>
	''' <param name="Tip">Key of the language entry.</param>
	''' <param name="FoundError">Flag to indicate if a language error was detected.</param>
	''' <remarks>The flag FoundError must have a false as starting value.</remarks>
	Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Tip As String, ByRef FoundError As Boolean)
		Dim ErrString As String = ""
		' A nonzero RC outside 1 to 3 still shows a message box, with empty text, and still sets
		' FoundError.
		If RC <> 0 Then
			If RC = 1 Then
				ErrString = "Key: " & Tip & " not found"
			ElseIf RC = 2 Then
				ErrString = "Substitute error: " & Tip
			ElseIf RC = 3 Then
				' "&Rf&Rb": First replacement item: entry value: <not found or recursive found entry>
				ErrString = "Value error: " & Tip
			End If
			MsgBox(ErrString, MsgBoxStyle.Exclamation, ToolBase.MY_NAME)
			FoundError = True
		End If
	End Sub

End Class
