' Request body that trades an authorization code for tokens. Json.NET serializes it with the OAuth
' field names grant_type and code, and the constructor fixes the grant type.
Imports Newtonsoft.Json

Namespace SSO
Public Class AccessTokenRequestBody
    <JsonProperty(PropertyName:="grant_type")>
    Public Property GrantType As String

    <JsonProperty(PropertyName:="code")>
    Public Property Code As String

    Public Sub New(authCode As String)
        GrantType = "authorization_code"
        Code = authCode
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Auth Code: {0}", Code)
    End Function
End Class
End Namespace
