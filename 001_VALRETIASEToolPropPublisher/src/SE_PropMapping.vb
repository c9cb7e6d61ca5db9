' Turns configured property-mapping rules into a table of parsed conditions and destinations, then
' applies them to a Solid Edge document. Each rule tests a key property (it exists, it equals a
' constant, or it equals another property, optionally negated); when the test holds, it builds a
' string from placeholder property values and assigns that string to a destination property.
' GetConfiguration must run first: it fills the module-level rule array and the matching
' found-flag array, and the other routines index both by rule number. Values pass through the
' shared PropertiesIntern cache: CalculatePropertyMappings reads and sets values there, and
' SavePropertiesToFile writes only the changed entries back to the document. UserDialogWished
' reads the found flags left by the last evaluation, and SetMaterialAtDocumentOpen runs only the
' rules aimed at the MechanicalModeling collection.
Imports System.IO
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports AMS.Profile
Imports log4net

Module SE_PropMapping
    ''' <summary>
    ''' Configuration stored by GetConfiguration; most routines here read its EnablePropertyMapping
    ''' and EnableDialog switches through it, so GetConfiguration must have run before they are
    ''' called.
    ''' </summary>
    Private GConfig As MyProgramOptions
    ''' <summary>
    ''' All properties in ONE List
    ''' </summary>
    ''' <remarks></remarks>
    Public PropertiesIntern As PropertiesIntern
    ''' <summary>
    ''' True when at least one rule names MechanicalModeling (any letter case) as its destination
    ''' collection; reset to False at the start of every configuration load.
    ''' </summary>
    Public DoMaterialMappingAtOpen As Boolean
    Private Structure UserReplaces
        Dim FromUserName As String
        Dim ToUserName As String
    End Structure
    ''' <summary>
    ''' Current User 
    ''' </summary>
    ''' <remarks>the user name will be compared (lower case) with  "username"!</remarks>
    Private CurrentUser As String
    ''' <summary>
    ''' Parses every configured mapping into aMappings at the same index. Key forms, split on "|":
    ''' "" gives no condition; "Prop" or "!Prop" tests a Custom property; "Coll|Prop" tests that
    ''' collection, with "!" on Coll negating; a third part is a constant; "{==}" followed by one or
    ''' two parts compares against another property. A rule whose key is invalid keeps its slot, but
    ''' its destination is not parsed.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        GConfig = MyConfig
        ' A new cache object replaces the old one, so values cached under an earlier configuration
        ' are not reused.
        PropertiesIntern = New PropertiesIntern(GConfig)
        DoMaterialMappingAtOpen = False ' init default
        Dim i As Integer, m As Integer
        Dim sa() As String, sak() As String, ok As Boolean
        Dim ConfExt As ToolGlobalPropertiesExtended
        ConfExt = GConfig.GlobalConfigExtended
        'rebuild arrays
        i = 1
        m = ConfExt.PropertyMappings.Count
        ' One slot per configured mapping keeps index i aligned with PropertyMappings(i) and
        ' aMapKeyFound(i); with zero mappings the array becomes empty.
        ReDim aMappings(m - 1)
        For i = 0 To m - 1
            ok = True ' init per mapping
            aMappings(i) = New MappingElement
            aMappings(i).NoDialogWhenKeyFound = ConfExt.PropertyMappings(i).NoDialogWhenKeyMatch
            ' parse key
            sa = ConfExt.PropertyMappings(i).KeyProperty.Split("|")
            ' Split always returns at least one element, so sa(0) exists even for an empty key.
            If (sa.Length <= 1) Then
                ' all empty or only ( <b>)  
                If (sa(0) = "") Then
                    ' complete empty, nothing to compare
                    aMappings(i).KeyColl = ""
                    aMappings(i).KeyProp = ""
                    ' NoCompare makes GetMappingCondition return True without reading any
                    ' property, so the rule always runs.
                    aMappings(i).CompareMode = MappingElement.ECompare.NoCompare
                Else
                    aMappings(i).KeyColl = "Custom"
                    ' A leading "!" negates the test; a lone "!" leaves no property name, so "?"
                    ' is stored and the rule is marked invalid.
                    If (sa(0).StartsWith("!")) Then
                        aMappings(i).NegateCondition = True
                        aMappings(i).KeyProp = sa(0).Substring(1)
                        If (aMappings(i).KeyProp = "") Then
                            aMappings(i).KeyProp = "?"
                            ok = False
                        End If
                    Else
                        aMappings(i).KeyProp = sa(0)
                    End If
                End If
            ElseIf sa.Length >= 2 Then
                ' 2 x = x
                If (sa(0).StartsWith("!")) Then
                    aMappings(i).NegateCondition = True
                    aMappings(i).KeyColl = sa(0).Substring(1)
                Else
                    aMappings(i).KeyColl = sa(0)
                End If
                ' For one- or two-part keys, CompareMode is not assigned in this routine and keeps
                ' the value MappingElement starts with.
                aMappings(i).KeyProp = sa(1)
                ' Both parts are required; for example "!|Status" yields an empty collection and
                ' invalidates the rule.
                If (aMappings(i).KeyColl = "" Or aMappings(i).KeyProp = "") Then
                    ok = False
                End If
            End If
            ' check for constant or other property to compare to
            If sa.Length >= 3 Then
                ' "Custom|Project|{==}|SummaryInformation|Title" compares two named properties,
                ' while "Custom|A|{==}|B" compares against Custom|B; exactly three parts ending in
                ' "{==}" set no compare mode.
                If sa(2) = "{==}" Then
                    If (sa.Length >= 5) Then
                        ' 5 x|y|{==}|z|w  compare other property
                        aMappings(i).CompareMode = MappingElement.ECompare.CompareOtherProperty
                        aMappings(i).KeyCompareColl = sa(3)
                        aMappings(i).KeyCompareProp = sa(4)
                    ElseIf (sa.Length = 4) Then
                        ' 4 x|y|{==}|z   --> custom-default !!!
                        aMappings(i).CompareMode = MappingElement.ECompare.CompareOtherProperty
                        aMappings(i).KeyCompareColl = "Custom"
                        aMappings(i).KeyCompareProp = sa(3)
                    End If
                Else
                    ' 3 x|y|a
                    aMappings(i).CompareMode = MappingElement.ECompare.CompareConstant
                    ' Any other third part is a literal value, e.g. "Custom|Status|Released"; "*"
                    ' is read later in GetMappingCondition as "any non-blank value".
                    aMappings(i).KeyValue = sa(2)
                End If
            End If

            ' check if we have a mapping at all
            If (ok) Then
                ' do only if valid
                With aMappings(i)
                    ' check property specification
                    ' get the Destination property text
                    sa = GConfig.GlobalConfigExtended.PropertyMappings(i).Mapping.Split(":")
                    ' Mapping text has the form "<destination>:<expression>"; only the text
                    ' between the first and second colon becomes the expression, so an expression
                    ' containing a colon is cut off there.
                    If sa.Length > 1 Then
                        sak = sa(0).Split("|")
                        If sak.Length > 2 Then
                            ' 3 items: <Collection>|<Property>|<Type> 
                            .DestColl = sak(0)
                            .DestProp = sak(1)
                            ' Matched without regard to case and stored lower-cased; any other
                            ' type name leaves DestType unassigned here.
                            Select Case sak(2).ToLower
                                Case "double", "date", "bool"
                                    .DestType = sak(2).ToLower
                                Case Else
                                    ' default string
                            End Select
                        ElseIf sak.Length > 1 Then
                            ' 2 items: <Collection>|<Property>, default type String
                            .DestColl = sak(0)
                            .DestProp = sak(1)
                        Else
                            ' no separator: custom code property name
                            If (sak(0) <> "") Then
                                ' A bare name such as "Material:<Custom|Mat>" targets
                                ' Custom|Material.
                                .DestProp = sak(0)
                                .DestColl = "Custom"
                            Else
                                ' error !!!
                                ok = False
                            End If
                        End If
                        .Mapping = sa(1)
                        ' Flags the rule set so that SetMaterialAtDocumentOpen applies material
                        ' rules when a document is opened.
                        If .DestColl.ToUpper = "MECHANICALMODELING" Then
                            ' Mapping changes material: do Material Mapping at doc open
                            DoMaterialMappingAtOpen = True
                        End If
                    Else
                        ' split failed -> no mapping defined
                        ok = False
                        .DestProp = ""
                        .DestColl = ""
                        .Mapping = ""
                    End If
                    ' get the Dialog Field index
                    .PropFieldIndex = -1
                    ' The dialog field index stays -1 unless the dialog is enabled;
                    ' SetPropDialogIndex also receives the rule index i.
                    If GConfig.GlobalConfigMain.EnableDialog Then
                        .PropFieldIndex = SE_AskProperties.SetPropDialogIndex(.DestColl, .DestProp, i)
                    End If
                End With
            End If

        Next i
        If (m > 0) Then
            If (m > i) Then
                ' one or more not active or with error
                ReDim Preserve aMappings(i - 1)
            End If
            ' The found flags are sized to match aMappings; with no mappings they are never
            ' allocated, which is why UserDialogWished checks aMappings.Length before reading
            ' them.
            ReDim aMapKeyFound(aMappings.Length - 1)
            ' After the For loop, i equals the mapping count, so m still holds the number of rules
            ' for the log below.
            m = i
        End If

        ' Logging only: each rule is printed as one IF…THEN line, and nothing here changes the
        ' parsed rules.
        If GConfig.GlobalConfigMain.EnablePropertyMapping Then
            ' Logging
            g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Mappings: " & m)
            For i = 0 To m - 1
                With aMappings(i)
                    ' Example: a negated constant rule logs "IF NOT <Custom>|<Status> ==
                    ' (Released) THEN …"; NoCompare rules and rules with no assigned mode print
                    ' "always", and Dialog shows the inverse of NoDialogWhenKeyFound.
                    Dim s1 As String = CStr(IIf(.NegateCondition, "NOT ", ""))
                    Dim s2 As String = "always"
                    If (.CompareMode = MappingElement.ECompare.CompareExists) Then
                        s2 = String.Format("exists <{0}>|<{1}>", .KeyColl, .KeyProp)
                    ElseIf (.CompareMode = MappingElement.ECompare.CompareConstant) Then
                        s2 = String.Format("<{0}>|<{1}> == ({2})", .KeyColl, .KeyProp, .KeyValue)
                    ElseIf (.CompareMode = MappingElement.ECompare.CompareOtherProperty) Then
                        s2 = String.Format("<{0}>|<{1}> == <{2}>|<{3}>", .KeyColl, .KeyProp, .KeyCompareColl, .KeyCompareProp)
                    End If
                    Dim s3 As String = String.Format("<{0}>|<{1}>({2})", .DestColl, .DestProp, .DestType)
                    g_Logging.WriteLog("CONF", 0, 0, String.Format("Mapping {0}: IF {1}{2} THEN {3} := <{4}>, Dialog={5}", i, s1, s2, s3, .Mapping, Not .NoDialogWhenKeyFound))
                End With
            Next i
            g_Logging.WriteLog("CONF", 0, 0, "Material Empty Texts:  <" & ConfExt.MaterialEmptyTexts & ">")
            g_Logging.WriteLog("CONF", 0, 0, "User replaces Standard name <" & ConfExt.StandardUsername & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Users: " & ConfExt.User.Count)
            ' User translation entries are only listed in the log by this routine.
            For Each u As UserTranslation In ConfExt.User
                g_Logging.WriteLog("CONF", 0, 0, "Replace " & u.ToString)
            Next
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: OFF")
        End If
    End Sub

    ''' <summary>
    ''' Calculate all mappings of a document and save the changed properties
    ''' </summary>
    ''' <param name="oDocument">SolidEdge "document" (file)</param>
    ''' <remarks></remarks>
    Public Sub SetMappedProperties(ByRef oDocument As SolidEdgeDocument)
        ' Does nothing when mapping is switched off, so the document is left untouched.
        If Not GConfig.GlobalConfigMain.EnablePropertyMapping Then
            Exit Sub
        End If

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "MAP "
        g_Logging.WriteLog(2, "Begin Set mapped properties")
        ' Emptying the cache first makes the evaluation start from the current document's own
        ' values.
        InitPropertiesIntern()

        ' Evaluation fills the cache and the found flags; the save below writes only the entries
        ' marked Changed.
        CalculatePropertyMappings(oDocument)

        SavePropertiesToFile(oDocument)
        g_Logging.WriteLog(2, "End Set mapped properties")

        g_Logging.UnindentLog()
    End Sub
    Public Sub InitPropertiesIntern()
        PropertiesIntern.Clear()
    End Sub
    ''' <summary>
    ''' Runs only the material rules, and only for part and sheet-metal documents; other document
    ''' types are just logged.
    ''' </summary>
    Public Sub SetMaterialAtDocumentOpen(ByVal seDocument As SolidEdgeDocument)
        g_Logging.LoggingModule = "MAP "
        ' Private material of part is set at document open, not dialog save !!!
        If seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument _
            Or seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Then
            g_Logging.WriteLog(1, "Mapping Material at Doc open in " & seDocument.Name)
            InitPropertiesIntern()
            ' Rules run in index order, and only those whose destination is MechanicalModeling
            ' update their found flag here.
            For i As Integer = 0 To aMappings.Length - 1
                If (aMappings(i).DestColl.ToUpper = "MECHANICALMODELING") Then
                    ' only if Material is target of mapping we do it at document open
                    CalculateMapping(i, seDocument)
                End If
            Next i
            SavePropertiesToFile(seDocument)
        Else
            g_Logging.WriteLog(1, "No Mapping Material in " & seDocument.Name)
        End If
    End Sub

    ''' <summary>
    ''' Returns True unless mapping is enabled and some rule with NoDialogWhenKeyFound had its key
    ''' found in the last evaluation; the first such rule decides. A rule with no condition counts
    ''' as found, so setting NoDialogWhenKeyFound on it always suppresses the dialog once rules have
    ''' run.
    ''' </summary>
    Public Function UserDialogWished() As Boolean
        If Not GConfig.GlobalConfigMain.EnablePropertyMapping Then
            ' Dialog anyway
            UserDialogWished = True
        Else
            ' check for dialog per unique set of values
            UserDialogWished = True
            If (aMappings.Length > 0) Then
                Dim j As Integer
                For j = 0 To aMappings.Length - 1
                    If (aMapKeyFound(j) And aMappings(j).NoDialogWhenKeyFound) Then
                        ' if dialog is off when a Key is found, the dialog is off only when all confitions are met !!!
                        g_Logging.WriteLog("MAP ", 4, "No Dialog, Key found: " & aMappings(j).KeyProp)
                        UserDialogWished = False
                        Exit For
                    End If
                Next j
            End If
        End If
    End Function

    ''' <summary>
    ''' Calculate intern properties and Save changed properties to destination
    ''' </summary>
    ''' <param name="oDocument">SolidEdge "document" (file)</param>
    ''' <remarks></remarks>
    Public Sub SavePropertiesToFile(ByRef oDocument As SolidEdgeDocument)
        ' Because of this call, the path from SetMaterialAtDocumentOpen also re-runs every rule,
        ' not only the material rules, whenever both dialog flags are set.
        If GConfig.GlobalConfigMain.EnableDialog And DoDialog Then ' 0 = no dialog
            ' recalculate values for changes in dialog !!! (only changed Dialogfiles)
            CalculatePropertyMappings(oDocument) ' inkl. initintern..
        End If
        g_Logging.WriteLog("MAP ", 4, "Save changed Properties")
        ' A Nothing value is logged as a deletion but is still passed to SaveProperty; a failed
        ' save is logged at level 0 and the loop goes on with the next entry.
        For Each oItemValue As PropertyElement In PropertiesIntern
            If oItemValue.Changed Then
                g_Logging.WriteLog("MAP ", 4, String.Format("Set property {0} in {1} [{4}] = ""{2}"" (was ""{3}"")", _
                                       oItemValue.PropName, oItemValue.PropCollection, oItemValue.Value, oItemValue.OldValue, oItemValue.ValueType))
                If oItemValue.Value = Nothing Then
                    g_Logging.WriteLog("MAP ", 4, String.Format("Delete property {0} in {1}", _
                                           oItemValue.PropName, oItemValue.PropCollection))
                End If
                If Not PropertiesIntern.SaveProperty(oDocument, oItemValue) Then
                    g_Logging.WriteLog("MAP ", 0, String.Format("Failed to set property {0} in {1} = ""{2}""", _
                                       oItemValue.PropName, oItemValue.PropCollection, oItemValue.Value))
                End If
            End If
            ' Checked for every cached entry, whether changed or not; the DocumentChanges key is
            ' the lower-cased full name, the same key CalculatePropertyMappings uses.
            If oItemValue.IsChangedMaterial Then
                'let revision manager read the possible changed unique material name from seMaterialProperties
                DocumentChanges(oDocument.FullName.ToLower).MaterialName = oItemValue.Value  ' all "property changes" are in documentinfo
            End If
        Next oItemValue
    End Sub

    ''' <summary>
    ''' Set a mapping right
    ''' </summary>
    ''' <remarks></remarks>
    Private aMappings() As MappingElement


    ''' <summary>
    ''' Per-rule flag at the same index as aMappings, written by GetMappingCondition through a ByRef
    ''' argument; True when the key property has a non-Nothing value or the rule has no condition.
    ''' </summary>
    Private aMapKeyFound() As Boolean

    ''' <summary>
    ''' On the first call for a document (keyed by lower-cased full path), records its material name
    ''' before any rule runs. It then clears each found flag and evaluates the rules in index order.
    ''' </summary>
    Public Sub CalculatePropertyMappings(ByRef oDocument As SolidEdgeDocument)
        If Not GConfig.GlobalConfigMain.EnablePropertyMapping Then
            Exit Sub
        End If

        g_Logging.IndentLog()
        g_Logging.WriteLog("MAP ", 2, "Calculate all mappings")

        If Not DocumentChanges.ContainsKey(oDocument.FullName.ToLower) Then
            DocumentChanges.Add(oDocument.FullName.ToLower, New DocumentChangeInfo(GetMaterialName(oDocument, GConfig)))
        End If

        For i As Integer = 0 To aMappings.Length - 1
            aMapKeyFound(i) = False
            CalculateMapping(i, oDocument)
        Next i
        g_Logging.UnindentLog()
    End Sub
    ''' <summary>
    ''' Returns the new destination value, or Nothing when the rule did not run or its expression
    ''' could not be resolved. In both branches the destination is read into the cache and marked as
    ''' a map target, so it is available to the dialog.
    ''' </summary>
    Public Function CalculateMapping(ByVal mapIndex As Integer, ByVal document As SolidEdgeDocument) As String
        Dim sNewpropvalue As String = Nothing
        Dim Mapping As MappingElement
        Mapping = aMappings(mapIndex)
        Dim sStringParser As String
        Dim pi As PropertyElement
        Dim keyHasCondition As Boolean = True
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "MAP "

        Dim tf As Boolean
        ' aMapKeyFound(mapIndex) is passed by reference and overwritten by the condition test.
        tf = GetMappingCondition(Mapping, document, mapIndex, keyHasCondition, aMapKeyFound(mapIndex))

        If tf Then
            ' condition is true or negate is false (=true) -> execute the mapping
            If (keyHasCondition Or aMapKeyFound(mapIndex)) Then
                sStringParser = GetMappedString(Mapping.Mapping, document)
                Dim sMsg As String = String.Format("M#{0}: Do mapping: <{1}> ==> {2}({3})[{4}]", mapIndex, Mapping.Mapping, Mapping.DestProp, Mapping.DestColl, Mapping.DestType)
                ' Nothing means a placeholder property could not be read; in that case the
                ' destination value is left unchanged.
                If sStringParser Is Nothing Then
                    g_Logging.WriteLog(0, String.Format("{0}, Error when combining new string", sMsg)) '(GetMappedString does LOGGING)
                Else
                    g_Logging.WriteLog(2, String.Format("{0}, New value: {1}({2})=""{3}""", sMsg, Mapping.DestProp, Mapping.DestColl, sStringParser))
                End If
                If sStringParser IsNot Nothing Then
                    ' Reading the destination first gives the cache an entry to carry the type and
                    ' map-target flag before the new value is stored.
                    pi = PropertiesIntern.ReadProperty(document, Mapping.DestColl, Mapping.DestProp)
                    pi.ValueType = Mapping.DestType
                    pi.IsMapTarget = True
                    PropertiesIntern.SetPropertyValue(Mapping.DestColl, Mapping.DestProp, sStringParser)
                    sNewpropvalue = sStringParser
                End If
            End If
        Else
            ' condition failed -> also define destination as map target, sets all unique values!
            ' All Dialog fields will be initialized
            pi = PropertiesIntern.ReadProperty(document, Mapping.DestColl, Mapping.DestProp)
            ' A failed condition stores the destination's own current value back, so its content
            ' is not altered but it is still registered.
            pi.IsMapTarget = True
            PropertiesIntern.SetPropertyValue(Mapping.DestColl, Mapping.DestProp, pi.Value)
        End If

        g_Logging.UnindentLog()
        Return sNewpropvalue
    End Function

    ''' <summary>
    ''' Tests one rule's key and sets hasCondition and keyFound for the caller. Negation is applied
    ''' after the comparison, and only to rules that have a condition. A missing key makes constant
    ''' and other-property tests False before negation. Example: "!Custom|Status|Released" with
    ''' Status absent gives False, then True, so the mapping runs; with Status "Released" it gives
    ''' True, then False.
    ''' </summary>
    Private Function GetMappingCondition(ByVal mapping As MappingElement, ByVal document As SolidEdgeDocument, ByVal mapIndex As Integer, ByRef hasCondition As Boolean, ByRef keyFound As Boolean) As Boolean
        Dim val As Boolean = False
        Dim msg As String = ""
        keyFound = False
        If mapping.CompareMode = MappingElement.ECompare.NoCompare Then
            val = True
            keyFound = True
            hasCondition = False
            msg = String.Format("M#{0}: No condition", mapIndex)
        Else
            hasCondition = True
            Dim pi As PropertyElement = Nothing
            Dim pci As PropertyElement = Nothing
            pi = PropertiesIntern.ReadProperty(document, mapping.KeyColl, mapping.KeyProp)
            ' An empty string counts as found; only a missing property or a Nothing value does
            ' not.
            keyFound = pi IsNot Nothing AndAlso pi.Value IsNot Nothing
            If mapping.CompareMode = MappingElement.ECompare.CompareOtherProperty Then
                pci = PropertiesIntern.ReadProperty(document, mapping.KeyCompareColl, mapping.KeyCompareProp)
            End If
            Dim s2 As String = ""

            If (mapping.CompareMode = MappingElement.ECompare.CompareExists) Then
                s2 = CStr(IIf(mapping.NegateCondition, "not ", ""))
                val = keyFound
                ' exists ( from material collection and changed -> empty message )
                val = val Or (pi.IsMaterial And pi.IsChangedMaterial)
                msg = String.Format("M#{0}: Test if key property {4}({3}) {1}exits: {2}found", mapIndex, s2, IIf(val, "", "not "), mapping.KeyColl, mapping.KeyProp)
            ElseIf (mapping.CompareMode = MappingElement.ECompare.CompareConstant) Then
                ' compare to constant
                s2 = CStr(IIf(mapping.NegateCondition, "not ", ""))
                If keyFound Then
                    ' "*" accepts any value whose trimmed text is not empty, so a value of "  "
                    ' fails.
                    If (mapping.KeyValue.Equals("*")) Then
                        ' has any value
                        If (Not String.IsNullOrEmpty(pi.Value.Trim)) Then
                            val = True
                            msg = String.Format("M#{0}: Test if value of {3}({2}) {1}has any value: found ""{4}""", mapIndex, s2, mapping.KeyColl, mapping.KeyProp, pi.Value)
                        Else
                            msg = String.Format("M#{0}: Test if value of {3}({2}) {1}has any value: no value found", mapIndex, s2, mapping.KeyColl, mapping.KeyProp)
                        End If
                    Else
                        ' String.Equals compares ordinally and case-sensitively, so "released"
                        ' does not match "Released".
                        val = pi.Value.Equals(mapping.KeyValue)
                        msg = String.Format("M#{0}: Test if key value of {4}({3}) {1}equals {6}: ""{5}""{2}""{6}""", mapIndex, s2, IIf(val, " == ", " != "), mapping.KeyColl, mapping.KeyProp, pi.Value, mapping.KeyValue)
                    End If
                Else
                    val = False
                    s2 = CStr(IIf(mapping.NegateCondition, "(NOT) ", ""))
                    msg = String.Format("M#{0}: {1}key property {3}({2}) not found", mapIndex, s2, mapping.KeyColl, mapping.KeyProp)
                End If
            ElseIf (mapping.CompareMode = MappingElement.ECompare.CompareOtherProperty) Then
                s2 = CStr(IIf(mapping.NegateCondition, "not ", ""))
                ' Both properties must be present, and their values are compared exactly as text.
                If keyFound And Not pci Is Nothing Then
                    val = pi.Value.Equals(pci.Value)
                    msg = String.Format("M#{0}: Test if key values of {4}({3}) and {6}({5}) are {1}equal: ""{7}""{2}""{8}""", mapIndex, s2, IIf(val, " == ", " != "), mapping.KeyColl, mapping.KeyProp, mapping.KeyCompareColl, mapping.KeyCompareProp, pi.Value, pci.Value)
                Else
                    val = False
                    s2 = CStr(IIf(mapping.NegateCondition, "(NOT) ", ""))
                    msg = String.Format("M#{0}: Test if key values are {1}equal (value not found): {3}({2}) {4}, {6}({5}) {7}", mapIndex, s2, mapping.KeyColl, mapping.KeyProp, IIf(keyFound, "found", "not found"), mapping.KeyCompareColl, mapping.KeyCompareProp, IIf(Not pci Is Nothing, "found", "not found"))
                End If
            End If

            ' NEGATE?: condition is bool, execute mapping when true, do not execute when false
            If mapping.NegateCondition Then
                ' negate condition
                val = Not val
            End If
        End If
        ' Every evaluation is logged at level 3, including rules with no condition.
        g_Logging.WriteLog(3, String.Format("{0} --> {1}execute mapping", msg, IIf(val, "", "do not ")))
        GetMappingCondition = val
    End Function

    ''' <summary>
    ''' Format a string (result of a mapping) from source property value(s)
    ''' </summary>
    ''' <param name="sMapping">
    ''' i.E. Stahl: $<PartNumber>$</PartNumber>
    '''     or: $<PartNumber|col2|prop2>-<PartNumber|col3|prop3>$</PartNumber>
    ''' </param>
    ''' <returns>Parsed English Mapping Result String from <paramref name="sMapping"/> or Nothing when Error</returns>
    ''' <remarks></remarks>
    Private Function GetMappedString( _
                                    ByVal sMapping As String _
                                     , ByVal oDocument As Object _
                                     ) As String
        ' Parallel arrays hold the raw text, collection, property and mode for each placeholder;
        ' they have indices 0 to 10, so an expression can hold at most eleven placeholders.
        Dim iPslPar(0 To 10) As String, iCollPar(0 To 10) As String, iPropPar(0 To 10) As String
        Dim iModePar(0 To 10) As Integer
        If (sMapping <> "") Then
            Dim iPslCount As Integer
            Dim xsPropertyValue As String
            Dim sNewMapping As String
            Dim iPos As Integer
            iPos = 0
            iPslCount = 0
            ' The loop relies on this call updating iPos; scanning goes on while iPos stays
            ' positive.
            xsPropertyValue = StringFunctions.sGetNamedSubString(iPos, sMapping, "<", ">")
            Dim sa() As String
            Do While iPos > 0
                ' The raw placeholder text is kept so that exactly this text can be replaced in
                ' the second pass.
                iPslPar(iPslCount) = xsPropertyValue ' store STDP1 etc.
                If (xsPropertyValue <> "") Then
                    sa = xsPropertyValue.Split("|")
                    iModePar(iPslCount) = 0
                    ' Any part after the property name is not read; the mode comes only from a
                    ' prefix on the collection.
                    If sa.Length >= 2 Then
                        ' <Collection>|<Property>
                        ' <Collection>|<Property>|<Modifier>
                        iCollPar(iPslCount) = sa(0)
                        iPropPar(iPslCount) = sa(1)
                        ' For example "(STDP1)Custom|Title" becomes collection Custom with mode 1.
                        If iCollPar(iPslCount).StartsWith("(STDP1)") Then
                            iModePar(iPslCount) = 1
                            iCollPar(iPslCount) = sa(0).Substring(7) ' "(STDP1)".length
                        ElseIf iCollPar(iPslCount).StartsWith("(STDP2)") Then
                            iModePar(iPslCount) = 2
                            iCollPar(iPslCount) = sa(0).Substring(7) ' "(STDP2)".length
                        Else
                            ' no modifier
                        End If
                        iPslCount += 1
                    ElseIf (sa.Length >= 1) Then
                        ' only <Property>
                        iCollPar(iPslCount) = "Custom"
                        ' A single name such as "<Material>" reads Custom|Material.
                        iPropPar(iPslCount) = sa(0)
                        iPslCount += 1
                    Else
                        iPslCount = 0
                        GetMappedString = "ERROR"
                        Exit Do
                    End If
                Else
                    ' nothing
                    iPslCount += 1
                End If
                xsPropertyValue = StringFunctions.sGetNamedSubString(iPos, sMapping, "<", ">")
            Loop
            Dim sPartPropValue As String
            sNewMapping = sMapping
            Dim ix As Integer
            For ix = 0 To iPslCount - 1
                ' An empty placeholder "<>" has no property and is replaced by an empty string.
                If iPropPar(ix) Is Nothing Then
                    sPartPropValue = ""
                Else
                    sPartPropValue = PropertiesIntern.ReadProperty(oDocument, iCollPar(ix), iPropPar(ix)).Value
                End If
                ' Mode 1 keeps the text before the last " - ", mode 2 the text after it. For "4711
                ' - Bracket - Left" the separator is at index 14, so mode 1 gives "4711 - Bracket"
                ' and mode 2 gives "Left"; with no separator, or one at index 0, the value is kept
                ' whole.
                If Not String.IsNullOrEmpty(sPartPropValue) And iModePar(ix) > 0 Then
                    Dim iOrigPos As Integer = sPartPropValue.LastIndexOf(" - ")
                    If iOrigPos > 0 Then
                        If (iModePar(ix) = 1) Then
                            sPartPropValue = sPartPropValue.Substring(0, iOrigPos)
                        End If
                        If (iModePar(ix) = 2) Then
                            sPartPropValue = sPartPropValue.Substring(iOrigPos + 3) ' = " - ".length
                        End If
                    End If
                End If
                ' One unreadable value aborts the whole expression and returns Nothing, which
                ' CalculateMapping logs as an error.
                If Not sPartPropValue Is Nothing Then
                    ' Placeholders are replaced in the order they appear, each found by its
                    ' original raw text.
                    sNewMapping = StringFunctions.sReplaceNamedSubString(sNewMapping, iPslPar(ix), sPartPropValue, "<", ">")
                Else
                    ' Property not found: Error
                    sNewMapping = Nothing
                    Exit For
                End If
            Next ix
            GetMappedString = sNewMapping
        Else
            ' An empty expression yields "", not Nothing, so the destination is set to an empty
            ' string.
            GetMappedString = ""
        End If

    End Function

End Module
