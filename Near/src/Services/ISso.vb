Option Strict On
Option Explicit On


Namespace Services

    ''' <summary>
    ''' The contract of the token service that turns an SSO authorization code or a refresh token
    ''' into an access token.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="Near.Services.ISso")>
    Public Interface ISso

        ''' <summary>
        ''' Turns an SSO authorization code into an access token; the Action and ReplyAction URIs
        ''' are what identify this operation's request and reply messages on the wire.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISso/CreateAccesTokenFromAuthCodeRequest", ReplyAction:="http://tempuri.org/ISso/CreateAccesTokenFromAuthCodeRequestResponse")>
        Function CreateAccesTokenFromAuthCodeRequest(ByVal authCode As String) As Near.Services.Core.Models.SSO.AccessTokenResponse

        ''' <summary>
        ''' Shares its Action and ReplyAction with the synchronous method above, so WCF treats the
        ''' pair as one service operation that callers can invoke either blocking or through a Task.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISso/CreateAccesTokenFromAuthCodeRequest", ReplyAction:="http://tempuri.org/ISso/CreateAccesTokenFromAuthCodeRequestResponse")>
        Function CreateAccesTokenFromAuthCodeRequestAsync(ByVal authCode As String) As System.Threading.Tasks.Task(Of Near.Services.Core.Models.SSO.AccessTokenResponse)

        ''' <summary>
        ''' Turns a refresh token into a new access token, returning the same response type as the
        ''' authorization-code exchange.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISso/CreateAccesTokenFromRefreshTokenRequest", ReplyAction:="http://tempuri.org/ISso/CreateAccesTokenFromRefreshTokenRequestResponse")>
        Function CreateAccesTokenFromRefreshTokenRequest(ByVal refreshToken As String) As Near.Services.Core.Models.SSO.AccessTokenResponse

        ''' <summary>
        ''' Task-based form of the refresh-token exchange; its Action matches the synchronous
        ''' method, so both map to a single operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISso/CreateAccesTokenFromRefreshTokenRequest", ReplyAction:="http://tempuri.org/ISso/CreateAccesTokenFromRefreshTokenRequestResponse")>
        Function CreateAccesTokenFromRefreshTokenRequestAsync(ByVal refreshToken As String) As System.Threading.Tasks.Task(Of Near.Services.Core.Models.SSO.AccessTokenResponse)

    End Interface

End Namespace
