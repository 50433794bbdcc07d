Namespace Model
    ''' <summary>
    ''' Public information about a character (GET /characters/{character_id}/).
    ''' </summary>
    Public Class GetCharactersCharacterIdOk

#Region "Properties"

        ''' <summary>
        ''' The character name.
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String

        ''' <summary>
        ''' The character's corporation.
        ''' </summary>
        <JsonProperty("corporation_id")>
        Public Property CorporationId As Integer?

        ''' <summary>
        ''' The character's alliance, if any.
        ''' </summary>
        <JsonProperty("alliance_id")>
        Public Property AllianceId As Integer?

#End Region

    End Class
End Namespace
