''' <summary>
''' Log levels of the application event handlers, passed to Log_Helper.WriteLog as level (and
''' indent): General is always written, the others from the configured LoggingLevel up.
''' </summary>
Public Enum LogLevels
    General = 0
    Event_PLC = 1
    Dialog = 2
End Enum

''' <summary>Log levels of the unit split (SplitValueProperties).</summary>
Public Enum LoggingLevelConstants
    seLogStatusInfo = 3
    seLogTrace = 4
End Enum

''' <summary>
''' Solid Edge unit types (the numbers of UnitsOfMeasure and variables); seEmpty is the unitless
''' scalar type.
''' </summary>
Public Enum seUnitOfMeasureTypeConstants
    seLinearDistanceUnits = 1
    seMassUnits = 3
    seTimeUnits = 4
    seSurfaceUnits = 13
    seLinearVelocityUnits = 37
    seVolumeUnits = 56
    seEmpty = 58
End Enum

Module ToolConstants
    ''' <summary>Log level of error texts; level 0 is always written.</summary>
    Public Const LOGTEXT_ERROR As Integer = 0
End Module
