Namespace Client
    ''' <summary>
    ''' The answer of an ESI request: HTTP status code, response headers and the data read from the
    ''' JSON body (Nothing when the status is not a success or the body is empty).
    ''' </summary>
    Public Class ApiResponse(Of T)

#Region "Properties"

        ''' <summary>
        ''' The HTTP status code of the answer.
        ''' </summary>
        Public ReadOnly Property StatusCode As Integer

        ''' <summary>
        ''' The response and content headers of the answer, by header name.
        ''' </summary>
        Public ReadOnly Property Headers As IDictionary(Of String, String)

        ''' <summary>
        ''' The data read from the JSON body.
        ''' </summary>
        Public ReadOnly Property Data As T

#End Region

        ''' <summary>
        ''' Creates a new response.
        ''' </summary>
        Public Sub New(statusCode As Integer, headers As IDictionary(Of String, String), data As T)
            Me.StatusCode = statusCode
            Me.Headers = headers
            Me.Data = data
        End Sub

    End Class
End Namespace
