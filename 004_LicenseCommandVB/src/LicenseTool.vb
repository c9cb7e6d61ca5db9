Imports VALRETIA.Framework.Text
Imports LicenseCommandVB.VALRETIA.Common
Imports log4net
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection

''' <summary>
''' Main records every switch into the module-level fields below through parser callbacks, and then
''' either queries the installed licenses or reads, decrypts and stores a license file.
''' ReadLicenses, QueryLicenses and StoreNewLicenses read those same fields after parsing.
''' </summary>
Module LicenseTool

    ''' <summary>
    ''' These flags are set only inside the parser callbacks while parser.Parse runs. verbose is
    ''' also read later by QueryLicenses and StoreNewLicenses to add tables and per-tool messages.
    ''' </summary>
    Private showHelp, query, verbose As Boolean
    ''' <summary>
    ''' LicenseFile stays Nothing unless -f is given, and Main uses that to print help instead of
    ''' reading a file. SwitchOff is passed on unparsed as a colon-separated list to
    ''' StoreNewLicenses.
    ''' </summary>
    Private LicenseFile, SwitchOff As String
    ''' <summary>
    ''' Starting as an empty string lets Main skip SetGlobalPath when -g is absent.
    ''' </summary>
    Private globalPath As String = ""

    Sub Main()
        Dim lang As String = CultureInfo.CurrentUICulture.Name

        Dim n As NLS

        Dim parser As New CommandParser("VALRETIA License Utility")
        Dim installedTools As SEAddinTools = Nothing

        ' Each callback only assigns a value, so nothing acts until Parse has returned and Main
        ' checks the fields; the order of switches on the command line therefore has no effect.
        parser.Argument("f", "filename", "License File Name", "Path to license file", CommandArgumentFlags.TakesParameter,
                            Sub(p, v) LicenseFile = v)

        parser.Argument("q", "query", "Query existing licenses",
                         Sub(p, v) query = True)

        parser.Argument("v", "Verbose", "Verbose output",
                        Sub(p, v) verbose = True)

        parser.Argument("o", "off", "Switch off tools, format <x>[:<y>:...] (x, y are tool numbers or tool short names)", "switch off tool", CommandArgumentFlags.TakesParameter,
                            Sub(p, v) SwitchOff = v)

        parser.Argument("g", "global", "Path to global preference files", "global preferences path", CommandArgumentFlags.TakesParameter,
                            Sub(p, v) globalPath = v)

        parser.Argument("?", "help", "Shows the help screen.", CommandArgumentFlags.HideInUsage, Sub(p, v) showHelp = True)

        parser.Parse()

        ' An unknown switch stops the run before any tools are loaded.
        If parser.UnknownCommands.Count > 0 Then
            For Each CommandLine As String In parser.UnknownCommands
                Console.WriteLine("Invalid command: " & CommandLine)
            Next
            Console.WriteLine(parser.GetHelp())
            Return
        End If

        ' Asking for help suppresses missing-argument errors. Note that And evaluates both
        ' operands.
        If parser.MissingRequiredCommands.Count > 0 And Not showHelp Then
            For Each MissingArg As String In parser.MissingRequiredCommands
                Console.WriteLine("ERROR: Missing argument: " & MissingArg)
            Next
            Console.WriteLine(parser.GetHelp())
            Return
        End If

        ' When help is requested, no tools are created and control goes straight to printing the
        ' help text.
        If Not showHelp Then
            installedTools = New SEAddinTools
            ' A SEMainVersion of zero or less is taken to mean the host application is missing,
            ' and the run ends with a message.
            If installedTools.SEMainVersion > 0 Then
                If globalPath <> "" Then
                    ' The global path must be applied before LoadPBUSETools. A path that does not
                    ' exist aborts the run instead of falling back to the default.
                    If Directory.Exists(globalPath) Then
                        installedTools.SetGlobalPath(globalPath)
                        Console.WriteLine("Global preference path set to:  " & globalPath)
                    Else
                        Console.WriteLine("Global preference path not found!!  " & globalPath)
                        Return
                    End If

                End If
                ' ToolPath is read back right after it is assigned, so the "no tools" message
                ' appears only if the SEAddinTools setter leaves an empty value for this folder.
                installedTools.ToolPath = My.Application.Info.DirectoryPath & "\Tools"
                If installedTools.ToolPath = "" Then
                    Console.WriteLine("No VALRETIA SE Tools found in " & My.Application.Info.DirectoryPath & "\Tools")
                Else
                    ' NLS takes its language from the tools' Culture and is handed to
                    ' LoadPBUSETools as the last argument.
                    n = New NLS
                    n.AppName = My.Application.Info.AssemblyName
                    n.LangFilePath = My.Application.Info.DirectoryPath & "\Languages"
                    n.Language = installedTools.Culture
                    installedTools.LoadPBUSETools(Nothing, Nothing, Nothing, False, n)

                    ' Load errors are printed but do not stop the run. QueryLicenses, however,
                    ' prints nothing past the version line while ToolErrors is non-empty.
                    If installedTools.ToolErrors <> "" Then
                        Console.WriteLine("Errors while loading VALRETIA SE Tools" & vbNewLine & installedTools.ToolErrors)
                    End If
                End If
            Else
                Console.WriteLine("Install Solid Edge first")
                Return
            End If

            ' -q takes precedence, so a license file given together with -q is ignored.
            If query Then
                Console.WriteLine("Query Licenses" & IIf(verbose, " (verbose)", ""))
                QueryLicenses(installedTools)
            Else
                ' If neither -q nor -f is given, only the help text is printed.
                If LicenseFile Is Nothing Then
                    Console.WriteLine(parser.GetHelp)
                Else
                    Console.WriteLine("Set VALRETIA SE Tools Licenses" & IIf(verbose, " (verbose)", ""))
                    Console.WriteLine("LicenseFile = " & LicenseFile)

                    ReadLicenses(installedTools)
                End If
            End If

        Else
            Console.WriteLine(parser.GetHelp)
        End If

    End Sub

    ''' <summary>
    ''' The license file is decrypted through ReadLicenseFile, evaluated and forced to the installed
    ''' main version, and then handed to the tools and stored. Any exception along the way,
    ''' including one from decryption or storage, is reported as "File not found".
    ''' </summary>
    Private Sub ReadLicenses(ByVal installedTools As SEAddinTools)
        Dim LicenseString As String

        Dim NewLics As VALRETIATools_Licenses = Nothing

        Try
            If File.Exists(LicenseFile) Then
                If installedTools.SEMainVersion > 0 Then
                    NewLics = New VALRETIATools_Licenses

                    LicenseString = ReadLicenseFile(LicenseFile)
                    ' A result greater than zero counts as acceptance. Otherwise the message
                    ' separates a file that is too old from one that is unreadable. For example,
                    ' LicenseFileVersion 10 with SEMainVersion 11 prints "License only valid up to
                    ' version: 10".
                    If NewLics.EvaluateLicenseString(LicenseString, installedTools.SEMainVersion) > 0 Then
                        ' The licenses are forced to the installed version before ValidLicenses is
                        ' checked. If ValidLicenses is False, no message is written at all.
                        NewLics.ForceSEVersion(installedTools.SEMainVersion)
                        If NewLics.ValidLicenses Then
                            installedTools.SetAllToolLicenses(NewLics)
                            ' StoreNewLicenses returns False both when LicenseVersion is not
                            ' positive and when SaveAllLicenses fails, and both cases print the
                            ' administrator message.
                            If StoreNewLicenses(NewLics, installedTools, SwitchOff) Then
                                Console.WriteLine("Licenses stored")
                            Else
                                Console.WriteLine("Need to be administrator to store licenses")
                            End If
                        End If
                    Else
                        Console.WriteLine("Wrong license file:")
                        If NewLics.LicenseFileVersion < installedTools.SEMainVersion Then
                            Console.WriteLine(String.Format("Invalid Solid Edge Version ({0}), License only valid up to version: {1} ", installedTools.SEMainVersion.ToString, NewLics.LicenseFileVersion.ToString))
                        Else
                            Console.WriteLine("This is no valid VALRETIA license file: " & LicenseFile)
                        End If
                    End If

                End If
            Else
                Console.WriteLine("File not found:  " & LicenseFile)
            End If
        Catch ex As Exception
            Console.WriteLine("File not found:  " & LicenseFile)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the machine and version line, reads the stored licenses for the main version, then
    ''' prints the global-path state, tool count and license header. It follows with the optional
    ''' tool table and one row per used license slot.
    ''' </summary>
    Private Sub QueryLicenses(ByVal myTools As SEAddinTools)
        Dim Licenses As VALRETIATools_Licenses
        Dim HeaderString As String
        Dim lastUsedIndex As Integer

        Console.WriteLine(VersionMessage(myTools))

        If myTools.SEMainVersion > 0 Then
            Licenses = New VALRETIATools_Licenses
            Licenses.ReadAllLicenses(myTools.SEMainVersion)
            ' Everything after the version line depends on tool loading having produced no errors.
            If myTools.ToolErrors = "" Then
                If myTools IsNot Nothing Then
                    Console.WriteLine("Language:    " & myTools.CultureResult)
                    ' There are three cases: a network path that is offline (the saved path, hours
                    ' offline and the local fallback in use), a network path that is online, and a
                    ' local path, which also warns when it no longer exists.
                    If myTools.GlobalPathIsOnNetwork Then
                        If myTools.GlobalPathIsOffline Then
                            Console.WriteLine(String.Format("Global Path (network): ""{0}"" ", myTools.SavedGlobalPreferencesPath))
                            Console.WriteLine(String.Format("Offline since {0} hour(s)", myTools.OfflineHours))
                            Console.WriteLine(String.Format("Use offline files in  ""{0}""", myTools.GlobalPreferencesPath))
                        Else
                            Console.WriteLine(String.Format("Global Path (network): ""{0}""", myTools.SavedGlobalPreferencesPath))
                        End If
                    Else
                        Console.WriteLine(String.Format("Global Path: ""{0}""", myTools.SavedGlobalPreferencesPath))
                        If myTools.GlobalPathExists = False Then
                            Console.WriteLine(String.Format("Saved global path not found, use  ""{0}"".", myTools.GlobalPreferencesPath))
                        End If
                    End If

                    Console.WriteLine("Found " & myTools.Count.ToString & " SE Tools")
                    Console.WriteLine()

                    ' If there are no licensed tools, the method returns before either table is
                    ' printed.
                    If Licenses Is Nothing Then
                        Console.WriteLine("No licenses installed")
                        Return
                    ElseIf Licenses.LicenseToolCount = 0 Then
                        Console.WriteLine("No licenses installed")
                        Return
                    Else
                        Console.WriteLine("Licenses for VALRETIA SE Tools:")
                        Console.WriteLine(LicenseHeaderString(Licenses))
                        ' The licenses are applied to the tools before the tables are printed, so
                        ' both tables read the tools as they are after SetAllToolLicenses.
                        myTools.SetAllToolLicenses(Licenses)
                    End If
                    If verbose Then
                        Console.WriteLine("Tools in " & myTools.ToolPath)
                        HeaderString = ToolTableHeader()
                        For Each Tool As SEAddinToolInfo In myTools.Tools
                            ' "o" marks an enabled tool and "x" a disabled one. The seven values
                            ' fill the placeholders of ToolTableHeader's format in order.
                            Console.WriteLine(HeaderString, Tool.ToolIndex, IIf(Tool.Enabled, "o", "x"), Tool.ToolShortName, Tool.ToolName, Tool.ToolSEVersion, Tool.FileVersion, Tool.AsmName)
                        Next
                    End If
                    HeaderString = LicTableHeader()
                    ' Slots 0 to MaxIndex-1 are scanned, for example 0..4 when MaxIndex is 5. A
                    ' slot whose LicIndex is 0 or less is empty and skipped.
                    lastUsedIndex = Licenses.MaxIndex - 1
                    For Index As Integer = 0 To lastUsedIndex
                        If Licenses(Index).LicIndex > 0 Then
                            Console.WriteLine(LicenseLineString(HeaderString, Index, Licenses, myTools))
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the column titles and a dash rule, and returns the same format string so the rows
    ''' line up under it. Negative widths left-align, and rows must supply six values in the order
    ''' LicenseLineString uses.
    ''' </summary>
    Private Function LicTableHeader() As String
        Dim hdr As String = "|{0,3}|{1,-15}|{2,-6}|{3,-30}|{4,-4}|{5,-8}|"
        Console.WriteLine(hdr, "#", "Tool", "Enable", "Name", "V.", "License")
        Console.WriteLine(hdr, New String("-"c, 3), New String("-"c, 15), New String("-"c, 6), New String("-"c, 30), New String("-"c, 4), New String("-"c, 8))
        Return hdr
    End Function

    ''' <summary>
    ''' Same scheme for the seven-column tool table. Only the index and version columns are
    ''' right-aligned.
    ''' </summary>
    Private Function ToolTableHeader() As String
        Dim HdrStr As String = "|{0,3}|{1,1}|{2,-15}|{3,-30}|{4,10}|{5,-15}|{6,-24}|"
        Console.WriteLine(HdrStr, "#", "E", "Tool", "Description", "SE Vers.", "File Version", "Tool file")
        Console.WriteLine(HdrStr, New String("-"c, 3), New String("-"c, 1), New String("-"c, 15), New String("-"c, 30), New String("-"c, 10), New String("-"c, 15), New String("-"c, 24))
        Return HdrStr
    End Function


    ''' <summary>
    ''' A main version of zero prints "unknown". Otherwise the full SEVersion is shown rather than
    ''' SEMainVersion.
    ''' </summary>
    Private Function VersionMessage(ByVal MyTools As SEAddinTools) As String
        If MyTools.SEMainVersion = 0 Then
            VersionMessage = "Computer: " & My.Computer.Name & ", installed Solid Edge Version unknown"
        Else
            VersionMessage = "Computer: " & My.Computer.Name & ", installed Solid Edge Version: " & MyTools.SEVersion.ToString
        End If
    End Function


    ''' <summary>
    ''' Builds a multi-line text: the version, the file version only when it is positive, and the
    ''' license type. Demo licenses add a from–to date range and Subscription licenses add a count
    ''' and end date, with both dates in the current culture's short format.
    ''' </summary>
    Private Function LicenseHeaderString(ByVal thisLic As VALRETIATools_Licenses) As String
        Dim RetVal As String
        RetVal = "Solid Edge version: " & thisLic.LicenseVersion.ToString

        If thisLic.LicenseFileVersion > 0 Then
            RetVal = RetVal & "" & vbNewLine & "License version:    " & thisLic.LicenseFileVersion.ToString
        End If

        RetVal = RetVal & "" & vbNewLine & "License type:       " & thisLic.LicenseFormName

        If thisLic.LicenseForm = VALRETIATools_Licenses.ELicenseForm.Demo Then
            RetVal = RetVal & ", " & FormatDateTime(thisLic.LicenseValidFrom, DateFormat.ShortDate) & " - " & FormatDateTime(thisLic.LicenseValidTo, DateFormat.ShortDate)
        ElseIf thisLic.LicenseForm = VALRETIATools_Licenses.ELicenseForm.Subscription Then
            RetVal += String.Format(", {0} licenses valid until {1:d}", thisLic.LicenseCount, thisLic.LicenseValidTo)
        End If

        Return RetVal
    End Function


    ''' <summary>
    ''' Builds one row for license slot idx by looking up the tool under the license's LicIndex.
    ''' Enable stays "OFF" unless the tool exists and is enabled. Status is "Unused" for a missing
    ''' tool, "OK" when the tool's version matches SEMainVersion, and "Tool Version?" otherwise.
    ''' </summary>
    Private Function LicenseLineString(ByVal lineFormat As String, ByVal idx As Integer, ByVal thisLics As VALRETIATools_Licenses, ByVal myTools As SEAddinTools) As String
        Dim retVal As String = ""
        Dim ToolNumStr As String = ""
        Dim ToolNameStr As String = ""
        Dim isEnabled As String = "OFF"
        Dim ToolDesc As String = ""
        Dim toolSEvers As Integer = 0
        Dim status As String = ""
        Dim thisLic As VALRETIATools_Licenses.TLicense = thisLics(idx)


        ' An empty LicName yields an empty string, which the callers print as a blank line.
        If thisLic.LicName <> "" Then
            Try
                ToolNameStr = thisLic.LicShortName
                If Not myTools.ContainsKey(thisLic.LicIndex) Then
                    ToolDesc = "Tool not found!"
                    status = "Unused"
                Else
                    ToolDesc = myTools.Item(thisLic.LicIndex).ToolName
                    toolSEvers = myTools.Item(thisLic.LicIndex).ToolSEVersion
                    If myTools.Item(thisLic.LicIndex).Enabled Then isEnabled = "ON"
                    ' For example, SEMainVersion 11 with ToolSEVersion 10 gives "Tool Version?".
                    If myTools.SEMainVersion = myTools.Item(thisLic.LicIndex).ToolSEVersion Then
                        status = "OK"
                    Else
                        status = "Tool Version?"
                    End If
                    Dim ToolFileName As String = myTools.Item(thisLic.LicIndex).AsmName
                    Dim ToolFileVersion As String = myTools.Item(thisLic.LicIndex).FileVersion

                End If

                retVal = String.Format(lineFormat, thisLic.LicIndex, ToolNameStr, isEnabled, ToolDesc, toolSEvers, status)

            Catch ex As Exception
                ' An exception returns its message as the row text, so the caller prints that line
                ' in place of the row.
                Return "Exception: " & ex.Message

            End Try

        End If
        thisLic = Nothing
        Return retVal
    End Function


    ''' <summary>
    ''' Skips leading lines that start with ";" and decrypts the first other line. Every remaining
    ''' line is appended as plain text with a "#" in front, and later ";" lines are not skipped. For
    ''' example, lines ";c", "X", "a", "b" give DecryptText("X") &amp; "#a#b".
    ''' </summary>
    Private Function ReadLicenseFile(ByVal FileName As String) As String
        Dim fs As FileStream
        Dim sr As StreamReader
        Dim thisLine As String
        Dim otherLines As String

        fs = New FileStream(FileName, FileMode.Open, FileAccess.Read)

        sr = New StreamReader(fs)

        ReadLicenseFile = ""
        otherLines = ""

        Do
            thisLine = sr.ReadLine
        Loop Until Not thisLine.StartsWith(";")

        Do While Not sr.EndOfStream
            otherLines &= "#" & sr.ReadLine
        Loop

        sr.Close()
        fs.Close()

        ' Only the first data line is decrypted, and the trailing "#"-joined lines are passed on
        ' unchanged.
        ReadLicenseFile = DecryptText(thisLine) & otherLines

    End Function

    ''' <summary>
    ''' Saves the licenses, enables every tool that needs a license, optionally prints the license
    ''' table, and then disables the tools listed in SwitchOff. It ends with a summary of disabled
    ''' tools. It returns False when there are no tools, when LicenseVersion is not positive, or
    ''' when saving fails.
    ''' </summary>
    Private Function StoreNewLicenses(ByRef thisFileLics As VALRETIATools_Licenses, ByRef thisTools As SEAddinTools, ByVal SwitchOff As String) As Boolean
        Dim retVal As Boolean
        Dim lineString As String

        If thisTools Is Nothing Then
            retVal = False
        Else
            Console.WriteLine(thisTools.Count & " tools installed")

            If verbose Then Console.WriteLine(LicenseHeaderString(thisFileLics))

            If thisFileLics.LicenseVersion > 0 Then
                ' only for valid solid edge version
                retVal = thisFileLics.SaveAllLicenses()
                If retVal Then
                    Console.WriteLine("License saved.")
                    Console.WriteLine("")
                    ' License-needing tools are enabled before the switch-off list is applied, so
                    ' -o entries override this.
                    For ToolIndex As Integer = 0 To thisTools.Count - 1
                        If thisTools.Values(ToolIndex).NeedsLicense Then
                            thisTools.Values(ToolIndex).SetEnabled(True)
                        End If
                    Next

                    If verbose Then
                        lineString = LicTableHeader()
                        For Index As Integer = 0 To thisFileLics.MaxIndex - 1
                            If thisFileLics(Index).LicIndex > 0 Then
                                Console.WriteLine(LicenseLineString(lineString, Index, thisFileLics, thisTools))
                            End If
                        Next
                    End If

                    Dim SwitchedOffItems As String()
                    Dim xNum As Integer
                    Dim xName As String

                    ' Each colon-separated item is either an integer from 1 to 99, looked up by
                    ' index, or any text that does not parse as an integer, looked up by short
                    ' name. For example, "3:ABC:0" disables tool 3 and tool ABC and rejects 0.
                    If SwitchOff IsNot Nothing Then
                        SwitchedOffItems = SwitchOff.Split(":"c)
                        Console.WriteLine("Switch tools off= " & SwitchOff)

                        For Idx As Integer = 0 To SwitchedOffItems.Count - 1
                            Dim toolInfo As SEAddinToolInfo = Nothing
                            xNum = -1
                            xName = ""
                            Try

                                ' A failed TryParse leaves xNum at 0. An empty item such as the
                                ' middle one in "3::4" has no name either, so it falls into the
                                ' number branch and is reported as a wrong tool number; "-5"
                                ' parses and is rejected the same way.
                                If Not Integer.TryParse(SwitchedOffItems(Idx), xNum) Then
                                    xName = SwitchedOffItems(Idx)
                                End If

                                If xName <> "" Then
                                    toolInfo = thisTools.GetToolInfoByShortName(xName)
                                Else
                                    If xNum <= 0 Or xNum >= 100 Then
                                        Console.WriteLine("Wrong Tool Number: """ & SwitchedOffItems(Idx) & """")
                                        Continue For
                                    Else
                                        toolInfo = thisTools.GetToolInfoByIndex(xNum)
                                    End If
                                End If

                                If IsNothing(toolInfo) Then
                                    Console.WriteLine(String.Format("Tool '{0}' not found", SwitchedOffItems(Idx)))
                                Else
                                    Dim ToolVersion As Integer = toolInfo.ToolSEVersion
                                    ' Only tools with ToolSEVersion 0 or equal to the main version
                                    ' are disabled. Any other version is reported and the tool is
                                    ' left as it is.
                                    If ToolVersion = 0 Or ToolVersion = thisTools.SEMainVersion Then
                                        toolInfo.SetEnabled(False)
                                        If verbose Then Console.WriteLine(String.Format("Disable Tool: {0} ""{1}""", toolInfo.ToolIndex, toolInfo.ToolName))
                                    Else
                                        Console.WriteLine(String.Format("Wrong Tool Version: {0} ""{1}"", Solid Edge Version is {2}", toolInfo.ToolName, ToolVersion, thisTools.SEVersion))
                                    End If
                                End If

                            Catch ex As Exception
                                ' A failure on one item is reported, and the loop goes on with the
                                ' next item.
                                Console.WriteLine("Wrong Tool: """ & SwitchedOffItems(Idx) & """")
                            End Try
                        Next
                    End If

                    'lets have a last check over the tools
                    Console.WriteLine("Summary:")
                    ' Tools without a valid version are reported as disabled whatever their
                    ' Enabled state. Otherwise only disabled tools are listed, and enabled valid
                    ' tools print nothing.
                    For idx As Integer = 0 To thisTools.Count - 1
                        If Not thisTools.Values(idx).HasValidVersion Then
                            Console.WriteLine(String.Format("Tool {0} ""{1}"" has wrong version {2}, disabled",
                                thisTools.Values(idx).ToolKeyIndex, thisTools.Values(idx).ToolShortName, thisTools.Values(idx).ToolSEVersion))
                        Else
                            If Not thisTools.Values(idx).Enabled Then
                                Console.WriteLine(String.Format("Tool {0} ""{1}"" disabled",
                                thisTools.Values(idx).ToolKeyIndex, thisTools.Values(idx).ToolShortName))
                            End If
                        End If
                    Next


                End If
            End If
        End If

        Return retVal
    End Function
End Module
