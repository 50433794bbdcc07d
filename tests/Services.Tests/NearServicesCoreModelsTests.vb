Imports System.IO
Imports System.IO.Pipes
Imports Near.Services.Core.Models.SSO
Imports Newtonsoft.Json
Imports Xunit

Public Class NamedPipeManagerTests
    <Fact>
    Public Sub WriteDeliversTextToTheServerAndFailsWithoutOne()
        ' A fresh GUID in the name keeps this pipe from meeting any other pipe on the machine.
        Dim name = "near-test-" & Guid.NewGuid().ToString("N")
        Dim manager As New NamedPipeManager(name)
        ' No server is listening under that name yet, so Write must return False within its 100
        ' timeout rather than throw.
        Assert.False(manager.Write("nobody listens", 100))

        Using server As New NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
            ' WaitForConnection blocks, so the reading side runs on its own task. ReadToEnd only
            ' finishes once the writer closes its end. The check on received.Result therefore also
            ' shows that Write let go of the pipe.
            Dim received = Task.Run(Function()
                                        server.WaitForConnection()
                                        Using sr As New StreamReader(server)
                                            Return sr.ReadToEnd()
                                        End Using
                                    End Function)
            Assert.True(manager.Write("eveauth-near://callback/?code=abc", 5000))
            Assert.Equal("eveauth-near://callback/?code=abc", received.Result)
        End Using
    End Sub
End Class

Public Class SsoModelTests
    <Fact>
    Public Sub TokenRequestsAndRepliesUseTheSsoFieldNames()
        ' The whole JSON text is compared, so both the property names and their order are fixed.
        Assert.Equal("{""grant_type"":""authorization_code"",""code"":""c1""}", JsonConvert.SerializeObject(New AccessTokenRequestBody("c1")))
        Assert.Equal("{""grant_type"":""refresh_token"",""refresh_token"":""r1""}", JsonConvert.SerializeObject(New RefreshTokenRequestBody("r1")))

        ' The reply uses snake_case names that map onto the PascalCase properties. token_type is
        ' accepted but not checked.
        Dim token = JsonConvert.DeserializeObject(Of AccessTokenResponse)("{""access_token"":""a"",""token_type"":""Bearer"",""expires_in"":1200,""refresh_token"":""r""}")
        Assert.Equal("a", token.AccessToken)
        Assert.Equal(1200L, token.ExpiresIn)
        Assert.Equal("r", token.RefreshToken)

        ' The verify reply uses PascalCase names such as CharacterID, unlike the token reply.
        Dim verify = JsonConvert.DeserializeObject(Of VerifyResponse)("{""CharacterID"":42,""CharacterName"":""Pilot"",""ExpiresOn"":""2026-01-01T10:00:00""}")
        Assert.Equal(42L, verify.CharacterId)
        Assert.Equal("Pilot", verify.CharacterName)
    End Sub
End Class
