' Immutable pair of a character's name and its numeric id, both set only by the constructor.
Namespace Models.Structs
Public Structure NameValidationResult
    Public ReadOnly Property CharacterName As String
    Public ReadOnly Property CharacterId As Long

    Public Sub New(ByVal characterName As String, ByVal characterId As Long)
        Me.CharacterName = characterName
        Me.CharacterId = characterId
    End Sub
End Structure
End Namespace
