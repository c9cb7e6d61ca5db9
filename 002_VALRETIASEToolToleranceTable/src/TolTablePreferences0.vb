Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Saved text must have this root element, so changing the string stops older saved settings
''' from loading. The class name itself can change freely.
''' </summary>
<XmlRoot("TolTableProperties")>
Public Class TolTablePreferences0
#Region " - - - Attributes - - - "

    Private Const ATTR_LIST_NAME As String = "PBUSETools"   ' - - - WOLF-1004
    Private Const ATTR_NAME_TOL_TAB As String = "TolTableAttr"
    ''' <summary>
    ''' These lists start out empty rather than Nothing. The XmlSerializer reuses an existing
    ''' list instance and appends the read items to it, so after loading, each list holds only
    ''' what the text contained.
    ''' </summary>
    <Browsable(False)> Public Property TextHeadersSecLang As New List(Of String)
    <Browsable(False)> Public Property LangList As New List(Of String)
    <Browsable(False)> Public Property Decimals As New List(Of KeyValuePair(Of Integer, String))
    <Browsable(False), DisplayName("LineWidthList")> Public Property LineWidthList As New List(Of KeyValuePair(Of String, Double))
    <Browsable(False)> Public Property FontList As New List(Of String) ' so far for wpf
    <Browsable(False)> Public Property AlignmentList As New List(Of KeyValuePair(Of TolTablePreferences.ESETextHzAlignment, String))
    <Browsable(False)> Public Property TableColumnsList As New List(Of KeyValuePair(Of TolTablePreferences.ETableForm, String))
    ''' <summary>
    ''' Each inner list is one row of cell texts.
    ''' </summary>
    <Browsable(False)> Public Property SampleDataArray As New List(Of List(Of String))

    <Browsable(False)> Public Property SheetInfoWPF As String

