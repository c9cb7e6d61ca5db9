' Publishes facts about a Solid Edge draft document into its custom properties and variables: the
' paper size of the active sheet, the number of sheets in its section, the main view scale and a
' list of all view scales. GetConfiguration must run first, since it stores the options and turns
' each feature on or off; SetDraftVariables reads that module state for each document.
' SetDraftVariables collects view scales through GetMainViewScale into the shared _ViewScales
' dictionary and formats them with FormatScaleList and FormatScale. COM objects obtained along the
' way are handed to ToolBase.ReleaseCOM once used.
Imports SolidEdgePart_VALRETIA
Imports SolidEdgeAssembly_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VALRETIA.SolidEdge.Basic


Module SE_Draft

    'Job-settings
    Private GConfig As MyProgramOptions

    'Main view settings
    Private _MainView As VarSplitElement = New VarSplitElement()
    ''' <summary>
    ''' Property names are trimmed when configured, and an empty name switches off writing that
    ''' property.
    ''' </summary>
    Private _MainViewPropertyLongName As String
    Private _ScaleListPropertyName As String
    Private _FirstSheetSizePropertyName As String
    Private _SheetCountPropertyName As String

    'Switches
    Private _UpdateSheetScales As Boolean
    Private _ViewScaleEnabled As Boolean
    Private _SheetSizeEnabled As Boolean

    'Worker-Vars
    Private _ViewScales As Dictionary(Of Double, String)

