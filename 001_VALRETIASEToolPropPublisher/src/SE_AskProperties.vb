Option Explicit On
Option Strict On

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports VALRETIA.SolidEdge.Basic

Friend Module SE_AskProperties

   Private GConfig As MyProgramOptions
   Friend DialogData As tPropertyDialogData
   Friend PropFields As New List(Of PropertyField)
   Friend MatTablesStartIndex As Integer = 0
   Friend MatTablesCurrentIndex As Integer = 0
   Friend sOldMaterial As String
   Friend NewMatNotInTable As Boolean
   Friend sNewMaterial As String
   Friend ShowFavoriteMaterials As Boolean

   Private UserDialog As PropDialog

   Public Sub GetConfiguration(MyConfig As MyProgramOptions)
      Dim Index As Integer

      GConfig = MyConfig
      PropFields.Clear()

      With GConfig.GlobalConfigExtended
         ShowFavoriteMaterials = .ShowFavoriteMaterials
         If ShowFavoriteMaterials Then
            ' Table index 0 holds the MRU and favorite entries, so with favorites off the dialog
            ' starts at the first real library.
            MatTablesStartIndex = 0
         Else
            MatTablesStartIndex = 1
         End If
         MatTablesCurrentIndex = MatTablesStartIndex

         DialogData.nFieldWidth1 = .TitleWidth
         DialogData.nFieldWidth2 = .FieldWidth
         DialogData.StdColor = .FieldColorStd
         DialogData.MandColor = .FieldColorMandatory
         DialogData.sCustomer = .Customer

         Dim Standard As Boolean = True
         Dim PropField As PropertyField
         ' PropFields keeps the order of the configured fields. Entries whose name has no
         ' "collection|name" form are skipped.
         For Each DlgField As DialogField In .DialogFields
            PropField = New PropertyField
            PropField.SetPropertyName(DlgField.PropertyName, "|"c)
            If (PropField.PropName <> "") Then
               ' Standard is passed ByRef and SetOptions clears it at the first MATERIAL option,
               ' so only the first such field becomes the material field.
               PropField.SetOptions(DlgField.FieldOptions, ";"c, Standard)
               PropField.DisplayName = DlgField.PropertyTitle
               PropField.DefaultValue = DlgField.DefaultValue
               PropField.ValueRequired = DlgField.Mandatory
               PropField.FilenameConnect = DlgField.FilenameConnect
               PropFields.Add(PropField)
            End If
         Next
      End With
      If GConfig.GlobalConfigMain.EnableDialog Then
         g_Logging.WriteLog("CONF", 0, 0, "::User Dialog:: ON")
         g_Logging.WriteLog("CONF", 0, 0, "Customer: " & DialogData.sCustomer)
         g_Logging.WriteLog("CONF", 0, 0, "Width1: " & CStr(DialogData.nFieldWidth1) & ", Width2: " & CStr(DialogData.nFieldWidth2) & _
                   ", Std. Color: " & DialogData.StdColor & ", Mand.Color: " & DialogData.MandColor)
         g_Logging.WriteLog("CONF", 0, 0, "Flags: R= Value required, D= in Draft, A= in Assembly, F= copy from filename, M= Material")
         For Index = 0 To PropFields.Count - 1
            g_Logging.WriteLog("CONF", 0, 0, "FormField " & CStr(Index) & PropFields.Item(Index).ToString())
         Next
      Else
         g_Logging.WriteLog("CONF", 0, 0, "::User Dialog:: OFF")
      End If

   End Sub

