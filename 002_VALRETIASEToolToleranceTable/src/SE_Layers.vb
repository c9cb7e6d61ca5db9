' Caches a draft sheet's layers as DraftLayer objects, tracks the active layer and controls which
' language layers are visible. ReadLayers builds the cache and a map from each language code to
' the first layer carrying it; LanguageLayers, LanguageNames and ActiveLanguageNameIndex all read
' that map. PushLayers snapshots the cached visibility and active name, and PopLayers writes them
' back to a sheet. A push must therefore come before a pop for anything to be restored.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA

''' <summary>
''' T is created by reflection with a Layer and its 1-based index, so any type used here needs a
''' constructor taking exactly those arguments.
''' </summary>
Friend Class SE_Layers(Of T As {DraftLayer})
    Private _DraftLayers As List(Of T)
    Private _ActiveLayerName As String
    Private _BackupLayers As List(Of T)
    Private _BackupActiveLayer As String = ""
    ''' <summary>
    ''' Maps a language code to the 1-based position of the first layer with that code; later layers
    ''' with the same code are not recorded.
    ''' </summary>
    Private _UniqueLanguages As Dictionary(Of String, Integer)
    Sub New(ByVal DraftSheet As SolidEdgeDraft_VALRETIA.Sheet)
        ReadLayers(DraftSheet)
    End Sub

    Friend ReadOnly Property ActiveLayer As String
        Get
            Return _ActiveLayerName
        End Get
    End Property

    Friend ReadOnly Property DraftLayers As List(Of T)
        Get
            Return _DraftLayers
        End Get
    End Property

    Friend ReadOnly Property LanguageLayers As List(Of T)
        Get
            Dim Langs As New List(Of T)
            For Each Lang As Integer In _UniqueLanguages.Values
                ' Stored positions are 1-based, so one is subtracted; e.g. an entry EN mapped to 2
                ' returns the second cached layer.
                Langs.Add(_DraftLayers(Lang - 1))
            Next
            Return Langs
        End Get
    End Property

    Friend ReadOnly Property ActiveLanguageNameIndex As Integer
        Get
            ' Gives the position in LanguageNames of the first visible language layer's code, or
            ' -1 when no language layer is visible.
            For Each Layer As DraftLayer In _DraftLayers
                If Layer.IsLanguageLayer And Layer.Visible Then
                    Return _UniqueLanguages.Keys.ToList.IndexOf(Layer.Language)
                End If
            Next
            Return -1
        End Get
    End Property

    Friend ReadOnly Property LanguageNames As List(Of String)
        Get
            Return _UniqueLanguages.Keys.ToList
        End Get
    End Property

    Friend ReadOnly Property LayersPushed As Boolean
        Get
            ' True between PushLayers and PopLayers, because PopLayers resets the saved name to
            ' empty.
            Return Not String.IsNullOrEmpty(_BackupActiveLayer)
        End Get
    End Property

    Friend Sub ReadLayers(ByVal DraftSheet As Sheet)
        Dim Layers As Layers = DraftSheet.Layers
        _DraftLayers = New List(Of T)
        _UniqueLanguages = New Dictionary(Of String, Integer)
        Dim i As Integer
        ' The active name and both collections are rebuilt from the sheet, replacing any earlier
        ' cache, including a name set by ActivateLayer.
        _ActiveLayerName = Layers.ActiveLayer.Name
        For i = 1 To Layers.Count
            Dim theLayer As T = DirectCast(Activator.CreateInstance(GetType(T), {Layers.Item(i), i}), T)
            _DraftLayers.Add(theLayer)
            If theLayer.IsLanguageLayer Then
                If Not _UniqueLanguages.ContainsKey(theLayer.Language) Then
                    _UniqueLanguages.Add(theLayer.Language, i)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies references only. DraftLayer values are fixed when ReadLayers runs, so the snapshot
    ''' holds visibility as of the last read, not the sheet's state at push time.
    ''' </summary>
    Friend Sub PushLayers() 'Push the layers on the stack
        _BackupActiveLayer = _ActiveLayerName
        _BackupLayers = New List(Of T)
        For Each layer As T In _DraftLayers
            _BackupLayers.Add(layer)
        Next
    End Sub

    ''' <summary>
    ''' Reactivates the saved layer, then sets Show on each sheet layer whose name matches a saved
    ''' one; sheet layers not in the snapshot keep their visibility. Clearing the saved name
    ''' afterwards makes a second pop do nothing.
    ''' </summary>
    Sub PopLayers(ByVal DraftSheet As Sheet)
        Dim LayerName As String = ""
        If _BackupActiveLayer <> "" Then 'is there something to restore?
            ActivateLayer(DraftSheet, _BackupActiveLayer)
            For i = 1 To DraftSheet.Layers.Count
                LayerName = DraftSheet.Layers.Item(i).Name
                For Each BackupLayer As T In _BackupLayers
                    If LayerName = BackupLayer.Name Then
                        DraftSheet.Layers.Item(i).Show = BackupLayer.Visible
                        Exit For
                    End If
                Next
            Next
            _BackupLayers.Clear()
            _BackupActiveLayer = ""
        End If
    End Sub

    Sub Add(ByVal DraftSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal LayerName As String)
        'Check if layer already exists
        If LayerNameExists(LayerName) Then Exit Sub
        ' LayerNameExists checks the cache with an exact, case-sensitive match. After adding, the
        ' new layer is activated and the cache is reread so that it includes the new layer.
        DraftSheet.Layers.Add(LayerName)
        ActivateLayer(DraftSheet, LayerName)
        ReadLayers(DraftSheet)

    End Sub

    Friend Function LookupByName(DraftSheet As Sheet, ByVal LayerName As String) As SolidEdgeFramework_VALRETIA.Layer
        Dim layers = DraftSheet.Layers.OfType(Of SolidEdgeFramework_VALRETIA.Layer)
        ' Matching ignores case here, unlike ActivateLayer and LayerNameExists, which compare
        ' names exactly.
        LayerName = LayerName.ToLower
        Dim theLayer = layers.FirstOrDefault(Function(l) l.Name.ToLower = LayerName)
        If theLayer IsNot Nothing Then
            Return theLayer
        Else
            Return Nothing
        End If
    End Function

    Friend Function ActivateLayer(ByVal DraftSheet As SolidEdgeDraft_VALRETIA.Sheet, ByVal LayerName As String) As Boolean
        ' When the cached active name already equals LayerName, the sheet is not touched and True
        ' is returned. Otherwise the layer is activated and made visible, and False means no layer
        ' had that exact name.
        If _ActiveLayerName = LayerName Then Return True
        Dim TheLayer As SolidEdgeFramework_VALRETIA.Layer
        TheLayer = DraftSheet.Layers.OfType(Of SolidEdgeFramework_VALRETIA.Layer).FirstOrDefault(Function(l) l.Name = LayerName)
        If TheLayer IsNot Nothing Then
            TheLayer.Activate()
            TheLayer.Show = True
            _ActiveLayerName = LayerName
            Return True
        Else
            Return False
        End If
    End Function

    Friend Sub ShowLanguage(ByVal DraftSheet As Sheet, ByVal LayerLanguage As String)
        'Language layer visibility control
        ShowLangLayerForSheet(DraftSheet, LayerLanguage)
        ' The background sheet is processed with errors ignored, and each drawing view's own sheet
        ' is processed too, so the choice applies across all of them.
        Try
            ShowLangLayerForSheet(DraftSheet.Background, LayerLanguage)
        Catch ex As Exception
        End Try
        ShowLangLayerForSheet(DraftSheet, LayerLanguage)

        For Each theDV As DrawingView In DraftSheet.DrawingViews
            ShowLangLayerForSheet(theDV.Sheet, LayerLanguage)
        Next

    End Sub

    ''' <summary>
    ''' Matches each cached language layer by exact name in the given sheet's layers; a match is
    ''' shown in that sheet's context when its code equals LayerLanguage and hidden otherwise. Codes
    ''' are stored upper-case, so LayerLanguage must be upper-case to match, e.g. EN rather than en.
    ''' </summary>
    Private Sub ShowLangLayerForSheet(ByVal DraftSheet As Sheet, ByVal LayerLanguage As String)
        If DraftLayers Is Nothing Then Exit Sub
        Dim layers = DraftSheet.Layers.OfType(Of SolidEdgeFramework_VALRETIA.Layer)
        For Each layer In _DraftLayers
            If layer.IsLanguageLayer Then
                'Language layer
                Dim theLayer = layers.FirstOrDefault(Function(l) l.Name = layer.Name)
                If theLayer IsNot Nothing Then
                    If layer.Language = LayerLanguage Then
                        theLayer.ShowInContext(DraftSheet)
                    Else
                        theLayer.HideInContext(DraftSheet)
                    End If
                End If
            End If
        Next
    End Sub

    Friend Function LayerNameExists(ByVal LayerName As String) As Boolean
        Dim theLayer = _DraftLayers.FirstOrDefault(Function(l) l.Name = LayerName)
        Return (Not theLayer Is Nothing)
    End Function
