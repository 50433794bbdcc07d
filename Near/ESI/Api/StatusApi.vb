Namespace Api
    ''' <summary>
    ''' ESI server status route.
    ''' </summary>
    Public Class StatusApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' GET /status/: the game server's status and player count.
        ''' </summary>
        Public Function GetStatusAsyncWithHttpInfo(Optional datasource As String = Nothing,
                                                   Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of GetStatusOk))
            Return GetAsync(Of GetStatusOk)("/status/", datasource, ifNoneMatch)
        End Function

#End Region

    End Class
End Namespace