#Region "Configuration"
    ''' <summary>
    ''' Must be called before SetDraftVariables, which reads GConfig without checking it for
    ''' Nothing.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        GConfig = MyConfig
        Dim con As ToolGlobalPropertiesModel = GConfig.GlobalConfigModel

        _MainView.VariableName = con.DraftMainScaleVariableName
        _MainView.UnitType = seUnitOfMeasureTypeConstants.seEmpty
        _MainView.PropValName = con.DraftMainScalePropertyNumName
        _MainViewPropertyLongName = con.DraftMainScalePropertyName.Trim()

        _ScaleListPropertyName = con.DraftScaleListPropertyName.Trim()

        ' View scale handling is on when at least one of the four names is non-empty; it is off
        ' only when all four are empty.
        _ViewScaleEnabled = Not (String.IsNullOrEmpty(_MainView.VariableRealName) And String.IsNullOrEmpty(_MainView.PropValRealName) And String.IsNullOrEmpty(_MainViewPropertyLongName) And String.IsNullOrEmpty(_ScaleListPropertyName))
        _UpdateSheetScales = False

        _FirstSheetSizePropertyName = con.DraftSheetSizePropertyName.Trim
        _SheetSizeEnabled = _FirstSheetSizePropertyName <> ""

        _SheetCountPropertyName = con.DraftSheetCountPropertyName.Trim

        ' Only logs the result; whether drafts are processed is decided again by SetDraftVariables
        ' from the same EnableDraft flag.
        If GConfig.GlobalConfigMain.EnableDraft Then
            g_Logging.WriteLog("CONF", 0, 0, "::Draft:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "ViewScale : V:<" & _MainView.VariableRealName & "> VP:<" & _MainView.PropValRealName & "> PN:<" & _MainViewPropertyLongName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Scale List : P:<" & _ScaleListPropertyName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "SheetSize  : P:<" & _FirstSheetSizePropertyName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "SheetCount : P:<" & _SheetCountPropertyName & ">")
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Draft:: OFF")
        End If
    End Sub

#End Region

#Region "Main"
    ''' <summary>
    ''' Works only when the active section is the working section, and only on the active sheet, so
    ''' other sheets' views never affect the published scale.
    ''' </summary>
    Public Sub SetDraftVariables(ByRef oDoc As DraftDocument)
        Dim MainViewScale As Double
        Dim MainViewScaleFormatted As String

        Dim oSheet As Sheet = Nothing
        Dim oMainScaleVariable As variable = Nothing
        Dim oSheetSetup As SheetSetup = Nothing
        Dim oSheetSection As Section = Nothing

        If Not GConfig.GlobalConfigMain.EnableDraft Then
            Exit Sub
        End If
        g_Logging.IndentLog()

        g_Logging.WriteLog("DFT ", 2, "Berechne Draft: " & oDoc.Name)

        If oDoc.ActiveSectionType = SheetSectionTypeConstants.igWorkingSection Then
            'Get settings from active sheet.
            oSheet = oDoc.ActiveSheet

            'First sheet papersize
            If _SheetSizeEnabled Then
                'Writing the Sheetsize to the Drawing
                oSheetSetup = oSheet.SheetSetup
                ' The raw sheet-size option number is turned into a readable name by
                ' GetPapersizeName before it is stored.
                SEProperties.SetDocCustomProperty(oDoc, _FirstSheetSizePropertyName, GetPapersizeName(oSheetSetup.SheetSizeOption))
                ToolBase.ReleaseCOM(oSheetSetup)
            End If

            If Not (String.IsNullOrEmpty(_SheetCountPropertyName)) Then
                'Writing the number of Sheets to the Drawing
                oSheetSection = oSheet.Section
                ' Counts the sheets of the active sheet's section rather than of the whole
                ' document.
                Dim oSectionSheets As Object = oSheetSection.Sheets
                SEProperties.SetDocCustomProperty(oDoc, _SheetCountPropertyName, oSectionSheets.Count)
                ToolBase.ReleaseCOM(oSectionSheets)
                ToolBase.ReleaseCOM(oSheetSection)
            End If

            'Viewscale, Scalelist
            If _ViewScaleEnabled Then
                'Find the max scale view, if any.
                MainViewScale = GetMainViewScale(oSheet, _ViewScales)
                ' Built right after GetMainViewScale because that call replaces _ViewScales with
                ' this sheet's scales.
                Dim ScaleListFormatted As String = FormatScaleList(_ViewScales, MainViewScale)

                ' A zero result means no view qualified as the main view, so the long property
                ' gets "n.a." instead of FormatScale's "???".
                If MainViewScale > 0 Then
                    MainViewScaleFormatted = FormatScale(MainViewScale)
                Else
                    MainViewScaleFormatted = "n.a."
                End If

                'Scale variable
                If _MainView.VariableRealName <> "" Then
                    'Export the main scale variable.

                    oMainScaleVariable = ToolCreateVariable(oDoc, _MainView, "VALRETIA AdvPropPublisher, published this variable", True)
                    ' Assigns only when the value differs, so an unchanged scale leaves the
                    ' variable untouched.
                    If Not (oMainScaleVariable.Value = MainViewScale) Then
                        oMainScaleVariable.Value = MainViewScale
                    End If
                    ToolBase.ReleaseCOM(oMainScaleVariable)
                End If
                'Write Viewscale property
                SplitValueProperties.SetSplitUnitProperties(_MainView, MainViewScale, oDoc, Nothing, False, 0)

                If _MainViewPropertyLongName <> "" Then
                    SEProperties.SetDocCustomProperty(oDoc, _MainViewPropertyLongName, MainViewScaleFormatted)
                End If

                If _ScaleListPropertyName <> "" Then
                    SEProperties.SetDocCustomProperty(oDoc, _ScaleListPropertyName, ScaleListFormatted)
                End If
                g_Logging.WriteLog("DFT ", 4, "Act. sheet: " & oSheet.Name & "-> Scale: " & MainViewScaleFormatted)
                g_Logging.WriteLog("DFT ", 4, "Scale List: " & ScaleListFormatted)
            End If
            ' Released on both paths, since the sheet is obtained whenever the working section is
            ' active.
            ToolBase.ReleaseCOM(oSheet)
        End If
        g_Logging.UnindentLog()
    End Sub
#End Region

#Region "Subs"
    ''' <summary>
    ''' Fills ViewScales with every distinct scale factor on the sheet and returns the main view's
    ''' scale, or 0 when no view qualifies.
    ''' </summary>
    Private Function GetMainViewScale(ByVal oSheet As Sheet, ByRef ViewScales As Dictionary(Of Double, String)) As Double
        Dim result As Double = 0.0
        Dim oDrawingViews As DrawingViews = Nothing
        Dim oDrawingView As DrawingView = Nothing
        Dim mHasMainscale As Boolean = False

        ' A fresh dictionary each call, so scales from an earlier document never leak into this
        ' one.
        ViewScales = New Dictionary(Of Double, String)

        oDrawingViews = oSheet.DrawingViews
        If oDrawingViews.Count > 0 Then
            Try
                For Each oDrawingView In oDrawingViews
                    Dim sc As Double = oDrawingView.ScaleFactor
                    ' Keys are exact Double values, so each distinct factor appears once, paired
                    ' with its formatted text.
                    If Not ViewScales.ContainsKey(sc) Then ViewScales.Add(sc, FormatScale(sc))

                    'Main scale defined by the first view of a qualifying type that does not display its scale
                    If Not mHasMainscale Then
                        If Not (oDrawingView.DrawingViewType = 5 Or oDrawingView.DrawingViewType = 3) And Not oDrawingView.DisplayScale Then
                            mHasMainscale = True
                            result = sc
                        End If
                    End If
                    ' Setting the variable to Nothing after release means the release after the
                    ' loop only acts on a view still held when an exception ended the loop early.
                    ToolBase.ReleaseCOM(oDrawingView)
                    oDrawingView = Nothing
                Next
            Catch ex As Exception
            End Try
        End If

        ' If a view throws, the loop stops and the scales gathered so far, plus any main scale
        ' already found, are kept.
        ToolBase.ReleaseCOM(oDrawingView)
        ToolBase.ReleaseCOM(oDrawingViews)

        Return result
    End Function

    ''' <summary>
    ''' Factors above 1 give enlargements, e.g. 2 gives "2:1"; 1 gives "1:1"; 0.25 gives "1:4"; 0.3
    ''' gives "1:3.33", rounded to two places with the current culture's decimal separator.
    ''' </summary>
    Private Function FormatScale(ByVal ScaleFactor As Double) As String
        Dim myvar As String
        If ScaleFactor > 1 Then
            myvar = CStr(Math.Round(ScaleFactor, 2))
            Return myvar & ":1"
        ElseIf ScaleFactor <= 0 Then
            Return "???"
        Else
            myvar = CStr(Math.Round(1 / ScaleFactor, 2))
            Return "1:" & myvar
        End If
    End Function

    ''' <summary>
    ''' Lists the main scale first, then every other distinct scale in brackets; e.g. factors 0.5,
    ''' 0.2 and 0.1 with main 0.5 give "1:2 ( 1:10 ; 1:5 )".
    ''' </summary>
    Private Function FormatScaleList(ByVal ViewScales As Dictionary(Of Double, String), MainScale As Double) As String
        Dim result As String = ""
        Dim mKeyList As List(Of Double) = ViewScales.Keys.ToList
        result = FormatScale(MainScale)

        ' With one or no distinct scale only the main scale is returned, without brackets.
        If mKeyList.Count > 1 Then
            Dim mFirst As Boolean = True

            ' Sorting is by the factor, so smaller scales come first and appear ahead of larger
            ' ones in the list.
            mKeyList.Sort()
            result &= " ( "
            For ix As Integer = 0 To mKeyList.Count - 1
                ' When the main scale is 0 it matches no key, so all scales are listed after
                ' "???".
                If Not (mKeyList(ix) = MainScale) Then
                    If Not mFirst Then result &= " ; "
                    result &= ViewScales(mKeyList(ix))
                    mFirst = False
                End If
            Next
            result &= " )"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Each named size is matched by a pair of option numbers, and -2 denotes a custom size.
    ''' </summary>
    Private Function GetPapersizeName(ByVal SizeNumber As Integer) As String

        Select Case SizeNumber
            Case -2 : Return "Custom"
            Case 22, 23 : Return "Arch. D"
            Case 24, 25 : Return "Arch. E"
            Case 12, 13 : Return "A"
            Case 14, 15 : Return "B"
            Case 16, 17 : Return "C"
            Case 18, 19 : Return "D"
            Case 20, 21 : Return "E"
            Case 8, 9 : Return "Com-10"
            Case 4, 5 : Return "Executive"
            Case 0, 1 : Return "Folio"
            Case 2, 3 : Return "Legal"
            Case 10, 11 : Return "Monarch"
            Case 6, 7 : Return "Statement"
                'ISO
            Case 36, 37 : Return "A0"
            Case 34, 35 : Return "A1"
            Case 32, 33 : Return "A2"
            Case 30, 31 : Return "A3"
            Case 28, 29 : Return "A4"
            Case 26, 27 : Return "A5"
            Case 40, 41 : Return "B4"
            Case 38, 39 : Return "B5"
            Case 42, 43 : Return "C5"
            Case 44, 45 : Return "DL"
            Case 46, 47 : Return "Quatro"
            ' Any number outside the listed pairs is stored as "?".
            Case Else : Return "?"
        End Select
    End Function
#End Region

End Module
