' Resolves character names to validated characters in three tiers: the in-memory `_characters`
' cache, then the database through FindCharacterByNameAsync (skipped while `_nigsStatus` is
' "Offline" or "Initializing"), then the Eve servers through EsiHelper.ValidateNames. Each tier
' removes the names it resolves, so a later tier only sees what earlier tiers missed. One path
' serves parsed intel: it marks the intel's own enemy objects valid, swaps names in the system's
' intel and can queue stat updates. The other serves clipboard names: it builds new characters and
' can request general info and show the window. Both add new finds to `_characters`, queue
' StoreCharacter tasks and can record known names.
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.Enums


Namespace Core
Partial Public Class Nigs
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject


    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so other code can only tell a run is active through
    ''' _nameValidationInProgress, which is set before the first await and cleared at the end or in
    ''' the failure path.
    ''' </summary>
    Private Async Sub ValidateNamesInternal(intelligence As Intel, Optional enqueueStatUpdate As Boolean = False, Optional countUpdate As Boolean = False)
        If Not intelligence Is Nothing Then
            Dim sw As New Stopwatch

            sw.Start()
            _nameValidationInProgress = True
            Dim validatedCharacters As New List(Of NigsCharacter)
            Dim names As New List(Of String)
            'Retrieve the names to validate
            For Each enemy As NigsCharacter In intelligence.Enemies
                ' Only enemies that are not yet valid and not ignored are looked up; an enemy
                ' listed twice gives its name twice.
                If enemy.Valid = False AndAlso enemy.Ignore = False Then
                    names.Add(enemy.Name)
                End If
            Next

            'Remove any known invalid/valid names from validation
            For i As Integer = names.Count - 1 To 0 Step -1
                Dim cachedCharacter = _characters.FirstOrDefault(Function(x) x.Name = names(i))
                If Not cachedCharacter Is Nothing Then
                    validatedCharacters.Add(cachedCharacter)
                    names.RemoveAt(i)
                End If
            Next


            'Check the DB for names
            Dim sw2 As New Stopwatch
            sw2.Start()
            ' While offline or initializing, every name not found in the cache goes straight to
            ' the Eve servers.
            If _nigsStatus <> "Offline" AndAlso _nigsStatus <> "Initializing" Then
                For i As Integer = names.Count - 1 To 0 Step -1
                    ' Each name is a separate awaited lookup, run one after another.
                    Dim nigsCharacter As NigsCharacter = Await FindCharacterByNameAsync(names(i))
                    If Not nigsCharacter Is Nothing Then
                        validatedCharacters.Add(nigsCharacter)
                        _characters.Add(nigsCharacter)
                        names.RemoveAt(i)
                    End If
                Next
            End If
            Log(String.Format("Name validation checked db in: {0} ms.", sw2.ElapsedMilliseconds))
            sw2.Restart()
            'Check Eve servers for names
            If names.Count Then
                Dim result As List(Of Models.Structs.NameValidationResult)
                Try
                    result = Await Models.EsiHelper.ValidateNames(names)
                Catch ex As Exception
                    _nameValidationInProgress = False
                    Log(String.Format("Name validation failed in: {0} ms; {1}", sw.ElapsedMilliseconds, ex.Message))
                    If enqueueStatUpdate Then
                        UpdateLastKnownLocation(intelligence)
                        UpdateLastKnownShip(New ReceivedShipUpdateEventArgs(intelligence.Enemies.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                        UpdateShipsInCurrentSession(New ReceivedShipUpdateEventArgs(intelligence.Enemies.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                        If countUpdate = False Then
                            UpdateLocationsInCurrentSession(New NisLocationsUpdate(intelligence.Enemies.ToList, New NisSessionLocation(intelligence.SystemName, intelligence.TimeStamp)))
                        End If
                    End If
                    Return
                End Try
                Log(String.Format("Name validation queried Eve servers in: {0} ms.", sw2.ElapsedMilliseconds))
                sw2.Restart()
                If result IsNot Nothing Then
                    For Each item As Models.Structs.NameValidationResult In result
                        ' IDs from 1 to below 2200000000 are accepted and IDs above it are logged.
                        ' Id 0 (no such character) and exactly 2200000000 are neither.
                        If item.CharacterId > 0 AndAlso item.CharacterId < 2200000000 Then
                            ' The name matches case-insensitively, and only the first enemy with
                            ' that name is updated. That object belongs to the intel itself, so
                            ' the change is visible to its other holders.
                            Dim thisChar As NigsCharacter = intelligence.Enemies.FirstOrDefault(Function(x) x.Name.ToLowerInvariant() = item.CharacterName.ToLowerInvariant())
                            If Not thisChar Is Nothing Then
                                thisChar.Valid = True
                                thisChar.Id = item.CharacterId
                                _characters.Add(thisChar)
                                _taskQueue.Enqueue(New NigsTask(thisChar, NigsTasks.StoreCharacter, Nothing))
                                validatedCharacters.Add(thisChar)
                            End If
                        ElseIf item.CharacterId > 2200000000 Then
                            Log(String.Format("Old character?? encountered: {0} - {1}", item.CharacterName, item.CharacterId))
                        End If
                    Next
                End If
            End If

            ' A blank system name skips the swap entirely.
            If Not String.IsNullOrWhiteSpace(intelligence.SystemName) Then
                Dim sysIntel As SystemIntel = _intelMngr.GetSystemIntel(intelligence.SystemName, True)
                If Not sysIntel Is Nothing Then
                    ' The list passed here holds every character found in this run, whether from
                    ' the cache, the database or the Eve servers.
                    sysIntel.SwitchNames(intelligence, validatedCharacters)
                End If
            End If

            If _userSettings.NigsAddNamesFromIntel Then
                For Each character As NigsCharacter In validatedCharacters
                    If Not character Is Nothing AndAlso Not String.IsNullOrWhiteSpace(character.Name) Then
                        ' An existing entry only has its retrieval time refreshed. TryAdd does
                        ' nothing if another thread added the key between the check and the add.
                        If _concurrentKnownNames.ContainsKey(character.Name) Then
                            _concurrentKnownNames(character.Name).RetrievalTime = DateTime.Now
                            Log(String.Format("Updated known name '{0}'.", character.Name))
                        Else
                            _concurrentKnownNames.TryAdd(character.Name, New KnownName With {.CharacterName = character.Name, .CharacterId = character.Id, .IsValid = character.Valid, .RetrievalTime = DateTime.Now, .ExcludeFromExpiration = False})
                            Log(String.Format("Added known name '{0}'.", character.Name))
                        End If
                    End If
                Next
            End If
            _nameValidationInProgress = False
            Log(String.Format("Name validation completed in: {0} ms", sw.ElapsedMilliseconds))

            ' Runs only after the flag is cleared. A true countUpdate skips the session-location
            ' update but not the ship and last-known updates.
            If enqueueStatUpdate Then
                UpdateLastKnownLocation(intelligence)
                UpdateLastKnownShip(New ReceivedShipUpdateEventArgs(intelligence.Enemies.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                UpdateShipsInCurrentSession(New ReceivedShipUpdateEventArgs(intelligence.Enemies.ToList, intelligence.Ships, intelligence.IntelTimeStamp))
                If countUpdate = False Then
                    UpdateLocationsInCurrentSession(New NisLocationsUpdate(intelligence.Enemies.ToList, New NisSessionLocation(intelligence.SystemName, intelligence.TimeStamp)))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clipboard path: unlike the intel path, nothing here touches an Intel object, and a failed
    ''' server query just ends the run with no follow-up updates.
    ''' </summary>
    Private Async Sub ValidateNamesClipboardInternal(names As String())
        If Not names Is Nothing Then
            Dim sw As New Stopwatch

            sw.Start()
            Dim validatedCharacters As New List(Of NigsCharacter)
            _nameValidationClipboardInProgress = True
            ' Copied into a list because arrays cannot RemoveAt, and so the caller's array stays
            ' unchanged. Trimmed of the carriage returns that Windows line ends leave after the
            ' split at line feeds, so the names compare with those already found.
            Dim tempNames As New List(Of String)(names.Select(Function(n) n.Trim()))

            'Remove any known invalid/valid names from validation
            For i As Integer = tempNames.Count - 1 To 0 Step -1
                ' Unlike the intel path, this cache match ignores case, so "abc" finds a cached
                ' "ABC".
                Dim cachedCharacter = _characters.FirstOrDefault(Function(x) x.Name.ToLowerInvariant() = tempNames(i).ToLowerInvariant())
                If Not cachedCharacter Is Nothing Then
                    validatedCharacters.Add(cachedCharacter)
                    tempNames.RemoveAt(i)
                End If
            Next

            'Check the DB for names
            Dim sw2 As New Stopwatch
            sw2.Start()
            ' Same database tier as the intel path, with the same backward removal.
            If _nigsStatus <> "Offline" AndAlso _nigsStatus <> "Initializing" Then
                For i As Integer = tempNames.Count - 1 To 0 Step -1
                    Dim nigsCharacter As NigsCharacter = Await FindCharacterByNameAsync(tempNames(i))
                    If Not nigsCharacter Is Nothing Then
                        validatedCharacters.Add(nigsCharacter)
                        _characters.Add(nigsCharacter)
                        tempNames.RemoveAt(i)
                    End If
                Next
            End If
            Log(String.Format("Name validation (clipboard) checked db in: {0} ms.", sw2.ElapsedMilliseconds))
            sw2.Restart()

            'Check Eve servers for names
            If tempNames.Count Then
                Dim result As List(Of Models.Structs.NameValidationResult)
                Try
                    result = Await Models.EsiHelper.ValidateNames(tempNames)
                Catch ex As Exception
                    _nameValidationClipboardInProgress = False
                    Log(String.Format("Name validation (clipboard) failed in: {0} ms; {1}", sw.ElapsedMilliseconds, ex.Message))
                    Return
                End Try
                Log(String.Format("Name validation (clipboard) queried Eve servers in: {0} ms.", sw2.ElapsedMilliseconds))
                sw2.Restart()
                If result IsNot Nothing Then
                    For Each item As Models.Structs.NameValidationResult In result
                        ' Same ID range rule as the intel path: 0 and exactly 2200000000 are
                        ' dropped silently, and IDs above it are only logged.
                        If item.CharacterId > 0 AndAlso item.CharacterId < 2200000000 Then
                            ' A new character is built from the name the server returned, not the
                            ' clipboard spelling, so its case follows the server's.
                            Dim thisChar As New NigsCharacter(item.CharacterName)
                            If Not thisChar Is Nothing Then
                                thisChar.Valid = True
                                thisChar.Id = item.CharacterId
                                _characters.Add(thisChar)
                                _taskQueue.Enqueue(New NigsTask(thisChar, NigsTasks.StoreCharacter, Nothing))
                                validatedCharacters.Add(thisChar)
                            End If
                        ElseIf item.CharacterId > 2200000000 Then
                            Log(String.Format("Old character?? encountered: {0} - {1}", item.CharacterName, item.CharacterId))
                        End If
                    Next
                End If
            End If

            If _userSettings.NigsAddNamesFromIntel Then
                For Each character As NigsCharacter In validatedCharacters
                    ' Unlike the intel path, there is no null or blank-name check before the name
                    ' is used as the key.
                    If _concurrentKnownNames.ContainsKey(character.Name) Then
                        _concurrentKnownNames(character.Name).RetrievalTime = DateTime.Now
                        Log(String.Format("Updated known name '{0}'.", character.Name))
                    Else
                        _concurrentKnownNames.TryAdd(character.Name, New KnownName With {.CharacterName = character.Name, .CharacterId = character.Id, .IsValid = character.Valid, .RetrievalTime = DateTime.Now, .ExcludeFromExpiration = False})
                        Log(String.Format("Added known name '{0}'.", character.Name))
                    End If
                Next
            End If
            If _userSettings.ShowClipboardValidatedNames Then
                ' Sorted by NigsCharacter's own ordering, and only the first valid character after
                ' sorting gets general info requested. Cached or database entries whose Valid is
                ' false are passed over.
                validatedCharacters.Sort()
                Dim validChar As NigsCharacter = validatedCharacters.FirstOrDefault(Function(x) x.Valid)

                If Not validChar Is Nothing Then
                    ' Only a single character per clipboard run reaches this request.
                    _taskQueue.Enqueue(New NigsTask(validChar, NigsTasks.RetrieveGeneralInfo, True))
                    If _userSettings.MakeNisVisibleAfterValidation = True Then
                        ' BeginInvoke marshals MakeNisVisible onto the UI thread, and the await
                        ' lets the run finish only after that call has run.
                        Await System.Windows.Application.Current.Dispatcher.BeginInvoke(New Action(AddressOf MakeNisVisible))
                    End If
                End If
            End If

            ' Cleared only on this path and in the failure catch, so a clipboard run whose Nothing
            ' check fails never sets or clears it.
            _nameValidationClipboardInProgress = False
            Log(String.Format("Name validation (clipboard) completed in: {0} ms", sw.ElapsedMilliseconds))
        End If
    End Sub
End Class
End Namespace
