' Holds a multilingual text table in a DataSet with three tables: languages, categories and
' translations. It answers lookups of a text by category name, language name and keyword. The data
' comes either from an XML file, read in the public constructor, or from a base set built in code
' by the protected constructor; that base set adds one language, one category and one translation
' and ties the translations to both other tables. GetTranslation first turns the category and
' language names into their ids through CategoryIndex and LanguageIndex, then filters the
' translation rows on both ids and the keyword.
Imports System.Linq

''' <summary>
''' Klasse zur Verwaltung der Mehrsprachigkeit
''' </summary>
Public Class LangTranslations

#Region "Initialisierung"

    ''' <summary>
    ''' Table and column names shared by the schema built in code and by every lookup. A file read
    ''' in the public constructor must use the same names, or the lookups find no such table or
    ''' column.
    ''' </summary>
    Protected Const DT_LAN As String = "P_Languages"
    Protected Const DF_LAN_ID As String = "LangID"
    Protected Const DF_LAN_LOC As String = "LocalName"
    Protected Const DF_LAN_LOC_NAME As String = "LongLocalName"
    Protected Const DT_CAT As String = "P_Categories"
    Protected Const DF_CAT_ID As String = "CatID"
    Protected Const DF_CAT_NAME As String = "CategoryName"
    Protected Const DT_TRAN As String = "P_Translations"
    Protected Const DF_TRAN_CAT_ID As String = "CategoryID"
    Protected Const DF_TRAN_LAN_ID As String = "LangID"
    Protected Const DF_TRAN_KEY As String = "Keyword"
    Protected Const DF_TRAN_TEXT As String = "LocalText"


#End Region


#Region "Initialisierung"


    ' Container : DataSet der die Information enthält welcher Daten im Einzelnen enthält
    Private _DS As DataSet
    ''' <summary>
    ''' Stays empty when the table was built in code or when the given file did not exist.
    ''' </summary>
    Protected _SourceFile As String = ""
    Protected _DataChanged As Boolean = False

    ''' <summary>
    ''' Initialisiert eine neue leere Tabelle
    ''' </summary>
    Protected Sub New()
        _DataChanged = False
        _DS = CreateBaseDataset()
    End Sub

    ''' <summary>
    ''' Initialisiert die Übersetzungstabelle und lädt die Daten aus dem Quellfile
    ''' </summary>
    ''' <param name="DataSetFile">Pfad der Datendatei</param>
    Public Sub New(ByVal DataSetFile As String)
        _DataChanged = False
        ' If the path is empty or the file is missing, _DS stays Nothing and _SourceFile stays
        ' empty. The counts and index lookups then fail on the missing DataSet, and GetTranslation
        ' throws ArgumentNullException.
        If Not String.IsNullOrEmpty(DataSetFile) Then
            If System.IO.File.Exists(DataSetFile) Then
                _DS = New DataSet
                ' The lookups read the id columns with Field(Of Integer), so the file has to yield
                ' integer id columns, which it does when it carries its schema.
                _DS.ReadXml(DataSetFile)
                _SourceFile = DataSetFile
            End If
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gibt den Datensatz zurück
    ''' </summary>
    Public ReadOnly Property Dataset() As DataSet
        Get
            Return _DS
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Datei zurück, in der die Übersetzungen enthalten sind.
    ''' </summary>
    Public ReadOnly Property SourceFile() As String
        Get
            Return _SourceFile
        End Get
    End Property

    ''' <summary>
    ''' Gibt an, ob an der Datentabelle Änderungen vorgenommen wurden
    ''' </summary>
    Public ReadOnly Property DataChanged() As Boolean
        Get
            Return _DataChanged
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Anzahl der in der Tabelle enthaltenen Tool-Informationen zurück.
    ''' </summary>
    Public ReadOnly Property CategoryCount() As Integer
        Get
            Return (_DS.Tables(DT_CAT).Rows.Count)
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Anzahl der in der Tabelle enthaltenen Tool-Informationen zurück.
    ''' </summary>
    Public ReadOnly Property LanguageCount() As Integer
        Get
            Return (_DS.Tables(DT_LAN).Rows.Count)
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Anzahl der in der Tabelle enthaltenen Gültigkeiten zurück.
    ''' </summary>
    Public ReadOnly Property TranslationCount() As Integer
        Get
            Return (_DS.Tables(DT_TRAN).Rows.Count)
        End Get
    End Property

    ''' <summary>
    ''' Default property, so trans("INTERN") is shorthand for HasCategory. A match with id 0 counts,
    ''' because the test is &gt;= 0.
    ''' </summary>
    Default Public ReadOnly Property HasCategory(ByVal CatName As String) As Boolean
        Get
            Return (CategoryIndex(CatName) >= 0)
        End Get
    End Property

    Public ReadOnly Property HasLanguage(ByVal LangName As String) As Boolean
        Get
            ' A language only counts when its id is above 0. A name that is not found gives -1.
            Return (LanguageIndex(LangName) > 0)
        End Get
    End Property

    Public ReadOnly Property Language(ByVal index As Integer) As String
        Get
            ' Index 1 builds the filter LangID = '1', which compares the quoted value with the
            ' integer id column. If no row matches, lview(0) throws, so the index must exist.
            Dim lfilter As String = String.Format("{0} = '{1}'", DF_LAN_ID, index.ToString)
            Dim lSorting As String = DF_LAN_ID
            Dim lview As New DataView(_DS.Tables(DT_LAN),
                                      lfilter,
                                      lSorting,
                                      DataViewRowState.CurrentRows)
            Return lview(0).Item(DF_LAN_LOC).ToString
        End Get
    End Property

    Public ReadOnly Property Category(ByVal index As Integer) As String
        Get
            ' Same scheme as Language, on the category table. In the base data, index 0 gives
            ' INTERN.
            Dim lfilter As String = String.Format("{0} = '{1}'", DF_CAT_ID, index.ToString)
            Dim lSorting As String = DF_CAT_ID
            Dim lview As New DataView(_DS.Tables(DT_CAT),
                                      lfilter,
                                      lSorting,
                                      DataViewRowState.CurrentRows)
            Return lview(0).Item(DF_CAT_NAME).ToString
        End Get
    End Property

