' Drives property and variable publishing for a document and holds the state shared by the other
' modules. GetToolConfiguration must run first: it stores the options, sets global flags and hands
' the options to each calculation module. SetPropertiesAndVariablesDoc then dispatches on document
' type to physical, sheet metal, assembly or draft calculations. When something changed, it
' records the geometric version in the custom property __PAP_Phys_Version, publishes user
' variables and finally shows the property dialog or applies property mapping. A lock set by an
' active draft suppresses calculations in other part and assembly documents, and Log_Helper
' provides the indent-aware logging used throughout.
Imports System.Math
Imports SolidEdgeAssembly_VALRETIA
Imports SolidEdgeConstant_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports SolidEdgeFramework_VALRETIA
Imports System.Windows.Forms
Imports System.IO
Imports VALRETIA.Framework.Config
Imports VALRETIA.SolidEdge.Basic

Module Tool_Commons
    Dim logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)


    Public Const MASS_VAR_NAME As String = "Mass"
    Public Const VOLUME_VAR_NAME As String = "Volume"
    Public Const SURFACE_VAR_NAME As String = "Surface_Area"

    Public Const CONF_THICKNESS_SYS_NAME As String = "MaterialThickness"
    Public Const CONF_BENDRADIUS_SYS_NAME As String = "BendRadius"
    Public Const CONF_FLAT_X_VAR_SYS_NAME As String = "Flat_Pattern_Model_CutSizeX"
    Public Const CONF_FLAT_Y_VAR_SYS_NAME As String = "Flat_Pattern_Model_CutSizeY"

    ''' <summary>
    ''' Logger shared by every module; its indent counter, module name and level are global state,
    ''' so nested IndentLog/UnindentLog calls must stay paired.
    ''' </summary>
    Public g_Logging As Log_Helper
    Public g_SEApp As SolidEdgeFramework_VALRETIA.Application

    ''' <summary>
    ''' Set from the options in GetToolConfiguration; passed as the units flag to
    ''' SetSplitUnitProperties unless a case forces Solid Edge units.
    ''' </summary>
    Public g_UseSolidEdgeUnits As Boolean
    Public g_SplitValues As Boolean

    ''' <summary>
    ''' DoDialog and DoPropMapping gate the final step of SetPropertiesAndVariablesDoc together with
    ''' the matching option flags. The dialog path takes precedence, so mapping runs only when the
    ''' dialog path is not enabled.
    ''' </summary>
    Public DoDialog As Boolean
    Public DoPropMapping As Boolean

    ''' <summary>
    ''' Both flags are cleared by GetToolConfiguration. SetPropertiesAndVariablesDoc clears
    ''' ShowDialogBeforeDocSave each time it shows the dialog but leaves ShowDialogAfterDocOpen as
    ''' it is.
    ''' </summary>
    Public ShowDialogAfterDocOpen As Boolean
    Public ShowDialogBeforeDocSave As Boolean

    ''' <summary>
    ''' When True, property mapping overwrites the author even if one is already set;
    ''' GetToolConfiguration resets it to False.
    ''' </summary>
    Public IsFirstSave As Boolean

    Public LastFilename As String

    ''' <summary>
    ''' Keyed by the lowercased full file name, which is how GetMaterialName looks entries up.
    ''' </summary>
    Public DocumentChanges As New Dictionary(Of String, DocumentChangeInfo)

    Dim _ProgOptions As MyProgramOptions
    ''' <summary>
    ''' While set, part and sheet-metal documents are calculated only if they are the active
    ''' document, and assemblies not at all; m_LockedFilename holds the full name of the document
    ''' that set the lock.
    ''' </summary>
    Dim m_LockSubstructureCalculation As Boolean
    Dim m_LockedFilename As String

    ''' <summary>
    ''' Works on the application's active document; returns False when that is not a
    ''' SolidEdgeDocument, otherwise the result of SetPropertiesAndVariablesDoc.
    ''' </summary>
    Public Function SetPropertiesAndVariables(ByVal oApp As SolidEdgeFramework_VALRETIA.Application, ByVal ForceRecalculation As Boolean) As Boolean
        Dim oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument

        oDoc = TryCast(oApp.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If oDoc IsNot Nothing Then
            Return SetPropertiesAndVariablesDoc(oDoc, ForceRecalculation)
        End If

        Return False
    End Function

    ''' <summary>
    ''' A negative nDecPlaces means no rounding. Math.Round rounds half to even by default, so
    ''' CalcRound(2.5, 0) gives 2 and CalcRound(3.14159, 2) gives 3.14, while CalcRound(3.14159, -1)
    ''' returns 3.14159.
    ''' </summary>
    Public Function CalcRound(ByVal Value As Double, ByRef nDecPlaces As Integer) As Double

        If nDecPlaces < 0 Then

            Return Value

        Else

            Return Math.Round(Value, nDecPlaces)

        End If

    End Function

    ''' <summary>
    ''' Log level, the dialog flags and IsFirstSave are reset whatever the license result. On a
    ''' license error nothing else is configured, and the lock and unit flags keep their previous
    ''' values.
    ''' </summary>
    Public Sub GetToolConfiguration(ByVal MyOptions As MyProgramOptions, ByVal LicenseErr As String)

        _ProgOptions = MyOptions
        g_Logging.LoggingLevelMax = _ProgOptions.GlobalConfigMain.LoggingLevel
        IsFirstSave = False
        ShowDialogAfterDocOpen = False
        ShowDialogBeforeDocSave = False
        If LicenseErr = "" Then

            g_Logging.WriteLog("CONF", 0, 0, "Config file " & _ProgOptions.GlobalFilename)
            If _ProgOptions.HasGlobalPrefs Then
                g_Logging.WriteLog("CONF", 0, 0, "File found")
            Else
                g_Logging.WriteLog("CONF", 0, 0, "File not found")
            End If
            g_Logging.WriteLog("CONF", 0, 0, "Max. log level: " & _ProgOptions.GlobalConfigMain.LoggingLevel)

            ' A fresh configuration always starts without a substructure lock.
            m_LockSubstructureCalculation = False

            g_SplitValues = _ProgOptions.GlobalConfigMain.SplitNumberAndUnit
            g_UseSolidEdgeUnits = _ProgOptions.GlobalConfigMain.UseSolidEdgeUnits
            g_Logging.WriteLog("CONF", 0, 0, "SE units: " & g_UseSolidEdgeUnits & ", Split values: " & g_SplitValues)
            g_Logging.WriteLog("CONF", 0, 0, "Enable calculation in read only documents: " & _ProgOptions.GlobalConfigMain.EnableCalculationInReadOnlyDocument)

            ' Every calculation module receives the same options object; SplitValueProperties is
            ' initialised last, after all modules.
            SE_Physikalisch.GetConfiguration(_ProgOptions)
            SE_SheetMetal.GetConfiguration(_ProgOptions)
            SE_Asm.GetConfiguration(_ProgOptions)
            SE_Draft.GetConfiguration(_ProgOptions)

            SE_Additional_Vars.GetConfiguration(_ProgOptions)

            SE_AskProperties.GetConfiguration(_ProgOptions)
            SE_PropMapping.GetConfiguration(_ProgOptions)

            SplitValueProperties.InitConfiguration(_ProgOptions)

        Else
            g_Logging.WriteLog("AdvPropPubl", 0, 0, "Error: " & LicenseErr)
        End If

    End Sub

    ''' <summary>
    ''' The typed overloads only cast to SolidEdgeDocument and forward, so any document type can be
    ''' passed without a cast at the call site.
    ''' </summary>
    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgePart_VALRETIA.PartDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As variable
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function

    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgePart_VALRETIA.SheetMetalDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As variable
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function

    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgeAssembly_VALRETIA.AssemblyDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As variable
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function

    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgeDraft_VALRETIA.DraftDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As variable
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing document, a missing element or an empty VariableRealName.
    ''' Otherwise it creates the variable under VariableName with the element's UnitType, passing an
    ''' empty publish name when publishing is disabled. DoCreate is handed through unchanged.
    ''' </summary>
    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As variable

        Dim UName, VName As String

        If oDoc Is Nothing Then Return Nothing
        If Vsplit Is Nothing Then Return Nothing
        If Vsplit.VariableRealName = "" Then Return Nothing

        UName = Vsplit.VariableName
        VName = Vsplit.VariablePublishName
        If Vsplit.VariablePublishEnabled = False Then VName = ""

        'create variable

        Return VALRETIA.SolidEdge.Model.SEVariables.CreateVariable(oDoc, UName, Vsplit.UnitType, VName, Comment, DoCreate)

    End Function


    ''' <summary>
    ''' Returns the current material name for part and sheet-metal documents only, with three
    ''' outcomes. It returns the name when it is non-empty and not one of the configured
    ''' MaterialEmptyTexts. It returns an empty string when no real name is set but DocumentChanges
    ''' marks the material as deleted for this file. It returns Nothing otherwise, including for
    ''' other document types and when any call throws.
    ''' </summary>
    Public Function GetMaterialName(seDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, GConfig As MyProgramOptions) As String
        Dim mat As SolidEdgeFramework_VALRETIA.MatTable
        Dim MatName As String = Nothing
        Dim tempMat As String = Nothing
        Try
            If seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Then
                mat = seDocument.Application.GetMaterialTable
                mat.GetCurrentMaterialName(seDocument, tempMat)

                If Not String.IsNullOrEmpty(tempMat) AndAlso Not GConfig.GlobalConfigExtended.MaterialEmptyTexts.Contains(tempMat) Then
                    MatName = tempMat
                Else
                    Dim docChange As DocumentChangeInfo = Nothing
                    If DocumentChanges.TryGetValue(seDocument.FullName.ToLower, docChange) Then
                        If docChange.MaterialDeleted Then
                            MatName = ""
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return MatName
    End Function

    ''' <summary>
    ''' Remembers the full name of the locking document; a second call replaces the earlier name, so
    ''' only the latest locking document can unlock.
    ''' </summary>
    Public Sub LockSubstructureCalculation(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        g_Logging.IndentLog()
        m_LockSubstructureCalculation = True
        m_LockedFilename = oDoc.FullName

        g_Logging.WriteLog("APP ", 2, "Lock calculation of sub parts: " & oDoc.FullName)
        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Clears the lock only when it is held by this same document, compared by exact full name; a
    ''' call from any other document leaves it in place.
    ''' </summary>
    Public Sub UnlockSubstructureCalculation(ByRef oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If oDoc Is Nothing Then Exit Sub
        g_Logging.IndentLog()
        If m_LockSubstructureCalculation And m_LockedFilename = oDoc.FullName Then
            m_LockSubstructureCalculation = False
            m_LockedFilename = ""
            g_Logging.WriteLog("APP ", 2, "Unlock calculation of sub parts: " & oDoc.FullName)
        End If
        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Returns False only when a read-only document is skipped, otherwise True whatever the
    ''' calculations report. A read-only document is still processed when the options enable
    ''' calculation in read-only documents or ForceRecalculation is set.
    ''' </summary>
    Public Function SetPropertiesAndVariablesDoc(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal ForceRecalculation As Boolean) As Boolean
        Dim result As Boolean = True

        Dim ChangeFlat As Boolean = False
        Dim ChangeSM As Boolean = False
        Dim oApp As SolidEdgeFramework_VALRETIA.Application

        g_Logging.IndentLog() 'Indent + 1


        If Not _ProgOptions.GlobalConfigMain.EnableCalculationInReadOnlyDocument And
            oDoc.ReadOnly And Not ForceRecalculation Then
            result = False
            g_Logging.WriteLog("APP ", 0, "Document is read only, no calculations: " & oDoc.Name)

        Else

            g_Logging.WriteLog("APP ", 0, "Begin Set Properties for " & oDoc.FullName)
            oApp = oDoc.Application

            'prüfe Dokumenttyp
            Select Case oDoc.Type

                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument, SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument
                    ' While the lock is held, only the active document is calculated; other part
                    ' documents are skipped.
                    If IsCurrentDocument(oDoc) Or Not m_LockSubstructureCalculation Then

                        Dim ThisPart As PartDocument = oDoc

                        If _ProgOptions.GlobalConfigMain.EnablePhysical Then
                            g_Logging.WriteLog("APP ", 2, "Calculate Part Physical: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable").ToString)

                            SetStatusBar(oApp, 1, oDoc.Name)
                            ' ChangeFlat from the physical step is passed into
                            ' SetSheetMetalAttributes, so the physical step must run first.
                            ChangeFlat = SE_Physikalisch.SetPartPhysicalAttributes(ThisPart, ForceRecalculation)

                        End If

                        If _ProgOptions.GlobalConfigMain.EnableSheetMetal Then
                            g_Logging.WriteLog("APP ", 2, "Calculate SheetMetal Properties in Part: " & oDoc.Name)

                            SetStatusBar(oApp, 3, oDoc.Name)
                            ChangeSM = SE_SheetMetal.SetSheetMetalAttributes(oDoc, ChangeFlat)

                        End If

                        ' The stored GeometricVersion is what IsDocumentGeoChanged later compares
                        ' against to detect a geometry change.
                        If ChangeFlat Or ChangeSM Then
                            g_Logging.WriteLog(3, "New Geo.Version: " & ThisPart.GeometricVersion)
                            SEProperties.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(ThisPart.GeometricVersion))
                        End If

                    Else
                        g_Logging.WriteLog("APP ", 2, "No Calculation in ASM: " & oDoc.Name)

                    End If

                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument, SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument
                    If IsCurrentDocument(oDoc) Or Not m_LockSubstructureCalculation Then
                        Dim SMp As SolidEdgePart_VALRETIA.SheetMetalDocument
                        SMp = oDoc

                        If _ProgOptions.GlobalConfigMain.EnablePhysical Then
                            g_Logging.WriteLog("APP ", 2, "Calculate SheetMetal Physical: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable").ToString)

                            SetStatusBar(oApp, 2, oDoc.Name)

                            ChangeFlat = SE_Physikalisch.SetPartPhysicalAttributes(SMp, ForceRecalculation)

                        End If

                        'update SheetMetal properties
                        If _ProgOptions.GlobalConfigMain.EnableSheetMetal Then
                            g_Logging.WriteLog("APP ", 2, "Calculate SheetMetal Properties: " & oDoc.Name)

                            SetStatusBar(oApp, 3, oDoc.Name)
                            ChangeSM = SE_SheetMetal.SetSheetMetalAttributes(oDoc, ChangeFlat)

                        End If

                        'set new version, if flatpattern changed
                        If ChangeFlat Or ChangeSM Then
                            g_Logging.WriteLog(3, "New Geo.Version: " & SMp.GeometricVersion)
                            SEProperties.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(SMp.GeometricVersion))
                        End If

                    Else
                        g_Logging.WriteLog("APP ", 2, "No Calculation in ASM: " & oDoc.Name)

                    End If


                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igAssemblyDocument, SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncAssemblyDocument
                    ' Assemblies ignore whether they are the active document: any held lock stops
                    ' their calculation.
                    If Not m_LockSubstructureCalculation Then
                        Dim ASM As AssemblyDocument
                        ASM = oDoc

                        If _ProgOptions.GlobalConfigMain.EnableAssembly Then
                            g_Logging.WriteLog("APP ", 2, "Calculate Asm Properties: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable").ToString)

                            SetStatusBar(oApp, 4, oDoc.Name)
                            ChangeSM = SE_Asm.SetAsmPhysicalAttributes(ASM, ForceRecalculation)

                            If ChangeSM Then
                                g_Logging.WriteLog(3, "New Geo.Version: " & ASM.GeometricVersion)
                                SEProperties.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(ASM.GeometricVersion))
                            End If

                        End If

                    Else
                        g_Logging.WriteLog("APP ", 2, "No Calculation in ASM: " & oDoc.Name)

                    End If


                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument
                    'Problem: Im aktiven Dokument soll nichts berechnet, aber im Draft Material aktualisiert werden.
                    'See also: Event NewDocument, Event Main (SetProp activ document), und Event Open Document.

                    If IsCurrentDocument(oDoc) Then
                        'lock Substructuren, da Dft direkt nachläuft, damit kann nachfolgend dann der SetPartStatus gewählt werden
                        LockSubstructureCalculation(oDoc)

                    End If

                    ' Draft variables are set regardless of the lock, which affects only part and
                    ' assembly documents processed afterwards.
                    If _ProgOptions.GlobalConfigMain.EnableDraft Then

                        Dim ThisDraft As SolidEdgeDraft_VALRETIA.DraftDocument
                        ThisDraft = oDoc

                        g_Logging.WriteLog("APP ", 2, "Calculate Draft Properties: " & oDoc.Name)
                        SE_Draft.SetDraftVariables(ThisDraft)

                    End If

            End Select

            'setze Mapped Properties
            g_Logging.WriteLog("APP ", 2, "Set User Properties: " & oDoc.Name)
            ' User variables are published for every document type, even when the type-specific
            ' calculation was skipped by the lock.
            SE_Additional_Vars.SetUserProperties(oDoc)

            ' Dialog and mapping are exclusive: with the dialog enabled and DoDialog True, mapping
            ' is skipped even when the dialog is not shown for this document.
            If _ProgOptions.GlobalConfigMain.EnableDialog And DoDialog Then
                If IsCurrentDocument(oDoc) Or _
                    ShowDialogAfterDocOpen Or _
                    ShowDialogBeforeDocSave Then

                    g_Logging.WriteLog("APP ", 2, "ShowDialog: " & oDoc.Name)
                    ShowDialogBeforeDocSave = False

                    SE_AskProperties.ShowPropertyDialog(oDoc)
                End If

            Else
                If _ProgOptions.GlobalConfigMain.EnablePropertyMapping And DoPropMapping Then
                    g_Logging.WriteLog("APP ", 2, "PropertyMapping: " & oDoc.Name)

                    'MapModification
                    Dim TempValue = ""
                    Dim OldAutor As String = SEProperties.GetDocPropertyByID(oDoc, SEProperties.eFileProperties.Author, TempValue)
                    ' An empty author counts as unset, so mapping fills it by passing the login
                    ' name from GetUserName to GetUserByName.
                    If IsFirstSave Or (OldAutor = "") Then
                        Dim NewName As String = GetUserName()
                        Dim NewAutor As String = _ProgOptions.GlobalConfigExtended.GetUserByName(NewName)
                        g_Logging.WriteLog("MAP ", 2, String.Format("Change Autor: {0} ({1}) ", NewAutor, NewName))
                        SEProperties.SetDocPropertyByID(oDoc, SEProperties.eFileProperties.Author, NewAutor)
                    Else
                        g_Logging.WriteLog("MAP ", 2, String.Format("No Author change"))
                    End If

                    SE_PropMapping.SetMappedProperties(oDoc)

                End If

            End If

            g_Logging.WriteLog("APP ", 2, "End Set User Properties: " & oDoc.Name)

            ' Clears the status bar text once all steps are done.
            SetStatusBar(oApp, 0, "")

            g_Logging.WriteLog("APP ", 0, "End Set Properties")

        End If

        oApp = Nothing


        g_Logging.UnindentLog() ' Indent - 1

        Return result
    End Function

    Public Function GetUserName() As String

        Dim Result As String = "??"

        '''Applies to Win7 or better

        Dim iden = System.Security.Principal.WindowsIdentity.GetCurrent()
        Dim NameCol() As String = iden.Name.Split("\")

        If NameCol.Length = 2 Then
            Result = NameCol(1)
        Else
            Result = NameCol(0)
        End If


        Return Result

    End Function

    ''' <summary>
    ''' Compares full names lowercased, so paths differing only in case count as the same document.
    ''' </summary>
    Public Function IsCurrentDocument(ByVal thisDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As Boolean
        Dim Filename As String
        Dim ActiveFilename As String
        Filename = thisDocument.FullName.ToLower
        ActiveFilename = DirectCast(thisDocument.Application.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument).FullName.ToLower

        Return Filename = ActiveFilename
    End Function


    ''' <summary>
    ''' Compares the stored __PAP_Phys_Version with the document's current GeometricVersion as text.
    ''' Only part, sheet-metal and assembly types read a version; for any other type CurrVersion
    ''' stays 0, so the result is True unless the stored value is "0". Example: stored "41" and
    ''' current 42 give True. Any exception leaves the result False.
    ''' </summary>
    Public Function IsDocumentGeoChanged(ByVal thisDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As Boolean
        Dim Result As Boolean

        g_Logging.IndentLog()
        ' Sets LoggingModule persistently, so later WriteLog calls without a module name keep it.
        g_Logging.LoggingModule = "APP "
        Try
            Dim PriorVersion As String = SEProperties.GetDocCustomProperty(thisDocument, "__PAP_Phys_Version")
            Dim CurrVersion As Integer = 0

            Select Case thisDocument.Type
                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument
                    CurrVersion = TryCast(thisDocument, PartDocument).GeometricVersion
                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument
                    CurrVersion = TryCast(thisDocument, SheetMetalDocument).GeometricVersion
                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igAssemblyDocument
                    CurrVersion = TryCast(thisDocument, AssemblyDocument).GeometricVersion
            End Select

            Result = Not PriorVersion = CStr(CurrVersion)
            If Result Then
                g_Logging.WriteLog("APP ", 2, thisDocument.Name & " Geometry changed, " & PriorVersion & "-->" & CStr(CurrVersion))
            Else
                g_Logging.WriteLog("APP ", 2, thisDocument.Name & " Geometry not changed")
            End If

        Catch ex As Exception

        End Try
        g_Logging.UnindentLog()


        Return Result
    End Function

    ''' <summary>
    ''' Writes into status bar part 1, switching to it if needed, and afterwards restores the
    ''' previous part when that was greater than 0. Codes 0 to 4 select the text, with 0 clearing
    ''' it; other codes leave the text unchanged.
    ''' </summary>
    Public Sub SetStatusBar(ByVal oApp As SolidEdgeFramework_VALRETIA.Application, ThisFunction As Integer, ByVal Filename As String)
        Dim OldActiveStatusBarPart As Integer

        OldActiveStatusBarPart = 0

        OldActiveStatusBarPart = oApp.ActiveStatusBarPart

        If OldActiveStatusBarPart <> 1 Then
            oApp.ActiveStatusBarPart = 1
        End If

        Select Case ThisFunction

            Case 0 : oApp.StatusBar = ""
            Case 1 : oApp.StatusBar = "Berechne Physikalische Eigenschaften PAR: " & Filename
            Case 2 : oApp.StatusBar = "Berechne Physikalische Eigenschaften PSM: " & Filename
            Case 3 : oApp.StatusBar = "Berechne SheetMetal Eigenschaften: " & Filename
            Case 4 : oApp.StatusBar = "Berechne Physikalische Eigenschaften ASM: " & Filename

        End Select

        If OldActiveStatusBarPart > 0 Then oApp.ActiveStatusBarPart = OldActiveStatusBarPart


    End Sub


End Module

''' <summary>
''' Per-file material state kept in DocumentChanges; GetMaterialName reads MaterialDeleted to tell a
''' removed material apart from one never set.
''' </summary>
Class DocumentChangeInfo
    Public Sub New(ByVal matName As String)
        Me.MaterialName = ""
        Me.MaterialName = matName
    End Sub

    Public Property MaterialDeleted As Boolean
    Public Property MaterialName As String
End Class

''' <summary>
''' Wraps a log4net logger with a sticky module name, level and indent. Overloads that omit the
''' module or level reuse the values of the previous call, so a message inherits whatever any caller
''' set last.
''' </summary>
Class Log_Helper

    Private _logger As log4net.ILog
    Private _Indent As Integer = 0
    Private _Level As Integer = 0


    Public Sub New(ByVal logger As log4net.ILog)
        _logger = logger

    End Sub
    Public Property LoggingModule As String
    ''' <summary>
    ''' Messages with a level above this are dropped; level 0 is always written.
    ''' </summary>
    Public Property LoggingLevelMax As Integer = 10

    Public Property LoggingFilename As String

    ''' <summary>
    ''' Resets module, level and indent counter before writing the separator and the message at
    ''' level 0, so a new log section starts clean.
    ''' </summary>
    Public Sub StartLog(ByVal message As String)
        LoggingModule = ""
        _Indent = 0
        _Level = 0
        _logger.Info("===================================")
        Me.WriteLog(message)
    End Sub


    Public Sub KillLog()

    End Sub

    ''' <summary>
    ''' The Indent argument sets the counter but does not push it to VALRETIAIndentConverter.
    ''' Passing 0 here also resets nesting built up by IndentLog.
    ''' </summary>
    Public Sub WriteLog(ByVal ModName As String, ByVal Level As Integer, ByVal Indent As Integer, ByVal Message As String)
        LoggingModule = ModName
        _Level = Level
        _Indent = Indent
        WriteLog(Message)
    End Sub

    Public Sub WriteLog(ByVal ModName As String, ByVal Level As Integer, ByVal Message As String)
        LoggingModule = ModName
        _Level = Level
        Me.WriteLog(Message)
    End Sub

    Public Sub WriteLog(ByVal Level As Integer, ByVal Message As String)
        _Level = Level
        Me.WriteLog(Message)
    End Sub

    ''' <summary>
    ''' Routes by the current _Level. Level 0 goes to Info regardless of LoggingLevelMax; any other
    ''' level up to LoggingLevelMax goes to Debug when at most 1, otherwise to Trace; above the
    ''' maximum nothing is written. Example with LoggingLevelMax 2: level 4 is dropped, level 2 goes
    ''' to Trace and level 1 to Debug.
    ''' </summary>
    Public Sub WriteLog(ByVal Message As String)

        Select Case _Level

            Case 0
                _logger.InfoFormat("({0}[{1}]) {2}", LoggingModule, _Level, Message)

            Case Is <= LoggingLevelMax
                Select Case _Level


                    Case Is <= 1
                        _logger.DebugFormat("({0}[{1}]) {2}", LoggingModule, _Level, Message)

                    Case Else
                        ' ILog has no Trace method, so the underlying logger is called with the
                        ' Trace level directly.
                        _logger.Logger.Log(MethodInfo.GetCurrentMethod().DeclaringType, log4net.Core.Level.Trace, String.Format("({0}[{1}]) {2}", LoggingModule, _Level, Message), Nothing)
                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Raises the counter and pushes it to the shared indent converter used in log output; each
    ''' call must be paired with UnindentLog.
    ''' </summary>
    Public Sub IndentLog()
        _Indent += 1
        VALRETIA.Framework.IO.VALRETIAIndentConverter.Indent = CUInt(_Indent)
    End Sub

    ''' <summary>
    ''' Never goes below 0; at 0 the converter is not updated, so an unmatched call has no effect.
    ''' </summary>
    Public Sub UnindentLog()
        If _Indent > 0 Then
            _Indent -= 1
            VALRETIA.Framework.IO.VALRETIAIndentConverter.Indent = CUInt(_Indent)
        Else
            _Indent = 0
        End If
    End Sub

End Class
