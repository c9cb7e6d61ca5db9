Imports Xunit

''' <summary>
''' The Property Publisher's jobs, driven as in Solid Edge: the stand-in's document events start the
''' tool, then the rules the jobs rest on.
''' </summary>
Public Class PropPublisherTests
    Implements IDisposable

    Private ReadOnly session As New ToolSession()

    Public Sub Dispose() Implements IDisposable.Dispose
        session.Dispose()
    End Sub

    Private Function Props(doc As Object, ParamArray names() As String) As String()
        Return names.Select(Function(n) ToolSession.Prop(doc, n)).ToArray()
    End Function

    Private Function Save(name As String) As Object
        Dim doc As Object = session.Open(name)
        session.Run(Sub() doc.Save())
        Return doc
    End Function

    <Fact>
    Public Sub ToolInfoAndInitialisationWithAndWithoutGlobalPreferences()
        Assert.False(session.Initialize(Nothing))
        Assert.Contains("not active: File not found: " & IO.Path.Combine(session.Folder, "AdvProp.xml"), session.Messages.Single())
        Assert.Equal({"AdvProp", "Property Publisher", "{F7E6D44C-5109-4c97-A531-D690E1DCC603}"},
                     {session.Info.GetToolShortName(), session.Info.GetToolName(), session.Info.GetToolKey()})
        Assert.Equal({7, 223, 0}, {session.Info.GetToolIndex(), session.Info.GetToolSEVersion(), session.Tool.GetCommandCount()})
        IO.File.Copy(IO.Path.Combine(ToolSession.Root, "install", "GlobalPrefs", "AdvProp.xml"), IO.Path.Combine(session.Folder, "AdvProp.xml"))
        Assert.True(session.Tool.InitializeToolEx("en-US", session.App, session.Folder))
        Assert.Single(session.Messages)
    End Sub

    <Fact>
    Public Sub SavingAPartPublishesMassVolumeAndSurfaceUntilTheGeometryChanges()
        session.Initialize("ToolGlobalPropertiesMain/EnableSheetMetal=false")
        Dim part As Object = Save("block.par")
        For Each name As String In {"Mass", "Volume", "Surface_Area"}
            Assert.Equal("VALRETIA AdvPropPublisher, published this variable", part.Variables.Translate(name).GetComment())
        Next
        Assert.Equal({"0.785", "kg", "100", "cm^3", "16000", "mm^2", "0"},
                     Props(part, "MassNumber", "MassUnit", "VolumeNumber", "VolumeUnit", "SurfaceNumber", "SurfaceUnit", "__PAP_Phys_Version"))
        ' Saved while another document is active, an unchanged part keeps its values ...
        part.Properties.Item("Custom").Item("MassNumber").Value = 1.0
        session.Open("plate.par")
        session.Run(Sub() part.Save())
        Assert.Equal("1", ToolSession.Prop(part, "MassNumber"))
        ' ... and a changed one (the density is doubled) is calculated again.
        part.SetGlobalParameter(1, 15700)
        session.Run(Sub() part.Save())
        Assert.Equal({"1.57", "1"}, Props(part, "MassNumber", "__PAP_Phys_Version"))
    End Sub

    <Fact>
    Public Sub SavingASheetMetalPartPublishesItsSheetAndFlatPatternValues()
        session.Initialize()
        Dim sheet As Object = Save("sheet.psm")
        Assert.Equal({"2", "mm", "1", "mm", "203.1", "50", "1", "50", "mm", "569.031853", "mm", "11.6", "mm/s", "49.05447", "s"},
                     Props(sheet, "ThicknessNumber", "ThicknessUnit", "BendRadiusNumber", "BendRadiusUnit", "FlatXNumber", "FLatYNumber", "BendsNumber",
                           "MaxBendLengthNumber", "MaxBendLengthUnit", "CutLengthNumber", "CutLengthUnit", "CutVelocityNumber", "CutVelocityUnit", "CutTimeNumber", "CutTimeUnit"))
        Assert.Equal("CutLength / CutVelocity", sheet.Variables.Translate("CutTime").Formula)
        Assert.Empty(session.Messages)
    End Sub

    <Fact>
    Public Sub AnAssemblyGetsTheSumsOfItsPartsAndSubAssembly()
        session.Initialize()
        Dim asm As Object = session.Open("assembly.asm")
        session.Answer = "Yes"
        session.Run(Sub() session.App.StartCommand(25038))
        session.Run(Sub() asm.Save())
        Assert.StartsWith("The physical properties of assembly.asm are not up to date.", session.Messages.Single())
        Assert.Equal({"2.11", "400", "118000"}, Props(asm, "MassNumber", "VolumeNumber", "SurfaceNumber"))
        Assert.Equal(0.059, CDbl(asm.Occurrences.Item(3).OccurrenceDocument.Variables.Translate("Surface_Area").Value), 9)
    End Sub

    <Fact>
    Public Sub SavingADraftPublishesSheetsAndScales()
        session.Initialize()
        Dim draft As Object = Save("drawing.dft")
        Assert.Equal({"A3", "2", "1:2", "1:2 ( 1:4 ; 2:1 )"}, Props(draft, "SheetSize", "SheetCount", "MainScale", "ScaleList"))
        Assert.Equal(0.5, CDbl(draft.Variables.Translate("MainScale").Value))
    End Sub

    <Fact>
    Public Sub NamedVariablesAndDimensionsArePublishedAndMissingOnesRemoved()
        session.Initialize()
        Assert.Equal("12", ToolSession.Prop(session.Open("block.par"), "DiameterNumber"))
        Dim part As Object = Save("block.par")
        Assert.Equal({"100.3", "mm", "50", "mm", Nothing, Nothing}, Props(part, "LengthNumber", "LengthUnit", "WidthNumber", "WidthUnit", "DiameterNumber", "DiameterUnit"))
    End Sub

    <Fact>
    Public Sub NewPartPrintingAndThePhysicalPropertiesCommandRecalculate()
        session.Initialize()
        Dim newPart As Object = session.Answering(Function() session.App.Documents.Add("Part"))
        Assert.Equal({"0", "kg"}, Props(newPart, "MassNumber", "MassUnit"))
        Dim plate As Object = session.Open("plate.par")
        session.Run(Sub() plate.Print())
        Assert.Equal("0.27", ToolSession.Prop(plate, "MassNumber"))
        Dim part As Object = session.Open("block.par")
        session.Run(Sub() session.App.StartCommand(25038))
        Assert.Equal("0.785", ToolSession.Prop(part, "MassNumber"))
    End Sub

    <Fact>
    Public Sub ConfiguredUnitsConvertTheValuesRoundedToSixDecimals()
        session.Initialize("ToolGlobalPropertiesMain/MassUnit=g", "ToolGlobalPropertiesMain/VolumeUnit=mm^3", "ToolGlobalPropertiesMain/SurfaceUnit=cm^2",
                           "ToolGlobalPropertiesMain/LengthUnit=m", "ToolGlobalPropertiesModel/ThicknessUnit=cm")
        Dim sheet As Object = Save("sheet.psm")
        Assert.Equal({"154.501188", "g", "19681.68", "mm^3", "208.198", "cm^2", "0.2", "cm", "0.569032", "m"},
                     Props(sheet, "MassNumber", "MassUnit", "VolumeNumber", "VolumeUnit", "SurfaceNumber", "SurfaceUnit", "ThicknessNumber", "ThicknessUnit", "CutLengthNumber", "CutLengthUnit"))
    End Sub

    <Fact>
    Public Sub SolidEdgeUnitsSplitIntoNumberAndUnit()
        session.Initialize("ToolGlobalPropertiesMain/UseSolidEdgeUnits=true")
        Dim part As Object = Save("block.par")
        Assert.Equal({"0.785", "kg", "16000", "mm^2", "100.27", "mm"}, Props(part, "MassNumber", "MassUnit", "SurfaceNumber", "SurfaceUnit", "LengthNumber", "LengthUnit"))
    End Sub

    <Fact>
    Public Sub AReadOnlyDocumentIsOnlyCalculatedWhenForced()
        session.Initialize("ToolGlobalPropertiesMain/EnableCalculationInReadOnlyDocument=false")
        IO.File.SetAttributes(IO.Path.Combine(session.Folder, "block.par"), IO.FileAttributes.ReadOnly)
        Dim part As Object = session.Open("block.par")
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
        Assert.Null(ToolSession.Prop(part, "MassNumber"))
        session.Run(Sub() part.Save())
        Assert.Equal("0.785", ToolSession.Prop(part, "MassNumber"))
    End Sub
End Class
