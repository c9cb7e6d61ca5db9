''' <summary>
''' Groups the enumerations for measurement units and assembly summing options; each unit member
''' carries a Description attribute holding its unit label text, while the summing enums carry none.
''' </summary>
Public Class ToolOptionsValues

    Public Enum MassUnits
        <ComponentModel.Description("kg")> kg = 0
        <ComponentModel.Description("g")> g = 1
    End Enum

    Public Enum LengthUnits
        <ComponentModel.Description("mm")> mm = 0
        <ComponentModel.Description("cm")> cm = 1
        <ComponentModel.Description("m")> m = 2
    End Enum

    Public Enum SurfaceUnits
        ''' <summary>
        ''' Member names drop the caret used in the label, since a caret cannot appear in an
        ''' identifier.
        ''' </summary>
        <ComponentModel.Description("mm^2")> mm2 = 0
        <ComponentModel.Description("cm^2")> cm2 = 1
        <ComponentModel.Description("m^2")> m2 = 2
    End Enum

    Public Enum VolumeUnits
        <ComponentModel.Description("mm^3")> mm3 = 0
        <ComponentModel.Description("cm^3")> cm3 = 1
        <ComponentModel.Description("dm^3")> dm3 = 2
        <ComponentModel.Description("m^3")> m3 = 3
    End Enum

    Public Enum TimeUnits
        <ComponentModel.Description("s")> s = 0
        <ComponentModel.Description("min")> min = 1
    End Enum

    Public Enum VelocityUnits
        ''' <summary>
        ''' Underscores stand in for the label's slash, which an identifier cannot contain.
        ''' </summary>
        <ComponentModel.Description("mm/s")> mm_s = 0
        <ComponentModel.Description("mm/min")> mm_min = 1
        <ComponentModel.Description("m/s")> m_s = 2
        <ComponentModel.Description("m/min")> m_min = 3
    End Enum

    Public Enum AsmSumSurfaceMode
        ''' <summary>
        ''' NoSurfaceSum is zero, so an unset variable of this type holds it.
        ''' </summary>
        NoSurfaceSum = 0
        SurfaceSumPSM = 1
        SurfaceSumPAR = 2
        SurfaceSumAll = 3
    End Enum

    Public Enum AsmSumErrorMode
        ''' <summary>
        ''' At -1, NoErrors differs from the zero default, which makes an unset variable
        ''' OnlyFirstError.
        ''' </summary>
        NoErrors = -1
        OnlyFirstError = 0 'stop at the first error
        AllErrors = 1 'go through the whole assembly and collect all errors
    End Enum

End Class
