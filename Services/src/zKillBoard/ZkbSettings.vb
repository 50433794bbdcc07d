' Collects killboard query filters and turns them into the request address. A caller sets the
' properties it needs and then calls CreateUri. CreateUri checks the id lists and the format
' first, then appends one path segment for each filter that is set, in a fixed order, onto the
' shared BaseUrl. Zero, empty or unset values add nothing, and the result always ends with a
' slash.
Namespace zKillBoard
    ''' <summary>
    ''' Instances hold no connection; CreateUri only reads the fields, so one instance can be reused
    ''' after changing its properties.
    ''' </summary>
    Public Class ZkbSettings
        ''' <summary>
        ''' Every segment CreateUri appends starts with "/", so a trailing slash here would double
        ''' it.
        ''' </summary>
        Private Const _zKillBoardBaseUrl As String = "https://zkillboard.com/api"

        ''' <summary>
        ''' Base address of the killboard API, the real one unless a run points it elsewhere. Like
        ''' the constant, it must not end with a slash.
        ''' </summary>
        Public Shared Property BaseUrl As String = _zKillBoardBaseUrl

        ''' <summary>
        ''' Each id list starts empty. An empty list adds no segment, and more than 10 entries makes
        ''' CreateUri throw. CreateUri reads Count on every list, so none may be set to Nothing.
        ''' </summary>
        Private _characterIds As New List(Of Long)

        Private _corporationIds As New List(Of Long)

        Private _allianceIds As New List(Of Long)

        Private _factionIds As New List(Of Long)

        Private _shiptypeIds As New List(Of Long)

        Private _groupIds As New List(Of Long)

        Private _solarsystemIds As New List(Of Long)

        Private _regionIds As New List(Of Long)

        ''' <summary>
        ''' Only values above zero are emitted, so zero or a negative id leaves the location out.
        ''' </summary>
        Private _locationId As Long

        ''' <summary>
        ''' Default and Descending share the value 2, so only Ascending (1) changes the address.
        ''' </summary>
        Private _order As Enums.ZkbOrderModifiers = Enums.ZkbOrderModifiers.Default

        Private _informationModification As Enums.ZkbInformationModifiers = Enums.ZkbInformationModifiers.None

        ''' <summary>
        ''' Both is 3, which is Kills Or Losses. The other bits (WSpace, Solo) can be combined with
        ''' it.
        ''' </summary>
        Private _fetchType As Enums.ZkbFetchTypeModifiers = Enums.ZkbFetchTypeModifiers.Both

        ''' <summary>
        ''' Default and Json share the value 1; CreateUri rejects anything else.
        ''' </summary>
        Private _format As Enums.ZkbFormatModifiers = Enums.ZkbFormatModifiers.Default

        ''' <summary>
        ''' Limit and page are exclusive in the address: a non-zero limit hides the page.
        ''' </summary>
        Private _limit As Integer

        Private _page As Integer

        ''' <summary>
        ''' Times are cut down to the hour when written, so minutes and seconds are ignored.
        ''' </summary>
        Private _startTime As Nullable(Of DateTime)

        Private _endTime As Nullable(Of DateTime)

        ''' <summary>
        ''' Year, month and week are each emitted only when non-zero, independently of each other
        ''' and of the start and end times.
        ''' </summary>
        Private _year As Integer

        Private _month As Integer

        Private _week As Integer

        Private _beforeKillId As Long

        Private _afterKillId As Long

        Private _pastSeconds As Integer

        Private _killId As Long

        ''' <summary>
        ''' The getter hands out the internal list, so callers may Add to it directly. The setter
        ''' keeps the caller's list itself, so later changes to that list show up in the next
        ''' CreateUri.
        ''' </summary>
        Public Property CharacterIds As IList(Of Long)
            Get
                Return _characterIds
            End Get
            Set(value As IList(Of Long))
                _characterIds = value
            End Set
        End Property

        Public Property CorporationIds As IList(Of Long)
            Get
                Return _corporationIds
            End Get
            Set(value As IList(Of Long))
                _corporationIds = value
            End Set
        End Property

        Public Property AllianceIds As IList(Of Long)
            Get
                Return _allianceIds
            End Get
            Set(value As IList(Of Long))
                _allianceIds = value
            End Set
        End Property

        Public Property FactionIds As IList(Of Long)
            Get
                Return _factionIds
            End Get
            Set(value As IList(Of Long))
                _factionIds = value
            End Set
        End Property

        Public Property ShiptypeIds As IList(Of Long)
            Get
                Return _shiptypeIds
            End Get
            Set(value As IList(Of Long))
                _shiptypeIds = value
            End Set
        End Property

        Public Property GroupIds As IList(Of Long)
            Get
                Return _groupIds
            End Get
            Set(value As IList(Of Long))
                _groupIds = value
            End Set
        End Property

        Public Property SolarsystemIds As IList(Of Long)
            Get
                Return _solarsystemIds
            End Get
            Set(value As IList(Of Long))
                _solarsystemIds = value
            End Set
        End Property

        Public Property RegionIds As IList(Of Long)
            Get
                Return _regionIds
            End Get
            Set(value As IList(Of Long))
                _regionIds = value
            End Set
        End Property

        Public Property LocationId As Long
            Get
                Return _locationId
            End Get
            Set(value As Long)
                _locationId = value
            End Set
        End Property

        ''' <summary>
        ''' Only Ascending has an effect; Descending equals Default and adds no segment.
        ''' </summary>
        Public Property Order As Enums.ZkbOrderModifiers
            Get
                Return _order
            End Get
            Set(value As Enums.ZkbOrderModifiers)
                _order = value
            End Set
        End Property

        Public Property InformationModification As Enums.ZkbInformationModifiers
            Get
                Return _informationModification
            End Get
            Set(value As Enums.ZkbInformationModifiers)
                _informationModification = value
            End Set
        End Property

        ''' <summary>
        ''' Kills alone gives "/kills", Losses alone gives "/losses", and Both adds neither.
        ''' </summary>
        Public Property FetchType As Enums.ZkbFetchTypeModifiers
            Get
                Return _fetchType
            End Get
            Set(value As Enums.ZkbFetchTypeModifiers)
                _fetchType = value
            End Set
        End Property

        Public Property Format As Enums.ZkbFormatModifiers
            Get
                Return _format
            End Get
            Set(value As Enums.ZkbFormatModifiers)
                _format = value
            End Set
        End Property

        ''' <summary>
        ''' When both Limit and Page are non-zero, only "/limit/" is written.
        ''' </summary>
        Public Property Limit As Integer
            Get
                Return _limit
            End Get
            Set(value As Integer)
                _limit = value
            End Set
        End Property

        Public Property Page As Integer
            Get
                Return _page
            End Get
            Set(value As Integer)
                _page = value
            End Set
        End Property

        Public Property StartTime As Nullable(Of DateTime)
            Get
                Return _startTime
            End Get
            Set(value As Nullable(Of DateTime))
                _startTime = value
            End Set
        End Property

        Public Property EndTime As Nullable(Of DateTime)
            Get
                Return _endTime
            End Get
            Set(value As Nullable(Of DateTime))
                _endTime = value
            End Set
        End Property

        Public Property Year As Integer
            Get
                Return _year
            End Get
            Set(value As Integer)
                _year = value
            End Set
        End Property

        Public Property Month As Integer
            Get
                Return _month
            End Get
            Set(value As Integer)
                _month = value
            End Set
        End Property

        Public Property Week As Integer
            Get
                Return _week
            End Get
            Set(value As Integer)
                _week = value
            End Set
        End Property

        Public Property BeforeKillId As Long
            Get
                Return _beforeKillId
            End Get
            Set(value As Long)
                _beforeKillId = value
            End Set
        End Property

        Public Property AfterKillId As Long
            Get
                Return _afterKillId
            End Get
            Set(value As Long)
                _afterKillId = value
            End Set
        End Property

        Public Property PastSeconds As Integer
            Get
                Return _pastSeconds
            End Get
            Set(value As Integer)
                _pastSeconds = value
            End Set
        End Property

        Public Property KillId As Long
            Get
                Return _killId
            End Get
            Set(value As Long)
                _killId = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the address from BaseUrl as it is at call time, so changing the shared BaseUrl
        ''' affects every later call on any instance.
        ''' </summary>
        Public Function CreateUri() As Uri
            Dim url As String = BaseUrl

            ' All eight lists are checked before anything is appended, so 11 ids in any one list
            ' fail the whole call.
            If _characterIds.Count > 10 OrElse _corporationIds.Count > 10 OrElse _allianceIds.Count > 10 OrElse _factionIds.Count > 10 OrElse
                _shiptypeIds.Count > 10 OrElse _groupIds.Count > 10 OrElse _solarsystemIds.Count > 10 OrElse _regionIds.Count > 10 Then

                Throw New Exception("Id lists cannot contain more than 10 elements per query.")
            End If

            ' String.Join over the Long list gives comma-separated ids, e.g. 123 and 456 become
            ' "/characterID/123,456".
            If _characterIds.Count <> 0 Then
                url &= "/characterID/" & String.Join(",", _characterIds)
            End If

            If _corporationIds.Count <> 0 Then
                url &= "/corporationID/" & String.Join(",", _corporationIds)
            End If

            If _allianceIds.Count <> 0 Then
                url &= "/allianceID/" & String.Join(",", _allianceIds)
            End If

            If _factionIds.Count <> 0 Then
                url &= "/factionID/" & String.Join(",", _factionIds)
            End If

            If _shiptypeIds.Count <> 0 Then
                url &= "/shipTypeID/" & String.Join(",", _shiptypeIds)
            End If

            If _groupIds.Count <> 0 Then
                url &= "/groupID/" & String.Join(",", _groupIds)
            End If

            If _solarsystemIds.Count <> 0 Then
                url &= "/solarSystemID/" & String.Join(",", _solarsystemIds)
            End If

            If _regionIds.Count <> 0 Then
                url &= "/regionID/" & String.Join(",", _regionIds)
            End If

            If _locationId > 0 Then
                url &= String.Format("/locationID/{0}", _locationId)
            End If

            ' Ascending (1) differs from Default (2) and yields "/orderDirection/asc"; Descending
            ' (2) adds nothing.
            If _order <> Enums.ZkbOrderModifiers.Default Then
                url &= "/orderDirection/asc"
            End If

            ' Flags are written in a fixed order whatever their combination, e.g. NoItems Or
            ' ApiOnly (5) gives "/no-items/api-only".
            If _informationModification <> Enums.ZkbInformationModifiers.None Then
                If _informationModification.HasFlag(Enums.ZkbInformationModifiers.NoItems) Then
                    url &= "/no-items"
                End If

                If _informationModification.HasFlag(Enums.ZkbInformationModifiers.NoAttackers) Then
                    url &= "/no-attackers"
                End If

                If _informationModification.HasFlag(Enums.ZkbInformationModifiers.ApiOnly) Then
                    url &= "/api-only"
                End If
            End If

            ' This check runs after earlier segments are built but before any are returned, so an
            ' Xml request yields only the exception.
            If _format <> Enums.ZkbFormatModifiers.Default Then
                Throw New NotImplementedException("Only the json format is currently implemented.")
            End If

            ' HasFlag(Both) is true only when bits 1 and 2 are both set. Kills Or Solo (9) gives
            ' "/kills/solo". Solo alone (8) gives only "/solo", with neither kills nor losses.
            If Not _fetchType.HasFlag(Enums.ZkbFetchTypeModifiers.Both) Then
                If _fetchType.HasFlag(Enums.ZkbFetchTypeModifiers.Kills) Then
                    url &= "/kills"
                End If

                If _fetchType.HasFlag(Enums.ZkbFetchTypeModifiers.Losses) Then
                    url &= "/losses"
                End If
            End If

            ' Solo is always written before w-space, so Both Or Solo Or WSpace (15) gives
            ' "/solo/w-space".
            If _fetchType.HasFlag(Enums.ZkbFetchTypeModifiers.Solo) Then
                url &= "/solo"
            End If

            If _fetchType.HasFlag(Enums.ZkbFetchTypeModifiers.WSpace) Then
                url &= "/w-space"
            End If

            ' With Limit 50 and Page 2 the result is "/limit/50"; the page is used only when the
            ' limit is 0.
            If _limit <> 0 Then
                url &= "/limit/" & _limit
            ElseIf _page <> 0 Then
                url &= "/page/" & _page
            End If

            If _beforeKillId <> 0 Then
                url &= "/beforeKillID/" & _beforeKillId
            End If

            If _afterKillId <> 0 Then
                url &= "/afterKillID/" & _afterKillId
            End If

            If _pastSeconds <> 0 Then
                url &= "/pastSeconds/" & _pastSeconds
            End If

            If _killId <> 0 Then
                url &= "/killID/" & _killId
            End If

            ' The format writes the hour followed by a literal "00", so a time of 14:37 becomes
            ' hour 14 with minutes 00.
            If _startTime.HasValue Then
                url &= "/startTime/" & _startTime.Value.ToString("yyyyMMddHH00")
            End If

            If _endTime.HasValue Then
                url &= "/endTime/" & _endTime.Value.ToString("yyyyMMddHH00")
            End If

            If _year <> 0 Then
                url &= "/year/" & _year
            End If

            If _month <> 0 Then
                url &= "/month/" & _month
            End If

            If _week <> 0 Then
                url &= "/week/" & _week
            End If

            ' With no filters set the address is BaseUrl plus a single slash.
            If Not url.EndsWith("/") Then
                url &= "/"
            End If

            ' Uri's constructor throws if BaseUrl has been set to something that is not an
            ' absolute address.
            Return New Uri(url)
        End Function
    End Class
End Namespace
