Namespace Model
    ''' <summary>
    ''' The coordinates of a structure.
    ''' </summary>
    Public Class GetUniverseStructuresStructureIdPosition

#Region "Properties"

        ''' <summary>
        ''' x coordinate.
        ''' </summary>
        <JsonProperty("x")>
        Public Property X As Double?

        ''' <summary>
        ''' y coordinate.
        ''' </summary>
        <JsonProperty("y")>
        Public Property Y As Double?

        ''' <summary>
        ''' z coordinate.
        ''' </summary>
        <JsonProperty("z")>
        Public Property Z As Double?

#End Region

    End Class
End Namespace
