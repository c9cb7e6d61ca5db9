' Holds a working set of tolerance-table preferences and exposes it to a WPF settings view. Most
' ...WPF properties read or write one field of that preferences object and raise a change
' notification under their own name. The constructor takes the object from ShallowCopy and runs
' Init, which fills the choice lists the view offers from the NLS text source, the language folder
' and the installed fonts. Second-language handling links three members: Init lists the language
' files and checks the stored row, the SecondLanguageWPF setter stores a new choice, and both call
' UpdateSecondLanguage to reload the translated headers in TextHeadersSecLang. Callers read the
' edited values back through TablePreferences.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Text
Imports VALRETIA
Imports VALRETIA.SETool.ToleranceTable.TolTablePreferences

Friend Class TolTableProperties
    Inherits BaseModel

    Friend Enum ETablePositionOption
        CalculatedPosition
        FindExistingTablePosition
        RestorePreviousPosition
    End Enum

    ''' <summary>
    ''' The TolTablePreferences model reference, any updates to TolTableProperties are modifying/updating TolTablePreferences values
    ''' </summary>
    Private _TablePreferences As TolTablePreferences
    ''' <summary>
    ''' Returns the object the constructor got from ShallowCopy, so every value written through the
    ''' WPF setters below is visible here.
    ''' </summary>
    Public ReadOnly Property TablePreferences() As TolTablePreferences
        Get
            Return _TablePreferences
        End Get
    End Property

    ''' <summary>
    ''' Text source for the chosen second language, set by UpdateSecondLanguage. It is Nothing when
    ''' no separate second language applies or when loading its file failed.
    ''' </summary>
    Private _SecondLangNls As Framework.Text.NLS
    ''' <summary>
    ''' The AttributeListname will be used to store properties of the sheet so that it is not needed to get them from file again
    ''' </summary>
    Private Const ATTR_LIST_NAME As String = "PBUSETools"
    Private Const ATTR_NAME_TOL_TAB As String = "TolTableAttr"

    ''' <summary>
    ''' Private, so code outside the class must use the constructor that takes preferences, and Init
    ''' always has a preferences object to read.
    ''' </summary>
    Private Sub New() : End Sub

    Public Sub New(TablePrefs As TolTablePreferences)
        ' The copy must exist before Init runs, because Init reads this object and may clear its
        ' SecondLanguageRow.
        _TablePreferences = TablePrefs.ShallowCopy()
        Init()
    End Sub


