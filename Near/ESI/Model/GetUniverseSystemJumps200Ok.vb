Namespace Model
    ''' <summary>
    ''' Jumps into one solar system in the last hour (GET /universe/system_jumps/).
    ''' </summary>
    Public Class GetUniverseSystemJumps200Ok

#Region "Properties"

        ''' <summary>
        ''' The solar system.
        ''' </summary>
        <JsonProperty("system_id")>
        Public Property SystemId As Integer?

        ''' <summary>
        ''' Ship jumps.
        ''' </summary>
        <JsonProperty("ship_jumps")>
        Public Property ShipJumps As Integer?

#End Region

    End Class
End Namespace
