' Holds the tolerance table settings for a Solid Edge draft sheet and stores them on the sheet as
' one XML string attribute. The constructor sets the defaults, and the Category, DisplayName and
' Description attributes group and label the settings for a property grid. SavePasTabAttributes
' turns the instance into XML with ToXmlString and writes it under a fixed attribute list and
' attribute name. ReadPasTabAttributes reads that string back through FromXmlString. If that parse
' fails, it parses the string as a TolTablePreferences0 and converts the result with
' UpgradeFromPreviousVersion. HasPasTabAttributes and ClearPasTabAttributes test for and delete
' the same attribute, so all four methods depend on the two name constants staying equal.
Imports VALRETIA.SolidEdge.Model
''' <summary>
''' XmlRoot fixes the root element name of the stored XML. Deserialize throws when a stored string
''' has a different root element, and that exception is what sends ReadPasTabAttributes into its
''' older-format branch. Changing this name would make the first parse fail for every sheet saved
''' with the current name.
''' </summary>
<System.Xml.Serialization.XmlRoot("TolTableProperties1")> _
<System.ComponentModel.CategoryAttribute("VALRETIAToolGlobalPreferences")> _
Public Class TolTablePreferences
    ''' <summary>
    ''' Attribute list under which the settings string is kept on the sheet. Read, Save, Has and
    ''' Clear each set this list name before touching the attribute, so all of them address the same
    ''' slot.
    ''' </summary>
    Private Const ATTR_LIST_NAME As String = "PBUSETools"
    ''' <summary>
    ''' Name of the single attribute that holds the whole serialized settings string; every setting
    ''' lives inside this one value.
    ''' </summary>
    Private Const ATTR_NAME_TOL_TAB As String = "TolTableAttr"

    ' low categories first
    Private Const CAT_TABLE As String = "Table"
    ''' <summary>
    ''' The category constants only feed CategoryAttribute, which a property grid uses to group the
    ''' settings; they have no effect on the XML that is stored.
    ''' </summary>
    Private Const CAT_POSITION As String = "TablePosition"
    Private Const CAT_COL As String = "TableColumns"
    Private Const CAT_VAL As String = "ValueOptions"
    Private Const CAT_CELLS As String = "TableCells"
    Private Const CAT_TEXT As String = "TableText"


    ''' <summary>
    ''' This property has no setter, so XmlSerializer skips it and it is never written to or read
    ''' from the sheet. It only reports the format version this class produces.
    ''' </summary>
    Private _ToolPrefsVersion As Integer = 1
    ''' <summary>
    ''' The constructor leaves this at 0, and so does an empty stored string.
    ''' UpgradeFromPreviousVersion sets it to 1, and deserialization takes whatever number was
    ''' stored.
    ''' </summary>
    Private _FilePrefsVersion As Integer = 0

    ''' <summary>
    ''' This property is public read-write, so unlike ToolPrefsVersion it appears in the XML and
    ''' round-trips through the sheet attribute.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Class")> _
    <System.ComponentModel.DisplayName("FilePrefsVersion")> _
    <System.ComponentModel.DescriptionAttribute("Version of these preferences = 1, do NOT change")> _
    Public Property FilePrefsVersion() As Integer
        Get
            Return _FilePrefsVersion
        End Get
        Set(ByVal Value As Integer)
            _FilePrefsVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' BrowsableAttribute(False) hides this from the property grid, and having no setter keeps it
    ''' out of the XML as well.
    ''' </summary>
    <System.ComponentModel.BrowsableAttribute(False)> _
    Public ReadOnly Property ToolPrefsVersion() As Integer
        Get
            Return _ToolPrefsVersion
        End Get
    End Property

    ''' <summary>
    ''' XmlSerializer runs this constructor before it assigns the elements it finds, so any setting
    ''' missing from a stored string keeps the default set here. FromXmlString also returns these
    ''' defaults for an empty string, and the upgrade path starts from them.
    ''' </summary>
    Public Sub New()
        ' Per the property descriptions, each semicolon list gives the current name first,
        ' followed by old names to delete. For example, "Passmaß;Passmass" names the layer
        ' Passmaß, with Passmass listed as an old name.
        TableLayerNames = "Passmaß;Passmass"
        TableGroupNames = "ToleranceTable;Passmass-Tabelle"
        ' TopLeft is the default key point; by their descriptions, LeftT (x) and TopL (y) are the
        ' distances for that corner.
        SelectPos = ETablePosition.TopLeft
        ' All eight corner distances start with the same value, so switching SelectPos to another
        ' corner keeps the same offset.
        BottomL = 0.005
        LeftB = 0.005
        LeftT = 0.005
        TopL = 0.005
        TopR = 0.005
        RightT = 0.005
        RightB = 0.005
        BottomR = 0.005
        AutoAlign = True
        AllowTableMove = True
        ColumnHeaderAtTop = True
        ' ETableForm numbering starts at 1, so the value 0 matches no member of this enum.
        TabellenForm = ETableForm.Tolerances
        ' The five widths and the five alignments below follow one column order: dimension,
        ' tolerances, upper limit, lower limit, limits. The grid shows them as ColWidth1 to
        ' ColWidth5 and ColAlign1 to ColAlign5.
        BreiteMass = 0.024
        BreiteAbmass = 0.024
        BreiteHoechstmass = 0.027
        BreiteMindestmass = 0.027
        BreiteGrenzmass = 0.025
        HAlignMass = ESETextHzAlignment.TextHzAlignCenter
        HAlignAbmass = ESETextHzAlignment.TextHzAlignCenter
        HAlignHoechstmass = ESETextHzAlignment.TextHzAlignCenter
        HAlignMindestmass = ESETextHzAlignment.TextHzAlignCenter
        HAlignGrenzmass = ESETextHzAlignment.TextHzAlignCenter
        ' TolerancesAndClasses is value 1 of EDimFilterConstants. As with ETableForm, no member
        ' has the value 0.
        Filter = EDimFilterConstants.TolerancesAndClasses
        UseSEValueDisplay = True
        ' Decimal places per value kind: 2 for the dimension, 3 for tolerances and 3 for limits.
        RundenMass = 2
        RundenToleranz = 3
        RundenGrenze = 3
        ' SecondaryLanguages is a comma-separated list, so "EN,FR" names EN and FR. The layer and
        ' group name lists use semicolons instead.
        PrimaryLanguage = "DE"
        DoMultiLanguage = False
        SecondaryLanguages = "EN,FR"
        ' The second-language row starts empty, and DoMultiLanguage starts False.
        SecondLanguageRow = String.Empty
        SecondLanguageScale = 0.7
        CellHeight = 0.00573
        RandOffset = 0
        ' LineWidth is stated in metres, so the default 0.00025 is 0.25 mm.
        LineWidth = 0.00025
        LineColor = "BLACK"
        SortAscending = True
        Schriftart = "Solid Edge ISO"
        Schriftgrad = 0.0035
        Schriftfarbe = "BLACK"
    End Sub

    '------------
    ' more specific properties
    '------------

    Private _TableLayerNames As String
    ''' <summary>
    ''' Stored and returned exactly as given; this class does no splitting or checking of the
    ''' semicolon list.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute(CAT_TABLE)> _
    <System.ComponentModel.DisplayName("TableLayerNames")> _
    <System.ComponentModel.DescriptionAttribute("Table Layer Name, use ';' to add old names to delete")> _
    Public Property TableLayerNames() As String
        Get
            Return _TableLayerNames
        End Get
        Set(ByVal Value As String)
            _TableLayerNames = Value
        End Set
    End Property

    Private _TableGroupNames As String
    <System.ComponentModel.CategoryAttribute(CAT_TABLE)> _
    <System.ComponentModel.DisplayName("TableGroupNames")> _
    <System.ComponentModel.DescriptionAttribute("Table Group Name, use ';' to add old names to delete")> _
    Public Property TableGroupNames() As String
        Get
            Return _TableGroupNames
        End Get
        Set(ByVal Value As String)
            _TableGroupNames = Value
        End Set
    End Property

    ''' <summary>
    ''' ETablePosition also has Undefined as value 0. The constructor never assigns Undefined, but a
    ''' stored string may contain it.
    ''' </summary>
    Private _SelectPos As ETablePosition
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("SelectPos")> _
    <System.ComponentModel.DescriptionAttribute("Key Point")> _
    Public Property SelectPos() As TolTablePreferences.ETablePosition
        Get
            Return _SelectPos
        End Get
        Set(ByVal Value As TolTablePreferences.ETablePosition)
            _SelectPos = Value
        End Set
    End Property

    ''' <summary>
    ''' These eight distances give an x and a y for each of the four corners. The name gives the
    ''' corner side first, so BottomL is the y and LeftB is the x for bottom left, and the same
    ''' pattern runs round the table.
    ''' </summary>
    Private _BottomL As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("BottomL")> _
    <System.ComponentModel.DescriptionAttribute("Distance to bottom/left y")> _
    Public Property BottomL() As Double
        Get
            Return _BottomL
        End Get
        Set(ByVal Value As Double)
            _BottomL = Value
        End Set
    End Property

    Private _LeftB As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("LeftB")> _
    <System.ComponentModel.DescriptionAttribute("Distance to bottom/left x")> _
    Public Property LeftB() As Double
        Get
            Return _LeftB
        End Get
        Set(ByVal Value As Double)
            _LeftB = Value
        End Set
    End Property

    Private _LeftT As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("LeftT")> _
    <System.ComponentModel.DescriptionAttribute("Distance to top/left x")> _
    Public Property LeftT() As Double
        Get
            Return _LeftT
        End Get
        Set(ByVal Value As Double)
            _LeftT = Value
        End Set
    End Property

    Private _TopL As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("TopL")> _
    <System.ComponentModel.DescriptionAttribute("Distance to top/left y")> _
    Public Property TopL() As Double
        Get
            Return _TopL
        End Get
        Set(ByVal Value As Double)
            _TopL = Value
        End Set
    End Property

    Private _TopR As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("TopR")> _
    <System.ComponentModel.DescriptionAttribute("Distance to top/right y")> _
    Public Property TopR() As Double
        Get
            Return _TopR
        End Get
        Set(ByVal Value As Double)
            _TopR = Value
        End Set
    End Property

    Private _RightT As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("RightT")> _
    <System.ComponentModel.DescriptionAttribute("Distance to top/right x")> _
    Public Property RightT() As Double
        Get
            Return _RightT
        End Get
        Set(ByVal Value As Double)
            _RightT = Value
        End Set
    End Property

    Private _RightB As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("RightB")> _
    <System.ComponentModel.DescriptionAttribute("Distance to bottom/right x")> _
    Public Property RightB() As Double
        Get
            Return _RightB
        End Get
        Set(ByVal Value As Double)
            _RightB = Value
        End Set
    End Property

    Private _BottomR As Double
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("BottomR")> _
    <System.ComponentModel.DescriptionAttribute("Distance to bottom/right y")> _
    Public Property BottomR() As Double
        Get
            Return _BottomR
        End Get
        Set(ByVal Value As Double)
            _BottomR = Value
        End Set
    End Property

    ''' <summary>
    ''' AutoAlign defaults to True; it has the same category as the corner distances.
    ''' </summary>
    Private _AutoAlign As Boolean
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("AutoAlign")> _
    <System.ComponentModel.DescriptionAttribute("Auto alignment")> _
    Public Property AutoAlign() As Boolean
        Get
            Return _AutoAlign
        End Get
        Set(ByVal Value As Boolean)
            _AutoAlign = Value
        End Set
    End Property

    ''' <summary>
    ''' The grid shows this setting as TableMovable, but the XML element is named after the
    ''' property, AllowTableMove. DisplayName affects only the grid, and the same holds for Form,
    ''' ColWidth, ColAlign, RoundValue and the other renamed entries. Renaming a property, by
    ''' contrast, drops stored values back to their defaults.
    ''' </summary>
    Private _AllowTableMove As Boolean
    <System.ComponentModel.CategoryAttribute(CAT_POSITION)> _
    <System.ComponentModel.DisplayName("TableMovable")> _
    <System.ComponentModel.DescriptionAttribute("Allow Table movement")> _
    Public Property AllowTableMove() As Boolean
        Get
            Return _AllowTableMove
        End Get
        Set(ByVal Value As Boolean)
            _AllowTableMove = Value
        End Set
    End Property

    Private _ColumnHeaderAtTop As Boolean
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColumnHeaderAtTop")> _
    <System.ComponentModel.DescriptionAttribute("Column header at top or bottom")> _
    Public Property ColumnHeaderAtTop() As Boolean
        Get
            Return _ColumnHeaderAtTop
        End Get
        Set(ByVal Value As Boolean)
            _ColumnHeaderAtTop = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses which columns are shown. It is stored by ETableForm member name, not by number.
    ''' </summary>
    Private _TabellenForm As ETableForm
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("Form")> _
    <System.ComponentModel.DescriptionAttribute("Table form, what columns are shown")> _
    Public Property TabellenForm() As TolTablePreferences.ETableForm
        Get
            Return _TabellenForm
        End Get
        Set(ByVal Value As TolTablePreferences.ETableForm)
            _TabellenForm = Value
        End Set
    End Property

    ''' <summary>
    ''' Column width for the dimension column; the four widths below follow the column order noted
    ''' in the constructor.
    ''' </summary>
    Private _BreiteMass As Double
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColWidth1")> _
    <System.ComponentModel.DescriptionAttribute("Col width Dimension")> _
    Public Property BreiteMass() As Double
        Get
            Return _BreiteMass
        End Get
        Set(ByVal Value As Double)
            _BreiteMass = Value
        End Set
    End Property

    Private _BreiteAbmass As Double
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColWidth2")> _
    <System.ComponentModel.DescriptionAttribute("Col width Tolerances")> _
    Public Property BreiteAbmass() As Double
        Get
            Return _BreiteAbmass
        End Get
        Set(ByVal Value As Double)
            _BreiteAbmass = Value
        End Set
    End Property

    Private _BreiteHoechstmass As Double
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColWidth3")> _
    <System.ComponentModel.DescriptionAttribute("Col width upper limit")> _
    Public Property BreiteHoechstmass() As Double
        Get
            Return _BreiteHoechstmass
        End Get
        Set(ByVal Value As Double)
            _BreiteHoechstmass = Value
        End Set
    End Property

    Private _BreiteMindestmass As Double
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColWidth4")> _
    <System.ComponentModel.DescriptionAttribute("Col width lower limit")> _
    Public Property BreiteMindestmass() As Double
        Get
            Return _BreiteMindestmass
        End Get
        Set(ByVal Value As Double)
            _BreiteMindestmass = Value
        End Set
    End Property

    Private _BreiteGrenzmass As Double
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColWidth5")> _
    <System.ComponentModel.DescriptionAttribute("Col width limits")> _
    Public Property BreiteGrenzmass() As Double
        Get
            Return _BreiteGrenzmass
        End Get
        Set(ByVal Value As Double)
            _BreiteGrenzmass = Value
        End Set
    End Property

    ''' <summary>
    ''' Horizontal text alignment for the dimension column, typed with this class's own
    ''' ESETextHzAlignment enum.
    ''' </summary>
    Private _HAlignMass As ESETextHzAlignment
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColAlign1")> _
    <System.ComponentModel.DescriptionAttribute("Col alignment Dimension")> _
    Public Property HAlignMass() As TolTablePreferences.ESETextHzAlignment
        Get
            Return _HAlignMass
        End Get
        Set(ByVal Value As TolTablePreferences.ESETextHzAlignment)
            _HAlignMass = Value
        End Set
    End Property

    Private _HAlignAbmass As ESETextHzAlignment
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColAlign2")> _
    <System.ComponentModel.DescriptionAttribute("Col alignment Tolerances")> _
    Public Property HAlignAbmass() As TolTablePreferences.ESETextHzAlignment
        Get
            Return _HAlignAbmass
        End Get
        Set(ByVal Value As TolTablePreferences.ESETextHzAlignment)
            _HAlignAbmass = Value
        End Set
    End Property

    Private _HAlignHoechstmass As ESETextHzAlignment
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColAlign3")> _
    <System.ComponentModel.DescriptionAttribute("Col alignment upper limit")> _
    Public Property HAlignHoechstmass() As TolTablePreferences.ESETextHzAlignment
        Get
            Return _HAlignHoechstmass
        End Get
        Set(ByVal Value As TolTablePreferences.ESETextHzAlignment)
            _HAlignHoechstmass = Value
        End Set
    End Property

    Private _HAlignMindestmass As ESETextHzAlignment
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColAlign4")> _
    <System.ComponentModel.DescriptionAttribute("Col alignment lower limit")> _
    Public Property HAlignMindestmass() As TolTablePreferences.ESETextHzAlignment
        Get
            Return _HAlignMindestmass
        End Get
        Set(ByVal Value As TolTablePreferences.ESETextHzAlignment)
            _HAlignMindestmass = Value
        End Set
    End Property

    Private _HAlignGrenzmass As ESETextHzAlignment
    <System.ComponentModel.CategoryAttribute(CAT_COL)> _
    <System.ComponentModel.DisplayName("ColAlign5")> _
    <System.ComponentModel.DescriptionAttribute("Col alignment limits")> _
    Public Property HAlignGrenzmass() As TolTablePreferences.ESETextHzAlignment
        Get
            Return _HAlignGrenzmass
        End Get
        Set(ByVal Value As TolTablePreferences.ESETextHzAlignment)
            _HAlignGrenzmass = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses which dimensions enter the table, from the three EDimFilterConstants values.
    ''' </summary>
    Private _Filter As EDimFilterConstants
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("Filter")> _
    <System.ComponentModel.DescriptionAttribute("Filter Dimensions")> _
    Public Property Filter() As TolTablePreferences.EDimFilterConstants
        Get
            Return _Filter
        End Get
        Set(ByVal Value As TolTablePreferences.EDimFilterConstants)
            _Filter = Value
        End Set
    End Property

    Private _UseSEValueDisplay As Boolean
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("UseDimDiplayValue")> _
    <System.ComponentModel.DescriptionAttribute("value like displayed on sheet")> _
    Public Property UseSEValueDisplay() As Boolean
        Get
            Return _UseSEValueDisplay
        End Get
        Set(ByVal Value As Boolean)
            _UseSEValueDisplay = Value
        End Set
    End Property

    ''' <summary>
    ''' Decimal places for the dimension value; the next two properties set them for tolerances and
    ''' limits.
    ''' </summary>
    Private _RundenMass As Integer
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("RoundValue")> _
    <System.ComponentModel.DescriptionAttribute("Round value to n decimals")> _
    Public Property RundenMass() As Integer
        Get
            Return _RundenMass
        End Get
        Set(ByVal Value As Integer)
            _RundenMass = Value
        End Set
    End Property

    Private _RundenToleranz As Integer
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("RoundTolerance")> _
    <System.ComponentModel.DescriptionAttribute("Round tolerances to n decimals")> _
    Public Property RundenToleranz() As Integer
        Get
            Return _RundenToleranz
        End Get
        Set(ByVal Value As Integer)
            _RundenToleranz = Value
        End Set
    End Property

    Private _RundenGrenze As Integer
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("RoundLimit")> _
    <System.ComponentModel.DescriptionAttribute("Round limits to n decimals")> _
    Public Property RundenGrenze() As Integer
        Get
            Return _RundenGrenze
        End Get
        Set(ByVal Value As Integer)
            _RundenGrenze = Value
        End Set
    End Property

    Private _PrimaryLanguage As String
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("PrimaryLanguage")> _
    <System.ComponentModel.DescriptionAttribute("Primary language")> _
    Public Property PrimaryLanguage() As String
        Get
            Return _PrimaryLanguage
        End Get
        Set(ByVal Value As String)
            _PrimaryLanguage = Value
        End Set
    End Property

    ''' <summary>
    ''' Per the description, True uses groups and False uses layers for the language variants; False
    ''' is the default.
    ''' </summary>
    Private _DoMultiLanguage As Boolean
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("DoMultiLanguage")> _
    <System.ComponentModel.DescriptionAttribute("Generate tables in multiple languages (use Groups if True, use Layers if False (old behavior)")> _
    Public Property DoMultiLanguage() As Boolean
        Get
            Return _DoMultiLanguage
        End Get
        Set(ByVal Value As Boolean)
            _DoMultiLanguage = Value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated language codes. Per the description, a layer must exist for each one.
    ''' </summary>
    Private _SecondaryLanguages As String
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("SecondaryLanguages")> _
    <System.ComponentModel.DescriptionAttribute("Comma separated list of desired languages, layer must exist")> _
    Public Property SecondaryLanguages() As String
        Get
            Return _SecondaryLanguages
        End Get
        Set(ByVal Value As String)
            _SecondaryLanguages = Value
        End Set
    End Property


    Private _SecondLanguageRow As String
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("SecondLanguage")> _
    <System.ComponentModel.DescriptionAttribute("Second language row")> _
    Public Property SecondLanguageRow() As String
        Get
            Return _SecondLanguageRow
        End Get
        Set(ByVal Value As String)
            _SecondLanguageRow = Value
        End Set
    End Property

    ''' <summary>
    ''' The default of 0.7 is a plain factor with no unit attached.
    ''' </summary>
    Private _SecondLanguageScale As Double
    <System.ComponentModel.CategoryAttribute(CAT_VAL)> _
    <System.ComponentModel.DisplayName("SecondLanguageScale")> _
    <System.ComponentModel.DescriptionAttribute("Second language scale")> _
    Public Property SecondLanguageScale() As Double
        Get
            Return _SecondLanguageScale
        End Get
        Set(ByVal Value As Double)
            _SecondLanguageScale = Value
        End Set
    End Property

    ''' <summary>
    ''' The old format's LineHeight maps to this property during an upgrade.
    ''' </summary>
    Private _CellHeight As Double
    <System.ComponentModel.CategoryAttribute(CAT_CELLS)> _
    <System.ComponentModel.DisplayName("CellHeight")> _
    <System.ComponentModel.DescriptionAttribute("Cell height")> _
    Public Property CellHeight() As Double
        Get
            Return _CellHeight
        End Get
        Set(ByVal Value As Double)
            _CellHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid, but still written to the XML because it has a public getter and
    ''' setter. The upgrade does not copy it, so it stays 0 there.
    ''' </summary>
    Private _RandOffset As Double
    <System.ComponentModel.BrowsableAttribute(False)> _
    <System.ComponentModel.DescriptionAttribute("Text Padding")> _
    Public Property RandOffset() As Double
        Get
            Return _RandOffset
        End Get
        Set(ByVal Value As Double)
            _RandOffset = Value
        End Set
    End Property

    ''' <summary>
    ''' Line width of the table lines, in metres.
    ''' </summary>
    Private _LineWidth As Double
    <System.ComponentModel.CategoryAttribute(CAT_CELLS)> _
    <System.ComponentModel.DisplayName("LineWidth")> _
    <System.ComponentModel.DescriptionAttribute("Line width (m)")> _
    Public Property LineWidth() As Double
        Get
            Return _LineWidth
        End Get
        Set(ByVal Value As Double)
            _LineWidth = Value
        End Set
    End Property

    Private _LineColor As String
    <System.ComponentModel.CategoryAttribute(CAT_CELLS)> _
    <System.ComponentModel.DisplayName("LineColor")> _
    <System.ComponentModel.DescriptionAttribute("line color")> _
    Public Property LineColor() As String
        Get
            Return _LineColor
        End Get
        Set(ByVal Value As String)
            _LineColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Sort direction: True for ascending, the default.
    ''' </summary>
    Private _SortAscending As Boolean
    <System.ComponentModel.CategoryAttribute(CAT_CELLS)> _
    <System.ComponentModel.DisplayName("SortDirectionAscending")> _
    <System.ComponentModel.DescriptionAttribute("sort direction")> _
    Public Property SortAscending() As Boolean
        Get
            Return _SortAscending
        End Get
        Set(ByVal Value As Boolean)
            _SortAscending = Value
        End Set
    End Property

    ''' <summary>
    ''' The three text settings are copied unchanged by the upgrade from TolTablePreferences0.
    ''' </summary>
    Private _Schriftart As String
    <System.ComponentModel.CategoryAttribute(CAT_TEXT)> _
    <System.ComponentModel.DisplayName("Schriftart")> _
    <System.ComponentModel.DescriptionAttribute("font type")> _
    Public Property Schriftart() As String
        Get
            Return _Schriftart
        End Get
        Set(ByVal Value As String)
            _Schriftart = Value
        End Set
    End Property

    ''' <summary>
    ''' Font size. The default of 0.0035 is a plain number with no unit conversion in this class.
    ''' </summary>
    Private _Schriftgrad As Double
    <System.ComponentModel.CategoryAttribute(CAT_TEXT)> _
    <System.ComponentModel.DisplayName("Schriftgrad")> _
    <System.ComponentModel.DescriptionAttribute("font size")> _
    Public Property Schriftgrad() As Double
        Get
            Return _Schriftgrad
        End Get
        Set(ByVal Value As Double)
            _Schriftgrad = Value
        End Set
    End Property

    Private _Schriftfarbe As String
    <System.ComponentModel.CategoryAttribute(CAT_TEXT)> _
    <System.ComponentModel.DisplayName("Schriftfarbe")> _
    <System.ComponentModel.DescriptionAttribute("line color")> _
    Public Property Schriftfarbe() As String
        Get
            Return _Schriftfarbe
        End Get
        Set(ByVal Value As String)
            _Schriftfarbe = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the settings that both formats share from a TolTablePreferences0, with the old
    ''' LineHeight becoming CellHeight. TableLayerNames, TableGroupNames, AllowTableMove, the five
    ''' language settings and RandOffset are not copied. ReadPasTabAttributes calls this on a
    ''' freshly constructed instance, so those settings keep the constructor defaults.
    ''' </summary>
    Friend Sub UpgradeFromPreviousVersion(ByVal oldCon As TolTablePreferences0)
        With oldCon
            Me.SelectPos = .SelectPos
            Me.AutoAlign = .AutoAlign
            Me.BottomL = .BottomL
            Me.LeftB = .LeftB
            Me.LeftT = .LeftT
            Me.TopL = .TopL
            Me.TopR = .TopR
            Me.RightT = .RightT
            Me.RightB = .RightB
            Me.BottomR = .BottomR

            Me.ColumnHeaderAtTop = .ColumnHeaderAtTop
            Me.TabellenForm = .TabellenForm
            Me.BreiteMass = .BreiteMass
            Me.BreiteAbmass = .BreiteAbmass
            Me.BreiteHoechstmass = .BreiteHoechstmass
            Me.BreiteMindestmass = .BreiteMindestmass
            Me.BreiteGrenzmass = .BreiteGrenzmass

            Me.HAlignMass = .HAlignMass
            Me.HAlignAbmass = .HAlignAbmass
            Me.HAlignHoechstmass = .HAlignHoechstmass
            Me.HAlignMindestmass = .HAlignMindestmass
            Me.HAlignGrenzmass = .HAlignGrenzmass

            Me.Filter = .Filter
            Me.UseSEValueDisplay = .UseSEValueDisplay
            Me.RundenMass = .RundenMass
            Me.RundenToleranz = .RundenToleranz
            Me.RundenGrenze = .RundenGrenze

            ' The older format names this setting LineHeight.
            Me.CellHeight = .LineHeight
            Me.LineWidth = .LineWidth
            Me.LineColor = .LineColor
            Me.SortAscending = .SortAscending

            Me.Schriftart = .Schriftart
            Me.Schriftgrad = .Schriftgrad
            Me.Schriftfarbe = .Schriftfarbe

            ' Marks the result as upgraded. In this class, this is the only place that sets the
            ' file version.
            Me.FilePrefsVersion = 1
        End With
    End Sub

    ''' <summary>
    ''' Instance form of the save, which passes Me to the shared overload.
    ''' </summary>
    Friend Overloads Sub SavePasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet)
        SavePasTabAttributes(DftSheet, Me)
    End Sub
    ''' <summary>
    ''' MemberwiseClone copies every field. All fields are numbers, Booleans, enums or strings, and
    ''' strings cannot be changed in place, so setting a property on the copy leaves the original
    ''' untouched.
    ''' </summary>
    Friend Function ShallowCopy() As TolTablePreferences
        Return Me.MemberwiseClone
    End Function
    ''' <summary>
    ''' Serializes the whole instance to an XML string. On any exception it shows a message box and
    ''' returns Nothing, so callers receive Nothing rather than an exception.
    ''' </summary>
    Private Function ToXmlString() As String
        Dim SerXml As System.Xml.Serialization.XmlSerializer
        Dim StreamWriter1 As System.IO.StringWriter
        Dim XmlString As String
        Try
            ' XmlSerializer writes each public read-write property as an element named after the
            ' property, and enum values as member names.
            SerXml = New System.Xml.Serialization.XmlSerializer(GetType(TolTablePreferences))
            StreamWriter1 = New System.IO.StringWriter
            SerXml.Serialize(StreamWriter1, Me)
            ' A StringWriter keeps its text after Close, so ToString on the next line still
            ' returns the complete XML.
            StreamWriter1.Close()
            XmlString = StreamWriter1.ToString
        Catch GeneralExc As System.Exception
            Windows.Forms.MessageBox.Show(GeneralExc.Message, "Error xml serializer")
            XmlString = Nothing
        End Try
        Return XmlString
    End Function

    ''' <summary>
    ''' Returns the settings stored on the sheet. It returns Nothing when the attribute list is
    ''' empty or when the string parses in neither the current nor the older format.
    ''' </summary>
    Friend Shared Function ReadPasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet) As TolTablePreferences
        Dim SEAttributes1 As VALRETIA.SolidEdge.Model.SEAttributes
        Dim TabAttString As String
        Dim TabAttribute As TolTablePreferences

        SEAttributes1 = New VALRETIA.SolidEdge.Model.SEAttributes()
        SEAttributes1.AttributeListName = ATTR_LIST_NAME
        ' The list is counted first, so the attribute is only fetched when the list has entries.
        If SEAttributes1.AttributesCount(DftSheet) > 0 Then
            TabAttString = SEAttributes1.GetAttributeByName(DftSheet, ATTR_NAME_TOL_TAB)
            Try
                ' An empty attribute string does not throw here, because FromXmlString turns it
                ' into a default instance.
                TabAttribute = FromXmlString(TabAttString)
            Catch XmlDeserializationExc As System.Exception
                Try
                    ' Second attempt: parse the same string as the older format, then carry its
                    ' values into a new instance. If this also throws, the exception is swallowed
                    ' and control falls through.
                    Dim tabprefVersion1 As TolTablePreferences0 = TolTablePreferences0.FromXmlString(TabAttString)
                    Dim tabprefVersion2 As TolTablePreferences = New TolTablePreferences()
                    tabprefVersion2.UpgradeFromPreviousVersion(tabprefVersion1)
                    Return tabprefVersion2
                Catch ex As Exception

                End Try

                ' Reached only when both the current and the older parse have thrown.
                TabAttribute = Nothing
            End Try
        Else
            TabAttribute = Nothing
        End If
        ReadPasTabAttributes = TabAttribute
    End Function

    ''' <summary>
    ''' Does nothing when DftSheet is Nothing. NewTabPreferences must not be Nothing, because
    ''' ToXmlString is called on it. If serialization fails, the message has already been shown and
    ''' Nothing is passed on as the value.
    ''' </summary>
    Public Overloads Shared Sub SavePasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal NewTabPreferences As TolTablePreferences)
        Dim SeAttr As VALRETIA.SolidEdge.Model.SEAttributes
        Dim TableAttr As String
        SeAttr = New VALRETIA.SolidEdge.Model.SEAttributes()
        If (Not (DftSheet) Is Nothing) Then
            SeAttr.AttributeListName = ATTR_LIST_NAME
            TableAttr = NewTabPreferences.ToXmlString()
            SeAttr.SetAttributeByName(DftSheet, ATTR_NAME_TOL_TAB, TableAttr)
        End If

    End Sub

    ''' <summary>
    ''' Parses a string produced by ToXmlString. Unlike ToXmlString, it catches nothing: malformed
    ''' text, a DTD or a foreign root element throws to the caller, and ReadPasTabAttributes relies
    ''' on that to choose the older-format path.
    ''' </summary>
    Friend Shared Function FromXmlString(ByVal serialString As String) As TolTablePreferences

        Dim Deserializer As System.Xml.Serialization.XmlSerializer
        Dim retVal As TolTablePreferences

        Deserializer = New System.Xml.Serialization.XmlSerializer(GetType(TolTablePreferences))
        retVal = Nothing
        ' In Visual Basic, Nothing compared with "" is True, so a Nothing string also yields a
        ' default instance.
        If serialString = "" Then
            retVal = New TolTablePreferences()
        Else
            Dim ReaderSettings As New System.Xml.XmlReaderSettings()
            ' With DtdProcessing set to Prohibit, the reader throws on any DTD in the string, and
            ' with no XmlResolver, external references are not resolved.
            ReaderSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            ReaderSettings.XmlResolver = Nothing
            Using StringReader1 As New System.IO.StringReader(serialString)
                Using XmlReader1 As System.Xml.XmlReader = System.Xml.XmlReader.Create(StringReader1, ReaderSettings)
                    retVal = CType(Deserializer.Deserialize(XmlReader1), TolTablePreferences)
                End Using
            End Using
        End If
        Return retVal

    End Function

    ''' <summary>
    ''' Removes the settings attribute from the sheet. It does nothing when DftSheet is Nothing, and
    ''' it leaves any other attributes in the list alone.
    ''' </summary>
    Public Shared Sub ClearPasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet)
        Dim SeAttr As VALRETIA.SolidEdge.Model.SEAttributes
        SeAttr = New VALRETIA.SolidEdge.Model.SEAttributes()
        If (Not (DftSheet) Is Nothing) Then
            SeAttr.AttributeListName = ATTR_LIST_NAME
            SeAttr.DeleteAttributeByName(DftSheet, ATTR_NAME_TOL_TAB)
        End If

    End Sub
    ''' <summary>
    ''' Reports whether the settings attribute exists. When the list is empty, it returns False
    ''' without calling IsAttributePresent. The attribute's index comes back in AttrIndex, but only
    ''' the Boolean is returned.
    ''' </summary>
    Public Shared Function HasPasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet) As Boolean
        Dim SeAttr As VALRETIA.SolidEdge.Model.SEAttributes
        Dim AttrIndex As Integer
        Dim HasAttributes As Boolean
        SeAttr = New VALRETIA.SolidEdge.Model.SEAttributes()
        SeAttr.AttributeListName = ATTR_LIST_NAME
        If SeAttr.AttributesCount(DftSheet) > 0 Then
            HasAttributes = SeAttr.IsAttributePresent((DftSheet), ATTR_NAME_TOL_TAB, AttrIndex)
        Else
            HasAttributes = False
        End If
        Return HasAttributes
    End Function

    ''' <summary>
    ''' Undefined is 0 and the four corners are 1 to 4. Saved XML holds member names, so renaming a
    ''' member stops older sheets from reading, while reordering members only changes their numbers.
    ''' </summary>
    Public Enum ETablePosition
        Undefined
        BottomLeft
        TopLeft
        TopRight
        BottomRight
    End Enum

    ''' <summary>
    ''' Left, Center and Right take 0 to 2 implicitly. Indent is given 3 and Justify 16 explicitly,
    ''' so the numbers are not contiguous.
    ''' </summary>
    Public Enum ESETextHzAlignment
        TextHzAlignLeft
        TextHzAlignCenter
        TextHzAlignRight
        TextHzAlignIndent = 3
        TextHzAlignJustify = 16
    End Enum

    ''' <summary>
    ''' Numbered from 1, so no member has the value 0.
    ''' </summary>
    Public Enum EDimFilterConstants
        TolerancesAndClasses = 1
        OnlyClasses = 2
        OnlyTolerances = 3
    End Enum

    ''' <summary>
    ''' Five table forms, numbered 1 to 5 with no gaps.
    ''' </summary>
    Public Enum ETableForm
        Tolerances = 1
        Limits = 2
        TolerancesLimits = 3
        ToleranceUpperLower = 4
        UpperLower = 5
    End Enum

    ''' <summary>
    ''' Members are numbered 0 to 4 in the same column order as the width and alignment settings.
    ''' </summary>
    Public Enum ETableColumns
        fitSize ' dimension
        tolerance ' Toleranz  
        limit ' Grenzmaße "50+2/-1"
        max ' höchstmaß aufsteigend als 50,235
        min ' mindestmaße fallend 50,230
    End Enum

End Class
