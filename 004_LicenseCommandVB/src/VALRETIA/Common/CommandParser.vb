Namespace VALRETIA.Common
    ''' <summary>
    ''' Reads the process arguments against the registered arguments: "-f value" or "--filename value";
    ''' each argument found runs its action with its parameter.
    ''' </summary>
    Friend Class CommandParser
        Private ReadOnly _Title As String
        Private ReadOnly _Arguments As New List(Of CommandArgument)

        ''' <summary>
        ''' Neither list is cleared by Parse, so calling Parse again adds to what an earlier call
        ''' collected.
        ''' </summary>
        Public ReadOnly Property UnknownCommands As New List(Of String)
        Public ReadOnly Property MissingRequiredCommands As New List(Of String)

        Public Sub New(title As String)
            _Title = title
        End Sub

        Public Sub Argument(name As String, longName As String, description As String, parameterName As String, flags As UInteger, action As Action(Of CommandParser, String))
            Dim arg As New CommandArgument With {.Name = name, .LongName = longName, .Description = description,
                .ParameterName = parameterName, .Flags = flags, .PropAction = action}
            If Not _Arguments.Contains(arg) Then _Arguments.Add(arg)
        End Sub

        Public Sub Argument(name As String, longName As String, description As String, action As Action(Of CommandParser, String))
            ' Registers an argument with no parameter name, so GetHelp shows it without a "<name>"
            ' part.
            Argument(name, longName, description, "", CommandArgumentFlags.None, action)
        End Sub

        Public Sub Argument(name As String, longName As String, description As String, flags As UInteger, action As Action(Of CommandParser, String))
            Argument(name, longName, description, "", flags, action)
        End Sub

        ''' <summary>Parses the arguments this process was started with.</summary>
        Public Sub Parse()
            ' Element 0 of GetCommandLineArgs is the program itself, so Skip(1) leaves only the
            ' real arguments.
            Parse(Environment.GetCommandLineArgs().Skip(1).ToArray())
        End Sub

        Public Sub Parse(args As String())
            Dim seen As New List(Of CommandArgument)
            Dim i As Integer = 0
            While i < args.Length
                Dim token As String = args(i)
                Dim found As CommandArgument = Nothing
                ' The "--" test must come before the "-" test, because every long form also starts
                ' with "-". Long names match case-insensitively, while short names are compared
                ' with =.
                If token.StartsWith("--") Then
                    found = _Arguments.Find(Function(a) String.Equals(a.LongName, token.Substring(2), StringComparison.OrdinalIgnoreCase))
                ElseIf token.StartsWith("-") Then
                    found = _Arguments.Find(Function(a) a.Name = token.Substring(1))
                End If
                ' Any token that matches no registered argument lands here, including "-x" and
                ' bare values such as "a.txt".
                If found Is Nothing Then
                    UnknownCommands.Add(token)
                Else
                    Dim value As String = Nothing
                    ' The next token is taken as the value even when it starts with "-". For
                    ' {"-f", "a.txt"} the action gets "a.txt" and i ends at 2. When "-f" is the
                    ' last token, the action gets Nothing.
                    If CommandArgumentFlags.FlagEnabled(found.Flags, CommandArgumentFlags.TakesParameter) AndAlso i + 1 < args.Length Then
                        i += 1
                        value = args(i)
                    End If
                    ' The action runs as soon as its token is read, in command-line order, so an
                    ' argument given twice runs twice.
                    seen.Add(found)
                    found.PropAction.Invoke(Me, value)
                End If
                i += 1
            End While
            ' Required arguments are checked only after all tokens are read, and each missing one
            ' is reported in its "--long" form.
            For Each arg As CommandArgument In _Arguments
                If CommandArgumentFlags.FlagEnabled(arg.Flags, CommandArgumentFlags.Required) AndAlso Not seen.Contains(arg) Then
                    MissingRequiredCommands.Add("--" & arg.LongName)
                End If
            Next
        End Sub

        ''' <summary>The title and one line per argument that is not hidden.</summary>
        Public Function GetHelp() As String
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine(_Title)
            sb.AppendLine("Usage: " & My.Application.Info.AssemblyName & " [options]")
            For Each arg As CommandArgument In _Arguments
                If CommandArgumentFlags.FlagDisabled(arg.Flags, CommandArgumentFlags.HideInUsage) Then
                    Dim names As String = "-" & arg.Name & ", --" & arg.LongName
                    If arg.ParameterName <> "" Then names &= " <" & arg.ParameterName & ">"
                    ' {0,-48} pads the names to 48 characters so the descriptions line up. Longer
                    ' names push their description to the right.
                    sb.AppendLine(String.Format("  {0,-48} {1}", names, arg.Description))
                End If
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
