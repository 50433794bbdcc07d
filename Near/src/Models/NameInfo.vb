Namespace Models

    ''' <summary>
    ''' The names of a character, its corporation and its alliance.
    ''' </summary>
    Public Class NameInfo

        Public Property CharacterName As String
        Public Property CorporationName As String
        Public Property AllianceName As String

    End Class

End Namespace
