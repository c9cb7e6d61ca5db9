Imports System.IO
Imports VALRETIATool.VALRETIAToolInterfaces1
Imports Xunit

''' <summary>The Tolerance Table tool's jobs, driven through IPBUTool as the host add-in drives it.</summary>
Public Class ToleranceTableTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh session for each fact; Dispose terminates the tool and deletes the temporary folder.
    ''' </summary>
    Private ReadOnly session As New ToolSession()
    ''' <summary>
    ''' D3 is shown without a tolerance (igNominal), so only D1 and D2 give table rows.
    ''' </summary>
    Private Shared ReadOnly ThreeDimensions As String =
        ToolSession.Dimension("D1", 0.0125, "igTolerance", "PrimaryUpperTolerance=""+0.1"" PrimaryLowerTolerance=""-0.05""") &
        ToolSession.Dimension("D2", 0.025, "igClassfit", "UseStandardLimitAndFitTolerance=""true"" PrimaryToleranceSymbol=""H7""") &
        ToolSession.Dimension("D3", 0.04, "igNominal")

    Public Sub Dispose() Implements IDisposable.Dispose
        session.Dispose()
    End Sub

    <Fact>
    Public Sub ToolInfoInitialisationAndCommands()
        ' Initialize returns what InitializeToolEx returned, run with message boxes answered.
        Assert.True(session.Initialize())
        Assert.Equal(4, session.Info.GetToolIndex())
        Assert.Equal("ClsTab", session.Info.GetToolShortName())
        Assert.Equal("Tolerance Table", session.Info.GetToolName())
        Assert.Equal(3, session.Tool.GetCommandCount())
        Assert.Equal({"Refresh Tolerance Table", "Tolerance Table Properties", "Erase Tolerance Table"},
                     Enumerable.Range(0, 3).Select(Function(i) session.Tool.GetCommandText(CShort(i))))
        session.OpenDraft(ThreeDimensions)
        ' Once a draft is open with the shipped preferences, all three commands report enabled.
        Assert.All(Enumerable.Range(0, 3), Sub(i) Assert.Equal(VALRETIAMenuState.ZPBU_ENABLED, CType(session.Tool.GetUpdatedUICommand(CShort(i)), VALRETIAMenuState)))
        Assert.Empty(session.Messages)
    End Sub

    <Fact>
    Public Sub WithoutApplicationOrGlobalFolderTheToolStartsAndEnds()
        session.Load()
        ' The options are shared, so a value left by an earlier test would otherwise reach this
        ' tool; cleared, the tool starts as in a fresh host process.
        session.ClearShared("VALRETIATool", "_ToolOptions")
        Assert.True(session.Tool.InitializeTool("en-US", Nothing))
        Assert.Equal(3, session.Tool.GetCommandCount())
        Assert.True(session.Tool.TerminateTool())
        ' Cleared so that Dispose does not terminate the tool a second time.
        session.Tool = Nothing
    End Sub

    <Fact>
    Public Sub WithoutApplicationTheToolReadsTheGivenGlobalFolder()
        ' Without the application the tool still gets the global folder; the session never copies
        ' Translations.xml there, so the tool writes it.
        Assert.True(session.Initialize(withApplication:=False))
        Assert.True(File.Exists(Path.Combine(session.GlobalPath, "Translations.xml")))
        Assert.Empty(session.Messages)
    End Sub

    <Fact>
    Public Sub RefreshTableDrawsOneRowPerTolerancedDimensionAndReplacesItself()
        session.Initialize()
        session.OpenDraft(ThreeDimensions)
        session.RunCommand(0)
        ' The header pair comes first, then D1 as 12.5 with +0.1/-0.05 padded to three decimals,
        ' then D2 as 25 H7 with its fit limits.
        Assert.Equal({"Maß", "Toleranz", "12.5 ", "+0.100" & vbLf & "-0.050", "25 H7", "+0.021" & vbLf & " 0"}, session.TableTexts())
        Assert.Equal(1, session.Document.ActiveSheet.Groups.Count)
        Assert.NotNull(session.Document.ActiveSheet.AttributeSets.Item("PBUSETools").Item("TolTableAttr"))

        ' A second refresh must replace the first table, not add a group beside it.
        session.RunCommand(0)
        Assert.Equal(1, session.Document.ActiveSheet.Groups.Count)
        Assert.Equal(6, session.TableTexts().Count)
        Assert.Empty(session.Messages)
    End Sub

    <Fact>
    Public Sub RefreshTableDrawsForAHostThatNeverSetTheToolInfosLanguage()
        session.Load()
        ' The language table is cleared before Initialize, which then finds the tool already
        ' loaded and skips SetLanguage, so the tool info never gets a language.
        session.ClearShared("VALRETIAToolInfo", "_Nls")
        session.Initialize()
        session.OpenDraft(ThreeDimensions)
        session.RunCommand(0)
        Assert.Empty(session.Messages)
        Assert.Equal(6, session.TableTexts().Count)
    End Sub

    <Fact>
    Public Sub EraseTableRemovesTableAndStoredSettings()
        session.Initialize()
        session.OpenDraft(ThreeDimensions)
        session.RunCommand(0)
        ' Command index 2 is Erase, as the command texts checked in the first test show.
        session.RunCommand(2)
        Assert.Equal(0, session.Document.ActiveSheet.Groups.Count)
        Assert.Equal(0, session.Document.ActiveSheet.TextBoxes.Count)
        Dim attributes = session.Document.ActiveSheet.AttributeSets.Item("PBUSETools")
        Assert.True(attributes Is Nothing OrElse attributes.Item("TolTableAttr") Is Nothing)
    End Sub

    <Fact>
    Public Sub SavingRedrawsTheTableWithNewValues()
        session.Initialize()
        session.OpenDraft(ThreeDimensions)
        session.RunCommand(0)
        session.Document.ActiveSheet.Dimensions.Item(1).PrimaryUpperTolerance = "+0.2"
        ' The test expects this host command to make the tool redraw the table and to have the
        ' file written with the new tolerance.
        session.RunSolidEdgeCommand(57083)
        Assert.Contains("+0.200" & vbLf & "-0.050", session.TableTexts())
        Assert.Equal(6, session.TableTexts().Count)
        Assert.Contains("+0.2", File.ReadAllText(session.Document.FullName))
    End Sub

    <Fact>
    Public Sub AnInchDraftKeepsItsUnitAfterTheCommandsAndItsTableIsRedrawnOnSaving()
        session.Initialize()
        ' Unit 18 replaces the default 17 (mm); the asserts check that it survives the commands
        ' and the save.
        session.OpenDraft(ThreeDimensions, units:=18)
        session.RunCommand(0)
        Assert.Equal(6, session.TableTexts().Count)
        session.Document.ActiveSheet.Dimensions.Item(1).PrimaryUpperTolerance = "+0.2"
        session.RunSolidEdgeCommand(57083)
        Assert.Contains("+0.200" & vbLf & "-0.050", session.TableTexts())
        Assert.Contains("Units=""18""", File.ReadAllText(session.Document.FullName))
        Assert.Equal(18, CInt(session.Document.UnitsOfMeasure.Item(1).Units))
    End Sub

    <Fact>
    Public Sub InvalidDimensionIsReportedAndLeftOut()
        session.Initialize()
        ' D4's upper tolerance lies below its lower one; its value 0.03 is reported as 30.00.
        session.OpenDraft(ThreeDimensions & ToolSession.Dimension("D4", 0.03, "igTolerance", "PrimaryUpperTolerance=""-0.1"" PrimaryLowerTolerance=""+0.05"""))
        session.RunCommand(0)
        Dim message As String = Assert.Single(session.Messages)
        Assert.Contains("D4 (30.00): Lower tolerance is greater than the upper tolerance", message)
        ' D4 is left out, so the table keeps the same six texts as without it.
        Assert.Equal(6, session.TableTexts().Count)
    End Sub

    <Fact>
    Public Sub MissingGlobalPreferencesLockTheCommands()
        ' With no ClsTab.xml in the global folder, the tool reports the preference error yet still
        ' writes Translations.xml there, and its commands stay grayed and draw nothing.
        session.Initialize(withPrefs:=False)
        Assert.Contains(session.Messages, Function(m) m.StartsWith("Error in the preference file") AndAlso m.Contains("ClsTab.xml"))
        Assert.True(File.Exists(Path.Combine(session.GlobalPath, "Translations.xml")))
        session.OpenDraft(ThreeDimensions)
        Assert.Equal(VALRETIAMenuState.ZPBU_GRAYED, CType(session.Tool.GetUpdatedUICommand(0), VALRETIAMenuState))
        session.RunCommand(0)
        Assert.Empty(session.TableTexts())
    End Sub

End Class
