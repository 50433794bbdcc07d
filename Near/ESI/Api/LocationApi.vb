Namespace Api
    ''' <summary>
    ''' ESI character location routes (they need an SSO access token).
    ''' </summary>
    Public Class LocationApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' GET /characters/{character_id}/location/: the character's solar system, station or structure.
        ''' </summary>
        Public Function GetCharactersCharacterIdLocationAsyncWithHttpInfo(characterId As Integer?, Optional datasource As String = Nothing,
                                                                          Optional ifNoneMatch As String = Nothing,
                                                                          Optional token As String = Nothing) As Task(Of ApiResponse(Of GetCharactersCharacterIdLocationOk))
            Return GetAsync(Of GetCharactersCharacterIdLocationOk)($"/characters/{characterId}/location/", datasource, ifNoneMatch, token:=token)
        End Function

        ''' <summary>
        ''' GET /characters/{character_id}/online/: whether the character is logged in.
        ''' </summary>
        Public Function GetCharactersCharacterIdOnlineAsyncWithHttpInfo(characterId As Integer?, Optional datasource As String = Nothing,
                                                                        Optional ifNoneMatch As String = Nothing,
                                                                        Optional token As String = Nothing) As Task(Of ApiResponse(Of GetCharactersCharacterIdOnlineOk))
            Return GetAsync(Of GetCharactersCharacterIdOnlineOk)($"/characters/{characterId}/online/", datasource, ifNoneMatch, token:=token)
        End Function

#End Region

    End Class
End Namespace
