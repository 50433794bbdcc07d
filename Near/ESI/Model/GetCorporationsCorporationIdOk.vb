Namespace Model
    ''' <summary>
    ''' Public information about a corporation (GET /corporations/{corporation_id}/).
    ''' </summary>
    Public Class GetCorporationsCorporationIdOk

#Region "Properties"

        ''' <summary>
        ''' The corporation name.
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String

        ''' <summary>
        ''' The corporation ticker.
        ''' </summary>
        <JsonProperty("ticker")>
        Public Property Ticker As String

#End Region

    End Class
End Namespace
