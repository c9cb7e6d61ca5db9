Imports System.IO
Imports Xunit

''' <summary>The jobs of the licence utility, run through its Sub Main as a user starts it.</summary>
Public Class LicenseToolTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test starts with an empty registry
    ''' that Dispose removes.
    ''' </summary>
    Private ReadOnly inst As New InstallFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        inst.Dispose()
    End Sub

    <Fact>
    Public Sub HelpListsArgumentsButNotTheHiddenOne()
        ' "-?" prints the help, but the help must not list it, and no install check runs before
        ' the help is printed.
        Dim output As String = inst.License("-?")
        Assert.StartsWith("VALRETIA License Utility", output)
        Assert.Contains("-f, --filename <Path to license file>", output)
        Assert.Contains("-g, --global <global preferences path>", output)
        Assert.DoesNotContain("-?", output)
        Assert.DoesNotContain("Install Solid Edge first", output)
    End Sub

    <Fact>
    Public Sub UnknownOptionPrintsInvalidCommandAndHelp()
        ' Each unknown argument gets its own line and the usage follows; the valid "-q" is then
        ' not executed.
        Dim output As String = inst.License("-q", "-x", "extra")
        Assert.Contains("Invalid command: -x", output)
        Assert.Contains("Invalid command: extra", output)
        Assert.Contains("Usage:", output)
        Assert.DoesNotContain("Query Licenses", output)
    End Sub

    <Fact>
    Public Sub WithoutSolidEdgeAsksToInstallIt()
        ' Nothing was installed into this test's registry, so the query stops with this single
        ' line.
        Assert.Equal("Install Solid Edge first", inst.License("-q").Trim())
    End Sub

    <Fact>
    Public Sub QueryShowsVersionsLanguagePathAndTools()
        ' Writes the install record, so the query gets past the install check.
        inst.InstallSolidEdge()
        Dim output As String = inst.License("--query", "--verbose")
        Assert.Contains("Query Licenses (verbose)", output)
        Assert.Contains("installed Solid Edge Version: 223.0.5.2", output)
        Assert.Contains("Language:    en-US", output)
        ' With no saved global path the value prints as an empty quoted string, followed by the
        ' hint about the missing path.
        Assert.Contains("Global Path: """"", output)
        Assert.Contains("Saved global path not found, use", output)
        ' The expected count is taken from the install folder's Tools files that match the
        ' pattern, so adding a tool does not change the test.
        Assert.Contains("Found " & Directory.GetFiles(Path.Combine(InstallFolder.Root, "Tools"), "VALRETIASETool*.dll").Length & " SE Tools", output)
        Assert.Contains("No licenses installed", output)
        Assert.DoesNotContain("Errors while loading", output)
    End Sub

    <Fact>
    Public Sub GlobalPathIsStoredForLaterQueries()
        inst.InstallSolidEdge()
        ' Created inside the registry folder, so Dispose deletes it together with the registry.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(inst.RegistryPath, "global")).FullName
        Assert.Contains("Global preference path set to:  " & folder, inst.License("-g", folder))
        Dim output As String = inst.License("-q")
        Assert.Contains("Global Path: """ & folder & """", output)
        Assert.DoesNotContain("Saved global path not found", output)

        ' A missing folder is refused and the stored one is kept; the "-q" on the same command
        ' line still runs, and the next query confirms the old path.
        Assert.Contains("Global preference path not found!!", inst.License("-g", folder & "-missing", "-q"))
        Assert.Contains("Global Path: """ & folder & """", inst.License("-q"))
    End Sub

    <Fact>
    Public Sub LicenseFileThatIsMissingOrForeignIsRefused()
        inst.InstallSolidEdge()
        Dim missing As String = Path.Combine(inst.RegistryPath, "none.lic")
        Assert.Contains("File not found:  " & missing, inst.License("-f", missing))

        Dim foreign As String = Path.Combine(inst.RegistryPath, "foreign.lic")
        ' This file has the layout of a licence file but was not issued for these tools; it must
        ' be refused with nothing stored, which the last query checks.
        File.WriteAllLines(foreign, {"; not a licence of these tools", Convert.ToBase64String(New Byte(31) {}), "7:AdvProp:Property Publisher"})
        ' "--filename" is the long form of "-f".
        Dim output As String = inst.License("--filename", foreign, "-o", "7")
        Assert.Contains("Wrong license file:", output)
        Assert.Contains("License only valid up to version: 0", output)
        Assert.DoesNotContain("Licenses stored", output)
        Assert.Contains("No licenses installed", inst.License("-q"))
    End Sub

End Class
