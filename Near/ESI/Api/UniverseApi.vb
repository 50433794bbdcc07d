Namespace Api
    ''' <summary>
    ''' ESI universe routes.
    ''' </summary>
    Public Class UniverseApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' GET /universe/factions/: all NPC factions.
        ''' </summary>
        Public Function GetUniverseFactionsAsyncWithHttpInfo(Optional datasource As String = Nothing,
                                                             Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of List(Of GetUniverseFactions200Ok)))
            Return GetAsync(Of List(Of GetUniverseFactions200Ok))("/universe/factions/", datasource, ifNoneMatch)
        End Function

        ''' <summary>
        ''' GET /universe/system_kills/: ship, pod and NPC kills per solar system in the last hour.
        ''' </summary>
        Public Function GetUniverseSystemKillsAsyncWithHttpInfo(Optional datasource As String = Nothing,
                                                                Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of List(Of GetUniverseSystemKills200Ok)))
            Return GetAsync(Of List(Of GetUniverseSystemKills200Ok))("/universe/system_kills/", datasource, ifNoneMatch)
        End Function

        ''' <summary>
        ''' GET /universe/system_jumps/: ship jumps per solar system in the last hour.
        ''' </summary>
        Public Function GetUniverseSystemJumpsAsyncWithHttpInfo(Optional datasource As String = Nothing,
                                                                Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of List(Of GetUniverseSystemJumps200Ok)))
            Return GetAsync(Of List(Of GetUniverseSystemJumps200Ok))("/universe/system_jumps/", datasource, ifNoneMatch)
        End Function

        ''' <summary>
        ''' GET /universe/structures/: the ids of all public structures.
        ''' </summary>
        Public Function GetUniverseStructuresAsyncWithHttpInfo(Optional datasource As String = Nothing,
                                                               Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of List(Of Long?)))
            Return GetAsync(Of List(Of Long?))("/universe/structures/", datasource, ifNoneMatch)
        End Function

        ''' <summary>
        ''' GET /universe/structures/{structure_id}/: name, system, type and position of a structure
        ''' (needs an SSO access token).
        ''' </summary>
        Public Function GetUniverseStructuresStructureIdAsyncWithHttpInfo(structureId As Long?, Optional datasource As String = Nothing,
                                                                          Optional ifNoneMatch As String = Nothing,
                                                                          Optional token As String = Nothing) As Task(Of ApiResponse(Of GetUniverseStructuresStructureIdOk))
            Return GetAsync(Of GetUniverseStructuresStructureIdOk)($"/universe/structures/{structureId}/", datasource, ifNoneMatch, token:=token)
        End Function

        ''' <summary>
        ''' GET /universe/systems/{system_id}/: a solar system with its stargate ids.
        ''' </summary>
        Public Function GetUniverseSystemsSystemIdAsyncWithHttpInfo(systemId As Integer?, Optional datasource As String = Nothing,
                                                                    Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of GetUniverseSystemsSystemIdOk))
            Return GetAsync(Of GetUniverseSystemsSystemIdOk)($"/universe/systems/{systemId}/", datasource, ifNoneMatch)
        End Function

        ''' <summary>
        ''' GET /universe/stargates/{stargate_id}/: a stargate with its destination gate and system.
        ''' </summary>
        Public Function GetUniverseStargatesStargateIdAsyncWithHttpInfo(stargateId As Integer?, Optional datasource As String = Nothing,
                                                                        Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of GetUniverseStargatesStargateIdOk))
            Return GetAsync(Of GetUniverseStargatesStargateIdOk)($"/universe/stargates/{stargateId}/", datasource, ifNoneMatch)
        End Function

        ''' <summary>
        ''' POST /universe/ids/: resolves exact names to ids; the names go as a JSON array in the body.
        ''' </summary>
        Public Function PostUniverseIdsAsyncWithHttpInfo(names As List(Of String), Optional datasource As String = Nothing) As Task(Of ApiResponse(Of PostUniverseIdsOk))
            Return CallApiAsync(Of PostUniverseIdsOk)(HttpMethod.Post, "/universe/ids/",
                New Dictionary(Of String, Object) From {{"datasource", datasource}}, New Dictionary(Of String, String), names)
        End Function

#End Region

    End Class
End Namespace
