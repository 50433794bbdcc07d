Namespace Model
    ''' <summary>
    ''' An NPC faction (GET /universe/factions/).
    ''' </summary>
    Public Class GetUniverseFactions200Ok

#Region "Properties"

        ''' <summary>
        ''' The faction id.
        ''' </summary>
        <JsonProperty("faction_id")>
        Public Property FactionId As Integer?

        ''' <summary>
        ''' The faction name.
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String

#End Region

    End Class
End Namespace
