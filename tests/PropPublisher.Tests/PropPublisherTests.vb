Imports Xunit
Imports System.Windows.Forms

''' <summary>
''' The Property Publisher's jobs, driven as in Solid Edge: the stand-in's document events start the
''' tool, then the rules the jobs rest on.
''' </summary>
Public Class PropPublisherTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own session, which Dispose releases.
    ''' </summary>
    Private ReadOnly session As New ToolSession()

    Public Sub Dispose() Implements IDisposable.Dispose
        session.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the named custom properties in the given order, so an expected array lines up with the
    ''' names; a property that is absent comes back as Nothing.
    ''' </summary>
    Private Function Props(doc As Object, ParamArray names() As String) As String()
        Return names.Select(Function(n) ToolSession.Prop(doc, n)).ToArray()
    End Function

    ''' <summary>
    ''' Opens the document and saves it through session.Run, then returns it so the test can read
    ''' what the save published.
    ''' </summary>
    Private Function Save(name As String) As Object
        Dim doc As Object = session.Open(name)
        session.Run(Sub() doc.Save())
        Return doc
    End Function

    <Fact>
    Public Sub ToolInfoAndInitialisationWithAndWithoutGlobalPreferences()
        ' No AdvProp.xml is in the session folder yet, so initialising fails and leaves exactly
        ' one message naming the missing file.
        Assert.False(session.Initialize(Nothing))
        Assert.Contains("not active: File not found: " & IO.Path.Combine(session.Folder, "AdvProp.xml"), session.Messages.Single())
        Assert.Equal({"AdvProp", "Property Publisher", "{F7E6D44C-5109-4c97-A531-D690E1DCC603}"},
                     {session.Info.GetToolShortName(), session.Info.GetToolName(), session.Info.GetToolKey()})
        ' Index 7 and version 223 match the "7:AdvProp" licence line and the 223 install version
        ' used by the licence utility tests; the tool registers no commands.
        Assert.Equal({7, 223, 0}, {session.Info.GetToolIndex(), session.Info.GetToolSEVersion(), session.Tool.GetCommandCount()})
        ' Copying the shipped global preferences in lets InitializeToolEx succeed, and the message
        ' count staying at one shows that success adds no message.
        IO.File.Copy(IO.Path.Combine(ToolSession.Root, "install", "GlobalPrefs", "AdvProp.xml"), IO.Path.Combine(session.Folder, "AdvProp.xml"))
        Assert.True(session.Tool.InitializeToolEx("en-US", session.App, session.Folder))
        Assert.Single(session.Messages)
        ' Terminated, then started without a host and a global folder: no options to start from.
        session.Tool.TerminateTool()
        ' Without a host and a global folder there are no options to load, so this start fails.
        Assert.False(session.Tool.InitializeTool("en-US", Nothing))
        session.Tool.TerminateTool()
    End Sub

    <Fact>
    Public Sub WithoutGlobalPreferencesAPartIsStillSaved()
        Assert.False(session.Initialize(Nothing))
        ' As at the tool's first start in a Solid Edge session: no configuration left from an earlier start.
        session.Tool.GetType().Assembly.GetType(session.Tool.GetType().Namespace & ".Tool_Commons").GetField("_ProgOptions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Dim part As Object = session.Open("block.par")
        part.Properties.Item("Custom").Add("Checked", "yes")
        session.Run(Sub() part.Save())
        ' The save still reaches the file even though the tool has no options.
        Assert.Contains("Checked", IO.File.ReadAllText(IO.Path.Combine(session.Folder, "block.par")))
    End Sub

    <Fact>
    Public Sub SavingAPartPublishesMassVolumeAndSurfaceUntilTheGeometryChanges()
        ' Sheet metal is switched off, so only the mass, volume and surface values are expected.
        session.Initialize("ToolGlobalPropertiesMain/EnableSheetMetal=false")
        Dim part As Object = Save("block.par")
        For Each name As String In {"Mass", "Volume", "Surface_Area"}
            Assert.Equal("VALRETIA AdvPropPublisher, published this variable", part.Variables.Translate(name).GetComment())
        Next
        ' Worked numbers: 100 cm^3 at 7.85 g/cm^3 is 785 g, or 0.785 kg; 16000 mm^2 is the
        ' surface; the version property starts at 0.
        Assert.Equal({"0.785", "kg", "100", "cm^3", "16000", "mm^2", "0"},
                     Props(part, "MassNumber", "MassUnit", "VolumeNumber", "VolumeUnit", "SurfaceNumber", "SurfaceUnit", "__PAP_Phys_Version"))
        ' Saved while another document is active, an unchanged part keeps its values ...
        part.Properties.Item("Custom").Item("MassNumber").Value = 1.0
        Dim plate As Object = session.Open("plate.par")
        ' Saved while plate.par is active and with its geometry unchanged, the part keeps the
        ' overwritten 1.
        session.Run(Sub() part.Save())
        Assert.Equal("1", ToolSession.Prop(part, "MassNumber"))
        ' ... and a changed one (the density is doubled) is calculated again.
        part.SetGlobalParameter(1, 15700)
        session.Run(Sub() part.Save())
        Assert.Equal({"1.57", "1"}, Props(part, "MassNumber", "__PAP_Phys_Version"))
        ' A material lighter than 1 kg/dm3 is calculated too.
        plate.SetGlobalParameter(1, 700)
        session.Run(Sub() plate.Save())
        Assert.Equal("0.07", ToolSession.Prop(plate, "MassNumber"))
    End Sub

    <Fact>
    Public Sub SavingASheetMetalPartPublishesItsSheetAndFlatPatternValues()
        session.Initialize()
        Dim sheet As Object = Save("sheet.psm")
        ' The cut time is the cut length over the velocity: 569.031853 / 11.6 ≈ 49.05447 s, and
        ' the variable keeps that formula.
        Assert.Equal({"2", "mm", "1", "mm", "203.1", "50", "1", "50", "mm", "569.031853", "mm", "11.6", "mm/s", "49.05447", "s"},
                     Props(sheet, "ThicknessNumber", "ThicknessUnit", "BendRadiusNumber", "BendRadiusUnit", "FlatXNumber", "FLatYNumber", "BendsNumber",
                           "MaxBendLengthNumber", "MaxBendLengthUnit", "CutLengthNumber", "CutLengthUnit", "CutVelocityNumber", "CutVelocityUnit", "CutTimeNumber", "CutTimeUnit"))
        Assert.Equal("CutLength / CutVelocity", sheet.Variables.Translate("CutTime").Formula)
        Assert.Empty(session.Messages)
    End Sub

    <Fact>
    Public Sub TheFlatSizeAloneReadsTheRichestFlatPatternAndOneThatCannotBeMeasuredPublishesNoFlatValues()
        ' With the bend, longest-bend and cut-length names emptied, only the flat size is left
        ' among the flat-pattern values.
        session.Initialize("ToolGlobalPropertiesModel/BendsVariableName=", "ToolGlobalPropertiesModel/BendsPropertyNumberName=",
                           "ToolGlobalPropertiesModel/MaxBendLengthVariableName=", "ToolGlobalPropertiesModel/MaxBendLengthPropertyNumberName=",
                           "ToolGlobalPropertiesModel/CutLengthVariableName=", "ToolGlobalPropertiesModel/CutLengthPropertyNumberName=")
        Dim xml As XDocument = XDocument.Load(IO.Path.Combine(session.Folder, "sheet.psm"))
        Dim flat As XElement = xml.Root.Element("FlatPattern")
        ' A second flat pattern with more features than the first, beside one design body ...
        flat.AddAfterSelf(New XElement(flat))
        flat.ElementsAfterSelf().First().SetAttributeValue("Features", 2)
        xml.Save(IO.Path.Combine(session.Folder, "richer.psm"))
        ' ... and a flat pattern without a body to measure.
        flat.ElementsAfterSelf().First().Remove()
        flat.Element("Body").Remove()
        xml.Save(IO.Path.Combine(session.Folder, "bodiless.psm"))
        Assert.Equal({"203.1", "50"}, Props(Save("sheet.psm"), "FlatXNumber", "FLatYNumber"))
        ' The richer flat pattern was copied from the first and has the same body, so it gives the
        ' same 203.1 x 50.
        Assert.Equal({"203.1", "50"}, Props(Save("richer.psm"), "FlatXNumber", "FLatYNumber"))
        ' The thickness still comes from the sheet, but with no body to measure no flat size is
        ' written.
        Assert.Equal({"2", Nothing, Nothing}, Props(Save("bodiless.psm"), "ThicknessNumber", "FlatXNumber", "FLatYNumber"))
    End Sub

    <Fact>
    Public Sub AnAssemblyGetsTheSumsOfItsPartsAndSubAssembly()
        session.Initialize()
        Dim asm As Object = session.Open("assembly.asm")
        ' The preset answer is used for the question asked during the save, whose text then turns
        ' up in Messages.
        session.Answer = "Yes"
        session.Run(Sub() session.App.StartCommand(25038))
        session.Run(Sub() asm.Save())
        Assert.StartsWith("The physical properties of assembly.asm are not up to date.", session.Messages.Single())
        ' The assembly values are the sums over its occurrences; one of them, the third, holds
        ' 0.059 m^2, which is 59000 of the 118000 mm^2.
        Assert.Equal({"2.11", "400", "118000"}, Props(asm, "MassNumber", "VolumeNumber", "SurfaceNumber"))
        ' The occurrence variable is in square metres and is compared to nine decimals.
        Assert.Equal(0.059, CDbl(asm.Occurrences.Item(3).OccurrenceDocument.Variables.Translate("Surface_Area").Value), 9)
    End Sub

    <Fact>
    Public Sub SavingADraftPublishesSheetsAndScales()
        session.Initialize()
        Dim draft As Object = Save("drawing.dft")
        ' ScaleList puts the main scale first and the other scales in parentheses, separated by
        ' semicolons.
        Assert.Equal({"A3", "2", "1:2", "1:2 ( 1:4 ; 2:1 )"}, Props(draft, "SheetSize", "SheetCount", "MainScale", "ScaleList"))
        ' The variable holds the main scale 1:2 as the number 0.5.
        Assert.Equal(0.5, CDbl(draft.Variables.Translate("MainScale").Value))
    End Sub

    <Fact>
    Public Sub NamedVariablesAndDimensionsArePublishedAndMissingOnesRemoved()
        session.Initialize()
        ' block.par already carries a DiameterNumber of 12 before the save; after saving, it and
        ' its unit are gone, while length and width come from the part.
        Assert.Equal("12", ToolSession.Prop(session.Open("block.par"), "DiameterNumber"))
        Dim part As Object = Save("block.par")
        Assert.Equal({"100.3", "mm", "50", "mm", Nothing, Nothing}, Props(part, "LengthNumber", "LengthUnit", "WidthNumber", "WidthUnit", "DiameterNumber", "DiameterUnit"))
    End Sub

    <Fact>
    Public Sub NewPartPrintingAndThePhysicalPropertiesCommandRecalculate()
        session.Initialize()
        ' A new part has no volume yet, so it publishes 0 kg.
        Dim newPart As Object = session.Answering(Function() session.App.Documents.Add("Part"))
        Assert.Equal({"0", "kg"}, Props(newPart, "MassNumber", "MassUnit"))
        Dim plate As Object = session.Open("plate.par")
        ' Printing also calculates: 0.27 kg for the plate's 100 cm^3 is 2.7 g/cm^3.
        session.Run(Sub() plate.Print())
        Assert.Equal("0.27", ToolSession.Prop(plate, "MassNumber"))
        Dim part As Object = session.Open("block.par")
        ' block.par, opened last, is the active document the command calculates.
        session.Run(Sub() session.App.StartCommand(25038))
        Assert.Equal("0.785", ToolSession.Prop(part, "MassNumber"))
    End Sub

    <Fact>
    Public Sub ConfiguredUnitsConvertTheValuesRoundedToSixDecimals()
        session.Initialize("ToolGlobalPropertiesMain/MassUnit=g", "ToolGlobalPropertiesMain/VolumeUnit=mm^3", "ToolGlobalPropertiesMain/SurfaceUnit=cm^2",
                           "ToolGlobalPropertiesMain/LengthUnit=m", "ToolGlobalPropertiesModel/ThicknessUnit=cm", "ToolGlobalPropertiesMain/VelocityUnit=m/min")
        Dim sheet As Object = Save("sheet.psm")
        ' Conversions: 154.501188 g / 19681.68 mm^3 = 7.85 g/cm^3; 20819.8 mm^2 = 208.198 cm^2; 2
        ' mm = 0.2 cm; 569.031853 mm rounds to 0.569032 m at six decimals.
        Assert.Equal({"154.501188", "g", "19681.68", "mm^3", "208.198", "cm^2", "0.2", "cm", "0.569032", "m"},
                     Props(sheet, "MassNumber", "MassUnit", "VolumeNumber", "VolumeUnit", "SurfaceNumber", "SurfaceUnit", "ThicknessNumber", "ThicknessUnit", "CutLengthNumber", "CutLengthUnit"))
        ' The cut velocity in m/s times 60.
        Assert.Equal({"0.696", "m/min"}, Props(sheet, "CutVelocityNumber", "CutVelocityUnit"))
    End Sub

    <Fact>
    Public Sub SolidEdgeUnitsSplitIntoNumberAndUnit()
        session.Initialize("ToolGlobalPropertiesMain/UseSolidEdgeUnits=true")
        Dim part As Object = Save("block.par")
        ' The length reads 100.27 here, where the default settings give 100.3.
        Assert.Equal({"0.785", "kg", "16000", "mm^2", "100.27", "mm"}, Props(part, "MassNumber", "MassUnit", "SurfaceNumber", "SurfaceUnit", "LengthNumber", "LengthUnit"))
    End Sub

    <Fact>
    Public Sub AReadOnlyDocumentIsOnlyCalculatedWhenForced()
        session.Initialize("ToolGlobalPropertiesMain/EnableCalculationInReadOnlyDocument=false")
        ' The attribute is set before opening, so the document opens read-only.
        IO.File.SetAttributes(IO.Path.Combine(session.Folder, "block.par"), IO.FileAttributes.ReadOnly)
        Dim part As Object = session.Open("block.par")
        ' With calculation in read-only documents switched off, printing publishes nothing, but
        ' the command started next calculates anyway.
        session.Run(Sub() part.Print())
        Assert.Null(ToolSession.Prop(part, "MassNumber"))
        session.Run(Sub() session.App.StartCommand(25038))
        Assert.Equal("0.785", ToolSession.Prop(part, "MassNumber"))
    End Sub

    <Fact>
    Public Sub WhileTheActiveDraftIsSavedItsPartsAreNotCalculated()
        session.Initialize()
        Dim part As Object = session.Open("block.par")
        Dim draft As Object = session.Open("drawing.dft")
        ' Saving the draft saves its model too, as Solid Edge does with a changed linked part.
        AddHandler CType(session.App.ApplicationEvents, SolidEdgeFramework_VALRETIA.ISEApplicationEvents_Event).BeforeDocumentSave,
            Sub(doc) If doc Is draft Then part.Save()
        session.Run(Sub() draft.Save())
        Assert.Equal("1:2", ToolSession.Prop(draft, "MainScale"))
        ' The part saved during the draft's save gets no values; a direct save afterwards does.
        Assert.Null(ToolSession.Prop(part, "MassNumber"))
        session.Run(Sub() part.Save())
        Assert.Equal("0.785", ToolSession.Prop(part, "MassNumber"))
    End Sub

    ' The property dialog, property mapping, material at opening and the Teamcenter state.

    ''' <summary>Starts the tool with the example host's preferences of that name (Dialog, Mapping) and the settings.</summary>
    Private Sub Initialize(example As String, ParamArray settings() As String)
        ' Prefs has to be set before session.Initialize, which reads it.
        session.Prefs = IO.Path.Combine(ToolSession.Root, "examples", "ToolHost", example, "AdvProp.xml")
        session.Initialize(settings)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the summary property is absent.
    ''' </summary>
    Private Shared Function Summary(doc As Object, name As String) As String
        Dim p As Object = doc.Properties.Item("SummaryInformation").Item(name)
        Return If(p Is Nothing, Nothing, CStr(p.Value))
    End Function

    ''' <summary>
    ''' The material table hands the name back through the ByRef argument, so it stays Nothing when
    ''' none is reported.
    ''' </summary>
    Private Function Material(doc As Object) As String
        Dim name As String = Nothing
        session.App.GetMaterialTable().GetCurrentMaterialName(doc, name)
        Return name
    End Function

    <Fact>
    Public Sub SavingShowsTheDialogWithTheFieldsAndWritesWhatIsEnteredOnceTheMandatoryFieldIsFilled()
        Initialize("Dialog")
        Dim part As Object = session.Open("block.par")
        Dim shown As String() = Nothing
        ' First pass: records every field's text and then the material list, and confirms with an
        ' empty title, which is refused, so the dialog opens again for the second step.
        session.DialogSteps.Enqueue(Sub(d)
                                        Dim fields As Control() = ToolSession.Fields(d)
                                        ' Fields 0 to 3 are title, project, drawing number and the
                                        ' material combo box; the drawing number shows as
                                        ' project-title, "P-7-Block".
                                        shown = fields.Select(Function(c) c.Text).Concat(CType(fields(3), ComboBox).Items.Cast(Of String)).ToArray()
                                        fields(0).Text = ""
                                        ToolSession.Click(d, "BtnOK")
                                    End Sub)
        session.DialogSteps.Enqueue(Sub(d)
                                        Dim fields As Control() = ToolSession.Fields(d)
                                        fields(0).Text = "Bracket"
                                        fields(1).Text = "P-9"
                                        CType(fields(3), ComboBox).SelectedItem = "Aluminum"
                                        ToolSession.Click(d, "BtnOK")
                                    End Sub)
        session.Run(Sub() part.Save())
        ' The material list repeats Steel, the current choice, before the other materials.
        Assert.Equal({"Block", "P-7", "P-7-Block", "Steel", "Steel", "Stainless Steel", "Aluminum", "Copper", "Brass"}, shown)
        Assert.Equal({"Please fill in the field ""Title""."}, session.Messages)
        ' Both queued steps were used, so the dialog appeared exactly twice.
        Assert.Empty(session.DialogSteps)
        ' The author is filled with the Windows user name, and the drawing number is rebuilt from
        ' the new values as "P-9-Bracket".
        Assert.Equal({"Bracket", Environment.UserName, "P-9", "P-9-Bracket", "Aluminum"},
                     {Summary(part, "Title"), Summary(part, "Author"), ToolSession.Prop(part, "Project"), ToolSession.Prop(part, "DrawingNumber"), Material(part)})
    End Sub

    <Fact>
    Public Sub TheHeadersOfTheRecentAndFavoriteMaterialsCannotBePicked()
        Initialize("Dialog", "ToolGlobalPropertiesExtended/ShowFavoriteMaterials=true")
        Dim part As Object = session.Open("block.par")
        Dim rejected As New List(Of String)
        session.DialogSteps.Enqueue(Sub(d)
                                        Dim materials As ComboBox = CType(ToolSession.Fields(d)(3), ComboBox)
                                        For i As Integer = 0 To materials.Items.Count - 1
                                            ' Picking a header is refused, so SelectedIndex drops
                                            ' back to -1 and the header is recorded as rejected.
                                            materials.SelectedIndex = i
                                            If materials.SelectedIndex = -1 Then rejected.Add(CStr(materials.Items(i)))
                                        Next
                                        ' Painted while nothing is selected.
                                        Using g As Drawing.Graphics = materials.CreateGraphics()
                                            ' OnDrawItem is protected, so it is invoked by
                                            ' reflection with index -1 to paint the case where no
                                            ' item is selected.
                                            GetType(ComboBox).GetMethod("OnDrawItem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(
                                                materials, {New DrawItemEventArgs(g, materials.Font, materials.ClientRectangle, -1, DrawItemState.None)})
                                        End Using
                                        ' Cancel leaves the document unchanged and adds no
                                        ' message.
                                        ToolSession.Click(d, "BtnCancel")
                                    End Sub)
        session.Run(Sub() part.Save())
        Assert.Equal({"-- Recently used materials --", "-- Favorite materials --"}, rejected)
        Assert.Empty(session.Messages)
    End Sub

    <Fact>
    Public Sub ADraftsDialogTakesTheModelsValuesAndTheFileNameButtonTheFieldsMapping()
        Initialize("Dialog")
        Dim draft As Object = session.Open("drawing.dft")
        Dim shown As New List(Of String)
        session.DialogSteps.Enqueue(Sub(d)
                                        Dim fields As Control() = ToolSession.Fields(d)
                                        ' Disabled fields get " (off)"; in a draft the material
                                        ' field cannot be edited.
                                        shown.AddRange(fields.Select(Function(c) c.Text & If(c.Enabled, "", " (off)")))
                                        fields(0).Text = "Other"
                                        fields(1).Text = ""
                                        ' BtnFrom3D puts the model's title and project back,
                                        ' overwriting "Other" and the emptied project.
                                        ToolSession.Click(d, "BtnFrom3D")
                                        shown.AddRange({fields(0).Text, fields(1).Text})
                                        fields(1).Text = "P-9"
                                        ' Worked: with project P-9 and title Block, the drawing
                                        ' number becomes "P-9-Block".
                                        ToolSession.Click(d, "BtnGetFromFilename")
                                        shown.Add(fields(2).Text)
                                        ToolSession.Click(d, "BtnOK")
                                    End Sub)
        session.Run(Sub() draft.Save())
        ' Before any button the drawing number shows "drawing", the draft's file name.
        Assert.Equal({"Block", "P-7", "drawing", "Steel (off)", "Block", "P-7", "P-9-Block"}, shown)
        Assert.Equal({"Block", "P-9", "P-9-Block"}, {Summary(draft, "Title"), ToolSession.Prop(draft, "Project"), ToolSession.Prop(draft, "DrawingNumber")})
    End Sub

    <Fact>
    Public Sub SavingAndTheFilePropertiesAndUploadCommandsMapPropertiesAndAFirstSaveSetsTheAuthorFromTheUserTable()
        ' This user table maps the current Windows user name to another name, which a first save
        ' writes as the author.
        Initialize("Mapping", "ToolGlobalPropertiesExtended/User=<UserTranslation><WindowsUserName>" & Environment.UserName &
                              "</WindowsUserName><TranslatedUserName>Jane Doe</TranslatedUserName></UserTranslation>")
        Dim part As Object = session.Answering(Function() session.App.Documents.Add("Part"))
        part.Properties.Item("SummaryInformation").Add("Title", "Pin")
        part.Properties.Item("Custom").Add("Project", "P-7")
        session.App.GetMaterialTable().ApplyMaterial(part, "Steel")
        ' Worked: title Pin with material Steel gives the description "Pin (Steel)", and the
        ' customer is set as well.
        session.Run(Sub() part.SaveAs(IO.Path.Combine(session.Folder, "pin.par")))
        Assert.Equal({"Pin (Steel)", "ACME", "Jane Doe"}, {ToolSession.Prop(part, "Description"), ToolSession.Prop(part, "Customer"), Summary(part, "Author")})
        ' An author set by hand survives the later commands, so the user table applies only to the
        ' first save.
        part.Properties.Item("SummaryInformation").Item("Author").Value = "J. Smith"
        part.Properties.Item("SummaryInformation").Item("Title").Value = "Bolt"
        ' Each of the two commands rebuilds the description from the current title.
        session.Run(Sub() session.App.StartCommand(10146))
        Assert.Equal({"Bolt (Steel)", "J. Smith"}, {ToolSession.Prop(part, "Description"), Summary(part, "Author")})
        part.Properties.Item("SummaryInformation").Item("Title").Value = "Nut"
        session.Run(Sub() session.App.StartCommand(33138))
        Assert.Equal("Nut (Steel)", ToolSession.Prop(part, "Description"))
    End Sub

    <Fact>
    Public Sub OpeningAppliesTheMappedMaterialUnderTeamcenterOnlyToAnUnreleasedRevision()
        Initialize("Mapping")
        ' Entries that can't be used, a key of a negation mark alone and a mapping without its destination, are passed over.
        Dim prefs As XDocument = XDocument.Load(IO.Path.Combine(session.Folder, "AdvProp.xml"))
        ' Neither entry can be used, a key that is only "!" and a mapping with no destination
        ' before the colon, so the tool must pass them over.
        prefs.Root.Element("ToolGlobalPropertiesExtended").Element("PropertyMappings").Add(
            XElement.Parse("<MappingDefinition><KeyProperty>!</KeyProperty><Mapping>Custom|A:a</Mapping></MappingDefinition>"),
            XElement.Parse("<MappingDefinition><KeyProperty/><Mapping>:b</Mapping></MappingDefinition>"))
        prefs.Save(IO.Path.Combine(session.Folder, "AdvProp.xml"))
        ' Starting again makes the tool read the changed preferences.
        Assert.True(session.Tool.InitializeToolEx("en-US", session.App, session.Folder))
        Dim materials As New List(Of String)
        Dim block As Object = session.Open("block.par")
        materials.Add(Material(block))
        materials.Add(Material(session.Open("released.par")))
        session.Run(Sub() block.Close())
        materials.Add(Material(session.Open("block.par")))
        materials.Add(Material(session.Open("shaft.par")))
        ' One result per opening, in order: block.par, released.par, block.par reopened after
        ' closing, then shaft.par.
        Assert.Equal({"Aluminum", "Steel", "Steel", "Aluminum"}, materials)
    End Sub

    <Fact>
    Public Sub TheTeamcenterStateIsReadAtStartAtOpeningAndWhenTheActiveDocumentChanges()
        session.Initialize()
        ' Reads the private _TCConnection field by reflection and turns its value into its name.
        Dim state As Func(Of String) = Function() session.Tool.GetType().GetField("_TCConnection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(session.Tool).ToString()
        Assert.Equal("TeamcenterOff", state())
        Dim shaft As Object = session.Open("shaft.par")
        Assert.Equal("UserLoggedIn", state())
        ' Initialising again while shaft.par is open keeps the logged-in state.
        session.Tool.InitializeToolEx("en-US", session.App, session.Folder)
        Assert.Equal("UserLoggedIn", state())
        shaft.Close()
        Assert.Equal("TeamcenterOff", state())
    End Sub

    <Fact>
    Public Sub MappingConditionsAndTemplates()
        ' A "!" key means the property is absent, "{==}" compares two properties, "*" matches any
        ' value, "|double" stores a number, and <...> inserts a property's value.
        Initialize("Mapping", "ToolGlobalPropertiesExtended/PropertyMappings=" &
                   "<MappingDefinition><KeyProperty>!Custom|Project</KeyProperty><Mapping>Custom|A:no project</Mapping></MappingDefinition>" &
                   "<MappingDefinition><KeyProperty>!Custom|Missing</KeyProperty><Mapping>Custom|B:&lt;(STDP2)Custom|RawMaterial&gt;</Mapping></MappingDefinition>" &
                   "<MappingDefinition><KeyProperty>Custom|Project|{==}|SummaryInformation|Title</KeyProperty><Mapping>Custom|C:same</Mapping></MappingDefinition>" &
                   "<MappingDefinition><KeyProperty>Custom|Project|*</KeyProperty><Mapping>Custom|D|double:&lt;Custom|DiameterNumber&gt;</Mapping></MappingDefinition>" &
                   "<MappingDefinition><KeyProperty>Custom|Project|P-8</KeyProperty><Mapping>Custom|E:P-8</Mapping></MappingDefinition>" &
                   "<MappingDefinition><KeyProperty/><Mapping>Custom|F:&lt;Custom|Missing&gt; &lt;Project&gt;</Mapping></MappingDefinition>" &
                   "<MappingDefinition><KeyProperty/><Mapping>Custom|G|double:0</Mapping></MappingDefinition>")
        Dim part As Object = Save("block.par")
        ' A: Project exists; B: Missing is absent, so RawMaterial's 6061 is inserted; C: project
        ' and title differ; D: 12; E: project is P-7; F: a missing property gives no value; G: 0.
        Assert.Equal({Nothing, "6061", Nothing, "12", Nothing, Nothing, "0"}, Props(part, "A", "B", "C", "D", "E", "F", "G"))
        ' The "|double" mapping stores a Double, not the text "12".
        Assert.IsType(Of Double)(part.Properties.Item("Custom").Item("D").Value)
    End Sub

    <Fact>
    Public Sub ConfiguredAgainWithoutMappingsTheDialogStillOpensAndItsFileNameButtonTakesTheFileName()
        Initialize("Dialog")
        Dim prefs As XDocument = XDocument.Load(IO.Path.Combine(session.Folder, "AdvProp.xml"))
        ' All mappings are removed, and a dialog field without its collection is added, which must
        ' be left out.
        prefs.Root.Element("ToolGlobalPropertiesExtended").Element("PropertyMappings").RemoveNodes()
        ' A field named without its collection is left out.
        prefs.Root.Element("ToolGlobalPropertiesExtended").Element("DialogFields").Add(XElement.Parse("<DialogField><PropertyName>Remark</PropertyName><PropertyTitle>Remark</PropertyTitle></DialogField>"))
        prefs.Save(IO.Path.Combine(session.Folder, "AdvProp.xml"))
        Assert.True(session.Tool.InitializeToolEx("en-US", session.App, session.Folder))
        Dim part As Object = session.Open("block.par")
        session.DialogSteps.Enqueue(Sub(d)
                                        ToolSession.Fields(d)(2).Text = "x"
                                        ' Without mappings the button takes the file name alone,
                                        ' replacing "x" with "block".
                                        ToolSession.Click(d, "BtnGetFromFilename")
                                        ToolSession.Click(d, "BtnOK")
                                    End Sub)
        session.Run(Sub() part.Save())
        Assert.Empty(session.DialogSteps)
        Assert.Equal("block", ToolSession.Prop(part, "DrawingNumber"))
    End Sub

    <Fact>
    Public Sub AMatchingKeyOfANoDialogMappingSavesWithoutTheDialog()
        ' The key matches Project P-7, so the save skips the dialog and leaves its queued step
        ' unused; no author is written either.
        Initialize("Dialog", "ToolGlobalPropertiesExtended/PropertyMappings=<MappingDefinition><KeyProperty>Custom|Project|P-7</KeyProperty>" &
                   "<Mapping>Custom|DrawingNumber:&lt;Custom|Project&gt;</Mapping><NoDialogWhenKeyMatch>true</NoDialogWhenKeyMatch></MappingDefinition>")
        session.DialogSteps.Enqueue(Sub(d) ToolSession.Click(d, "BtnOK"))
        Dim part As Object = Save("block.par")
        Assert.Single(session.DialogSteps)
        Assert.Equal({"P-7", Nothing}, {ToolSession.Prop(part, "DrawingNumber"), Summary(part, "Author")})
    End Sub

    <Fact>
    Public Sub MaterialEmptyTextsRemoveTheMaterialAndReadAsNoMaterial()
        Initialize("Mapping")
        Dim part As Object = session.Open("block.par")
        ' "-" in RawMaterial removes the material, which then reads as "-", while the description
        ' is written as "Block (Aluminum)".
        part.Properties.Item("Custom").Item("RawMaterial").Value = "-"
        session.Run(Sub() part.Save())
        Assert.Equal({"-", "Block (Aluminum)"}, {Material(part), ToolSession.Prop(part, "Description")})
        part.Properties.Item("SummaryInformation").Item("Title").Value = "Pin"
        session.Run(Sub() part.Save())
        ' The new title Pin does not change the description on this save.
        Assert.Equal("Block (Aluminum)", ToolSession.Prop(part, "Description"))
        session.Run(Sub() session.App.StartCommand(11325))
        session.Run(Sub() part.Save())
        ' After the command and another save, the description is rebuilt with an empty material:
        ' "Pin ()".
        Assert.Equal("Pin ()", ToolSession.Prop(part, "Description"))
        Dim sheet As Object = session.Open("sheet.psm")
        ' The same text on a sheet metal document also leaves its material as "-".
        sheet.Properties.Item("Custom").Add("RawMaterial", "-")
        session.Run(Sub() sheet.Save())
        Assert.Equal("-", Material(sheet))
    End Sub
End Class
