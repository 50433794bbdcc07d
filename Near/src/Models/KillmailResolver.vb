Imports System.Collections.Concurrent
Imports System.Net.Http
Imports Near.Models.Interfaces
Imports Newtonsoft.Json
Imports Services.zKillBoard.DataEntities
Imports Talmedor.Deployment

Namespace Models

    ''' <summary>
    ''' Resolves killmails through ESI (GET /killmails/{id}/{hash}/ at the address of
    ''' <see cref="EsiHelper.Config"/>) and keeps them, since a killmail never changes.
    ''' </summary>
    Public Class KillmailResolver
        Implements IKillboardResolver

#Region "Fields"
        Private Shared ReadOnly _httpClient As New HttpClient()
        Private ReadOnly _killmails As New ConcurrentDictionary(Of Long, ZkbKill)
#End Region

        Private Sub Log(msg As String, logger As Logger)
            If logger IsNot Nothing Then logger.Log(msg, {23, 3})
        End Sub

        ''' <summary>
        ''' Returns the killmail with <paramref name="zkb"/> attached; Nothing when ESI does not
        ''' answer with it. Only found killmails are kept.
        ''' </summary>
        Public Async Function GetKillmail(killId As Long, hash As String, zkb As ZkbStats, Optional logger As Logger = Nothing) As Task(Of ZkbKill) Implements IKillboardResolver.GetKillmail
            Dim killmail As ZkbKill = Nothing
            If _killmails.TryGetValue(killId, killmail) Then Return killmail

            Try
                Dim url = $"{EsiHelper.Config.BasePath.TrimEnd("/"c)}/killmails/{killId}/{hash}/?datasource=tranquility"
                Using response = Await _httpClient.GetAsync(url).ConfigureAwait(False)
                    If Not response.IsSuccessStatusCode Then
                        Log($"Couldn't retrieve killmail '{killId}': {CInt(response.StatusCode)}.", logger)
                        Return Nothing
                    End If
                    Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    killmail = JsonConvert.DeserializeObject(Of ZkbKill)(json)
                End Using
            Catch ex As Exception
                Log($"Couldn't retrieve killmail '{killId}': {ex.Message}", logger)
                Return Nothing
            End Try

            If killmail Is Nothing Then Return Nothing
            killmail.Zkb = zkb
            _killmails.TryAdd(killId, killmail)
            Return killmail
        End Function

    End Class

End Namespace
