Imports System.IO
Imports System.Reflection
Imports VALRETIATool.VALRETIAToolInterfaces1

''' <summary>
''' Example host: plays the part of the host add-in inside Solid Edge for one tool of the install
''' folder's Tools/, on the Solid Edge stand-in.
'''   ToolHost &lt;tool short name&gt; &lt;global path&gt; &lt;document file&gt; [action ...] [-lang &lt;culture&gt;]
''' Actions, run in order: a tool command index (0, 1, ...), "se:&lt;id&gt;" (a Solid Edge command id through
''' Application.StartCommand), "save", "print", "close". At the end the document file is saved and
''' the tool terminated.
''' </summary>
Module ToolHost

    Function Main(args As String()) As Integer
        Dim arguments As New List(Of String)(args)
        Dim language As String = "en-US"
        Dim langIndex As Integer = arguments.IndexOf("-lang")
        If langIndex >= 0 AndAlso langIndex + 1 < arguments.Count Then
            language = arguments(langIndex + 1)
            arguments.RemoveRange(langIndex, 2)
        End If
        If arguments.Count < 3 Then
            Console.WriteLine("usage: ToolHost <tool short name> <global path> <document file> [<command index> | se:<id> | save | print | close ...] [-lang <culture>]")
            Return 1
        End If

        Dim info As IPBUToolInfo = Nothing
        Dim tool As IPBUTool = Nothing
        For Each dll As String In Directory.GetFiles(Path.Combine(My.Application.Info.DirectoryPath, "Tools"), "*.dll")
            Dim asm As Assembly = Assembly.LoadFrom(dll)
            Dim infoType As Type = FindClass(asm, GetType(IPBUToolInfo))
            If infoType Is Nothing Then Continue For
            info = CType(Activator.CreateInstance(infoType), IPBUToolInfo)
            If String.Equals(info.GetToolShortName(), arguments(0), StringComparison.OrdinalIgnoreCase) Then
                tool = CType(Activator.CreateInstance(FindClass(asm, GetType(IPBUTool))), IPBUTool)
                Exit For
            End If
        Next
        If tool Is Nothing Then
            Console.WriteLine("Tool not found: " & arguments(0))
            Return 1
        End If

        Dim application As Object = New SolidEdgeFramework_VALRETIA.Application()
        info.SetLanguage(language)
        Console.WriteLine(String.Format("Tool {0} ""{1}"": {2}", info.GetToolIndex(), info.GetToolShortName(), info.GetToolName()))
        Console.WriteLine("InitializeToolEx: " & tool.InitializeToolEx(language, application, Path.GetFullPath(arguments(1))))

        Dim document As Object = application.Documents.Open(Path.GetFullPath(arguments(2)))
        PrintCommands(tool)
        For Each action As String In arguments.Skip(3)
            Console.WriteLine("> " & action)
            Select Case action
                Case "save" : document.Save()
                Case "print" : document.Print()
                Case "close"
                    document.Close()
                    document = Nothing
                Case Else
                    If action.StartsWith("se:") Then
                        application.StartCommand(CInt(action.Substring(3)))
                    Else
                        tool.StartCommand(CShort(action), document)
                    End If
            End Select
        Next
        If document IsNot Nothing Then document.Save()
        Console.WriteLine("TerminateTool: " & tool.TerminateTool())
        Return 0
    End Function

    Private Sub PrintCommands(tool As IPBUTool)
        For i As Short = 0 To CShort(tool.GetCommandCount() - 1)
            Console.WriteLine(String.Format("  Command {0}: {1} ({2})", i, tool.GetCommandText(i),
                If(tool.GetUpdatedUICommand(i) = VALRETIAMenuState.ZPBU_ENABLED, "enabled", "grayed")))
        Next
    End Sub

    ''' <summary>The public class of the DLL that implements the interface; types that cannot load here (WPF) are skipped.</summary>
    Private Function FindClass(asm As Assembly, implemented As Type) As Type
        Dim types As Type()
        Try
            types = asm.GetExportedTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types
        End Try
        For Each t As Type In types
            Try
                If t IsNot Nothing AndAlso implemented.IsAssignableFrom(t) AndAlso Not t.IsAbstract Then Return t
            Catch notLoadable As TypeLoadException
            End Try
        Next
        Return Nothing
    End Function

End Module
