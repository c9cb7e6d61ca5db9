' Computes mass, volume and surface-area totals for an assembly and writes them into document
' variables and, when split values are on, into separate value and unit custom properties.
' GetConfiguration must run first, because it copies the options into module-level fields that
' every other routine reads. SetAsmPhysicalAttributes is the entry point. It checks whether the
' assembly's physical properties are current and may prompt for a recalculation. A recalculation
' runs UpdateSubParts, then StartProcessOccurrences, then the recursive ProcessAsmOccurrences,
' which makes changed sub-documents writable and refreshes their properties; after that GetSums
' collects the totals. The processed-file and error collections are module-level state that is
' rebuilt for each scan, and the "__PAP_Phys_Version" custom property is cleared whenever a sum or
' an update fails.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports SolidEdgeAssembly_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgeFramework = SolidEdgeFramework_VALRETIA
Imports SolidEdgeAssembly = SolidEdgeAssembly_VALRETIA
Imports SolidEdgeGeometry = SolidEdgeGeometry_VALRETIA
Imports SolidEdgePart = SolidEdgePart_VALRETIA

Imports VALRETIA.SolidEdge.Basic
Imports VALRETIA.SolidEdge.Model
Imports VALRETIA.SolidEdge.Part

Imports VALRETIA.General.Math
Imports VALRETIA.General.Common
Imports VALRETIA.Files.Common

Imports VALRETIA.Profiles.Common


