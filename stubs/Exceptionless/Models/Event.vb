' Stand-in for Exceptionless.Models.Event of the Exceptionless package (not served here).
Namespace Models
    ''' <summary>
    ''' A submitted event: "log" for CreateLog, "error" for an unhandled exception.
    ''' </summary>
    Public Class [Event]

#Region "Properties"

        ''' <summary>
        ''' The event type ("log" or "error").
        ''' </summary>
        Public Property Type As String

        ''' <summary>
        ''' Where the event comes from (the log source or the exception type).
        ''' </summary>
        Public Property Source As String

        ''' <summary>
        ''' The log message or exception message.
        ''' </summary>
        Public Property Message As String

#End Region

    End Class
End Namespace
