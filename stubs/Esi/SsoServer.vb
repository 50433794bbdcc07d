' Stand-in for the game's login (EVE SSO) where the program talks to it: the verify endpoint
' (https://login.eveonline.com/oauth/verify/, GET with a Bearer access token) and the token service
' behind Near.Services.ISso (a WCF basic-HTTP SOAP service that turns an authorization code or a
' refresh token into an access token).
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq

''' <summary>
''' Issues tokens for the authorization codes the test hands in (each code once) and for the
''' refresh tokens it issued, and verifies the access tokens it issued. Verify answers at
''' /oauth/verify/; the token service takes SOAP POSTs at any other path and answers a code or
''' refresh token it doesn't know with a nil result.
''' </summary>
Public Class SsoServer
    Inherits StubServer

#Region "Fields"
    Private Shared ReadOnly _soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly _contract As XNamespace = "http://tempuri.org/"
    Private Shared ReadOnly _instance As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    Private ReadOnly _refreshTokens As New ConcurrentDictionary(Of String, Long)
    Private ReadOnly _expiry As New ConcurrentDictionary(Of String, Date)
#End Region

#Region "Properties"
    ''' <summary>
    ''' Names of the characters that can log in, by id.
    ''' </summary>
    Public Property Characters As New Dictionary(Of Long, String)

    ''' <summary>
    ''' Authorization codes the login handed out (the code of eveauth-near://callback/?code=...), and
    ''' the character each was given to.
    ''' </summary>
    Public Property Codes As New ConcurrentDictionary(Of String, Long)

    ''' <summary>
    ''' Access tokens issued so far and their characters (hand it to EsiServer.Tokens).
    ''' </summary>
    Public ReadOnly Property Tokens As New ConcurrentDictionary(Of String, Long)

    ''' <summary>
    ''' Lifetime of an access token in seconds.
    ''' </summary>
    Public Property TokenSeconds As Integer = 1200
    Public Property Scopes As String = "esi-location.read_location.v1 esi-location.read_online.v1 esi-ui.write_waypoint.v1 esi-universe.read_structures.v1"
#End Region

#Region "Methods"
    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        If request.Url.AbsolutePath.TrimEnd("/"c).EndsWith("/oauth/verify") Then
            If request.HttpMethod <> "GET" Then Return New Reply(405, "text/plain", "Method not allowed")
            Return Verify(request.Headers("Authorization"))
        End If
        If request.HttpMethod <> "POST" Then Return New Reply(405, "text/plain", "Method not allowed")

        ' Like a WCF service, the operation is chosen by the SOAP action, e.g.
        ' "http://tempuri.org/ISso/CreateAccesTokenFromAuthCodeRequest"; its one argument is the
        ' first element in the body's operation element.
        Dim operation = If(request.Headers("SOAPAction"), String.Empty).Trim(""""c).Split("/"c).Last()
        Dim argument = XDocument.Load(request.InputStream).Root.Element(_soap + "Body").Elements().First().Elements().First().Value
        Dim characterId As Long
        Dim refreshToken As String = Nothing
        Select Case operation
            Case "CreateAccesTokenFromAuthCodeRequest"
                If Codes.TryRemove(argument, characterId) Then refreshToken = Guid.NewGuid().ToString("N")
            Case "CreateAccesTokenFromRefreshTokenRequest"
                If _refreshTokens.TryGetValue(argument, characterId) Then refreshToken = argument
            Case Else
                Return Envelope(500, New XElement(_soap + "Fault", New XElement("faultcode", "s:Client"),
                                                  New XElement("faultstring", $"Unknown action {operation}")))
        End Select

        Dim result As New XElement(_contract + (operation & "Result"), New XAttribute(XNamespace.Xmlns + "i", _instance))
        If refreshToken Is Nothing Then
            result.Add(New XAttribute(_instance + "nil", "true"))
        Else
            Dim accessToken = Guid.NewGuid().ToString("N")
            _refreshTokens(refreshToken) = characterId
            _expiry(accessToken) = Date.UtcNow.AddSeconds(TokenSeconds)
            Tokens(accessToken) = characterId
            ' The members of AccessTokenResponse in data-contract order, in no namespace.
            result.Add(New XElement("AccessToken", accessToken), New XElement("ExpiresIn", TokenSeconds),
                       New XElement("RefreshToken", refreshToken), New XElement("TokenType", "Bearer"))
        End If
        Return Envelope(200, New XElement(_contract + (operation & "Response"), result))
    End Function

    ''' <summary>
    ''' GET /oauth/verify/: the character, expiry and scopes of the Bearer token, 401 for a token
    ''' not issued or expired.
    ''' </summary>
    Private Function Verify(authorization As String) As Reply
        Dim characterId As Long
        Dim token = If(authorization?.StartsWith("Bearer "), authorization.Substring(7), String.Empty)
        If Not Tokens.TryGetValue(token, characterId) OrElse _expiry(token) < Date.UtcNow Then
            Return New Reply(401, "application/json; charset=utf-8", New JObject From {{"error", "invalid_token"}, {"error_description", "The authorization header is not valid"}}.ToString())
        End If
        Dim ownerHash = Convert.ToBase64String(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes($"{characterId}:{Characters(characterId)}")))
        Return New Reply(200, "application/json; charset=utf-8", New JObject From {
            {"CharacterID", characterId}, {"CharacterName", Characters(characterId)},
            {"ExpiresOn", _expiry(token).ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture)},
            {"Scopes", Scopes}, {"TokenType", "Character"}, {"CharacterOwnerHash", ownerHash}}.ToString())
    End Function

    Private Shared Function Envelope(status As Integer, content As XElement) As Reply
        Dim document As New XElement(_soap + "Envelope", New XAttribute(XNamespace.Xmlns + "s", _soap), New XElement(_soap + "Body", content))
        Return New Reply(status, "text/xml; charset=utf-8", document.ToString(SaveOptions.DisableFormatting))
    End Function
#End Region
End Class
