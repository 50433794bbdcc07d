' Passes strings between processes over a named pipe. StartServer runs a background loop that
' accepts one client at a time and reads until that client closes its end. It then raises
' ReceiveString on the WPF dispatcher thread. Write is the client side: it connects, sends its
' text and disposes the stream, which ends the server's read. StopServer sets the shared
' cancellation token, which the loop checks only between connections.
Imports System.IO
Imports System.IO.Pipes
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading

Namespace SSO
Public Class NamedPipeManager
    ''' <summary>
    ''' The constructor always replaces this default.
    ''' </summary>
    Public NamedPipeName As String = "N.E.A.R. 2"

    Private ReadOnly _tokenSource As New CancellationTokenSource()
    Private _ct As CancellationToken = _tokenSource.Token

    Public Event ReceiveString As Action(Of String)

    Public Sub New(name As String)
        NamedPipeName = name
    End Sub

    Public Sub StartServer()
        Task.Run(
            Sub()
                Dim ps As PipeSecurity = New PipeSecurity()
                ' The only access rule added grants read/write to the current Windows user.
                ps.AddAccessRule(New PipeAccessRule(WindowsIdentity.GetCurrent().User, PipeAccessRights.ReadWrite, AccessControlType.Allow))
                While Not _ct.IsCancellationRequested
                    Try
                        Dim text As String
                        ' Passing -1 allows the maximum number of server instances. A fresh
                        ' instance is created for each message.
                        Using pipeServer As New NamedPipeServerStream(NamedPipeName, PipeDirection.InOut, -1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous, 4096, 4096, ps)
                            ' Blocks until a client connects, so cancellation is not seen while
                            ' waiting here.
                            pipeServer.WaitForConnection()
                            Using sr As New StreamReader(pipeServer)
                                ' ReadToEnd returns only when the client disposes its writer.
                                text = sr.ReadToEnd()
                            End Using
                        End Using

                        ' Raised after both Using blocks, so the pipe is closed before any handler
                        ' runs.
                        OnReceiveString(text)
                    Catch ex As Exception
                        ' Errors are only logged, and the loop goes on to accept the next client.
                        System.Console.WriteLine(ex.Message)
                    End Try
                End While
                ' Ends the task as cancelled once the loop exits.
                _ct.ThrowIfCancellationRequested()
            End Sub)
    End Sub

    Public Sub StopServer()
        _tokenSource.Cancel()
    End Sub

    Private Sub OnReceiveString(text As String)
        ' BeginInvoke queues the event without waiting for it, and this needs a running WPF
        ' Application.
        System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                      RaiseEvent ReceiveString(text)
                                                                  End Sub)

    End Sub

    ''' <summary>
    ''' Returns False when no server accepts within connectTimeout milliseconds, which defaults to
    ''' 300.
    ''' </summary>
    Public Function Write(text As String, Optional connectTimeout As Integer = 300) As Boolean
        Using pipeClient As New NamedPipeClientStream(NamedPipeName)
            Try
                pipeClient.Connect(connectTimeout)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Return False
            End Try

            If Not pipeClient.IsConnected Then
                Console.WriteLine("Not connected")
                Return False
            End If

            ' Disposing the writer closes the pipe, which signals end of stream to the server's
            ' ReadToEnd.
            Using sw As New StreamWriter(pipeClient)
                sw.Write(text)
                sw.Flush()
            End Using

        End Using

        Return True
    End Function


End Class
End Namespace
