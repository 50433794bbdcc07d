Namespace Model
    ''' <summary>
    ''' The ids found for a list of names (POST /universe/ids/); only characters are read.
    ''' </summary>
    Public Class PostUniverseIdsOk

#Region "Properties"

        ''' <summary>
        ''' The characters whose names matched.
        ''' </summary>
        <JsonProperty("characters")>
        Public Property Characters As List(Of PostUniverseIdsCharacter)

#End Region

    End Class
End Namespace
