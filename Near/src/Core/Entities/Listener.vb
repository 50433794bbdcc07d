' Represents one character that listens to chat channels: its identity, images, SSO authorization
' and a sorted, change-notifying collection of ChannelLogFileInfo entries keyed by channel name.
' Constructors, and deserialized instances once they are set up, go through Initialize, which
' wires the collection events and builds a filtered, name-sorted view that hides Invalid entries.
' Adding and removing entries is queued on the WPF UI dispatcher. The queued delegates look the
' channel up again, so two quick requests for one name do not add it twice. Opening and closing
' files happen at once on the calling thread. RefreshToken replaces the stored access token with
' one obtained from its refresh token.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Near.Core.Entities.Enums
Imports Near.Models.Authorization
Imports Near.Services.Core
Imports Near.Services.Core.Models.SSO
Imports Talmedor.Collections
Imports Talmedor.FileSystem
Imports Talmedor.Util

Namespace Core.Entities

    ''' <summary>
    ''' Only fields survive binary serialization. The NonSerialized images and view come back as
    ''' Nothing, so a deserialized instance needs Initialize to rebuild the view and rewire the
    ''' collection events.
    ''' </summary>
    <Serializable>
    Public Class Listener
        Inherits NotifyPropertyChangedExtObject
        Implements IComparable(Of Listener)

        ''' <summary>
        ''' Listeners are ordered by CharacterName alone, so two listeners with the same name
        ''' compare as 0 even when their ids differ. VB string operators treat a Nothing name as an
        ''' empty string.
        ''' </summary>
        Public Function CompareTo(other As Listener) As Integer Implements IComparable(Of Listener).CompareTo

            If CharacterName = other.CharacterName Then
                Return 0
            ElseIf CharacterName > other.CharacterName Then
                Return 1
            ElseIf CharacterName < other.CharacterName Then
                Return -1
            Else
                Throw New NotSupportedException
            End If
        End Function

