Imports log4net.Core
Imports log4net.Layout.Pattern

Namespace VALRETIA.Framework.IO

    ''' <summary>
    ''' log4net pattern converter that writes the current indent level (two blanks a level), so nested
    ''' log lines are indented. Registered in a PatternLayout as a &lt;converter&gt; named e.g. "indent"
    ''' and used as %indent in the conversion pattern.
    ''' </summary>
    Public Class VALRETIAIndentConverter
        Inherits PatternLayoutConverter

        Public Shared Property Indent As UInteger = 0

        Protected Overrides Sub Convert(writer As System.IO.TextWriter, loggingEvent As LoggingEvent)
            writer.Write(New String(" "c, CInt(Indent) * 2))
        End Sub

    End Class

End Namespace