#Region "Use the UserDialog"
   ''' <summary>
   ''' This functiozn starts showing the Proerty Page.
   ''' First the values for the fields from teh document are retrieved.
   ''' If the Document is a draft, it tries to get the same values from the connected parts.
   ''' Then the CAlculation of the mapped properties is started.
   ''' Then, if the UserDialog is set to be shown, it is shown, otherwise the properties
   ''' calculated and retrieved are written to teh Document.
   ''' </summary>
   ''' <param name="oDocument">Document to collect, calculate, show and save properties</param>
   Public Sub ShowPropertyDialog(ByRef oDocument As SolidEdgeDocument)
      Dim sDummy As String = ""

      g_Logging.IndentLog()
      g_Logging.LoggingModule = "AskP"
      g_Logging.WriteLog("AskP", 2, "Begin Show Property Dialog")

      'Fill things we have to fill for the case we have no drawing.
      DialogData.sCurrentFile = oDocument.FullName
      ' These values are filled before reading any properties, so they are present even when the
      ' document is not a drawing.
      DialogData.sCurrentUser = GetUserName()
      DialogData.bIsASM = (oDocument.Type = DocumentTypeConstants.igAssemblyDocument)
      DialogData.bIsDraft = (oDocument.Type = DocumentTypeConstants.igDraftDocument)

      DialogData.sFileAutorName = SEProperties.GetDocPropertyByID(oDocument, SEProperties.eFileProperties.Author, sDummy)
      DialogData.sCalculatedAutorName = GConfig.GlobalConfigExtended.GetUserByName(DialogData.sCurrentUser)

      ' PropFields lives at module level and is reused on every save, so model values from the
      ' previous document are cleared before reading.
      InitPropertiesIntern()
      ClearValuesFrom3DDocument()

      Try
         GetValuesFromDocument(oDocument)
         ' Model values are read after the draft's own values. DVModelValue is kept apart from the
         ' draft's property value.
         If (DialogData.bIsDraft) Then
            GetValuesFrom3DDocument(TryCast(oDocument, SolidEdgeDraft_VALRETIA.DraftDocument))
         End If

         ' The customer rule runs after the document values are read because it derives the
         ' position number from the file number just read.
         GetCustomValues(DialogData.sCustomer)
         CalculatePropertyMappings(oDocument)

         ' Author and material are written only when the dialog was shown. The other properties
         ' are saved in both cases.
         If UserDialogWished() Then
            'Need to Show Dialog, so create instance if not existing
            If UserDialog Is Nothing Then
               UserDialog = New PropDialog()
            End If

            g_Logging.WriteLog("AskP", 4, "Show Dialog")

            UserDialog.SEAppl = oDocument.Parent
            UserDialog.GConfigMain = GConfig.GlobalConfigMain
            UserDialog.GConfigExt = GConfig.GlobalConfigExtended
            UserDialog.ShowDialog()

            SaveFormSpecialValues(oDocument)

         Else
            g_Logging.WriteLog("AskP", 4, "NOT show Dialog")
         End If

         SavePropertiesToFile(oDocument)

      Catch ex As System.Runtime.InteropServices.COMException
         g_Logging.WriteLog(LOGTEXT_ERROR, ex.Message)
      Catch ex As Exception
         g_Logging.WriteLog(LOGTEXT_ERROR, ex.ToString())

      End Try

      g_Logging.WriteLog("AskP", 2, "End Show Property Dialog")
      g_Logging.UnindentLog()
   End Sub

   ''' <summary>
   ''' Applies only to the one hard-coded customer. Any other non-empty customer name does nothing.
   ''' </summary>
   Public Sub GetCustomValues(CustomerName As String)
      Dim Index As Integer
      Dim PosFilename As Integer = -1
      Dim PosPositionNo As Integer = -1
      Dim Filename As String
      Dim firstPoint As Integer
      Dim secondPoint As Integer

      ' If we have no customer, we do nothing
      If CustomerName = "" Then
         Exit Sub
      End If

      ' The last field with each name wins. An index stays -1 if that name is not configured.
      For Index = 0 To PropFields.Count - 1
         With PropFields.Item(Index)
            If CustomerName = "BRADAVEL" Then
               If .PropName = "PLMDokumentnummer" Then PosFilename = Index
               If .PropName = "Positionsnummer" Then PosPositionNo = Index
            End If
         End With
      Next Index

      If CustomerName = "BRADAVEL" Then
         ' Without both fields there is nothing to derive the position number from or to write it to
         If PosFilename < 0 Or PosPositionNo < 0 Then Exit Sub
         ' If it should be in a drawing but it is no drawing, we do nothing
         If (DialogData.bIsDraft And PropFields.Item(PosPositionNo).NoDft) Or (DialogData.bIsASM And PropFields.Item(PosPositionNo).NoAsm) Then
            Exit Sub
         End If
         g_Logging.WriteLog("AskP", 4, "Do Custom action: " & DialogData.sCustomer)
         Try
            Filename = SE_PropMapping.PropertiesIntern.ReadProperty(Nothing, PropFields.Item(PosFilename).PropCol, PropFields.Item(PosFilename).PropName).Value
            ' InStr is 1-based, so firstPoint and secondPoint are one more than the 0-based
            ' Substring indexes.
            firstPoint = InStr(1, Filename, ".")
            secondPoint = InStr(firstPoint + 1, Filename, ".")
            If firstPoint > 0 And secondPoint > 0 Then
               If Filename.Substring(0, firstPoint - 1) = "15" Then
                  ' We make a reset first to avoid problems by irregular input, e.g. 15.1.12.A with positionno 1.A (empty reset needed!)
                  SE_PropMapping.PropertiesIntern.SetPropertyValue(PropFields.Item(PosPositionNo).PropCol, PropFields.Item(PosPositionNo).PropName, "")
                  ' Example: "15.012.A" gives firstPoint 3 and secondPoint 7. Substring(3, 3) is
                  ' "012", which CInt turns into "12". A segment that is not numeric throws, and
                  ' the field keeps the empty reset value.
                  SE_PropMapping.PropertiesIntern.SetPropertyValue(PropFields.Item(PosPositionNo).PropCol, PropFields.Item(PosPositionNo).PropName, CInt(Filename.Substring(firstPoint, secondPoint - firstPoint - 1)).ToString())
               ElseIf Filename.Substring(0, firstPoint - 1) = "16" Then
                  SE_PropMapping.PropertiesIntern.SetPropertyValue(PropFields.Item(PosPositionNo).PropCol, PropFields.Item(PosPositionNo).PropName, "")
                  ' Example: "16.3.B" gives firstPoint 3 and secondPoint 5. Substring(0, 4) is
                  ' "16.3", so the prefix and the first segment are kept.
                  SE_PropMapping.PropertiesIntern.SetPropertyValue(PropFields.Item(PosPositionNo).PropCol, PropFields.Item(PosPositionNo).PropName, Filename.Substring(0, secondPoint - 1))
               End If
            End If
         Catch ex As System.Exception
         End Try

      End If
   End Sub

   ''' <summary>
   ''' This Subroutine clears the DV values so they will not show up in Dialog
   ''' when 3 Doesnt have an active DraftView.
   ''' </summary>
   ''' <remarks></remarks>
   Private Sub ClearValuesFrom3DDocument()
      ' The loop clears only DVModelValue. Other field state is refreshed by
      ' GetValuesFromDocument.
      For Index As Integer = 0 To PropFields.Count - 1
         PropFields(Index).DVModelValue = ""
      Next
   End Sub

   ''' <summary>
   ''' This Subroutine reads the Properties from the 3D model and puts into the dialog
   ''' when the draft portion has a DV. If not, the values will start blank.
   ''' </summary>
   ''' <param name="oDocument"></param>
   ''' <remarks></remarks>
   Private Sub GetValuesFrom3DDocument(ByRef oDocument As DraftDocument)
      Dim oModelLinks As ModelLinks
      Dim oModelLink As ModelLink
      Dim oMyDraft As DraftDocument
      Dim oModel As SolidEdgeDocument = Nothing
      oModelLinks = Nothing
      oModelLink = Nothing
      oMyDraft = Nothing

      Try
         oMyDraft = oDocument
         oModelLinks = oDocument.ModelLinks
         ' Only the first model link is used (the COM collection is 1-based). Any failure here
         ' leaves oModel as Nothing, which means no drawing view.
         oModelLink = oModelLinks.Item(1)
         oModel = TryCast(oModelLink.ModelDocument, SolidEdgeDocument)
      Catch ex As Exception
      End Try

      If Not oModel Is Nothing Then
         'there is a 3D Model with a drawing view !
         DialogData.HasDrawingView = True
         For Index As Integer = 0 To PropFields.Count - 1
            With PropFields(Index)
               If .IsMaterial Then
                  ' Material comes from the model's global parameter and not from a property, so
                  ' it matches what the part actually uses.
                  .DVModelValue = PartMaterialNameFromGlobal(oModel)
               Else
                  .DVModelValue = SEProperties.GetDocPropertyByName(oModel, .PropCol, .PropName)
               End If
            End With
         Next
      Else
         'No Drawing view on the active draft 
         DialogData.HasDrawingView = False
      End If
      g_Logging.WriteLog("AskP", 4, "Has a drawing view: " & DialogData.HasDrawingView.ToString())

      ' The COM references are released in the reverse order of acquisition.
      ReleaseCOM(oModel)
      ReleaseCOM(oModelLink)
      ReleaseCOM(oModelLinks)
      oMyDraft = Nothing
   End Sub

   ''' <summary>
   ''' This function gets the values to be displayed in the fields/comboboxes in the PropertyDialog
   ''' We have to take 2 aspects to have equivalent values:
   ''' - Take it from the custom section of the document or in the custom collection of a metaDataObject, or
   ''' - Take it from the filename itself, depending of the definitions of the filename in the form-knfiguration.
   ''' </summary>
   ''' <param name="oDocument">Document from which the Values have to de retrieved</param>
   ''' <remarks></remarks>
   Private Sub GetValuesFromDocument(ByRef oDocument As SolidEdgeDocument)
      Dim Value As String

      'Determine for what kind of a file it should stand for and fill the filename in, if wished
      DialogData.sNameFromFile = sGetStringFromFilename(oDocument)

      For Index As Integer = 0 To PropFields.Count - 1
         With PropFields(Index)
            ' Every field is re-enabled first, because PropFields keeps the state left by the
            ' previous document.
            .FieldEnabled = True

            If (DialogData.bIsASM And .NoAsm) Or (DialogData.bIsDraft And .NoDft) Then
               .FieldEnabled = False
            ElseIf Not (DialogData.bIsASM Or DialogData.bIsDraft) And .IsMaterial Then
               ' Only parts and sheet metal reach this branch, since material fields are always
               ' NoAsm and NoDft. sOldMaterial is the value SaveFormSpecialValues compares
               ' against.
               sOldMaterial = PartMaterialNameFromGlobal(oDocument)
               Value = SE_PropMapping.PropertiesIntern.ReadProperty(oDocument, .PropCol, .PropName).Value

            Else
               Value = SE_PropMapping.PropertiesIntern.ReadProperty(oDocument, .PropCol, .PropName).Value
               ' A filename-connected field is overwritten on the first save even if it already
               ' has a value. Later saves fill it only when empty.
               If .FilenameConnect And (Value = "" Or IsFirstSave) Then
                  SE_PropMapping.PropertiesIntern.SetPropertyValue(.PropCol, .PropName, DialogData.sNameFromFile)
               End If
            End If
         End With
      Next
   End Sub

   ''' <summary>
   ''' This procedure just sets the global parameter for teh material, so that the metadata doesn't need to parse the material table.
   ''' </summary>
   ''' <param name="oDoc">Document, e.g. Part, where the Material Global parameter should be set</param>
   ''' <param name="MatName">Name of the Materialto be set</param>
   ''' <remarks></remarks>
   Private Sub SetMaterialGlobalParam(ByVal oDoc As SolidEdgeDocument, ByVal MatName As String)
      Dim v As Object = Nothing

      If oDoc Is Nothing Then Exit Sub

      ' Other document types are ignored. Errors from the API are swallowed so a failed material
      ' set does not stop the save.
      If oDoc.Type = DocumentTypeConstants.igPartDocument Or oDoc.Type = DocumentTypeConstants.igSyncPartDocument Then
         Try : DirectCast(oDoc, PartDocument).SetGlobalParameter(PartGlobalConstants.igPartMaterial, MatName) : Catch ex As Exception : End Try

      ElseIf oDoc.Type = DocumentTypeConstants.igSheetMetalDocument Or oDoc.Type = DocumentTypeConstants.igSyncSheetMetalDocument Then
         Try : DirectCast(oDoc, SheetMetalDocument).SetGlobalParameter(SheetMetalGlobalConstants.igSheetPartMaterial, MatName) : Catch ex As Exception : End Try
      End If

   End Sub

   Private Function PartMaterialNameFromGlobal(ByVal oDoc As SolidEdgeDocument) As String
      Dim v As Object = ""

      If oDoc Is Nothing Then Return ""

      ' Assemblies, drafts and any other types return an empty string.
      If oDoc.Type = DocumentTypeConstants.igPartDocument Or oDoc.Type = DocumentTypeConstants.igSyncPartDocument Then
         Try
            DirectCast(oDoc, PartDocument).GetGlobalParameter(PartGlobalConstants.igPartMaterial, v)
            Return v.ToString()
         Catch ex As Exception
         End Try
         Return v.ToString()

      ElseIf oDoc.Type = DocumentTypeConstants.igSheetMetalDocument Or oDoc.Type = DocumentTypeConstants.igSyncSheetMetalDocument Then
         Try
            DirectCast(oDoc, SheetMetalDocument).GetGlobalParameter(SheetMetalGlobalConstants.igSheetPartMaterial, v)
         Catch ex As Exception
         End Try
         Return v.ToString()

      End If
      Return ""
   End Function

   ''' <summary>
   ''' This function writes the Author and the Material to the file
   ''' </summary>
   ''' <param name="oDocument"></param>
   ''' <remarks></remarks>
   Private Sub SaveFormSpecialValues(ByVal oDocument As SolidEdgeDocument)
      Dim MatTable As MatTable = Nothing

      'if it is the first save save also preset s_unserNAme at field author if not filled
      If (IsFirstSave) Or (DialogData.sFileAutorName = "") Then
         SEProperties.SetDocPropertyByID(oDocument, SEProperties.eFileProperties.Author, DialogData.sCalculatedAutorName)
      End If

      'Only if the value is difference!
      If (sNewMaterial <> sOldMaterial) Then
         Try
            'The new Material can be an User Material which wasn't saved yet in a table.
            If NewMatNotInTable Then
               SetMaterialGlobalParam(oDocument, sNewMaterial)
            Else
               MatTable = oDocument.Parent.GetMaterialTable()
               MatTable.ApplyMaterial(oDocument, sNewMaterial)
            End If
         Catch ex As Exception
            g_Logging.WriteLog("AskP", 1, "Error applying material " & sNewMaterial & ": " & ex.Message)
         End Try
      End If
      ReleaseCOM(MatTable)
      ' This is reset only after the dialog path has run, so the non-dialog path leaves it
      ' unchanged.
      IsFirstSave = False
   End Sub
