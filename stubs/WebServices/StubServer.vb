' Base of the web-service stand-ins in this folder: a small HTTP server on System.Net.HttpListener,
' bound to 127.0.0.1 on a free port. It stands in for no server itself.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Serves each request on a background thread by handing it to Answer. New starts it; Dispose stops it.
''' </summary>
Public MustInherit Class StubServer
    Implements IDisposable

#Region "Fields"
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _requests As New List(Of String)
#End Region

#Region "Properties"
    ''' <summary>
    ''' The address served, e.g. "http://127.0.0.1:40123", with no trailing slash.
    ''' </summary>
    Public ReadOnly Property BaseAddress As String

    ''' <summary>
    ''' Path and query of every request served so far, oldest first.
    ''' </summary>
    Public ReadOnly Property Requests As List(Of String)
        Get
            SyncLock _requests
                Return _requests.ToList()
            End SyncLock
        End Get
    End Property
#End Region

#Region "Constructors"
    Protected Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        BaseAddress = $"http://127.0.0.1:{port}"
        _listener.Prefixes.Add(BaseAddress & "/")
        _listener.Start()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Computes the reply to one request.
    ''' </summary>
    Protected MustOverride Function Answer(request As HttpListenerRequest) As Reply

    Private Sub Serve()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            SyncLock _requests
                _requests.Add(context.Request.Url.PathAndQuery)
            End SyncLock
            Dim result As Reply
            Try
                result = Answer(context.Request)
            Catch ex As Exception
                result = New Reply(500, "text/plain", ex.Message)
            End Try
            Try
                context.Response.StatusCode = result.StatusCode
                context.Response.ContentType = result.ContentType
                For Each name As String In result.Headers
                    context.Response.Headers(name) = result.Headers(name)
                Next
                context.Response.ContentLength64 = result.Body.Length
                context.Response.OutputStream.Write(result.Body, 0, result.Body.Length)
                context.Response.Close()
            Catch ex As Exception
                context.Response.Abort()
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
#End Region

    ''' <summary>
    ''' One HTTP reply: status, media type, extra headers and body.
    ''' </summary>
    Public Class Reply
        Public ReadOnly Property StatusCode As Integer
        Public ReadOnly Property ContentType As String
        Public ReadOnly Property Body As Byte()
        Public ReadOnly Property Headers As New WebHeaderCollection()

        Public Sub New(statusCode As Integer, contentType As String, body As Byte())
            Me.StatusCode = statusCode
            Me.ContentType = contentType
            Me.Body = body
        End Sub

        Public Sub New(statusCode As Integer, contentType As String, text As String)
            Me.New(statusCode, contentType, Encoding.UTF8.GetBytes(text))
        End Sub
    End Class
End Class
