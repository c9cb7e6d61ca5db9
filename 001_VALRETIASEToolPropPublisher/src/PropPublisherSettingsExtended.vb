' Holds an extended preference set whose entries carry System.ComponentModel attributes for
' grouping and description, plus the row types its lists carry. ToolGlobalPropertiesExtended
' stores dialog layout values, the dialog field table, conditional property mappings, material
' empty texts and a user-name translation table. DialogField, MappingDefinition and
' UserTranslation each have an empty constructor and a ToString that gives a one-line summary of a
' list row. GetUserByName is the only lookup logic: it resolves a login name against the User
' list.
Imports VALRETIA
Imports VALRETIA.SEToolFramework
Imports VALRETIA.SETool
Imports System.ComponentModel
Imports VALRETIA.SEToolHelpers
Imports System.Reflection
Imports System.Drawing.Design

''' <summary>
''' These class attributes only describe the class to code that reads component metadata; they do
''' not change how any member below behaves.
''' </summary>
<Category("VALRETIAToolGlobalPreferences")>
<DisplayName("Preferences Extended")>
<DefaultProperty("DataSourceForGeneralData")>
Public Class ToolGlobalPropertiesExtended


    <Category("UserVarOptions")>
    <Description("Split user named variables or Dimensions to value and unit Properties, Variable also can be published.
 Create entries in the List for each desired value. Define at least VariableName (source) and PropValName or VariablePublishName entries (target).
 Be careful with duplicated target names, the processing follows the sequence of this list.
 Element of list define: VariableName, VariablePublishName (optional), PropValName (optional) and PropUOMName (optional)
 PropValName can define a rounding value ('Diameter:2' will round the diameter value to 2 decimals)")>
    Public Property UserVariableSplit As New List(Of VarSplitElement)


    <Category("PropDialogOptions")>
    <Description("special extensions for customers (optional)")>
    Public Property Customer As String = ""


    <Category("PropDialogOptions")>
    <Description("If a material field is defined (See DialogFields / Field Options), then show the list of favorite materials first.")>
    Public Property ShowFavoriteMaterials As Boolean = False

    ''' <summary>
    ''' Neither width is range-checked here, so zero or negative values are stored as given.
    ''' </summary>
    <Category("PropDialogOptions")>
    <Description("Width of title column in dialog in pixel.")>
    Public Property TitleWidth As Integer = 1400

    <Category("PropDialogOptions")>
    <Description("Width of input column in dialog in pixel.")>
    Public Property FieldWidth As Integer = 3600

    ''' <summary>
    ''' Both colors are kept as text in the &amp;H hex-literal form and are not parsed or validated
    ''' in this class.
    ''' </summary>
    <Category("PropDialogOptions")>
    <Description("Background color of standard input field, (Hex RGB value, &H00FFFF80).")>
    Public Property FieldColorStd As String = "&H00FFFF80"
    <Category("PropDialogOptions")>
    <Description("Background color of mandatory input field, (Hex RGB value, &H00FFFFFF).")>
    Public Property FieldColorMandatory As String = "&H00FFFFFF"

    <Category("PropDialogOptions")>
    <Description("Tabelle der Eingabefelder des Dialogs
Die Felder werden in dieser Reihenfolge in dem Dialog angezeigt
- PropertyName    : Name der Eigenschaft die gelesen und geschrieben wird ('Gruppe'|'Eigenschaftname')
- PropertyTitle   : Titel der Eigenschaft auf dem Formular
- Mandatory       : es muss ein Wert eingegeben werden, wenn =True
- DefaultValue    : Standardwert, wird benutzt wenn der Eigenschaftswert leer ist (optional)
- FilenameConnect : Wenn = True, dann wird eine Schaltfläche neben dem Eingabefeld angezeigt, die den Name der Datei in das Eingabefeld übernimmt
- FieldOptions    : Optionen für das Eingabefeld, mögliche Werte (durch ';' getrennt:
     (leer)   : Standard Eingabefeld
     NOASM    : Feld wird bei Baugruppen deaktiviert
     NODFT    : Feld wird bei Zeichnungen deaktiviert
     MATERIAL : Feld ist mit der Materialtabelle verknüpft, erzeugt eine Liste mit den Materialien aus der Solid Edge Materialtabelle
 			     Ist automatisch für Draft und Assembly Dateien deaktiviert")>
    Public Property DialogFields As New List(Of DialogField)


    <Category("MappingOptions")>
    <Description("Bedingte Kombination von Datei Eigenschaftswerten
Wenn die Bedingung KeyProperty zu trifft, dann wird die definierte Ersetzung ausgeführt. Die Bedingung kann auch leer sein, dann wird immer in die Zieleigenschaft geschrieben
Bedingung: Eigenschaftsgruppe | Eigenschaft | (optional) Wert
Wenn NoDialogWhenKeyMatch=True, dann wird kein Eigenschaftendialog angezeigt, wenn die Bedingung zutrifft.
Die Zieleigenschaftwert wird durch den zusammengesetzten Wert ersetzt
Beispiel:
  Mapping='Custom|PLMDokumentnummer:<SummaryInformation|Stichwörter>   <DocumentSummaryInformation|Kategorie>'
  Werte:    Stichwörter='Hallo', Kategorie='Welt'
  Ergebnis: PLMDokumentnummer='Hallo    Welt'")>
    Public Property PropertyMappings As New List(Of MappingDefinition)


    <Category("MappingOptions")>
    <Description("Material Namen, die als nicht zugewiesenes Material (kein Material) gewertet werden.
(die einzelnen Werte werden durch das Zeichen ""|"" getrennt)
Siehe auch Sonderbehandlung Material in liesmich_AdvProp.txt 
Alle Materialnamen die einem Eintrag in dieser Liste entsprechen, werden als ""nicht zugewiesenes Material"" behandelt.")>
    Public Property MaterialEmptyTexts As String = ".|-"


    ''' <summary>
    ''' GetUserByName returns this value when the User table has entries but none match the login
    ''' name.
    ''' </summary>
    <Category("User Translations")>
    <Description("Dieser Name wird gesetzt, wenn der Windows Name nicht in der Tabelle gefunden wird.")>
    Public Property StandardUsername As String = "N.N."

    <Category("User Translations")>
    <Description("Benutzernamen Tabelle, wird nur mit dem Eigenschaftsdialog benutzt.
Der Windows Anmeldename wird durch den TranslatedUserName der Tabelle ersetzt.
Beim Windows Namen wird nicht auf Groß/Kleinschreibung geachtet!
Der Name wird in die Eigenschaft 'Autor' geschrieben.
Das passiert nur beim ersten Speichern der Datei oder wenn der Wert in 'Autor' leer ist.")>
    Public Property User As New List(Of UserTranslation)

    ''' <summary>
    ''' Walks User in list order and returns the TranslatedUserName of the first entry whose
    ''' WindowsUserName matches, ignoring case. For example, with one entry "abc"→"Abc User", "ABC"
    ''' gives "Abc User" and "xyz" gives "N.N.". If the table has entries, a Nothing argument or a
    ''' Nothing WindowsUserName throws at ToLower.
    ''' </summary>
    Public Function GetUserByName(ByVal sUsername As String) As String
        ' An empty table turns translation off, so the login name passes through unchanged and
        ' StandardUsername is not used.
        If User.Count > 0 Then
            For Each oUser As UserTranslation In User
                ' Both sides are lowercased with the current culture before comparing. When names
                ' repeat, the earliest entry wins.
                If oUser.WindowsUserName.ToLower = sUsername.ToLower Then Return oUser.TranslatedUserName
            Next
            ' Reached only when the table is non-empty and no entry matched.
            Return StandardUsername
        Else
            Return sUsername
        End If
    End Function


End Class

''' <summary>
''' One row of PropertyMappings, pairing a condition with the composed text for the target property.
''' </summary>
Public Class MappingDefinition
    <Description("Condition Property/ProperyValue")>
    Public Property KeyProperty As String
    <Description("Mapping, combine the source string to get the result for the target property")>
    Public Property Mapping As String
    <Description("if true, do not show a message if the Key property is not found ")>
    Public Property NoDialogWhenKeyMatch As Boolean
    ''' <summary>
    ''' Leaves KeyProperty and Mapping as Nothing and NoDialogWhenKeyMatch as False.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal Key As String, ByVal MappingText As String, ByVal NoDialog As Boolean)
        KeyProperty = Key
        Mapping = MappingText
        NoDialogWhenKeyMatch = NoDialog
    End Sub
    ''' <summary>
    ''' Key "Custom|Type", Mapping "X" and True give "IF &lt;Custom|Type&gt; THEN &lt;X&gt; (
    ''' Dialog=True )". Dialog shows NoDialogWhenKeyMatch, so True here means no dialog.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("IF <{0}> THEN <{1}> ( Dialog={2} )", KeyProperty, Mapping, NoDialogWhenKeyMatch)
    End Function
End Class

''' <summary>
''' One row of DialogFields. The list position decides where the field appears in the dialog.
''' </summary>
Public Class DialogField
    Public Property PropertyName As String
    Public Property PropertyTitle As String
    Public Property Mandatory As Boolean
    Public Property DefaultValue As String
    Public Property FilenameConnect As Boolean
    Public Property FieldOptions As String


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies each argument into the matching property. Me. is needed where a parameter name
    ''' shadows a property.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Title As String, ByVal Mandatory As Boolean, ByVal DefaultValue As String, ByVal FileConnect As Boolean, ByVal Options As String)
        PropertyName = Name
        PropertyTitle = Title
        Me.Mandatory = Mandatory
        Me.DefaultValue = DefaultValue
        FilenameConnect = FileConnect
        FieldOptions = Options
    End Sub

    ''' <summary>
    ''' Shows the on-form title first, then the source property name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("<{0}> from <{1}>", PropertyTitle, PropertyName)
    End Function
End Class

''' <summary>
''' One row of the User table, mapping a login name to the name written as author.
''' </summary>
Public Class UserTranslation
    <Description("Anmeldename des Anwenders")>
    Public Property WindowsUserName As String
    <Description("Übersetzter Name des Anwenders")>
    Public Property TranslatedUserName As String


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Splits the combined text on Seperator and uses only the first two parts. For example,
    ''' "ABC;Abc User" with ';' gives "abc" and "Abc User", and "a;b;c" drops "c". String.Split
    ''' always returns at least one element, so for non-null input the length check passes. Text
    ''' with no separator gets "missing user name", and a Nothing string throws.
    ''' </summary>
    Public Sub New(ByVal CombinedString As String, ByVal Seperator As Char)
        Dim sParts As String() = CombinedString.Split(Seperator)
        If sParts.Length > 0 Then
            ' Stored already lowercased; GetUserByName lowercases it again when comparing.
            WindowsUserName = sParts(0).ToLower
            If sParts.Length < 2 Then
                TranslatedUserName = "missing user name"
            Else
                TranslatedUserName = sParts(1)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Produces "Trans. user:&lt;login&gt; to:&lt;translated&gt;", with Nothing values shown as
    ''' empty between the brackets.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Trans. user:<{0}> to:<{1}>", WindowsUserName, TranslatedUserName)
    End Function
End Class