#Disable Warning S3237, S2365

    ''' <summary>
    ''' The ClsTab Position on sheet. 1...LU, 2...LO, 3...RO, 4...RU as displayed in WPF Combobox
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Key Point"),
     DisplayName("SelectPos")> Public Property SelectPos As ETablePosition = VALRETIA.SETool.ToleranceTable.TolTablePreferences0.ETablePosition.TopLeft


    ''' <summary>
    ''' Vertikaler Abstand 1. Punkt links unten
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Distance to bottom/left y"),
     DisplayName("BottomL")> Public Property BottomL As Double = 0.005

    ''' <summary>
    ''' Horizontaler Abstand des 1. Punkts links unten
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Distance to bottom/left x"),
     DisplayName("LeftB")> Public Property LeftB As Double = 0.005


    ''' <summary>
    ''' Horizontaler Abstand des 1. Punkts links oben 
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Distance to top/left x"),
     DisplayName("LeftT")> Public Property LeftT As Double = 0.005

    ''' <summary>
    ''' Vertikaler Abstand des 1. Punkts links oben
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Distance to top/left y"),
     DisplayName("TopL")> Public Property TopL As Double = 0.005

    ''' <summary>
    ''' Vertikaler Abstand des 1. Punkts rechts oben
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Distance to top/right y"),
     DisplayName("TopR")> Public Property TopR As Double = 0.005

    ''' <summary>
    ''' Horizontaler Abstand des 1. Punkts rechts oben
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Distance to top/right x"),
     DisplayName("RightT")> Public Property RightT As Double = 0.005

    ''' <summary>
    ''' Horizontaler Abstand des 1. Punkts rechts unten
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
       Description("Distance to bottom/right x"),
       DisplayName("RightB")> Public Property RightB As Double = 0.005

    ''' <summary>
    ''' Vertikaler Abstand des 1. Punkts rechts unten
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
       Description("Distance to bottom/right y"),
       DisplayName("BottomR")> Public Property BottomR As Double = 0.005

    ''' <summary>
    ''' Automatische Punktzuweisung
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Auto alignment"),
     DisplayName("AutoAlign")> Public Property AutoAlign As Boolean = True

    ''' <summary>
    ''' The ClsTab Position on sheet. 1...LU, 2...LO, 3...RO, 4...RU as displayed in property grid.
    ''' Sollte sich das ändern, so ist hier die Anpaßung der Spalte "Value" in der datagridview 
    ''' 3. Spalte "Beschreibung" erforderlich
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)> Public Property SelectPosWPF As ETablePosition

    ''' <summary>
    ''' The WPF mirror properties have no initialisers. A new or freshly loaded instance
    ''' therefore holds 0, False or Nothing in any of them the text did not carry, not the
    ''' defaults of the property-grid counterparts. SelectPosWPF likewise starts as Undefined.
    ''' </summary>
    <Browsable(False)> Public Property BottomLWPF As Double
    <Browsable(False)> Public Property LeftBWPF As Double
    <Browsable(False)> Public Property LeftTWPF As Double
    <Browsable(False)> Public Property TopLWPF As Double
    <Browsable(False)> Public Property TopRWPF As Double
    <Browsable(False)> Public Property RightTWPF As Double
    <Browsable(False)> Public Property RightBWPF As Double
    <Browsable(False)> Public Property BottomRWPF As Double
    <Browsable(False)> Public Property AutoAlignWPF As Boolean
    <Browsable(False)> Public Property NoAutoAlignWPF As Boolean

    ''' <summary>
    ''' Spaltenkopf oben
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Column header at top or bottom"),
     DisplayName("ColumnHeaderAtTop")> Public Property ColumnHeaderAtTop As Boolean = True

    ''' <summary>
    ''' Tabellenform
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Table form, what columns are shown"),
     DisplayName("Form")> Public Property TabellenForm As ETableForm = ETableForm.Tolerances

    ''' <summary>
    ''' Spaltenbreite Maß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col width Dimension"),
     DisplayName("ColWidth1")> Public Property BreiteMass As Double = 0.01

    ''' <summary>
    ''' Spaltenbreite Toleranz
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col width Tolerances"),
     DisplayName("ColWidth2")> Public Property BreiteAbmass As Double = 0.01

    ''' <summary>
    ''' Spaltenbreite Oberes Maß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col width upper limit"),
     DisplayName("ColWidth3")> Public Property BreiteHoechstmass As Double = 0.01

    ''' <summary>
    ''' Spaltenbreite Unteres Maß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col width lower limit"),
     DisplayName("ColWidth4")> Public Property BreiteMindestmass As Double = 0.01

    ''' <summary>
    ''' Spaltenbreite Groesstes und kleinstes Maß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col width limits"),
     DisplayName("ColWidth5")> Public Property BreiteGrenzmass As Double = 0.01

    ''' <summary>
    ''' Spaltenausrichtung Maß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col alignment Dimension"),
     DisplayName("ColAlign1")> Public Property HAlignMass As ESETextHzAlignment = ESETextHzAlignment.TextHzAlignCenter

    ''' <summary>
    ''' Spaltenausrichtung Toleranz
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col alignment Tolerances"),
     DisplayName("ColAlign2")> Public Property HAlignAbmass As ESETextHzAlignment = ESETextHzAlignment.TextHzAlignCenter

    ''' <summary>
    ''' Spaltenausrichtung Oberes Maß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col alignment upper limit"),
     DisplayName("ColAlign3")> Public Property HAlignHoechstmass As ESETextHzAlignment = ESETextHzAlignment.TextHzAlignCenter

    ''' <summary>
    ''' Spaltenausrichtung Unteres Maß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col alignment lower limit"),
     DisplayName("ColAlign4")> Public Property HAlignMindestmass As ESETextHzAlignment = ESETextHzAlignment.TextHzAlignCenter

    ''' <summary>
    ''' Grenz- und Endmaß
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Col alignment limits"),
     DisplayName("ColAlign5")> Public Property HAlignGrenzmass As ESETextHzAlignment = ESETextHzAlignment.TextHzAlignCenter

    ''' <summary>
    ''' number of columns of tolTable, 5, 4 or 3 - kann nicht als Einstellung sichtbar gemacht werden. 
    ''' Andererseits muß der Wert "lebendig" bleiben, sobald die Tabellenform umgeschalten wird
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)> Public Property ColumnCount As Integer

    ''' <summary>
    ''' Like the other WPF mirrors, these start at 0, False or Undefined-equivalent values until
    ''' copied. ColumnCount above also starts at 0.
    ''' </summary>
    <Browsable(False)> Public Property ColumnHeaderAtTopWPF As Boolean
    <Browsable(False)> Public Property ColumnHeaderAtBottomWPF As Boolean
    <Browsable(False)> Public Property TabellenFormWPF As ETableForm
    <Browsable(False)> Public Property BreiteMassWPF As Double
    <Browsable(False)> Public Property BreiteAbmassWPF As Double
    <Browsable(False)> Public Property BreiteHoechstmassWPF As Double
    <Browsable(False)> Public Property BreiteMindestmassWPF As Double
    <Browsable(False)> Public Property BreiteGrenzmassWPF As Double
    <Browsable(False)> Public Property HAlignMassWPF As ESETextHzAlignment
    <Browsable(False)> Public Property HAlignAbmassWPF As ESETextHzAlignment
    <Browsable(False)> Public Property HAlignHoechstmassWPF As ESETextHzAlignment
    <Browsable(False)> Public Property HAlignMindestmassWPF As ESETextHzAlignment
    <Browsable(False)> Public Property HAlignGrenzmassWPF As ESETextHzAlignment

    ''' <summary>
    ''' GeoTol und/oder Maß 1 2 oder 3
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Filter Dimensions"),
     DisplayName("Filter")> Public Property Filter As EDimFilterConstants = EDimFilterConstants.TolerancesAndClasses

    ''' <summary>
    ''' Schalter für Maß und Toleranz Format auf Zeichnung oder im Ableitungswizard ein oder aus
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("value like displayed on sheet"),
     DisplayName("UseDimDiplayValue")> Public Property UseSEValueDisplay As Boolean = True

    ''' <summary>
    ''' Anzahl der Nachkommastellen wenn UseSEValueDisplay=False
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Round value to n decimals"),
     DisplayName("RoundValue")> Public Property RundenMass As Integer = 2

    ''' <summary>
    ''' Anzahl der Nachkommastellen wenn UseSEValueDisplay=False
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Round tolerances to n decimals"),
     DisplayName("RoundTolerance")> Public Property RundenToleranz As Integer = 3

    ''' <summary>
    ''' Anzahl der Nachkommastellen wenn UseSEValueDisplay=False
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Round limits to n decimals"),
     DisplayName("RoundLimit")> Public Property RundenGrenze As Integer = 3


    ''' <summary>
    ''' The rounding mirrors start at 0, not the 2 and 3 decimals their counterparts default to.
    ''' </summary>
    <Browsable(False)> Public Property FilterWPF As EDimFilterConstants
    <Browsable(False)> Public Property UseSEValueDisplayWPF As Boolean
    <Browsable(False)> Public Property RundenMassWPF As Integer
    <Browsable(False)> Public Property RundenToleranzWPF As Integer
    <Browsable(False)> Public Property RundenGrenzeWPF As Integer
    <Browsable(False)> Public Property SecondLanguageWPF As String

    ''' <summary>
    ''' Zeilenhöhe
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Cell height"),
     DisplayName("Height")> Public Property LineHeight As Double = 0.00573

    ''' <summary>
    ''' Liniendstärke der Tabelle in M
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("Line width (m)"),
     DisplayName("LineWidth")> Public Property LineWidth As Double = 0.00025

    ''' <summary>
    ''' Linienfarbe
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("line color"),
     DisplayName("LineColor")> Public Property LineColor As String = "BLACK"

    ''' <summary>
    ''' No, king of outdated at least will be ignored, the direction 1...OID up, 0...top down
    ''' </summary>
    ''' <returns></returns>
    <Category("ClsTab"),
     Description("sort direction"),
     DisplayName("SortDirection")> Public Property SortAscending As Boolean = True

    ''' <summary>
    ''' Zeilenhöhe
    ''' </summary>
    ''' <returns></returns>
    <Browsable(False)> Public Property LineHeightWPF As Double
    ''' <summary>
    ''' LineWidth is in metres, so the default 0.00025 is 0.25 mm.
    ''' </summary>
    <Browsable(False), DisplayName("LineWidthWPF")> Public Property LineWidthWPF As Double
    <Browsable(False), DisplayName("SortAscendingWPF")> Public Property SortAscendingWPF As Boolean

    '##### For future use #####
    <Category("ClsTab"),
     Description("font type"),
     DisplayName("Schriftart")> Public Property Schriftart As String = "Solid Edge ISO"

    <Category("ClsTab"),
      Description("font size"),
      DisplayName("Schriftgrad")> Public Property Schriftgrad As Double = 0.0035

    <Category("ClsTab"),
     Description("line color"),
     DisplayName("Schriftfarbe")> Public Property Schriftfarbe As String = "BLACK"


    <Browsable(False)> Public Property SchriftartWPF As String
    <Browsable(False)> Public Property SchriftgradWPF As Double
    <Browsable(False)> Public Property SchriftfarbeWPF As String


    ''' <summary>
    ''' Builds a settings object from text written by an XmlSerializer for this type. An empty
    ''' string gives an instance with all declared defaults. Elements missing from the text also
    ''' keep their defaults, because the constructor runs before the read values are applied.
    ''' </summary>
    Friend Shared Function FromXmlString(serialString As String) As TolTablePreferences0
        Dim ser As XmlSerializer = New XmlSerializer(GetType(TolTablePreferences0))
        Dim result As TolTablePreferences0

        ' In Visual Basic, comparing with "" is also True for Nothing, so a Nothing argument
        ' yields default settings instead of an exception.
        If serialString = "" Then
            result = New TolTablePreferences0()
        Else
            Dim sr As StringReader = New StringReader(serialString)
            ' Malformed text or a different root element makes Deserialize throw
            ' InvalidOperationException, and the exception passes to the caller.
            result = CType(ser.Deserialize(sr), TolTablePreferences0)
            sr.Close()
        End If

        Return result
    End Function


#Enable Warning S3237, S2365

#End Region ' - - - Attributes - - -


#Region " - - - Constants and Enumerations - - - "

    ''' <summary>
    ''' The XmlSerializer writes enum members by name, so renaming a member breaks loading of
    ''' saved text that uses the old name. Changing only a numeric value does not.
    ''' </summary>
    Public Enum ESETextHzAlignment
        TextHzAlignLeft = 0
        TextHzAlignCenter = 1
        TextHzAlignRight = 2
        TextHzAlignIndent = 3
        ''' <summary>
        ''' &amp;O20 is octal, that is 16, not 20.
        ''' </summary>
        TextHzAlignJustify = &O20
    End Enum



    ''' <summary>
    ''' With no explicit values, the members number from 0 in declaration order: fitSize = 0 up
    ''' to min = 4. Reordering them changes their integer values.
    ''' </summary>
    Public Enum ETableColumns
        fitSize
        tolerance
        limit
        max
        min
    End Enum

    ''' <summary>
    ''' The values overlap as bits. TolerancesLimits (3) is Tolerances Or Limits, and UpperLower
    ''' (5) is Tolerances Or ToleranceUpperLower. A bit test for Tolerances, such as HasFlag, is
    ''' therefore also True for 3 and 5, but not for 4.
    ''' </summary>
    <Flags>
    Public Enum ETableForm
        ''' <summary>
        ''' Tolerances is the default for TabellenForm.
        ''' </summary>
        Tolerances = 1
        Limits = 2
        TolerancesLimits = 3
        ToleranceUpperLower = 4
        UpperLower = 5
    End Enum

    ''' <summary>
    ''' 1 to 4 run counter-clockwise from bottom left, matching the LU, LO, RO, RU order named
    ''' in the SelectPos summary. Undefined (0) is what a property of this type holds without an
    ''' initialiser.
    ''' </summary>
    Public Enum ETablePosition
        Undefined = 0
        BottomLeft = 1
        TopLeft = 2
        TopRight = 3
        BottomRight = 4
    End Enum


    ''' <summary>
    ''' Konstanten der Maßfilter - 1 = Maß u. GeoTol; 2 = nur GeoTol; 3 = nur Maß
    ''' </summary>
    ''' <remarks>Hierfür gibts schon Symbole. </remarks>
    Public Enum EDimFilterConstants
        ' - - - WOLF-790
        TolerancesAndClasses = 1
        ''' <summary>
        ''' The three filter values are exclusive choices, not bits. TolerancesAndClasses (1) is
        ''' the default for Filter.
        ''' </summary>
        OnlyClasses = 2
        OnlyTolerances = 3
    End Enum

#End Region  ' - - - Constants and Enumerations - - -

End Class
