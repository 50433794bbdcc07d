Namespace Api
    ''' <summary>
    ''' ESI alliance routes.
    ''' </summary>
    Public Class AllianceApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' GET /alliances/{alliance_id}/: public information about an alliance.
        ''' </summary>
        Public Function GetAlliancesAllianceIdAsyncWithHttpInfo(allianceId As Integer?, Optional datasource As String = Nothing,
                                                                Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of GetAlliancesAllianceIdOk))
            Return GetAsync(Of GetAlliancesAllianceIdOk)($"/alliances/{allianceId}/", datasource, ifNoneMatch)
        End Function

#End Region

    End Class
End Namespace
