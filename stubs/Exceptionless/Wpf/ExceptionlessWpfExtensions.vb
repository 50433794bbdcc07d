' Stand-in for the Register extension of the Exceptionless.Wpf package (not served here): it hooks
' the unhandled-exception events and submits each exception as an "error" event, which the client
' only hands to its SubmittedEvent handlers.
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading
Imports Exceptionless.Models

Namespace Wpf
    ''' <summary>
    ''' Registers a client for the unhandled exceptions of the application.
    ''' </summary>
    Public Module ExceptionlessWpfExtensions

        ''' <summary>
        ''' Submits every unhandled exception of the app domain and of the calling thread's dispatcher
        ''' as an "error" event. No crash dialog is shown by this stand-in.
        ''' </summary>
        <Extension>
        Public Sub Register(client As ExceptionlessClient, Optional showDialog As Boolean = True)
            AddHandler AppDomain.CurrentDomain.UnhandledException,
                Sub(sender, e) SubmitError(client, TryCast(e.ExceptionObject, Exception))
            AddHandler Dispatcher.CurrentDispatcher.UnhandledException,
                Sub(sender, e) SubmitError(client, e.Exception)
        End Sub

        ''' <summary>
        ''' Submits an exception as an "error" event.
        ''' </summary>
        Private Sub SubmitError(client As ExceptionlessClient, ex As Exception)
            client.SubmitEvent(New [Event] With {.Type = "error", .Source = ex?.GetType().FullName, .Message = ex?.Message})
        End Sub

    End Module
End Namespace
