Namespace Model
    ''' <summary>
    ''' A solar system (GET /universe/systems/{system_id}/).
    ''' </summary>
    Public Class GetUniverseSystemsSystemIdOk

#Region "Properties"

        ''' <summary>
        ''' The solar system id.
        ''' </summary>
        <JsonProperty("system_id")>
        Public Property SystemId As Integer?

        ''' <summary>
        ''' The solar system name.
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String

        ''' <summary>
        ''' The ids of the system's stargates.
        ''' </summary>
        <JsonProperty("stargates")>
        Public Property Stargates As List(Of Integer?)

#End Region

    End Class
End Namespace
