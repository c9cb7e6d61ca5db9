''' <summary>
''' Klasse, die alle übersetzungsrelevanten Konstanten und Logiken (inkl. Dateihandling) enthält
''' </summary>
Friend Class ToolTranslations
    Public Const TRAN_FILE_NAME As String = "Translations.xml"

#Region "Translation-File"

    ''' <summary>
    ''' Übersetzungsdicitonary initialisieren
    ''' </summary>
    ''' <param name="GlobalPath">Pfad, in dem die Datei liegen soll</param>
    Public Shared Function InitTranslationFile(ByVal GlobalPath As String, ByVal CategoryName As String) As LangTranslations
        ' The file name is fixed, so tools sharing GlobalPath share one file, each under its own
        ' category.
        Dim TranlationsFile As String = System.IO.Path.Combine(GlobalPath, TRAN_FILE_NAME)
        Dim trans As LangTranslations = Nothing
        Dim TransInit As LangTranslationsInit = Nothing
        ' Sprachdatei erstellen
        If Not System.IO.File.Exists(TranlationsFile) Then GenerateBaseLangDictionary(TranlationsFile)
        ' Sprachdatei vorhanden
        If System.IO.File.Exists(TranlationsFile) Then
            trans = New LangTranslations(TranlationsFile)
            ' A category missing from the file gets texts in DE, EN and FR. The file is then saved
            ' and read again, so the returned object holds the new rows.
            If Not trans Is Nothing And trans.HasCategory(CategoryName) = False Then
                TransInit = New LangTranslationsInit(TranlationsFile)
                TransInit.AddCategory(CategoryName)
                Dim langNls As Framework.Text.NLS = GetLanguageNLS("DE")
                GenerateToolDictionary(TransInit, CategoryName, "DE", langNls)
                langNls = GetLanguageNLS("EN")
                GenerateToolDictionary(TransInit, CategoryName, "EN", langNls)
                langNls = GetLanguageNLS("FR")
                GenerateToolDictionary(TransInit, CategoryName, "FR", langNls)
                TransInit.SaveToXMLFile(TranlationsFile, True)
                Return New LangTranslations(TranlationsFile)
            Else
                Return trans
            End If
        End If
        ' This is reached only when no file exists even after trying to create it.
        Return Nothing
    End Function

    ''' <summary>
    ''' Initialisierung des Basis Sprach Wörterbuches
    ''' </summary>
    ''' <param name="Filename">Pfad des Files</param>
    Private Shared Function GenerateBaseLangDictionary(ByVal Filename As String) As LangTranslationsInit
        Dim trans As New LangTranslationsInit()
        ' Anfügen der aktuellen Sprache 1
        trans.AddLanguage("EN", "en_US")
        trans.AddLanguage("DE", "de_DE")
        trans.AddLanguage("FR", "fr_FR")
        ' Übersetzung hinzufügen für interne Parameter
        trans.AddCategoryTranslation("INTERN", "EN", "Intern")
        trans.AddCategoryTranslation("INTERN", "DE", "Internal")
        trans.AddCategoryTranslation("INTERN", "FR", "Interne")
        ' Datei schreiben
        trans.SaveToXMLFile(Filename, True)
        ' Returns Nothing when the file was not written.
        If Not System.IO.File.Exists(Filename) Then
            trans = Nothing
        End If
        Return trans
    End Function

    ''' <summary>
    ''' fügt ein Wörterbuch für ein Tool hinzu, sofern eines mit dem Namen noch nicht existiert.
    ''' </summary>
    ''' <param name="CategoryName">Name der zu erstellenden Übersetzungskategorie</param>
    ''' <param name="LangName">Zu übersetzende Sprache</param>
    ''' <param name="ThisNLS">Sprache als NLS</param>
    Private Shared Sub GenerateToolDictionary(ByRef Trans As LangTranslationsInit, ByVal CategoryName As String, ByVal LangName As String, ByVal ThisNLS As Framework.Text.NLS)
        ' Übersetztung hinzufügen
        Dim err As Integer
        ' If the NLS source for a language could not be loaded, no texts are added for that
        ' language.
        If Not ThisNLS Is Nothing Then
            Dim LangNLS As Framework.Text.NLS = GetLanguageNLS(LangName)
            Trans.AddCategoryTranslation(CategoryName, LangName, ThisNLS.GetNLString("VALRETIATool.ToolName", err))
            ' Writes keywords Header1 to Header5 from the NLS entries Table.Header1 to
            ' Table.Header5.
            For i = 1 To 5
                Trans.AddTranslation(CategoryName, LangName, "Header" & i.ToString, ThisNLS.GetNLString("Table.Header" & i.ToString, err))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Initialisierung einer Sprache
    ''' </summary>
    ''' <param name="lang">Sprache z.B. EN....</param>
    Private Shared Function GetLanguageNLS(ByVal lang As String) As Framework.Text.NLS
        If String.IsNullOrEmpty(lang) Then Return Nothing
        Dim languageFile As String = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        Dim langNls As New Framework.Text.NLS("ClsTab", lang, ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath))
        ' Any error text from loading counts as failure. The caller then gets Nothing and skips
        ' that language.
        If Not langNls.LastError = "" Then
            Return Nothing
        Else
            Return langNls
        End If
    End Function

#End Region

End Class