#End Region

#Region "Help Functions"
   ''' <summary>
   ''' Finds a select Property in the intern DialogList and writes the index into the List into it.
   ''' </summary>
   ''' <param name="sPropColl">Collection in the Property definition</param>
   ''' <param name="sPropName">PropertyName</param>
   ''' <param name="MappingIndex">new Index of the maped entry</param>
   ''' <returns>Index</returns>
   ''' <remarks>Should we really do so?</remarks>
   Public Function SetPropDialogIndex(ByVal sPropColl As String, ByVal sPropName As String, ByVal MappingIndex As Integer) As Integer
      Dim Value As Integer = -1
      For Index2 As Integer = 0 To PropFields.Count - 1
         ' PropCol is stored lowercased by SetPropertyName, so the collection is compared against
         ' the lowered argument. The name is compared case-insensitively.
         If PropFields.Item(Index2).PropCol = sPropColl.ToLower And PropFields.Item(Index2).PropName.ToLower = sPropName.ToLower Then
            PropFields.Item(Index2).MapIndex = MappingIndex
            Value = Index2
            Exit For
         End If
      Next
      ' The return value is -1 when no field matches. Only the first match gets MappingIndex.
      Return Value
   End Function
#End Region
   ''------------------------------------------------------------------

#Region "Fill Value tables"
   Friend Function GetMaterialTables(oAppl As SolidEdgeFramework_VALRETIA.Application) As List(Of String)
      Dim TableList As New List(Of String)
      Dim TableCount As Integer
      Dim MatTable As MatTable = Nothing
      Dim FileList As Object = Nothing

      Try
         MatTable = oAppl.GetMaterialTable()
         MatTable.GetMaterialLibraryFileList(FileList, TableCount)
         ' Entry 0 is always the user/MRU label, which matches TablesIndex 0 in GetMaterialNames.
         ' Library names follow without path or extension.
         TableList.Add(MyNls.GetNLString("PropertyDialog.MatTableUser"))
         For Each FileName As Object In CType(FileList, Array)
            TableList.Add(IO.Path.GetFileNameWithoutExtension(FileName.ToString()))
         Next

         Return TableList
      Catch ex As Exception
         ' On failure the list holds whatever was added so far, and may be empty.
         Return TableList
      End Try
   End Function

   Friend Function GetMaterialNames(oAppl As SolidEdgeFramework_VALRETIA.Application, TableNames As List(Of String), TablesIndex As Integer) As List(Of String)
      Dim MaterialList As New List(Of String)
      Dim MatTable As MatTable
      Dim MaterialObjects As Object = Nothing

      Try
         g_Logging.WriteLog("DIAL", 3, "Get Materials")
         MatTable = oAppl.GetMaterialTable()
         ' An index above 0 selects a library by its name in TableNames. Index 0 lists MRU
         ' materials followed by favorites.
         If TablesIndex > 0 Then
            g_Logging.WriteLog("DIAL", 3, "Get all materials")
            MaterialList = GetAllMaterialNames(MatTable, TableNames(TablesIndex), MaterialList)
         Else
            g_Logging.WriteLog("DIAL", 3, "Get MRU materials")
            MaterialList = GetMRUMaterialNames(MatTable, MaterialList)
            g_Logging.WriteLog("DIAL", 3, "Get favorite materials")
            ' This call returns Nothing on error, not the list passed in, so MaterialList can be
            ' Nothing here.
            MaterialList = GetFavoriteMaterialNames(MatTable, MaterialList)
         End If
         Return MaterialList
      Catch ex As Exception
         Return MaterialList
      End Try

   End Function

   Private Function GetAllMaterialNames(oMatTab As MatTable, TableName As String, MList As List(Of String)) As List(Of String)
      Dim Count As Integer
      Dim MaterialObjects As Object = Nothing
      Try
         oMatTab.GetMaterialListFromLibrary(TableName, Count, MaterialObjects)
         If Count > 0 Then
            For Each MaterialName As Object In CType(MaterialObjects, Array)
               MList.Add(MaterialName.ToString())
            Next
         Else
            ' An empty library still yields one placeholder entry, so the list is never empty.
            MList.Add(MyNls.GetNLString("PropertyDialog.NoMaterials"))
         End If
         g_Logging.WriteLog("AskP", 4, "Materials found: " & Count.ToString())
         Return MList
      Catch ex As Exception
         g_Logging.WriteLog("AskP", 4, "Error reading MRU materials: " & ex.Message)
         Return MList
      End Try

   End Function

   Private Function GetMRUMaterialNames(oMatTab As MatTable, MList As List(Of String)) As List(Of String)
      Dim Count As Integer
      Dim MaterialObjects As Object = Nothing
      Dim MaterialNames As Object = Nothing
      Try
         oMatTab.GetMRUMaterialList(MaterialNames, MaterialObjects, Count)

         ' The header is added when Count is zero and when names exist. It is left out only when
         ' Count is positive but the array is empty.
         If Count > 0 Then
            'Only add this entry when there are MRU materials
            If CType(MaterialNames, Array).Length > 0 Then
               MList.Add(MyNls.GetNLString("PropertyDialog.MRUMaterials"))
            End If
            For Each MatName As Object In CType(MaterialNames, Array)
               MList.Add(MatName.ToString())
            Next
         Else
            MList.Add(MyNls.GetNLString("PropertyDialog.MRUMaterials"))
         End If
         g_Logging.WriteLog("AskP", 4, "Last Used Materials found: " & Count.ToString())
         Return MList
      Catch ex As Exception
         g_Logging.WriteLog("AskP", 4, "Error reading MRU materials: " & ex.Message)
         Return MList
      End Try

   End Function

   Private Function GetFavoriteMaterialNames(oMatTab As MatTable, MList As List(Of String)) As List(Of String)
      Dim Count As Integer
      Dim MaterialObjects As Object = Nothing
      Dim MaterialNames As Object = Nothing
      Try
         oMatTab.GetFavoriteMaterialList(MaterialNames, MaterialObjects, Count)
         ' The header logic is the same as for MRU materials. The entries are appended after the
         ' MRU entries.
         If Count > 0 Then
            If CType(MaterialNames, Array).Length > 0 Then
               MList.Add(MyNls.GetNLString("PropertyDialog.FavoriteMaterials"))
            End If
            For Each MatName As Object In CType(MaterialNames, Array)
               MList.Add(MatName.ToString())
            Next
         Else
            MList.Add(MyNls.GetNLString("PropertyDialog.FavoriteMaterials"))
         End If
         g_Logging.WriteLog("AskP", 4, "Favorite Materials found: " & Count.ToString())
         Return MList
      Catch ex As Exception
         g_Logging.WriteLog("AskP", 4, "Error reading favorite materials: " & ex.Message)
         Return MList
      End Try
   End Function

