Namespace Model
    ''' <summary>
    ''' A structure (GET /universe/structures/{structure_id}/).
    ''' </summary>
    Public Class GetUniverseStructuresStructureIdOk

#Region "Properties"

        ''' <summary>
        ''' The structure name.
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String

        ''' <summary>
        ''' The solar system the structure is in.
        ''' </summary>
        <JsonProperty("solar_system_id")>
        Public Property SolarSystemId As Integer?

        ''' <summary>
        ''' The structure's type.
        ''' </summary>
        <JsonProperty("type_id")>
        Public Property TypeId As Integer?

        ''' <summary>
        ''' The structure's coordinates in its system.
        ''' </summary>
        <JsonProperty("position")>
        Public Property Position As GetUniverseStructuresStructureIdPosition

#End Region

    End Class
End Namespace
