' Stand-in for EventBuilder of the Exceptionless package (not served here).
Imports Exceptionless.Models

''' <summary>
''' An event being built; Submit hands it to its client.
''' </summary>
Public Class EventBuilder

#Region "Fields"

    Private ReadOnly _client As ExceptionlessClient

#End Region

#Region "Properties"

    ''' <summary>
    ''' The event that Submit submits.
    ''' </summary>
    Public ReadOnly Property Target As [Event]

#End Region

    ''' <summary>
    ''' Creates a builder of the event for the client.
    ''' </summary>
    Public Sub New(client As ExceptionlessClient, ev As [Event])
        _client = client
        Target = ev
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Submits the event through the client, which raises SubmittedEvent.
    ''' </summary>
    Public Sub Submit()
        _client.SubmitEvent(Target)
    End Sub

#End Region

End Class
