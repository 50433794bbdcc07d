' Stand-in for Exceptionless.Logging.LogLevel of the Exceptionless package (not served here): the
' levels the application logs at.
Namespace Logging
    ''' <summary>
    ''' Level of a log event.
    ''' </summary>
    Public Enum LogLevel
        Debug
        Warn
    End Enum
End Namespace
