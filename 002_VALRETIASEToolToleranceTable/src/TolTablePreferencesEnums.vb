''' <summary>
''' Höhen Kodex für SE-Tool-Selectionalternativen
''' </summary>
Public Enum EHeightCodeKT
    NONE
    All 'Solid
    All1
    All2
    All3
    All4
    All5
    All6
    All7
End Enum

Public Enum EHeightCoKB
    NONE
    All 'Solid
    All1
    All2
    All3
    All4
    All5
    All6
    All7
End Enum

Public Enum EHeightCoSB
    NONE
    All 'Solid
    All1
    All2
    All3
    All4
    All5
    All6
    All7
End Enum

Public Enum ECoAbmGKT
    NONE
    All 'Solid
    All1
    All2
    All3
    All4
    All5
    All6
    Max
    Min
    Sec
End Enum

Public Enum ECoAbmBemGKT
    NONE
    All 'Solid
    All1
    All2
    All3
    All4
    All5
    All6
    Dummy
End Enum

Public Enum EBereichstyp
    NONE
    AllData 'Solid
End Enum

Public Enum EBearbeitungsstatus
    NONE
    AllData 'Solid
End Enum

Public Enum EDaten2D
    NONE
    AllData 'Solid
End Enum

Public Enum EBemassungsObject
    NONE
    AllObject 'Solid
End Enum

Public Enum EBezugsSpalte
    NONE
    Column1
    Column2
End Enum

''' <summary>
''' Flags, um in den Firmen die Varianten der Firmenspezifischen Tabellen zu definieren
''' </summary>
Public Enum EFirmaListBG
    NONE
    All 'Solid
End Enum

Public Enum EFirmaListEM
    None
    All
End Enum

Public Enum EFirmaListGR
    None
    All
End Enum

''' <summary>
''' Flags für die Auswahlalternativen bei den ehemaligen Planungsdaten 25D
''' </summary>
Public Enum EPlanungsdaten25D
    NONE
End Enum

Namespace TolTablePreferencesEnums

    ''' <summary>
    ''' Start is 0 and Ende is 1. ConverterCornerSelection and MConverterEditDistance turn integer
    ''' parameters into this enum, so reordering the members changes what those parameters select.
    ''' </summary>
    Public Enum ETablePosition
        Start
        Ende
    End Enum

    Public Enum ETableAreaDirection
        Below
        Above
    End Enum

    ''' <summary>
    ''' ConverterTableToVisbility decides for each member which column groups show. A new member
    ''' shows only mode 0 until a case is added there.
    ''' </summary>
    Public Enum ETableForm
        Tolerances
        Limits
        TolerancesLimits
        ToleranceUpperLower
        UpperLower
    End Enum

    ''' <summary>
    ''' ConverterFilterToBool maps parameters 0 to 3 onto these members by position, so keep the
    ''' order.
    ''' </summary>
    Public Enum EDimFilterConstants
        ALL
        WithValue
        WithVariEntry
        WithFunktEntry
    End Enum

    ''' <summary>
    ''' Funktionen können nur auf einen Zentralen Parameter zugreifen
    ''' </summary>
    Public Enum EFunctionParameterConstant
        Without
        Length
        Area
        Volume
    End Enum

    ''' <summary>
    ''' Aktivierung der Toleranzspalten-Funktionalitäten in Abhängigkeit von der Tabellenform
    ''' </summary>
    Public Enum EToleranceActivation
        None
        ToleranceTable
        ToleranceLimitTable
        UpperLowerTable
        ToleranceLimitWithUpperLowerTable
    End Enum
End Namespace