#Region "Private Members"

        Private _characterId As Long
        Private _characterName As String
        Private _corporationName As String
        Private _corporationId As Long
        Private _allianceName As String
        Private _allianceId As Long

        <NonSerialized>
        Private _portrait As BitmapImage
        <NonSerialized>
        Private _corpLogo As BitmapImage
        <NonSerialized>
        Private _allianceLogo As BitmapImage

        ''' <summary>
        ''' The field is declared WithEvents, so the Handles clauses below attach the handlers
        ''' whenever the field is assigned in code. Initialize also removes and re-adds them
        ''' explicitly.
        ''' </summary>
        Private WithEvents _subscribedLogs As SortedItemChangedObservableCollection(Of ChannelLogFileInfo)
        ''' <summary>
        ''' This field is not serialized. Initialize recreates it over the current collection each
        ''' time it runs.
        ''' </summary>
        <NonSerialized>
        Private _validChannelLogsView As CollectionView
        Private _authorization As AuthorizationData
#End Region

#Region "Properties"

        Public Property CharacterId() As Long
            Get
                Return _characterId
            End Get
            Set(value As Long)
                If _characterId = value Then Return
                Dim oldValue = _characterId
                _characterId = value
                OnPropertyChanged(oldValue, _characterId, NameOf(CharacterId))
                ' IsListenerValid is derived only from this id, so bindings to it must be notified
                ' as well.
                OnPropertyChanged(NameOf(IsListenerValid))
            End Set
        End Property

        Public Property CharacterName() As String
            Get
                Return _characterName
            End Get
            Set(value As String)
                ' The equality test uses VB string comparison, so replacing an empty name with
                ' Nothing, or the reverse, is treated as no change and raises nothing.
                If _characterName = value Then Return
                Dim oldValue = _characterName
                _characterName = value
                OnPropertyChanged(oldValue, _characterName, NameOf(CharacterName))
            End Set
        End Property

        Public Property CorporationName() As String
            Get
                Return _corporationName
            End Get
            Set(value As String)
                If _corporationName = value Then Return
                _corporationName = value
                OnPropertyChanged(NameOf(CorporationName))
            End Set
        End Property

        Public Property CorporationId() As Long
            Get
                Return _corporationId
            End Get
            Set(value As Long)
                If _corporationId = value Then Return
                _corporationId = value
                OnPropertyChanged(NameOf(CorporationId))
            End Set
        End Property

        Public Property AllianceName() As String
            Get
                Return _allianceName
            End Get
            Set(value As String)
                If _allianceName = value Then Return
                _allianceName = value
                OnPropertyChanged(NameOf(AllianceName))
            End Set
        End Property

        Public Property AllianceId() As Long
            Get
                Return _allianceId
            End Get
            Set(value As Long)
                If _allianceId = value Then Return
                _allianceId = value
                OnPropertyChanged(NameOf(AllianceId))
            End Set
        End Property

        Public Property Portrait As BitmapImage
            Get
                Return _portrait
            End Get
            Set(value As BitmapImage)
                ' The comparison is by reference: a different BitmapImage object showing the same
                ' picture still raises the change.
                If _portrait Is value Then Return
                _portrait = value
                OnPropertyChanged(NameOf(Portrait))
            End Set
        End Property

        Public Property CorporationLogo As BitmapImage
            Get
                Return _corpLogo
            End Get
            Set(value As BitmapImage)
                If _corpLogo Is value Then Return
                _corpLogo = value
                OnPropertyChanged(NameOf(CorporationLogo))
            End Set
        End Property

        Public Property AllianceLogo As BitmapImage
            Get
                Return _allianceLogo
            End Get
            Set(value As BitmapImage)
                If _allianceLogo Is value Then Return
                _allianceLogo = value
                OnPropertyChanged(NameOf(AllianceLogo))
            End Set
        End Property

        ''' <summary>
        ''' A new list is built on each read from a ToList copy of the collection, so callers get a
        ''' snapshot. It is empty, not Nothing, when there is no collection.
        ''' </summary>
        <Xml.Serialization.XmlIgnore>
        Public ReadOnly Property SubscribedChannels As IReadOnlyList(Of String)
            Get
                Dim result = New List(Of String)
                If _subscribedLogs IsNot Nothing Then
                    For Each item In _subscribedLogs.ToList
                        result.Add(item.ChannelName)
                    Next
                End If
                Return result
            End Get
        End Property

        <Xml.Serialization.XmlIgnore>
        Public Property SubscribedLogs As SortedItemChangedObservableCollection(Of ChannelLogFileInfo)
            Get
                Return _subscribedLogs
            End Get
            Set(value As SortedItemChangedObservableCollection(Of ChannelLogFileInfo))
                If _subscribedLogs Is value Then Return
                _subscribedLogs = value
                OnPropertyChanged(NameOf(SubscribedLogs))
            End Set
        End Property

        ''' <summary>
        ''' The view is sorted by ChannelName and filtered by FilterValidChannelLogs. It is Nothing
        ''' on a deserialized instance until Initialize has run.
        ''' </summary>
        Public ReadOnly Property ValidChannelLogsView As CollectionView
            Get
                Return _validChannelLogsView
            End Get
        End Property

        ''' <summary>
        ''' A listener counts as valid once it has a nonzero character id. The name plays no part.
        ''' </summary>
        Public ReadOnly Property IsListenerValid As Boolean
            Get
                Return _characterId <> 0
            End Get
        End Property

        Public Property Authorization As AuthorizationData
            Set(value As AuthorizationData)
                SetProperty(_authorization, value, NameOf(Me.Authorization), True)
            End Set
            Get
                Return _authorization
            End Get
        End Property

        ''' <summary>
        ''' Returns True as soon as one entry is in the Current state, and False for an empty or
        ''' missing collection.
        ''' </summary>
        Public ReadOnly Property HasActiveChannels As Boolean
            Get
                If _subscribedLogs Is Nothing Then
                    Return False
                Else
                    For Each chi As ChannelLogFileInfo In _subscribedLogs
                        If chi.State = ChannelLogFileInfoStates.Current Then
                            Return True
                        End If
                    Next
                    Return False
                End If
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
            Initialize()
        End Sub

        ''' <summary>
        ''' The fields are set directly before Initialize, so no change notifications fire for the
        ''' initial id and name.
        ''' </summary>
        Public Sub New(chId As Long, listenerCharacterName As String)
            _characterName = listenerCharacterName
            _characterId = chId
            Initialize()
        End Sub

        Public Sub New(chId As Long, listenerCharacterName As String, ch As ChannelLogFileInfo)
            _characterName = listenerCharacterName
            _characterId = chId
            Initialize()
            ' Unlike the other adds, this one goes straight into the collection on the calling
            ' thread. The handlers are already attached, so the view refresh and the
            ' SubscribedLogs notification still happen.
            _subscribedLogs.Add(ch)
        End Sub

        ''' <summary>
        ''' Initialize can run more than once. It creates the collection only when it is missing;
        ''' otherwise it asks the existing collection to reattach its event handlers.
        ''' </summary>
        Public Sub Initialize()
            If _subscribedLogs Is Nothing Then
                SubscribedLogs = New SortedItemChangedObservableCollection(Of ChannelLogFileInfo)(Nothing)
            Else
                _subscribedLogs.ReAttachEventHandlers()
            End If

            ' Removing before adding keeps one subscription per handler when Initialize runs again
            ' on the same collection.
            RemoveHandler _subscribedLogs.CollectionChanged, AddressOf _subscribedLogs_CollectionChanged
            RemoveHandler _subscribedLogs.ItemPropertyChanged, AddressOf _subscribedLogs_ItemPropertyChanged

            AddHandler _subscribedLogs.CollectionChanged, AddressOf _subscribedLogs_CollectionChanged
            AddHandler _subscribedLogs.ItemPropertyChanged, AddressOf _subscribedLogs_ItemPropertyChanged

            ' A new view is built on each call, replacing any earlier one. The PropertyChanged
            ' raised below tells bindings to pick up the new instance.
            _validChannelLogsView = New ListCollectionView(_subscribedLogs)
            ValidChannelLogsView.SortDescriptions.Add(New System.ComponentModel.SortDescription(NameOf(LogFileInfo.ChannelName), System.ComponentModel.ListSortDirection.Ascending))
            ValidChannelLogsView.Filter = AddressOf FilterValidChannelLogs
            OnPropertyChanged(NameOf(Listener.ValidChannelLogsView))


            ' This guarantees an AuthorizationData object exists, which LogOut relies on when it
            ' clears the token.
            If _authorization Is Nothing Then
                Authorization = New AuthorizationData
            End If
        End Sub


        ''' <summary>
        ''' This is the filter for the view: it hides entries in the Invalid state and shows every
        ''' other state. The item is cast directly, so the collection must hold only
        ''' ChannelLogFileInfo objects.
        ''' </summary>
        Private Function FilterValidChannelLogs(item As Object) As Boolean
            If DirectCast(item, ChannelLogFileInfo).State = ChannelLogFileInfoStates.Invalid Then
                Return False
            End If
            Return True
        End Function

#End Region

        ''' <summary>
        ''' Returns the character name, or an empty string when the name is Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}", _characterName)
        End Function

        ''' <summary>
        ''' The add is queued on the UI dispatcher, so True means queued, not added. Until it runs,
        ''' FindLogFirstOrDefault cannot see the entry, so another call with the same name also
        ''' returns True; the queued add skips a name that is already present when it runs.
        ''' </summary>
        Public Function TryAddChannelName(chName As String) As Boolean
            If FindLogFirstOrDefault(chName) Is Nothing Then
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               If FindLogFirstOrDefault(chName) Is Nothing Then
                                                                   _subscribedLogs.Add(New ChannelLogFileInfo(chName, Me))
                                                               End If
                                                           End Sub)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Method for creating/connecting a log to a channel info object from the log itself, usually for Game and other log types
        ''' </summary>
        ''' <param name="log"></param>
        Public Sub AddAndOpenChannelLog(log As LogFileInfo)
            ' If an entry for the channel already exists (matched ignoring case), the log is
            ' attached to it and opened immediately.
            Dim chInfo = FindLogFirstOrDefault(log.ChannelName)
            If chInfo IsNot Nothing Then
                chInfo.AddLfi(log)
                log.OpenLogFile()
            Else
                ' The entry is built now but only added on the dispatcher. The queued delegate
                ' looks the name up again; if another queued call added that channel meanwhile,
                ' the log goes to that entry and this new one is dropped.
                Dim chanInfo = New ChannelLogFileInfo(log.ChannelName, Me)
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               Dim existing = FindLogFirstOrDefault(log.ChannelName)
                                                               If existing Is Nothing Then
                                                                   chanInfo.AddLfi(log)
                                                                   _subscribedLogs.Add(chanInfo)
                                                               Else
                                                                   existing.AddLfi(log)
                                                               End If
                                                           End Sub)
                ' The file is opened without waiting for the queued add, so reading may begin
                ' before the entry appears in SubscribedLogs.
                log.OpenLogFile()
            End If
        End Sub

        ''' <summary>
        ''' Follows the same lookup-or-queue steps as AddAndOpenChannelLog, but leaves the log file
        ''' closed.
        ''' </summary>
        Public Sub AddChannelLog(log As LogFileInfo)
            Dim chInfo = FindLogFirstOrDefault(log.ChannelName)
            If chInfo IsNot Nothing Then
                chInfo.AddLfi(log)
                Return
            Else
                Dim chanInfo = New ChannelLogFileInfo(log.ChannelName, Me)
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               Dim existing = FindLogFirstOrDefault(log.ChannelName)
                                                               If existing Is Nothing Then
                                                                   chanInfo.AddLfi(log)
                                                                   _subscribedLogs.Add(chanInfo)
                                                               Else
                                                                   existing.AddLfi(log)
                                                               End If
                                                           End Sub)
            End If
        End Sub

        ''' <summary>
        ''' The loop walks the indices from the end. RemoveLog closes each file at once but only
        ''' queues the removal, so the collection does not change while this loop runs.
        ''' </summary>
        Public Sub ClearSubscribedLogs()
            If _subscribedLogs IsNot Nothing Then
                For i = _subscribedLogs.Count - 1 To 0 Step -1
                    RemoveLog(_subscribedLogs(i))
                Next
            End If
        End Sub

        ''' <summary>
        ''' The entry's file is closed immediately, whether or not the channel counts as subscribed.
        ''' The removal from the collection is queued on the dispatcher.
        ''' </summary>
        Public Sub RemoveLog(log As ChannelLogFileInfo)
            If log.Lfi IsNot Nothing Then
                log.Lfi.CloseLogFile()
            End If
            ' The check is by channel name, not by reference: the queued Remove is attempted
            ' whenever some subscribed entry has a matching name.
            If _subscribedLogs IsNot Nothing AndAlso IsSubscribedToChannel(log.ChannelName) Then
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               _subscribedLogs.Remove(log)
                                                           End Sub)
            End If
        End Sub

        ''' <summary>
        ''' Closes the file of every non-Invalid entry but leaves the entries in the collection.
        ''' Invalid entries are skipped.
        ''' </summary>
        Public Sub CloseLogs()
            If _subscribedLogs IsNot Nothing Then
                For Each chLfi In _subscribedLogs
                    If chLfi.State = ChannelLogFileInfoStates.Invalid Then Continue For
                    chLfi.Lfi.CloseLogFile()
                Next
            End If
        End Sub

        ''' <summary>
        ''' With Any, the chat log of every non-Invalid entry is removed. With Channel or GameLog,
        ''' only entries whose Lfi has that type are affected. Any other type, for example Local,
        ''' matches none of the three checks and changes nothing.
        ''' </summary>
        Public Sub CloseAndRemoveLogInfos(Optional type As LogFileTypes = LogFileTypes.Any)
            If _subscribedLogs IsNot Nothing Then
                For Each chLfi In _subscribedLogs
                    If chLfi.State = ChannelLogFileInfoStates.Invalid Then Continue For
                    If type = LogFileTypes.Any Then chLfi.RemoveChatLog() : Continue For
                    If type = LogFileTypes.Channel AndAlso chLfi.Lfi.LogFileType = LogFileTypes.Channel Then chLfi.RemoveChatLog() : Continue For
                    If type = LogFileTypes.GameLog AndAlso chLfi.Lfi.LogFileType = LogFileTypes.GameLog Then chLfi.RemoveChatLog() : Continue For
                Next
            End If
        End Sub

        ''' <summary>
        ''' channelName is ByRef: when it matches through the counter suffix, it is rewritten to the
        ''' stored channel name. Comparisons ignore case. Example: with "Intel" subscribed and the
        ''' argument "Intel [3]", the suffix is " [3]", and "intel [3]" equals "intel" &amp; " [3]",
        ''' so the function returns True and the argument becomes "Intel".
        ''' </summary>
        Public Function IsSubscribedToChannel(ByRef channelName As String) As Boolean
            If SubscribedChannels Is Nothing OrElse String.IsNullOrWhiteSpace(channelName) Then
                Return False
            Else
                For Each subscribedChannel As String In SubscribedChannels
                    If String.IsNullOrWhiteSpace(subscribedChannel) Then
                        Continue For
                    End If
                    If subscribedChannel.ToLowerInvariant = channelName.ToLowerInvariant Then
                        Return True
                    Else
                        ' The pattern matches a space, a bracketed number and optional whitespace
                        ' at the end of the name. The captured suffix is appended to the
                        ' subscribed name for the comparison.
                        Dim regex = New Regex("(?<capCount>\ \[\d+\]\s?$)", RegexOptions.Compiled)
                        Dim match = regex.Match(channelName.ToLowerInvariant)
                        If match.Success Then
                            Dim ch = match.Groups("capCount").Value
                            If channelName.ToLowerInvariant = subscribedChannel.ToLowerInvariant & ch Then
                                channelName = subscribedChannel
                                Return True
                            End If
                        End If
                    End If
                Next
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns the first entry whose ChannelName equals the argument ignoring case. Returns
        ''' Nothing for a blank argument, a missing collection or no match.
        ''' </summary>
        Public Function FindLogFirstOrDefault(ByVal channelName As String) As ChannelLogFileInfo
            If _subscribedLogs Is Nothing OrElse String.IsNullOrWhiteSpace(channelName) Then
                Return Nothing
            Else
                Try
                    For Each chinfo In _subscribedLogs
                        If chinfo IsNot Nothing Then
                            If chinfo.ChannelName.ToLowerInvariant = channelName.ToLowerInvariant Then
                                Return chinfo
                            End If
                        End If
                    Next
                Catch ex As Exception
                    ' If the first scan throws, for example because the collection changed during
                    ' enumeration, the scan runs once more; a second failure returns Nothing.
                    Try
                        For Each chinfo In _subscribedLogs
                            If chinfo IsNot Nothing Then
                                If chinfo.ChannelName.ToLowerInvariant = channelName.ToLowerInvariant Then
                                    Return chinfo
                                End If
                            End If
                        Next
                    Catch ex2 As Exception
                        Return Nothing
                    End Try
                End Try
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Any change re-runs the view's filter and sort. For Add and Remove, only the first item
        ''' of NewItems or OldItems is reported as the new or old value. Other actions only refresh
        ''' the view.
        ''' </summary>
        Private Sub _subscribedLogs_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _subscribedLogs.CollectionChanged
            _validChannelLogsView.Refresh()
            If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
                OnPropertyChanged(Of ChannelLogFileInfo)(Nothing, e.NewItems(0), NameOf(SubscribedLogs))
            ElseIf e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
                OnPropertyChanged(Of ChannelLogFileInfo)(e.OldItems(0), Nothing, NameOf(SubscribedLogs))
            End If
        End Sub

        ''' <summary>
        ''' An entry moving into or out of Invalid changes the filter result, so the view is
        ''' refreshed only when State changes.
        ''' </summary>
        Private Sub _subscribedLogs_ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _subscribedLogs.ItemPropertyChanged
            If e.PropertyName = NameOf(ChannelLogFileInfo.State) Then
                _validChannelLogsView.Refresh()
            End If
        End Sub