#Region "Properties"

    ''' <summary>
    ''' These seven image properties return fixed WPF resource paths of the form
    ''' /assembly;Component/path and have no setters.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property ImagePositionTopLeft() As String
        Get
            Return "/ClsTab_223;Component/Images/Links oben.ico"
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ImagePositionTopRight() As String
        Get
            Return "/ClsTab_223;Component/Images/Rechts oben.ico"
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ImagePositionBottomLeft() As String
        Get
            Return "/ClsTab_223;Component/Images/Links unten.ico"
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ImagePositionBottomRight() As String
        Get
            Return "/ClsTab_223;Component/Images/Rechts unten.ico"
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ImageFilterAll() As String
        Get
            Return "/ClsTab_223;Component/Images/Optionen_Alles_32.ico"
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ImageFilterFit() As String
        Get
            Return "/ClsTab_223;Component/Images/Optionen_h7_32.ico"
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property ImageFilterTol() As String
        Get
            Return "/ClsTab_223;Component/Images/Optionen_+-_32.ico"
        End Get
    End Property

    ''' <summary>
    ''' Five default header texts, one per column for the default ColumnCount of 5. The first
    ''' UpdateSecondLanguage call clears them. In Init that call happens only outside multi-language
    ''' mode and only when the stored row matches a language file, so otherwise these defaults stay.
    ''' </summary>
    <Browsable(False)>
    Public Property TextHeadersSecLang As List(Of String) = {"  Passmaß   ",
                                                             " Abmaß ",
                                                             " Höchstmaß ",
                                                             " Mindestmaß ",
                                                             " Grenzmaß "}.ToList


    ''' <summary>
    ''' Entry 0 is always an empty string meaning no second language. In multi-language mode one
    ''' translated entry follows; otherwise the language codes taken from the file names follow.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("LangList")>
    Public Property LangList() As New List(Of String)

    ''' <summary>
    ''' The key is a number of decimal places and the value is sample text showing that many digits,
    ''' for example key 3 gives "1.123".
    ''' </summary>
    <Browsable(False)>
    Public Property Decimals() As New List(Of KeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Each label gives a width in millimetres, and its value is that number divided by 1000, for
    ''' example "0.35 mm" maps to 0.00035.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("LineWidthList")>
    Public Property LineWidthList() As New List(Of KeyValuePair(Of String, Double))

    <Browsable(False)>
    <DisplayName("FontList")>
    Public Property FontList() As New List(Of String)

    <Browsable(False)>
    Public Property AlignmentList() As New List(Of KeyValuePair(Of ESETextHzAlignment, String))

    <Browsable(False)>
    Public Property TableColumnsList() As New List(Of KeyValuePair(Of ETableForm, String))

    ''' <summary>
    ''' Preview rows of four strings each, filled by Init.
    ''' </summary>
    <Browsable(False)>
    Public Property SampleDataArray() As New List(Of List(Of String))

#End Region

    ''' <summary>
    ''' Fills each list only while it is empty. The language part sits in a Try with an empty Catch,
    ''' so a failure there leaves LangList as far as it got. The remaining lists are still filled.
    ''' </summary>
    Private Sub Init()
        Dim dummy As Integer
        ' May be Nothing; the alignment and table-form lists check this and stay empty in that
        ' case.
        Dim nls As Framework.Text.NLS = GetNLS()

        Try
            'fill second language 
            LangList.Add(String.Empty)
            If _TablePreferences.DoMultiLanguage Then
                ' Multi-language mode offers just this one translated entry. Choosing it makes the
                ' SecondLanguageWPF setter store "all".
                LangList.Add(nls.GetNLString("FormMainTab3.SecondLanguageTranslate", dummy))
            Else
                ' Scans the top level of the language folder for files named ClsTab_lan_*.txt;
                ' UpdateSecondLanguage later loads from the same folder.
                Dim sdir As String = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
                Dim di As New IO.DirectoryInfo(sdir)
                Dim sfName As String = "ClsTab_lan_"
                Dim s As String = sfName & "*.txt"
                Dim flist As IO.FileInfo() = (di.GetFiles(s, IO.SearchOption.TopDirectoryOnly))
                Dim secLanFound As Boolean = False
                For Each File As IO.FileInfo In flist
                    ' Skips the primary language's file by a case-insensitive substring test. With
                    ' primary "DE", ClsTab_lan_de.txt is skipped, while ClsTab_lan_en.txt passes
                    ' and becomes the entry "en" after both replacements.
                    If Not File.Name.ToLower.Contains("_lan_" & _TablePreferences.PrimaryLanguage.ToLower) Then
                        Dim l As String = File.Name.Replace(sfName, String.Empty)
                        l = l.Replace(".txt", String.Empty)
                        LangList.Add(l)
                        If _TablePreferences.SecondLanguageRow = l Then
                            secLanFound = True
                        End If
                    End If
                Next
                ' A stored row that matches no file is cleared, so the view shows the empty entry.
                ' A match loads its headers at once.
                If secLanFound = False Then
                    _TablePreferences.SecondLanguageRow = ""
                Else
                    UpdateSecondLanguage(_TablePreferences.SecondLanguageRow)
                End If
            End If

        Catch
        End Try


        If Decimals.Count <= 0 Then
            Decimals.Add(New KeyValuePair(Of Integer, String)(0, "1"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(1, "1.1"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(2, "1.12"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(3, "1.123"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(4, "1.1234"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(5, "1.12345"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(6, "1.123456"))
            Decimals.Add(New KeyValuePair(Of Integer, String)(7, "1.1234567"))
        End If

        If LineWidthList.Count <= 0 Then
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.13 mm", 0.00013))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.18 mm", 0.00018))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.25 mm", 0.00025))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.35 mm", 0.00035))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.5 mm", 0.0005))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("0.7 mm", 0.0007))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("1.0 mm", 0.001))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("1.4 mm", 0.0014))
            LineWidthList.Add(New KeyValuePair(Of String, Double)("2.0 mm", 0.002))
        End If

        If FontList.Count <= 0 Then
            ' Adds one entry per installed font family name, in the order the collection returns
            ' them.
            Dim fnc As InstalledFontCollection = New InstalledFontCollection()
            For Each ffm As FontFamily In fnc.Families
                FontList.Add(ffm.Name)
            Next
        End If

        If AlignmentList.Count <= 0 Then
            ' Display texts come from three NLS keys, one each for left, right and center
            ' alignment; without an NLS the list stays empty.
            If nls IsNot Nothing Then
                Dim strText As String
                strText = nls.GetNLString("FormMainTab3.ColAlignLeft", dummy)
                AlignmentList.Add(New KeyValuePair(Of ESETextHzAlignment, String)(ESETextHzAlignment.TextHzAlignLeft, strText))
                strText = nls.GetNLString("FormMainTab3.ColAlignRight", dummy)
                AlignmentList.Add(New KeyValuePair(Of ESETextHzAlignment, String)(ESETextHzAlignment.TextHzAlignRight, strText))
                strText = nls.GetNLString("FormMainTab3.ColAlignCenter", dummy)
                AlignmentList.Add(New KeyValuePair(Of ESETextHzAlignment, String)(ESETextHzAlignment.TextHzAlignCenter, strText))
            End If
        End If

        ' Each entry carries its ETableForm key, so a selection binds to the enum value rather
        ' than to the list position. Like the alignment list, it stays empty without an NLS.
        If TableColumnsList.Count <= 0 AndAlso nls IsNot Nothing Then
            TableColumnsList.Add(New KeyValuePair(Of ETableForm, String)(ETableForm.Tolerances, nls.GetNLString("FormMain.ToolBarDD1", dummy)))
            TableColumnsList.Add(New KeyValuePair(Of ETableForm, String)(ETableForm.Limits, nls.GetNLString("FormMain.ToolBarDD2", dummy)))
            TableColumnsList.Add(New KeyValuePair(Of ETableForm, String)(ETableForm.TolerancesLimits, nls.GetNLString("FormMain.ToolBarDD3", dummy)))
            TableColumnsList.Add(New KeyValuePair(Of ETableForm, String)(ETableForm.ToleranceUpperLower, nls.GetNLString("FormMain.ToolBarDD4", dummy)))
            TableColumnsList.Add(New KeyValuePair(Of ETableForm, String)(ETableForm.UpperLower, nls.GetNLString("FormMain.ToolBarDD5", dummy)))
        End If

        ' Seven rows of four cells with comma decimals; rows six and seven repeat rows four and
        ' five.
        If SampleDataArray.Count <= 0 Then
            SampleDataArray.Add(New List(Of String)({"25k6", "28f8", "32", "34a11"}))
            SampleDataArray.Add(New List(Of String)({"-0,310", "+0,200", "-0,02", "0,015"}))
            SampleDataArray.Add(New List(Of String)({"-0,470", "0,000", "-0,053", "0,002"}))
            SampleDataArray.Add(New List(Of String)({"33,690", "32,200", "27,980", "25,015"}))
            SampleDataArray.Add(New List(Of String)({"33,530", "32,000", "27,947", "25,002"}))
            SampleDataArray.Add(New List(Of String)({"33,690", "32,200", "27,980", "25,015"}))
            SampleDataArray.Add(New List(Of String)({"33,530", "32,000", "27,947", "25,002"}))
        End If
    End Sub

    ''' <summary>
    ''' NLS object to be used for multi-language support
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property TextWPF() As Object
        Get
            Return GetNLS()
        End Get
    End Property

    ''' <summary>
    ''' Unlike most WPF properties here, this value lives only in this object and is not written to
    ''' the preferences.
    ''' </summary>
    Private sheetInfo As String
    <Browsable(False)> Public Property SheetInfoWPF() As String
        Get
            Return sheetInfo
        End Get
        Set(values As String)
            sheetInfo = values
            OnPropertyChanged("SheetInfoWPF")
        End Set
    End Property

    ''' <summary>
    ''' Set to True by the SelectPosWPF setter; nothing in this class resets it.
    ''' </summary>
    <Browsable(False)> Public Property SelectPosChanged As Boolean = False
    <Browsable(False)> Public Property SelectPosWPF() As ETablePosition
        Get
            Return _TablePreferences.SelectPos
        End Get
        Set(values As ETablePosition)
            _TablePreferences.SelectPos = values
            ' In VB an auto-implemented property's backing field is its name with a leading
            ' underscore, so this sets SelectPosChanged directly.
            _SelectPosChanged = True
            OnPropertyChanged("SelectPosWPF")
        End Set
    End Property

    ''' <summary>
    ''' This property and the seven edge-offset properties after it each forward one Double to the
    ''' preferences unchanged, with no range check, and notify only their own name.
    ''' </summary>
    <Browsable(False)> Public Property BottomLWPF() As Double
        Get
            Return _TablePreferences.BottomL
        End Get
        Set(values As Double)
            _TablePreferences.BottomL = values
            OnPropertyChanged("BottomLWPF")
        End Set
    End Property

    <Browsable(False)> Public Property LeftBWPF() As Double
        Get
            Return _TablePreferences.LeftB
        End Get
        Set(values As Double)
            _TablePreferences.LeftB = values
            OnPropertyChanged("LeftBWPF")
        End Set
    End Property

    <Browsable(False)> Public Property LeftTWPF() As Double
        Get
            Return _TablePreferences.LeftT
        End Get
        Set(values As Double)
            _TablePreferences.LeftT = values
            OnPropertyChanged("LeftTWPF")
        End Set
    End Property

    <Browsable(False)> Public Property TopLWPF() As Double
        Get
            Return _TablePreferences.TopL
        End Get
        Set(values As Double)
            _TablePreferences.TopL = values
            OnPropertyChanged("TopLWPF")
        End Set
    End Property

    <Browsable(False)> Public Property TopRWPF() As Double
        Get
            Return _TablePreferences.TopR
        End Get
        Set(values As Double)
            _TablePreferences.TopR = values
            OnPropertyChanged("TopRWPF")
        End Set
    End Property

    <Browsable(False)> Public Property RightTWPF() As Double
        Get
            Return _TablePreferences.RightT
        End Get
        Set(values As Double)
            _TablePreferences.RightT = values
            OnPropertyChanged("RightTWPF")
        End Set
    End Property

    <Browsable(False)> Public Property RightBWPF() As Double
        Get
            Return _TablePreferences.RightB
        End Get
        Set(values As Double)
            _TablePreferences.RightB = values
            OnPropertyChanged("RightBWPF")
        End Set
    End Property

    <Browsable(False)> Public Property BottomRWPF() As Double
        Get
            Return _TablePreferences.BottomR
        End Get
        Set(values As Double)
            _TablePreferences.BottomR = values
            OnPropertyChanged("BottomRWPF")
        End Set
    End Property

    <Browsable(False)> Public Property AutoAlignWPF() As Boolean
        Get
            Return _TablePreferences.AutoAlign
        End Get
        Set(values As Boolean)
            _TablePreferences.AutoAlign = values
            OnPropertyChanged("AutoAlignWPF")
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the same AutoAlign flag inverted, giving the view two bindable opposites.
    ''' Each of the two setters notifies only its own name.
    ''' </summary>
    <Browsable(False)> Public Property NoAutoAlignWPF() As Boolean
        Get
            Return Not _TablePreferences.AutoAlign
        End Get
        Set(values As Boolean)
            _TablePreferences.AutoAlign = Not values
            OnPropertyChanged("NoAutoAlignWPF")
        End Set
    End Property

    ''' <summary>
    ''' Number of header texts UpdateSecondLanguage loads: keys Table.Header1 up to Table.Header5 at
    ''' the default of 5.
    ''' </summary>
    <Browsable(False)> Public Property ColumnCount() As Integer = 5

    ''' <summary>
    ''' Both header-position properties share one flag, so each setter notifies both names to keep
    ''' two opposite bindings in step.
    ''' </summary>
    <Browsable(False)> Public Property ColumnHeaderAtTopWPF() As Boolean
        Get
            Return _TablePreferences.ColumnHeaderAtTop
        End Get
        Set(values As Boolean)
            _TablePreferences.ColumnHeaderAtTop = values
            OnPropertyChanged("ColumnHeaderAtTopWPF")
            OnPropertyChanged("ColumnHeaderAtBottomWPF")
        End Set
    End Property

    <Browsable(False)> Public Property ColumnHeaderAtBottomWPF() As Boolean
        Get
            Return Not _TablePreferences.ColumnHeaderAtTop
        End Get
        Set(values As Boolean)
            _TablePreferences.ColumnHeaderAtTop = Not values
            OnPropertyChanged("ColumnHeaderAtTopWPF")
            OnPropertyChanged("ColumnHeaderAtBottomWPF")
        End Set
    End Property

    ''' <summary>
    ''' Holds an ETableForm, the same type as the TableColumnsList keys.
    ''' </summary>
    <Browsable(False)> Public Property TabellenFormWPF() As ETableForm
        Get
            Return _TablePreferences.TabellenForm
        End Get
        Set(values As ETableForm)
            _TablePreferences.TabellenForm = values
            OnPropertyChanged("TabellenFormWPF")
        End Set
    End Property

    ''' <summary>
    ''' The five width properties and the five alignment properties after them each forward one
    ''' preference field unchanged.
    ''' </summary>
    <Browsable(False)> Public Property BreiteMassWPF() As Double
        Get
            Return _TablePreferences.BreiteMass
        End Get
        Set(values As Double)
            _TablePreferences.BreiteMass = values
            OnPropertyChanged("BreiteMassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property BreiteAbmassWPF() As Double
        Get
            Return _TablePreferences.BreiteAbmass
        End Get
        Set(values As Double)
            _TablePreferences.BreiteAbmass = values
            OnPropertyChanged("BreiteAbmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property BreiteHoechstmassWPF() As Double
        Get
            Return _TablePreferences.BreiteHoechstmass
        End Get
        Set(values As Double)
            _TablePreferences.BreiteHoechstmass = values
            OnPropertyChanged("BreiteHoechstmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property BreiteMindestmassWPF() As Double
        Get
            Return _TablePreferences.BreiteMindestmass
        End Get
        Set(values As Double)
            _TablePreferences.BreiteMindestmass = values
            OnPropertyChanged("BreiteMindestmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property BreiteGrenzmassWPF() As Double
        Get
            Return _TablePreferences.BreiteGrenzmass
        End Get
        Set(values As Double)
            _TablePreferences.BreiteGrenzmass = values
            OnPropertyChanged("BreiteGrenzmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property HAlignMassWPF() As ESETextHzAlignment
        Get
            Return _TablePreferences.HAlignMass
        End Get
        Set(values As ESETextHzAlignment)
            _TablePreferences.HAlignMass = values
            OnPropertyChanged("HAlignMassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property HAlignAbmassWPF() As ESETextHzAlignment
        Get
            Return _TablePreferences.HAlignAbmass
        End Get
        Set(values As ESETextHzAlignment)
            _TablePreferences.HAlignAbmass = values
            OnPropertyChanged("HAlignAbmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property HAlignHoechstmassWPF() As ESETextHzAlignment
        Get
            Return _TablePreferences.HAlignHoechstmass
        End Get
        Set(values As ESETextHzAlignment)
            _TablePreferences.HAlignHoechstmass = values
            OnPropertyChanged("HAlignHoechstmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property HAlignMindestmassWPF() As ESETextHzAlignment
        Get
            Return _TablePreferences.HAlignMindestmass
        End Get
        Set(values As ESETextHzAlignment)
            _TablePreferences.HAlignMindestmass = values
            OnPropertyChanged("HAlignMindestmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property HAlignGrenzmassWPF() As ESETextHzAlignment
        Get
            Return _TablePreferences.HAlignGrenzmass
        End Get
        Set(values As ESETextHzAlignment)
            _TablePreferences.HAlignGrenzmass = values
            OnPropertyChanged("HAlignGrenzmassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property FilterWPF() As EDimFilterConstants
        Get
            Return _TablePreferences.Filter
        End Get
        Set(values As EDimFilterConstants)
            _TablePreferences.Filter = values
            OnPropertyChanged("FilterWPF")
        End Set
    End Property

    <Browsable(False)> Public Property UseSEValueDisplayWPF() As Boolean
        Get
            Return _TablePreferences.UseSEValueDisplay
        End Get
        Set(values As Boolean)
            _TablePreferences.UseSEValueDisplay = values
            OnPropertyChanged("UseSEValueDisplayWPF")
        End Set
    End Property

    ''' <summary>
    ''' The three rounding properties forward integers unchanged; no range is enforced here.
    ''' </summary>
    <Browsable(False)> Public Property RundenMassWPF() As Integer
        Get
            Return _TablePreferences.RundenMass
        End Get
        Set(values As Integer)
            _TablePreferences.RundenMass = values
            OnPropertyChanged("RundenMassWPF")
        End Set
    End Property

    <Browsable(False)> Public Property RundenToleranzWPF() As Integer
        Get
            Return _TablePreferences.RundenToleranz
        End Get
        Set(values As Integer)
            _TablePreferences.RundenToleranz = values
            OnPropertyChanged("RundenToleranzWPF")
        End Set
    End Property

    <Browsable(False)> Public Property RundenGrenzeWPF() As Integer
        Get
            Return _TablePreferences.RundenGrenze
        End Get
        Set(values As Integer)
            _TablePreferences.RundenGrenze = values
            OnPropertyChanged("RundenGrenzeWPF")
        End Set
    End Property

    <Browsable(False)> Public Property SecondLanguageWPF() As String
        Get
            ' In multi-language mode the stored row is "all" or blank. A non-blank row shows as
            ' LangList(1), the translated entry Init added, so the view sees its own list item
            ' rather than "all".
            If _TablePreferences.DoMultiLanguage Then
                If String.IsNullOrWhiteSpace(_TablePreferences.SecondLanguageRow) Then
                    Return String.Empty
                Else
                    Return LangList(1)
                End If
            Else
                ' Outside multi-language mode the row is a language code from a file name and is
                ' shown as it is.
                Return _TablePreferences.SecondLanguageRow
            End If
        End Get
        Set(values As String)
            ' Outside multi-language mode the chosen code is stored as given, and the empty entry
            ' clears it.
            _TablePreferences.SecondLanguageRow = values
            ' --> damit ist die Auswahl zwischen BubbleText/Ballooning/Tabelle gleich und bezieht sich auf eine Sprache
            If _TablePreferences.DoMultiLanguage AndAlso Not String.IsNullOrWhiteSpace(values) Then _TablePreferences.SecondLanguageRow = "all"
            ' Called with the stored row, so in multi-language mode ("all") it only clears the
            ' headers. Its result is not checked here.
            UpdateSecondLanguage(_TablePreferences.SecondLanguageRow)
            OnPropertyChanged("SecondLanguageWPF")
        End Set
    End Property

    ''' <summary>
    ''' Builds the tooltip argument by joining every entry after the empty one. For example,
    ''' {"", "en", "fr"} gives "en,fr", and {""} an empty list.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property LangTipWPF As String
        Get
            Dim dummy As Integer
            Dim langText As String
            Dim nls As Framework.Text.NLS = GetNLS()

            ' Multi-language mode passes the primary language and the SecondaryLanguages
            ' preference as the two arguments of a separate tooltip text.
            If _TablePreferences.DoMultiLanguage Then
                Return nls.GetNLString("FormMainTab3.SecondLanguageMultiToolTip", dummy,
                                       New String() {_TablePreferences.PrimaryLanguage, _TablePreferences.SecondaryLanguages})
            Else
                langText = ""
                If LangList.Count > 1 Then langText = LangList(1)
                ' Starts at 2 because index 1 was taken above without a leading comma.
                For index As Integer = 2 To LangList.Count - 1
                    langText &= "," & LangList(index)
                Next
                Return nls.GetNLString("FormMainTab3.SecondLanguageToolTip", dummy, New String() {_TablePreferences.PrimaryLanguage, langText})
            End If
        End Get
    End Property

    <Browsable(False)> Public Property LineHeightWPF() As Double
        Get
            ' Rounded to five decimals when read; the setter stores the value unrounded.
            Return Math.Round(_TablePreferences.CellHeight, 5)
        End Get
        Set(values As Double)
            _TablePreferences.CellHeight = values
            OnPropertyChanged("LineHeightWPF")
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("LineWidthWPF")> Public Property LineWidthWPF() As Double
        Get
            ' Rounded to five decimals when read, so a stored 0.000250000001 reads as 0.00025,
            ' equal to the LineWidthList value for "0.25 mm".
            Return Math.Round(_TablePreferences.LineWidth, 5)
        End Get
        Set(values As Double)
            _TablePreferences.LineWidth = values
            OnPropertyChanged("LineWidthWPF")
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("SortAscendingWPF")>
    Public Property SortAscendingWPF() As Boolean
        Get
            Return _TablePreferences.SortAscending
        End Get
        Set(values As Boolean)
            _TablePreferences.SortAscending = values
            OnPropertyChanged("SortAscendingWPF")
        End Set
    End Property

    ''' <summary>
    ''' The font name is stored as given; it is not checked against FontList.
    ''' </summary>
    <Browsable(False)> Public Property SchriftartWPF() As String
        Get
            Return _TablePreferences.Schriftart
        End Get
        Set(values As String)
            _TablePreferences.Schriftart = values
            OnPropertyChanged("SchriftartWPF")
        End Set
    End Property

    <Browsable(False)> Public Property SchriftgradWPF() As Double
        Get
            Return _TablePreferences.Schriftgrad
        End Get
        Set(values As Double)
            _TablePreferences.Schriftgrad = values
            OnPropertyChanged("SchriftgradWPF")
        End Set
    End Property

    <Browsable(False)> Public Property SchriftfarbeWPF() As String
        Get
            Return _TablePreferences.Schriftfarbe
        End Get
        Set(values As String)
            _TablePreferences.Schriftfarbe = values
            OnPropertyChanged("SchriftfarbeWPF")
        End Set
    End Property

    ''' <summary>
    ''' Returns True when headers were loaded or when no separate language applies, and False when
    ''' the language file reported an error. Each path ends by notifying TextHeadersSecLang.
    ''' </summary>
    Public Function UpdateSecondLanguage(lang As String) As Boolean
        ' Cleared first, so every path leaves either freshly loaded headers or an empty list,
        ' never the old texts.
        TextHeadersSecLang.Clear()
        Dim dummy As Integer

        ' An empty code or multi-language mode needs no second NLS; the headers stay empty.
        If String.IsNullOrEmpty(lang) Or _TablePreferences.DoMultiLanguage Then
            _SecondLangNls = Nothing
            OnPropertyChanged("TextHeadersSecLang")
            Return True
        End If

        Dim sdir As String = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        ' Loads the ClsTab texts for this language code from the folder Init scanned. For code
        ' "en", that matches the file ClsTab_lan_en.txt.
        _SecondLangNls = New Framework.Text.NLS("ClsTab", lang, ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath))
        ' A non-empty LastError means the language could not be loaded. The user is warned, and
        ' the NLS is dropped so no header reads from it.
        If Not _SecondLangNls.LastError = "" Then
            MsgBox("Language file error: " & _SecondLangNls.LastError, MsgBoxStyle.Exclamation, "Tolerance Table")
            _SecondLangNls = Nothing
            OnPropertyChanged("TextHeadersSecLang")
            Return False
        End If
        ' Index 0 reads key Table.Header1, so with ColumnCount 5 the keys run from Table.Header1
        ' to Table.Header5.
        For index As Integer = 0 To ColumnCount - 1
            If TextHeadersSecLang.Count > index Then
                TextHeadersSecLang(index) = _SecondLangNls.GetNLString("Table.Header" & (index + 1).ToString, dummy)
            Else
                TextHeadersSecLang.Add(_SecondLangNls.GetNLString("Table.Header" & (index + 1).ToString, dummy))
            End If
        Next

        OnPropertyChanged("TextHeadersSecLang")

        Return True
    End Function

End Class
