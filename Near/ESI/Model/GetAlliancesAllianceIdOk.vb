Namespace Model
    ''' <summary>
    ''' Public information about an alliance (GET /alliances/{alliance_id}/).
    ''' </summary>
    Public Class GetAlliancesAllianceIdOk

#Region "Properties"

        ''' <summary>
        ''' The alliance name.
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String

        ''' <summary>
        ''' The alliance ticker.
        ''' </summary>
        <JsonProperty("ticker")>
        Public Property Ticker As String

#End Region

    End Class
End Namespace
