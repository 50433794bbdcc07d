Namespace Model
    ''' <summary>
    ''' The sovereignty holder of one solar system (GET /sovereignty/map/).
    ''' </summary>
    Public Class GetSovereigntyMap200Ok

#Region "Properties"

        ''' <summary>
        ''' The solar system.
        ''' </summary>
        <JsonProperty("system_id")>
        Public Property SystemId As Integer?

        ''' <summary>
        ''' The holding alliance, if any.
        ''' </summary>
        <JsonProperty("alliance_id")>
        Public Property AllianceId As Integer?

        ''' <summary>
        ''' The holding corporation, if any.
        ''' </summary>
        <JsonProperty("corporation_id")>
        Public Property CorporationId As Integer?

        ''' <summary>
        ''' The holding NPC faction, if any.
        ''' </summary>
        <JsonProperty("faction_id")>
        Public Property FactionId As Integer?

#End Region

    End Class
End Namespace
