Imports System.Text

Namespace Client
    ''' <summary>
    ''' Base of the API classes: sends their requests to the ESI address of a configuration and
    ''' reads the answers into ApiResponse objects. An error status is returned in the response, not
    ''' thrown; only a failed connection throws.
    ''' </summary>
    Public MustInherit Class ApiClient

#Region "Fields"

        ''' <summary>
        ''' One HTTP client for all requests, as HttpClient is meant to be reused.
        ''' </summary>
        Private Shared ReadOnly _httpClient As New HttpClient()

        Private ReadOnly _configuration As Configuration

#End Region

        ''' <summary>
        ''' Creates a client for the given configuration (a default one when Nothing).
        ''' </summary>
        Protected Sub New(configuration As Configuration)
            _configuration = If(configuration, New Configuration())
        End Sub

#Region "Methods"

        ''' <summary>
        ''' Sends a request to BasePath + path. Query parameters and headers whose value is Nothing
        ''' are left out; a body is sent as JSON. The data is read from the JSON of a success answer.
        ''' </summary>
        Protected Async Function CallApiAsync(Of T)(method As HttpMethod, path As String,
                                                 queryParameters As Dictionary(Of String, Object),
                                                 headerParameters As Dictionary(Of String, String),
                                                 Optional body As Object = Nothing) As Task(Of ApiResponse(Of T))
            Dim query = String.Join("&", queryParameters.Where(Function(p) p.Value IsNot Nothing).
                                    Select(Function(p) $"{p.Key}={Uri.EscapeDataString(ParameterToString(p.Value))}"))
            Dim url = _configuration.BasePath.TrimEnd("/"c) & path & If(query.Length > 0, "?" & query, String.Empty)

            Using request As New HttpRequestMessage(method, url)
                request.Headers.Accept.ParseAdd("application/json")
                For Each header In headerParameters
                    If header.Value IsNot Nothing Then request.Headers.TryAddWithoutValidation(header.Key, header.Value)
                Next
                If body IsNot Nothing Then
                    request.Content = New StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json")
                End If

                Using response = Await _httpClient.SendAsync(request).ConfigureAwait(False)
                    ' Expires and Last-Modified are content headers in HttpClient, so both sets are read.
                    Dim headers As New Dictionary(Of String, String)
                    For Each header In response.Headers.Concat(response.Content.Headers)
                        headers(header.Key) = String.Join(", ", header.Value)
                    Next

                    Dim data As T = Nothing
                    Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    If response.IsSuccessStatusCode AndAlso Not String.IsNullOrWhiteSpace(json) Then
                        data = JsonConvert.DeserializeObject(Of T)(json)
                    End If
                    Return New ApiResponse(Of T)(CInt(response.StatusCode), headers, data)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Sends a GET request with the parameters every ESI route takes; token only for the routes
        ''' that have it.
        ''' </summary>
        Protected Function GetAsync(Of T)(path As String, datasource As String, ifNoneMatch As String,
                                          Optional token As String = Nothing) As Task(Of ApiResponse(Of T))
            Return CallApiAsync(Of T)(HttpMethod.Get, path,
                New Dictionary(Of String, Object) From {{"datasource", datasource}},
                New Dictionary(Of String, String) From {{"If-None-Match", ifNoneMatch}, {"Authorization", Bearer(token)}})
        End Function

        ''' <summary>
        ''' Writes a query value as ESI expects it: booleans in lower case, numbers invariant.
        ''' </summary>
        Private Shared Function ParameterToString(value As Object) As String
            If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The Authorization header value for an SSO access token (Nothing without a token).
        ''' </summary>
        Protected Shared Function Bearer(token As String) As String
            Return If(token Is Nothing, Nothing, "Bearer " & token)
        End Function

#End Region

    End Class
End Namespace
