Imports System.IO
Imports System.Net
Imports Talmedor.Crypto

Namespace Deployment
    Public Class RegistrationSystem

        ''' <summary>
        ''' A string containing the name of the application that will be checked for registration
        ''' </summary>
        Public Property ApplicationName As String

        ''' <summary>
        ''' A string containing the registration's version
        ''' </summary>
        Public Property ApplicationVersion As String

        ''' <summary>
        ''' The url's parameter.
        ''' </summary>
        Public Property ParameterUrl As String

        Public Property BaseUrl As String

        ''' <summary>
        ''' A construct which seeks to provide a class designed to implement a registration system through a server-side script.
        ''' </summary>
        ''' <param name="appName">An <see cref="String"/> containing the application's name.</param>
        ''' <param name="appVer">An <see cref="String"/> containing the application's version.</param>
        Public Sub New(ByVal appName As String, ByVal appVer As String, ByVal bUrl As String, ByVal pUrl As String)
            _parameterUrl = pUrl
            _baseUrl = bUrl
            _applicationVersion = appVer
            _applicationName = appName
        End Sub

        ''' <summary>
        ''' <para>
        ''' A function which seeks to assert whether the current user is permitted or not to use the application. The function posts the user's
        ''' <see cref="CryptoAlgorithms.GetHardwareId"/> in its SHA256 version, together with the application's name, version and parameter, to the registration server.
        ''' </para>
        ''' <para>
        ''' The server's XML reply is then examined for its <b>success</b>, <b>error</b> and <b>blocked</b> values.
        ''' </para>
        ''' </summary>
        ''' <returns>False if the server reports the user as blocked; True if the user is not blocked, if the server reports an error, or if the request fails.</returns>
        Public Async Function RegisterAndValidateClient() As Task(Of Boolean)
            Try
                Dim data As String
                Dim hwid = Await Task.Run(Function() CryptoAlgorithms.GetHardwareId(Crypto.Enums.HashAlgorithms.Sha256))
                Dim registerRequest = TryCast(WebRequest.CreateHttp(New Uri(_baseUrl)), HttpWebRequest)
                registerRequest.Method = "POST"
                registerRequest.ContentType = "application/x-www-form-urlencoded"
                Using stream = Await registerRequest.GetRequestStreamAsync().ConfigureAwait(False)
                    Using writer = New StreamWriter(stream)
                        writer.Write($"hwid={hwid}&applicationName={_applicationName}&version={_applicationVersion}{_parameterUrl}")
                    End Using
                End Using
                Dim response = TryCast(Await registerRequest.GetResponseAsync().ConfigureAwait(False), HttpWebResponse)
                Using response
                    Using reader = New StreamReader(response.GetResponseStream())
                        data = Await reader.ReadToEndAsync().ConfigureAwait(False)
                    End Using
                End Using
                Dim helper = New Util.XmlHelper(data, False, False)
                Dim success = helper.ParseToValue(Of Boolean)("success", Util.Enums.XmlEntities.DescendantElement, Nothing)
                Console.WriteLine($"validate success: {success}")
                If Not success AndAlso helper.Contains("error", Util.Enums.XmlEntities.DescendantElement) Then
                    Console.WriteLine(helper.ParseToValue(Of String)("error", Util.Enums.XmlEntities.DescendantElement, Nothing))
                    Return True
                End If
                Dim blocked = helper.ParseToValue(Of Boolean)("blocked", Util.Enums.XmlEntities.DescendantElement, Nothing)
                Console.WriteLine($"user blocked: {blocked}")
                Return Not blocked
            Catch ex As Exception
                Return True
            End Try
        End Function
    End Class
End Namespace
