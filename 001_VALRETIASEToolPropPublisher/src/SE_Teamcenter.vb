' Reads Teamcenter-related state for Solid Edge files. GetTCState asks the running application's
' TCE object which mode the session is in, and it also fills the module-level CachePath as it
' goes. IxfInfo loads the item, revision, dataset and check-out data from the XML file that sits
' next to a Solid Edge file and exposes that data through read-only properties.
' GetTCTypeDictionary finds an admin XML file relative to the PDM cache path and turns it into a
' lookup table, while GetDocumentID and GetDatasetNameFromFilename each wrap one TCE call. Every
' routine swallows its exceptions, so callers get empty, partial or default results instead of
' errors.
Imports System.IO
Imports System.Xml

Friend Module SE_Teamcenter

#Region " Declarations "
   ''' <summary>
   ''' Distinct powers of two, so these flags can be combined with Or and tested one at a time with
   ''' And.
   ''' </summary>
   Private Const COImplicit As Integer = 1
   Private Const DoNotShowUnableToExportDlg As Integer = 2
   Private Const DoNotContinue As Integer = 4
   Private Const RevisionReplace As Integer = 8
   Private Const DoNotExpandAllGRMs As Integer = 16
   Private Const DownloadOnlyNon3dlinks As Integer = 32

#Region " Enums "
   ''' <summary>
   ''' Values produced by GetTCState. TeamcenterOff means Teamcenter mode is not active.
   ''' TeamcenterOn means it is active and a version is reported. UserLoggedIn additionally needs an
   ''' open document and a non-empty cache path. TeamcenterOffline means no version came back but a
   ''' cache path exists.
   ''' </summary>
   Public Enum ETCMode
      NoTeamcenter = 0
      TeamcenterOff = 1
      TeamcenterOn = 2
      TeamcenterOffline = 3
      UserLoggedIn = 4
   End Enum
#End Region

#Region " Class IxfInfo "
   '--------------------------------------------------------------------------------
   ' is used to permanently save the *.seipt information to a *.ixf.xml file
   '--------------------------------------------------------------------------------
   Friend Class IxfInfo


#Region " Declarations "
      ''' <summary>
      ''' Shared by all instances, so changing IXFFileExt affects every later ReadInfo. ReadInfo
      ''' opens the given path plus a dot plus this extension, e.g. part.par becomes part.par.xml.
      ''' </summary>
      Private Shared _IXFFileExt As String = "xml"
      Private _ItemID As String
      Private _ItemName As String
      Private _ItemType As String
      Private _ItemTypeDisplayName As String
      Private _ItemDesc As String
      Private _RevisionID As String
      Private _RevisionObjStr As String
      Private _RevisionType As String
      Private _RevisionDesc As String
      ''' <summary>
      ''' Stays Nothing when ReadInfo fails before reaching the release status, in which case
      ''' RevisionStatus returns an empty string.
      ''' </summary>
      Private _RevisionReleaseStatus As List(Of String)
      Private _DSName As String
      Private _DSDesc As String
      Private _FileTCDateSeconds As Integer
      Private _CheckedOut As Boolean = False
      Private _checkedOutOther As Boolean = False
      Private _CheckedOutUser As String = ""
