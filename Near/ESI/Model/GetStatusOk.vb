Namespace Model
    ''' <summary>
    ''' The game server's status (GET /status/).
    ''' </summary>
    Public Class GetStatusOk

#Region "Properties"

        ''' <summary>
        ''' Current online player count.
        ''' </summary>
        <JsonProperty("players")>
        Public Property Players As Integer?

#End Region

    End Class
End Namespace
