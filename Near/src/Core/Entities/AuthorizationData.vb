Imports Near.Services.Core.Models.SSO
Imports Talmedor.Util

Namespace Core.Entities

    ''' <summary>
    ''' The SSO token of a listener and the time it expires. A listener is authorized while it holds
    ''' an access token; an expired token is renewed with its refresh token.
    ''' </summary>
    <Serializable>
    Public Class AuthorizationData
        Inherits NotifyPropertyChangedExtObject

#Region "Fields"
        Private _accessToken As AccessTokenResponse
        Private _expiresOn As Date
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets or sets the token response of the SSO (Nothing when logged out).
        ''' </summary>
        Public Property AccessToken As AccessTokenResponse
            Get
                Return _accessToken
            End Get
            Set(value As AccessTokenResponse)
                If SetProperty(_accessToken, value) Then OnPropertyChanged(NameOf(IsAuthorized))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the local time the access token expires.
        ''' </summary>
        Public Property ExpiresOn As Date
            Get
                Return _expiresOn
            End Get
            Set(value As Date)
                SetProperty(_expiresOn, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets whether the access token has expired.
        ''' </summary>
        Public ReadOnly Property HasExpired As Boolean
            Get
                Return Date.Now >= _expiresOn
            End Get
        End Property

        ''' <summary>
        ''' Gets whether an access token is held.
        ''' </summary>
        Public ReadOnly Property IsAuthorized As Boolean
            Get
                Return _accessToken IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_accessToken.AccessToken)
            End Get
        End Property

#End Region

    End Class

End Namespace
