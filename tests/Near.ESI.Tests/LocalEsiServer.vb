Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The tests' own ESI server on 127.0.0.1: each request is answered with the body the handler
''' computes from it (the handler also sets status and headers on the response).
''' </summary>
Friend Class LocalEsiServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()

    ''' <summary>
    ''' The address to give Configuration.BasePath.
    ''' </summary>
    Public ReadOnly Property BasePath As String

    Public Sub New(handler As Func(Of HttpListenerRequest, HttpListenerResponse, String))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        BasePath = $"http://127.0.0.1:{port}/latest"
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _listener.Start()
        Task.Run(Sub()
                     While _listener.IsListening
                         Dim context As HttpListenerContext
                         Try
                             context = _listener.GetContext()
                         Catch ex As Exception
                             Return
                         End Try
                         context.Response.ContentType = "application/json"
                         Dim body = Encoding.UTF8.GetBytes(If(handler(context.Request, context.Response), String.Empty))
                         context.Response.OutputStream.Write(body, 0, body.Length)
                         context.Response.Close()
                     End While
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
