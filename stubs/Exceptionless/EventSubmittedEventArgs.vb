' Stand-in for EventSubmittedEventArgs of the Exceptionless package (not served here).
Imports Exceptionless.Models

''' <summary>
''' Arguments of ExceptionlessClient.SubmittedEvent: the client and the submitted event.
''' </summary>
Public Class EventSubmittedEventArgs
    Inherits EventArgs

#Region "Properties"

    ''' <summary>
    ''' The client that submitted the event.
    ''' </summary>
    Public ReadOnly Property Client As ExceptionlessClient

    ''' <summary>
    ''' The submitted event.
    ''' </summary>
    Public ReadOnly Property [Event] As [Event]

#End Region

    ''' <summary>
    ''' Creates the arguments.
    ''' </summary>
    Public Sub New(client As ExceptionlessClient, ev As [Event])
        Me.Client = client
        Me.Event = ev
    End Sub

End Class
