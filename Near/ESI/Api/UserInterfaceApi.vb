Namespace Api
    ''' <summary>
    ''' ESI routes that act on the game client (they need an SSO access token).
    ''' </summary>
    Public Class UserInterfaceApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' POST /ui/autopilot/waypoint/: sets or adds an autopilot waypoint in the game client.
        ''' </summary>
        Public Function PostUiAutopilotWaypointAsyncWithHttpInfo(addToBeginning As Boolean?, clearOtherWaypoints As Boolean?,
                                                                 destinationId As Long?, Optional datasource As String = Nothing,
                                                                 Optional token As String = Nothing) As Task(Of ApiResponse(Of Object))
            Return CallApiAsync(Of Object)(HttpMethod.Post, "/ui/autopilot/waypoint/",
                New Dictionary(Of String, Object) From {{"add_to_beginning", addToBeginning}, {"clear_other_waypoints", clearOtherWaypoints},
                                                        {"datasource", datasource}, {"destination_id", destinationId}},
                New Dictionary(Of String, String) From {{"Authorization", Bearer(token)}})
        End Function

#End Region

    End Class
End Namespace