End Class

Friend Class DraftLayer
    Private _Visible As Boolean
    Private _Name As String
    Private _Lang As String
    Private _Index As Integer

    Private Sub New()

    End Sub

    ''' <summary>
    ''' GetLanguageFromName is overridable and called here, so a subclass's rules already apply
    ''' while this constructor runs.
    ''' </summary>
    Sub New(ByVal theLayer As SolidEdgeFramework_VALRETIA.Layer, ByVal Index As Integer)
        _Name = theLayer.Name
        _Lang = GetLanguageFromName(_Name)
        _Index = Index
        _Visible = theLayer.Show
    End Sub

    Public ReadOnly Property Visible As Boolean
        Get
            Return _Visible
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Language() As String
        Get
            Return _Lang
        End Get
    End Property

    Public ReadOnly Property IsLanguageLayer() As Boolean
        Get
            Return IsLanguageLayerName(_Name)
        End Get
    End Property

    ''' <summary>
    ''' A language layer name is exactly two letters: EN qualifies, while E1 and ENG do not.
    ''' </summary>
    Overridable Function IsLanguageLayerName(Name As String) As Boolean
        'Must have two caractere else not a language layer
        If Name.Length = 2 Then
            Dim check = Name.ToCharArray
            If Char.IsLetter(check(0)) And Char.IsLetter(check(1)) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Overridable Function GetLanguageFromName(Name As String) As String
        'Must have two caractere else not a language layer
        If IsLanguageLayerName(Name) Then Return Name.ToUpper()
        Return ""
    End Function
End Class

Friend Class MyDraftLayer
    Inherits DraftLayer

    Sub New(theLayer As SolidEdgeFramework_VALRETIA.Layer, Index As Integer)
        MyBase.New(theLayer, Index)
    End Sub

    ''' <summary>
    ''' Names longer than two characters qualify when the third is an underscore and the first two
    ''' are letters, e.g. fr_notes gives language FR; shorter names follow the base rule.
    ''' </summary>
    Public Overrides Function IsLanguageLayerName(Name As String) As Boolean
        If Name.Length > 2 Then
            If Name.Chars(2) = CChar("_") Then
                Return MyBase.IsLanguageLayerName(Name.Substring(0, 2))
            Else
                Return False
            End If
        Else
            Return MyBase.IsLanguageLayerName(Name)
        End If

    End Function

    Public Overrides Function GetLanguageFromName(Name As String) As String
        If IsLanguageLayerName(Name) Then
            Return Name.Substring(0, 2).ToUpper
        Else
            Return MyBase.GetLanguageFromName(Name)
        End If
    End Function
End Class
