' Publishes sheet-metal measurements of a Solid Edge document in two forms: as document variables,
' and as separate value and unit properties. GetConfiguration must run first. It fills the
' module-level VarSplitElement descriptors and formulas from the global configuration, and later
' calls read them from there. SetSheetMetalAttributes uses the body counts to decide whether a
' folded or flat model is present. It then reads flat size, bend count, longest bend and outline
' length through GetSheetMetalPropsFromFlat, the matching GetSheetMetalProps overload and
' GetFlatProps. It also reads thickness and bend radius from existing variables and writes every
' enabled variable, formula and property. COM objects obtained along the way are released with
' ReleaseCOM.
Option Strict Off
Option Explicit On

Imports SolidEdgePart_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports VALRETIA
Imports VALRETIA.Base
Imports VALRETIA.Element
Imports VALRETIA.SolidEdge.Model
Imports VALRETIATool

Module SE_SheetMetal

    ''' <summary>
    ''' Configuration handed to GetConfiguration; SetSheetMetalAttributes later reads the
    ''' flat-dimension switch from it.
    ''' </summary>
    Dim _GConfig As MyProgramOptions
    ''' <summary>
    ''' Localized tool name, used as the caption of the message boxes shown by this module.
    ''' </summary>
    Dim _LocalToolName As String

    ''' <summary>
    ''' One descriptor per published quantity, holding the variable name, the property names for
    ''' value and unit, and the unit type. They stay empty until GetConfiguration fills them. Their
    ''' VariableEnabled and PropertyEnabled flags gate every publish step in
    ''' SetSheetMetalAttributes.
    ''' </summary>
    Private _ThicknessPublish As New VarSplitElement
    Private _BendRadiusPublish As New VarSplitElement
    Private _FlatXPropertyPublish As New VarSplitElement
    Private _FlatYPropertyPublish As New VarSplitElement
    Private _BendsPublish As New VarSplitElement
    Private _MaxBendLengthPublish As New VarSplitElement
    Private _CutLengthPublish As New VarSplitElement
    ''' <summary>
    ''' Formula copied into the cut velocity variable only when that variable has no formula yet.
    ''' </summary>
    Private _CutVelocityFormula As String
    Private _CutVelocityPublish As New VarSplitElement
    ''' <summary>
    ''' Formula copied into the cut time variable only when that variable has no formula yet.
    ''' </summary>
    Private _CutTimeFormula As String
    Private _CutTimePublish As New VarSplitElement

    ''' <summary>
    ''' True only when both the flat X and the flat Y properties are enabled. It is computed in
    ''' GetConfiguration, and when it is set it forces the flat pattern to be read.
    ''' </summary>
    Private mbSplitFlatPropEnabled As Boolean

    ''' <summary>
    ''' Copies names and unit types from the global model configuration into the descriptors, then
    ''' logs the result when sheet metal is enabled. It must be called before
    ''' SetSheetMetalAttributes, which has no other source for these settings.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)

        Dim iMsg As Integer
        Dim gv As ToolGlobalPropertiesModel
        _GConfig = MyConfig

        gv = _GConfig.GlobalConfigModel

        _LocalToolName = MyNls.GetNLString("VALRETIATool.ToolName", iMsg)

        ' --- Thickness Settings
        With gv
            ' Thickness and bend radius use fixed variable names, and SetSheetMetalAttributes
            ' tests for them by the same literal names, so changing one here means changing both
            ' places. Only their property names come from the configuration.
            _ThicknessPublish.VariableName = "MaterialThickness"
            _ThicknessPublish.VariablePublishName = .ThicknessPropertyName
            _ThicknessPublish.UnitType = UnitTypeConstants.igDistanceUnit
            _ThicknessPublish.PropValName = .ThicknessPropertyNumberName
            _ThicknessPublish.PropUOMName = .ThicknessPropertyUnitName

            _BendRadiusPublish.VariableName = "BendRadius"
            _BendRadiusPublish.VariablePublishName = .BendRadiusPropertyName
            _BendRadiusPublish.UnitType = UnitTypeConstants.igDistanceUnit
            _BendRadiusPublish.PropValName = .BendRadiusPropertyNumberName
            _BendRadiusPublish.PropUOMName = .BendRadiusPropertyUnitName
        End With

        With gv
            ' The flat X/Y descriptors are filled only when flat-dimension publishing is switched
            ' on; otherwise they keep whatever they held before.
            If .EnableSheetMetalPublishFlatDimension Then
                _FlatXPropertyPublish.VariableName = .FlatXPropertyName
                _FlatXPropertyPublish.PropValName = .FlatXPropertyNumberName
                _FlatXPropertyPublish.UnitType = UnitTypeConstants.igDistanceUnit

                _FlatYPropertyPublish.VariableName = .FlatYPropertyName
                _FlatYPropertyPublish.PropValName = .FlatYPropertyNumberName
                _FlatYPropertyPublish.UnitType = UnitTypeConstants.igDistanceUnit
            End If
        End With
        ' Split Values
        mbSplitFlatPropEnabled = _FlatXPropertyPublish.PropertyEnabled And _FlatYPropertyPublish.PropertyEnabled

        _BendsPublish.VariableName = gv.BendsVariableName
        _BendsPublish.VariablePublishName = gv.BendsPropertyName
        _BendsPublish.UnitType = UnitTypeConstants.igNoneUnit
        _BendsPublish.PropValName = gv.BendsPropertyNumberName

        _MaxBendLengthPublish.VariableName = gv.MaxBendLengthVariableName
        _MaxBendLengthPublish.VariablePublishName = gv.MaxBendLengthPropertyName
        _MaxBendLengthPublish.UnitType = UnitTypeConstants.igDistanceUnit
        _MaxBendLengthPublish.PropValName = gv.MaxBendLengthPropertyNumberName
        _MaxBendLengthPublish.PropUOMName = gv.MaxBendLengthPropertyUnitName

        _CutLengthPublish.VariableName = gv.CutLengthVariableName
        _CutLengthPublish.VariablePublishName = gv.CutLengthPropertyName
        _CutLengthPublish.UnitType = UnitTypeConstants.igDistanceUnit
        _CutLengthPublish.PropValName = gv.CutLengthPropertyNumberName
        _CutLengthPublish.PropUOMName = gv.CutLengthPropertyUnitName

        _CutVelocityFormula = gv.CutVelocityFormula
        _CutVelocityPublish.VariableName = gv.CutVelocityVariableName
        _CutVelocityPublish.VariablePublishName = gv.CutVelocityPropertyName
        ' Cut velocity carries the switch-length unit type and cut time the time unit type, unlike
        ' the distance unit of the length entries, so the unit passed on with their split
        ' properties differs.
        _CutVelocityPublish.UnitType = UnitTypeConstants.igSwitchLengthUnit
        _CutVelocityPublish.PropValName = gv.CutVelocityPropertyNumberName
        _CutVelocityPublish.PropUOMName = gv.CutVelocityPropertyUnitName

        _CutTimeFormula = gv.CutTimeFormula
        _CutTimePublish.VariableName = gv.CutTimeVariableName
        _CutTimePublish.VariablePublishName = gv.CutTimePropertyName
        _CutTimePublish.UnitType = UnitTypeConstants.igTimeUnit
        _CutTimePublish.PropValName = gv.CutTimePropertyNumberName
        _CutTimePublish.PropUOMName = gv.CutTimePropertyUnitName

        ' Logging only. The descriptors above are filled whether sheet metal is on or off.
        If _GConfig.GlobalConfigMain.EnableSheetMetal Then
            g_Logging.WriteLog("CONF", 0, 0, "::Sheet Metal:: ON")

            g_Logging.WriteLog("CONF", 0, 0, "Thickness Unit: " + gv.ThicknessUnit)
            g_Logging.WriteLog("CONF", 0, 0, "Thickness      : " + _ThicknessPublish.ToString)
            g_Logging.WriteLog("CONF", 0, 0, "Bend Radius    : " + _BendRadiusPublish.ToString)
            If _FlatXPropertyPublish.PropertyEnabled Or _FlatYPropertyPublish.PropertyEnabled Then
                g_Logging.WriteLog("CONF", 0, 0, "Flat max x dim : " + _FlatXPropertyPublish.ToString)
                g_Logging.WriteLog("CONF", 0, 0, "Flat max y dim : " + _FlatYPropertyPublish.ToString)
            Else
                g_Logging.WriteLog("CONF", 0, 0, "Flat Dimensions not published")
            End If
            g_Logging.WriteLog("CONF", 0, 0, "Numb. of bends : " + _BendsPublish.ToString)
            g_Logging.WriteLog("CONF", 0, 0, "Max bend length: " + _MaxBendLengthPublish.ToString)
            g_Logging.WriteLog("CONF", 0, 0, "Cut length     : " + _CutLengthPublish.ToString)
            g_Logging.WriteLog("CONF", 0, 0, "Cut velocity   : " + _CutVelocityPublish.ToString)
            g_Logging.WriteLog("CONF", 0, 0, "Cut velocity formula : " + _CutVelocityFormula)
            g_Logging.WriteLog("CONF", 0, 0, "Cut time       : " + _CutTimePublish.ToString)
            g_Logging.WriteLog("CONF", 0, 0, "Cut time formula : " + _CutTimeFormula)
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Sheet Metal:: OFF")
        End If
        gv = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when any publish branch ran for the document, even if no stored value actually
    ''' changed. When neither ForceRecalculation nor a geometry change asks for work, it returns
    ''' False without touching the document.
    ''' </summary>
    Public Function SetSheetMetalAttributes(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal ForceRecalculation As Boolean) As Boolean
        'Return of the result view as true if the doc is changed
        'The call comes from document, processing or event!
        Dim bVarChanged As Boolean
        Dim bModelChanged As Boolean
        Dim iMsg As Integer
        Dim bGetFlatMetricCalled As Boolean

        Dim myUOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure = Nothing
        Dim myVar As SolidEdgeFramework_VALRETIA.variable = Nothing
        Dim myDimension As SolidEdgeFrameworkSupport_VALRETIA.Dimension = Nothing
        Dim dThickness, dBendRadius As Double
        Dim nFrameType As Integer
        Dim dCutX, dCutY, dMaxBendLength As Double
        Dim nBendCount As Integer
        Dim dCutLength As Double

        ' Set only when the cut length variable was obtained; the cut time variable and property
        ' depend on it.
        Dim mbCutLengthEnabled As Boolean = False
        ' Set only when the cut velocity variable was obtained and its formula handled; cut time
        ' needs this too.
        Dim m_bGetCutVelFormula_Called As Boolean = False

        ' Each IndentLog in this function is matched by an UnindentLog on the same path, so the
        ' log depth returns to where it started.
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PSM "
        bVarChanged = False
        Dim bDocGeoChanged = IsDocumentGeoChanged(oDoc)
        If ForceRecalculation Or bDocGeoChanged Then

            Dim lFoldedCount As Integer
            Dim lPartCount As Integer
            Dim lFlatCount As Integer
            Dim lConstrCount As Integer
            Dim bDesignModelActive As Boolean
            ' IsMultiBody fills the part, folded, construction and flat body counts and the
            ' design-model-active flag through its ByRef arguments. The branches below rely on these
            ' values, not only on the returned flag.
            Dim hasSheetmetal = Multibody.IsMultiBody(oDoc, lPartCount, lFoldedCount, lConstrCount, lFlatCount, bDesignModelActive)
            Dim bGetSheetMetalProps As Boolean

            ' When sheet-metal bodies are present, exactly one folded body is required. Several
            ' folded bodies show a modal error and skip all flat values. With zero folded bodies
            ' the call continues silently without them.
            If hasSheetmetal Then
                If lFoldedCount = 1 Then
                    g_Logging.WriteLog("PSM ", 2, "Begin SheetMetal properties: " & oDoc.Name)
                    bModelChanged = True
                    bGetSheetMetalProps = True
                Else
                    If lFoldedCount > 0 Then
                        g_Logging.WriteLog("PAR ", 0, "More than one Sheet Model, no flat calculation: " & oDoc.Name)
                        ' Modal error naming the document. bModelChanged stays False, so no flat
                        ' values are read or published.
                        MsgBox(MyNls.GetNLString("Messages.MsgPSMMultiBody", iMsg) & ControlChars.NewLine & oDoc.Name, MsgBoxStyle.Question Or MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, _LocalToolName)
                    End If
                    bModelChanged = False
                End If
            Else
                ' bDesignModelActive is a copy from the ini
                If bDesignModelActive Then
                    ' A folded body enables thickness, bend and formula publishing. A flat body
                    ' alone allows only the flat-derived values, such as cut length and flat size.
                    ' bModelChanged becomes True even when both counts are zero.
                    If lFoldedCount > 0 Then
                        g_Logging.WriteLog("PSM ", 2, "Begin SheetMetal properties: " & oDoc.Name)
                        bGetSheetMetalProps = True
                    ElseIf lFlatCount > 0 Then
                        g_Logging.WriteLog("PAR ", 2, "Begin Flattened properties: " & oDoc.Name)
                        bGetSheetMetalProps = False
                    End If
                    bModelChanged = True
                Else
                    g_Logging.WriteLog("PAR ", 2, "Design Model not active, no flat calculation: " & oDoc.Name)
                    bModelChanged = False
                End If
            End If

            ' From here bModelChanged means that the flat pattern was read, not just that work may
            ' go on. The flat is read only when a listed consumer is enabled. Each later publish
            ' step that tests bModelChanged is paired with a flag from that list, so the values it
            ' uses have always gone through GetSheetMetalPropsFromFlat.
            If bModelChanged Then
                g_Logging.WriteLog("PSM ", 2, "Begin SheetMetal properties: " & oDoc.Name)
                If _BendsPublish.VariableEnabled Or _BendsPublish.PropertyEnabled Or _CutLengthPublish.VariableEnabled Or _CutLengthPublish.PropertyEnabled Or _MaxBendLengthPublish.VariableEnabled Or _MaxBendLengthPublish.PropertyEnabled Or mbSplitFlatPropEnabled Then
                    bModelChanged = GetSheetMetalPropsFromFlat(oDoc, dCutX, dCutY, nBendCount, dCutLength, dMaxBendLength)
                End If

            End If
            ' Show imported values first
            g_Logging.WriteLog(3, "FlatExists:      " & bModelChanged.ToString)
            If bModelChanged Then
                g_Logging.WriteLog(2, "Flat Dim X/Y:    " & dCutX.ToString & "/" & dCutY.ToString)
                g_Logging.WriteLog(2, "Bend Count:      " & nBendCount.ToString)
                g_Logging.WriteLog(2, "Cut Length:      " & dCutLength.ToString)
                g_Logging.WriteLog(2, "Max Bend Length: " & dMaxBendLength.ToString)
            Else
                g_Logging.WriteLog(0, "No Values for Bend Count, Cut Length, Max Bend Length")
            End If

            ' Thickness and bend radius are only read here, never created. The empty Catch leaves
            ' any value not yet read at 0.
            If bGetSheetMetalProps Then
                g_Logging.IndentLog() 'between begin and end

                g_Logging.WriteLog(4, "Use existing variables ")

                Try
                    ' If a variable is returned, it supplies the value and is released at once; if
                    ' none is returned, dThickness stays 0.
                    myVar = ToolCreateVariable(oDoc, _ThicknessPublish, "", False)
                    If myVar IsNot Nothing Then dThickness = myVar.Value : ReleaseCOM(myVar)
                    ' ----------------------------------------------
                    ' This is the data comes from Root Part
                    ' variable must be published by the user
                    ' ----------------------------------------------
                    If _ThicknessPublish.VariableEnabled And SEVariables.bTestVariableExists(oDoc, "MaterialThickness") Then
                        ' Counts as a change only if the variable is enabled and a variable with
                        ' the literal name exists in the document.
                        bVarChanged = True
                        g_Logging.WriteLog(4, String.Format("Variable: {0}: {1}={2}  ", oDoc.Name, _ThicknessPublish.VariableName, dThickness.ToString))
                    End If

                    myVar = ToolCreateVariable(oDoc, _BendRadiusPublish, "", False)
                    If myVar IsNot Nothing Then dBendRadius = myVar.Value : ReleaseCOM(myVar)

                    If _BendRadiusPublish.VariableEnabled And SEVariables.bTestVariableExists(oDoc, "BendRadius") Then
                        bVarChanged = True
                        g_Logging.WriteLog(4, String.Format("Variable: {0}: {1}={2}  ", oDoc.Name, _BendRadiusPublish.VariableName, dBendRadius.ToString))
                    End If

                Catch ex As System.Exception
                End Try
                g_Logging.UnindentLog()

                g_Logging.WriteLog(3, "existing Variables ")
                g_Logging.WriteLog(2, "Thickness:     " & dThickness.ToString)
                g_Logging.WriteLog(2, "Bend Radius:   " & dBendRadius.ToString)

            End If

            g_Logging.IndentLog()
            g_Logging.WriteLog(3, "Save calculated variables ")

            ' Bends and maximum bend length depend only on bGetSheetMetalProps. They are written
            ' with whatever GetSheetMetalPropsFromFlat left, which is 0 after a failed flat read
            ' because that function zeroes its outputs first.
            If _BendsPublish.VariableEnabled And bGetSheetMetalProps Then
                g_Logging.WriteLog("PSM ", 4, "Variable: " & oDoc.Name & " Bends: " & nBendCount.ToString)
                bVarChanged = True
                myVar = ToolCreateVariable(oDoc, _BendsPublish, "VALRETIA AdvPropPublisher, published this variable", True)
                If myVar IsNot Nothing Then
                    ' Assigns only when the value differs, so an unchanged value is not rewritten.
                    If myVar.Value <> nBendCount Then myVar.Value = nBendCount
                End If
                ReleaseCOM(myVar)
            End If
            If _MaxBendLengthPublish.VariableEnabled And bGetSheetMetalProps Then
                g_Logging.WriteLog("PSM ", 4, "Variable: " & oDoc.Name & " Max bend length: " & dMaxBendLength.ToString)
                bVarChanged = True
                myVar = ToolCreateVariable(oDoc, _MaxBendLengthPublish, "VALRETIA AdvPropPublisher, published this variable", True)
                If myVar IsNot Nothing Then
                    If myVar.Value <> dMaxBendLength Then myVar.Value = dMaxBendLength
                End If
                ReleaseCOM(myVar)
            End If
            ' Cut length needs only a successful flat read, so a document with just a flat body
            ' can still publish it.
            If _CutLengthPublish.VariableEnabled And bModelChanged Then
                g_Logging.WriteLog("PSM ", 4, "Variable: " & oDoc.Name & " Cut length: " & dCutLength.ToString)
                bVarChanged = True
                myVar = ToolCreateVariable(oDoc, _CutLengthPublish, "VALRETIA AdvPropPublisher, published this variable", True)
                If myVar IsNot Nothing Then
                    ' Marks cut length as available for the cut time step below.
                    mbCutLengthEnabled = True
                    If myVar.Value <> dCutLength Then myVar.Value = dCutLength
                End If
                ReleaseCOM(myVar)
            End If

            If bGetSheetMetalProps Then
                g_Logging.WriteLog(3, "Get variables with formula ")
                If _CutVelocityPublish.VariableEnabled Then
                    g_Logging.WriteLog(4, "Variable: " & oDoc.Name & " Cut Velocity Formula: " & _CutVelocityFormula)
                    bVarChanged = True
                    myVar = ToolCreateVariable(oDoc, _CutVelocityPublish, "VALRETIA AdvPropPublisher, published this variable", True)
                    If myVar IsNot Nothing Then
                        Try
                            Dim s As String = ""
                            m_bGetCutVelFormula_Called = True
                            ' An existing formula is kept, so edits made in the document survive;
                            ' only an empty formula receives the configured one. GetValue runs
                            ' inside the Try, so a failure reading the new formula's value also
                            ' lands in the Catch.
                            If myVar.Formula = "" Then
                                myVar.Formula = _CutVelocityFormula
                                myVar.GetValue(s)
                            End If
                        Catch ex As System.Exception
                            ' Tells the user which formula was rejected, then falls back to the
                            ' constant formula 1.0 so the variable still has a value.
                            MsgBox("Fehler in der Formel für " & myVar.Name & " : " & _CutVelocityFormula)
                            myVar.Formula = "1.0"
                        End Try
                    End If
                    ReleaseCOM(myVar)
                    myVar = Nothing
                End If
                ' Cut time is set up only when both the cut length and the cut velocity variables
                ' were obtained in this call.
                If _CutTimePublish.VariableEnabled And m_bGetCutVelFormula_Called And mbCutLengthEnabled Then
                    bVarChanged = True
                    g_Logging.WriteLog(4, "Variable: " & oDoc.Name & " Cut Time Formula: " & _CutTimeFormula)

                    myVar = ToolCreateVariable(oDoc, _CutTimePublish, "VALRETIA AdvPropPublisher, published this variable", True)
                    If myVar IsNot Nothing Then
                        Try
                            ' As with cut velocity, an existing formula wins. Here a failure only
                            ' shows a message and leaves the formula unchanged.
                            If myVar.Formula = "" Then
                                myVar.Formula = _CutTimeFormula
                            End If
                        Catch ex As System.Exception
                            MsgBox("Fehler in der Formel für " & myVar.Name & " : " & _CutTimeFormula)
                        End Try
                    End If
                    ReleaseCOM(myVar)
                End If
            End If

            g_Logging.UnindentLog()

            ' Split publishing writes each quantity as separate value and unit properties. All of
            ' them share the document units read once into myUOM and released at the end of this
            ' block.
            If g_SplitValues Then
                g_Logging.IndentLog()
                g_Logging.WriteLog("PSM ", 3, "Save Splits to properties")
                myUOM = oDoc.UnitsOfMeasure
                If _ThicknessPublish.PropertyEnabled And bGetSheetMetalProps Then
                    bVarChanged = True
                    ' Thickness and bend radius pass 1 as the last argument. The other quantities
                    ' pass nFrameType, which is never assigned in this function and so stays 0.
                    SplitValueProperties.SetSplitUnitProperties(_ThicknessPublish, dThickness, oDoc, myUOM, g_UseSolidEdgeUnits, 1)
                End If

                If _BendRadiusPublish.PropertyEnabled And bGetSheetMetalProps Then
                    SplitValueProperties.SetSplitUnitProperties(_BendRadiusPublish, dBendRadius, oDoc, myUOM, g_UseSolidEdgeUnits, 1)
                End If

                ' With flat dimensions switched off or an unread flat, the X/Y properties are
                ' removed instead of keeping old values.
                If mbSplitFlatPropEnabled Then
                    bVarChanged = True
                    If _GConfig.GlobalConfigModel.EnableSheetMetalPublishFlatDimension And bModelChanged Then
                        SplitValueProperties.SetSplitUnitProperties(_FlatXPropertyPublish, dCutX, oDoc, myUOM, g_UseSolidEdgeUnits, nFrameType)
                        SplitValueProperties.SetSplitUnitProperties(_FlatYPropertyPublish, dCutY, oDoc, myUOM, g_UseSolidEdgeUnits, nFrameType)
                    Else
                        SplitValueProperties.RemoveSplitProperties(_FlatXPropertyPublish, oDoc)
                        SplitValueProperties.RemoveSplitProperties(_FlatYPropertyPublish, oDoc)
                    End If
                End If

                If _BendsPublish.PropertyEnabled And bGetSheetMetalProps Then
                    bVarChanged = True
                    SplitValueProperties.SetSplitUnitProperties(_BendsPublish, nBendCount, oDoc, myUOM, g_UseSolidEdgeUnits, nFrameType)
                End If

                If _MaxBendLengthPublish.PropertyEnabled And bGetSheetMetalProps Then
                    bVarChanged = True
                    SplitValueProperties.SetSplitUnitProperties(_MaxBendLengthPublish, dMaxBendLength, oDoc, myUOM, g_UseSolidEdgeUnits, nFrameType)
                End If

                If _CutLengthPublish.PropertyEnabled And bModelChanged Then
                    bVarChanged = True
                    SplitValueProperties.SetSplitUnitProperties(_CutLengthPublish, dCutLength, oDoc, myUOM, g_UseSolidEdgeUnits, nFrameType)
                End If

                If _CutVelocityPublish.PropertyEnabled And m_bGetCutVelFormula_Called And bGetSheetMetalProps Then
                    bVarChanged = True
                    Try
                        ' Publishes the value the document computed from the formula, fetched back
                        ' by its real name. If that lookup or the publishing fails, the split
                        ' properties are removed.
                        myVar = CType(oDoc.Variables.Translate(_CutVelocityPublish.VariableRealName), SolidEdgeFramework_VALRETIA.variable)
                        g_Logging.WriteLog(2, "Cut Velocity: " & myVar.Value.ToString)
                        SplitValueProperties.SetSplitUnitProperties(_CutVelocityPublish, myVar.Value, oDoc, myUOM, g_UseSolidEdgeUnits, nFrameType)
                    Catch ex As System.Exception
                        SplitValueProperties.RemoveSplitProperties(_CutVelocityPublish, oDoc)
                    End Try
                End If

                ' Cut time is published only under the same conditions that allowed its variable
                ' to be set up above.
                If _CutTimePublish.PropertyEnabled And mbCutLengthEnabled And m_bGetCutVelFormula_Called And bGetSheetMetalProps Then
                    bVarChanged = True
                    Try
                        myVar = CType(oDoc.Variables.Translate(_CutTimePublish.VariableRealName), SolidEdgeFramework_VALRETIA.variable)
                        g_Logging.WriteLog(2, "Cut Time: " & myVar.Value.ToString)
                        SplitValueProperties.SetSplitUnitProperties(_CutTimePublish, myVar.Value, oDoc, myUOM, g_UseSolidEdgeUnits, nFrameType)
                    Catch ex As System.Exception
                        SplitValueProperties.RemoveSplitProperties(_CutTimePublish, oDoc)
                    End Try
                End If
                g_Logging.WriteLog("PSM ", 3, "End Save Splits to properties")

                g_Logging.UnindentLog()
                ReleaseCOM(myUOM)
            End If

            ' Releases the last variable fetched, which is the cut velocity or cut time variable
            ' from the split block when those ran.
            ReleaseCOM(myVar)
            ReleaseCOM(myDimension)

            g_Logging.WriteLog("PSM ", 2, "End SheetMetal properties")
        Else
            g_Logging.WriteLog("PSM ", 3, "SheetMetal no changes: " & oDoc.Name)
        End If
        g_Logging.UnindentLog()

        SetSheetMetalAttributes = bVarChanged
    End Function


    ''' <summary>
    ''' Zeroes every output first, so each early exit leaves defined 0 values. It then finds the
    ''' flat pattern model and hands over to the GetSheetMetalProps overload that matches the
    ''' document type. It returns False for a missing document or flat model. For a type other than
    ''' part or sheet metal it also returns False, because the function then ends without a Return.
    ''' </summary>
    Private Function GetSheetMetalPropsFromFlat(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByRef CutX As Double, ByRef CutY As Double, ByRef BendCount As Integer, ByRef CutLength As Double, ByRef MaxBendLength As Double) As Boolean

        CutX = 0.0#
        CutY = 0.0#
        MaxBendLength = 0.0#
        CutLength = 0.0#
        BendCount = 0

        If oDoc Is Nothing Then
            Return False
        End If

        Dim oModel As SolidEdgePart_VALRETIA.FlatPatternModel = Multibody.GetSheetMeltalFlatModel(oDoc)
        If oModel Is Nothing Then
            Return False
        End If

        ' Ordinary and synchronous part documents go to the PartDocument overload. TryCast yields
        ' Nothing for a non-matching object, and that overload checks for Nothing.
        If oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or
            oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Then
            Return GetSheetMetalProps(TryCast(oDoc, SolidEdgePart_VALRETIA.PartDocument), oModel, CutX, CutY, BendCount, CutLength, MaxBendLength)

        ElseIf oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or
            oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
            Return GetSheetMetalProps(TryCast(oDoc, SolidEdgePart_VALRETIA.SheetMetalDocument), oModel, CutX, CutY, BendCount, CutLength, MaxBendLength)
        End If
        End Function

    ''' <summary>
    ''' Needs at least one model and a readable bend table; the table's count is the reference that
    ''' GetFlatProps compares against the flat pattern. Any error reading the table returns False,
    ''' and Finally releases the table on every path.
    ''' </summary>
    Private Function GetSheetMetalProps(ByRef oDoc As SolidEdgePart_VALRETIA.PartDocument, ByVal FlatModel As SolidEdgePart_VALRETIA.FlatPatternModel, ByRef CutX As Double, ByRef CutY As Double, ByRef BendCount As Integer, ByRef CutLength As Double, ByRef MaxBendLength As Double) As Boolean
        Dim nFrameType As Integer
        Dim bHasNativeBend As Boolean = False

        If oDoc Is Nothing Then
            Return False
        End If

        If oDoc.Models.Count = 0 Then
            g_Logging.WriteLog("PAR ", 2, "No Model found")
            Return False
        End If

        Dim oBendTable As SolidEdgePart_VALRETIA.BendTable = Nothing
        Try
            oBendTable = oDoc.BendTable
            BendCount = oBendTable.BendCount
        Catch ex As System.Exception
            g_Logging.WriteLog("PSM ", 0, "No Bend Table found, bend count from flat pattern might be to high")
            Return False
        Finally
            ReleaseCOM(oBendTable)
        End Try

        If FlatModel Is Nothing Then
            g_Logging.WriteLog("PAR ", 2, "No Flat Pattern Model found")
            ' Return Nothing in a Boolean function yields False.
            Return Nothing
        End If
        Return GetFlatProps(FlatModel, CutX, CutY, BendCount, CutLength, MaxBendLength)

        End Function

    ''' <summary>
    ''' Same steps as the PartDocument overload, applied to ordinary and synchronous sheet-metal
    ''' documents.
    ''' </summary>
    Private Function GetSheetMetalProps(ByRef oDoc As SolidEdgePart_VALRETIA.SheetMetalDocument, ByVal FlatModel As SolidEdgePart_VALRETIA.FlatPatternModel, ByRef CutX As Double, ByRef CutY As Double, ByRef BendCount As Integer, ByRef CutLength As Double, ByRef MaxBendLength As Double) As Boolean
        Dim nFrameType As Integer
        Dim bHasNativeBend As Boolean = False

        If oDoc.Models.Count = 0 Then
            g_Logging.WriteLog("PSM ", 2, "No Model found")
            Return False
        End If

        Dim oBendTable As SolidEdgePart_VALRETIA.BendTable = Nothing
        Try
            oBendTable = oDoc.BendTable
            BendCount = oBendTable.BendCount
        Catch ex As System.Exception
            g_Logging.WriteLog("PSM ", 0, "No Bend Table found, bend count from flat pattern might be to high")
            Return False
        Finally
            ReleaseCOM(oBendTable)
        End Try

        If FlatModel Is Nothing Then
            g_Logging.WriteLog("PAR ", 2, "No Flat Pattern Model found")
            Return Nothing
        End If
        Return GetFlatProps(FlatModel, CutX, CutY, BendCount, CutLength, MaxBendLength)

    End Function

    ''' <summary>
    ''' Reads the flat pattern: cut size first, then the planar faces whose normal is along Z, then
    ''' their edges split into bend and outline lists. nBendCount comes in from the bend table and
    ''' can only be lowered here. It returns False when no such face or no outline edge is found, or
    ''' when any call throws.
    ''' </summary>
    Private Function GetFlatProps(ByVal oModel As SolidEdgePart_VALRETIA.FlatPatternModel, ByRef CutX As Double, ByRef CutY As Double, ByRef nBendCount As Integer, ByRef dCutLength As Double, ByRef dMaxBendLength As Double) As Boolean

        Dim iMsg As Integer
        Dim myfaces As New List(Of Face)
        Dim cutEdges As New List(Of Edge)
        Dim bendEdges As New List(Of Edge)
        Dim bFlatRead As Boolean = True

        dMaxBendLength = 0.0
        dCutLength = 0.0
        Try
            ' Update runs first so the size and edges read below reflect the current model.
            oModel.Update()

            ' GetCutSize fills CutX and CutY directly through the ByRef arguments.
            oModel.GetCutSize(CutX, CutY)

            'For Sheet Metal
            'Get front normal faces, outline edges and bend lines
            myfaces = SE_GeoHelper.GetPlanarFacesWithZNormal(TryCast(oModel.Body, SolidEdgeGeometry_VALRETIA.Body))
            If myfaces.Count = 0 Then
                Return False
            End If

            SE_GeoHelper.GetFoldAndOutlineEdges(myfaces, bendEdges, cutEdges)
            If cutEdges.Count = 0 Then
                Return False
            End If

            ' The code counts two bend edges per bend. The test uses real division but the new
            ' count uses integer division. Example: 7 edges give 3.5, which is below a table count
            ' of 4, so the user is warned and nBendCount becomes 3.
            If bendEdges.Count / 2 < nBendCount Then
                g_Logging.WriteLog("PSM ", 0, "Bend count from flat pattern " & (bendEdges.Count / 2) & " is less than from bend table " & nBendCount)
                MsgBox(MyNls.GetNLString("Messages.MsgPSMWrongBendCount", iMsg, (bendEdges.Count \ 2).ToString, nBendCount.ToString), MsgBoxStyle.Question Or MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, _LocalToolName)
                nBendCount = bendEdges.Count \ 2
            End If

            ' The longest bend edge becomes the maximum bend length, and all outline edges summed
            ' give the cut length.
            dMaxBendLength = SE_GeoHelper.GetMaximalLength(bendEdges)
            dCutLength = SE_GeoHelper.GetTotalLength(cutEdges)
        Catch ex As System.Exception
            ' A failed update or geometry query leaves the values unread.
            bFlatRead = False
        End Try

        ' Releases every face and edge gathered, after success and after a caught exception alike.
        For Each prop As Face In myfaces
            ReleaseCOM(prop) : prop = Nothing
        Next

        For Each prop As Edge In cutEdges
            ReleaseCOM(prop) : prop = Nothing
        Next

        For Each prop As Edge In bendEdges
            ReleaseCOM(prop) : prop = Nothing
        Next
        Return bFlatRead

    End Function

End Module
 
