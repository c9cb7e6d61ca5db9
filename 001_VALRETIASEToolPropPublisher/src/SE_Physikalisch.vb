' Reads mass, volume and surface area of Solid Edge part and sheet metal documents and writes them
' back into the document as variables and, when splitting is on, as split value/unit properties.
' GetConfiguration fills module-level publish descriptors, one each for mass, volume and surface,
' and decides whether surface goes to a separate tool variable. The part entry points route
' through SetPartDocPhysicalAttributes, which decides whether to recompute, asks
' GetModelPhysicalProps for values and publishes them. GetModelPhysicalProps uses
' PartPhysicalStatus, PartDensity and GetUserPhysicalProp to choose between user-defined values,
' stored values and a recompute. GetAssemblyPhysicalProps and GetBodySurface are separate helpers
' for assemblies and single bodies; like the part entry points, they set the logging module to
' PHYS and pair IndentLog with UnindentLog.
Imports VALRETIA
Imports VALRETIA.SolidEdge
Imports VALRETIA.SolidEdge.Part
Imports SolidEdgeFramework = SolidEdgeFramework_VALRETIA
Imports SolidEdgePart = SolidEdgePart_VALRETIA
Imports SolidEdgeAssembly = SolidEdgeAssembly_VALRETIA
Imports SolidEdgeGeometry = SolidEdgeGeometry_VALRETIA

