Namespace Api
    ''' <summary>
    ''' ESI character routes.
    ''' </summary>
    Public Class CharacterApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' GET /characters/{character_id}/: public information about a character.
        ''' </summary>
        Public Function GetCharactersCharacterIdAsyncWithHttpInfo(characterId As Integer?, Optional datasource As String = Nothing,
                                                                  Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of GetCharactersCharacterIdOk))
            Return GetAsync(Of GetCharactersCharacterIdOk)($"/characters/{characterId}/", datasource, ifNoneMatch)
        End Function

#End Region

    End Class
End Namespace
