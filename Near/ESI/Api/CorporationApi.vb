Namespace Api
    ''' <summary>
    ''' ESI corporation routes.
    ''' </summary>
    Public Class CorporationApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' GET /corporations/{corporation_id}/: public information about a corporation.
        ''' </summary>
        Public Function GetCorporationsCorporationIdAsyncWithHttpInfo(corporationId As Integer?, Optional datasource As String = Nothing,
                                                                      Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of GetCorporationsCorporationIdOk))
            Return GetAsync(Of GetCorporationsCorporationIdOk)($"/corporations/{corporationId}/", datasource, ifNoneMatch)
        End Function

#End Region

    End Class
End Namespace
