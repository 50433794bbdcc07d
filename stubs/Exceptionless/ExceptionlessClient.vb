' Stand-in for ExceptionlessClient of the Exceptionless package (not served here). It sends nothing
' anywhere: each submitted event is only handed to the SubmittedEvent handlers.
Imports Exceptionless.Logging
Imports Exceptionless.Models

''' <summary>
''' Builds events and "submits" them by raising SubmittedEvent.
''' </summary>
Public Class ExceptionlessClient

#Region "Properties"

    ''' <summary>
    ''' The client the application uses.
    ''' </summary>
    Public Shared ReadOnly Property [Default] As New ExceptionlessClient()

    ''' <summary>
    ''' The client's settings.
    ''' </summary>
    Public ReadOnly Property Configuration As New ExceptionlessConfiguration()

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised for each event after it was submitted.
    ''' </summary>
    Public Event SubmittedEvent As EventHandler(Of EventSubmittedEventArgs)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates a log event from source and message; Submit() on the result submits it. The level
    ''' is not kept, as nothing is sent.
    ''' </summary>
    Public Function CreateLog(source As String, message As String, level As LogLevel) As EventBuilder
        Return New EventBuilder(Me, New [Event] With {.Type = "log", .Source = source, .Message = message})
    End Function

    ''' <summary>
    ''' Submits an event: raises SubmittedEvent for it.
    ''' </summary>
    Friend Sub SubmitEvent(ev As [Event])
        RaiseEvent SubmittedEvent(Me, New EventSubmittedEventArgs(ev))
    End Sub

#End Region

End Class
