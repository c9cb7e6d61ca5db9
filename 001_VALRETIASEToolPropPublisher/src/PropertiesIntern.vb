'''/////////////////////////////////////////////////////////////////////////////
'''/////////////////////////////////////////////////////////////////////////////
''' 
''' Funktionen zum Lesen und Schreiben von Eigenschaften.
''' 
''' Stand:         18.08.2011
''' Dateiname:     PropertiesIntern.vb
''' 
'''/////////////////////////////////////////////////////////////////////////////
'''/////////////////////////////////////////////////////////////////////////////
#Region " Imports "
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.FileIO
Imports System.ComponentModel
Imports VALRETIA.SolidEdge.Basic
Imports VALRETIATool
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports SolidEdgeAssembly_VALRETIA
#End Region

Friend Class PropertiesIntern
    Implements IEnumerable

    ''' <summary>
    ''' Blocks construction without options, which material handling needs.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Die Properties und Konfigurierten Propertyvalues
    Private _PropertiesList As SortedList(Of String, PropertyElement)
    Private _GlobalConfig As MyProgramOptions

    Public Sub New(ByVal globalConfig As MyProgramOptions)
        Me._GlobalConfig = globalConfig
        Me._PropertiesList = New SortedList(Of String, PropertyElement)
    End Sub

    Public Sub Clear()
        For Each item As PropertyElement In _PropertiesList.Values
            item = Nothing
        Next
        ' After this, every ReadProperty call reads from the document again.
        _PropertiesList.Clear()
    End Sub

    ''' <summary>
    ''' Only entries already cached by ReadProperty are updated. Unknown keys are ignored.
    ''' </summary>
    Public Sub SetPropertyValue(ByVal sCollection As String, ByVal sPropertyName As String, ByVal sValue As String)
        Dim sKey As String = PropertyElement.Key(sCollection, sPropertyName)
        If _PropertiesList.ContainsKey(sKey) Then
            _PropertiesList.Item(sKey).Value = sValue
        End If
    End Sub

    Public Function GetPropertyValue(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String) As String
        Return ReadProperty(oDocument, sCollection, sPropertyName).Value
    End Function

    ''' <summary>
    ''' Liest die angegebene Eigenschaft und gibt sie als <i>PropertyElement</i> zurück.
    ''' </summary>
    ''' <remarks>Für sCollection = "MechanicalModeling" werden keine Eigenschaften ausgelesen.
    ''' Stattdessen wird das dem Dokument zugewiesene Material ausgelesen und zurückgegeben.
    ''' </remarks>
    Public Function ReadProperty(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String) As PropertyElement

        ' Erzeuge Key zum Suchen in der vorhandenen Liste der Properties.
        Dim sKey As String = VALRETIA.SETool.PropPublisher.PropertyElement.Key(sCollection, sPropertyName)

        ' Suche bereits geladene Eigenschaften und gebe diese gegebenenfalls zurück.
        Dim propertyElement As PropertyElement = Nothing
        ' With a document, a cached element is returned without reading the document again, so a
        ' value stays as first read until Clear. Without a document, a new empty element is
        ' returned but never cached.
        If (oDocument IsNot Nothing) Then
            If _PropertiesList.TryGetValue(sKey, propertyElement) Then
            Else
                ' Erzeuge ein neues Element, wenn dieses noch nicht enthalten ist.
                propertyElement = New PropertyElement(sCollection, sPropertyName)
                ' The element is cached before its value is loaded. A failed read stays cached
                ' with Value Nothing, so the error message appears only once per key.
                _PropertiesList.Add(sKey, propertyElement)

                If (propertyElement.IsMaterial = True) Then
                    ' Read data from document
                    Dim materialName As String = Tool_Commons.GetMaterialName(CType(oDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Me._GlobalConfig)

                    ' Get Information about a changed material
                    Dim changeInfo As DocumentChangeInfo = Nothing
                    ' Change tracking is keyed by the lower-cased full path. Without an entry,
                    ' IsChangedMaterial stays False.
                    If (Tool_Commons.DocumentChanges.TryGetValue(oDocument.FullName.ToLower(), changeInfo)) Then
                        ' Material changed?
                        propertyElement.IsChangedMaterial = ((changeInfo.MaterialName <> materialName) Or changeInfo.MaterialDeleted)
                    End If

                    ' Set new materialname
                    propertyElement.Value = materialName

                Else
                    ' Versuche neue Werte aus den Dokumenten zu laden.
                    propertyElement.Value = SEProperties.GetDocPropertyByName(oDocument, sCollection, sPropertyName)

                    ' baut zu große Fehlerliste auf
                    If (propertyElement.Value Is Nothing) And (sCollection.ToLower() <> "custom") Then
                        ' Missing Custom properties are expected and stay silent. Missing
                        ' properties in any other collection are reported.
                        MsgBox("Fehler: Eigenschaft <" + sPropertyName + "> ist unbekannt in <" + sCollection + ">")
                    End If

                End If
            End If
        Else
            ' In einem null Dokument ist nix.
            If _PropertiesList.TryGetValue(sKey, propertyElement) Then
            Else
                ' Erzeuge ein neues Element, wenn dieses noch nicht enthalten ist.
                propertyElement = New PropertyElement(sCollection, sPropertyName)
            End If
        End If

        ' Gib das Element zurück.
        Return propertyElement
    End Function

    ''' <summary>
    ''' Schreibt die übergebene Eigenschaft in das angegebene SolidEdge-Dokument.
    ''' </summary>
    ''' <param name="document">Bearbeitendes Dokument.</param>
    ''' <param name="prop">Zu schreibende Eigenschaft.</param>
    Public Function SaveProperty(ByVal document As SolidEdgeDocument, ByVal prop As PropertyElement) As Boolean
        ' String properties are written by name. Typed values are written only to the Custom
        ' collection.
        If (prop.ValueType = "string") Then
            Return SaveProperty(document, prop.PropCollection, prop.PropName, prop.Value)
        ElseIf (prop.PropCollection = "Custom") Then
            ' A "!" prefix is passed to SetDocCustomProperty when ValueTyped is Nothing, i.e. the
            ' value did not parse.
            If prop.ValueTyped Is Nothing Then
                Return SEProperties.SetDocCustomProperty(document, "!" & prop.PropName, prop.ValueTyped)
            Else
                Return SEProperties.SetDocCustomProperty(document, prop.PropName, prop.ValueTyped)
            End If
        End If
        ' The ValueType setter keeps non-Custom entries at "string", so this is reached only if
        ' PropCollection changed after ValueType was set.
        Return False
    End Function

    ''' <summary>
    ''' Schreibt den angegebenen Wert in den angegebenen Eigenschaftsbereich des angegebenen SolidEdge-Dokuments.
    ''' </summary>
    ''' <param name="document">Bearbeitendes Dokument.</param>
    ''' <param name="collection">Bereich, in dem die Eigenschaft geschrieben werden soll.</param>
    ''' <param name="propertyName">Zu schreibende Eigenschaft.</param>
    ''' <param name="propertyValue">Wert.</param>
    ''' <remarks>Ist sCollection = "MechanicalModeling", so wird eine Materialzuweisung am Dokument versucht.</remarks>
    Private Function SaveProperty(ByVal document As SolidEdgeDocument, ByVal collection As String, ByVal propertyName As String, ByVal propertyValue As String) As Boolean

        ' Rückgabewert initialisieren.
        Dim propertyIsSaved As Boolean = False

        ' Nullcheck.
        If (document Is Nothing) Then
            ' Nichts tun.
            Return propertyIsSaved
        End If

        ' Material zuweisen oder Eigenschaft schreiben?
        If (collection.ToUpper() = "MECHANICALMODELING") Then
            ' Material zuweisen.
            propertyIsSaved = SetMaterial(document, propertyValue)

        Else

            ' Checken, ob Wert sinnvoll belegt ist, sonst Punkt schreiben (d.h. praktisch löschen)
            If propertyValue = "" Then
                ' An empty value is written as ".", so a later read returns "." rather than "".
                propertyValue = "."
            End If

            ' Den Wert jetzt in die Datei schreiben
            propertyIsSaved = SEProperties.SetDocPropertyByName(document, collection, propertyName, propertyValue)
        End If

        ' Rückgabewert modifiziert
        Return propertyIsSaved
    End Function

    Private Function SetMaterial(ByVal seDocument As SolidEdgeDocument, ByVal matName As String) As Boolean

        ' Initialisiere Rückgabewert
        Dim retVal As Boolean = False

        ' Check if material should be deleted
        If (matName = "") Then
            ' An empty name returns False before the branch below, so removal happens only for
            ' names listed in MaterialEmptyTexts.
            Return retVal
        End If

        ' Only part and sheet-metal documents get a material here. Any other type returns False.
        If ((seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument) Or _
            (seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument)) Then

            Dim matTable As SolidEdgeFramework_VALRETIA.MatTable


            If (String.IsNullOrEmpty(matName) OrElse _GlobalConfig.GlobalConfigExtended.MaterialEmptyTexts.Contains(matName)) Then
                ' Material entfernen
                Try
                    ' apply material to current document
                    SetMaterialGlobalParam(seDocument, matName)
                    retVal = True

                    ' Remove material name
                    Dim changeInfo As DocumentChangeInfo = Nothing
                    ' Only documents that are already tracked are updated. An untracked document
                    ' is not added.
                    If (Tool_Commons.DocumentChanges.TryGetValue(seDocument.FullName.ToLower(), changeInfo)) Then
                        changeInfo.MaterialDeleted = False
                        changeInfo.MaterialName = Nothing
                    End If
                Catch ex As Exception
                End Try

            Else
                ' Material setzen
                Try
                    ' A failure shows a localised message with the material name and returns
                    ' False.
                    matTable = seDocument.Application.GetMaterialTable
                    matTable.ApplyMaterial(seDocument, matName)
                    retVal = True

                    ' Material merken
                    Dim changeInfo As DocumentChangeInfo = Nothing
                    If (Tool_Commons.DocumentChanges.TryGetValue(seDocument.FullName.ToLower(), changeInfo)) Then
                        changeInfo.MaterialDeleted = False
                        changeInfo.MaterialName = matName
                    End If
                Catch ex As Exception
                    ' nix tun
                    MsgBox(MyNls.NLTranslate("Messages", "MsgErrMaterial", matName), MsgBoxStyle.Information)
                End Try
            End If
        End If

        'Rückgabe
        Return retVal
    End Function
    ''' <summary>
    ''' Set part material through global parameter
    ''' </summary>
    ''' <param name="oDoc">Dokument oder Pfad zu Datei</param>
    Private Sub SetMaterialGlobalParam(ByVal oDoc As SolidEdgeDocument, ByVal MatName As String)

        '*** Deklarationen
        Dim varExistingMaterial As Object = Nothing

        ' Check if we have a document
        If (oDoc Is Nothing) Then
            Exit Sub
        End If

        If (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument) _
            Or (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument) Then

            Try
                CType(oDoc, PartDocument).SetGlobalParameter( _
                            SolidEdgePart_VALRETIA.PartGlobalConstants.igPartMaterial, MatName)
            Catch ex As Exception
            End Try

        ElseIf (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument) _
            Or (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument) Then

            Try
                CType(oDoc, SheetMetalDocument).SetGlobalParameter( _
                    SolidEdgePart_VALRETIA.SheetMetalGlobalConstants.igSheetMetalMaterial, MatName)

            Catch ex As Exception
            End Try
        End If
    End Sub

