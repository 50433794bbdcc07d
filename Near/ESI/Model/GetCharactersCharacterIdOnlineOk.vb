Namespace Model
    ''' <summary>
    ''' A character's online status (GET /characters/{character_id}/online/).
    ''' </summary>
    Public Class GetCharactersCharacterIdOnlineOk

#Region "Properties"

        ''' <summary>
        ''' True when the character is logged in.
        ''' </summary>
        <JsonProperty("online")>
        Public Property Online As Boolean?

#End Region

    End Class
End Namespace
