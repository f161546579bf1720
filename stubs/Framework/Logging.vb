' Replacement of the maker's logging helpers: the indent of log lines (a log4net pattern
' converter, "%indent" in the host's layout) and the tools' log level names.
Imports System.IO

Namespace VALRETIA.Framework.IO

    Public Class VALRETIAIndentConverter
        Inherits log4net.Layout.Pattern.PatternLayoutConverter

        ''' <summary>The indent level of the following log lines.</summary>
        Public Shared Property Indent As UInteger

        Protected Overrides Sub Convert(writer As TextWriter, loggingEvent As log4net.Core.LoggingEvent)
            writer.Write(New String(" "c, CInt(Indent) * 2))
        End Sub
    End Class

    Public Class LogManager
        Public Enum LogLevelConstants
            Minimal = 0
            Low = 1
            Detailed = 2
            High = 3
        End Enum
    End Class

End Namespace
