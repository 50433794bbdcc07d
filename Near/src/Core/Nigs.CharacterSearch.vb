' Searches for characters by name, queries recently active characters and adds known names, each
' finishing by raising a completion event through the application dispatcher. A search tries the
' cached _characters list first, then the database while the service is neither "Offline" nor
' "Initializing", and finally the name validation service. Characters it finds are added to
' _characters, and follow-up NigsTask items are queued on _taskQueue for storing them and
' retrieving their general info. The methods share _characters, _taskQueue, _concurrentKnownNames
' and _knownNames, and report progress through NisSearchInProgress, NisQueryInProgress and the
' status text properties.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Threading
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.Tools
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.ConfigEntities
Imports Near.Core.Entities.Enums.ErrorType
Imports Near.Core.Entities
Imports Near.Core.Entities.IntelEntities
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Near.Classes
Imports Near.Util.Exceptionless
Imports Newtonsoft.Json
Imports System.Windows.Controls
Imports Talmedor.Collections

Namespace Core
Partial Public Class Nigs
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

    ''' <summary>
    ''' With spawnTask set, the search is only queued as a SearchCharacter NigsTask and runs later.
    ''' Otherwise SearchCharacterAsync is awaited, and spawnTask is necessarily False at that point.
    ''' Being an Async Sub, this cannot be awaited by callers.
    ''' </summary>
    Public Async Sub SearchCharacter(characterName As String, Optional spawnTask As Boolean = False)
        If spawnTask Then
            _taskQueue.Enqueue(New NigsTask(characterName, Enums.NigsTasks.SearchCharacter))
        Else
            Await SearchCharacterAsync(characterName, spawnTask)
        End If
    End Sub

    Private Async Sub SearchCharacterInternal(characterName As String, isTask As Boolean)
        ' This early exit raises SearchForCharacterCompleted on the calling thread, not through
        ' the dispatcher, and leaves the progress flags untouched.
        If String.IsNullOrWhiteSpace(characterName) OrElse _characters Is Nothing Then
            RaiseEvent SearchForCharacterCompleted(Me, Nothing)
            Return
        End If
        Dim searchTimer As Stopwatch  = New Stopwatch
        searchTimer.Start()

        ' _taskInProgress is set only for queued runs and is cleared again before the completion
        ' event is raised.
        If isTask Then _taskInProgress = True
        NisSearchInProgress = True
        ' A missing resource falls back to the English text. A resource that exists but is not a
        ' String would make DirectCast throw.
        Dim msg As Object = Application.Current?.TryFindResource("Sm_0")
        If msg IsNot Nothing Then
            NisSearchStatus = DirectCast(msg, String)
        Else
            NisSearchStatus = "Searching for character..."
        End If

        Dim characterFound As Boolean = False
        ' Stays the active character unless a match is found; it is only used when
        ' characterFound is True.
        Dim character = _activeCharacter
        Try
            If _characters Is Nothing Then
                _characters = New ThreadSafeObservableCollection(Of NigsCharacter)
            End If

            For Each cachedChar As NigsCharacter In _characters
                If cachedChar Is Nothing OrElse String.IsNullOrWhiteSpace(cachedChar.Name) Then Continue For
                ' Names are compared case-insensitively, so searching "john doe" matches a cached
                ' "John Doe". The first match wins.
                If cachedChar.Name.ToLowerInvariant() = characterName.ToLowerInvariant() Then
                    character = cachedChar
                    characterFound = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            Log(ex.Message)
        End Try

        ' The database is consulted only on a cache miss. A hit is also added to _characters, so
        ' the next search for that name is answered from the cache.
        If Not characterFound AndAlso _nigsStatus <> "Offline" AndAlso _nigsStatus <> "Initializing" Then
            ' search in the db
            Dim possibleCharacter = Await FindCharacterByNameAsync(characterName)

            If possibleCharacter IsNot Nothing Then
                _characters.Add(possibleCharacter)
                character = possibleCharacter
                characterFound = True
            End If
        End If

        If characterFound Then
            NigsSearchChar = String.Empty

            ' The search box is cleared and general info retrieval is queued rather than run here,
            ' so this method finishes without waiting for it.
            _taskQueue.Enqueue(New NigsTask(character, Enums.NigsTasks.RetrieveGeneralInfo, True))

            msg = Application.Current.TryFindResource("Sm_1")
            If msg IsNot Nothing Then
                NisSearchStatus = DirectCast(msg, String)
            Else
                NisSearchStatus = "Found the character!"
            End If
            Log($"SearchForChar - Found '{character.Name}' in db in {searchTimer.ElapsedMilliseconds} ms.")
        Else
            msg = Application.Current?.TryFindResource("Sm_14")
            If msg IsNot Nothing Then
                NisSearchStatus = DirectCast(msg, String)
            Else
                NisSearchStatus = "Validating character..."
            End If

            Dim foundCharacters As New List(Of NigsCharacter)
            Dim names2Validate As New List(Of String) From {characterName}

            Dim validatedNames As List(Of Models.Structs.NameValidationResult)
            Try
                ' Exceptions from the validation service are handled in the Catch below. That path
                ' resets both progress flags, raises the completion event through BeginInvoke
                ' without awaiting it, and returns before the normal ending.
                validatedNames = Await Near.Models.EsiHelper.ValidateNames(names2Validate)
            Catch e As Exception
                If isTask Then _taskInProgress = False
                NisSearchInProgress = False
                Log($"SearchForChar - Name validation failed in: {searchTimer.ElapsedMilliseconds} ms; {e.Message}")
                Application.Current.Dispatcher.BeginInvoke(Sub() RaiseEvent SearchForCharacterCompleted(Me, Nothing))
                Return
            End Try
            ' A Nothing result skips the loop and leads to the no-match status below.
            If validatedNames IsNot Nothing Then
                For Each validatedName As Models.Structs.NameValidationResult In validatedNames
                    ' Ids from 1 to below 2200000000 count as valid, ids above are only logged, and
                    ' id 0 (no such character) or exactly 2200000000 is dropped silently.
                    If validatedName.CharacterId > 0 AndAlso validatedName.CharacterId < 2200000000 Then
                        'known valid chars
                        Dim namedChar As New NigsCharacter(validatedName.CharacterName)
                        ' For example, a result with id 95465499 yields a character marked Valid
                        ' with that id. Results with id 0 or 2200000000 yield nothing.
                        If namedChar IsNot Nothing Then
                            namedChar.Valid = True
                            namedChar.Id = validatedName.CharacterId

                            ' The character is cached before the StoreCharacter task is queued, so
                            ' a repeated search finds it in _characters even before it has been
                            ' written to the database.
                            _characters.Add(namedChar)

                            'add to db
                            _taskQueue.Enqueue(New NigsTask(namedChar, Enums.NigsTasks.StoreCharacter))

                            foundCharacters.Add(namedChar)
                        End If
                    ElseIf validatedName.CharacterId > 2200000000 Then
                        'Find char with id lower than int64 but still way higher than any other char, these don't exist in the db. So we dont want them. Covers non existing chars prior to crius after testing.
                        Log($"SearchForChar - Old character?? encountered as known name: {validatedName.CharacterName} - {validatedName.CharacterId}")
                    End If
                Next
            End If

            ' Also true when the service returned nothing, only unknown names (id 0) or only ids at
            ' or above the limit.
            If foundCharacters.Count = 0 Then
                'no match
                msg = Application.Current.TryFindResource("Sm_16")
                If msg IsNot Nothing Then
                    NisSearchStatus = DirectCast(msg, String)
                Else
                    NisSearchStatus = "The supplied character name does not belong to a valid character!"
                End If
                Log($"SearchForChar - The supplied character name {characterName} does not belong to a valid character! Elapsed time: {searchTimer.ElapsedMilliseconds}")
            Else
                ' Match(es)
                For Each [char] As NigsCharacter In foundCharacters
                    ' Known names are touched only when the setting is enabled. An existing entry
                    ' keeps its other fields and only gets a fresh RetrievalTime. A new entry can
                    ' still expire, because ExcludeFromExpiration is False.
                    If _userSettings.NigsAddNamesFromIntel Then
                        If _concurrentKnownNames.ContainsKey([char].Name) Then
                            _concurrentKnownNames([char].Name).RetrievalTime = DateTime.Now
                            Log($"SearchForChar - Updated known name '{[char].Name}'.")
                        Else
                            _concurrentKnownNames.TryAdd([char].Name, New KnownName With {.CharacterName = [char].Name, .CharacterId = [char].Id, .IsValid = [char].Valid, .RetrievalTime = DateTime.Now, .ExcludeFromExpiration = False})
                            Log($"SearchForChar -  Added known name '{[char].Name}'.")
                        End If
                    End If

                    ' Each validated character gets its own RetrievalGeneralInfo task, so several
                    ' found names lead to several queued retrievals.
                    _taskQueue.Enqueue(New NigsTask([char], Enums.NigsTasks.RetrieveGeneralInfo, True))

                    Log($"SearchForChar - Validated and added '{[char].Name}' in {searchTimer.ElapsedMilliseconds} ms.")
                Next

                msg = Application.Current.TryFindResource("Sm_1")
                If msg IsNot Nothing Then
                    NisSearchStatus = DirectCast(msg, String)
                Else
                    NisSearchStatus = "Found the character!"
                End If
                Log($"SearchForChar - Found '{characterName}' in {searchTimer.ElapsedMilliseconds} ms.")
            End If
        End If

        ' The completion event is raised through the dispatcher so that handlers run on the UI
        ' thread. Awaiting the operation keeps this method alive until the event is queued.
        If isTask Then _taskInProgress = False
        NisSearchInProgress = False
        Await Application.Current.Dispatcher.BeginInvoke(Sub()
                                               RaiseEvent SearchForCharacterCompleted(Me, Nothing)
                                           End Sub)
    End Sub


    ''' <summary>
    ''' This follows the same pattern as SearchCharacter: it either queues a QueryLastActivity
    ''' NigsTask or awaits LastActivityQueryAsync directly.
    ''' </summary>
    Public Async Sub LastActivityQuery(activityInterval As String, Optional spawnTask As Boolean = False)
        If spawnTask Then
            _taskQueue.Enqueue(New NigsTask(activityInterval, Enums.NigsTasks.QueryLastActivity))
        Else
            Await LastActivityQueryAsync(activityInterval, spawnTask)
        End If
    End Sub

    ''' <summary>
    ''' Adds the characters of the database seen within the last <paramref name="activityInterval"/>
    ''' minutes to the character list and keeps the interval (a shorter one needs no new query),
    ''' then raises LastActivityDbQueryCompleted.
    ''' </summary>
    Private Sub QueryLastActivity(activityInterval As String)
        NisQueryInProgress = True
        Try
            ' The interval string is parsed with CInt, so "30" gives a 30-minute window. A
            ' non-numeric value such as "abc" throws here. The Catch below logs it,
            ' NisLastIntervalQuery keeps its old value and the completion event is still raised.
            Dim found = GetKnownNamesAsNisCharacters(New TimeSpan(0, CInt(activityInterval), 0))
            NisLastIntervalQuery = CInt(activityInterval)
            ' Characters are added synchronously on the UI thread. The duplicate check compares
            ' names exactly, unlike the case-insensitive search above, so "john" and "John" would
            ' both be kept.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      For Each c In found
                                                          If Not _characters.Any(Function(x) x.Name = c.Name) Then _characters.Add(c)
                                                      Next
                                                  End Sub)
            Log($"Last activity query found {found.Count} characters within {activityInterval} minute(s).")
        Catch ex As Exception
            Log($"Last activity query failed: {ex.Message}")
        End Try
        ' The flag is cleared whether the query succeeded or failed.
        NisQueryInProgress = False
        Application.Current.Dispatcher.BeginInvoke(Sub() RaiseEvent LastActivityDbQueryCompleted(Me, EventArgs.Empty))
    End Sub

    ''' <summary>
    ''' Validates the name and adds it to the known names (kept from expiring), then raises
    ''' AddKnownNameCompleted.
    ''' </summary>
    Private Sub AddKnownName(character As String)
        Try
            ' Reading .Result blocks the calling thread until validation finishes. A failure
            ' arrives wrapped in an AggregateException and is caught below.
            Dim results = Models.EsiHelper.ValidateNames(New List(Of String) From {character}).Result
            ' Only the first result is checked. Id 0 means the name belongs to no character.
            If results Is Nothing OrElse results(0).CharacterId = 0 Then
                Log($"Cannot add known name '{character}': not validated.")
                NigsAddKnownNameStatus = $"'{character}' does not belong to a valid character!"
            Else
                Dim result = results(0)
                ' The stored name is the one returned by validation, not the caller's spelling.
                ' ExcludeFromExpiration is True here, unlike entries added by a search.
                Dim kName As New KnownName With {.CharacterName = result.CharacterName, .CharacterId = result.CharacterId, .IsValid = True, .RetrievalTime = Now, .ExcludeFromExpiration = True}
                ' The _knownNames collection is changed on the UI thread.
                Application.Current.Dispatcher.Invoke(Sub() _knownNames.Add(kName))
                ' If the name already exists in the concurrent dictionary, the existing entry is
                ' kept and only refreshed and pinned against expiration. The new KnownName is used
                ' only when the name is absent.
                _concurrentKnownNames.AddOrUpdate(kName.CharacterName, kName, Function(k, v)
                                                                                  v.RetrievalTime = Now
                                                                                  v.ExcludeFromExpiration = True
                                                                                  Return v
                                                                              End Function)
                Log($"Added known name '{kName.CharacterName}'.")
                NigsAddKnownNameStatus = $"Added known name '{kName.CharacterName}'."
            End If
        Catch ex As Exception
            Log($"Cannot add known name '{character}': {ex.Message}")
            NigsAddKnownNameStatus = $"Cannot add known name '{character}': {ex.Message}"
        End Try
        ' The event is raised on every path, including after an exception, so listeners should
        ' read NigsAddKnownNameStatus to tell success from failure.
        Application.Current.Dispatcher.BeginInvoke(Sub() RaiseEvent AddKnownNameCompleted(Me, EventArgs.Empty))
    End Sub

    ''' <summary>
    ''' Asks for the N.I.S. window to be shown.
    ''' </summary>
    Private Sub MakeNisVisible()
        ' Unlike the completion events, this is raised on the calling thread, not through the
        ' dispatcher.
        RaiseEvent ShowNis(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
