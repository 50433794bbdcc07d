' Loads everything shown for one character. It checks the input, optionally makes the character
' active on the UI thread, and asks ESI for its current alliance and corporation, resolving names
' only when they changed. It then fetches a portrait if missing and pages through zKillboard kills
' and losses, resolving each killmail and adding it to the character's collections through the
' dispatcher. Last come cyno flags and optional killboard images. Between phases it polls
' _currentRetrievalTask for cancellation, and each cancellation exit and the normal end reset
' _currentRetrievalTask to Nothing and _taskInProgress to False.
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.Core.Common
Imports System.Data.Entity.Core.EntityClient
Imports System.Data.SqlClient
Imports System.Diagnostics.Eventing
Imports System.Net.Http
Imports System.Windows
Imports Exceptionless
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.EveMarketEntities
Imports Near.Core.Entities.EveOnlineEntities
Imports Near.Core.Entities.EveStickEntities
Imports Near.Core.Entities.KillBoardEntities
Imports Near.Core.Helpers
Imports Near.ESI.Api
Imports Near.ESI.Client
Imports Near.ESI.Model
Imports Near.Models
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Responses
Imports Services.zKillBoard
Imports Services.zKillBoard.DataEntities
Imports Services.zKillBoard.Enums

Namespace Core
Partial Public Class Nigs
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Being an Async Sub, callers cannot await it, so _taskInProgress and _currentRetrievalTask
    ''' are the only signals that a run is active or finished; switchCharacter also decides whether
    ''' NigsEnemyDataLoadStatus is touched.
    ''' </summary>
    Private Async Sub RetrieveGeneralInfoInternal(ByVal c As NigsCharacter, ByVal switchCharacter As Boolean)
        ' Rejects Nothing, invalid or non-positive ids before _taskInProgress is set, so only the
        ' task reference is cleared here.
        If c Is Nothing OrElse Not c.Valid OrElse c.Id <= 0L Then
            _currentRetrievalTask = Nothing
            Exit Sub
        End If
        _taskInProgress = True
        ' TryFindResource returns Nothing for a missing key, in which case the English fallback
        ' text is used; the same pattern with Sm_4 appears before the killboard phase.
        Dim result = Application.Current.TryFindResource("Sm_3")
        If switchCharacter Then
            If result IsNot Nothing Then
                NigsEnemyDataLoadStatus = DirectCast(result, String)
            Else
                NigsEnemyDataLoadStatus = "Loading public enemy data..."
            End If
        End If
        Dim sw = New Stopwatch()
        sw.Start()
        If switchCharacter Then
            ' Awaiting the dispatcher operation means the switch has run on the UI thread before
            ' any data is fetched.
            Await Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                            SwitchActiveCharacter(c)
                                                                        End Sub))
        End If
        ' Cancellation is only polled at these checkpoints, never passed into the requests, so an
        ' in-flight call always completes before the cancel takes effect.
        If _currentRetrievalTask IsNot Nothing AndAlso _currentRetrievalTask.IsCancelled Then
            Log($"Cancelled retrieval of general info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
            NigsEnemyDataLoadStatus = String.Empty
            _currentRetrievalTask = Nothing
            _taskInProgress = False
            Exit Sub
        End If
        'retrieving publicdata will yield pretty much what is needed to complete this table.
        Dim api As CharacterApi = New CharacterApi(EsiHelper.Config)
        Try
            'we need to resolve alliance and corporation names as well
            Dim r = Await api.GetCharactersCharacterIdAsyncWithHttpInfo(CInt(c.Id), Nothing, Nothing)
            Dim haveData As Boolean
            If r.StatusCode = 200 Then
                Dim an, cn As String
                ' A name is resolved only for a positive alliance id that differs from the stored
                ' one; e.g. stored Id 99 and ESI 99 means no lookup and no update.
                If r.Data.AllianceId.HasValue AndAlso (c.Alliance Is Nothing OrElse c.Alliance.Id <> r.Data.AllianceId.Value) AndAlso r.Data.AllianceId.Value > 0 Then
                    an = Await _nameResolver.GetAllianceName(r.Data.AllianceId.Value, Nothing)
                    ' A blank name leaves the old alliance in place and does not set haveData.
                    If String.IsNullOrWhiteSpace(an) Then
                        Log($"Couldn't retrieve alliance info for '{c.Name}' after {sw.ElapsedMilliseconds} ms.")
                    Else
                        c.Alliance = New NigsAlliance(an, r.Data.AllianceId.Value)
                        haveData = True
                    End If
                End If
                If r.Data.CorporationId.HasValue AndAlso (c.Corporation Is Nothing OrElse c.Corporation.Id <> r.Data.CorporationId.Value) AndAlso r.Data.CorporationId.Value > 0 Then
                    cn = Await _nameResolver.GetCorporationName(r.Data.CorporationId.Value, Nothing)
                    If String.IsNullOrWhiteSpace(cn) Then
                        Log($"Couldn't retrieve corporation info for '{c.Name}' after {sw.ElapsedMilliseconds} ms.")
                    Else
                        c.Corporation = New NigsCorporation(cn, r.Data.CorporationId.Value)
                        haveData = True
                    End If
                End If
                ' The update task is queued only when at least one of alliance or corporation was
                ' actually replaced.
                If haveData Then _taskQueue.Enqueue(New NigsTask(c, NigsTasks.UpdateCharacter, Nothing))
                Log($"Retrieved personal info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
            Else
                Log($"Couldn't retrieve personal info for '{c.Name}' after {sw.ElapsedMilliseconds} ms.")
            End If
        Catch ex As Exception
            ' Any failure in the ESI phase is only logged; the portrait and killboard phases still
            ' run.
            Log($"Couldn't retrieve personal info for '{c.Name}' after {sw.ElapsedMilliseconds} ms: {ex.Message}")
        End Try
        If _currentRetrievalTask IsNot Nothing AndAlso _currentRetrievalTask.IsCancelled Then
            Log($"Cancelled retrieval of general info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
            NigsEnemyDataLoadStatus = String.Empty
            _currentRetrievalTask = Nothing
            _taskInProgress = False
            Exit Sub
        End If

        Dim sw2 = New Stopwatch()
        sw2.Start()
        c.KillBoardLink = $"https://zkillboard.com/character/{c.Id}/"
        Dim ie = New ImageEndPoint()
        'if we already have a portrait then leave this, otherwise try and get it
        If c.Portrait Is Nothing Then
            Dim imageResp As ImageResponse = Await ie.GetCharacterPortraitResponseAsync(CInt(c.Id), CharacterPortraitSizes.S1024, False, "/Images")
            ' Only error id 9 is logged; ResponseData is assigned to Portrait whatever errors came
            ' back.
            If imageResp.Errors.Count <> 0 AndAlso imageResp.Errors(0).ErrorId = 9 Then
                Log($"Error retrieving image for character '{c.Name}': {imageResp.Errors(0).ErrorMessage}")
            End If
            c.Portrait = imageResp.ResponseData
        End If
        Log($"Retrieved images info for '{c.Name}' in {sw2.ElapsedMilliseconds} ms.")
        sw2.Restart()

        If switchCharacter Then
            result = Application.Current.TryFindResource("Sm_4")
            If result IsNot Nothing Then
                NigsEnemyDataLoadStatus = DirectCast(result, String)
            Else
                NigsEnemyDataLoadStatus = "Loading enemy killboard data..."
            End If
        End If

        ' Collections are only ever changed on the UI thread in this method; clearing first keeps
        ' a rerun from duplicating entries.
        If c.Kills.Count <> 0 OrElse c.Losses.Count <> 0 Then
            Await Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                            c.Kills.Clear()
                                                                            c.Losses.Clear()
                                                                        End Sub))
        End If
        Dim zkBendpoint = New ZkbEndPoint()
        Dim zkbResp As ZkbResponse(Of ZkbKills)
        Dim page = 0
        ' Size limits are checked only after a whole page. With NigsLoadKills 50, a page of 30
        ' exits at the short-page check, while a page of 200 accepted mails adds all 200 and then
        ' stops at the loop condition. The loop also ends on the age limit, on a timeout, or on an
        ' error.
        Do
            ' Each pass asks for the next page.
            page += 1
            zkbResp = Await zkBendpoint.GetKillMailsResponseAsync(New ZkbSettings With {.FetchType = ZkbFetchTypeModifiers.Kills, .CharacterIds = New List(Of Long) From {c.Id}, .Page = page}, False, Nothing)
            If zkbResp.Errors.Count = 0 AndAlso zkbResp.ResponseData.Kills IsNot Nothing Then
                For Each km As ZkbKill In zkbResp.ResponseData.Kills
                    Dim k As ZkbKill = km
                    Dim t = Await _killmailResolver.GetKillmail(k.KillId, k.Zkb.Hash, k.Zkb, Nothing)
                    If t IsNot Nothing Then
                        ' Exit Do leaves the whole paging loop, not just this page, at the first
                        ' mail older than NigsKillMailsWithin days; zero disables the age limit.
                        If _userSettings.NigsKillMailsWithin > 0 AndAlso t.KillTime < Date.Now - New TimeSpan(_userSettings.NigsKillMailsWithin, 0, 0, 0) Then Exit Do
                        ' Filtered mails are skipped without being added, so they do not count
                        ' toward NigsLoadKills.
                        If NeedsKillMailToBeFiltered(t) Then Continue For
                        ' Compact mode skips victim name lookups entirely.
                        If Not _userSettings.NisShowCompactKillAndLossMails AndAlso t IsNot Nothing AndAlso t.Victim IsNot Nothing Then
                            Dim r = Await _nameResolver.GetAllNames(t.Victim.CharacterId, t.Victim.CorporationId, t.Victim.AllianceId, _logger)
                            t.Victim.CharacterName = r.CharacterName
                            t.Victim.CorporationName = r.CorporationName
                            t.Victim.AllianceName = r.AllianceName
                        End If
                        'now that the character is loaded, add the kill to our view
                        Await Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                        ' Awaiting the dispatcher add makes c.Kills.Count
                                                                                        ' current when the loop condition is evaluated.
                                                                                        c.Kills.Add(New KillMail(t, _myCore, c.Id))
                                                                                    End Sub))
                    End If
                Next km
                If zkbResp.ResponseData.Kills.Count < _userSettings.NigsLoadKills Then Exit Do
            ElseIf zkbResp.ResponseData IsNot Nothing AndAlso zkbResp.ResponseData.Kills Is Nothing Then
                Log($"zKillboard probably timed out since it didn't return any kills for {c.Name}!")
                NigsEnemyDataLoadStatus = $"zKillboard probably timed out since it didn't return any kills for {c.Name}!"
                Exit Do
            ElseIf zkbResp.Errors.Count <> 0 Then
                Log($"'{zkbResp.Errors(0).ErrorMessage}' processing {c.Name}.")
                Exit Do
            End If
        Loop While c.Kills.Count < _userSettings.NigsLoadKills

        ' The loss phase starts only if no cancellation arrived during the kill phase.
        If _currentRetrievalTask IsNot Nothing AndAlso _currentRetrievalTask.IsCancelled Then
            Log($"Cancelled retrieval of general info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
            NigsEnemyDataLoadStatus = String.Empty
            _currentRetrievalTask = Nothing
            _taskInProgress = False
            Exit Sub
        End If
        ' Losses repeat the kill paging with NigsLoadLosses as the limit; here a missing
        ' ResponseData also counts as a timeout.
        page = 0
        Do
            page += 1
            zkbResp = Await zkBendpoint.GetKillMailsResponseAsync(New ZkbSettings With {.FetchType = ZkbFetchTypeModifiers.Losses, .CharacterIds = New List(Of Long) From {c.Id}, .Page = page}, False, Nothing)
            If zkbResp.Errors.Count = 0 AndAlso zkbResp.ResponseData.Kills IsNot Nothing Then
                For Each km As ZkbKill In zkbResp.ResponseData.Kills
                    Dim k As ZkbKill = km
                    Dim t = Await _killmailResolver.GetKillmail(k.KillId, k.Zkb.Hash, k.Zkb, Nothing)
                    If t IsNot Nothing Then
                        If _userSettings.NigsKillMailsWithin > 0 AndAlso t.KillTime < Date.Now - New TimeSpan(_userSettings.NigsKillMailsWithin, 0, 0, 0) Then Exit Do
                        If NeedsKillMailToBeFiltered(t) Then Continue For
                        If Not _userSettings.NisShowCompactKillAndLossMails Then
                            Dim rv = Await _nameResolver.GetAllNames(t.Victim.CharacterId, t.Victim.CorporationId, t.Victim.AllianceId, _logger)
                            t.Victim.CharacterName = rv.CharacterName
                            t.Victim.CorporationName = rv.CorporationName
                            t.Victim.AllianceName = rv.AllianceName
                            ' The highest-damage attacker gets names resolved. Because of >=, ties
                            ' go to the later attacker, e.g. damages 100, 300, 300 pick the third.
                            ' An empty list leaves maxAttacker Nothing and skips the lookup.
                            Dim maxDamage = 0
                            Dim maxAttacker As ZkbAttacker = Nothing
                            For Each a As ZkbAttacker In t.Attackers
                                If a.DamageDone >= maxDamage Then
                                    maxDamage = a.DamageDone
                                    maxAttacker = a
                                End If
                            Next a
                            If maxAttacker IsNot Nothing Then
                                Dim ra = Await _nameResolver.GetAllNames(maxAttacker.CharacterId, maxAttacker.CorporationId, maxAttacker.AllianceId, _logger)
                                maxAttacker.CharacterName = ra.CharacterName
                                maxAttacker.CorporationName = ra.CorporationName
                                maxAttacker.AllianceName = ra.AllianceName
                            End If
                        End If
                        'now that the character is loaded, add the loss to our view
                        Await Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                        ' LossMail is built without the character id, unlike
                                                                                        ' KillMail above.
                                                                                        c.Losses.Add(New LossMail(t, _myCore))
                                                                                    End Sub))
                    End If
                Next km
                If zkbResp.ResponseData.Kills.Count < _userSettings.NigsLoadLosses Then Exit Do
            ElseIf zkbResp.ResponseData Is Nothing OrElse zkbResp.ResponseData.Kills Is Nothing Then
                Log($"zKillboard probably timed out since it didn't return any losses for {c.Name}!")
                NigsEnemyDataLoadStatus = $"zKillboard probably timed out since it didn't return any losses for {c.Name}!"
                Exit Do
            ElseIf zkbResp.Errors.Count <> 0 Then
                Log($"'{zkbResp.Errors(0).ErrorMessage}' processing {c.Name}.")
                Exit Do
            End If
        Loop While c.Losses.Count < _userSettings.NigsLoadLosses

        ' Flags are only ever set to True here, never cleared. Because of ElseIf, a loss with both
        ' cyno kinds fitted only sets UsesCyno.
        For Each l In c.Losses
            If l.CynoFitted Then
                c.UsesCyno = True
            ElseIf l.CovertCynoFitted Then
                c.UsesCovertCyno = True
            End If
        Next l
        If _currentRetrievalTask IsNot Nothing AndAlso _currentRetrievalTask.IsCancelled Then
            Log($"Cancelled retrieval of general info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
            NigsEnemyDataLoadStatus = String.Empty
            _currentRetrievalTask = Nothing
            _taskInProgress = False
            Exit Sub
        End If
        ' sw2 was restarted after the portrait step, so this time covers both kill and loss
        ' paging.
        Log($"Retrieved killboard data for '{c.Name}' in {sw2.ElapsedMilliseconds} ms.")
        sw2.Restart()
        If _userSettings.NisShowCompactKillAndLossMails Then
            Log("Skipped retrieving killboard images...")
        Else
            ' zkbResp here is the last response fetched, the final losses page, and it gates both
            ' the kill and the loss image loops.
            If zkbResp.Errors.Count = 0 AndAlso zkbResp.ResponseData.Kills IsNot Nothing Then
                For Each k In c.Kills
                    Await k.RetrieveKillBoardEntryImagesAsync()
                    ' Checking after each entry lets a cancel stop the image download partway
                    ' through the list.
                    If _currentRetrievalTask IsNot Nothing AndAlso _currentRetrievalTask.IsCancelled Then
                        Log($"Cancelled retrieval of general info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
                        NigsEnemyDataLoadStatus = String.Empty
                        _currentRetrievalTask = Nothing
                        _taskInProgress = False
                        Exit Sub
                    End If
                Next k
            End If
            If zkbResp.Errors.Count = 0 AndAlso zkbResp.ResponseData.Kills IsNot Nothing Then
                For Each l In c.Losses
                    Await l.RetrieveKillBoardEntryImagesAsync()
                    If _currentRetrievalTask IsNot Nothing AndAlso _currentRetrievalTask.IsCancelled Then
                        Log($"Cancelled retrieval of general info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
                        NigsEnemyDataLoadStatus = String.Empty
                        _currentRetrievalTask = Nothing
                        _taskInProgress = False
                        Exit Sub
                    End If
                Next l
            End If
            Log($"Retrieved killboard images for '{c.Name}' in {sw2.ElapsedMilliseconds} ms.")
        End If

        ' Normal completion clears the status text and releases the shared task state, just as the
        ' cancellation exits do.
        Log($"Completed retrieval of general info for '{c.Name}' in {sw.ElapsedMilliseconds} ms.")
        NigsEnemyDataLoadStatus = String.Empty
        _currentRetrievalTask = Nothing
        _taskInProgress = False
    End Sub

End Class
End Namespace