#End Region

      ''' <summary>
      ''' Private so an instance can only be created from a file path.
      ''' </summary>
      Private Sub New()
      End Sub

#Region " Constructor "
      ''' <summary>
      ''' Does not throw for a missing or malformed file; unread properties simply stay Nothing or
      ''' at their defaults.
      ''' </summary>
      Public Sub New(ByVal FileName As String)
         Me.ReadInfo(FileName)
      End Sub
#End Region

#Region " Properties "
      Friend Shared Property IXFFileExt() As String
         Get
            Return _IXFFileExt
         End Get
         Set(ByVal value As String)
            _IXFFileExt = value
         End Set
      End Property

      Public ReadOnly Property ItemID() As String
         Get
            Return _ItemID
         End Get
      End Property

      Public ReadOnly Property ItemName() As String
         Get
            Return _ItemName
         End Get
      End Property

      Public ReadOnly Property ItemType() As String
         Get
            Return _ItemType
         End Get
      End Property

      Public ReadOnly Property ItemTypeDisplayName() As String
         Get
            Return _ItemTypeDisplayName
         End Get
      End Property

      Public ReadOnly Property ItemDescription() As String
         Get
            Return _ItemDesc
         End Get
      End Property

      Public ReadOnly Property RevisionID() As String
         Get
            Return _RevisionID
         End Get
      End Property

      Public ReadOnly Property RevisionObjString() As String
         Get
            Return _RevisionObjStr
         End Get
      End Property

      Public ReadOnly Property RevisionType() As String
         Get
            Return _RevisionType
         End Get
      End Property

      Public ReadOnly Property RevisionDescription() As String
         Get
            Return _RevisionDesc
         End Get
      End Property

      Public ReadOnly Property RevisionStatusList() As List(Of String)
         Get
            Return _RevisionReleaseStatus
         End Get
      End Property

      ''' <summary>
      ''' Joins all entries with semicolons, e.g. the list Released, Frozen gives Released;Frozen.
      ''' ReadInfo stores a single entry, so the result is normally that one value or an empty
      ''' string.
      ''' </summary>
      Public ReadOnly Property RevisionStatus() As String
         Get
            Dim result As String = ""
            If (_RevisionReleaseStatus IsNot Nothing AndAlso _RevisionReleaseStatus.Count > 0) Then
               result = _RevisionReleaseStatus.Item(0)
               If (_RevisionReleaseStatus.Count > 1) Then
                  For I As Integer = 1 To _RevisionReleaseStatus.Count - 1
                     result &= ";" & _RevisionReleaseStatus.Item(I)
                  Next
               End If
            End If
            Return result
         End Get
      End Property

      Public ReadOnly Property DSName() As String
         Get
            Return _DSName
         End Get
      End Property

      Public ReadOnly Property DSDescription() As String
         Get
            Return _DSDesc
         End Get
      End Property

      Public Property FileTCDateSeconds() As Integer
         Get
            Return _FileTCDateSeconds
         End Get
         Set(ByVal value As Integer)
            _FileTCDateSeconds = value
         End Set
      End Property
      '--------------------------------------------------------------------------------
      ' Property CheckedOut
      '--------------------------------------------------------------------------------
      Public ReadOnly Property CheckedOut() As Boolean
         Get
            Return Me._CheckedOut
         End Get
      End Property
      '--------------------------------------------------------------------------------
      ' Property CheckedOutOther
      '--------------------------------------------------------------------------------
      Public ReadOnly Property CheckedOutOther() As Boolean
         Get
            Return _checkedOutOther
         End Get
      End Property
      '--------------------------------------------------------------------------------
      ' Property CheckedOutByUser
      '--------------------------------------------------------------------------------
      Public ReadOnly Property CheckedOutByUser() As String
         Get
            Return Me._CheckedOutUser
         End Get
      End Property
#End Region