#Region " enumerator "


    ''' <summary>
    ''' Returns an enumerator that can iterate through a collection.
    ''' </summary>
    ''' <returns>An <see cref="System.Collections.IEnumerator"/> that can
    ''' be used to iterate through the collection.</returns>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' The enumerator walks the live list in key order. Adding or clearing entries during
        ' enumeration shifts its positions.
        Return New PropertyInternEnumerator(Me._PropertiesList)
    End Function
#End Region

End Class

Friend Class PropertyElement
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The collection name is stored as given. IsMaterial is fixed here and compares
    ''' case-insensitively with "MechanicalModeling".
    ''' </summary>
    Public Sub New(ByVal PropCollection As String, ByVal PropertyName As String)
        Me._PropCollection = PropCollection
        Me._PropName = PropertyName

        Me._Value = Nothing
        Me._OldValue = Me.Value
        Me._IsMaterial = (PropCollection.ToUpper() = "MECHANICALMODELING")
    End Sub

    ''' <summary>
    ''' Beschreibt diese Instanz.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Initialisiere Rückgabewert
        Dim retVal As String = ""

        ' Aktualisiere Text
        If (Me.IsMaterial = True) Then
            retVal = String.Format(",MatChanged={0}", Me.IsChangedMaterial)
        End If
        ' Example: "ABC (Changed=False,MatChanged=True)" for a material.
        Return String.Format("{0} (Changed={1}{2})", Me.Value, Me.Changed, retVal)
    End Function

    ' Name der Eigenschaftsgruppe
    Friend Property PropCollection() As String
    ' Name der Eigenschaft
    Friend Property PropName() As String

    Private _Value As String
    Friend Property Value() As String
        Get
            ' return value for typed properties.
            If _Value Is Nothing Then
                ' Typed values are formatted again with the current culture, so Value can differ
                ' from the text that was set.
                Return _Value
            ElseIf (ValueType = "double") Then
                Return _ValueDouble.ToString()
            ElseIf (ValueType = "bool") Then
                Return _ValueBool.ToString()
            ElseIf (ValueType = "date") Then
                Return _ValueDate.ToString()
            Else
                Return _Value
            End If

        End Get
        Set(ByVal value As String)
            ' After the first set, a string property is flagged Changed only by a different
            ' non-Nothing value. Any set on a typed property flags it. Once Changed, every set
            ' overwrites, including Nothing. Example: "A" gives OldValue "A" and Changed False;
            ' "A" again changes nothing; "B" sets Changed.
            If (_ValueInitialized = True) Then
                ' Only allow one change (to hidden tanslation changes only, only set on string or first set).
                If (ValueType <> "string") Then
                    _Changed = True
                End If

                If (_Changed = True) Then
                    ' For typed properties UpdateTypedValue resets _Value, so a value that fails
                    ' to parse leaves Value Nothing.
                    _Value = value
                    ' Update typed property.
                    UpdateTypedValue(value)
                Else
                    If (value Is Nothing) Then
                    ElseIf (_Value <> value) Then
                        ' Set if changed.
                        _Changed = True
                        _Value = value
                        ' Update typed property.
                        UpdateTypedValue(value)
                    End If
                End If

            Else
                ' The first set counts as initialisation even when it is Nothing. In that case
                ' OldValue stays Nothing.
                _ValueInitialized = True
                If (value Is Nothing) Then
                Else
                    _Value = value
                    ' Update typed property.
                    UpdateTypedValue(value)
                    _OldValue = value
                End If
                _Changed = False
            End If
        End Set
    End Property

    Private _ValueDouble As Double?
    Private _ValueBool As Boolean?
    Private _ValueDate As Date?

    ''' <summary>
    ''' Return the Value as typed object.
    ''' </summary>
    ''' <value>double?, bool? or date?</value>
    ''' <remarks>string values will return an null object.</remarks>
    Friend ReadOnly Property ValueTyped() As Object
        Get
            If (_ValueType = "double") Then
                Return _ValueDouble
            ElseIf (_ValueType = "bool") Then
                Return _ValueBool
            ElseIf (_ValueType = "date") Then
                Return _ValueDate
            Else
                Return Nothing
            End If
        End Get
    End Property

    Dim _ValueInitialized As Boolean

    Private _ValueType As String = "string"
    ''' <value>Valid values: string (default), double, bool, date. 
    ''' ValueType only valid for PropCollection='Custom'; it must be set before the Value is set.</value>
    Friend Property ValueType() As String
        Get
            Return _ValueType
        End Get
        Set(ByVal value As String)
            ' The "Custom" comparison is case-sensitive. ValueType must be set before Value,
            ' because Value parses with the type in effect at that moment.
            If (PropCollection <> "Custom") Then
                ' Only valid for Custom-Collection.
                _ValueType = "string"
            Else
                _ValueType = value
                If (_ValueType = "double") Or _
                   (_ValueType = "bool") Or _
                   (_ValueType = "date") Then
                Else
                    ' Unknown type names fall back to "string".
                    _ValueType = "string"
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' All typed fields are cleared before parsing, so _Value and the typed field are set together
    ''' or not at all. Parsing uses the current culture. Example: for "bool", "True" and "false"
    ''' parse, but "1" gives Nothing.
    ''' </summary>
    Private Sub UpdateTypedValue(ByVal value As String)
        If (ValueType = "string") Then
            Return
        End If

        '
        ' Parse new value.
        '
        _Value = Nothing
        _ValueDate = Nothing
        _ValueBool = Nothing
        _ValueDouble = Nothing
        If (ValueType = "double") Then
            Dim newDoubleValue As Double
            If (Double.TryParse(value, newDoubleValue) = True) Then
                _ValueDouble = newDoubleValue
                _Value = value
            End If

        ElseIf (ValueType = "date") Then
            Dim newDateValue As Date
            If (Date.TryParse(value, newDateValue) = True) Then
                _ValueDate = newDateValue
                _Value = value
            End If
        ElseIf (ValueType = "bool") Then
            Dim newBoolValue As Boolean
            If (Boolean.TryParse(value, newBoolValue) = True) Then
                _ValueBool = newBoolValue
                _Value = value
            End If
        End If

    End Sub

    ''' <summary>
    ''' Set only by the first non-Nothing assignment and never updated afterwards.
    ''' </summary>
    Private _OldValue As String
    Friend ReadOnly Property OldValue() As String
        Get
            Return _OldValue
        End Get
    End Property

    ''' <summary>
    ''' Zielwert aus der Quelltabelle in der Tabellenzuordnung (Custom-Mapping)
    ''' </summary>
    Friend Property IsMapTarget() As Boolean
        Get
            Return _IsMapTarget
        End Get
        Set(ByVal Value As Boolean)
            _IsMapTarget = Value
        End Set
    End Property
    Private _IsMapTarget As Boolean = False

    Private _IsMaterial As Boolean
    Friend ReadOnly Property IsMaterial() As Boolean
        Get
            Return _IsMaterial
        End Get
    End Property

    ''' <summary>
    ''' Set only by ReadProperty, from the recorded change info.
    ''' </summary>
    Friend Property IsChangedMaterial As Boolean

    Private _Changed As Boolean = False
    Friend ReadOnly Property Changed() As Boolean
        Get
            Return _Changed
        End Get
    End Property

    ''' <summary>
    ''' Gibt einen Key für die interne Eigenschaftsliste zurück.
    ''' </summary>
    Friend Function GetKey() As String
        If ((Me._PropCollection IsNot Nothing) And (Me._PropName IsNot Nothing)) Then
            Return (Me._PropCollection.ToLower() + "|" + Me._PropName.ToLower())
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Example: ("Custom", "Weight") gives "custom|weight". A Nothing argument throws, whereas
    ''' GetKey returns Nothing.
    ''' </summary>
    Friend Shared Function Key(ByVal PropCollection As String, ByVal PropertyName As String) As String
        Return (PropCollection.ToLower() + "|" + PropertyName.ToLower())
    End Function
End Class

Friend Class PropertyInternEnumerator
    Implements IEnumerator

    Friend _PropertiesList As SortedList(Of String, PropertyElement)

    Public Sub New(ByVal list As SortedList(Of String, PropertyElement))
        Me._PropertiesList = list
    End Sub

    ''' <summary>
    ''' -1 places the enumerator before the first element, both at creation and after Reset.
    ''' </summary>
    Private position As Integer = -1
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        position += 1
        Return (position < Me._PropertiesList.Count)
    End Function

    ''' <summary>
    ''' Liest das aktuelle Element.
    ''' </summary>
    ''' <exception cref="System.InvalidOperationException">Wird geworfen, wenn der Zugriff auf das Element
    ''' nicht möglich ist, da das Element verändert oder gelöscht wurde.</exception>
    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Try
                Return Me._PropertiesList.Values(position)
            Catch ex As ArgumentOutOfRangeException
                Throw New InvalidOperationException()
            End Try
        End Get
    End Property

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        position = -1
    End Sub
End Class
