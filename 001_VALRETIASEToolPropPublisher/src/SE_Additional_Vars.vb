' Publishes configured document variables and dimensions as custom document properties.
' GetConfiguration stores the program options in the module field GConfig and logs the configured
' variable list. SetUserProperties later walks that list for one document. For each variable that
' exists, it reads the value and unit type and hands both to
' SplitValueProperties.SetSplitUnitProperties; for each variable that no longer exists, it removes
' the value and unit properties. GetConfiguration must run before SetUserProperties, which
' dereferences GConfig.
Imports SolidEdgeConstant_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports VALRETIA.SolidEdge.Basic
Imports System.Runtime.InteropServices
Imports SolidEdgeFramework_VALRETIA
Imports VALRETIA.SolidEdge.Model

Module SE_Additional_Vars

    ''' <summary>
    ''' Options captured by GetConfiguration and read by SetUserProperties; Nothing until
    ''' GetConfiguration has been called.
    ''' </summary>
    Dim GConfig As MyProgramOptions

    'Benutzer definierte Dokumenteigenschaften

    Public Const CONF_USER_NAME As String = "UserVarOption"

#Region "Config"

    ''' <summary>
    ''' Stores the options and only logs the variable list. Whether SetUserProperties does any work
    ''' depends on the list count, not on EnableVariables, which is only reported here. The
    ''' four-argument WriteLog calls pass indent 0, which resets the logger's nesting counter.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        GConfig = MyConfig

        With GConfig.GlobalConfigExtended

            If GConfig.GlobalConfigMain.EnableVariables Then
                g_Logging.WriteLog("CONF", 0, 0, "::Variable Publishing:: ON")
                g_Logging.WriteLog("CONF", 0, 0, "Publish " & .UserVariableSplit.Count & " variables")

                For Each ex In .UserVariableSplit
                    If ex.Valid Then
                        g_Logging.WriteLog("CONF", 0, 0, ex.ToString)
                    Else
                        g_Logging.WriteLog("CONF", 0, 0, "Error in: " & ex.ToString & ", " & ex.ErrorMessage)
                    End If
                Next
            Else
                g_Logging.WriteLog("CONF", 0, 0, "::Variable Publishing:: OFF")
            End If

        End With

    End Sub

