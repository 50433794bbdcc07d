Namespace Model
    ''' <summary>
    ''' Where a stargate leads.
    ''' </summary>
    Public Class GetUniverseStargatesStargateIdDestination

#Region "Properties"

        ''' <summary>
        ''' The destination gate.
        ''' </summary>
        <JsonProperty("stargate_id")>
        Public Property StargateId As Integer?

        ''' <summary>
        ''' The destination solar system.
        ''' </summary>
        <JsonProperty("system_id")>
        Public Property SystemId As Integer?

#End Region

    End Class
End Namespace
