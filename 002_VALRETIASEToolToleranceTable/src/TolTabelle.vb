' Draws a five-column tolerance table for the dimensions on the active Solid Edge draft sheet and
' stores the table options on the sheet or its background. InitObjects captures the active draft
' and sheet, switches the distance unit to code 17 after remembering the original, and looks for
' an existing table. ReleaseObjects puts the unit back and releases the sheet. PasTab_Zeichnen
' then reads and filters dimensions in GetDimData, configures the shared SETable in PrepareTable,
' positions it as PositionOption says, fills the rows and draws. Most methods return early while
' _CurrentSheet is Nothing, so InitObjects has to run first.
Imports System.Reflection
Imports System.Text
Imports VALRETIA.SolidEdge.Basic
Imports SolidEdgeConstants_VALRETIA

Module TolTabelle

    Private _CurrentDraft As SolidEdgeDraft_VALRETIA.DraftDocument

    Private _CurrentSheet As SolidEdgeDraft_VALRETIA.Sheet

    ''' <summary>
    ''' Unit-of-measure collection of the current draft. FormatLength and ParseLength convert
    ''' through its distance unit, so they give the code-17 unit only between InitObjects and
    ''' ReleaseObjects.
    ''' </summary>
    Private _UOMmm As SolidEdgeFramework_VALRETIA.UnitsOfMeasure

    ''' <summary>
    ''' Distance unit code read in InitObjects before the switch to 17, so ReleaseObjects can
    ''' restore exactly what the user had.
    ''' </summary>
    Private _UOMOriginalUnit As Int32 = 0

    ''' <summary>
    ''' Set from SETable.FindTableOnSheet by InitObjects and GetDraftInfo, set to True after
    ''' drawing, and cleared by Delete_PasTab and ReleaseObjects. RefreshTable redraws only while it
    ''' is True.
    ''' </summary>
    Public IsTableOnSheet As Boolean = False
    ''' <summary>True if VALRETIA Attributes was found on Sheet</summary>
    Public FoundSheetOptions As Boolean = False
    ''' <summary>
    ''' Filled by GetSavedPassTabAttributes only when the current sheet is a working-section sheet.
    ''' </summary>
    Public SheetName As String = ""

    ''' <summary>True if VALRETIA Attributes was found on Background</summary>
    Public FoundBackgroundSheetOptions As Boolean = False
    Public BackgroudSheetName As String = ""

    ''' <summary>
    ''' Table model shared by every drawing and deleting method. InitObjects configures it only if
    ''' it is already assigned, while PasTab_Zeichnen and Delete_PasTab use it directly.
    ''' </summary>
    Public SETable As SE_Table

    ''' <summary>
    ''' Read by PasTab_Zeichnen to choose how the table start point is found. RefreshTable forces
    ''' FindExistingTablePosition so a redraw keeps the table where it already is.
    ''' </summary>
    Public PositionOption As TolTableProperties.ETablePositionOption

    ''' <summary>
    ''' PreferencesFile is given the value of NotFound, so both are 0 and cannot be told apart in a
    ''' comparison. OnSheet is 1 and OnBackgroundSheet is 2.
    ''' </summary>
    Public Enum EPasTabSaveLocation
        NotFound
        PreferencesFile = NotFound
        OnSheet
        OnBackgroundSheet
    End Enum


    ''' <summary>
    ''' Run this before drawing, saving or measuring, and pair it with ReleaseObjects, because it
    ''' also changes the document's distance unit.
    ''' </summary>
    Public Sub InitObjects()
        _CurrentDraft = VALRETIATool.SEApplication.ActiveDocument
        _UOMmm = _CurrentDraft.UnitsOfMeasure
        _UOMOriginalUnit = _UOMmm.Item(UnitTypeConstants.igUnitDistance).Units
        ' The change is undone in ReleaseObjects from _UOMOriginalUnit. It is skipped when the
        ' unit already has code 17.
        If Not _UOMmm.Item(UnitTypeConstants.igUnitDistance).Units = 17 Then _UOMmm.Item(UnitTypeConstants.igUnitDistance).Units = 17
        _CurrentSheet = _CurrentDraft.ActiveSheet
        ' Layer, group and column count come from the global configuration and are set before
        ' FindTableOnSheet runs. Without an assigned SETable, IsTableOnSheet keeps its previous
        ' value.
        If Not (SETable Is Nothing) Then
            With SETable
                .LayerName = VALRETIATool.ToolOptions.GlobalConfig.TableLayerNames
                .GroupName = VALRETIATool.ToolOptions.GlobalConfig.TableGroupNames
                .ColumnCount = 5
                IsTableOnSheet = .FindTableOnSheet(_CurrentSheet)
            End With
        End If
    End Sub


    Public Sub ReleaseObjects()
        If Not (_UOMmm Is Nothing) Then
            ' The unit is restored before _UOMmm is released, because the restore needs the live
            ' unit object. After this method, everything guarded by _CurrentSheet does nothing
            ' until InitObjects runs again.
            If Not _UOMmm.Item(UnitTypeConstants.igUnitDistance).Units = _UOMOriginalUnit Then
                _UOMmm.Item(UnitTypeConstants.igUnitDistance).Units = _UOMOriginalUnit
            End If
        End If
        ToolBase.ReleaseCOM(_UOMmm)
        _UOMmm = Nothing
        ' Cleared so that a result found on this sheet is not carried over to the next sheet that
        ' becomes active.
        IsTableOnSheet = False
        ToolBase.ReleaseCOM(_CurrentSheet)
        _CurrentSheet = Nothing
    End Sub

    Public Sub RefreshTable()
        ' Redraws only when a table was found and its options are stored on the sheet itself.
        ' Options held only on the background, or none at all, leave the drawing untouched.
        ' ReleaseObjects runs at the end, so the unit switch lasts only for this call.
        InitObjects()
        Dim PasTabAttributes As TolTablePreferences
        Dim saveLocation As EPasTabSaveLocation
        If IsTableOnSheet Then
            ' saveLocation is filled through the ByRef parameter and tells whether the options
            ' came from the sheet or the background.
            PasTabAttributes = GetSavedPassTabAttributes(saveLocation)
            If saveLocation = EPasTabSaveLocation.OnSheet Then
                Dim tabProperties As New TolTableProperties(PasTabAttributes)
                PositionOption = TolTableProperties.ETablePositionOption.FindExistingTablePosition
                ' No progress bar is passed when refreshing.
                PasTab_Zeichnen(tabProperties, Nothing)
            End If
        End If
        ReleaseObjects()
    End Sub

    Public Sub Delete_PasTab(TCmd As CommandHandler)
        ' The table is removed from the background first, when it is visible, and then from the
        ' working sheet. Screen updating is off meanwhile so both deletions show as one change.
        If Not (_CurrentSheet Is Nothing) Then
            _CurrentSheet.Application.ScreenUpdating = False
            If _CurrentSheet.BackgroundVisible Then
                SETable.DeleteTable(_CurrentSheet.Background)
            End If
            SETable.DeleteTable(_CurrentSheet)
            _CurrentSheet.Application.ScreenUpdating = True
        End If
        ' The flags are cleared even when no sheet is held, so the caller always sees "no table"
        ' afterwards.
        FoundSheetOptions = False
        IsTableOnSheet = False
    End Sub

    Public Sub PasTab_Zeichnen(ByVal TabAttributes As TolTableProperties, ByRef ProgrBar As Windows.Forms.ProgressBar)
        ' Order matters here. PrepareTable sets row height, column widths and visible columns
        ' before CalculateTablePosition asks SETable for Height and Width. Rows are filled only
        ' after the start point is set.
        If Not (_CurrentSheet Is Nothing) Then
            Dim currentFilter = TabAttributes.TablePreferences.Filter
            Dim errorDimList As New List(Of SEDimTolInfoEx)

            ' Dimensions that fail validation go into errorDimList and are reported. The table is
            ' still drawn with the valid ones.
            Dim DimVal = GetDimData(_CurrentSheet, TabAttributes.TablePreferences, currentFilter, errorDimList)

            If errorDimList.Count > 0 Then
                MsgBox(ErrorText(errorDimList, VALRETIATool.ToolNls), MsgBoxStyle.Exclamation)
            End If

            PrepareTable(TabAttributes, SETable)

            ' Any other PositionOption value leaves StartX and StartY as SETable already holds
            ' them.
            Select Case PositionOption
                Case TolTableProperties.ETablePositionOption.CalculatedPosition
                    CalculateTablePosition(_CurrentSheet, TabAttributes, DimVal.TolList.Count)
                Case TolTableProperties.ETablePositionOption.FindExistingTablePosition
                    ' The calculated start is set first, then GetExistingTableArea and
                    ' GetTableStartFromCurrentArea take the start from the table already on the
                    ' sheet.
                    CalculateTablePosition(_CurrentSheet, TabAttributes, DimVal.TolList.Count)
                    With SETable
                        .GetExistingTableArea(_CurrentSheet)
                        .GetTableStartFromCurrentArea()
                    End With
                Case TolTableProperties.ETablePositionOption.RestorePreviousPosition
                    ' Uses the area SETable still holds from an earlier call, without reading the
                    ' sheet again.
                    SETable.GetTableStartFromCurrentArea()
            End Select
            FillTolerancesToTable(DimVal, SETable, TabAttributes)

            _CurrentSheet.Application.ScreenUpdating = False
            ' A copy of the table on the background is removed before drawing, so after this the
            ' table lives on the working sheet.
            If _CurrentSheet.BackgroundVisible Then
                SETable.DeleteTable(_CurrentSheet.Background)
            End If

            ' DrawTable returns the name of a missing translation, or an empty string when every
            ' text was found.
            Dim missingTranslation = SETable.DrawTable(_CurrentSheet)
            If Not String.IsNullOrEmpty(missingTranslation) Then
                MsgBox(VALRETIATool.ToolNls.GetNLString("MessageText.TranslationNotFound", missingTranslation), MsgBoxStyle.Information)
            End If

            _CurrentSheet.Application.ScreenUpdating = True
            ' Marks the options as present on the sheet, matching what GetSavedPassTabAttributes
            ' would report for the drawn table.
            FoundSheetOptions = True
            IsTableOnSheet = True
            _CurrentSheet.Activate()
        End If
    End Sub

    Public Function GetDraftInfo() As String
        ' Builds the sheet information text: the background name line if a background is visible,
        ' the localized dimensions heading, then sheet height and width formatted by FormatLength.
        ' The lengths are in the code-17 unit only while InitObjects is in effect, and plain
        ' numbers when _UOMmm is not available. As a side effect it refreshes IsTableOnSheet.
        Dim thisSheetSetup As SolidEdgeDraft_VALRETIA.SheetSetup = Nothing
        Dim info As String = ""

        Try
            thisSheetSetup = _CurrentSheet.SheetSetup
            ' Any failure while reading the sheet is ignored. The info then starts without the
            ' background name line, and without a sheet setup it has no size lines.
            If _CurrentSheet.BackgroundVisible Then info = _CurrentSheet.Background.Name & vbLf
            IsTableOnSheet = SETable.FindTableOnSheet(_CurrentSheet)
        Catch ex As Exception
        End Try
        With VALRETIATool.ToolNls
            info &= .GetNLString("FormMainTab1.Dimensions")
            If thisSheetSetup IsNot Nothing Then
                info &= vbLf & .GetNLString("FormMainTab1.SheetHeight", FormatLength(thisSheetSetup.SheetHeight))
                info &= vbLf & .GetNLString("FormMainTab1.SheetWidth", FormatLength(thisSheetSetup.SheetWidth))
            End If
        End With

        ToolBase.ReleaseCOM(thisSheetSetup)

        Return info
    End Function

    Function IsSheetAllowedForPMTable() As Boolean
        ' True only for a sheet in the working section. A missing sheet or any COM failure gives
        ' False.
        Dim thisSection As SolidEdgeDraft_VALRETIA.Section = Nothing
        If _CurrentSheet Is Nothing Then Return False
        IsSheetAllowedForPMTable = False
        Try
            thisSection = _CurrentSheet.Section
            IsSheetAllowedForPMTable = (thisSection.Type = SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection)
        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(thisSection)
        End Try
    End Function

    ''' <summary>
    ''' if no saved attributes found the default attributes will be set
    ''' </summary>
    Public Function GetSavedPassTabAttributes(ByRef SaveLocation As EPasTabSaveLocation) As TolTablePreferences
        ' Sheet options take precedence, and the background is read only when the sheet has none.
        ' The result is Nothing when neither holds options. Every exception is swallowed; a
        ' background-section sheet throws NotImplementedException before anything is set, so it
        ' ends with NotFound and Nothing.
        Dim thisBackgroundSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
        Dim thisSection As SolidEdgeDraft_VALRETIA.Section = Nothing
        Dim PasTabAttributes As TolTablePreferences = Nothing

        ' Out values and flags are reset first, so they are also current when the method returns
        ' early or fails.
        SaveLocation = EPasTabSaveLocation.NotFound
        FoundSheetOptions = False
        FoundBackgroundSheetOptions = False

        If _CurrentSheet Is Nothing Then Return Nothing
        Try
            thisSection = _CurrentSheet.Section
            Select Case thisSection.Type
                Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection
                    SheetName = _CurrentSheet.Name
                    If TolTablePreferences.HasPasTabAttributes(_CurrentSheet) Then ' PasTab vorhanden
                        SaveLocation = EPasTabSaveLocation.OnSheet
                        FoundSheetOptions = True
                        PasTabAttributes = TolTablePreferences.ReadPasTabAttributes(_CurrentSheet)
                    End If
                    ' Cleared here so it stays empty when no background is visible.
                    BackgroudSheetName = ""
                    If _CurrentSheet.BackgroundVisible Then
                        thisBackgroundSheet = _CurrentSheet.Background
                        If Not thisBackgroundSheet Is Nothing Then
                            BackgroudSheetName = thisBackgroundSheet.Name
                            ' Set even when the sheet already has options, so callers can see that
                            ' both places hold data although only the sheet options are returned.
                            FoundBackgroundSheetOptions = TolTablePreferences.HasPasTabAttributes(thisBackgroundSheet)
                            If FoundSheetOptions = False And FoundBackgroundSheetOptions Then ' no Sheet options but Background -> read Background
                                SaveLocation = EPasTabSaveLocation.OnBackgroundSheet
                                PasTabAttributes = TolTablePreferences.ReadPasTabAttributes(thisBackgroundSheet)
                                ' A background that reports options but yields none on reading is
                                ' treated as not found.
                                If PasTabAttributes Is Nothing Then SaveLocation = EPasTabSaveLocation.NotFound
                            End If
                        End If
                    End If
                Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igBackgroundSection 'sheet template not yet supported
                    Throw New NotImplementedException
            End Select

        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(thisSection)
            ToolBase.ReleaseCOM(thisBackgroundSheet)
        End Try
        Return PasTabAttributes
    End Function

    ''' <summary>
    ''' Store PasTab options to Sheet or Background property bag
    ''' </summary>
    Public Sub SavePassTabAttributes(PasTabAttr As TolTablePreferences, ByVal SaveToBackground As Boolean)
        ' On a working sheet, SaveToBackground picks the sheet or its background; with the
        ' background hidden nothing is saved and no flag changes. On a background-section sheet
        ' the options go onto that sheet whatever SaveToBackground says. Exceptions are swallowed,
        ' so a failed save is not reported to the caller.
        Dim thisBackgroundSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
        Dim thisSection As SolidEdgeDraft_VALRETIA.Section = Nothing

        If _CurrentSheet Is Nothing Then Return

        Try
            thisSection = _CurrentSheet.Section
            Select Case thisSection.Type
                Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection
                    If Not SaveToBackground Then
                        TolTablePreferences.SavePasTabAttributes(_CurrentSheet, PasTabAttr)
                        FoundSheetOptions = True
                    Else
                        If _CurrentSheet.BackgroundVisible Then
                            thisBackgroundSheet = _CurrentSheet.Background
                            If Not thisBackgroundSheet Is Nothing Then
                                TolTablePreferences.SavePasTabAttributes(thisBackgroundSheet, PasTabAttr)
                                FoundBackgroundSheetOptions = True
                            End If
                        End If
                    End If
                Case SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igBackgroundSection 'Background Sheet
                    TolTablePreferences.SavePasTabAttributes(_CurrentSheet, PasTabAttr)
                    FoundBackgroundSheetOptions = True
            End Select

        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(thisSection)
            ToolBase.ReleaseCOM(thisBackgroundSheet)
        End Try
    End Sub

    ''' <summary>
    ''' clears only the current open attributes set
    ''' </summary>
    Public Sub ClearWorkingPassTabAttributes()
        'sollte ein Blatt Style keine PasTabAttribute beinhalten
        Dim thisSection As SolidEdgeDraft_VALRETIA.Section = Nothing

        ' Clears options only on a working-section sheet; background-section sheets keep theirs.
        If _CurrentSheet Is Nothing Then Return

        Try
            thisSection = _CurrentSheet.Section
            If thisSection.Type = SolidEdgeDraft_VALRETIA.SheetSectionTypeConstants.igWorkingSection Then
                TolTablePreferences.ClearPasTabAttributes(_CurrentSheet)
                FoundSheetOptions = False
            End If
        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(thisSection)
        End Try
    End Sub

    ''' <summary>
    ''' clears Sheet PasTab options
    ''' </summary>
    Public Sub ClearSheetPassTabAttributes()
        ' Unlike ClearWorkingPassTabAttributes there is no section or Nothing check, and any
        ' exception, including a missing sheet, is swallowed. FoundSheetOptions is not updated.
        Try
            TolTablePreferences.ClearPasTabAttributes(_CurrentSheet)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' correct Column Width, calculate from Text value
    ''' </summary>
    Public Sub CorrectColWidthAndHeight(TabAttributes As TolTableProperties, HeaderTexts As List(Of String))
        ' HeaderTexts needs at least five entries, in column order from Mass to Grenzmass. Each
        ' width can only grow, to fit its header. The line height is replaced outright by the
        ' measured height.
        TabAttributes.BreiteMassWPF = CorrectColWidth(TabAttributes, HeaderTexts(0), TabAttributes.BreiteMassWPF)
        TabAttributes.BreiteAbmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(1), TabAttributes.BreiteAbmassWPF)
        TabAttributes.BreiteHoechstmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(2), TabAttributes.BreiteHoechstmassWPF)
        TabAttributes.BreiteMindestmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(3), TabAttributes.BreiteMindestmassWPF)
        TabAttributes.BreiteGrenzmassWPF = CorrectColWidth(TabAttributes, HeaderTexts(4), TabAttributes.BreiteGrenzmassWPF)
        TabAttributes.LineHeightWPF = CorrectRowHeight(TabAttributes)
    End Sub

    ''' <summary>
    ''' correct Column Width, calculate from Text value
    ''' </summary>
    Public Sub CorrectColWiths(PasTabAttr As TolTableProperties, HeaderTexts As List(Of String))
        ' The same width correction as CorrectColWidthAndHeight, but LineHeightWPF is left
        ' unchanged.
        PasTabAttr.BreiteMassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(0), PasTabAttr.BreiteMassWPF)
        PasTabAttr.BreiteAbmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(1), PasTabAttr.BreiteAbmassWPF)
        PasTabAttr.BreiteHoechstmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(2), PasTabAttr.BreiteHoechstmassWPF)
        PasTabAttr.BreiteMindestmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(3), PasTabAttr.BreiteMindestmassWPF)
        PasTabAttr.BreiteGrenzmassWPF = CorrectColWidth(PasTabAttr, HeaderTexts(4), PasTabAttr.BreiteGrenzmassWPF)
    End Sub

    ''' <summary>
    ''' correct Row Height, calculate from Text value
    ''' </summary>
    Public Function CorrectRowHeight(TabAttributes As TolTableProperties) As Double
        Dim boxW, boxH As Double

        ' The height of "MM" in the table font, including the border offset on both sides, is used
        ' as the row height. If no sheet is held or measuring fails, boxH stays 0 and 0 is
        ' returned.
        GetMinimumTextBoxSize(TabAttributes, "MM", TabAttributes.TablePreferences.Schriftart, TabAttributes.TablePreferences.Schriftgrad, boxW, boxH)
        Return boxH
    End Function

    ''' <summary>
    ''' read dimensions from Sheet and fillup TolTab.TolList Info 
    ''' </summary>
    Private Function GetDimData(thisSheet As SolidEdgeDraft_VALRETIA.Sheet, tabAttributes As TolTablePreferences, dimFilter As TolTablePreferences.EDimFilterConstants, errorDimList As List(Of SEDimTolInfoEx)) As DimTolList
        ' Reads every dimension on the sheet, keeps those that match dimFilter and pass
        ' validation, and puts failures into errorDimList. Dimensions that match no filter are
        ' dropped silently.
        Dim DimListe As New DimTolList
        Dim i_dimNo As Integer = 0
        Dim thisDims As SolidEdgeFrameworkSupport_VALRETIA.Dimensions = Nothing

        ' If the dimensions cannot be read, the count stays 0 and an empty list is returned.
        Try
            thisDims = thisSheet.Dimensions
            i_dimNo = thisDims.Count
        Catch ex As Exception

        End Try

        'Tolerance classfile from SolidEdge
        Dim tolClassFile As Object = Nothing
        ' The classes file path and the rounding settings below are shared static settings, so
        ' they are set before any SEDimTolInfoEx is built. They also remain in force for later
        ' readers.
        VALRETIATool.SEApplication.GetGlobalParameter(SolidEdgeFramework_VALRETIA.ApplicationGlobalConstants.seApplicationGlobalPropertyDefinitions, tolClassFile)
        'set the tolerance class file before reading dims
        SEDimToleranceInfo.SEClassesFile = tolClassFile.ToString

        'Schalter um Tolerance & Class Value auf Einheit "millimeter" umzurechnen
        SEDimToleranceInfo.ProcessUnitTolerances = True

        ' Rundungsgenauigkeit in mm für die Maße 
        SEDimInfo.ValueDecimals = tabAttributes.RundenMass

        ' Rundungsgenauigkeit in um für die Toleranzen
        SEDimToleranceInfo.ToleranceDecimals = tabAttributes.RundenToleranz

        SEDimToleranceInfo.LimitDecimals = tabAttributes.RundenGrenze

        SEDimInfo.ShowTrailingZeros = True
        Dim d_Dim As SolidEdgeFrameworkSupport_VALRETIA.Dimension = Nothing

        ' Solid Edge collections are 1-based.
        For i = 1 To i_dimNo
            ' The previous dimension is released at the top of each pass, so the Continue For
            ' paths release it too. The last one is released after the loop.
            ToolBase.ReleaseCOM(d_Dim)
            d_Dim = thisDims.Item(i)

            ' The first read uses ReadTolOrHole. OnlyClasses keeps dimensions with a class,
            ' TolerancesAndClasses those with either, and OnlyTolerances those with a tolerance.
            ' Only the first two add the second shaft entry.
            Dim toleranceInfo As New SEDimTolInfoEx(d_Dim, True, SEDimToleranceInfo.ToleranceClassReadMode.ReadTolOrHole)

            Select Case dimFilter
                Case TolTablePreferences.EDimFilterConstants.OnlyClasses
                    If toleranceInfo.HasClass Then
                        toleranceInfo.ValidateTolerance()
                        ' A positive validation code or the TolError flag moves the entry to the
                        ' error list instead of the table.
                        If toleranceInfo.ValidateError > 0 Or toleranceInfo.TolError Then
                            'errormessage add to list
                            errorDimList.Add(toleranceInfo)
                            Continue For
                        End If

                        DimListe.Add(toleranceInfo)
                        If toleranceInfo.HasHoleShaftClass Then
                            ' A hole/shaft class gives a second table entry for the same
                            ' dimension, read in ReadShaft mode. If that second read fails
                            ' validation, the first entry stays in the list and the dimension also
                            ' appears in the error list.
                            toleranceInfo =
                                New SEDimTolInfoEx(d_Dim, True, SEDimToleranceInfo.ToleranceClassReadMode.ReadShaft)
                            toleranceInfo.ValidateTolerance()
                            If toleranceInfo.ValidateError > 0 Or toleranceInfo.TolError Then
                                'errormessage add to list
                                errorDimList.Add(toleranceInfo)
                                Continue For
                            End If

                            DimListe.Add(toleranceInfo)
                        End If
                    End If
                Case TolTablePreferences.EDimFilterConstants.TolerancesAndClasses
                    If toleranceInfo.HasTolerance Or toleranceInfo.HasClass Then
                        toleranceInfo.ValidateTolerance()
                        If toleranceInfo.ValidateError > 0 Or toleranceInfo.TolError Then
                            'errormessage add to list
                            errorDimList.Add(toleranceInfo)
                            Continue For
                        End If

                        DimListe.Add(toleranceInfo)
                        If toleranceInfo.HasHoleShaftClass Then
                            toleranceInfo =
                                New SEDimTolInfoEx(d_Dim, True, SEDimToleranceInfo.ToleranceClassReadMode.ReadShaft)
                            toleranceInfo.ValidateTolerance()
                            If toleranceInfo.ValidateError > 0 Or toleranceInfo.TolError Then
                                'errormessage add to list
                                errorDimList.Add(toleranceInfo)
                                Continue For
                            End If

                            DimListe.Add(toleranceInfo)
                        End If
                    End If
                ' Here a hole/shaft class never produces a second entry, because only the
                ' tolerance is looked at.
                Case TolTablePreferences.EDimFilterConstants.OnlyTolerances
                    If toleranceInfo.HasTolerance Then
                        toleranceInfo.ValidateTolerance()
                        If toleranceInfo.ValidateError > 0 Or toleranceInfo.TolError Then
                            'errormessage add to list
                            errorDimList.Add(toleranceInfo)
                            Continue For
                        End If

                        DimListe.Add(toleranceInfo)
                    End If
            End Select
        Next
        ToolBase.ReleaseCOM(d_Dim)
        ToolBase.ReleaseCOM(thisDims)

        Return DimListe
    End Function

    ''' <summary>
    ''' Tabelle vorbereiten (Layer, Farben, Stärken etc.)
    ''' </summary>
    Private Sub PrepareTable(TabAttributes As TolTableProperties, ByRef TolTabelle As SE_Table)
        ' Copies the preferences into SETable. The second header line is scaled from the first;
        ' for example, a CellHeight of 5 and SecondLanguageScale 0.8 give a SecondHeaderHeight of
        ' 4.
        With TolTabelle
            .HeaderHeight = TabAttributes.TablePreferences.CellHeight
            .RowHeight = TabAttributes.TablePreferences.CellHeight
            .SecondHeaderHeight = .HeaderHeight * TabAttributes.TablePreferences.SecondLanguageScale
            .SecondTextScale = TabAttributes.TablePreferences.SecondLanguageScale
            .SecondLanguage = TabAttributes.TablePreferences.SecondLanguageRow
            .UseSecondHeaderLine = Not String.IsNullOrEmpty(TabAttributes.TablePreferences.SecondLanguageRow)
            .DoMultipleLanguages = TabAttributes.TablePreferences.DoMultiLanguage
            .PrimaryLanguage = TabAttributes.TablePreferences.PrimaryLanguage
            ' The split does no trimming, so "en, fr" yields "en" and " fr", and an empty setting
            ' yields one empty entry.
            .SecondaryLanguageList = TabAttributes.TablePreferences.SecondaryLanguages.Split(","c).ToList
            .AllowTableMove = TabAttributes.TablePreferences.AllowTableMove
            .LayerName = TabAttributes.TablePreferences.TableLayerNames
            .GroupName = TabAttributes.TablePreferences.TableGroupNames
            .ColumnCount = 5

            ' Without a primary language the headers come from the tool's own texts. With one they
            ' come from that language's file, and if it cannot be loaded the headers keep their
            ' earlier texts.
            If String.IsNullOrEmpty(.PrimaryLanguage) Then
                For i = 0 To .ColumnCount - 1
                    .Headers(i).Text = VALRETIATool.ToolNls.GetNLString("Table." & .Headers(i).Key)
                Next
            Else
                Dim primNls = GetLanguageNLS(.PrimaryLanguage)
                If Not (primNls Is Nothing) Then
                    For i = 0 To .ColumnCount - 1
                        .Headers(i).Text = primNls.GetNLString("Table." & .Headers(i).Key)
                    Next
                End If
            End If

            ' Second-line header texts are set here only for single-language output. With
            ' DoMultipleLanguages on, SecondText is left as it was.
            If Not .DoMultipleLanguages Then
                If Not String.IsNullOrEmpty(.SecondLanguage) Then
                    For i = 0 To .ColumnCount - 1
                        .Headers(i).SecondText = TabAttributes.TextHeadersSecLang(i)
                    Next
                End If
            End If

            .Padding = TabAttributes.TablePreferences.RandOffset
            .Font = TabAttributes.TablePreferences.Schriftart
            .FontSize = TabAttributes.TablePreferences.Schriftgrad
            .FontColor = TabAttributes.TablePreferences.Schriftfarbe
            .LineColor = TabAttributes.TablePreferences.LineColor
            .LineWidth = TabAttributes.TablePreferences.LineWidth
            .Headers(0).Width = TabAttributes.TablePreferences.BreiteMass
            .Headers(1).Width = TabAttributes.TablePreferences.BreiteAbmass
            .Headers(2).Width = TabAttributes.TablePreferences.BreiteHoechstmass
            .Headers(3).Width = TabAttributes.TablePreferences.BreiteMindestmass
            .Headers(4).Width = TabAttributes.TablePreferences.BreiteGrenzmass
            .Headers(0).TextHAlign = TabAttributes.TablePreferences.HAlignMass
            .Headers(1).TextHAlign = TabAttributes.TablePreferences.HAlignAbmass
            .Headers(2).TextHAlign = TabAttributes.TablePreferences.HAlignHoechstmass
            .Headers(3).TextHAlign = TabAttributes.TablePreferences.HAlignMindestmass
            .Headers(4).TextHAlign = TabAttributes.TablePreferences.HAlignGrenzmass
            ' Only columns 1 to 4 are switched here; the visibility of column 0 is never set. A
            ' TabellenForm value not listed keeps the previous Show flags.
            Select Case TabAttributes.TablePreferences.TabellenForm
                Case TolTablePreferences.ETableForm.Tolerances
                    .Headers(1).Show = True
                    .Headers(2).Show = False
                    .Headers(3).Show = False
                    .Headers(4).Show = False
                Case TolTablePreferences.ETableForm.Limits
                    .Headers(1).Show = False
                    .Headers(2).Show = False
                    .Headers(3).Show = False
                    .Headers(4).Show = True
                Case TolTablePreferences.ETableForm.TolerancesLimits
                    .Headers(1).Show = True
                    .Headers(2).Show = False
                    .Headers(3).Show = False
                    .Headers(4).Show = True
                Case TolTablePreferences.ETableForm.ToleranceUpperLower
                    .Headers(1).Show = True
                    .Headers(2).Show = True
                    .Headers(3).Show = True
                    .Headers(4).Show = False
                Case TolTablePreferences.ETableForm.UpperLower
                    .Headers(1).Show = False
                    .Headers(2).Show = True
                    .Headers(3).Show = True
                    .Headers(4).Show = False
            End Select
            ' The reference point comes from the WPF position choice, the same value
            ' CalculateTablePosition and FillTolerancesToTable read.
            .ReferencePointPosition = ConvertTableReferencePoint(TabAttributes.SelectPosWPF)

            If TabAttributes.TablePreferences.ColumnHeaderAtTop Then
                .HeaderDisplay = SE_Table.EHeaderDisplayType.HeaderTop
            Else
                .HeaderDisplay = SE_Table.EHeaderDisplayType.HeaderBottom
            End If

            If Not String.IsNullOrEmpty(TabAttributes.TablePreferences.SecondLanguageRow) Then
                .UseSecondHeaderLine = True
            End If
        End With
    End Sub

    Private Function ErrorText(tolErrors As List(Of SEDimTolInfoEx), toolNls As VALRETIA.Framework.Text.NLS) As String
        ' Builds a heading plus one line per failed dimension, in the form "name (value class):
        ' message". For example, Value 12.5 with class H7 shows as "(12.50 H7)". DimError or
        ' TolError take precedence over ValidateError, and an entry with neither gives no line.
        Dim message As New StringBuilder
        message.AppendLine(toolNls.NLTranslate("MessageText", "DimensionErrors"))

        For Each tolError In tolErrors
            Dim displayedValue = String.Format("{0:0.00}", tolError.Value)
            If tolError.HasClass Then displayedValue &= String.Format(" {0}", tolError.Class)

            If tolError.DimError Or tolError.TolError Then
                Errorl10n(tolError.TolErrorMessage, toolNls)

                message.AppendLine(String.Format("{0} ({1}): {2}", tolError.DisplayName, displayedValue, Errorl10n(tolError.TolErrorMessage, toolNls)))
            ElseIf tolError.ValidateError > 0 Then
                message.AppendLine(String.Format("{0} ({1}): {2}", tolError.DisplayName, displayedValue, Errorl10n(tolError.ValidateError, toolNls)))
            End If
        Next

        Return message.ToString
    End Function

    Private Function Errorl10n(tolErr As SEDimTolInfoEx.EValidateError, toolnls As VALRETIA.Framework.Text.NLS) As String
        ' The enum member's name is used as the translation key.
        Return toolnls.NLTranslate("MessageText", tolErr.ToString)
    End Function

    Private Function Errorl10n(tolErr As String, toolnls As VALRETIA.Framework.Text.NLS) As String
        ' Turns the message into a key by capitalizing the first letter of each word and dropping
        ' the spaces; "value out of range" becomes "ValueOutOfRange". Other letters keep their
        ' case, and repeated spaces simply disappear.
        Dim sb As New StringBuilder
        Dim nextUpper = True
        For Each c In tolErr
            If c = " "c Then
                nextUpper = True
            Else
                If nextUpper Then
                    c = Char.ToUpper(c)
                    nextUpper = False
                End If
                sb.Append(c)
            End If
        Next
        Return toolnls.NLTranslate("MessageText", sb.ToString)
    End Function

    Private Function ConvertTableReferencePoint(ByVal Position As TolTablePreferences.ETablePosition) As SE_Table.ETablePosition
        If Position = TolTablePreferences.ETablePosition.TopLeft Then
            Return SE_Table.ETablePosition.TopLeft
        ElseIf Position = TolTablePreferences.ETablePosition.TopRight Then
            Return SE_Table.ETablePosition.TopRight
        ElseIf Position = TolTablePreferences.ETablePosition.BottomLeft Then
            Return SE_Table.ETablePosition.BottomLeft
        ElseIf Position = TolTablePreferences.ETablePosition.BottomRight Then
            Return SE_Table.ETablePosition.BottomRight
        End If
    End Function

    ''' <summary>
    ''' calculate Tol Table Start Position in SE Coordinates
    ''' fill options dialoge Preview with location
    ''' </summary>
    Private Sub CalculateTablePosition(ByRef ThisSheet As SolidEdgeDraft_VALRETIA.Sheet, TabAttributes As TolTableProperties, DimCount As Integer)
        ' With AutoAlign, AutoDock places the table using its height for DimCount rows and its
        ' width. Otherwise the preference offsets are measured from the chosen sheet corner. For
        ' example, with a sheet height of 297 and TopL of 10, a top-left table starts at Y 287.
        Dim PosX, PosY As Double

        If TabAttributes.TablePreferences.AutoAlign Then
            AutoDock.GetAutoDockPosition(ThisSheet, TabAttributes, PosX, PosY, SETable.Height(DimCount), SETable.Width)
        Else
            Dim tmpSheetSetup = ThisSheet.SheetSetup
            ' An unlisted position leaves PosX and PosY at 0, so the start becomes the sheet
            ' origin.
            Select Case TabAttributes.SelectPosWPF
                Case TolTablePreferences.ETablePosition.BottomLeft
                    PosX = TabAttributes.TablePreferences.LeftB
                    PosY = TabAttributes.TablePreferences.BottomL

                Case TolTablePreferences.ETablePosition.TopLeft
                    PosX = TabAttributes.TablePreferences.LeftT
                    PosY = tmpSheetSetup.SheetHeight - TabAttributes.TablePreferences.TopL

                Case TolTablePreferences.ETablePosition.TopRight
                    PosX = tmpSheetSetup.SheetWidth - TabAttributes.TablePreferences.RightT
                    PosY = tmpSheetSetup.SheetHeight - TabAttributes.TablePreferences.TopR

                Case TolTablePreferences.ETablePosition.BottomRight
                    PosX = tmpSheetSetup.SheetWidth - TabAttributes.TablePreferences.RightB
                    PosY = TabAttributes.TablePreferences.BottomR
            End Select
            ToolBase.ReleaseCOM(tmpSheetSetup)
        End If

        ' Every branch ends here, so the start point is always overwritten.
        SETable.StartX = PosX
        SETable.StartY = PosY

    End Sub


    Private Sub FillTolerancesToTable(DimList As DimTolList, TolTabelle As SE_Table, TabAttributes As TolTableProperties)
        ' Rows are cleared first so a redraw does not duplicate them.
        TolTabelle.ClearRows()

        Dim sortAsc As Boolean
        ' The direction depends on both the setting and the anchor. Ascending with a top anchor,
        ' or descending with a bottom anchor, walks the list forward; the other two combinations
        ' walk it backward.
        If TabAttributes.TablePreferences.SortAscending Then
            If TabAttributes.SelectPosWPF = TolTablePreferences.ETablePosition.TopLeft _
            Or TabAttributes.SelectPosWPF = TolTablePreferences.ETablePosition.TopRight Then
                sortAsc = True
            Else
                sortAsc = False
            End If
        Else
            If TabAttributes.SelectPosWPF = TolTablePreferences.ETablePosition.TopLeft _
            Or TabAttributes.SelectPosWPF = TolTablePreferences.ETablePosition.TopRight Then
                sortAsc = False
            Else
                sortAsc = True
            End If
        End If

        If sortAsc Then
            For j = 0 To DimList.TolList.Count - 1
                Dim newRow As SE_Table.RowInfo = TolTabelle.AddRow()
                newRow.Height = TolTabelle.RowHeight
                FillRow(newRow, DimList.TolList.Values(j), TabAttributes.UseSEValueDisplayWPF)
            Next
        Else
            For i = DimList.TolList.Count - 1 To 0 Step -1
                Dim newRow As SE_Table.RowInfo = TolTabelle.AddRow()
                newRow.Height = TolTabelle.RowHeight
                FillRow(newRow, DimList.TolList.Values(i), TabAttributes.UseSEValueDisplayWPF)
            Next
        End If
    End Sub

    Private Sub FillRow(row As SE_Table.RowInfo, DInfo As SEDimTolInfoEx, UseSEValueDisplay As Boolean)
        ' All five cells are filled whatever columns are shown, and PrepareTable's Show flags
        ' decide visibility. Cell 0 is the value, a space and the class, so "25 H7", or "25 " when
        ' there is no class. Cells 1 and 4 hold upper over lower on two lines and are marked as
        ' half cells.
        With DInfo
            If UseSEValueDisplay Then
                row.RowCells(0).Text = .DimValueDisplayed & " " & .Class
            Else
                row.RowCells(0).Text = .DimValueString & " " & .Class
            End If

            row.RowCells(1).Text = .UpperTolString & vbLf & .LowerTolString 'Abmaß
            row.RowCells(1).IsHalf = True
            row.RowCells(2).Text = .UpperLimitString 'Höchstmaß
            row.RowCells(3).Text = .LowerLimitString 'Mindestmaß
            row.RowCells(4).Text = .UpperLimitString & vbLf & .LowerLimitString 'Grenzmaß
            row.RowCells(4).IsHalf = True
        End With
    End Sub

    Private Function CorrectColWidth(TabAttributes As TolTableProperties, TestText As String, TestValue As Double) As Double
        Dim boxW, boxH As Double

        ' The header text is padded with a space on each side and measured in the table font. The
        ' wider of measured and current width wins: measured 18.4 against current 15 gives 18.4,
        ' measured 12 keeps 15. A failed measurement leaves boxW at 0, so the current width is
        ' kept.
        GetMinimumTextBoxSize(TabAttributes, " " & TestText & " ", TabAttributes.TablePreferences.Schriftart, TabAttributes.TablePreferences.Schriftgrad, boxW, boxH)
        If boxW > TestValue Then
            CorrectColWidth = boxW
        Else
            CorrectColWidth = TestValue
        End If
    End Function

    Private Sub GetMinimumTextBoxSize(TabAttributes As TolTableProperties, TestText As String, Schriftart As String, Schriftgrad As Double, ByRef BoxWidth As Double, ByRef BoxHeight As Double)
        Dim TextBoxes As SolidEdgeFrameworkSupport_VALRETIA.TextBoxes = Nothing
        Dim evalTextBox As SolidEdgeFrameworkSupport_VALRETIA.TextBox = Nothing
        Dim TextEdit As SolidEdgeFrameworkSupport_VALRETIA.TextEdit = Nothing

        ' A temporary text box at the origin is set up with the table font, size and border
        ' offset, measured with auto edges and then deleted. The outputs get the box size plus
        ' twice the border offset. They are not written when no sheet is held or the measurement
        ' fails, so callers should pass in 0.
        If _CurrentSheet Is Nothing Then Return

        Try
            TextBoxes = _CurrentSheet.TextBoxes
            evalTextBox = TextBoxes.Add(0, 0, 0)
            evalTextBox.Text = " "
            TextEdit = evalTextBox.Edit
            TextEdit.Font = Schriftart
            TextEdit.TextSize = Schriftgrad
            TextEdit.BeforeSpacing = 0
            TextEdit.AfterSpacing = 0
            evalTextBox.BorderOffset = TabAttributes.TablePreferences.RandOffset
            evalTextBox.Text = TestText
            evalTextBox.PlacementType = SolidEdgeFrameworkSupport_VALRETIA.TextPlacementTypeConstants.igTextPlacementAutoEdges
            BoxWidth = evalTextBox.Width + 2.0 * evalTextBox.BorderOffset
            BoxHeight = evalTextBox.Height + 2.0 * evalTextBox.BorderOffset
            ' After a successful release and delete, both variables are set to Nothing so the
            ' Finally block does not release them a second time.
            ToolBase.ReleaseCOM(TextEdit)
            TextEdit = Nothing
            evalTextBox.Delete()
            evalTextBox = Nothing
        Catch ex As Exception
        Finally
            ToolBase.ReleaseCOM(TextEdit)
            ToolBase.ReleaseCOM(evalTextBox)
            ToolBase.ReleaseCOM(TextBoxes)
        End Try
    End Sub

    Private Function FormatLength(ByVal Value As Double) As String
        Try
            ' Missing.Value fills the optional parameter of FormatUnit. If the conversion fails,
            ' for example once _UOMmm is gone, the plain number is returned.
            FormatLength = _UOMmm.FormatUnit(UnitTypeConstants.igUnitDistance, Value, Missing.Value).ToString
        Catch ex As Exception
            FormatLength = Value.ToString
        End Try
    End Function

    Private Function ParseLength(ByVal Text As String) As Double
        Try
            ' A failed parse returns 0, which looks the same to the caller as a real zero length.
            ParseLength = _UOMmm.ParseUnit(UnitTypeConstants.igUnitDistance, Text)
        Catch ex As Exception
            ParseLength = 0
        End Try
    End Function

    Private Function GetLanguageNLS(ByVal lang As String) As VALRETIA.Framework.Text.NLS
        ' Loads the "ClsTab" texts for the language from the application's language source. It
        ' returns Nothing for an empty language or when the NLS object reports an error.
        If String.IsNullOrEmpty(lang) Then Return Nothing
        ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        Dim tmpNls As New VALRETIA.Framework.Text.NLS("ClsTab", lang, ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath))
        If tmpNls.LastError = "" Then
            Return tmpNls
        Else
            Return Nothing
        End If
    End Function

End Module
