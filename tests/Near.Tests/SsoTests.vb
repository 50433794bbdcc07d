Imports System.ServiceModel
Imports Near.Services
Imports Stubs
Imports Xunit

''' <summary>
''' The token exchange of the SSO login through the program's WCF client, against the token
''' service stand-in.
''' </summary>
Public Class SsoTests
    <Fact>
    Public Sub SsoClientTurnsTheAuthorizationCodeAndThenTheRefreshTokenIntoAccessTokens()
        Using server As New SsoServer()
            server.Characters(90000001) = "Pilot One"
            server.Codes("code-of-the-callback") = 90000001
            ' The program reads binding and address from its configuration file; a test names them.
            Dim client As New SsoClient(New BasicHttpBinding(), New EndpointAddress(server.BaseAddress & "/SsoService.svc"))

            Dim token = client.CreateAccesTokenFromAuthCodeRequest("code-of-the-callback")
            Assert.Equal(90000001L, server.Tokens(token.AccessToken))
            Assert.Equal(1200L, token.ExpiresIn)
            Assert.Equal("Bearer", token.TokenType)

            ' A code is good for one login; the refresh token gives a new access token for the
            ' same character.
            Assert.Null(client.CreateAccesTokenFromAuthCodeRequest("code-of-the-callback"))
            Dim refreshed = client.CreateAccesTokenFromRefreshTokenRequest(token.RefreshToken)
            Assert.NotEqual(token.AccessToken, refreshed.AccessToken)
            Assert.Equal(90000001L, server.Tokens(refreshed.AccessToken))
            Assert.Null(client.CreateAccesTokenFromRefreshTokenRequest("unknown"))
        End Using
    End Sub
End Class
