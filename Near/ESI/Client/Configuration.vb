Namespace Client
    ''' <summary>
    ''' Settings of the ESI client: the address every API class sends its requests to.
    ''' </summary>
    Public Class Configuration

#Region "Properties"

        ''' <summary>
        ''' The base address of ESI that the route paths are appended to. Defaults to the live ESI
        ''' address; set it to point the client at another server.
        ''' </summary>
        Public Property BasePath As String = "https://esi.evetech.net/latest"

#End Region

    End Class
End Namespace
