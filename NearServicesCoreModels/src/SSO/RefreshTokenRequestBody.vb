' Request body for renewing tokens with the OAuth refresh_token grant. The constructor fixes the
' grant type, and ToString exposes the token value.
Imports Newtonsoft.Json

Namespace SSO
Public Class RefreshTokenRequestBody
    <JsonProperty(PropertyName:="grant_type")>
    Public Property GrantType As String

    <JsonProperty(PropertyName:="refresh_token")>
    Public Property RefreshToken As String

    Public Sub New(refreshToken As String)
        GrantType = "refresh_token"
        Me.RefreshToken = refreshToken
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Refresh Token: {0}", RefreshToken)
    End Function
End Class
End Namespace