#Region " Methods ReadInfo /  WriteInfo "
      ''' <summary>
      ''' Fills the fields from the root element ixfInfo, taking item, revision and dataset data
      ''' from FileInfo/ImanInfo. Nodes read without their own Try are required. If one is absent,
      ''' the NullReferenceException jumps to the outer Catch and every field after it keeps its
      ''' default, so the object can end up partly filled.
      ''' </summary>
      Private Sub ReadInfo(ByVal SEFile As String)
         Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
         Try
            xmlDoc.Load(SEFile & "." & _IXFFileExt)
            Dim xmlRoot As System.Xml.XmlNode = xmlDoc.DocumentElement
            If (xmlRoot.Name = "ixfInfo") Then
               Dim xmlElementImanInfo As XmlElement = CType(xmlRoot.SelectSingleNode("FileInfo/ImanInfo"), XmlElement)
               Try
                  ' TCTime is optional; if it is missing or not numeric, FileTCDateSeconds stays
                  ' 0.
                  _FileTCDateSeconds = CInt(xmlRoot.SelectSingleNode("FileInfo/FileSpec").Attributes("TCTime").Value)
               Catch ex As Exception
               End Try

               _ItemID = xmlElementImanInfo.SelectSingleNode("ItemID").InnerText
               _ItemName = xmlElementImanInfo.SelectSingleNode("ItemName").InnerText
               _ItemDesc = xmlElementImanInfo.SelectSingleNode("ItemDesc").InnerText
               _ItemType = xmlElementImanInfo.SelectSingleNode("ItemType").InnerText
               ' Optional node; when it is absent the value becomes an empty string instead of
               ' aborting the read.
               Try
                  _ItemTypeDisplayName = xmlElementImanInfo.SelectSingleNode("ItemTypeDisplayName").InnerText
               Catch ex As Exception
                  _ItemTypeDisplayName = ""
               End Try

               _RevisionID = xmlElementImanInfo.SelectSingleNode("RevID").InnerText
               _RevisionDesc = xmlElementImanInfo.SelectSingleNode("ItemRevDesc").InnerText
               _RevisionType = xmlElementImanInfo.SelectSingleNode("RevType").InnerText
               _RevisionObjStr = xmlElementImanInfo.SelectSingleNode("ItemRevObjectString").InnerText

               ' Only the first ReleaseStatus child is taken. An absent list or node still adds an
               ' empty entry, so the list ends up with exactly one item.
               _RevisionReleaseStatus = New List(Of String)
               Try
                  Dim xmlnodeRelStati As XmlNode = xmlElementImanInfo.SelectSingleNode("ItemRevReleaseStatusList")
                  If (xmlnodeRelStati IsNot Nothing) Then
                     _RevisionReleaseStatus.Add(xmlnodeRelStati.SelectSingleNode("ReleaseStatus").InnerText)
                  Else
                     _RevisionReleaseStatus.Add("")
                  End If
               Catch ex As Exception
                  _RevisionReleaseStatus.Add("")
               End Try

               _DSName = xmlElementImanInfo.SelectSingleNode("DSName").InnerText
               _DSDesc = xmlElementImanInfo.SelectSingleNode("DSDesc").InnerText
               Try
                  ' Text yes sets CheckedOut, no sets CheckedOutOther, and anything else leaves
                  ' both False. The flags are assigned before the User attribute is read, so a
                  ' missing attribute keeps the flags but leaves CheckedOutByUser empty.
                  Dim checkNode As XmlNode = xmlRoot.SelectSingleNode("FileInfo/CheckedOutInConnection")
                  If (checkNode IsNot Nothing) Then
                     Dim checkedOutYN As String = checkNode.InnerText
                     _CheckedOut = (checkedOutYN = "yes")
                     _checkedOutOther = (checkedOutYN = "no")
                     _CheckedOutUser = checkNode.Attributes.GetNamedItem("User").Value
                  End If
               Catch ex As Exception
               End Try
            Else

            End If
         Catch ex As Exception

         End Try
      End Sub

      ''' <summary>
      ''' Treats tcSeconds as seconds after the epoch literal. That literal has unspecified kind,
      ''' which ToLocalTime treats as UTC, so 86400 yields one day after the epoch shifted into
      ''' local time.
      ''' </summary>
      Private Function SecondsToDate(ByVal tcSeconds As Integer) As DateTime
         Dim time As DateTime = #1/1/1970#
         Dim elapsed As TimeSpan = TimeSpan.FromSeconds(tcSeconds)
         Dim result As DateTime = time + elapsed
         Return result.ToLocalTime
      End Function
#End Region

   End Class
#End Region

#Region " Properties "
   ''' <summary>
   ''' Cleared at the start of each GetTCState call and filled with the PDM cache path when the TCE
   ''' object reports one.
   ''' </summary>
   Public CachePath As String = ""
   Public SEVersion As Integer = 100

#End Region
#End Region

#Region " Methods ReadInfo /  WriteInfo "
   '-----------------------------------------------------------------------------------------------
   ' asks the SE Application
   '
   ' February 14, 2012
   '-----------------------------------------------------------------------------------------------
   Private _TCMode As SE_Teamcenter.ETCMode = ETCMode.NoTeamcenter
   ''' <summary>
   ''' Starts at TeamcenterOff and raises the mode step by step. An exception stops the sequence,
   ''' and the mode reached so far is returned and kept in _TCMode. The cache path is asked for only
   ''' when documents are open or no version string came back, so CachePath can stay empty even in
   ''' Teamcenter mode.
   ''' </summary>
   Friend Function GetTCState(ByVal oApp As SolidEdgeFramework_VALRETIA.Application) As SE_Teamcenter.ETCMode

      Dim oTCE As SolidEdgeFramework_VALRETIA.SolidEdgeTCE = Nothing
      Dim IsTCMode As Boolean
      Dim TCVersion As String = ""
      Dim TCRevision As String = ""
      Dim oDocs As Object

      _TCMode = ETCMode.NoTeamcenter
      Try
         CachePath = "" : _TCMode = ETCMode.TeamcenterOff
         oTCE = oApp.SolidEdgeTCE
         oTCE.GetTeamCenterMode(IsTCMode)
         If (IsTCMode) Then
            oTCE.GetTeamcenterVersion(TCVersion, TCRevision)
            If (TCVersion IsNot Nothing) Then
               If (IsTCMode) Then
                  _TCMode = ETCMode.TeamcenterOn
                  oDocs = oApp.Documents
                  ' A login is inferred only when a document is open and the cache path is
                  ' non-empty; with no open documents the result stays TeamcenterOn.
                  If (oDocs.Count > 0) Then
                     oTCE.GetPDMCachePath(CachePath)
                     If (CachePath <> "") Then
                        _TCMode = ETCMode.UserLoggedIn
                     End If
                  End If
                  ' Releases the Documents collection right after use; oTCE is released in Finally
                  ' so it is freed on every exit path.
                  ToolBase.ReleaseCOM(oDocs)
               End If
            Else
               ' No version was reported: a non-empty cache path is taken as Teamcenter offline,
               ' otherwise the mode stays TeamcenterOff.
               oTCE.GetPDMCachePath(CachePath)
               If (CachePath <> "") Then
                  _TCMode = ETCMode.TeamcenterOffline
               End If
            End If
         End If
      Catch ex As System.Runtime.InteropServices.COMException
      Catch ex As Exception
      Finally
         ToolBase.ReleaseCOM(oTCE)
      End Try
      Return _TCMode
   End Function

   '-----------------------------------------------------------------------------------------------
   ' Returns a DocumentItemType / DocumentName-dictionary
   '
   ' December 04, 2013
   '-----------------------------------------------------------------------------------------------
   Friend Function GetTCTypeDictionary(ByVal oTC As SolidEdgeFramework_VALRETIA.SolidEdgeTCE) As Dictionary(Of String, String)
      Dim result As Dictionary(Of String, String) = Nothing
      Dim pdmPath As Object = ""
      Dim parentPath, fullPath As String
      Dim info As Object

      ' The lookup file sits in an Admin folder beside the cache folder, e.g. a cache of
      ' X\Cache\User gives X\Cache\Admin\PDMItemTypesInfo.xml.
      oTC.GetPDMCachePath(pdmPath)
      info = Directory.GetParent(pdmPath)
      parentPath = Path.Combine(info.FullName, "Admin")
      fullPath = Path.Combine(parentPath, "PDMItemTypesInfo.xml")
      ' Returns Nothing when the Admin folder or the file is missing or when the root element is
      ' not TcItemTypesInfo, because the dictionary is created only after the root check.
      If (Directory.Exists(parentPath)) Then
         If (File.Exists(fullPath)) Then
            Dim Doc As New XmlDocument()
            Try
               Doc.Load(fullPath)
               Dim XMLRoot As XmlNode = Doc.DocumentElement
               If (XMLRoot.Name = "TcItemTypesInfo") Then
                  result = New Dictionary(Of String, String)

                  Dim tcTypeChild As XmlElement = CType(XMLRoot.SelectSingleNode("TcFamily"), XmlElement)
                  ' For each TcFamily child that has children, walks the children of its first
                  ' child, using the element text as key and its first attribute's value as value.
                  ' A repeated key keeps its first value. An exception during the walk is
                  ' swallowed, so the caller may get a partly filled dictionary.
                  For Each tcTypeNode As XmlNode In tcTypeChild.ChildNodes
                     If (tcTypeNode.HasChildNodes) Then
                        For Each itemNode As XmlNode In tcTypeNode.ChildNodes.Item(0).ChildNodes
                           If (Not result.ContainsKey(itemNode.InnerText)) Then
                              result.Add(itemNode.InnerText, itemNode.Attributes.Item(0).Value)
                           End If
                        Next
                     End If
                  Next
               End If
            Catch ex As Exception
            End Try
         End If
      End If
      Return result
   End Function

   '-----------------------------------------------------------------------------------------------
   ' deprecated with E2V9
   '
   '-----------------------------------------------------------------------------------------------
   Friend Sub GetDocumentID(ByRef oTC As SolidEdgeFramework_VALRETIA.SolidEdgeTCE, ByVal FilePath As String, ByRef ItemID As String, ByRef RevID As String)
      ' Outputs are cleared first, so a Nothing oTC or a failing call yields empty strings instead
      ' of stale values.
      ItemID = ""
      RevID = ""
      Try
         If (oTC IsNot Nothing) Then
            oTC.GetDocumentUID(FilePath, ItemID, RevID)
         End If
      Catch ex As Exception
      End Try
   End Sub

   '-----------------------------------------------------------------------------------------------
   ' deprecated with E2V9
   ' asks TC for the *.ixf.xml path respective the given SE file.
   '
   ' intensively used during w8r, does not tolerate COMExceptions and returns nothingness on error
   '
   ' July 04, 2016
   '-----------------------------------------------------------------------------------------------
   Friend Sub GetDatasetNameFromFilename(ByRef oTC As SolidEdgeFramework_VALRETIA.SolidEdgeTCE, ByVal FilePath As String, ByRef DatasetName As String)
      ' Cleared before the call, so a failed lookup leaves an empty string; every exception, COM
      ' ones included, is swallowed here.
      DatasetName = ""
      Try
         If (oTC IsNot Nothing) Then
            oTC.GetDatasetNameFromCookie(FilePath, DatasetName)
         End If
      Catch ex As Exception
      End Try
   End Sub

#End Region

End Module
