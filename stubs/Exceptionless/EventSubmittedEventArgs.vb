' Stand-in for EventSubmittedEventArgs of the Exceptionless package (not served here).
Imports Exceptionless.Models

''' <summary>
''' Arguments of ExceptionlessClient.SubmittedEvent: the submitted event.
''' </summary>
Public Class EventSubmittedEventArgs
    Inherits EventArgs

#Region "Properties"

    ''' <summary>
    ''' The submitted event.
    ''' </summary>
    Public ReadOnly Property [Event] As [Event]

#End Region

    ''' <summary>
    ''' Creates the arguments.
    ''' </summary>
    Public Sub New(ev As [Event])
        Me.Event = ev
    End Sub

End Class