Module SE_Asm

    ''' <summary>
    ''' Options passed to GetConfiguration; the module's other routines read only the fields derived
    ''' from it.
    ''' </summary>
    Private _GConfig As MyProgramOptions

    ''' <summary>
    ''' Outcome of getVariableValue. NotFound means the variable is absent, cannot be translated or
    ''' the lookup threw. InvalidValue means the value is negative or the variable's comment differs
    ''' from the required one. ValidValue means neither of these happened.
    ''' </summary>
    Private Enum VariableReturnStatus As Integer
        NotFound = 0
        InvalidValue = 1
        ValidValue = 2
    End Enum


    ''' <summary>
    ''' Recalculation prompts depend on this option or on a forced recalculation, and only the
    ''' current document shows them.
    ''' </summary>
    Private _ShowRecalcDialog As Boolean
    ''' <summary>
    ''' Compared numerically. Negative values suppress the error dialogs and values of 1 or more
    ''' show one for every error; OnlyFirstError is tested separately, so only the first error in a
    ''' run shows a dialog.
    ''' </summary>
    Private _DisplayErrors As ToolOptionsValues.AsmSumErrorMode

    Private _LocalToolName As String
    ''' <summary>
    ''' Each VarSplitElement holds one published quantity: its internal variable name, publish name,
    ''' unit type and the names of the split value and unit properties; the *RealName members are
    ''' the names actually used in the document.
    ''' </summary>
    Private _MassPublish As New VarSplitElement
    Private _VolumePublish As New VarSplitElement
    ''' <summary>
    ''' Fallback surface variable name, read when the published surface variable is missing; its
    ''' comment is later overwritten to mark it as old.
    ''' </summary>
    Private _ToolSurfaceVarName As String
    Private _SurfacePublish As New VarSplitElement
    Private _SurfaceEnabled As Boolean
    Private _MassEnabled As Boolean
    Private _VolumeEnabled As Boolean
    ''' <summary>
    ''' Together these two flags choose which sub-document kinds GetSums adds to the surface total:
    ''' solid bodies for the part flag and sheet-metal bodies for the PSM flag.
    ''' </summary>
    Private _PsmSurfaceEnabled As Boolean
    Private _ParSurfaceEnabled As Boolean

    ''' <summary>
    ''' Selects what ProcessParOccurrence and ProcessAsmOccurrence do. Their Select blocks handle
    ''' only PROC_OCC_UPDATE_PHYS, so any other value makes them return True without acting.
    ''' </summary>
    Private _ProcessFunction As Short
    Private Const PROC_OCC_UPDATE_PHYS As Short = 1

    ''' <summary>
    ''' A part whose custom property named _SkipParProp equals _SkipParPropValue is not made
    ''' writable; an empty property name turns skipping off.
    ''' </summary>
    Private _SkipParProp As String
    Private _SkipParPropValue As String

    ''' <summary>
    ''' Both collections are created anew for each scan by StartProcessOccurrences.
    ''' _ColProcessedFiles is keyed by occurrence file name so that each file is visited once, and
    ''' _ColErrorFiles, keyed by document name, gathers the messages shown when the scan ends.
    ''' </summary>
    Private _ColProcessedFiles As Collection
    Private _ColErrorFiles As Collection

    ''' <summary>
    ''' Call this before any other routine here; it fills every module-level option field used
    ''' later.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        Dim lLoc As Integer

        _GConfig = MyConfig

        With _GConfig.GlobalConfigModel

            ' The localised tool name becomes the title of every message box in this module.
            _LocalToolName = VALRETIATool.MyNls.GetNLString("VALRETIATool.ToolName", lLoc)

            '-get the general configuration
            _ShowRecalcDialog = .RecalculationDialog
            _DisplayErrors = .SumErrorMode

            '- Mass
            _MassPublish.VariableName = "Mass"
            _MassPublish.VariablePublishName = .MassPropertyName
            _MassPublish.UnitType = seUnitOfMeasureTypeConstants.seMassUnits

            '- Volume
            _VolumePublish.VariableName = "Volume"
            _VolumePublish.VariablePublishName = .VolumePropertyName
            _VolumePublish.UnitType = seUnitOfMeasureTypeConstants.seVolumeUnits

            '- Surface
            _ToolSurfaceVarName = .SurfaceVariableName.Trim
            _SurfacePublish.VariableName = "Surface_Area"
            _SurfacePublish.VariablePublishName = .SurfacePropertyName
            _SurfacePublish.UnitType = seUnitOfMeasureTypeConstants.seSurfaceUnits

            _ParSurfaceEnabled = False
            _PsmSurfaceEnabled = False

            ' NoSurfaceSum leaves both sub-flags False, and each other listed mode enables the
            ' matching body kinds. A value outside these cases leaves _SurfaceEnabled as it was
            ' from a previous call, or at its default of False.
            Select Case .SumSurfaceMode
                Case ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum
                    _SurfaceEnabled = False
                Case ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumPSM
                    _ParSurfaceEnabled = False
                    _PsmSurfaceEnabled = True
                    _SurfaceEnabled = True
                Case ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumPAR
                    _ParSurfaceEnabled = True
                    _PsmSurfaceEnabled = False
                    _SurfaceEnabled = True
                Case ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumAll
                    _ParSurfaceEnabled = True
                    _PsmSurfaceEnabled = True
                    _SurfaceEnabled = True
            End Select


            _MassEnabled = .SumMassMode
            _VolumeEnabled = .SumVolumeMode
            ' Trimmed so that stray spaces in the options do not stop SkipThisPart from matching.
            _SkipParProp = .SkipRecalculateParProp.Trim
            _SkipParPropValue = .SkipRecalculateParPropValue.Trim

            _MassPublish.PropValName = .MassPropertyNumberName
            _MassPublish.PropUOMName = .MassPropertyUnitName

            _VolumePublish.PropValName = .VolumePropertyNumberName
            _VolumePublish.PropUOMName = .VolumePropertyUnitName

            _SurfacePublish.PropValName = .SurfacePropertyNumberName
            _SurfacePublish.PropUOMName = .SurfacePropertyUnitName

            ' A quantity is published only when its value property name resolves to non-empty
            ' text. For example, with SumMassMode on but MassPropertyNumberName resolving to "",
            ' _MassEnabled becomes False, and neither the mass variable nor the mass properties
            ' are written.
            _MassEnabled = _MassEnabled And (_MassPublish.PropValRealName <> "")
            _VolumeEnabled = _VolumeEnabled And (_VolumePublish.PropValRealName <> "")
            _SurfaceEnabled = _SurfaceEnabled And (_SurfacePublish.PropValRealName <> "")

            'conf logging
            If (_GConfig.GlobalConfigMain.EnableAssembly) Then
                g_Logging.WriteLog("CONF", Nothing, Nothing, "::Assembly:: ON")
                g_Logging.WriteLog("CONF", Nothing, Nothing, "Error mode: " & [Enum].GetName(GetType(ToolOptionsValues.AsmSumErrorMode), _DisplayErrors) & ", ShowPropDialog: " & _ShowRecalcDialog.ToString)
                If _MassEnabled Then g_Logging.WriteLog("CONF", Nothing, Nothing, "Mass   : " & _MassPublish.ToString)
                If _VolumeEnabled Then g_Logging.WriteLog("CONF", Nothing, Nothing, "Volume   : " & _VolumePublish.ToString)
                If (_SurfaceEnabled) Then
                    g_Logging.WriteLog("CONF", Nothing, Nothing, "Surface   : " & _SurfacePublish.ToString)
                    g_Logging.WriteLog("CONF", Nothing, Nothing, "Surface old  : " & _ToolSurfaceVarName)

                    g_Logging.WriteLog("CONF", Nothing, Nothing, "Surface Parts      = " & _ParSurfaceEnabled)
                    g_Logging.WriteLog("CONF", Nothing, Nothing, "Surface SheetMetal = " & _PsmSurfaceEnabled)
                End If
                g_Logging.WriteLog("CONF", Nothing, Nothing, "Skip Parts with <" & _SkipParProp & "> = <" & _SkipParPropValue & ">")
            Else
                g_Logging.WriteLog("CONF", Nothing, Nothing, "::Assembly:: OFF")
            End If
        End With
    End Sub


    ''' <summary>
    ''' Returns True only when the values were written and the sums they came from were valid. If
    ''' GetSums reports a failure, the values are still written but the result ends as False.
    ''' ForceRecalculation is passed ByRef yet is only read here.
    ''' </summary>
    Public Function SetAsmPhysicalAttributes(ByRef oDoc As AssemblyDocument, ByRef ForceRecalculation As Boolean) As Boolean
        Dim MassValue As Double
        Dim VolumeValue As Double
        Dim SurfaceValue As Double
        Dim MassComment As String = ""
        Dim VolumeComment As String = ""
        Dim SurfaceComment As String = ""

        Dim MyReturn As MsgBoxResult


        g_Logging.IndentLog()
        g_Logging.WriteLog(2, "Begin Assembly Physical Props: " & oDoc.FullName)

        '- Get the current doc
        Dim bDocGeoChanged As Boolean '(das Dokument wurde geändert)
        Dim bIsCurrentDoc As Boolean '(das Dokument ist das aktuelle)

        Dim oResult As Variable

        Dim bSumIsOK As Boolean
        Dim bAlreadyDisplayedSumError As Boolean
        Dim lLocaleId As Integer
        Dim oPhysical As PhysicalProperties

        SetAsmPhysicalAttributes = False
        Dim MyUnitsOfMeasure As UnitsOfMeasure = oDoc.UnitsOfMeasure

        ' Every user prompt below is gated on this, so documents processed in the background are
        ' never asked about.
        bIsCurrentDoc = IsCurrentDocument(oDoc)
        bDocGeoChanged = IsDocumentGeoChanged(oDoc)
        bSumIsOK = False

        Dim occs As Occurrences

        occs = oDoc.Occurrences
        ' Assemblies without occurrences take the simpler branch further down.
        If occs.Count > 0 Then
            Dim bIsUpToDate As Boolean

            oPhysical = oDoc.PhysicalProperties
            bIsUpToDate = oPhysical.IsUpToDate

            ' A recalculation is considered only when the option or the caller asks for one and
            ' the stored physical properties are stale. A forced run on the current document asks
            ' with the "all" message, a current document otherwise asks the plain question, and a
            ' background forced run updates without asking and without visiting sub-documents.
            ' DefaultButton2 makes No the default answer.
            If _ShowRecalcDialog Or ForceRecalculation Then
                If bIsUpToDate Then
                Else
                    If ForceRecalculation And bIsCurrentDoc Then
                        g_Logging.WriteLog(1, "Force ASM recalculation)")
                        MyReturn = MsgBox(VALRETIATool.MyNls.GetNLString("Messages.MsgRecalcAsmAll", lLocaleId, oDoc.Name), MsgBoxStyle.Question + MsgBoxStyle.SystemModal + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _LocalToolName)
                        If (MyReturn = MsgBoxResult.Yes) Then
                            ' VisitOnlyAsm False: both sub-assemblies and parts are refreshed
                            ' before the assembly's own properties are updated.
                            If UpdateSubParts(oDoc, ForceRecalculation, False, False) Then
                                oPhysical.Update()
                                bIsUpToDate = True
                                bDocGeoChanged = True
                            End If
                        End If
                    Else
                        If bIsCurrentDoc Then
                            g_Logging.WriteLog(1, "This is current Doc, show dialog (SetAsmVariables, recalculate?)")
                            MyReturn = MsgBox(VALRETIATool.MyNls.GetNLString("Messages.MsgRecalcAsm", lLocaleId, oDoc.Name), MsgBoxStyle.Question + MsgBoxStyle.SystemModal + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _LocalToolName)
                            If MyReturn = MsgBoxResult.Yes Then
                                If UpdateSubParts(oDoc, ForceRecalculation, False, False) Then
                                    ' PhysicalProperties is fetched again after the sub-documents
                                    ' have been updated, before Update is called on it.
                                    oPhysical = oDoc.PhysicalProperties
                                    oPhysical.Update()
                                    bIsUpToDate = True
                                    bDocGeoChanged = True
                                End If

                            End If
                        Else
                            If ForceRecalculation Then
                                oPhysical.Update()
                                ' Read back rather than assumed, because no sub-documents were
                                ' refreshed on this path.
                                bIsUpToDate = oPhysical.IsUpToDate
                                bDocGeoChanged = True
                            End If
                        End If
                    End If
                End If
            End If

            ' Released here because the object is not needed again until the surface recalculation
            ' prompt, which fetches it anew.
            ReleaseCOM(oPhysical)
            oPhysical = Nothing

            ' Recomputing is skipped only when the properties are current, nothing changed and the
            ' stored surface variable is still valid. In that case bSumIsOK is True, GetSums is
            ' not run, nothing is written, and the function returns False.
            If bIsUpToDate Then
                g_Logging.WriteLog(1, "Physical Properties are up to date")

                If bDocGeoChanged Or ForceRecalculation Then
                    bSumIsOK = False
                Else
                    bSumIsOK = IsSumSurfaceSumValid(oDoc, _SurfaceEnabled)
                End If
            End If

            SetStatusBar(oDoc.Application, 4, oDoc.Name)

            If Not (bSumIsOK) Then
                ' Stale properties: the values are set to zero with "not valid" comments, but the
                ' result stays False, so nothing is written and the version property is cleared at
                ' the end.
                If bIsUpToDate = False Then
                    g_Logging.WriteLog(1, "Physical Properties not up to date")

                    MassValue = 0 : VolumeValue = 0 : SurfaceValue = 0
                    MassComment = "VALRETIA AdvPropPublisher, value not valid" : VolumeComment = "VALRETIA AdvPropPublisher, value not valid" : SurfaceComment = "VALRETIA AdvPropPublisher, value not valid"


                    If IsCurrentDocument(oDoc) Then
                        ' bAlreadyDisplayedSumError is a local variable, so the first-error-only
                        ' limit applies within one call of this function, not across calls.
                        If _DisplayErrors >= 0 Then
                            If (_DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError And Not bAlreadyDisplayedSumError) _
                                        Or _DisplayErrors >= 1 Then
                                g_Logging.WriteLog(1, "Show User Dialog (SetAsmVariables, Sum not OK)")
                                MsgBox(VALRETIATool.MyNls.GetNLString("Messages.MsgManualRecalc", lLocaleId, oDoc.Name), MsgBoxStyle.SystemModal, _LocalToolName)
                                If _DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError Then bAlreadyDisplayedSumError = True
                            End If
                        Else
                            bAlreadyDisplayedSumError = True
                        End If
                    End If
                    SetAsmPhysicalAttributes = False
                Else

                    ' Marked True before the sums are known, so the values are written even if
                    ' GetSums then fails; the bSumIsOK check at the end turns the result back to
                    ' False.
                    SetAsmPhysicalAttributes = True

                    g_Logging.WriteLog(1, "Calculate ASM Sum")

                    bSumIsOK = GetSums(oDoc, _ParSurfaceEnabled, _PsmSurfaceEnabled, _MassEnabled, _VolumeEnabled, MassValue, VolumeValue, SurfaceValue, MassComment, VolumeComment, SurfaceComment)

                    ' Only a surface failure leads to this prompt. Answering Yes revisits only the
                    ' sub-assemblies (VisitOnlyAsm True), updates this assembly and calls GetSums
                    ' again.
                    If Not (bSumIsOK) And _SurfaceEnabled Then
                        If bIsCurrentDoc Then
                            g_Logging.WriteLog(1, "Wait User Dialog (Recalculate Surface Sums?)")
                            MyReturn = MsgBox(VALRETIATool.MyNls.GetNLString("Messages.MsgRecalcSurfaceSum", lLocaleId, oDoc.Name), MsgBoxStyle.Question + MsgBoxStyle.SystemModal + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, _LocalToolName)
                            If MyReturn = MsgBoxResult.Yes Then
                                g_Logging.WriteLog(1, "Yes, recalculate sum.")

                                If UpdateSubParts(oDoc, ForceRecalculation, True, False) Then
                                    oPhysical = oDoc.PhysicalProperties
                                    oPhysical.Update()
                                    bIsUpToDate = True
                                    bDocGeoChanged = True
                                    ReleaseCOM(oPhysical)
                                    oPhysical = Nothing
                                    bSumIsOK = GetSums(oDoc, _ParSurfaceEnabled, _PsmSurfaceEnabled, _MassEnabled, _VolumeEnabled, MassValue, VolumeValue, SurfaceValue, MassComment, VolumeComment, SurfaceComment)
                                End If
                            Else
                                g_Logging.WriteLog(1, "No recalculation.")
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' An empty assembly publishes zeros and counts as a valid sum. The values are written
            ' only when its geometry changed, because the result is bDocGeoChanged.
            g_Logging.WriteLog(1, "Empty Asm")
            oPhysical = oDoc.PhysicalProperties

            If bDocGeoChanged Then
                oPhysical.Update()
            End If

            ReleaseCOM(oPhysical)
            oPhysical = Nothing
            MassValue = 0 : VolumeValue = 0 : SurfaceValue = 0
            MassComment = "VALRETIA AdvPropPublisher, published this variable" : VolumeComment = "VALRETIA AdvPropPublisher, published this variable" : SurfaceComment = "VALRETIA AdvPropPublisher, published this variable"
            bSumIsOK = True
            SetAsmPhysicalAttributes = bDocGeoChanged
        End If

        ReleaseCOM(occs)
        occs = Nothing

        If SetAsmPhysicalAttributes Then
            g_Logging.WriteLog(1, "Set ASM Sum Variables, Sum OK?= " & bSumIsOK)
            g_Logging.WriteLog(2, "phys.props. Mass: " & MassValue.ToString)
            g_Logging.WriteLog(2, "phys.props. Volume: " & VolumeValue.ToString)
            g_Logging.WriteLog(2, "phys.props. Surface: " & SurfaceValue.ToString)

            If _MassEnabled Then
                ' IIf returns Object, hence ToString. An empty comment falls back to the standard
                ' published marker, and the mass value itself is not assigned to the returned
                ' variable here.
                oResult = ToolCreateVariable(oDoc, _MassPublish, IIf(MassComment = "", "VALRETIA AdvPropPublisher, published this variable", MassComment).ToString, False)
                ReleaseCOM(oResult)
            End If
            If _VolumeEnabled Then
                oResult = ToolCreateVariable(oDoc, _VolumePublish, IIf(VolumeComment = "", "VALRETIA AdvPropPublisher, published this variable", VolumeComment).ToString, False)
                ReleaseCOM(oResult)
            End If

            If _SurfaceEnabled Then
                If (_PsmSurfaceEnabled Or _ParSurfaceEnabled) Then
                    ' The last argument is True only for the surface variable. Its value is
                    ' assigned below only when it differs, which avoids a needless change to the
                    ' document.
                    oResult = ToolCreateVariable(CType(oDoc, SolidEdgeFramework.SolidEdgeDocument), _SurfacePublish, IIf(SurfaceComment = "", "VALRETIA AdvPropPublisher, published this variable", SurfaceComment).ToString, True)
                    If (Not oResult Is Nothing) Then
                        If Not oResult.Value = SurfaceValue Then
                            oResult.Value = SurfaceValue
                        End If

                        g_Logging.WriteLog(4, "Variable " & _SurfacePublish.VariableRealName & ": " & SurfaceValue.ToString)
                    End If
                    ReleaseCOM(oResult)

                    ' The fallback variable keeps its value but is marked old;
                    ' IsSumSurfaceSumValid and GetSums read it without checking its comment.
                    SetVariableComment(oDoc, _ToolSurfaceVarName, "VALRETIA AdvPropPublisher, old variable, do not use")
                End If
            End If

            ' Every disabled quantity has both its value and unit properties deleted, so no old
            ' split properties remain in the document.
            If g_SplitValues Then
                g_Logging.WriteLog(1, "Set ASM Sum Properties, Sum OK?= " & bSumIsOK)
                If _MassPublish.PropertyEnabled And _MassEnabled Then
                    SplitValueProperties.SetSplitUnitProperties(_MassPublish, MassValue, oDoc, MyUnitsOfMeasure, g_UseSolidEdgeUnits, 0)
                Else
                    DeleteDocCustomProperty(oDoc, _MassPublish.PropValRealName)
                    DeleteDocCustomProperty(oDoc, _MassPublish.PropUOMRealName)
                End If

                If _VolumePublish.PropertyEnabled And _VolumeEnabled Then
                    SplitValueProperties.SetSplitUnitProperties(_VolumePublish, VolumeValue, oDoc, MyUnitsOfMeasure, g_UseSolidEdgeUnits, 0)
                Else
                    DeleteDocCustomProperty(oDoc, _VolumePublish.PropValRealName)
                    DeleteDocCustomProperty(oDoc, _VolumePublish.PropUOMRealName)
                End If

                If _SurfacePublish.PropertyEnabled And (_PsmSurfaceEnabled Or _ParSurfaceEnabled) Then
                    SplitValueProperties.SetSplitUnitProperties(_SurfacePublish, SurfaceValue, oDoc, MyUnitsOfMeasure, g_UseSolidEdgeUnits, 0)
                Else
                    DeleteDocCustomProperty(oDoc, _SurfacePublish.PropValRealName)
                    DeleteDocCustomProperty(oDoc, _SurfacePublish.PropUOMRealName)
                End If
            End If

        End If

        ' A failed sum clears the version property and forces a False result, even after the
        ' values have been written.
        If bSumIsOK Then
        Else
            g_Logging.WriteLog(3, "Geo.Version clear")
            SetDocCustomProperty(oDoc, "__PAP_Phys_Version", "")
            SetAsmPhysicalAttributes = False
        End If

        ReleaseCOM(MyUnitsOfMeasure)

        g_Logging.WriteLog(2, "End Assembly Physical Props: " & oDoc.Name)
        g_Logging.UnindentLog()

    End Function


    ''' <summary>
    ''' Starts from the assembly totals given by GetAssemblyPhysicalProps; when those are valid they
    ''' are the results, and the occurrence loop is skipped. Otherwise, with surface enabled, only
    ''' the surface is rebuilt from the direct occurrences, and mass and volume keep what that call
    ''' left. Each output equals its total only when its comment is empty and is 0 otherwise. The
    ''' function returns True only when there was no surface error and all three comments are empty.
    ''' </summary>
    Private Function GetSums(ByRef oDocument As AssemblyDocument, _
                             ByRef bDoPARSurf As Boolean, _
                             ByRef bDoPSMSurf As Boolean, _
                             ByRef bDoMass As Boolean, _
                             ByRef bDoVolume As Boolean, _
                             ByRef dMass As Double, _
                             ByRef dVolume As Double, _
                             ByRef dSurface As Double, _
                             ByRef sMassComment As String, _
                             ByRef sVolumeComment As String, _
                             ByRef sSurfaceComment As String) As Boolean

        Dim lLocaleID As Integer

        Dim oOccOccur As Occurrence = Nothing
        Dim oOccDoc As SolidEdgeFramework.SolidEdgeDocument = Nothing
        Dim oOccAsmPhysical As PhysicalProperties = Nothing

        Dim bErrorSurface As Boolean

        Dim bValidData As Boolean
        Dim bGeoVersionChangedTemp As Boolean

        Dim VariableError As VariableReturnStatus
        Dim sActDocumentName As String = ""

        g_Logging.IndentLog()
        ' The logging module tag is set on entry because nested calls change it.
        g_Logging.LoggingModule = "ASM "

        g_Logging.WriteLog(1, "Get Asm Sums" & oDocument.Name)

        bValidData = False

        Dim dOccSurface As Double = 0
        Dim dOccVolume As Double = 0
        Dim dOccMass As Double = 0

        sSurfaceComment = ""
        sVolumeComment = ""
        sMassComment = ""

        'first, try sum of asm
        bValidData = GetAssemblyPhysicalProps(oDocument, dOccMass, dOccVolume, dOccSurface)

        '--- get the variables, Asm->phys. props, if necessary: parts (all) -> sheet metal parts -> surface

        Try
            If bValidData = False Then
                If (bDoPARSurf = True Or bDoPSMSurf = True) Then
                    g_Logging.WriteLog(2, "add surfaces=all parts separately")

                    '-no average
                    dOccSurface = 0
                    Dim oOccurrence As Occurrence
                    ' Only direct occurrences are visited. A nested sub-assembly contributes
                    ' through its own published surface variable, not by descending into it.
                    For Each oOccurrence In oDocument.Occurrences
                        Dim oOccurrenceVisit As Occurrence = oOccurrence

                        ' Occurrences excluded from physical properties add nothing to any total.
                        If oOccurrenceVisit.IncludeInPhysicalProperties Then
                            ' An override body is added only when it is solid, whatever the part
                            ' and sheet-metal flags say; the occurrence document is fetched here
                            ' only to be released.
                            If oOccurrenceVisit.HasBodyOverride Then
                                oOccDoc = TryCast(oOccurrenceVisit.OccurrenceDocument, SolidEdgeFramework.SolidEdgeDocument)
                                Dim oStaticsPart As SolidEdgeGeometry.Body = CType(oOccurrenceVisit.Body, SolidEdgeGeometry.Body)
                                If (oStaticsPart.IsSolid()) Then
                                    Dim d As Double = GetBodySurface(oOccurrenceVisit.Body, oOccurrenceVisit.OccurrenceFileName)
                                    g_Logging.WriteLog(4, String.Format("Add override ({0}): {1:0.0000}", oOccurrenceVisit.Name, d))
                                    dOccSurface += d
                                End If

                                ReleaseCOM(oOccDoc)
                                oOccDoc = Nothing
                            Else
                                bGeoVersionChangedTemp = False
                                ' Occurrences of this Type are read body by body through their
                                ' design models. Solid bodies are counted when bDoPARSurf is on
                                ' and sheet-metal bodies when bDoPSMSurf is on. Once a comment has
                                ' been set, no further bodies are added.
                                If (oOccurrenceVisit.Type = -1879909117) Then
                                    Dim oMultibodyModels As Models = Nothing
                                    Dim oModel As Model

                                    oOccDoc = TryCast(oOccurrenceVisit.OccurrenceDocument, SolidEdgeFramework.SolidEdgeDocument)
                                    sActDocumentName = oOccDoc.Name
                                    oMultibodyModels = Multibody.GetDesignModels(oOccDoc)

                                    For Each oModel In oMultibodyModels
                                        Dim d As Double
                                        Dim oStaticsPart As SolidEdgeGeometry.Body = Nothing

                                        If (oModel.BodyType = AddBodyTypeConstants.igBodyTypeSolid) And bDoPARSurf Then
                                            oStaticsPart = TryCast(oModel.Body, SolidEdgeGeometry.Body)
                                            d = GetBodySurface(oStaticsPart, oOccDoc.Name)
                                            If (sSurfaceComment = "") Then
                                                g_Logging.WriteLog(4, "add part Body : " & oModel.BodyName & ": " & d)
                                                dOccSurface += d
                                            End If
                                            ReleaseCOM(oStaticsPart)
                                            oStaticsPart = Nothing
                                        ElseIf (oModel.BodyType = AddBodyTypeConstants.igBodyTypeSheetMetal) And bDoPSMSurf Then

                                            oStaticsPart = TryCast(oModel.Body, SolidEdgeGeometry.Body)
                                            d = GetBodySurface(oStaticsPart, oOccDoc.Name)
                                            If (sSurfaceComment = "") Then
                                                g_Logging.WriteLog(4, "add part Body : " & oModel.BodyName & ": " & d)
                                                dOccSurface += d
                                            End If
                                            ReleaseCOM(oStaticsPart)
                                            oStaticsPart = Nothing

                                        End If
                                    Next
                                    If oMultibodyModels IsNot Nothing Then ReleaseCOM(oMultibodyModels)

                                    ReleaseCOM(oOccDoc)
                                    oOccDoc = Nothing

                                    bErrorSurface = bErrorSurface Or bGeoVersionChangedTemp
                                ElseIf (oOccurrenceVisit.Type = -1879909116) Then
                                    bGeoVersionChangedTemp = False
                                    If bDoPSMSurf Or (bDoPARSurf) Then
                                        oOccDoc = TryCast(oOccurrenceVisit.OccurrenceDocument, SolidEdgeFramework.SolidEdgeDocument)
                                        sActDocumentName = oOccDoc.Name
                                        bGeoVersionChangedTemp = IsDocumentGeoChanged(oOccDoc)

                                        oOccAsmPhysical = TryCast(oOccurrenceVisit.OccurrenceDocument, SolidEdgeAssembly.AssemblyDocument).PhysicalProperties

                                        If (oOccAsmPhysical.IsUpToDate = True) And (bGeoVersionChangedTemp = False) Then
                                            If (sSurfaceComment = "") Then
                                                Dim d As Double = 0
                                                ' The published variable must carry the standard
                                                ' marker comment to count as valid. The fallback
                                                ' name is read with an empty required comment, so
                                                ' any non-negative value there is accepted.
                                                d = GetVariableValue(oOccDoc, _SurfacePublish.VariableRealName, "VALRETIA AdvPropPublisher, published this variable", VariableError, sSurfaceComment)
                                                If VariableError = VariableReturnStatus.NotFound Then
                                                    If _ToolSurfaceVarName = "" Then
                                                        d = 0
                                                        bErrorSurface = True
                                                    Else
                                                        d = GetVariableValue(oOccDoc, _ToolSurfaceVarName, "", VariableError, sSurfaceComment)
                                                    End If
                                                End If

                                                ' Recomputed from the final lookup, overriding the
                                                ' True set above. For example, if the first lookup
                                                ' gives NotFound and the fallback gives ValidValue,
                                                ' bErrorSurface is False and the value is added.
                                                bErrorSurface = (VariableError <> VariableReturnStatus.ValidValue)
                                                If bErrorSurface Then
                                                    '------ display user dialog for error handling
                                                    bErrorSurface = True
                                                    ' Unlike the prompts in SetAsmPhysicalAttributes,
                                                    ' these dialogs do not check whether the document is
                                                    ' the current one.
                                                    If _DisplayErrors > 0 Or _DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError Then
                                                        If (VariableError = VariableReturnStatus.NotFound) Then
                                                            g_Logging.WriteLog(1, "Show User Dialog: no Variable (GetVariableValue)")
                                                            MsgBox(VALRETIATool.MyNls.GetNLString("Messages.ErrVariable", lLocaleID, _SurfacePublish.VariableRealName, oDocument.Name) & IIf(_DisplayErrors > 0, "", vbCrLf & VALRETIATool.MyNls.GetNLString("Messages.MsgNoMoreErrors", lLocaleID)).ToString, MsgBoxStyle.SystemModal, _LocalToolName)
                                                        ElseIf (VariableError = VariableReturnStatus.InvalidValue) Then
                                                            g_Logging.WriteLog(1, "Show User Dialog: wrong Value (GetVariableValue)")
                                                            MsgBox(sSurfaceComment & VALRETIATool.MyNls.GetNLString("Messages.ErrVariableValue", lLocaleID, _SurfacePublish.VariableRealName, d.ToString, oDocument.Name) & IIf(_DisplayErrors > 0, "", vbCrLf & VALRETIATool.MyNls.GetNLString("Messages.MsgNoMoreErrors", lLocaleID)).ToString, MsgBoxStyle.SystemModal, _LocalToolName)
                                                        End If
                                                    End If
                                                Else
                                                    g_Logging.WriteLog(4, "add ASM Surface + " & d)
                                                    dOccSurface += d
                                                End If

                                                bErrorSurface = bErrorSurface Or bGeoVersionChangedTemp
                                            End If
                                        Else
                                            ' A stale sub-assembly zeroes all three totals and
                                            ' names itself in every comment. The non-empty
                                            ' comments make the Finally block publish zeros and
                                            ' make the function return False.
                                            dOccSurface = 0
                                            dOccVolume = 0
                                            dOccMass = 0
                                            '------ display user dialog for error handling
                                            sMassComment = "VALRETIA AdvPropPublisher, value not valid: " & sActDocumentName
                                            sVolumeComment = "VALRETIA AdvPropPublisher, value not valid: " & sActDocumentName
                                            sSurfaceComment = "VALRETIA AdvPropPublisher, value not valid: " & sActDocumentName
                                            If _DisplayErrors >= 0 Then
                                                ' And binds tighter than Or, so this reads
                                                ' (OnlyFirstError And Not bErrorSurface) Or
                                                ' _DisplayErrors >= 1.
                                                If _DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError And Not bErrorSurface Or _DisplayErrors >= 1 Then
                                                    g_Logging.WriteLog(1, "Show User Dialog (GetSums, not up to date)")
                                                    MsgBox(VALRETIATool.MyNls.GetNLString("Messages.MsgErrSurfaceSum", lLocaleID, oOccurrenceVisit.Name, oDocument.Name) & IIf(_DisplayErrors <> 0, "", vbCrLf & vbCrLf & VALRETIATool.MyNls.GetNLString("Messages.MsgNoMoreErrorsAsm", lLocaleID)).ToString, MsgBoxStyle.SystemModal, _LocalToolName)
                                                    If _DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError Then bErrorSurface = True
                                                End If
                                            Else
                                                bErrorSurface = True
                                            End If


                                        End If
                                        ReleaseCOM(oOccAsmPhysical)
                                        oOccAsmPhysical = Nothing
                                        ReleaseCOM(oOccDoc)
                                        oOccDoc = Nothing
                                    End If
                                End If
                            End If
                        End If
                        oOccurrenceVisit = Nothing
                        ReleaseCOM(oOccurrence)

                        ' The first flagged error ends the scan of occurrences; later ones are
                        ' neither summed nor reported.
                        If bErrorSurface Then Exit For
                    Next
                Else
                    'nothing
                End If
            End If
            ' Evaluated before Finally runs, so the changes Finally makes to the comments do not
            ' alter this result.
            Return (Not bErrorSurface And sMassComment = "" And sSurfaceComment = "" And sVolumeComment = "")
        Catch ex As Exception
            g_Logging.WriteLog(1, "Error: " & ex.Message)
            dOccSurface = 0
            dOccVolume = 0
            dOccMass = 0
            '------ display user dialog for error handling
            sMassComment = "VALRETIA AdvPropPublisher, value not valid: " & sActDocumentName
            sVolumeComment = "VALRETIA AdvPropPublisher, value not valid: " & sActDocumentName
            sSurfaceComment = "VALRETIA AdvPropPublisher, value not valid: " & sActDocumentName

        Finally
            ' A surface total of exactly -1 is replaced by 0 with an explanatory comment, so it is
            ' published as zero.
            If dOccSurface = -1 Then
                sSurfaceComment = "keine Berechnung der Flächensummen"
                dOccSurface = 0
            End If

            ' For example, with an empty comment and a total of 12.5, dSurface becomes 12.5; with
            ' any comment set, it becomes 0.
            If sSurfaceComment = "" Then
                dSurface = dOccSurface
            Else
                dSurface = 0
            End If

            If sVolumeComment = "" Then
                dVolume = dOccVolume
            Else
                dVolume = 0
            End If

            If sMassComment = "" Then
                dMass = dOccMass
            Else
                dMass = 0
            End If
            g_Logging.WriteLog(1, "ASM Sum: M: " & dOccMass & " V: " & dOccVolume & " S: " & dOccSurface)
            ReleaseCOM(oOccAsmPhysical)
            ReleaseCOM(oOccDoc)
            ReleaseCOM(oOccOccur)
            g_Logging.UnindentLog()
        End Try
    End Function


    ''' <summary>
    ''' Returns True when surface summing is off. Otherwise the stored surface is valid only when
    ''' the published variable has a non-negative value and the marker comment, or, when it is
    ''' missing and a fallback name is set, when the fallback variable is non-negative.
    ''' </summary>
    Private Function IsSumSurfaceSumValid(ByVal oDocument As AssemblyDocument, ByVal DoSurface As Boolean) As Boolean
        Dim VariableError As VariableReturnStatus
        Dim d As Double

        If DoSurface Then
            d = GetVariableValue(oDocument, _SurfacePublish.VariableRealName, "VALRETIA AdvPropPublisher, published this variable", VariableError, "")
            If (VariableError = VariableReturnStatus.NotFound) Then
                If _ToolSurfaceVarName = "" Then
                    Return False
                Else
                    d = GetVariableValue(oDocument, _ToolSurfaceVarName, "", VariableError, "")
                End If
            End If
            Return (VariableError = VariableReturnStatus.ValidValue)
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' Sets the process action before the scan, because the per-occurrence routines act only on
    ''' PROC_OCC_UPDATE_PHYS. A failed scan clears this assembly's version property so that its sums
    ''' are not trusted later.
    ''' </summary>
    Private Function UpdateSubParts(ByVal oASMDocument As AssemblyDocument, ByVal ForceRecalculation As Boolean, ByVal VisitOnlyAsm As Boolean, ByVal VisitAllNodes As Boolean) As Boolean
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "
        g_Logging.WriteLog(1, "Begin Update Sub Parts")

        _ProcessFunction = PROC_OCC_UPDATE_PHYS

        If StartProcessOccurrences(oASMDocument, ForceRecalculation, VisitOnlyAsm, VisitAllNodes) Then
            UpdateSubParts = True
            g_Logging.WriteLog(3, "Update OK")
        Else
            UpdateSubParts = False
            g_Logging.WriteLog(3, "Update fail, clear Geom.Version")
            SetDocCustomProperty(oASMDocument, "__PAP_Phys_Version", "")
        End If

        g_Logging.WriteLog(1, "End Update Sub Parts")
        g_Logging.UnindentLog()

    End Function

    ''' <summary>
    ''' Returns False if any occurrence in the whole tree reported a failure. All collected errors
    ''' are shown in a single summary dialog after the scan, whether or not the document is the
    ''' current one.
    ''' </summary>
    Private Function StartProcessOccurrences(ByVal oASMDocument As AssemblyDocument, ByVal ForceRecalculation As Boolean, ByVal OnlyAsmNodes As Boolean, ByVal bVisitEachNode As Boolean) As Boolean
        ' -----------------------------------------------------
        ' starts processing all ASM-FIles
        ' -----------------------------------------------------

        Dim ColOccurences As SolidEdgeAssembly.Occurrences = Nothing
        Dim iLoc As Integer
        Dim v As Object
        Dim sError As String

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        StartProcessOccurrences = True

        '----
        _ColProcessedFiles = New Collection
        _ColErrorFiles = New Collection

        g_Logging.WriteLog(2, "scan START " & oASMDocument.Name)
        g_Logging.WriteLog(3, "scan: " & oASMDocument.FullName)
        g_Logging.WriteLog(3, "Force Calculation: " & ForceRecalculation & ", only ASMs: " & OnlyAsmNodes & ", Visit all nodes: " & bVisitEachNode)

        ColOccurences = oASMDocument.Occurrences
        StartProcessOccurrences = ProcessAsmOccurrences(ColOccurences, 1, ForceRecalculation, OnlyAsmNodes, bVisitEachNode)

        ReleaseCOM(ColOccurences)
        ColOccurences = Nothing

        If _ColErrorFiles.Count > 0 Then
            sError = ""
            For Each v In _ColErrorFiles
                sError = sError & vbCrLf & CType(v, System.String)
            Next v

            g_Logging.WriteLog(1, "Errors: " & sError)
            MsgBox(VALRETIATool.MyNls.GetNLString("Messages.ErrorSummary", iLoc) & sError, MsgBoxStyle.SystemModal, _LocalToolName)
        End If

        ' Emptied after the summary, so errors added later by getVariableValue outside a scan go
        ' into an empty list.
        _ColProcessedFiles.Clear()
        _ColErrorFiles.Clear()

        g_Logging.WriteLog(2, "scan END: " & oASMDocument.FullName)
        g_Logging.UnindentLog()
    End Function


    '
    ' --- get ASM occurrences ---
    '
    Private Function ProcessAsmOccurrences(ByVal oOccs As Occurrences, ByVal Level As Integer, _
                                           ByVal ForceRecalculation As Boolean, _
                                           ByVal AsmNodesOnly As Boolean, ByVal VisitEachNode As Boolean) As Boolean
        ' Two passes over the same collection. Sub-assemblies come first, depth first, with each
        ' one's children handled before the sub-assembly itself. Parts follow unless AsmNodesOnly
        ' is set. Every result is combined with And, so one failure anywhere makes the whole call
        ' return False.
        Dim oOccItem As Occurrence = Nothing
        Dim oOccsNext As Occurrences
        Dim oOccDoc As AssemblyDocument
        Dim iASMCount As Integer = 0
        Dim iPartCount As Integer = 0
        Dim bVisitThisNode As Boolean

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        ProcessAsmOccurrences = True

        ' A runtime error in either loop does not stop the scan, because execution carries on with
        ' the next statement.
        On Error Resume Next

        '---- visit all ASMs
        g_Logging.WriteLog(2, "Process level " & Level.ToString & ", " & oOccs.Count & " occurrences (total)")

        For Each oOccItem In oOccs
            Dim oOccFound As Occurrence = oOccItem
            ' Only occurrences of this Type are handled in the first pass; their documents are
            ' cast to AssemblyDocument and recursed into.
            If oOccFound.Type = -1879909116 Then
                bVisitThisNode = True

                ' The file is marked as processed before the IncludeInPhysicalProperties check, so
                ' an excluded first instance also blocks later instances of the same file. With
                ' VisitEachNode on there is no deduplication, and this inclusion check is skipped
                ' as well.
                If VisitEachNode = False Then
                    If (_ColProcessedFiles.Contains(oOccFound.OccurrenceFileName)) Then
                        g_Logging.WriteLog(5, "(skip): " & oOccFound.Name & " (" & oOccFound.Index & ")")
                        bVisitThisNode = False
                    End If

                    If bVisitThisNode Then
                        _ColProcessedFiles.Add("Y", oOccFound.OccurrenceFileName)

                        If Not (oOccFound.IncludeInPhysicalProperties) Then
                            g_Logging.WriteLog(3, "Not include in Phys.Prop.: " & oOccFound.Name & " (" & oOccFound.Index & ")")
                            bVisitThisNode = False
                        End If
                    End If
                End If


                If bVisitThisNode Then
                    g_Logging.WriteLog(2, "scan: " & oOccFound.Name & " (" & oOccFound.Index & ")")
                    iASMCount = iASMCount + 1
                    oOccDoc = TryCast(oOccFound.OccurrenceDocument, SolidEdgeAssembly.AssemblyDocument)
                    oOccsNext = oOccDoc.Occurrences
                    ' And is not short-circuiting, so the recursion runs even after an earlier
                    ' failure; its result joins the running one.
                    ProcessAsmOccurrences = ProcessAsmOccurrences(oOccsNext, Level + 1, ForceRecalculation, AsmNodesOnly, VisitEachNode) And ProcessAsmOccurrences
                    g_Logging.WriteLog(3, "back from: " & oOccFound.Name & " (" & oOccFound.Index & ") level " & Level.ToString)
                    ' The sub-assembly itself is processed only after its children, so its update
                    ' sees refreshed sub-documents.
                    ProcessAsmOccurrences = ProcessAsmOccurrence(oOccItem, ForceRecalculation) And ProcessAsmOccurrences

                    ReleaseCOM(oOccsNext)
                    oOccsNext = Nothing
                    ReleaseCOM(oOccDoc)
                    oOccDoc = Nothing
                End If
            End If
            oOccFound = Nothing
            ReleaseCOM(oOccItem)
            oOccItem = Nothing
        Next

        g_Logging.WriteLog(2, "Processed " & iASMCount & " ASMs")

        If Not AsmNodesOnly Then
            '-------------------------------- then visit all PARs
            g_Logging.WriteLog(2, "Process part occurrences")
            '---- visit all Parts
            For Each oOccItem In oOccs
                Dim oOccFound As Occurrence = oOccItem
                ' In this pass the inclusion check is left to ProcessParOccurrence; only
                ' deduplication happens here.
                bVisitThisNode = True
                If oOccFound.Type = -1879909117 Then
                    If VisitEachNode = False Then
                        If (_ColProcessedFiles.Contains(oOccFound.OccurrenceFileName)) Then
                            g_Logging.WriteLog(4, "(skip): " & oOccFound.Name & " (" & oOccFound.Index & ")")
                            bVisitThisNode = False
                        End If

                        If bVisitThisNode Then
                            _ColProcessedFiles.Add("Y", oOccFound.OccurrenceFileName)
                        End If

                    End If


                    If bVisitThisNode Then
                        iPartCount = iPartCount + 1
                        g_Logging.WriteLog(2, "Process " & oOccFound.Name)
                        ProcessAsmOccurrences = ProcessParOccurrence(oOccItem, ForceRecalculation) And ProcessAsmOccurrences
                    End If
                End If
                oOccFound = Nothing
                ReleaseCOM(oOccItem)
                oOccItem = Nothing
            Next '*Item

            g_Logging.WriteLog(2, "Processed " & iPartCount & " PARs and PSMs")
        End If

        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Makes the part writable only when forced or when its geometry changed. Parts matching the
    ''' skip property are never made writable. SetPropertiesAndVariablesDoc runs in Finally, so
    ''' skipped, current and failed parts all get their properties set, and its result is returned;
    ''' a part whose document cannot be fetched returns False.
    ''' </summary>
    Private Function ProcessParOccurrence(ByRef oOcc As Occurrence, ByVal ForceRecalculation As Boolean) As Boolean
        '--- process all parts ------------------------------------------------
        '
        Dim oDoc As SolidEdgeFramework.SolidEdgeDocument = Nothing

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        ProcessParOccurrence = True
        Dim lLoc As Integer

        ' The action depends on the field set by UpdateSubParts.
        Select Case _ProcessFunction
            Case PROC_OCC_UPDATE_PHYS
                Dim oOccurrence As Occurrence = oOcc
                If oOccurrence.IncludeInPhysicalProperties Then
                    g_Logging.WriteLog(2, "Update Part Phys. : " & oOccurrence.Name)
                    If oOccurrence.HasBodyOverride Then
                        g_Logging.WriteLog(3, "!Has Body override!")
                    End If

                    Try
                        oDoc = CType(oOccurrence.OccurrenceDocument, SolidEdgeFramework.SolidEdgeDocument)
                        If Not SkipThisPart(oDoc) Then
                            If ForceRecalculation Or IsDocumentGeoChanged(oDoc) Then
                                oOccurrence.MakeWritable()
                            Else
                                g_Logging.WriteLog(3, "Part is up to date!")
                            End If
                        End If
                    Catch ex As Exception
                        ' Without its document (it could not be fetched) the occurrence stands for it.
                        Dim sDocName As String = If(oDoc Is Nothing, oOccurrence.Name, oDoc.Name)
                        g_Logging.WriteLog(2, sDocName & " kein Schreibzugriff" & "(ERR: " & Err.Number & ")")
                        ' The entry is keyed by document name and shown in the summary that
                        ' StartProcessOccurrences displays when the scan ends.
                        _ColErrorFiles.Add(sDocName & " " & VALRETIATool.MyNls.GetNLString("Messages.ErrNoWriteAccess", lLoc), sDocName)
                    Finally
                        ProcessParOccurrence = oDoc IsNot Nothing AndAlso SetPropertiesAndVariablesDoc(oDoc, True)
                    End Try
                    ReleaseCOM(oDoc)
                    oDoc = Nothing
                End If
                oOccurrence = Nothing
        End Select

        g_Logging.UnindentLog()
    End Function

    '---
    Private Function ProcessAsmOccurrence(ByRef oOcc As Occurrence, ByVal ForceRecalculation As Boolean) As Boolean
        '--- process all parts ------------------------------------------------
        '
        Dim oDoc As SolidEdgeFramework.SolidEdgeDocument = Nothing

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        ' Stays True when the sub-assembly needs no update, since SetPropertiesAndVariablesDoc
        ' runs only on the writable path.
        ProcessAsmOccurrence = True
        Dim lLoc As Integer

        Select Case _ProcessFunction
            Case PROC_OCC_UPDATE_PHYS
                Dim oOccurrence As Occurrence = oOcc
                If oOccurrence.IncludeInPhysicalProperties Then
                    Dim bIsWritable As Boolean = False
                    g_Logging.WriteLog(2, "Update Assembly Phys.: " & oOccurrence.Name)

                    Try
                        oDoc = CType(oOccurrence.OccurrenceDocument, SolidEdgeFramework.SolidEdgeDocument)
                        ' Unlike parts, sub-assemblies are not checked against the skip property.
                        If ForceRecalculation Or IsDocumentGeoChanged(oDoc) Then
                            ' Set before MakeWritable, so the Finally block still calls
                            ' SetPropertiesAndVariablesDoc when MakeWritable throws. For example,
                            ' a forced run on a read-only sub-assembly logs an error and still
                            ' returns that call's result.
                            bIsWritable = True
                            oOcc.MakeWritable()
                        End If
                    Catch ex As Exception
                        Dim sDocName As String = If(oDoc Is Nothing, oOccurrence.Name, oDoc.Name)
                        g_Logging.WriteLog(1, sDocName & " kein Schreibzugriff" & "(ERR: " & Err.Number & ")")
                        _ColErrorFiles.Add(sDocName & " " & VALRETIATool.MyNls.GetNLString("Messages.ErrNoWriteAccess", lLoc), sDocName)

                    Finally
                        If bIsWritable Then ProcessAsmOccurrence = SetPropertiesAndVariablesDoc(oDoc, True)
                    End Try
                    ReleaseCOM(oDoc)
                    oDoc = Nothing
                End If
                oOccurrence = Nothing

        End Select

        g_Logging.UnindentLog()
    End Function


    ''' <summary>
    ''' Returns the variable's value, or 0 when it is absent or cannot be translated. VarError
    ''' starts as NotFound and stays so on any exception. sSourceComment is changed only when the
    ''' variable exists, and an error message goes to _ColErrorFiles when the translation fails or
    ''' the value is negative.
    ''' </summary>
    Private Function getVariableValue(ByVal oDocument As SolidEdgeFramework.SolidEdgeDocument, ByVal sVarName As String, ByVal sValidComment As String, ByRef VarError As VariableReturnStatus, ByRef sSourceComment As String) As Double
        Dim oResult As Object = Nothing
        Dim oVariables As Variables = Nothing
        Dim oVariable As SolidEdgeFramework.variable

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        VarError = VariableReturnStatus.NotFound
        Dim lLoc As Integer
        Try
            If bTestVariableExists(oDocument, sVarName) Then
                oVariables = TryCast(oDocument.Variables, SolidEdgeFramework.Variables)
                oResult = oVariables.Translate(sVarName)
                sSourceComment = ""
                If oResult Is Nothing Then
                    sSourceComment = "VALRETIA AdvPropPublisher, variable not defined: " & oDocument.Name
                    getVariableValue = 0
                    _ColErrorFiles.Add(VALRETIATool.MyNls.GetNLString("Messages.ErrVariable", lLoc, sVarName, oDocument.Name), oDocument.Name)
                Else
                    oVariable = CType(oResult, SolidEdgeFramework.variable)
                    getVariableValue = oVariable.Value
                    ' A negative value is invalid whatever its comment, and the variable's own
                    ' comment is passed back for the error message.
                    If getVariableValue < 0 Then
                        sSourceComment = oVariable.GetComment
                        VarError = VariableReturnStatus.InvalidValue
                        _ColErrorFiles.Add(sSourceComment & VALRETIATool.MyNls.GetNLString("Messages.ErrVariableValue", lLoc, sVarName, getVariableValue.ToString, oDocument.Name), oDocument.Name)
                    Else
                        ' An empty required comment accepts any non-negative value; otherwise the
                        ' comment must match exactly. For example, a value of 3.2 with a different
                        ' comment gives InvalidValue.
                        If sValidComment = "" Then
                            VarError = VariableReturnStatus.ValidValue
                        Else
                            Dim sComment As String = oVariable.GetComment
                            If sComment <> sValidComment Then
                                VarError = VariableReturnStatus.InvalidValue
                            Else
                                VarError = VariableReturnStatus.ValidValue
                            End If
                        End If
                        g_Logging.WriteLog(2, "Get Assembly Variable (" & oDocument.Name & "), " & sVarName & ": " & getVariableValue & " / " & VarError.ToString)
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

        ReleaseCOM(oResult)
        ReleaseCOM(oVariables)


        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Changes the comment only when the variable exists and translates; any error is swallowed, so
    ''' a missing fallback variable does not stop the publishing.
    ''' </summary>
    Private Sub SetVariableComment(ByVal oDocument As SolidEdgeFramework.SolidEdgeDocument, ByVal sVarName As String, ByVal sComment As String)

        Dim oResult As Object = Nothing
        Dim oVariables As Variables = Nothing
        Dim oVariable As SolidEdgeFramework.variable

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        Try
            If bTestVariableExists(oDocument, sVarName) Then
                oVariables = TryCast(oDocument.Variables, SolidEdgeFramework.Variables)
                oResult = oVariables.Translate(sVarName)
                If Not (oResult) Is Nothing Then
                    oVariable = CType(oResult, SolidEdgeFramework.variable)
                    oVariable.SetComment(sComment)
                    g_Logging.WriteLog(2, "Change Variable Comment (" & oDocument.Name & "), " & sVarName & ": " & sComment)
                End If
            End If

        Catch ex As Exception

        End Try
        ReleaseCOM(oResult)
        ReleaseCOM(oVariables)


        g_Logging.UnindentLog()
    End Sub


    '--------------------------------------------------------------------------------
    Private Function SkipThisPart(ByVal oDocument As Object) As Boolean
        Dim sActualVar As String

        ' With no skip property set, every part may be made writable.
        If _SkipParProp = "" Then Return False

        sActualVar = GetDocCustomProperty(oDocument, _SkipParProp)
        ' The whole string must match. For example, with _SkipParProp "Purchased" and
        ' _SkipParPropValue "Yes", a part whose property reads "Yes" is skipped.
        If sActualVar = _SkipParPropValue Then
            g_Logging.WriteLog(4, "skip: " & sActualVar)
            Return True
        Else
            Return False
        End If
    End Function
End Module
