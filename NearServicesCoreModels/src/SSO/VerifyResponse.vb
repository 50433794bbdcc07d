' Token verification result. Only CharacterId has an explicit JSON name, "CharacterID", and the
' other properties map by name.
Imports Newtonsoft.Json

Namespace SSO
Public Class VerifyResponse
    <JsonProperty(PropertyName:="CharacterID")>
    Public Property CharacterId As Long

    Public Property CharacterName As String
    Public Property ExpiresOn As Date

    Public Property Scopes As String

    Public Property TokenType As String

    Public Property CharacterOwnerHash As String
End Class
End Namespace
