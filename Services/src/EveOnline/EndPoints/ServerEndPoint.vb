' Fetches the game server's status by looking up the relative URL stored for the server-status
' entity type, appending it to the XML API base URL and awaiting the shared generic request. Any
' errors in the result are passed to OnErrorOccurred. The two methods differ in what they return
' and when they raise: one returns the whole response and raises only on request, the other
' returns just the data and always raises.
Imports Services.EveOnline.DataEntities.Server
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Interfaces
Imports Services.EveOnline.Responses
Imports Services.EveOnline.Base
Imports Services.EveOnline.ErrorEntities
Namespace EveOnline.EndPoints
    <Serializable()>
    Public Class ServerEndPoint
        Inherits EndPointEntity

        Public Async Function GetServerStatusResponseAsync(Optional ByVal raiseEvents As Boolean = False, Optional ByVal cacheRoot As String = Nothing) As Task(Of EveResponse(Of ServerStatus))
            Dim queryString As String = String.Empty
            Dim relativeUrl As String = String.Empty
            ' A missing dictionary entry leaves relativeUrl empty, so the request would go to the
            ' bare base URL.
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ServerStatus, relativeUrl)
            Dim requestUri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim response = Await GenericRequestAsync(Of EveResponse(Of ServerStatus), ServerStatus)(requestUri, True, Nothing, cacheRoot, Nothing).ConfigureAwait(False)
            ' The response is returned whether or not it has errors, so callers can always inspect
            ' Errors themselves.
            If response.Errors.Count <> 0 Then
                If raiseEvents Then
                    OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
                End If
            End If
            Return response
        End Function

        Public Async Function GetServerStatusAsync(Optional ByVal cacheRoot As String = Nothing) As Task(Of ServerStatus)
            Dim queryString As String = String.Empty
            Dim relativeUrl As String = String.Empty
            _relativeUrlDictionary.TryGetValue(DataEntityTypes.ServerStatus, relativeUrl)
            Dim requestUri = New Uri(XmlApiBaseUrl & relativeUrl & queryString)
            Dim response = Await GenericRequestAsync(Of EveResponse(Of ServerStatus), ServerStatus)(requestUri, True, Nothing, cacheRoot, Nothing).ConfigureAwait(False)

            If response.Errors.Count <> 0 Then
                ' Because only ResponseData is returned, this event is the caller's only way to
                ' learn about failures.
                OnErrorOccurred(Me, New ErrorOccurredEventArgs(response.Errors))
            End If

            Return response.ResponseData
        End Function
    End Class

End Namespace
