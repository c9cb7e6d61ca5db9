Imports System.Security
Imports Xunit

''' <summary>The rules the table jobs rest on: dimension filter and validation, table position, settings kept on the sheet.</summary>
Public Class ToleranceRulesTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so each test gets its own session and temporary
    ''' folder, which Dispose removes again.
    ''' </summary>
    Private ReadOnly session As New ToolSession()
    ''' <summary>
    ''' Values are in metres and the drafts use mm: D1 (0.0125) is a plus/minus tolerance row and D2
    ''' (0.025) an H7 fit row, and both can enter the table.
    ''' </summary>
    Private Shared ReadOnly TwoDimensions As String =
        ToolSession.Dimension("D1", 0.0125, "igTolerance", "PrimaryUpperTolerance=""+0.1"" PrimaryLowerTolerance=""-0.05""") &
        ToolSession.Dimension("D2", 0.025, "igClassfit", "UseStandardLimitAndFitTolerance=""true"" PrimaryToleranceSymbol=""H7""")

    Public Sub Dispose() Implements IDisposable.Dispose
        session.Dispose()
    End Sub

    ''' <summary>
    ''' The settings XML is escaped because the tool keeps it on the sheet as the value of the
    ''' TolTableAttr attribute, wrapped with FilePrefsVersion 1.
    ''' </summary>
    Private Shared Function StoredSettings(settings As String) As String
        Return "<AttributeSet Name=""PBUSETools""><Attribute Name=""TolTableAttr"" Value=""" &
            SecurityElement.Escape("<TolTableProperties1><FilePrefsVersion>1</FilePrefsVersion>" & settings & "</TolTableProperties1>") & """ /></AttributeSet>"
    End Function

    ''' <summary>Text, lower left and upper right corner (key points 0 and 4) of each table text box.</summary>
    Private Function TableBoxes() As List(Of (Text As String, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double))
        Dim boxes As New List(Of (Text As String, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double))
        ' Reads the sheet's first group, where the table is drawn; any other group is not looked
        ' at.
        For Each t In session.Document.ActiveSheet.Groups.Item(1).TextBoxes
            Dim x1, y1, x2, y2, z As Double, kind As SolidEdgeFramework_VALRETIA.KeyPointType, handle As Integer
            t.GetKeyPoint(0, x1, y1, z, kind, handle)
            t.GetKeyPoint(4, x2, y2, z, kind, handle)
            boxes.Add((CStr(t.Text), x1, y1, x2, y2))
        Next
        Return boxes
    End Function

    <Fact>
    Public Sub SettingsStoredOnTheSheetChooseFilterAndCorner()
        session.Initialize()
        ' The stored settings keep only the fit row and put the table at the lower right: on the
        ' 0.42 wide sheet RightB 0.02 puts the right edge at 0.4, and BottomR 0.01 puts the bottom
        ' edge at 0.01.
        session.OpenDraft(TwoDimensions & StoredSettings(
            "<Filter>OnlyClasses</Filter><SelectPos>BottomRight</SelectPos><AutoAlign>false</AutoAlign><RightB>0.02</RightB><BottomR>0.01</BottomR>"))
        session.RunCommand(0)
        Assert.Equal({"Maß", "Toleranz", "25 H7", "+0.021" & vbLf & " 0"}.OrderBy(Function(t) t), session.TableTexts().OrderBy(Function(t) t))
        Assert.Equal(0.4, TableBoxes().Max(Function(t) t.X2), 6)
        Assert.Equal(0.01, TableBoxes().Min(Function(t) t.Y1), 6)
        ' The settings read from the sheet are written back to it after the refresh.
        Assert.Contains("<Filter>OnlyClasses</Filter>", CStr(session.Document.ActiveSheet.AttributeSets.Item("PBUSETools").Item("TolTableAttr").Value))
    End Sub

    <Fact>
    Public Sub AutoAlignedTableMovesPastADrawingViewAtItsCorner()
        session.Initialize()
        ' The view covers x 0 to 0.1 and y 0.15 to 0.297; the table's left edge lands at 0.105 and
        ' its top at 0.292, 0.005 clear of the view and of the sheet top.
        session.OpenDraft(TwoDimensions & "<DrawingView Name=""Front"" X1=""0"" Y1=""0.15"" X2=""0.1"" Y2=""0.297"" />")
        session.RunCommand(0)
        Assert.Equal(0.105, TableBoxes().Min(Function(t) t.X1), 6)
        Assert.Equal(0.292, TableBoxes().Max(Function(t) t.Y2), 6)
    End Sub

    <Fact>
    Public Sub DimensionsTheTableCannotTakeAreListedWithTheirReason()
        session.Initialize()
        ' The Replace drops the linear DimensionType that Dimension always writes, so A1 carries
        ' only the angular one; Z1 has zero tolerances and C1 an unknown fit symbol.
        session.OpenDraft(TwoDimensions &
            ToolSession.Dimension("A1", 0.5, "igClassfit", "DimensionType=""igDimTypeAngular"" UseStandardLimitAndFitTolerance=""true"" PrimaryToleranceSymbol=""H7""").Replace("DimensionType=""igDimTypeLinear"" ", "") &
            ToolSession.Dimension("Z1", 0.02, "igTolerance", "PrimaryUpperTolerance=""0"" PrimaryLowerTolerance=""0""") &
            ToolSession.Dimension("C1", 0.02, "igClassfit", "UseStandardLimitAndFitTolerance=""true"" PrimaryToleranceSymbol=""Q9"""))
        session.RunCommand(0)
        Dim message As String = Assert.Single(session.Messages)
        Assert.Contains("A1", message)
        Assert.Contains("Angular dimensions are not allowed", message)
        ' Values are shown in mm with two decimals, so 0.02 appears as 20.00.
        Assert.Contains("Z1 (20.00): Upper and lower tolerance are zero", message)
        Assert.Contains("C1 (20.00 Q9): Undefined tolerances", message)
        ' Six texts are the two headers plus two per row, so only D1 and D2 made it into the
        ' table.
        Assert.Equal(6, session.TableTexts().Count)
    End Sub

    <Fact>
    Public Sub EachShownColumnHasItsHeaderAboveIt()
        session.Initialize()
        session.OpenDraft(TwoDimensions & StoredSettings("<TabellenForm>TolerancesLimits</TabellenForm>"))
        session.RunCommand(0)
        ' D1's limits: 12.5 + 0.1 = 12.600 and 12.5 - 0.05 = 12.450.
        Dim limits = TableBoxes().Single(Function(b) b.Text = "12.600" & vbLf & "12.450")
        Dim header = TableBoxes().Single(Function(b) b.X1 = limits.X1 AndAlso b.Y1 > limits.Y1 AndAlso Not b.Text.Contains(vbLf))
        Assert.Equal("Grenzmaße", header.Text)
    End Sub

End Class
