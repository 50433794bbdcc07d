Namespace Model
    ''' <summary>
    ''' A stargate (GET /universe/stargates/{stargate_id}/).
    ''' </summary>
    Public Class GetUniverseStargatesStargateIdOk

#Region "Properties"

        ''' <summary>
        ''' The stargate id.
        ''' </summary>
        <JsonProperty("stargate_id")>
        Public Property StargateId As Integer?

        ''' <summary>
        ''' The solar system the gate is in.
        ''' </summary>
        <JsonProperty("system_id")>
        Public Property SystemId As Integer?

        ''' <summary>
        ''' The gate and system it leads to.
        ''' </summary>
        <JsonProperty("destination")>
        Public Property Destination As GetUniverseStargatesStargateIdDestination

#End Region

    End Class
End Namespace
