' Stand-in for ExceptionlessConfiguration of the Exceptionless package (not served here): it only
' holds the settings the application sets.

''' <summary>
''' Settings of an ExceptionlessClient.
''' </summary>
Public Class ExceptionlessConfiguration

#Region "Properties"

    ''' <summary>
    ''' The project's API key.
    ''' </summary>
    Public Property ApiKey As String

    ''' <summary>
    ''' Whether sessions are tracked.
    ''' </summary>
    Public Property SessionsEnabled As Boolean

#End Region

#Region "Methods"

    ''' <summary>
    ''' Turns session tracking on (heartbeats are not sent by this stand-in).
    ''' </summary>
    Public Sub UseSessions(Optional sendHeartbeats As Boolean = True)
        SessionsEnabled = True
    End Sub

#End Region

End Class
