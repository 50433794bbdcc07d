Namespace Model
    ''' <summary>
    ''' A character found by name.
    ''' </summary>
    Public Class PostUniverseIdsCharacter

#Region "Properties"

        ''' <summary>
        ''' The character id.
        ''' </summary>
        <JsonProperty("id")>
        Public Property Id As Integer?

        ''' <summary>
        ''' The character name.
        ''' </summary>
        <JsonProperty("name")>
        Public Property Name As String

#End Region

    End Class
End Namespace
