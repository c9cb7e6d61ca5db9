' Holds the user-editable settings that name the variables and custom properties to publish. These
' cover mass, volume, surface, sheet-metal extras, sheet-metal dimensions, assembly sums and draft
' values, plus two cut formulas. Every default comes from a property or backing-field initializer,
' so a new instance is fully populated. Category and Description attributes group and label each
' member for System.ComponentModel consumers such as a property grid. Most members are
' auto-properties that store any value unchecked. Only ThicknessUnit, SumSurfaceMode and
' SumErrorMode validate in their setters, and no setter reads another member, so properties can be
' assigned in any order.
Imports System.ComponentModel

<CategoryAttribute("VALRETIAToolGlobalPreferences"), _
DisplayName("Preferences Model"), _
DefaultPropertyAttribute("DataSourceForGeneralData")> _
Public Class ToolGlobalPropertiesModel
    ''' <summary>
    ''' The constructor does nothing itself. The initializers on the auto-properties and on the
    ''' fields _ThicknessUnit, _SumSurfaceMode and _SumErrorMode run as part of New, so every
    ''' default is in place before any caller code sets a value. A public parameterless constructor
    ''' also lets reflection-based tools create the object without arguments.
    ''' </summary>
    Public Sub New()
    End Sub
#Region "Physical Properties"
#Region "Property Name and valueName"

    ''' <summary>
    ''' Mass, Volume and Surface share one pattern of three strings: a published-property name, a
    ''' number-property name and a unit-property name. Their defaults are the quantity name, and
    ''' that name with Number or Unit appended. These auto-properties accept any string, including
    ''' Nothing or an empty string. Nothing in this class checks the '!xyz' form; the exclamation
    ''' mark is simply stored as part of the text.
    ''' </summary>
    <CategoryAttribute("PhysicalOptions"), _
    DescriptionAttribute("Name of published property of Mass variable, if empty: no property is published.")> _
    Public Property MassPropertyName() As String = "Mass"

    <CategoryAttribute("PhysicalOptions"), _
   DescriptionAttribute("Name of custom property for number value of Mass, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property MassPropertyNumberName() As String = "MassNumber"

    <CategoryAttribute("PhysicalOptions"), _
   DescriptionAttribute("Name of custom property for UOM value of Mass, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property MassPropertyUnitName() As String = "MassUnit"

    ''' <summary>
    ''' Volume uses the same three-setting pattern as Mass. Its assembly-sum switch is SumVolumeMode
    ''' below, which defaults to False while SumMassMode defaults to True, so a default instance
    ''' sums mass but not volume.
    ''' </summary>
    <CategoryAttribute("PhysicalOptions"), _
    DescriptionAttribute("Name of published property of Volume variable, if empty: no property is published.")> _
    Public Property VolumePropertyName() As String = "Volume"

    <CategoryAttribute("PhysicalOptions"), _
  DescriptionAttribute("Name of custom property for number value of Volume, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
  Public Property VolumePropertyNumberName() As String = "VolumeNumber"

    <CategoryAttribute("PhysicalOptions"), _
  DescriptionAttribute("Name of custom property for UOM value of Volume, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
  Public Property VolumePropertyUnitName() As String = "VolumeUnit"


    ''''''''''
    ' Surface
    ''''''''''

    <CategoryAttribute("PhysicalOptions"), _
    DescriptionAttribute("Name of variable for Surface, use only if Assembly Sum of Surface is desired! Use '!xyz' to delete variable xyz (only ASM).")> _
    Public Property SurfaceVariableName() As String = "Surface"

    ''' <summary>
    ''' Surface is the only physical quantity here that also has a variable-name setting.
    ''' SurfaceVariableName and this property both default to Surface but are separate strings, so
    ''' renaming one leaves the other unchanged.
    ''' </summary>
    <CategoryAttribute("PhysicalOptions"), _
    DescriptionAttribute("Name of published property of Surface variable, if empty: no property is published.")> _
    Public Property SurfacePropertyName() As String = "Surface"

    <CategoryAttribute("PhysicalOptions"), _
   DescriptionAttribute("Name of custom property for number value of Surface, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property SurfacePropertyNumberName() As String = "SurfaceNumber"

    <CategoryAttribute("PhysicalOptions"), _
   DescriptionAttribute("Name of custom property for UOM value of Surface, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property SurfacePropertyUnitName() As String = "SurfaceUnit"

#End Region

#End Region

#Region "SheetMetal ExtraOptions"

#Region "Property Name and valueName"

    ''' <summary>
    ''' Name of variable for Number of SheetMetal bends. If empty: no variable is created, use '!xyz' to delete variable xyz.
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of variable for Number of SheetMetal bends. If empty: no variable is created, use '!xyz' to delete variable xyz. ")> _
   Public Property BendsVariableName() As String = "Bends"

    ''' <summary>
    ''' Each sheet-metal extra pairs a variable name with a published-property name and a
    ''' number-property name, all defaulting to the variable's own name with the suffix.
    ''' MaxBendLength, CutLength, CutVelocity and CutTime also have a unit-property name. Bends has
    ''' none, so only a count without a unit can be named for it.
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of published property of BendsVariableName variable, if empty: no property is published")> _
   Public Property BendsPropertyName() As String = "Bends"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property for number value of SheetMetal bends, if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property BendsPropertyNumberName() As String = "BendsNumber"

    ''' <summary>
    ''' Name of variable for maximal bend length of SheetMetal (requires flat part). If empty: no variable is created, use '!xyz' to delete variable xyz. 
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of variable for maximal bend length of SheetMetal (requires flat part). If empty: no variable is created, use '!xyz' to delete variable xyz. ")> _
   Public Property MaxBendLengthVariableName() As String = "MaxBendLength"

    ''' <summary>
    ''' The default matches MaxBendLengthVariableName, but the two are independent strings. After
    ''' renaming the variable, this property keeps its old text until edited separately.
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of published property of MaxBendLengthVariableName variable, if empty: no property is published")> _
   Public Property MaxBendLengthPropertyName() As String = "MaxBendLength"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property for number value for maximal bend length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property MaxBendLengthPropertyNumberName() As String = "MaxBendLengthNumber"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property for UOM value  for maximal bend length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property MaxBendLengthPropertyUnitName() As String = "MaxBendLengthUnit"

    '  Cut length
    ''' <summary>
    ''' Name of variable for total cut length of SheetMetal (requires flat part) . If empty: no variable is created, use '!xyz' to delete variable xyz 
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of variable for total cut length of SheetMetal (requires flat part) . If empty: no variable is created, use '!xyz' to delete variable xyz ")> _
   Public Property CutLengthVariableName() As String = "CutLength"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of published property of CutLengthVariableName variable, if empty: no property is published")> _
   Public Property CutLengthPropertyName() As String = "CutLength"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property of number value for  total cut length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property CutLengthPropertyNumberName() As String = "CutLengthNumber"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property of UOM value for total cut length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property CutLengthPropertyUnitName() As String = "CutLengthUnit"

    ''' <summary>
    ''' Name of variable cut velocity for SheetMetal (see CutVelocityFormula) . If empty: no variable is created, use '!xyz' if variable xyz will be deleted. 
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of variable cut velocity for SheetMetal (see CutVelocityFormula) . If empty: no variable is created, use '!xyz' if variable xyz will be deleted. ")> _
   Public Property CutVelocityVariableName() As String = "CutVelocity"

    ''' <summary>
    ''' Defaults to the same text as CutVelocityVariableName; changing either one does not update
    ''' the other.
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of published property of CutVelocityVariableName variable, if empty: no property is published")> _
   Public Property CutVelocityPropertyName() As String = "CutVelocity"

    ''' <summary>
    ''' Stored as free text and neither parsed nor checked here. The default multiplies a variable
    ''' named Materialstärke by 5.8, so its result depends on that variable existing under that
    ''' exact name.
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Formula to be used to get the cut velocity from other variables (Ex. Materialstärke * 5.8)")> _
   Public Property CutVelocityFormula() As String = "Materialstärke * 5.8"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property of number value for cut velocity of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property CutVelocityPropertyNumberName() As String = "CutVelocityNumber"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property of UOM value for cut velocity of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property CutVelocityPropertyUnitName() As String = "CutVelocityUnit"

    '  Cut time
    ''' <summary>
    ''' Name of variable cut time for SheetMetal (see CutTimeFormula). If empty: no variable is created, use '!xyz' if variable xyz will be deleted. 
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of variable cut time for SheetMetal (see CutTimeFormula). If empty: no variable is created, use '!xyz' if variable xyz will be deleted. ")> _
   Public Property CutTimeVariableName() As String = "CutTime"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of published property of CutTimeVariableName variable, if empty: no property is published")> _
   Public Property CutTimePropertyName() As String = "CutTime"

    ''' <summary>
    ''' The default divides CutLength by CutVelocity, which are the default values of
    ''' CutLengthVariableName and CutVelocityVariableName. If CutLengthVariableName is changed to,
    ''' say, Length2, this text still reads CutLength / CutVelocity. Both settings must then be
    ''' edited together for the formula to name the new variable.
    ''' </summary>
    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Formula to be used to get the cut time from other variables (Ex. CutLength / CutVelocity")> _
   Public Property CutTimeFormula() As String = "CutLength / CutVelocity"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property of number value for cut time of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property CutTimePropertyNumberName() As String = "CutTimeNumber"

    <CategoryAttribute("SheetMetalExtraOptions"), _
   DescriptionAttribute("Name of custom property of UOM value for cut time of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'")> _
  Public Property CutTimePropertyUnitName() As String = "CutTimeUnit"

#End Region


#End Region

#Region "SheetMetal Options"


    ''' <summary>
    ''' Backing field for ThicknessUnit. Its initial mm matches the setter's fallback, so the
    ''' property reads mm both before any assignment and after a rejected one.
    ''' </summary>
    Private _ThicknessUnit As String = "mm"
    ''' <summary>
    ''' Unit for Sheet Metal thickness and bend radius properties, possible values: mm, cm or m 
    ''' </summary>
    <CategoryAttribute("SheetMetalOptions"), _
    DescriptionAttribute("Unit for Sheet Metal thickness and bend radius properties, possible values: mm, cm or m ")> _
    Public Property ThicknessUnit() As String
        Get
            Return _ThicknessUnit
        End Get
        Set(ByVal value As String)
            ' e is declared only to hand the LengthUnits type to HasEnumDescription. It is never
            ' assigned, so it holds the default value of that enum.
            Dim e As ToolOptionsValues.LengthUnits
            ' When HasEnumDescription returns True, the text is stored exactly as passed,
            ' including its casing. Otherwise the earlier value is dropped and mm is stored. For
            ' example, after an accepted assignment, assigning a text that HasEnumDescription
            ' rejects makes the getter return mm, not the earlier accepted text.
            If ExtensionsEnum.HasEnumDescription(e, value) Then _ThicknessUnit = value Else _ThicknessUnit = "mm"
        End Set
    End Property


    ''' <summary>
    ''' If True then publish variables Abwicklung_x_Schnittgröße und Abwicklung_y_Schnittgröße
    ''' </summary>
    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("If True then publish variables Abwicklung_x_Schnittgröße und Abwicklung_y_Schnittgröße")> _
   Public Property EnableSheetMetalPublishFlatDimension() As Boolean = False

    ''' <summary>
    ''' Thickness and BendRadius each have a published-property name, a number-property name and a
    ''' unit-property name. Their defaults follow the same Number and Unit suffix pattern as the
    ''' physical options.
    ''' </summary>
    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of published property of material thickness variable, if empty: no property is published")> _
   Public Property ThicknessPropertyName() As String = "Thickness"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of published property of bend radius variable, if empty: no property is published.")> _
   Public Property BendRadiusPropertyName() As String = "BendRadius"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of custom property for number value of material thickness, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property ThicknessPropertyNumberName() As String = "ThicknessNumber"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of custom property for UOM value of material thickness, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property ThicknessPropertyUnitName() As String = "ThicknessUnit"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of custom property for number value of Material thickness, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property BendRadiusPropertyNumberName() As String = "BendRadiusNumber"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of custom property for UOM value of bend radius, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
   Public Property BendRadiusPropertyUnitName() As String = "BendRadiusUnit"

    ''' <summary>
    ''' FlatX and FlatY have a published-property name and a number-property name but no
    ''' unit-property name. EnableSheetMetalPublishFlatDimension above is a separate Boolean that
    ''' defaults to False.
    ''' </summary>
    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of published property of Flat x length variable, if empty: no property is published.")> _
   Public Property FlatXPropertyName() As String = "FlatX"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of published property of Flat y length variable, if empty: no property is published.")> _
   Public Property FlatYPropertyName() As String = "FlatY"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of custom property for number value of Flat x length, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
  Public Property FlatXPropertyNumberName() As String = "FlatXNumber"

    <CategoryAttribute("SheetMetalOptions"), _
   DescriptionAttribute("Name of custom property for number value of Flat y length, if empty: no property is created, use = '!xyz' to delete property 'xyz'.")> _
  Public Property FlatYPropertyNumberName() As String = "FLatYNumber"

#End Region


    ''' <summary>
    ''' Backing fields for the two validated enum properties. Each initializer equals the fallback
    ''' in its setter, so a default instance and one given an undefined value read the same.
    ''' </summary>
    Private _SumSurfaceMode As ToolOptionsValues.AsmSumSurfaceMode = ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum
    Private _SumErrorMode As ToolOptionsValues.AsmSumErrorMode = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError

    ''' <summary>
    ''' Off by default; a plain Boolean that no other member here reads or changes.
    ''' </summary>
    <CategoryAttribute("AssemblyOptions"), _
  DescriptionAttribute("If True, show a dialog to ask for assembly recalculation.")> _
    Public Property RecalculationDialog() As Boolean = False

    <CategoryAttribute("AssemblyOptions"), _
    DescriptionAttribute("If True, set property for assembly sum of mass.")> _
        Public Property SumMassMode() As Boolean = True

    <CategoryAttribute("AssemblyOptions"), _
    DescriptionAttribute("If True, set property for assembly sum of volume.")> _
     Public Property SumVolumeMode() As Boolean = False

    <CategoryAttribute("AssemblyOptions"), _
    DescriptionAttribute("Set property for sum of surface of parts and/or sheet metals." & vbCrLf & _
                         "Possible values: NoSurfaceSum, SurfaceSumPSM, SurfaceSumPAR or SurfaceSumAll." & vbCrLf & _
                         "Sum of sub assemblies is saved in variable, see 'PhysicalOptions / SurfaceVariableName' (must be defined).")> _
    Public Property SumSurfaceMode() As ToolOptionsValues.AsmSumSurfaceMode
        Get
            Return _SumSurfaceMode
        End Get
        Set(ByVal value As ToolOptionsValues.AsmSumSurfaceMode)
            ' Enum.IsDefined accepts only a value equal to one of the declared members. An integer
            ' cast to AsmSumSurfaceMode that matches no member is therefore replaced by
            ' NoSurfaceSum rather than stored, and the previous setting is not kept in that case.
            If [Enum].IsDefined(GetType(ToolOptionsValues.AsmSumSurfaceMode), value) = True Then _SumSurfaceMode = value Else _SumSurfaceMode = ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum
        End Set
    End Property


    ''' <summary>
    ''' Error mode for sum calculations: possible values NoErrors OnlyFirstError or AllErrors.
    ''' </summary>
    <CategoryAttribute("AssemblyOptions"), _
   DescriptionAttribute("Error mode for sum calculations: possible values NoErrors OnlyFirstError or AllErrors.")> _
   Public Property SumErrorMode() As ToolOptionsValues.AsmSumErrorMode
        Get
            Return _SumErrorMode
        End Get
        Set(ByVal value As ToolOptionsValues.AsmSumErrorMode)
            ' Same check as SumSurfaceMode, but OnlyFirstError is the fallback. Example: with
            ' SumErrorMode set to AllErrors, assigning CType(n, AsmSumErrorMode) for an n that
            ' matches no member makes the getter return OnlyFirstError, not AllErrors.
            If [Enum].IsDefined(GetType(ToolOptionsValues.AsmSumErrorMode), value) = True Then _SumErrorMode = value Else _SumErrorMode = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError
        End Set
    End Property


    ''' <summary>
    ''' Skip PAR or PSM elements with this property (value see 'SkipRecalculateParPropValue').
    ''' </summary>
    <CategoryAttribute("AssemblyOptions"), _
    DescriptionAttribute("Skip PAR or PSM elements with this property (value see 'SkipRecalculateParPropValue').")> _
    Public Property SkipRecalculateParProp() As String = "Teamcenter-Elementtyp"


    ''' <summary>
    ''' Skip PAR or PSM elements with this property value (property name see 'SkipRecalculateParProp').
    ''' </summary>
    <CategoryAttribute("AssemblyOptions"), _
   DescriptionAttribute("Skip PAR or PSM elements with this property value (property name see 'SkipRecalculateParProp').")> _
   Public Property SkipRecalculateParPropValue() As String = "Standard"


#Region "Draft properties and variables"

    ''' <summary>
    ''' Main Scale variable name
    ''' </summary>
    <CategoryAttribute("DraftOptions"), _
    DescriptionAttribute("Name of variable for main scale (scale of first drawing view).")> _
    Public Property DraftMainScaleVariableName() As String = "MainScale"

    ''' <summary>
    ''' Main Scale property number name
    ''' </summary>
    <CategoryAttribute("DraftOptions"), _
   DescriptionAttribute("Name of custom property for main scale number.")> _
   Public Property DraftMainScalePropertyNumName() As String = " "

    ''' <summary>
    ''' Main Scale property name  
    ''' </summary>
    <CategoryAttribute("DraftOptions"), _
   DescriptionAttribute("Name of custom property for main scale text (e.g. 1:5).")> _
   Public Property DraftMainScalePropertyName() As String = "MainScale"


    ''' <summary>
    ''' Sheet size property name for mainsheet
    ''' </summary>
    <CategoryAttribute("DraftOptions"), _
   DescriptionAttribute("Name of custom property for sheet size name (A1, A4, Legal ...).")> _
   Public Property DraftSheetSizePropertyName() As String = "SheetSize"


    ''' <summary>
    ''' Sheet Count property name
    ''' </summary>
    <CategoryAttribute("DraftOptions"), _
   DescriptionAttribute("Name of custom property for the number of drawing sheets.")> _
   Public Property DraftSheetCountPropertyName() As String = "SheetCount"


    ''' <summary>
    ''' Scale List property name
    ''' </summary>
    <CategoryAttribute("DraftOptions"), _
   DescriptionAttribute("Name of custom property for scale list, e.g. '1:5 (1:1 ; 5:1)'")> _
   Public Property DraftScaleListPropertyName() As String = "ScaleList"


#End Region

End Class
