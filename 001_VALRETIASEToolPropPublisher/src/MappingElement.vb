''' <summary>
''' Klasse für Einträge in der Mapping-Tabelle (Quell- und Zieleigenschaften)
''' </summary>
Friend Class MappingElement
    Public KeyColl As String
    Public KeyProp As String

    Public KeyValue As String
    ' Die Vergleichseigenschaft: Collection und PropName
    Public KeyCompareColl As String
    Public KeyCompareProp As String

    ''' <summary>
    ''' By default only the existence of the key property is checked.
    ''' </summary>
    Public CompareMode As ECompare = ECompare.CompareExists
    Public NegateCondition As Boolean = False
    Public NoDialogWhenKeyFound As Boolean

    Public DestColl As String = ""
    Public DestProp As String = ""
    ''' <summary>
    ''' The default "string" matches the default of PropertyElement.ValueType.
    ''' </summary>
    Public DestType As String = "string"

    Public PropFieldIndex As Integer

    Public Mapping As String
    ''' <summary>
    ''' The enum values are stored in CompareMode.
    ''' </summary>
    Public Enum ECompare
        NoCompare
        CompareExists
        CompareConstant
        CompareOtherProperty
    End Enum
End Class
