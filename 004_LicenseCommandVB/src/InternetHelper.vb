' Checks whether a web address can be downloaded and whether newer versions exist, by comparing
' the running versions against a version list fetched over HTTP. NewVersionAvailable picks a major
' number, DownloadVersionFile fetches the list for that major into the temp folder, and each
' "key:value" line is passed to GetNewerVersion, which decides whether the remote value is above
' the local one. Results come back as a Boolean plus two ByRef strings. Both download methods
' first check that a network is available and write to a fixed file name in the temp folder.
' Download errors are logged, not thrown.
Imports System.IO
Imports System.Net

Friend Class InternetHelper

	Private Const VALRETIA_URL_PBUTOOLS As String = "https://www.cadtools.example/tools/SETOOLS{0}.txt"

       Private Shared logger As log4net.ILog = log4net.LogManager.GetLogger(GetType(InternetHelper))

       Friend Shared Function URLExists(HelpURL As String) As Boolean

           ' With no network the method returns False at once and never touches the temp folder.
           If My.Computer.Network.IsAvailable Then
           Else
               Return False
           End If
           ' The file name is fixed, so any leftover from an earlier call is deleted first;
           ' otherwise the existence check below could pass without a new download.
           Dim tempFile As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\testhelp.tmp"
           Try
               If My.Computer.FileSystem.FileExists(tempFile) Then
                   File.Delete(tempFile)
               End If
           Catch ex As Exception
               ' An empty path marks that the old file could not be removed, which makes the
               ' method return False.
               tempFile = ""
           End Try
           If tempFile = "" Then
               Return False
           End If
           Dim client = New WebClient()
           Try
               ' Download errors are only logged, so the result depends solely on whether the file
               ' exists afterwards.
               client.DownloadFile(HelpURL, tempFile)
           Catch ex As Exception
               logger.Warn(ex.Message)
           End Try
           If Not File.Exists(tempFile) Then
               Return False
           End If
           Return True
       End Function

       ''' <summary>
       ''' Both ByRef strings stay "?" when nothing is downloaded or no line matches. A matching
       ''' line that is not newer sets its string to "".
       ''' </summary>
       Friend Shared Function NewVersionAvailable(ThisToolsVersion As Version, ThisSolidEdgeVersion As Version, ByRef NewToolsVersionString As String, ByRef NewSolidEdgeMPString As String) As Boolean
           Dim HasNewVersions As Boolean = False,
               strVersFile As String,
               major As Integer = 0
           NewToolsVersionString = "?"
           NewSolidEdgeMPString = "?"
           ' The tools major wins when it is above 0; otherwise the other major is used. For
           ' example, tools 0.0 with 220.1 gives 220, and two zero majors skip the download and
           ' return False.
           If ThisToolsVersion.Major > 0 Then
               major = ThisToolsVersion.Major
           End If
           If (major = 0) And (ThisSolidEdgeVersion.Major > 0) Then
               major = ThisSolidEdgeVersion.Major
           End If
           If major > 0 Then

               strVersFile = DownloadVersionFile(major)
               If Not String.IsNullOrEmpty(strVersFile) Then
                   Dim lines() As String = File.ReadAllLines(strVersFile),
                       part() As String = Nothing,
                       v, s As Version
                   For Each line As String In lines
                       If Not line.StartsWith(";") Then
                           ' Only part(1) is read, so "Version:2.3.1" yields "2.3.1". Anything
                           ' after a second colon is dropped.
                           part = line.Split(":"c)
                           If part IsNot Nothing AndAlso part.Count > 1 Then
                               If part(0).ToLower.StartsWith("version") Then
                                   If ThisToolsVersion.Major > 0 Then
                                       NewToolsVersionString = ""
                                       s = GetNewerVersion(ThisToolsVersion, part(1))
                                       ' A Major of 0 means not newer. A later matching line
                                       ' overwrites an earlier one.
                                       If s.Major > 0 Then
                                           NewToolsVersionString = s.ToString
                                           HasNewVersions = True
                                       End If
                                   End If
                               ElseIf part(0).ToLower.StartsWith("solidedge") AndAlso ThisSolidEdgeVersion.Major > 0 Then
                                   ' delete old entry
                                   NewSolidEdgeMPString = ""
                                   v = GetNewerVersion(ThisSolidEdgeVersion, part(1))
                                   ' Only the build number is reported: local 220.0.5 and
                                   ' "SolidEdge:220.0.7" gives "Update 7". A newer value with no
                                   ' build component is not reported.
                                   If (ThisSolidEdgeVersion.Major > 0) And (v.Major > 0) And (v.Build > 0) Then
                                       NewSolidEdgeMPString = "Update " & v.Build.ToString
                                       HasNewVersions = True
                                   End If
                               End If
                           End If
                       End If
                   Next
                   File.Delete(strVersFile)
               End If
           End If
           Return HasNewVersions
       End Function

       Private Shared Function DownloadVersionFile(Major As Integer) As String

           logger = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

           If My.Computer.Network.IsAvailable Then
               If Major > 0 Then
                   ' The major fills the {0} slot, so each major version has its own list.
                   Dim VersionsfileSE As String = String.Format(VALRETIA_URL_PBUTOOLS, Major),
                       Zielpfad As String = My.Computer.FileSystem.SpecialDirectories.Temp + "\valretiaVers.txt"

                   Try
                       If My.Computer.FileSystem.FileExists(Zielpfad) Then
                           File.Delete(Zielpfad)                       '  und dann löschen
                       End If
                   Catch ex As Exception
                       ' was soll da schon passieren ?
                   End Try

                   Dim client = New WebClient()
                   Try
                       logger.InfoFormat("Download version info file for {0}", Major)
                       ' A failed download returns "", and the caller then skips parsing.
                       client.DownloadFile(VersionsfileSE, Zielpfad)
                   Catch ex As Exception
                       logger.Warn(ex.Message)
                       Return ""
                   End Try
                   If My.Computer.FileSystem.FileExists(Zielpfad) Then
                       Return Zielpfad
                   End If
                   logger.Error("Download failed")
               End If
           Else
               logger.Warn("No Network connection!")
           End If
           Return ""
       End Function

       ''' <summary>
       ''' Returns the parsed version when it is above CurrentVersion. Otherwise, or
       ''' when the text does not parse, it returns 0.0, and callers read its Major of 0 as nothing
       ''' newer.
       ''' </summary>
       Private Shared Function GetNewerVersion(CurrentVersion As Version, NewVersion As String) As Version

           Dim tversion As Version = Nothing
           If CurrentVersion.Major > 0 Then
               ' A single number such as "5" fails to parse, leaving tversion Nothing, so the
               ' method returns 0.0.
               Version.TryParse(NewVersion, tversion)
               If tversion IsNot Nothing Then
                   ' Undefined components count as lower, so 2.3.1 is newer than 2.3. Equal
                   ' versions return 0.0.
                   If CurrentVersion.CompareTo(tversion) < 0 Then
                       Return tversion
                   End If
               End If
           End If
           Return New Version()
       End Function

   End Class