#End Region


   ''' <summary>
   ''' This Function retrieves the file specific Part of the file Name
   ''' </summary>
   ''' <param name="oDocument">Document from which the File-specific value is taken</param>
   ''' <returns>FIlename wothout laguage id and extension</returns>
   ''' <remarks></remarks>
   Private Function sGetStringFromFilename(ByVal oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As String
      Dim LinkParameterIndex As Integer
      Dim EndMainIndex As Integer
      Dim StartExtensionIndex As Integer

      Dim sFilename As String = oDocument.Name

      'Draftfiles shouldn't have a path to check!
      If oDocument.Path = "" Then Return sFilename

      ' The search starts at index 1, so a "!" in the first position is not treated as a link
      ' separator.
      LinkParameterIndex = sFilename.IndexOf("!", 1)

      If LinkParameterIndex = -1 Then
         EndMainIndex = sFilename.Length
         LinkParameterIndex = 0
      Else
         EndMainIndex = LinkParameterIndex
      End If

      ' The dot is searched backward from the "!" so a dot in the link part is ignored. Example:
      ' "Assy.asm!Cfg" gives "Assy", and "Bracket.par" gives "Bracket".
      StartExtensionIndex = sFilename.LastIndexOf(".", EndMainIndex)

      Return sFilename.Substring(0, StartExtensionIndex)
   End Function

   ''' <summary>
   ''' Thisclass acts as a data container for every property field which should be shown.
   ''' </summary>
   ''' <remarks></remarks>
   Friend Class PropertyField
      Private Const CONF_PROPS_OPTION_STD = " "
      Private Const CONF_PROPS_OPTION_NO_ASM = "NOASM"
      Private Const CONF_PROPS_OPTION_NO_DFT = "NODFT"
      Private Const CONF_PROPS_OPTION_MAT = "MATERIAL"


      Property DisplayName As String

      Property FieldEnabled As Boolean

      Property PropName As String

      Property PropCol As String

      Property DefaultValue As String

      Property DVModelValue As String

      Property ValueRequired As Boolean

      Property NoDft As Boolean

      Property NoAsm As Boolean

      Property IsMaterial As Boolean

      Property FilenameConnect As Boolean

      Property MapIndex As Integer = -1

      ''' <summary>
      ''' Example: "custom|Material" gives PropCol "custom" and PropName "Material". Parts after the
      ''' second are ignored, and fewer than two parts leave both empty.
      ''' </summary>
      Public Sub SetPropertyName(ByVal CombText As String, ByVal Separtor As Char)
         Dim Array() As String = CombText.Split(Separtor)

         If Array.Length < 2 Then
            PropCol = ""
            PropName = ""
         Else
            PropCol = Array(0).ToLower()
            PropName = Array(1)
         End If
      End Sub

      ''' <summary>
      ''' Options are case-insensitive, and empty tokens from ";;" are ignored. An unknown option
      ''' returns False, but the options it recognised are still applied.
      ''' </summary>
      Public Function SetOptions(ByVal CombText As String, ByVal Separtor As Char, ByRef DoMaterial As Boolean) As Boolean
         Dim Result As Boolean = True
         Dim Array() As String = CombText.Split(Separtor)
         Dim OptionText As String

         For Index As Integer = 0 To Array.Length - 1
            OptionText = Array(Index).ToUpper()
            Select Case OptionText
               Case ""
               Case CONF_PROPS_OPTION_MAT
                  ' A MATERIAL option seen after the material field is taken is silently ignored.
                  If DoMaterial Then
                     IsMaterial = True
                     DoMaterial = False
                     ' The material field is forced off for assemblies and drafts. Options after
                     ' MATERIAL are not read.
                     NoAsm = True
                     NoDft = True
                     Exit For
                  End If
               Case CONF_PROPS_OPTION_NO_ASM
                  NoAsm = True
               Case CONF_PROPS_OPTION_NO_DFT
                  NoDft = True
               Case Else
                  Result = False
            End Select
         Next Index

         Return Result
      End Function

      ''' <summary>
      ''' Uppercase D and A mean the field is allowed in drafts and assemblies. Example: required,
      ''' allowed in drafts, excluded from assemblies, not filename-linked gives "RDaf".
      ''' </summary>
      Public Overrides Function ToString() As String
         Return ": <" & DisplayName & "> from <" & PropCol & ">|<" & PropName & ">, default=<" & DefaultValue & ">, Flags: " & _
                IIf(ValueRequired, "R", "r").ToString() & _
                IIf(NoDft, "d", "D").ToString() & _
                IIf(NoAsm, "a", "A").ToString() & _
                IIf(FilenameConnect, "F", "f").ToString() & _
                IIf(IsMaterial, "M", "").ToString()
      End Function
   End Class

   Public Structure tPropertyDialogData
      Public sCurrentUser As String
      Public sCurrentFile As String
      Public sNameFromFile As String
      Public bIsDraft As Boolean
      Public HasDrawingView As Boolean
      Public bIsASM As Boolean
      Public nFieldWidth1 As Integer
      Public nFieldWidth2 As Integer
      Public StdColor, MandColor As String
      Public sFileAutorName As String
      Public sCalculatedAutorName As String
      Public sCustomer As String
   End Structure

End Module
