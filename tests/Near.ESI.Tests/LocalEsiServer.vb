Imports System.Net
Imports Stubs

''' <summary>
''' The tests' own ESI server on 127.0.0.1: each request is answered with the reply the handler
''' computes from it.
''' </summary>
Friend Class LocalEsiServer
    Inherits StubServer

    Private ReadOnly _handler As Func(Of HttpListenerRequest, Reply)

    ''' <summary>
    ''' The address to give Configuration.BasePath.
    ''' </summary>
    Public ReadOnly Property BasePath As String

    Public Sub New(handler As Func(Of HttpListenerRequest, Reply))
        _handler = handler
        BasePath = BaseAddress & "/latest"
    End Sub

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        Return _handler(request)
    End Function
End Class
