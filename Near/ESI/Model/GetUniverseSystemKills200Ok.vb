Namespace Model
    ''' <summary>
    ''' Kills in one solar system in the last hour (GET /universe/system_kills/).
    ''' </summary>
    Public Class GetUniverseSystemKills200Ok

#Region "Properties"

        ''' <summary>
        ''' The solar system.
        ''' </summary>
        <JsonProperty("system_id")>
        Public Property SystemId As Integer?

        ''' <summary>
        ''' NPCs killed.
        ''' </summary>
        <JsonProperty("npc_kills")>
        Public Property NpcKills As Integer?

        ''' <summary>
        ''' Pods killed.
        ''' </summary>
        <JsonProperty("pod_kills")>
        Public Property PodKills As Integer?

        ''' <summary>
        ''' Player ships killed.
        ''' </summary>
        <JsonProperty("ship_kills")>
        Public Property ShipKills As Integer?

#End Region

    End Class
End Namespace
