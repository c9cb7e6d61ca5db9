Imports System.IO

''' <summary>
''' Starts the programs of the install folder under Mono, with a registry of the test's own.
''' </summary>
Friend Class InstallFolder
    Implements IDisposable

    ''' <summary>
    ''' Walks up from the test binaries' folder to the first folder holding Directory.Build.props
    ''' and takes its install subfolder; it is computed once and shared by every instance.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' A new folder name per instance keeps each test's registry apart from the others'; Dispose
    ''' deletes it.
    ''' </summary>
    Public ReadOnly RegistryPath As String = Path.Combine(Path.GetTempPath(), "lic-reg-" & Guid.NewGuid().ToString("N"))

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "Directory.Build.props"))
            ' BaseDirectory ends with a separator, and GetDirectoryName of such a path returns
            ' that same folder, so the trim is what makes each pass climb one level.
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(dir, "install")
    End Function

    ''' <summary>Records an installed Solid Edge, as its installer does.</summary>
    Public Sub InstallSolidEdge()
        ' Running it writes the install record into this instance's registry, so later License
        ' calls on the same instance find it.
        Run(Path.Combine(Root, "SolidEdge", "SolidEdge.exe"))
    End Sub

    Public Function License(ParamArray args() As String) As String
        Return Run(Path.Combine(Root, "LicenseCommandVB.exe"), args)
    End Function

    Private Function Run(exe As String, ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all makes Mono resolve paths regardless of case and separator, and
        ' MONO_REGISTRY_PATH sends registry access to this instance's folder.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = RegistryPath
        Using p As Process = Process.Start(psi)
            ' All output is read before WaitForExit, so a full pipe cannot stall the child while
            ' the parent waits on it.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder exists only once a started program wrote to the registry.
        If Directory.Exists(RegistryPath) Then Directory.Delete(RegistryPath, True)
    End Sub
End Class