#End Region
    ''' <summary>
    ''' Runs once per document from SetPropertiesAndVariablesDoc for every document type. Each
    ''' configured entry is looked up by VariableRealName. An existing variable yields a value
    ''' written through SetSplitUnitProperties; a missing one has its published properties deleted.
    ''' With an empty list the method returns before any COM object is fetched.
    ''' </summary>
    Public Sub SetUserProperties(ByRef oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        'wandle angezeigte Benutzerdefinierten Um
        'übertrage Variablen in die Benutzer definierten Dokumenteigenschaften

        'Bei Draft wird Alles über "Parts Materials" gelöst, 
        '   d.h. hier wird nur auf die Draft Ebene agiert.

        'Set Variables

        Dim mUoM As UnitsOfMeasure = Nothing
        Dim mVars As Variables = Nothing
        Dim SEVariable As Object = Nothing
        Dim Value As Double
        Dim i, nType As Integer

        If GConfig.GlobalConfigExtended.UserVariableSplit.Count = 0 Then
            Exit Sub
        End If

        ' Paired with UnindentLog at the end; the early exit above happens before indenting, so
        ' the counter stays balanced.
        g_Logging.IndentLog()

        'Set user variables
        g_Logging.WriteLog("UVAR", 2, "Begin SetUserVariables")

        For i = 0 To (GConfig.GlobalConfigExtended.UserVariableSplit.Count - 1)

            ' The Variables collection and, further down, UnitsOfMeasure are fetched on first need
            ' and reused for every later entry, then released once after the loop.
            If mVars Is Nothing Then
                mVars = TryCast(oDoc.Variables, Variables)
            End If

            Dim CurrentElem As VarSplitElement = GConfig.GlobalConfigExtended.UserVariableSplit(i)

            'sei grundsätzlich vorsichtig, um das Document nicht "ungewollt" zu verändern. 
            '   Mit Translate wird eine Variable dem Document hinzugefügt. 
            '   Das bewirkt, dass das Dokument als verändert markiert wird.
            '   d.h. beim speichern wird Geometrie verändert.

            If SEVariables.bTestVariableExists(oDoc, CurrentElem.VariableRealName) Then

                g_Logging.WriteLog("UVAR", 4, "SetUserVariable: " & CurrentElem.VariableRealName)

                'Rechengröße
                SEVariable = mVars.Translate(CurrentElem.VariableRealName)
                If mUoM Is Nothing Then
                    mUoM = oDoc.UnitsOfMeasure
                End If

                If SEVariable IsNot Nothing Then
                    ' The COM type decides how the object is read: the case marked as dimensions
                    ' is handled as a Dimension, everything else as a Variable.
                    Select Case GetSEObjectCOMType(SEVariable)

                        Case 488188096 'Dimensionen
                            Dim ThisDim As SolidEdgeFrameworkSupport_VALRETIA.Dimension = TryCast(SEVariable, SolidEdgeFrameworkSupport_VALRETIA.Dimension)
                            Value = ThisDim.Value

                            ThisDim.Expose = False


                            ' Angular dimensions always publish in Solid Edge units: a shallow
                            ' copy with UnitType 2 is passed with the units flag True, so the
                            ' shared configured element keeps its own UnitType.
                            If ThisDim.DimensionType = SolidEdgeFrameworkSupport_VALRETIA.DimTypeConstants.igDimTypeAngular Or _
                               ThisDim.DimensionType = SolidEdgeFrameworkSupport_VALRETIA.DimTypeConstants.igDimTypeArcAngle Or _
                               ThisDim.DimensionType = SolidEdgeFrameworkSupport_VALRETIA.DimTypeConstants.igDimTypeAngularCoordinate Then
                                g_Logging.WriteLog("UVAR", 4, "Angular dimension, use SE units " & CurrentElem.VariableRealName)

                                Dim AngularVarElem = GConfig.GlobalConfigExtended.UserVariableSplit.Item(i).ShallowCopy
                                AngularVarElem.UnitType = 2
                                SplitValueProperties.SetSplitUnitProperties(AngularVarElem, Value, oDoc, mUoM, True, 0)
                            Else
                                ' Non-angular dimensions pass the configured element itself and
                                ' follow the global g_UseSolidEdgeUnits setting.
                                nType = 1
                                SplitValueProperties.SetSplitUnitProperties(GConfig.GlobalConfigExtended.UserVariableSplit.Item(i), Value, oDoc, mUoM, g_UseSolidEdgeUnits, 0)
                            End If

                            ReleaseCOM(ThisDim)

                        Case Else
                            ' A copy is needed because GetVariableUOM overwrites UnitType with the
                            ' variable's own units type; writing into the configured element would
                            ' carry that type into every later document.
                            Dim SplitElem As VarSplitElement = GConfig.GlobalConfigExtended.UserVariableSplit.Item(i).ShallowCopy()
                            Dim ThisVar As SolidEdgeFramework_VALRETIA.variable = TryCast(SEVariable, SolidEdgeFramework_VALRETIA.variable)

                            ThisVar.Expose = False
                            Value = ThisVar.Value

                            ' Supported unit types follow the global unit setting; any other type
                            ' is published with the Solid Edge units flag forced to True.
                            If GetVariableUOM(SplitElem, ThisVar) Then

                                SplitValueProperties.SetSplitUnitProperties(SplitElem, Value, oDoc, mUoM, g_UseSolidEdgeUnits, 0)
                            Else
                                g_Logging.WriteLog("UVAR", 4, "Variable with unsupported unit, use SE Units: " & CurrentElem.VariableRealName)
                                SplitValueProperties.SetSplitUnitProperties(SplitElem, Value, oDoc, mUoM, True, 0)
                            End If

                            ReleaseCOM(ThisVar)

                    End Select
                End If

            Else
                'Does not exist
                g_Logging.WriteLog("UVAR", 4, "SetUserVariable: Not found " & CurrentElem.VariableRealName)
                ' Removing both the value and the unit property keeps a renamed or deleted
                ' variable from leaving stale published values behind.
                SEProperties.DeleteDocCustomProperty(oDoc, CurrentElem.PropValRealName)
                SEProperties.DeleteDocCustomProperty(oDoc, CurrentElem.PropUOMName)


            End If

            CurrentElem = Nothing
        Next

        ' Releases the shared COM references once, after all entries are processed.
        ReleaseCOM(mVars)
        ReleaseCOM(SEVariable)
        ReleaseCOM(mUoM)
        g_Logging.WriteLog("UVAR", 2, "End SetUserVariables")

        g_Logging.UnindentLog()


    End Sub

    ''' <summary>
    ''' Copies the variable's UnitsType into varElement in every case, which is why callers pass a
    ''' copy. Returns True only for linear distance, mass, time, surface, linear velocity, volume
    ''' and empty units. Example: a variable with surface units returns True; a type outside that
    ''' list returns False, and the caller then forces Solid Edge units.
    ''' </summary>
    Private Function GetVariableUOM(ByVal varElement As VarSplitElement, ByVal Var As variable) As Boolean
        Select Case Var.UnitsType
            Case seUnitOfMeasureTypeConstants.seLinearDistanceUnits, seUnitOfMeasureTypeConstants.seMassUnits, seUnitOfMeasureTypeConstants.seTimeUnits, seUnitOfMeasureTypeConstants.seSurfaceUnits,
                 seUnitOfMeasureTypeConstants.seLinearVelocityUnits, seUnitOfMeasureTypeConstants.seVolumeUnits, seUnitOfMeasureTypeConstants.seEmpty
                varElement.UnitType = Var.UnitsType
                Return True
            Case Else
                varElement.UnitType = Var.UnitsType
                Return False
        End Select
    End Function

End Module