#Region "Disposal"

        Public Sub LogOut()
            ' Only the token is cleared. RefreshToken then returns False until a new token is
            ' stored.
            Authorization.AccessToken = Nothing
        End Sub
#End Region

        ''' <summary>
        ''' Returns False when there is no token to refresh, when the response is missing or has a
        ''' blank access token, or on any exception.
        ''' </summary>
        Public Async Function RefreshToken(Optional delay As Long = 0) As Task(Of Boolean)

            If _authorization Is Nothing OrElse _authorization.AccessToken Is Nothing Then Return False
            Try
                Dim client = New Near.Services.SsoClient
                Dim tokenResp As AccessTokenResponse = Await client.CreateAccesTokenFromRefreshTokenRequestAsync(_authorization.AccessToken.RefreshToken)
                If tokenResp Is Nothing Then Return False
                If String.IsNullOrWhiteSpace(tokenResp.AccessToken) Then Return False

                Authorization.AccessToken = tokenResp
                ' The expiry is computed locally from ExpiresIn seconds: a response with 1200 sets
                ' ExpiresOn to 20 minutes after the current local time.
                Authorization.ExpiresOn = DateTime.Now + TimeSpan.FromSeconds(tokenResp.ExpiresIn)
                ' The delay runs after the new token is stored. CInt throws for values outside the
                ' Int32 range, and the Catch then returns False even though the token has already
                ' been replaced.
                Await Task.Delay(CInt(delay))
                Return True

            Catch
                Return False
            End Try

        End Function

    End Class
End Namespace