Friend Module SE_Physikalisch

    ''' <summary>
    ''' Program options kept from the last GetConfiguration call; the module reads them only there.
    ''' </summary>
    Dim _GConfig As MyProgramOptions
    ''' <summary>
    ''' Name of the separate surface tool variable, trimmed; it is set to ERROR when it collides
    ''' with Surface_Area in assembly-sum mode.
    ''' </summary>
    Dim _ToolSurfaceVarName As String

    ''' <summary>
    ''' True only when assemblies are enabled and a surface sum mode above 0 is configured.
    ''' </summary>
    Dim _AsmSurfaceSumEnabled As Boolean
    ''' <summary>
    ''' True only in assembly-sum mode with a non-empty tool variable name other than Surface_Area;
    ''' SetPartDocPhysicalAttributes then writes surface to that tool variable instead of through
    ''' _SurfacePublish.
    ''' </summary>
    Dim _SurfaceVarEnabled As Boolean
    ''' <summary>
    ''' Publish descriptors holding the variable name, publish name, unit type and split property
    ''' names for each quantity. GetConfiguration fills them, so it has to run before any part is
    ''' processed or the names stay unset.
    ''' </summary>
    Dim _MassPublish As New VarSplitElement
    Dim _VolumePublish As New VarSplitElement
    Dim _SurfacePublish As New VarSplitElement

    ''' <summary>
    ''' Copies the configured names into the three descriptors, validates the surface tool variable
    ''' and writes the resulting setup to the CONF log. Calling it again overwrites all module
    ''' state.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        _GConfig = MyConfig
        Dim c As ToolGlobalPropertiesModel = _GConfig.GlobalConfigModel
        ' Assembly Surface sum (send the real surface value only on child part)
        _AsmSurfaceSumEnabled = (_GConfig.GlobalConfigMain.EnableAssembly And c.SumSurfaceMode > 0)

        ' Changes 21.09.2015
        ' set property and variable info structure
        ' Mass
        _MassPublish.VariableName = "Mass"
        _MassPublish.VariablePublishName = c.MassPropertyName
        _MassPublish.UnitType = seUnitOfMeasureTypeConstants.seMassUnits
        ' Volume
        _VolumePublish.VariableName = "Volume"
        _VolumePublish.VariablePublishName = c.VolumePropertyName
        _VolumePublish.UnitType = seUnitOfMeasureTypeConstants.seVolumeUnits
        ' Surface
        _SurfacePublish.VariableName = "Surface_Area"
        _SurfacePublish.VariablePublishName = c.SurfacePropertyName
        _SurfacePublish.UnitType = seUnitOfMeasureTypeConstants.seSurfaceUnits

        ' read Surface variable name for asm sum value AND for .ini export
        _ToolSurfaceVarName = c.SurfaceVariableName.Trim
        ' Reset first so that a later call with assembly-sum off never leaves the tool variable
        ' path switched on from an earlier call.
        _SurfaceVarEnabled = False
        If _AsmSurfaceSumEnabled Then
            ' Example: with sum mode 1 and SurfaceVariableName "Surface_Area" the tool variable
            ' would coincide with the VariableName of _SurfacePublish, so the name becomes ERROR
            ' and _SurfaceVarEnabled stays False; with "MySurf" it becomes True.
            If _ToolSurfaceVarName = "Surface_Area" Then
                ' <Surface_Area> not allowed when AsmSumMode <> None
                MsgBox("Error in config file: Value of SurfaceVariableName can NOT be """ & _ToolSurfaceVarName & """")
                _ToolSurfaceVarName = "ERROR"
            Else
                _SurfaceVarEnabled = (_ToolSurfaceVarName <> "")
            End If
        End If

        ' create property info structure
        _MassPublish.PropValName = c.MassPropertyNumberName
        _MassPublish.PropUOMName = c.MassPropertyUnitName

        _VolumePublish.PropValName = c.VolumePropertyNumberName
        _VolumePublish.PropUOMName = c.VolumePropertyUnitName

        _SurfacePublish.PropValName = c.SurfacePropertyNumberName
        _SurfacePublish.PropUOMName = c.SurfacePropertyUnitName


        ' set log
        If _GConfig.GlobalConfigMain.EnablePhysical Then
            g_Logging.WriteLog("CONF", 0, 0, "::PhysicalProps:: ON")
            ' property (global settings)
            g_Logging.WriteLog("CONF", 0, 0, "Mass   : " & _MassPublish.ToString)
            g_Logging.WriteLog("CONF", 0, 0, "Volume : " & _VolumePublish.ToString)
            ' In assembly-sum mode the surface line also shows the tool variable name, because
            ' that variable receives the surface value.
            If _AsmSurfaceSumEnabled Then
                g_Logging.WriteLog("CONF", 0, 0, "Surface: V(tool):<" & _ToolSurfaceVarName & "> VP:<" & _SurfacePublish.VariablePublishName & "> PN:<" & _SurfacePublish.PropValName & "> PU:<" & _SurfacePublish.PropUOMName & ">")
            Else
                ' property (global settings)
                g_Logging.WriteLog("CONF", 0, 0, "Surface: " & _SurfacePublish.ToString)
            End If
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::PhysicalProps:: OFF")
        End If
        ' Only drops the local reference; the model object stays reachable through _GConfig.
        c = Nothing

    End Sub

    ' ********************************************************************
    '   get physical properties for part/SM
    ' ********************************************************************
    '
    Public Function SetPartPhysicalAttributes(ByVal oDoc As SolidEdgePart.PartDocument, ByVal ForceRecalculation As Boolean) As Boolean
        ' calculated at Part/SM document
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        g_Logging.WriteLog(2, "Begin set physical properties (Part)")
        ' TryCast yields Nothing for an unexpected object, and SetPartDocPhysicalAttributes then
        ' returns False without touching any variable or property.
        SetPartPhysicalAttributes = SetPartDocPhysicalAttributes(TryCast(oDoc, SolidEdgeFramework.SolidEdgeDocument), ForceRecalculation)
        g_Logging.WriteLog(2, "End set physical properties (Part)")
        g_Logging.UnindentLog()
    End Function

    Public Function SetPartPhysicalAttributes(ByVal oDoc As SolidEdgePart.SheetMetalDocument, ByVal ForceRecalculation As Boolean) As Boolean
        ' calculated at Part/SM document
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        g_Logging.WriteLog(2, "Begin set physical properties (SheetMetal)")
        ' Same path as the part overload; part and sheet metal are told apart further down by
        ' document type.
        SetPartPhysicalAttributes = SetPartDocPhysicalAttributes(TryCast(oDoc, SolidEdgeFramework.SolidEdgeDocument), ForceRecalculation)
        g_Logging.WriteLog(2, "End set physical properties (SheetMetal)")
        g_Logging.UnindentLog()

    End Function

    ''' <summary>
    '''  get physical properties for Asm
    ''' </summary>
    ''' <param name="oAsm"></param>
    ''' <param name="dMass"></param>
    ''' <param name="dVolume"></param>
    ''' <param name="dSurface"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAssemblyPhysicalProps(ByVal oAsm As SolidEdgeAssembly.AssemblyDocument, ByRef dMass#, ByRef dVolume#, ByRef dSurface#) As Boolean
        ' Output buffers required by the COM call, sized 3, 3, 6 and five of 3; their contents are
        ' not read afterwards.
        Dim temparray1 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray2 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray3 As System.Array = System.Array.CreateInstance(GetType(Double), 6)
        Dim temparraya As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray5 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray6 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray7 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray9 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim Outdated As Boolean ' True means outdated!
        Dim IsComputed As Boolean

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        ' Outputs start at 0 before the COM call overwrites them.
        dMass = 0
        dVolume = 0
        dSurface = 0
        GetAssemblyPhysicalProps = False
        ' Calculate physical properties 
        oAsm.PhysicalProperties.GetAssemblyPhysicalProperties(dMass, dVolume, dSurface, temparray1, temparray2, temparray3, temparray5, temparray6, temparray7, temparraya, temparray9, Outdated, IsComputed)
        ' The return value does not report success: True means the stored assembly values are
        ' outdated or not computed and the caller should try one update, False means they are
        ' current.
        If Outdated Or Not IsComputed Then
            ' gleich danach EIN Update probieren
            GetAssemblyPhysicalProps = True
        End If
        ' The log reflects only IsComputed, so an outdated but computed result is still logged as
        ' OK.
        g_Logging.WriteLog(2, "Get Physical Props, Asm physical: " & IIf(IsComputed, "OK", "nicht aktuell").ToString)
        g_Logging.UnindentLog()

    End Function

    ''' <summary>
    ''' calculates sum area of a Body test object
    ''' </summary>
    ''' <param name="oBody">Body (test)</param>
    ''' <returns>area</returns>
    ''' <remarks></remarks>
    Friend Function GetBodySurface(ByVal oBody As SolidEdgeGeometry.Body, ByVal SourceFile As String) As Double
        Dim oFace As SolidEdgeGeometry.Face = Nothing
        Dim oShell As SolidEdgeGeometry.Shell = Nothing
        ' 22.01.2015
        ' Surface can be not 100% correct when point precision 10^-8 is used in part modeling.
        ' Shape with adjacent and parallel surfaces are not accepted as a shell
        ' - the shape is processed as an ACIS object, Body surface is correct, but openings/holes are missing
        On Error Resume Next
        ' With On Error Resume Next above, a failing COM access inside the loops does not abort
        ' the method; the sum holds whatever areas were added before and after the failure.
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"

        Dim BodySurface As Double
        If oBody Is Nothing Then
            ' no body - not valid
            GetBodySurface = 0
        Else
            BodySurface = 0
            ' enum shells
            For Each oShell In oBody.Shells
                ' Only closed shells count. Example: a body with one closed shell of faces 10 and
                ' 15 plus one open shell of area 40 returns 25.
                If oShell.IsClosed Then
                    For Each oFace In oShell.Faces
                        BodySurface += oFace.Area
                    Next
                End If
            Next
            ' Releases only the last shell and face references left over from the loops.
            ReleaseCOM(oFace)
            ReleaseCOM(oShell)
            GetBodySurface = BodySurface
        End If
        ' When oBody is Nothing, BodySurface keeps its default of 0, so the log shows 0.
        g_Logging.WriteLog("PHYS", 2, "Get Body Physical Props(" & SourceFile & "), Body Surface: " & CStr(BodySurface))
        g_Logging.UnindentLog()

    End Function

    ''' <summary>
    ''' Reads the physical-properties status from part or sheet metal documents, synchronous
    ''' variants included; Nothing or any other document type gives 0.
    ''' </summary>
    Private Function PartPhysicalStatus(ByVal oDoc As SolidEdgeFramework.SolidEdgeDocument) As SolidEdgePart.PhysicalPropertiesStatusConstants
        If oDoc Is Nothing Then Return 0
        If oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igPartDocument _
         Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncPartDocument Then
            Return CType(oDoc, SolidEdgePart.PartDocument).PhysicalPropertiesStatus
        ElseIf oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSheetMetalDocument _
         Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncSheetMetalDocument Then
            Return CType(oDoc, SolidEdgePart.SheetMetalDocument).PhysicalPropertiesStatus
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Returns the raw density parameter and sets Accuracy. The accuracy parameter is read only
    ''' when the incoming Accuracy lies outside (0,1]; a failing read in either Try is swallowed and
    ''' leaves 0.
    ''' </summary>
    Private Function PartDensity(ByVal oDoc As SolidEdgeFramework.SolidEdgeDocument, ByRef Accuracy As Double) As Double
        Dim dAccuracy As Object = 0.0
        Dim dDensity As Object = 0.0
        If oDoc Is Nothing Then
            Accuracy = 0
            Return 0
        End If
        If oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igPartDocument _
         Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncPartDocument Then

            If Accuracy <= 0 Or Accuracy > 1 Then
                Try
                    CType(oDoc, SolidEdgePart.PartDocument).GetGlobalParameter(SolidEdgePart.PartGlobalConstants.igPartAccuracy, dAccuracy)
                Catch ex As Exception

                End Try
            End If
            Try
                CType(oDoc, SolidEdgePart.PartDocument).GetGlobalParameter(SolidEdgePart.PartGlobalConstants.igPartDensity, dDensity)
            Catch ex As Exception

            End Try
        ElseIf oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSheetMetalDocument _
         Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncSheetMetalDocument Then
            If Accuracy <= 0 Or Accuracy > 1 Then
                Try
                    CType(oDoc, SolidEdgePart.SheetMetalDocument).GetGlobalParameter(SolidEdgePart.SheetMetalGlobalConstants.igSheetMetalAccuracy, dAccuracy)
                Catch ex As Exception

                End Try
            End If
            Try
                CType(oDoc, SolidEdgePart.SheetMetalDocument).GetGlobalParameter(SolidEdgePart.SheetMetalGlobalConstants.igSheetMetalDensity, dDensity)
            Catch ex As Exception

            End Try
        Else
            Accuracy = 0
            Return 0
        End If
        ' Genauigkeit
        If CDbl(dAccuracy) <= 0 Or CDbl(dAccuracy) > 1 Then
            Accuracy = 0.99
        Else
            Accuracy = CDbl(dAccuracy)
        End If
        ' Returned unconverted; GetModelPhysicalProps divides the model's density by 1000 on its
        ' own.
        Return CDbl(dDensity)

    End Function

    ' ====================================================================================
    '   Get Part (or SheetMetal) physical properties and save as UserProp
    ' ====================================================================================
    '
    Private Function SetPartDocPhysicalAttributes(ByVal oDoc As SolidEdgeFramework.SolidEdgeDocument, ByVal ForceRecalculation As Boolean) As Boolean
        ' attributes for Part, Weldment + SheetMetal documents
        ' get phys. props (if recalculated) and set values into global variables
        ' save related variables
        ' recalculation of Mass
        '   bForceRecalc = false : update ONLY if part geometry changed (new part/SM, geometry modified, feature modified (new/change/deleted)
        '   bForceRecalc = true  : ALWAYS update
        Dim res As Boolean
        Dim acc, vol, surf, mass As Double

        If oDoc Is Nothing Then Return False
        res = False
        Dim DensityValue As Double
        Dim oUOM As SolidEdgeFramework.UnitsOfMeasure
        Dim oVar As SolidEdgeFramework.variable
        Dim doUpdate As Boolean = True

        ' Evaluated whether or not recalculation is forced; it only decides the skip for a
        ' non-active document when not forced.
        Dim isGeoChanged As Boolean = IsDocumentGeoChanged(oDoc)
        If Not ForceRecalculation Then
            ' calculate and update only new part/SM or geometry changed
            If IsCurrentDocument(oDoc) Then
                ' 23.01.2015 allways update for active document
                g_Logging.WriteLog("PHYS", 2, "Update phys.props. (active Doc)")
            Else
                If isGeoChanged Then
                    g_Logging.WriteLog("PHYS", 2, "Update phys.props. ")
                Else
                    ' calculation NOT FORCED and Part/SM geometry - not changed - skip update
                    g_Logging.WriteLog("PHYS", 2, "Phys.props. not changed")
                    ' The jump passes over all variable and property writes, so the document keeps
                    ' its earlier values and False is returned. A caller cannot tell this False
                    ' apart from a failed calculation.
                    GoTo BypassUpdate
                End If
            End If
        Else
            doUpdate = True
        End If

        ' doUpdate is True on every path that reaches this call, so GetModelPhysicalProps is
        ' allowed to recompute stale values.
        If Not GetModelPhysicalProps(oDoc, mass, vol, surf, acc, DensityValue, doUpdate) Then
            g_Logging.WriteLog("PHYS", 1, "phys.props. calculation fail in " & oDoc.FullName)
        Else
            res = True
        End If
        ' log
        g_Logging.WriteLog(2, "phys.props. Mass: " & mass.ToString)
        g_Logging.WriteLog(2, "phys.props. Volume: " & vol.ToString)
        g_Logging.WriteLog(2, "phys.props. Surface: " & surf.ToString)

        ' save Mass, Volume, Surface variables to part + UserProps
        g_Logging.WriteLog("PHYS", 3, "Save phys. to Variables")
        ' Mass
        If _MassPublish.VariableEnabled Or _MassPublish.VariablePublishEnabled Then g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Mass: " & mass.ToString)
        ' Written even when the calculation failed: mass is then 0 and the variable description
        ' marks the value as not valid. Each description is chosen by whether its value is above
        ' 0.
        oVar = ToolCreateVariable(oDoc, _MassPublish, IIf(mass > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString, False)
        ReleaseCOM(oVar)
        ' Volume
        If _VolumePublish.VariableEnabled Then g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Volume: " & vol.ToString)
        oVar = ToolCreateVariable(oDoc, _VolumePublish, IIf(vol > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString, False)
        ReleaseCOM(oVar)
        ' Surface to Tool Var - use variable name with unit, renamed to physical property name
        If _SurfaceVarEnabled Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. to Tool Variable: " & oDoc.Name & " Surface: " & surf.ToString)
            ' Created through the model helper with surface units and the surface publish name
            ' rather than through the _SurfacePublish descriptor's own variable name.
            oVar = VALRETIA.SolidEdge.Model.SEVariables.CreateVariable(oDoc, _ToolSurfaceVarName, seUnitOfMeasureTypeConstants.seSurfaceUnits, _SurfacePublish.VariablePublishName, IIf(surf > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString, False)
            If oVar IsNot Nothing Then
                ' Assigned only on a difference, so an unchanged value is not written again.
                If Not (oVar.Value = surf) Then
                    oVar.Value = surf
                End If
            End If
            ReleaseCOM(oVar)
        Else
            ' Surface as Variable only when Tool Var NOT DEFINED ("") and On or ISO <> None
            ' Surface
            If _SurfacePublish.VariableEnabled Then g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Surface: " & surf.ToString)
            ' Used whenever the tool variable path is off, which includes every run outside
            ' assembly-sum mode.
            oVar = ToolCreateVariable(oDoc, _SurfacePublish, IIf(surf > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString, False)
            ReleaseCOM(oVar)
        End If

        ' save to Document UserProp as well
        If g_SplitValues Then
            ' The document's units are fetched only when splits are written and passed on together
            ' with g_UseSolidEdgeUnits to each split write.
            oUOM = oDoc.UnitsOfMeasure

            g_Logging.WriteLog("PHYS", 3, "Save splits to properties")
            ' create Mass UserProp
            If _MassPublish.PropertyEnabled Then
                SetSplitUnitProperties(_MassPublish, mass, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
            End If

            ' create Volume UserProp
            If _VolumePublish.PropertyEnabled Then
                SetSplitUnitProperties(_VolumePublish, vol, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
            End If

            ' create Surface UserProp
            If _SurfacePublish.PropertyEnabled Then
                SetSplitUnitProperties(_SurfacePublish, surf, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
            End If
            g_Logging.WriteLog("PHYS", 3, "End Save splits to properties")
        End If
        Return res
' Reached only by the GoTo above; the normal path returns res before it.
BypassUpdate:
        Return False
    End Function

    '
    ' get part/sm physical properties (mass/volume/surface) by standard way
    Private Function GetModelPhysicalProps(ByVal oDocument As SolidEdgeFramework.SolidEdgeDocument, ByRef dMass As Double, ByRef dVolume As Double, ByRef dSurface As Double, ByRef dAccuracy As Double, ByRef dDensity As Double, ByRef bDoUpdate As Boolean) As Boolean


        ' returns physical properties values (if calculated/updated)
        Dim AccuracyValue As Double
        ' Buffers for the model's additional outputs, sized 3, 3, 6, 3, 9, 3; they are not read
        ' afterwards.
        Dim temparray1 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray2 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray3 As System.Array = System.Array.CreateInstance(GetType(Double), 6)
        Dim temparray4 As System.Array = System.Array.CreateInstance(GetType(Double), 3)
        Dim temparray5 As System.Array = System.Array.CreateInstance(GetType(Double), 9)
        Dim temparray6 As System.Array = System.Array.CreateInstance(GetType(Double), 3)

        Dim Status As Integer
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        ' All outputs start at 0, so a swallowed exception below leaves zeros together with the
        ' False result.
        dDensity = 0
        dMass = 0
        dVolume = 0
        dSurface = 0
        GetModelPhysicalProps = False
        Try
            Dim ps As SolidEdgePart.PhysicalPropertiesStatusConstants
            ps = PartPhysicalStatus(oDocument)
            ' 26.08.2021
            If ps = SolidEdgePart.PhysicalPropertiesStatusConstants.igPhysicalPropertiesNone Then
            ElseIf ps = SolidEdgePart.PhysicalPropertiesStatusConstants.igPhysicalPropertiesUserDefined Then
                ' User-defined values are returned as success without any recompute. Density is
                ' derived from them: mass 7.85 and volume 0.001 give 7850 / 1000 = 7.85; a volume
                ' of 0 gives an infinite or NaN density, since Double division does not throw.
                GetUserPhysicalProp(oDocument, dMass, dVolume, dSurface)
                dDensity = dMass / dVolume / 1000
                ' Unindenting before the early return keeps the log indentation balanced.
                g_Logging.UnindentLog()
                Return True
            End If
            Dim dPartDensity As Double
            ' AccuracyValue starts at 0, which lies outside (0,1], so PartDensity always reads the
            ' document's accuracy on this path.
            dPartDensity = PartDensity(oDocument, AccuracyValue)
            dDensity = dPartDensity
            Dim partCount As Integer
            Dim sheetMetalCount As Integer
            Dim constrCount As Integer
            Dim flatCount As Integer
            ' Only the part and sheet metal counts matter here; the return value and the other
            ' counts are not used.
            Dim isMulti As Boolean = Multibody.IsMultiBody(oDocument, partCount, sheetMetalCount, constrCount, flatCount, False)

            ' Physical properties are only read when IsMultiBody reports partCount or sheetMetalCount above zero.
            ' Otherwise the function returns False with all values left at 0.
            If partCount > 0 Or sheetMetalCount > 0 Then
                Dim oModels As SolidEdgePart.Models
                oModels = Multibody.GetDesignModels(oDocument)

                Dim rho1 As Double = dPartDensity
                Dim acc1 As Double = AccuracyValue
                ' Only the first design model is queried (COM collections start at 1). rho1 and
                ' acc1 go in as inputs and come back updated, acc1 appearing twice in the argument
                ' list.
                oModels.Item(1).GetPhysicalProperties(Status, rho1, acc1, dVolume, dSurface, dMass, temparray1, temparray2, temparray3, temparray4, temparray5, temparray6, acc1)
                dAccuracy = acc1
                g_Logging.WriteLog("PHYS", 3, "Get Physical Props, Model physic.: " & IIf(Status = 1, "OK", "nicht aktuell").ToString)
                ' Status 1 is treated as current. Example: a returned density of 7850 becomes
                ' 7.85, the kg/dm3 unit named in the later log line.
                If Status = 1 Then
                    dDensity = rho1 / 1000
                    GetModelPhysicalProps = True
                Else
                    ' not current
                    dDensity = rho1 / 1000
                    ' A recompute only happens with a density above 0. A model without a density
                    ' gets zero values and False even though an update was requested. The only
                    ' caller passes bDoUpdate as True.
                    If (bDoUpdate Or Status = 2) And dDensity > 0 Then
                        ' auto update ON or Part geometry modified
                        acc1 = AccuracyValue
                        ' Inputs are reset to the document density and accuracy because the
                        ' previous call may have overwritten rho1 and acc1.
                        rho1 = dPartDensity
                        oModels.Item(1).ComputePhysicalProperties(rho1, acc1, dVolume, dSurface, dMass, temparray1, temparray2, temparray3, temparray4, temparray5, temparray6, acc1, Status)

                        ' A recompute that does not end in status 1 clears all values, density
                        ' included, so only zeros reach the publishing step.
                        If Not Status = 1 Then
                            dMass = 0
                            dVolume = 0
                            dSurface = 0
                            dDensity = 0
                            GetModelPhysicalProps = False
                        Else
                            dAccuracy = acc1
                            dDensity = rho1 / 1000
                            GetModelPhysicalProps = True
                            g_Logging.WriteLog("PHYS", 3, "Get Physical Props, aktualisiert mit : " & dDensity.ToString & " kg/dm3")
                        End If

                    Else
                        ' Without a recompute the stale values read above are discarded; dDensity
                        ' still keeps rho1 / 1000.
                        dMass = 0
                        dVolume = 0
                        dSurface = 0
                        GetModelPhysicalProps = False
                    End If
                End If
                ReleaseCOM(oModels)
            End If
        Catch ex As System.Exception

        End Try
        ' Also reached after a swallowed exception, keeping indentation balanced; the result then
        ' stays False unless it had already been set to True before the failure.
        g_Logging.UnindentLog()

    End Function
    '
    ' Get the UserPhysicalProperties
    Private Sub GetUserPhysicalProp(ByVal oDocument As SolidEdgeFramework.SolidEdgeDocument, ByRef dMass As Double, ByRef dVolume As Double, ByRef dSurface As Double)
        ' Fixed arrays with upper bounds 2, 2, 5, 2, 8, 2 hold 3, 3, 6, 3, 9, 3 elements, the same
        ' sizes as the buffers in GetModelPhysicalProps.
        Dim temparray1(2) As System.Double
        Dim temparray2(2) As System.Double
        Dim temparray3(5) As System.Double
        Dim temparray4(2) As System.Double
        Dim temparray5(8) As System.Double
        Dim temparray6(2) As System.Double
        ' The zeros stay in place for Nothing or for a document that is neither part nor sheet
        ' metal.
        dMass = 0
        dVolume = 0
        dSurface = 0

        If oDocument IsNot Nothing Then
            ' call method
            If oDocument.Type = SolidEdgeFramework.DocumentTypeConstants.igPartDocument _
             Or oDocument.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncPartDocument Then
                ' The COM call takes volume, surface and mass in that order, unlike this method's
                ' own parameter order.
                CType(oDocument, SolidEdgePart.PartDocument).GetUserPhysicalProperties(dVolume, dSurface, dMass, temparray1, temparray2, temparray3, temparray4, temparray5, temparray6)
            ElseIf oDocument.Type = SolidEdgeFramework.DocumentTypeConstants.igSheetMetalDocument _
             Or oDocument.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncSheetMetalDocument Then
                CType(oDocument, SolidEdgePart.SheetMetalDocument).GetUserPhysicalProperties(dVolume, dSurface, dMass, temparray1, temparray2, temparray3, temparray4, temparray5, temparray6)
            End If
        End If

    End Sub

End Module
