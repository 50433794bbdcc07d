' Token endpoint response. Json.NET reads it through the snake_case names, and the empty-namespace
' DataContract lets the XML data contract serializers handle it too. ExpiresIn is a lifetime in
' seconds.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace SSO
<DataContract(Namespace:="")> <Serializable>
Public Class AccessTokenResponse
    <JsonProperty(PropertyName:="access_token")> <DataMember>
    Public Property AccessToken As String

    <JsonProperty(PropertyName:="token_type")> <DataMember>
    Public Property TokenType As String

    <JsonProperty(PropertyName:="expires_in")> <DataMember>
    Public Property ExpiresIn As Long

    <JsonProperty(PropertyName:="refresh_token")> <DataMember>
    Public Property RefreshToken As String
End Class
End Namespace
