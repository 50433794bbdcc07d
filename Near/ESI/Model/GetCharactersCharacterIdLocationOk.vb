Namespace Model
    ''' <summary>
    ''' A character's location (GET /characters/{character_id}/location/).
    ''' </summary>
    Public Class GetCharactersCharacterIdLocationOk

#Region "Properties"

        ''' <summary>
        ''' The solar system the character is in.
        ''' </summary>
        <JsonProperty("solar_system_id")>
        Public Property SolarSystemId As Integer?

        ''' <summary>
        ''' The station the character is docked in, if any.
        ''' </summary>
        <JsonProperty("station_id")>
        Public Property StationId As Integer?

        ''' <summary>
        ''' The structure the character is docked in, if any.
        ''' </summary>
        <JsonProperty("structure_id")>
        Public Property StructureId As Long?

#End Region

    End Class
End Namespace
