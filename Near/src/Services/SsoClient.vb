' Acts as the client proxy for the single sign-on service. Each constructor hands its arguments to
' ClientBase, which builds the channel either from a named endpoint configuration or from an
' explicit binding and address. Every operation passes its token string unchanged to the matching
' ISso call on that channel and returns an AccessTokenResponse, either directly or as a Task.
Option Strict On
Option Explicit On


Namespace Services
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class SsoClient
        Inherits System.ServiceModel.ClientBase(Of Near.Services.ISso)
        Implements Near.Services.ISso
        
        ''' <summary>
        ''' With no arguments, configuration must supply the endpoint for ISso.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The address given here overrides the address in the named configuration, while the
        ''' binding still comes from that configuration.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The binding and address come from code, so no endpoint configuration is read.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Blocks until the service replies, and any fault surfaces as an exception from the
        ''' channel.
        ''' </summary>
        Public Function CreateAccesTokenFromAuthCodeRequest(ByVal authCode As String) As Near.Services.Core.Models.SSO.AccessTokenResponse Implements Near.Services.ISso.CreateAccesTokenFromAuthCodeRequest
            Return MyBase.Channel.CreateAccesTokenFromAuthCodeRequest(authCode)
        End Function
        
        ''' <summary>
        ''' Returns the channel's own Task, and awaiting it gives the same response as the blocking
        ''' call.
        ''' </summary>
        Public Function CreateAccesTokenFromAuthCodeRequestAsync(ByVal authCode As String) As System.Threading.Tasks.Task(Of Near.Services.Core.Models.SSO.AccessTokenResponse) Implements Near.Services.ISso.CreateAccesTokenFromAuthCodeRequestAsync
            Return MyBase.Channel.CreateAccesTokenFromAuthCodeRequestAsync(authCode)
        End Function
        
        ''' <summary>
        ''' Mirrors the auth-code call, so only the token argument differs.
        ''' </summary>
        Public Function CreateAccesTokenFromRefreshTokenRequest(ByVal refreshToken As String) As Near.Services.Core.Models.SSO.AccessTokenResponse Implements Near.Services.ISso.CreateAccesTokenFromRefreshTokenRequest
            Return MyBase.Channel.CreateAccesTokenFromRefreshTokenRequest(refreshToken)
        End Function
        
        Public Function CreateAccesTokenFromRefreshTokenRequestAsync(ByVal refreshToken As String) As System.Threading.Tasks.Task(Of Near.Services.Core.Models.SSO.AccessTokenResponse) Implements Near.Services.ISso.CreateAccesTokenFromRefreshTokenRequestAsync
            Return MyBase.Channel.CreateAccesTokenFromRefreshTokenRequestAsync(refreshToken)
        End Function
    End Class
End Namespace