#End Region

#Region "Class-Methods"

    Public Function CategoryIndex(ByVal CatName As String) As Integer
        ' The search name is upper-cased but the stored name is not, so stored category names must
        ' be upper case to match. For example, "intern" finds the built-in INTERN row and returns
        ' 0.
        Dim queryCategories = From L As DataRow In _DS.Tables(DT_CAT) Where L.Field(Of String)(DF_CAT_NAME) = CatName.ToUpper
        If queryCategories.Count > 0 Then
            Return queryCategories.First.Field(Of Integer)(DF_CAT_ID)
        End If
        ' -1 means not found, so real category ids start at 0.
        Return -1
    End Function

    Public Function LanguageIndex(ByVal LangName As String) As Integer
        ' Matches the short LocalName column, such as EN, and not the long name such as en_US,
        ' again after upper-casing the argument.
        Dim queryLanguages = From L As DataRow In _DS.Tables(DT_LAN) Where L.Field(Of String)(DF_LAN_LOC) = LangName.ToUpper
        If queryLanguages.Count > 0 Then
            Return queryLanguages.First.Field(Of Integer)(DF_LAN_ID)
        End If
        Return -1
    End Function

    Public Function DoTranslation(ByVal CatName As String, ByVal LangLocal As String, ByVal Key As String) As String
        Return GetTranslation(CatName, LangLocal, Key)
    End Function

    Public Function GetTranslation(ByVal CatName As String, ByVal LangLocal As String, ByVal Key As String) As String
        If _DS Is Nothing Then
            Throw New ArgumentNullException
        Else
            Dim iCat As Integer = CategoryIndex(CatName)
            Dim iLang As Integer = LanguageIndex(LangLocal)
            ' VB's non-short-circuit Or is used here, though both indexes are already computed. An
            ' unknown category or language yields an empty string instead of an exception.
            If iCat < 0 Or iLang < 0 Then
                ' Diese Übersetzung ist nicht vorhanden
                Return ""
            Else
                ' DF_LAN_ID holds "LangID", the same name as DF_TRAN_LAN_ID, so this reads the
                ' translation row's language column. Example with the base data: category INTERN
                ' (0), language EN (1) and key "INTERN" give "Intern".
                Dim queryTexts = From L As DataRow In _DS.Tables(DT_TRAN) Where L.Field(Of Integer)(DF_TRAN_CAT_ID) = iCat And L.Field(Of Integer)(DF_LAN_ID) = iLang And L.Field(Of String)(DF_TRAN_KEY) = Key
                If queryTexts.Count > 0 Then
                    ' In the table built in code, the primary key on category, language and
                    ' keyword allows at most one row, so First is the single match.
                    Return queryTexts.First.Field(Of String)(DF_TRAN_TEXT)
                Else
                    Return ""
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds categories, languages and translations in that order. The two relations, created with
    ''' constraints, make the translation's category id and language id foreign keys, so each
    ''' translation row needs an existing category and language.
    ''' </summary>
    Private Function CreateBaseDataset() As DataSet
        Dim DS As New DataSet
        Dim TLangage As DataTable = GetLanguagesTable
        Dim TCategories As DataTable = GetCategoriesTable
        Dim TTranslations As DataTable = GetTranslationsTable
        DS.Tables.Add(TCategories)
        DS.Tables.Add(TLangage)
        DS.Tables.Add(TTranslations)
        DS.Relations.Add("CategoryTranslations", New DataColumn() {TCategories.Columns(0)}, New DataColumn() {TTranslations.Columns(0)}, True)
        DS.Relations.Add("LanguageTranslations", New DataColumn() {TLangage.Columns(0)}, New DataColumn() {TTranslations.Columns(1)}, True)
        Return DS
    End Function

    Private Function GetLanguagesTable() As DataTable
        Dim TabLang As New DataTable
        TabLang.TableName = DT_LAN
        TabLang.Columns.Add(New DataColumn(DF_LAN_ID, Type.GetType("System.Int32")))
        TabLang.Columns.Add(New DataColumn(DF_LAN_LOC, Type.GetType("System.String")))
        TabLang.Columns.Add(New DataColumn(DF_LAN_LOC_NAME, Type.GetType("System.String")))
        TabLang.PrimaryKey = New DataColumn() {TabLang.Columns(0)}
        ' Daten zuordnen
        TabLang.Rows.Add(New Object() {1, "EN", "en_US"})
        ' Marks the seed row as unchanged, so it does not show up later as an added row.
        TabLang.AcceptChanges()
        Return TabLang
    End Function

    Private Function GetCategoriesTable() As DataTable
        Dim TabCat As New DataTable
        TabCat.TableName = DT_CAT
        TabCat.Columns.Add(New DataColumn(DF_CAT_ID, Type.GetType("System.Int32")))
        TabCat.Columns.Add(New DataColumn(DF_CAT_NAME, Type.GetType("System.String")))
        TabCat.PrimaryKey = New DataColumn() {TabCat.Columns(0)}
        ' Daten zuordnen
        TabCat.Rows.Add(New Object() {0, "INTERN"})
        TabCat.AcceptChanges()
        Return TabCat
    End Function

    Private Function GetTranslationsTable() As DataTable
        Dim TabTrans As New DataTable
        TabTrans.TableName = DT_TRAN
        TabTrans.Columns.Add(New DataColumn(DF_TRAN_CAT_ID, Type.GetType("System.Int32")))
        TabTrans.Columns.Add(New DataColumn(DF_TRAN_LAN_ID, Type.GetType("System.Int32")))
        TabTrans.Columns.Add(New DataColumn(DF_TRAN_KEY, Type.GetType("System.String")))
        TabTrans.Columns.Add(New DataColumn(DF_TRAN_TEXT, Type.GetType("System.String")))
        ' Composite key of category, language and keyword: each keyword has one text per category
        ' and language, and adding a duplicate throws.
        TabTrans.PrimaryKey = New DataColumn() {TabTrans.Columns(0), TabTrans.Columns(1), TabTrans.Columns(2)}
        ' Daten zuordnen
        TabTrans.Rows.Add(New Object() {0, 1, "INTERN", "Intern"})
        TabTrans.AcceptChanges()
        Return TabTrans
    End Function

#End Region

End Class
