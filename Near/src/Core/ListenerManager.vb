' Keeps the program's listeners (characters known by id and name), a sorted, filtered view of the
' valid ones, and the active listener. Typed names pass through ValidateNames, which checks for
' duplicates and looks the names up remotely, then GetListenerInfo, which loads data and images,
' then AddListeners, which adds each one on the UI dispatcher. Initialize sets the settings, view
' and named pipe that later calls rely on. Login codes arrive over the pipe, are exchanged and
' verified, and the token is stored on the matching listener. Three image-loading paths share the
' settings flag ImageBeingAccessed, waiting for it to clear before setting it.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports Exceptionless
Imports Exceptionless.Logging
Imports Near.Core.Entities
Imports Near.Core.Entities.EventArguments
Imports Near.ESI.Api
Imports Near.ESI.Client
Imports Near.ESI.Model
Imports Near.Services.Core.Models.SSO
Imports Near.Models
Imports Near.Models.Structs
Imports Services.EveOnline.EndPoints
Imports Services.EveOnline.Enums
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Responses
Imports Talmedor.Collections
Imports Talmedor.Deployment
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments

Namespace Core
    ''' <summary>
    ''' Marked serializable so the collection and active listener can be saved; the fields marked
    ''' NonSerialized, such as the logger, settings, pipe and view, are Nothing after
    ''' deserialization and are set again by Initialize.
    ''' </summary>
    <Serializable>
    Public Class ListenerManager
        Inherits NotifyPropertyChangedExtObject

        ''' <summary>
        ''' The verify endpoint returns the character behind an access token, so a login is matched
        ''' to a listener by id. Settable to point the program at another server.
        ''' </summary>
        Public Shared Property VerifyAddress As String = "https://login.eveonline.com/oauth/verify/"
        ''' <summary>
        ''' Passed to the named pipe manager and used as the source of the diagnostic logs sent to
        ''' Exceptionless.
        ''' </summary>
        Private Const _appName As String = "N.E.A.R. 2"
        ''' <summary>
        ''' One image endpoint instance serves every portrait and logo request in this class.
        ''' </summary>
        Private WithEvents _images As New ImageEndPoint
        ''' <summary>
        ''' Set to True only at the end of Initialize, after the pipe server has started.
        ''' </summary>
        Friend Initialized As Boolean
        <NonSerialized> Private WithEvents _logger As Logger
        ''' <summary>
        ''' Sorted collection that also relays property changes of its items; both its collection
        ''' events and its item events are handled below.
        ''' </summary>
        Private WithEvents _listeners As New SortedItemChangedObservableCollection(Of Listener)
        ''' <summary>
        ''' Backing field for ActiveListener; the update methods read this field at each step
        ''' instead of taking a copy.
        ''' </summary>
        Private _activeListener As Listener
        <NonSerialized> Private WithEvents _appSettings As ApplicationSettings
        <NonSerialized> Private WithEvents _namedPipe As NamedPipeManager
        ''' <summary>
        ''' Built by Initialize over _listeners and Nothing before that, so handlers that call
        ''' Refresh on it depend on Initialize having run.
        ''' </summary>
        <NonSerialized> Private _validListenersView As CollectionView
        ''' <summary>
        ''' The events are NonSerialized so that subscribers are not saved along with the manager.
        ''' </summary>
        <NonSerialized> Public Event ActiveListenerChanged(sender As Object, e As ActiveListenerChangedEventArgs)
        <NonSerialized> Public Event DuplicateListener(sender As Object, e As Listener)
        <NonSerialized> Public Event ListenerAuthorizationStatusChanged(sender As Object, e As EventArgs)
        <NonSerialized> Public Event ListenerChanged(sender As Listener, e As PropertyChangedExtEventArgs(Of ChannelLogFileInfo))
        <NonSerialized> Public Event ListenerCollectionChanged(sender As Object, e As ListenerCollectionChangedEventArgs)
        <NonSerialized> Public Event ListenerInfoRetrieved(sender As Object, e As GetListenerInfoEventArgs)
        <NonSerialized> Public Event NameValidationEnded(sender As Object, e As NameValidationEventArgs)
        <NonSerialized> Public Event NameValidationStarted(sender As Object, e As NameValidationEventArgs)
        <NonSerialized> Public Event RetrieveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs)
        <NonSerialized> Public Event RetrieveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs)
        <NonSerialized> Public Event UpdateActiveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs)
        <NonSerialized> Public Event UpdateActiveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs)

        ''' <summary>
        ''' Only stores the logger; validation and image work need the settings and view that
        ''' Initialize supplies.
        ''' </summary>
        Public Sub New(Optional logger As Logger = Nothing)
            _logger = logger
        End Sub

        ''' <summary>
        ''' Wires the manager up after construction or deserialization. Handlers are removed before
        ''' being added, so repeated calls leave a single subscription each. The view sorts by
        ''' CharacterName and keeps only items whose IsListenerValid is True. Listener info is
        ''' refreshed a second later on a pool thread. Listener initialization, and the optional log
        ''' out, are queued on the UI dispatcher. Finally the named pipe server is started to
        ''' receive login callbacks.
        ''' </summary>
        Public Sub Initialize(appSettings As ApplicationSettings, Optional logger As Logger = Nothing, Optional logout As Boolean = False)
            _logger = logger
            _appSettings = appSettings
            RemoveHandler _listeners.CollectionChanged, AddressOf _listeners_CollectionChanged
            RemoveHandler _listeners.ItemPropertyChanged, AddressOf _listeners_ItemPropertyChanged
            AddHandler _listeners.CollectionChanged, AddressOf _listeners_CollectionChanged
            AddHandler _listeners.ItemPropertyChanged, AddressOf _listeners_ItemPropertyChanged
            _listeners.ReAttachEventHandlers()
            _validListenersView = New ListCollectionView(_listeners)
            ValidListenersView.SortDescriptions.Add(New SortDescription("CharacterName", ListSortDirection.Ascending))
            ValidListenersView.Filter = New Predicate(Of Object)(AddressOf FilterValidListeners)
            OnPropertyChanged("ValidListenersView")
            ' Not awaited: it waits 1000 ms on a pool thread and then refreshes every valid
            ' listener while Initialize carries on.
            UpdateListenerInfoAsync(1000)
            ' Queued instead of run directly so the listener work happens on the UI thread; it
            ' runs after Initialize has returned.
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           For Each l As Listener In _listeners
                                                               l.Initialize()

                                                               If logout Then
                                                                   l.LogOut()
                                                               End If
                                                           Next
                                                       End Sub)
            _namedPipe = New NamedPipeManager(_appName)
            _namedPipe.StartServer()

            ' After a forced log out, subscribers are told that the listeners' authorization may
            ' have changed.
            If logout Then
                RaiseEvent ListenerAuthorizationStatusChanged(Me, Nothing)
            End If

            Initialized = True
        End Sub

        Public Property Listeners As SortedItemChangedObservableCollection(Of Listener)
            Get
                Return _listeners
            End Get
            Set(value As SortedItemChangedObservableCollection(Of Listener))
                ' Reference comparison: assigning the same instance raises no change notification.
                If Not _listeners Is value Then
                    _listeners = value
                    OnPropertyChanged("Listeners")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Filter for ValidListenersView: an item is shown only when its IsListenerValid is True.
        ''' </summary>
        Private Function FilterValidListeners(item As Object) As Boolean
            Return CType(item, Listener).IsListenerValid
        End Function

        ''' <summary>
        ''' Refreshes the view first so the filter and sort see the change. It then handles only the
        ''' first new or old item of the event; other actions such as Reset only refresh the view.
        ''' AddListeners adds one item per call, so each add arrives here singly.
        ''' </summary>
        Private Sub _listeners_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _listeners.CollectionChanged
            _validListenersView.Refresh()
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    Dim l As Listener = CType(e.NewItems(0), Listener)

                    ' The first valid listener added while none is active becomes the active one;
                    ' an invalid listener never becomes active here.
                    If _activeListener Is Nothing AndAlso l.IsListenerValid Then
                        ActiveListener = l
                    End If

                    Log(String.Format("Added listener: {0} - {1}.", l.CharacterId, l.CharacterName))
                    RaiseEvent ListenerCollectionChanged(sender, New ListenerCollectionChangedEventArgs(e.Action, l))
                Case NotifyCollectionChangedAction.Remove
                    Dim l As Listener = CType(e.OldItems(0), Listener)

                    ' Every chat log the removed listener was subscribed to is removed before the
                    ' event is raised.
                    For Each logFile As ChannelLogFileInfo In l.SubscribedLogs
                        logFile.RemoveChatLog()
                    Next

                    Log(String.Format("Removed listener: {0} - {1}.", l.CharacterId, l.CharacterName))
                    RaiseEvent ListenerCollectionChanged(sender, New ListenerCollectionChangedEventArgs(e.Action, CType(e.OldItems(0), Listener)))
            End Select
        End Sub

        ''' <summary>
        ''' Only two item property names matter: a change to Name re-runs the view's filter and
        ''' sort, and a change to SubscribedLogs is forwarded as ListenerChanged with the listener
        ''' as sender.
        ''' </summary>
        Private Sub _listeners_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _listeners.ItemPropertyChanged
            Select Case e.PropertyName
                Case "Name"
                    _validListenersView.Refresh()
                Case "SubscribedLogs"
                    RaiseEvent ListenerChanged(sender, e)
            End Select
        End Sub

        Public Property ActiveListener As Listener
            Get
                Return _activeListener
            End Get
            Set(value As Listener)
                ' Reference comparison, so setting the same listener again neither logs nor raises
                ' events.
                If Not _activeListener Is value Then
                    Dim old As Listener = _activeListener
                    _activeListener = value
                    OnPropertyChanged("ActiveListener")

                    ' The four branches only pick the log wording for each Nothing or non-Nothing
                    ' pair of old and new values.
                    If Not _activeListener Is Nothing AndAlso Not old Is Nothing Then
                        Log(String.Format("Active listener changed from: {0} - {1}, to {2} - {3}.", old.CharacterId, old.CharacterName, _activeListener.CharacterId, _activeListener.CharacterName))
                    ElseIf _activeListener Is Nothing AndAlso Not old Is Nothing Then
                        Log(String.Format("Active listener changed from: {0} - {1}, to Nothing.", old.CharacterId, old.CharacterName))
                    ElseIf Not _activeListener Is Nothing AndAlso old Is Nothing Then
                        Log(String.Format("Active listener changed from: Nothing to {0} - {1}.", _activeListener.CharacterId, _activeListener.CharacterName))
                    Else
                        Log(String.Format("Active listener changed from: Nothing to Nothing."))
                    End If

                    ' Subscribers receive both the previous and the new listener, and either may
                    ' be Nothing.
                    RaiseEvent ActiveListenerChanged(Me, New ActiveListenerChangedEventArgs(old, _activeListener))
                End If
            End Set
        End Property

        Public ReadOnly Property ValidListenersView As CollectionView
            Get
                Return _validListenersView
            End Get
        End Property

        ''' <summary>
        ''' Looks the target up by character name in the collection, so the channel goes to the
        ''' stored listener instance and not to the argument object.
        ''' </summary>
        Public Sub AddChannelToListener(chName As String, l As Listener)
            Dim tl As Listener = FindListener(l.CharacterName)

            If tl.TryAddChannelName(chName) Then
                Log(String.Format("Added channel '{0}' to listener '{1}'", chName, tl.CharacterName))
            Else
                Log(String.Format("Failed to add channel '{0}' to listener '{1}'", chName, tl.CharacterName))
            End If
        End Sub
#Region "Validation methods"
        ''' <summary>
        ''' Runs the whole add pipeline on a pool thread: validate the names, fetch their data and
        ''' images, then add them. Nothing is fetched or added when every name was empty or already
        ''' present.
        ''' </summary>
        Public Function AddAndValidateListenersAsync(names As String) As Task
            Return Task.Run(Function() AddAndValidateListeners(names))
        End Function

        Private Async Function AddAndValidateListeners(names As String) As Task
            Dim l = Await ValidateNamesAsync(names)

            If Not l Is Nothing Then
                Await GetListenerInfoAsync(l)
                ' Not awaited, so the returned task can finish before every listener is in the
                ' collection.
                AddListenersAsync(l)
            End If
        End Function

        Public Function ValidateNamesAsync(names As String) As Task(Of List(Of Listener))
            Return Task(Of List(Of Listener)).Run(Function() ValidateNames(names))
        End Function

        ''' <summary>
        ''' A listener counts as present only when the id matches and the name matches ignoring
        ''' case; a Nothing argument is never present.
        ''' </summary>
        Public Function ContainsListener(l As Listener) As Boolean
            If l Is Nothing Then
                Return False
            End If

            For Each lis As Listener In _listeners
                If Not lis Is Nothing AndAlso l.CharacterId = lis.CharacterId AndAlso l.CharacterName.ToLowerInvariant = lis.CharacterName.ToLowerInvariant Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Name-only lookup ignoring case, so 'Abc' matches a stored 'ABC'; empty or whitespace
        ''' input is never present.
        ''' </summary>
        Public Function ContainsListener(n As String) As Boolean
            If String.IsNullOrWhiteSpace(n) Then
                Return False
            End If

            For Each l As Listener In _listeners
                If l.CharacterName.ToLowerInvariant = n.ToLowerInvariant Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Returns the first listener whose name matches ignoring case, or Nothing for empty input
        ''' or when there is no match.
        ''' </summary>
        Public Function FindListener(n As String) As Listener
            If String.IsNullOrWhiteSpace(n) Then
                Return Nothing
            End If

            For Each l As Listener In _listeners
                If l.CharacterName.ToLowerInvariant = n.ToLowerInvariant Then
                    Return l
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The argument is cast and not converted, so it must actually be a List(Of Listener).
        ''' </summary>
        Public Function GetListenerInfoAsync(l As IEnumerable(Of Listener)) As Task
            Return Task.Run(Function() GetListenerInfo(CType(l, List(Of Listener))))
        End Function

        Public Function GetImageDataAsync() As Task
            Return Task.Run(Function()
                                Return GetImageData()
                            End Function)
        End Function

        ''' <summary>
        ''' Messages are dropped when no logger was given.
        ''' </summary>
        Private Sub Log(msg As String)
            If Not _logger Is Nothing Then
                _logger.Log(msg, {12, 3})
            End If
        End Sub

        ''' <summary>
        ''' Handles a login callback from the named pipe. It extracts the code, exchanges it for an
        ''' access token, verifies which character owns the token, and stores the token on the valid
        ''' listener with that id. A failed step logs and returns without raising the event. Any
        ''' other exception is logged locally and sent to Exceptionless.
        ''' </summary>
        Private Async Sub _namedPipe_ReceiveString(obj As String) Handles _namedPipe.ReceiveString
            Try
                ' The named group takes everything after 'code=' to the end of the string, so a
                ' callback ending in '?code=abc123' yields 'abc123', which is then trimmed of
                ' surrounding spaces.
                Dim reg As New Regex("^eveauth-near:\/\/callback\/\?code=(?<AuthCode>.*)$", RegexOptions.Compiled)
                Dim authCode As String

                Try
                    Dim authMatch As Match = reg.Match(obj)

                    If Not authMatch.Success Then
                        Log("Couldn't parse the Authentication code response from the named pipe.")
                        Exit Sub
                    End If

                    authCode = authMatch.Groups("AuthCode").Value.Trim
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}'", ex.MatchTimeout.TotalSeconds, ex.Pattern))
                    ExceptionlessClient.Default.CreateLog(_appName, String.Format("Match timed out after: {0} seconds - Pattern: '{1}'", ex.MatchTimeout.TotalSeconds, ex.Pattern), LogLevel.Debug).Submit()
                    Exit Sub
                End Try

                Dim client As New Near.Services.SsoClient
                ' A Nothing response counts as a failed exchange, and so does a response without
                ' an access token.
                Dim response As AccessTokenResponse = Await client.CreateAccesTokenFromAuthCodeRequestAsync(authCode)

                If response Is Nothing Then
                    Log("The access token response caused an error at the server.")
                    Exit Sub
                ElseIf String.IsNullOrWhiteSpace(response.AccessToken) Then
                    Log("The access token response returned contains an empty access token.")
                    Exit Sub
                End If

                Dim verification As VerifyResponse = Await CreateVerifyRequest(response.AccessToken)

                If verification Is Nothing Then
                    Log("The verify token response caused an error at the server.")
                    Exit Sub
                ElseIf String.IsNullOrWhiteSpace(verification.CharacterName) OrElse verification.CharacterId <= 0 Then
                    Log("The verify token response returned contains an empty character name or invalid character id.")
                    Exit Sub
                End If

                Dim l As Listener

                ' Only the first valid listener with the verified id receives the token; when none
                ' matches, the token is discarded but the event is still raised.
                For Each l In Listeners
                    If l.IsListenerValid AndAlso l.CharacterId = verification.CharacterId Then
                        l.Authorization.AccessToken = response
                        ' Expiry is based on the local clock, so an ExpiresIn of 1200 gives a time
                        ' 20 minutes from now.
                        l.Authorization.ExpiresOn = Date.Now + TimeSpan.FromSeconds(response.ExpiresIn)
                        Exit For
                    End If
                Next

                RaiseEvent ListenerAuthorizationStatusChanged(Me, Nothing)
            Catch ex As Exception
                Log(String.Format("SSO pipe receive error: {0}", ex.Message))
                ExceptionlessClient.Default.CreateLog(_appName, String.Format("SSO pipe receive error: {0}", ex.Message), LogLevel.Debug).Submit()
            End Try
        End Sub

        ''' <summary>
        ''' Sends a GET to VerifyAddress with the access token as Bearer credentials and
        ''' deserializes the JSON body on a success status. Any other status yields Nothing, which
        ''' the caller treats as a failed verification.
        ''' </summary>
        Private Async Function CreateVerifyRequest(accessToken As String) As Task(Of VerifyResponse)
            Dim verifyClient As New HttpClient
            verifyClient.BaseAddress = New Uri(VerifyAddress)
            verifyClient.DefaultRequestHeaders.Host = New Uri(VerifyAddress).Host
            verifyClient.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", accessToken)
            Dim response As HttpResponseMessage = Await verifyClient.GetAsync(New Uri(VerifyAddress))

            If response.IsSuccessStatusCode Then
                Dim json As String = Await response.Content.ReadAsStringAsync
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of VerifyResponse)(json)
            End If

            Return Nothing
        End Function
#End Region
#Region "Correction methods"
        ''' <summary>
        ''' Splits the input on ';', drops empty entries and trims each one, then sends only names
        ''' not yet present for remote lookup. For 'A;B;C' with C already stored, A and B are looked
        ''' up and DuplicateListener is raised for C. The started event then reports 2 to check, 0
        ''' valid and 1 duplicate. Returns Nothing when no names are left, otherwise one listener
        ''' per lookup result.
        ''' </summary>
        Public Async Function ValidateNames(names As String) As Task(Of List(Of Listener))
            Dim splitList = names.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Trim).ToList
            Dim validationList = New List(Of String)

            For Each itemName As String In splitList
                If Not ContainsListener(itemName) Then
                    validationList.Add(itemName)
                Else
                    Dim tl As Listener = FindListener(itemName)

                    If Not tl Is Nothing Then
                        Log(String.Format("Tried to add duplicate listener: {0} - {1}.", tl.CharacterId, tl.CharacterName))
                        RaiseEvent DuplicateListener(Me, tl)
                    End If
                End If
            Next

            ' With no names left, no validation events are raised at all.
            If validationList.Count = 0 Then
                Return Nothing
            End If

            Log(String.Format("Started name validation for the {0} names: '{1}'.", validationList.Count, names))
            RaiseEvent NameValidationStarted(Me, New NameValidationEventArgs(CUInt(validationList.Count), 0UI, CUInt(splitList.Count - validationList.Count)))
            Dim results As List(Of NameValidationResult) = Await EsiHelper.ValidateNames(validationList)

            Dim validCounter As UInteger = 0
            Dim res As New List(Of Listener)

            If Not results Is Nothing Then
                For Each result As NameValidationResult In results
                    ' A non-zero id means the name was found, and only those listeners get the
                    ' Local and GameLog channels. Results with id 0 are still returned, without
                    ' channels.
                    If result.CharacterId <> 0 Then
                        validCounter += 1UI
                        ' Listeners are created on the UI thread, and each await makes sure the
                        ' list is filled before the ended event reports validCounter.
                        Await Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                             Dim newListener As New Listener(result.CharacterId, result.CharacterName)

                                                                             newListener.TryAddChannelName("Local")
                                                                             newListener.TryAddChannelName("GameLog")
                                                                             res.Add(newListener)
                                                                         End Sub)
                    Else
                        Await Application.Current.Dispatcher.BeginInvoke(Sub() res.Add(New Listener(result.CharacterId, result.CharacterName)))
                    End If
                Next
            End If

            RaiseEvent NameValidationEnded(Me, New NameValidationEventArgs(CUInt(validationList.Count), validCounter, CUInt(splitList.Count - validationList.Count)))
            Return res
        End Function

        ''' <summary>
        ''' Adds each listener not already present on the UI dispatcher and awaits each add. The
        ''' CollectionChanged handler has therefore run before the next check, so a second copy in
        ''' the same input is caught as a duplicate. Being Async Sub, it cannot be awaited;
        ''' AddListeners is the awaitable form with the same steps.
        ''' </summary>
        Public Async Sub AddListenersAsync(l As IEnumerable(Of Listener))
            If l Is Nothing Then
                Exit Sub
            End If

            For Each item As Listener In l
                If Not item Is Nothing AndAlso Not ContainsListener(item) Then
                    Await Application.Current.Dispatcher.BeginInvoke(Sub(lis As Listener) _listeners.Add(lis), item)
                Else
                    Log(String.Format("Tried to add duplicate listener: {0} - {1}.", item.CharacterId, item.CharacterName))
                End If
            Next

            Await Application.Current.Dispatcher.BeginInvoke(Sub() _validListenersView.Refresh())
        End Sub

        ''' <summary>
        ''' Same steps as AddListenersAsync but awaitable. Returns False only for a Nothing argument
        ''' and True otherwise, even when every item was a duplicate.
        ''' </summary>
        Public Async Function AddListeners(l As IEnumerable(Of Listener)) As Task(Of Boolean)
            If l Is Nothing Then
                Return False
            End If

            For Each item As Listener In l
                If Not item Is Nothing AndAlso Not ContainsListener(item) Then
                    Await Application.Current.Dispatcher.BeginInvoke(Sub(lis As Listener) _listeners.Add(lis), item)
                Else
                    Log(String.Format("Tried to add duplicate listener: {0} - {1}.", item.CharacterId, item.CharacterName))
                End If
            Next

            Await Application.Current.Dispatcher.BeginInvoke(Sub() _validListenersView.Refresh())
            Return True
        End Function

        ''' <summary>
        ''' Fetches public data for each valid listener: the character first, then its alliance and
        ''' corporation names when present, and finally images for all valid listeners. Progress
        ''' events count only valid listeners. A non-200 status on any request ends the method at
        ''' once with False, skipping the remaining listeners and the ended event; an exception
        ''' skips only that listener.
        ''' </summary>
        Public Async Function GetListenerInfo(l As List(Of Listener)) As Task(Of Boolean)
            If l Is Nothing Then
                Return False
            End If

            Dim totalRetrievals As UInteger = 0

            For Each item As Listener In l
                If Not item Is Nothing AndAlso item.IsListenerValid Then
                    totalRetrievals += 1UI
                End If
            Next

            RaiseEvent RetrieveListenerInfoStarted(Me, New GetListenerInfoEventArgs(totalRetrievals, 0UI, Nothing))
            Dim retrievalCounter As UInteger = 0

            For Each item As Listener In l
                If item Is Nothing OrElse item.IsListenerValid = False Then
                    Continue For
                End If

                Log(String.Format("Retrieving public data for listener {0} - {1}...", item.CharacterId, item.CharacterName))

                Try
                    Dim character As ApiResponse(Of GetCharactersCharacterIdOk) = Await New CharacterApi(EsiHelper.Config).GetCharactersCharacterIdAsyncWithHttpInfo(CInt(item.CharacterId), Nothing, Nothing)

                    If character.StatusCode <> 200 Then
                        Log("Public character data retrieval failed.")
                        Return False
                    End If

                    ' Names are cleared first, so a listener that now has no alliance or
                    ' corporation keeps no name from an earlier lookup.
                    item.AllianceName = String.Empty
                    item.CorporationName = String.Empty

                    If character.Data.AllianceId.HasValue Then
                        item.AllianceId = character.Data.AllianceId.Value

                        Dim alliance As ApiResponse(Of GetAlliancesAllianceIdOk) = Await New AllianceApi(EsiHelper.Config).GetAlliancesAllianceIdAsyncWithHttpInfo(CInt(item.AllianceId), Nothing, Nothing)

                        If alliance.StatusCode <> 200 Then
                            Log("Public alliance data retrieval failed.")
                            Return False
                        End If

                        item.AllianceName = alliance.Data.Name
                    End If

                    If character.Data.CorporationId.HasValue Then
                        item.CorporationId = character.Data.CorporationId.Value

                        Dim corporation As ApiResponse(Of GetCorporationsCorporationIdOk) = Await New CorporationApi(EsiHelper.Config).GetCorporationsCorporationIdAsyncWithHttpInfo(CInt(item.CorporationId), Nothing, Nothing)

                        If corporation.StatusCode <> 200 Then
                            Log("Public corporation data retrieval failed.")
                            Return False
                        End If

                        item.CorporationName = corporation.Data.Name
                    End If

                    Log(String.Format("Public data retrieved for listener {0} - {1}...", item.CharacterId, item.CharacterName))
                    retrievalCounter += 1UI
                    RaiseEvent ListenerInfoRetrieved(Me, New GetListenerInfoEventArgs(totalRetrievals, retrievalCounter, item))
                Catch ex As Exception
                    Log(String.Format("Retrieving public data for listener '{0}' failed: {1}", item.CharacterName, ex.Message))
                End Try
            Next

            ' Images are loaded for every valid listener in the collection, not only for the ones
            ' passed in.
            Await GetImageDataAsync()
            ' The completed count is the number of items in the valid view, which includes
            ' listeners that were present before this call.
            RaiseEvent RetrieveListenerInfoEnded(Me, New GetListenerInfoEventArgs(totalRetrievals, CUInt(_validListenersView.Count), Nothing))
            Return True
        End Function

        ''' <summary>
        ''' Loads the portrait, corporation logo and alliance logo for every valid listener in the
        ''' collection. It first waits on a pool thread until ImageBeingAccessed is False and then
        ''' sets it, taking turns with the two update methods that use the same flag. Response data
        ''' is assigned even when the response lists errors. An exception ends the loop for the
        ''' remaining listeners.
        ''' </summary>
        Public Async Function GetImageData() As Task
            Dim validListeners As New List(Of Listener)

            For Each l As Listener In _listeners
                If l.IsListenerValid Then
                    validListeners.Add(l)
                End If
            Next

            Await Task.Run(Sub()
                               Do
                               Loop While _appSettings.ImageBeingAccessed
                           End Sub)
            _appSettings.ImageBeingAccessed = True

            Try
                For Each item As Listener In validListeners
                    Log(String.Format("Character image retrieval for '{0}' - '{1}' started.", item.CharacterId, item.CharacterName))
                    Dim character As ImageResponse = Await _images.GetCharacterPortraitResponseAsync(CInt(item.CharacterId), CharacterPortraitSizes.S1024, False, "/Images")

                    If character.Errors.Count Then
                        Log(String.Format("Character image retrieval for '{0}' - '{1}' failed:", item.CharacterId, item.CharacterName))

                        For Each err As ErrorEntity In character.Errors
                            Log(String.Format("-- {0}", err.ErrorMessage))
                        Next
                    End If

                    item.Portrait = character.ResponseData

                    ' A numeric id converts to Boolean as non-zero, so an id of 0 skips the logo
                    ' request; the alliance check below works the same way.
                    If item.CorporationId Then
                        Log(String.Format("Corporation image retrieval for '{0}' - '{1}' started.", item.CorporationId, item.CorporationName))
                        Dim corporation As ImageResponse = Await _images.GetCorporationLogoResponseAsync(CInt(item.CorporationId), CorporationLogoSizes.S256, False, "/Images")

                        If corporation.Errors.Count Then
                            Log(String.Format("Character image retrieval for '{0}' - '{1}' failed:", item.CorporationId, item.CorporationId))

                            For Each err As ErrorEntity In corporation.Errors
                                Log(String.Format("-- {0}", err.ErrorMessage))
                            Next
                        End If

                        item.CorporationLogo = corporation.ResponseData
                    End If

                    If item.AllianceId Then
                        Log(String.Format("Alliance image retrieval for '{0}' - '{1}' started", item.AllianceId, item.AllianceName))
                        Dim alliance As ImageResponse = Await _images.GetAllianceLogoResponseAsync(CInt(item.AllianceId), AllianceLogoSizes.S128, False, "/Images")

                        If alliance.Errors.Count Then
                            Log(String.Format("Alliance image retrieval for '{0}' - '{1}' failed:", item.AllianceId, item.AllianceName))

                            For Each err As ErrorEntity In alliance.Errors
                                Log(String.Format("-- {0}", err.ErrorMessage))
                            Next
                        End If

                        item.AllianceLogo = alliance.ResponseData
                    End If
                Next
            Catch ex As Exception
                Log(String.Format("Image retrieval for the listeners failed: {0}", ex.Message))
            End Try

            ' The flag is cleared after every listener's images have been requested, or after a
            ' request failed.
            _appSettings.ImageBeingAccessed = False
        End Function

        ''' <summary>
        ''' Runs UpdateActiveListenerInfo on a pool thread; being Async Sub, callers cannot await
        ''' its completion.
        ''' </summary>
        Public Async Sub UpdateActiveListenerInfoAsync()
            Await Task.Run(Sub() UpdateActiveListenerInfo())
        End Sub

        ''' <summary>
        ''' Waits 500 ms, then refreshes the public data and images of whichever listener is active.
        ''' The field is read at each step, so if the active listener changes during an await, later
        ''' steps apply to the new one. A non-200 status on a data request returns before the image
        ''' flag is taken and without the ended event.
        ''' </summary>
        Public Async Sub UpdateActiveListenerInfo()
            Thread.Sleep(500)

            If _activeListener Is Nothing Then
                Exit Sub
            End If

            RaiseEvent UpdateActiveListenerInfoStarted(Me, New GetListenerInfoEventArgs(CUInt(_listeners.Count), 0UI, _activeListener))
            Log(String.Format("Retrieving public data for listener {0} - {1}...", _activeListener.CharacterId, _activeListener.CharacterName))

            ' Records whether this call set ImageBeingAccessed, so the catch clears the flag only
            ' when this call holds it.
            Dim imagesClaimed As Boolean = False
            Try
                Dim character As ApiResponse(Of GetCharactersCharacterIdOk) = Await New CharacterApi(EsiHelper.Config).GetCharactersCharacterIdAsyncWithHttpInfo(CInt(_activeListener.CharacterId), Nothing, Nothing)

                If character.StatusCode <> 200 Then
                    Log("Public character data retrieval failed.")
                    Exit Sub
                End If

                _activeListener.AllianceName = String.Empty
                _activeListener.CorporationName = String.Empty

                If character.Data.AllianceId.HasValue Then
                    _activeListener.AllianceId = character.Data.AllianceId.Value

                    Dim alliance As ApiResponse(Of GetAlliancesAllianceIdOk) = Await New AllianceApi(EsiHelper.Config).GetAlliancesAllianceIdAsyncWithHttpInfo(CInt(_activeListener.AllianceId), Nothing, Nothing)

                    If alliance.StatusCode <> 200 Then
                        Log("Public alliance data retrieval failed.")
                        Exit Sub
                    End If

                    _activeListener.AllianceName = alliance.Data.Name
                End If

                If character.Data.CorporationId.HasValue Then
                    _activeListener.CorporationId = character.Data.CorporationId.Value

                    Dim corporation As ApiResponse(Of GetCorporationsCorporationIdOk) = Await New CorporationApi(EsiHelper.Config).GetCorporationsCorporationIdAsyncWithHttpInfo(CInt(_activeListener.CorporationId), Nothing, Nothing)

                    If corporation.StatusCode <> 200 Then
                        Log("Public corporation data retrieval failed.")
                        Exit Sub
                    End If

                    _activeListener.CorporationName = corporation.Data.Name
                End If

                Log(String.Format("Public data retrieved for listener {0} - {1}...", _activeListener.CharacterId, _activeListener.CharacterName))
                ' Waits on a pool thread until no other image work holds the flag, then takes it.
                Await Task.Run(Sub()
                                   Do
                                   Loop While _appSettings.ImageBeingAccessed
                               End Sub)
                _appSettings.ImageBeingAccessed = True
                imagesClaimed = True

                Log(String.Format("Character image retrieval for '{0}' - '{1}' started.", _activeListener.CharacterId, _activeListener.CharacterName))
                Dim imgChar As ImageResponse = Await _images.GetCharacterPortraitResponseAsync(CInt(_activeListener.CharacterId), CharacterPortraitSizes.S1024, False, "/Images")

                ' The null-conditional treats a missing response as having no errors and leaves
                ' the portrait as Nothing.
                If imgChar?.Errors.Count Then
                    Log(String.Format("Character image retrieval for '{0}' - '{1}' failed:", _activeListener.CharacterId, _activeListener.CharacterName))

                    For Each err As ErrorEntity In imgChar.Errors
                        Log(String.Format("-- {0}", err.ErrorMessage))
                    Next
                End If

                _activeListener.Portrait = imgChar?.ResponseData

                ' Unlike the alliance logo, the corporation logo is requested whatever the
                ' corporation id is.
                Log(String.Format("Corporation image retrieval for '{0}' - '{1}' started.", _activeListener.CorporationId, _activeListener.CorporationName))
                Dim imgCorp As ImageResponse = Await _images.GetCorporationLogoResponseAsync(CInt(_activeListener.CorporationId), CorporationLogoSizes.S256, False, "/Images")

                If imgCorp?.Errors.Count Then
                    Log(String.Format("Character image retrieval for '{0}' - '{1}' failed:", _activeListener.CorporationId, _activeListener.CorporationId))

                    For Each err As ErrorEntity In imgCorp.Errors
                        Log(String.Format("-- {0}", err.ErrorMessage))
                    Next
                End If

                _activeListener.CorporationLogo = imgCorp?.ResponseData

                If _activeListener.AllianceId Then
                    Log(String.Format("Alliance image retrieval for '{0}' - '{1}' started", _activeListener.AllianceId, _activeListener.AllianceName))
                    Dim imgAll As ImageResponse = Await _images.GetAllianceLogoResponseAsync(CInt(_activeListener.AllianceId), AllianceLogoSizes.S128, False, "/Images")

                    If imgAll.Errors.Count Then
                        Log(String.Format("Alliance image retrieval for '{0}' - '{1}' failed:", _activeListener.AllianceId, _activeListener.AllianceName))

                        For Each err As ErrorEntity In imgAll.Errors
                            Log(String.Format("-- {0}", err.ErrorMessage))
                        Next
                    End If

                    _activeListener.AllianceLogo = imgAll.ResponseData
                End If

                _appSettings.ImageBeingAccessed = False
                ' The started and ended events carry the total listener count and zero as the done
                ' count, with the active listener as the item.
                RaiseEvent UpdateActiveListenerInfoEnded(Me, New GetListenerInfoEventArgs(CUInt(_listeners.Count), 0UI, _activeListener))
            Catch ex As Exception
                If imagesClaimed Then _appSettings.ImageBeingAccessed = False
                Log(String.Format("Could not update active listener info ('{0}'): {1}", _activeListener.CharacterName, ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' The delay is in milliseconds and is spent on a pool thread, so the caller is not
        ''' blocked; Initialize passes 1000.
        ''' </summary>
        Public Async Sub UpdateListenerInfoAsync(Optional delay As Integer = 0)
            Await Task.Run(Sub()
                               If delay > 0 Then
                                   Thread.Sleep(delay)
                               End If

                               UpdateListenerInfo()
                           End Sub)
        End Sub

        ''' <summary>
        ''' Refreshes public data and all three images for every valid listener. The image flag is
        ''' taken once for the whole loop and cleared after it, so other image work waits until
        ''' every listener is done. A non-200 status or an exception skips only that listener. With
        ''' no valid listeners it returns without raising any event or taking the flag.
        ''' </summary>
        Public Async Sub UpdateListenerInfo()
            If _listeners Is Nothing Then
                Listeners = New SortedItemChangedObservableCollection(Of Listener)
            End If

            Dim validListeners As New List(Of Listener)

            For Each l As Listener In _listeners
                If l.IsListenerValid Then
                    validListeners.Add(l)
                End If
            Next

            If validListeners.Count = 0 Then
                Exit Sub
            End If

            Dim retrievalCounter As UInteger = 0
            RaiseEvent RetrieveListenerInfoStarted(Me, New GetListenerInfoEventArgs(CUInt(validListeners.Count), 0UI, Nothing))
            Await Task.Run(Sub()
                               Do
                               Loop While _appSettings.ImageBeingAccessed
                           End Sub)
            _appSettings.ImageBeingAccessed = True

            For Each item As Listener In validListeners
                ' Listeners with id 0 are skipped even when valid, and they do not count toward
                ' the done count.
                If item Is Nothing OrElse item.CharacterId = 0 Then
                    Continue For
                End If

                Log(String.Format("Retrieving public data for listener {0} - {1}...", item.CharacterId, item.CharacterName))

                Try
                    Dim character As ApiResponse(Of GetCharactersCharacterIdOk) = Await New CharacterApi(EsiHelper.Config).GetCharactersCharacterIdAsyncWithHttpInfo(CInt(item.CharacterId), Nothing, Nothing)

                    If character.StatusCode <> 200 Then
                        Log("Public character data retrieval failed.")
                        Continue For
                    End If

                    item.AllianceName = String.Empty
                    item.CorporationName = String.Empty

                    If character.Data.AllianceId.HasValue Then
                        item.AllianceId = character.Data.AllianceId.Value

                        Dim alliance As ApiResponse(Of GetAlliancesAllianceIdOk) = Await New AllianceApi(EsiHelper.Config).GetAlliancesAllianceIdAsyncWithHttpInfo(CInt(item.AllianceId), Nothing, Nothing)

                        If alliance.StatusCode <> 200 Then
                            Log("Public alliance data retrieval failed.")
                            Continue For
                        End If

                        item.AllianceName = alliance.Data.Name
                    End If

                    If character.Data.CorporationId.HasValue Then
                        item.CorporationId = character.Data.CorporationId.Value

                        Dim corporation As ApiResponse(Of GetCorporationsCorporationIdOk) = Await New CorporationApi(EsiHelper.Config).GetCorporationsCorporationIdAsyncWithHttpInfo(CInt(item.CorporationId), Nothing, Nothing)

                        If corporation.StatusCode <> 200 Then
                            Log("Public corporation data retrieval failed.")
                            Continue For
                        End If

                        item.CorporationName = corporation.Data.Name
                    End If

                    Log(String.Format("Public data retrieved for listener {0} - {1}...", item.CharacterId, item.CharacterName))

                    Log(String.Format("Character image retrieval for '{0}' - '{1}' started.", item.CharacterId, item.CharacterName))
                    Dim imgChar As ImageResponse = Await _images.GetCharacterPortraitResponseAsync(CInt(item.CharacterId), CharacterPortraitSizes.S1024, False, "/Images")

                    If imgChar.Errors.Count Then
                        Log(String.Format("Character image retrieval for '{0}' - '{1}' failed:", item.CharacterId, item.CharacterName))

                        For Each err As ErrorEntity In imgChar.Errors
                            Log(String.Format("-- {0}", err.ErrorMessage))
                        Next
                    End If

                    item.Portrait = imgChar.ResponseData

                    If item.CorporationId Then
                        Log(String.Format("Corporation image retrieval for '{0}' - '{1}' started.", item.CorporationId, item.CorporationName))
                        Dim imgCorp As ImageResponse = Await _images.GetCorporationLogoResponseAsync(CInt(item.CorporationId), CorporationLogoSizes.S256, False, "/Images")

                        If imgCorp.Errors.Count Then
                            Log(String.Format("Character image retrieval for '{0}' - '{1}' failed:", item.CorporationId, item.CorporationId))

                            For Each err As ErrorEntity In imgCorp.Errors
                                Log(String.Format("-- {0}", err.ErrorMessage))
                            Next
                        End If

                        item.CorporationLogo = imgCorp.ResponseData
                    End If

                    If item.AllianceId Then
                        Log(String.Format("Alliance image retrieval for '{0}' - '{1}' started", item.AllianceId, item.AllianceName))
                        Dim imgAll As ImageResponse = Await _images.GetAllianceLogoResponseAsync(CInt(item.AllianceId), AllianceLogoSizes.S128, False, "/Images")

                        If imgAll.Errors.Count Then
                            Log(String.Format("Alliance image retrieval for '{0}' - '{1}' failed:", item.AllianceId, item.AllianceName))

                            For Each err As ErrorEntity In imgAll.Errors
                                Log(String.Format("-- {0}", err.ErrorMessage))
                            Next
                        End If

                        item.AllianceLogo = imgAll.ResponseData
                    End If

                    ' Counts only listeners that got through every request, so 3 valid listeners
                    ' with one failure end at a count of 2.
                    retrievalCounter += 1UI
                    RaiseEvent ListenerInfoRetrieved(Me, New GetListenerInfoEventArgs(CUInt(validListeners.Count), retrievalCounter, item))
                Catch ex As Exception
                    Log(String.Format("Updating listener info ('{0}') failed: {1}", item.CharacterName, ex.Message))
                End Try
            Next

            _appSettings.ImageBeingAccessed = False
            ' The ended event reports the valid count as both the total and the done count,
            ' whatever each listener's outcome.
            RaiseEvent RetrieveListenerInfoEnded(Me, New GetListenerInfoEventArgs(CUInt(validListeners.Count), CUInt(validListeners.Count), Nothing))
        End Sub
#End Region
    End Class
End Namespace
