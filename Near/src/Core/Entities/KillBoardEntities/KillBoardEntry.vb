' Builds one kill board row from a zKillboard kill record, exposing its fields as bindable
' properties that raise change notifications only when a value actually changes. The base
' constructor fills the kill id, link, date, value and location from the static data tables. The
' KillMail constructor then runs, picks which attacker to show and fills the victim and attacker
' ids and names. The images are fetched separately, afterwards, by
' RetrieveKillBoardEntryImagesAsync, which reads the ids those constructors set, so it has to be
' called after construction. The image fields are not serialized, so a deserialized entry has no
' images until that method runs again.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.EndPoints
Imports System.Threading.Tasks
Imports System.Windows.Media.Imaging
Imports Talmedor.Util
Imports Essence.Core
Imports Essence.Core.Extensions
Imports Essence.Core.Enums
Imports Essence.Tables.Map
Imports Essence.Tables.Inventory
Imports Near.Core.Enums
Imports Near.Data.Settings

Namespace Core.Entities.KillBoardEntities
    ''' <summary>
    ''' Abstract base for a kill board row. Ids are exposed as read-only properties backed by
    ''' protected fields, which derived constructors assign directly. Names, dates and values use
    ''' public setters that notify.
    ''' </summary>
    <Serializable>
    Public MustInherit Class KillBoardEntry
        Inherits NotifyPropertyChangedExtObject
        Implements IComparable(Of KillBoardEntry)

        ''' <summary>
        ''' Assigned only in the base constructor. It builds KillMailLink and breaks ties in
        ''' CompareTo when both kill dates are unset.
        ''' </summary>
        Protected ReadOnly _KillId As Long
        Public ReadOnly Property KillId As Long
            Get
                Return _KillId
            End Get
        End Property

        Private _killMailLink As String
        Public Property KillMailLink As String
            Get
                Return _killMailLink
            End Get
            Set(ByVal value As String)
                ' In Visual Basic, string = treats Nothing and "" as equal, so replacing Nothing
                ' with "" returns early and raises no notification.
                If _killMailLink = value Then Return
                _killMailLink = value
                OnPropertyChanged(NameOf(KillMailLink))
            End Set
        End Property

        ''' <summary>
        ''' Protected and writable so that the KillMail constructor can assign it after MyBase.New.
        ''' It stays 0 when there is no character victim, and then no portraits are fetched.
        ''' </summary>
        Protected _CharacterIdVictim As Long
        Public ReadOnly Property CharacterIdVictim As Long
            Get
                Return _CharacterIdVictim
            End Get
        End Property

        Protected _CharacterNameVictim As String
        Public Property CharacterNameVictim As String
            Get
                Return _CharacterNameVictim
            End Get
            Set(ByVal value As String)
                If _CharacterNameVictim = value Then Return
                _CharacterNameVictim = value
                OnPropertyChanged(NameOf(CharacterNameVictim))
            End Set
        End Property

        Protected _CorporationNameVictim As String
        Public Property CorporationNameVictim As String
            Get
                Return _CorporationNameVictim
            End Get
            Set(ByVal value As String)
                If _CorporationNameVictim = value Then Return
                _CorporationNameVictim = value
                OnPropertyChanged(NameOf(CorporationNameVictim))
            End Set
        End Property

        Protected _CorporationIdVictim As Long
        Public ReadOnly Property CorporationIdVictim As Long
            Get
                Return _CorporationIdVictim
            End Get
        End Property

        Protected _AllianceNameVictim As String
        Public Property AllianceNameVictim As String
            Get
                Return _AllianceNameVictim
            End Get
            Set(ByVal value As String)
                If _AllianceNameVictim = value Then Return
                _AllianceNameVictim = value
                OnPropertyChanged(NameOf(AllianceNameVictim))
            End Set
        End Property

        Protected _AllianceIdVictim As Long
        Public ReadOnly Property AllianceIdVictim As Long
            Get
                Return _AllianceIdVictim
            End Get
        End Property

        ''' <summary>
        ''' Not serialized: after deserialization this is Nothing until the images are retrieved
        ''' again.
        ''' </summary>
        <NonSerialized>
        Protected _PortraitVictim As BitmapImage
        Public Property PortraitVictim As BitmapImage
            Get
                Return _PortraitVictim
            End Get
            Protected Set(ByVal value As BitmapImage)
                ' Compares by reference with Is, so a new BitmapImage with identical content still
                ' raises a notification.
                If _PortraitVictim Is value Then Return
                _PortraitVictim = value
                OnPropertyChanged(NameOf(PortraitVictim))
            End Set
        End Property

        <NonSerialized>
        Protected _CorpLogoVictim As BitmapImage
        Public Property CorporationLogoVictim As BitmapImage
            Get
                Return _CorpLogoVictim
            End Get
            Protected Set(ByVal value As BitmapImage)
                If _CorpLogoVictim Is value Then Return
                _CorpLogoVictim = value
                OnPropertyChanged(NameOf(CorporationLogoVictim))
            End Set
        End Property

        <NonSerialized>
        Protected _AllianceLogoVictim As BitmapImage
        Public Property AllianceLogoVictim As BitmapImage
            Get
                Return _AllianceLogoVictim
            End Get
            Protected Set(ByVal value As BitmapImage)
                If _AllianceLogoVictim Is value Then Return
                _AllianceLogoVictim = value
                OnPropertyChanged(NameOf(AllianceLogoVictim))
            End Set
        End Property

        ''' <summary>
        ''' Filled by KillMail from the attacker it selects. It stays 0 when the kill has no
        ''' attackers.
        ''' </summary>
        Protected _CharacterIdAttacker As Long
        Public ReadOnly Property CharacterIdAttacker As Long
            Get
                Return _CharacterIdAttacker
            End Get
        End Property

        Protected _CharacterNameAttacker As String
        Public Property CharacterNameAttacker As String
            Get
                Return _CharacterNameAttacker
            End Get
            Set(ByVal value As String)
                If _CharacterNameAttacker = value Then Return
                _CharacterNameAttacker = value
                OnPropertyChanged(NameOf(CharacterNameAttacker))
            End Set
        End Property

        Protected _CorporationNameAttacker As String
        Public Property CorporationNameAttacker As String
            Get
                Return _CorporationNameAttacker
            End Get
            Set(ByVal value As String)
                If _CorporationNameAttacker = value Then Return
                _CorporationNameAttacker = value
                OnPropertyChanged(NameOf(CorporationNameAttacker))
            End Set
        End Property

        Protected _CorporationIdAttacker As Long
        Public ReadOnly Property CorporationIdAttacker As Long
            Get
                Return _CorporationIdAttacker
            End Get
        End Property

        Protected _AllianceNameAttacker As String
        Public Property AllianceNameAttacker As String
            Get
                Return _AllianceNameAttacker
            End Get
            Set(ByVal value As String)
                If _AllianceNameAttacker = value Then Return
                _AllianceNameAttacker = value
                OnPropertyChanged(NameOf(AllianceNameAttacker))
            End Set
        End Property

        Protected _AllianceIdAttacker As Long
        Public ReadOnly Property AllianceIdAttacker As Long
            Get
                Return _AllianceIdAttacker
            End Get
        End Property

        <NonSerialized>
        Protected _PortraitAttacker As BitmapImage
        Public Property PortraitAttacker As BitmapImage
            Get
                Return _PortraitAttacker
            End Get
            Protected Set(ByVal value As BitmapImage)
                If _PortraitAttacker Is value Then Return
                _PortraitAttacker = value
                OnPropertyChanged(NameOf(PortraitAttacker))
            End Set
        End Property

        <NonSerialized>
        Protected _CorpLogoAttacker As BitmapImage
        Public Property CorporationLogoAttacker As BitmapImage
            Get
                Return _CorpLogoAttacker
            End Get
            Protected Set(ByVal value As BitmapImage)
                If _CorpLogoAttacker Is value Then Return
                _CorpLogoAttacker = value
                OnPropertyChanged(NameOf(CorporationLogoAttacker))
            End Set
        End Property

        <NonSerialized>
        Protected _AllianceLogoAttacker As BitmapImage
        Public Property AllianceLogoAttacker As BitmapImage
            Get
                Return _AllianceLogoAttacker
            End Get
            Protected Set(ByVal value As BitmapImage)
                If _AllianceLogoAttacker Is value Then Return
                _AllianceLogoAttacker = value
                OnPropertyChanged(NameOf(AllianceLogoAttacker))
            End Set
        End Property

        ''' <summary>
        ''' The default Date (Date.MinValue, the same as Nothing) is treated as unset by CompareTo.
        ''' </summary>
        Protected _KillDate As Date
        Public Property KillDate As Date
            Get
                Return _KillDate
            End Get
            Set(ByVal value As Date)
                If _KillDate = value Then Return
                _KillDate = value
                OnPropertyChanged(NameOf(KillDate))
            End Set
        End Property

        ''' <summary>
        ''' Used both for the ship name lookup in KillMail and for the ship render request. A value
        ''' of 0 is still sent to the render request.
        ''' </summary>
        Protected _ShipTypeIdVictim As Long
        Public ReadOnly Property ShipTypeIdVictim As Long
            Get
                Return _ShipTypeIdVictim
            End Get
        End Property

        ''' <summary>
        ''' Private, so derived classes have to set it through ShipNameVictim, which raises the
        ''' notification.
        ''' </summary>
        Private _shipNameVictim As String
        Public Property ShipNameVictim As String
            Get
                Return _shipNameVictim
            End Get
            Set(ByVal value As String)
                If _shipNameVictim = value Then Return
                _shipNameVictim = value
                OnPropertyChanged(NameOf(ShipNameVictim))
            End Set
        End Property

        <NonSerialized>
        Protected _ShipVictimImage As BitmapImage
        Public Property ShipVictimImage As BitmapImage
            Get
                Return _ShipVictimImage
            End Get
            Protected Set(ByVal value As BitmapImage)
                If _ShipVictimImage Is value Then Return
                _ShipVictimImage = value
                OnPropertyChanged(NameOf(ShipVictimImage))
            End Set
        End Property

        Protected _ShipTypeIdAttacker As Long
        Public ReadOnly Property ShipTypeIdAttacker As Long
            Get
                Return _ShipTypeIdAttacker
            End Get
        End Property

        Private _shipNameAttacker As String
        Public Property ShipNameAttacker As String
            Get
                Return _shipNameAttacker
            End Get
            Set(ByVal value As String)
                If _shipNameAttacker = value Then Return
                _shipNameAttacker = value
                OnPropertyChanged(NameOf(ShipNameAttacker))
            End Set
        End Property

        <NonSerialized>
        Protected _ShipAttackerImage As BitmapImage
        Public Property ShipAttackerImage As BitmapImage
            Get
                Return _ShipAttackerImage
            End Get
            Protected Set(ByVal value As BitmapImage)
                If _ShipAttackerImage Is value Then Return
                _ShipAttackerImage = value
                OnPropertyChanged(NameOf(ShipAttackerImage))
            End Set
        End Property

        ''' <summary>
        ''' Copied from the zKillboard value field of the kill in the constructor.
        ''' </summary>
        Protected _TotalValue As Decimal
        Public Property TotalValue As Decimal
            Get
                Return _TotalValue
            End Get
            Set(ByVal value As Decimal)
                If _TotalValue = value Then Return
                _TotalValue = value
                OnPropertyChanged(NameOf(TotalValue))
            End Set
        End Property

        ''' <summary>
        ''' A value of 0 means no moon. The constructor then resolves the location from
        ''' SolarSystemId instead.
        ''' </summary>
        Protected _MoonId As Long
        Public ReadOnly Property MoonId As Long
            Get
                Return _MoonId
            End Get
        End Property

        Protected _SolarSystemId As Long
        Public ReadOnly Property SolarSystemId As Long
            Get
                Return _SolarSystemId
            End Get
        End Property

        Private _solarSystemName As String
        Public Property SolarSystemName As String
            Get
                Return _solarSystemName
            End Get
            Set(ByVal value As String)
                If _solarSystemName = value Then Return
                _solarSystemName = value
                OnPropertyChanged(NameOf(SolarSystemName))
            End Set
        End Property

        Private _regionName As String
        Public Property RegionName As String
            Get
                Return _regionName
            End Get
            Set(ByVal value As String)
                If _regionName = value Then Return
                _regionName = value
                OnPropertyChanged(NameOf(RegionName))
            End Set
        End Property

        Private _location As String
        Public Property Location As String
            Get
                Return _location
            End Get
            Set(ByVal value As String)
                If _location = value Then Return
                _location = value
                OnPropertyChanged(NameOf(Location))
            End Set
        End Property

        ''' <summary>
        ''' Holds the solar system security rounded to two decimals by Math.Round, for example 0.456
        ''' becomes 0.46.
        ''' </summary>
        Private _securityStatus As Double
        Public Property SecurityStatus As Double
            Get
                Return _securityStatus
            End Get
            Set(ByVal value As Double)
                If _securityStatus = value Then Return
                _securityStatus = value
                OnPropertyChanged(NameOf(SecurityStatus))
            End Set
        End Property


        ''' <summary>
        ''' Sorts newest first: a later KillDate returns -1, so it comes before an older one. When
        ''' both dates are unset (Nothing, i.e. Date.MinValue), the order falls back to ascending
        ''' KillId. Equal dates return 0, so entries with the same date keep no defined order under
        ''' an unstable sort.
        ''' </summary>
        Public Function CompareTo(ByVal other As KillBoardEntry) As Integer Implements IComparable(Of KillBoardEntry).CompareTo
            If _KillDate = Nothing AndAlso other._KillDate = Nothing Then
                Return _KillId.CompareTo(other._KillId)
            ElseIf _KillDate > other._KillDate Then
                Return -1
            ElseIf _KillDate < other._KillDate Then
                Return 1
            Else
                Return 0
            End If
        End Function


        ''' <summary>
        ''' Sets only kill-level fields. The victim and attacker fields keep their defaults (0 or
        ''' Nothing) until a derived constructor fills them after this call returns. Notifications
        ''' raised here fire before any listener can subscribe.
        ''' </summary>
        Public Sub New(zKill As Global.Services.zKillBoard.DataEntities.ZkbKill, dataCore As DataCore)
            _KillId = zKill.KillId
            ' The link is the zKillboard kill URL with the kill id as its last path segment and a
            ' trailing slash.
            Me.KillMailLink = $"https://zkillboard.com/kill/{_KillId}/"
            Me.KillDate = zKill.KillTime

            _MoonId = zKill.MoonId
            _SolarSystemId = zKill.SolarSystemId
            Me.TotalValue = zKill.Zkb.TotalValue

            'SOLARSYSTEM
            If _MoonId <> Nothing Then
                ' Moon branch: the moon's own name becomes Location, and its solar system and
                ' region supply the other fields.
                Dim celestial As Celestial = Nothing
                ' If the moon is not found, Location, SolarSystemName and RegionName stay Nothing
                ' and SecurityStatus stays 0. This branch makes no lookup by SolarSystemId.
                If dataCore.Browser.TryFind(DataTables.Moons, _MoonId, celestial) Then
                    If celestial IsNot Nothing Then
                        Me.SecurityStatus = Math.Round(celestial.SolarSystem.Security, 2)
                        Me.Location = celestial.Name
                        Me.SolarSystemName = celestial.SolarSystem.Name
                        Me.RegionName = celestial.Region.Name
                        Exit Sub
                    End If
                End If
            Else
                ' No moon: the system's name fills both Location and SolarSystemName.
                Dim system As SolarSystem = Nothing
                If dataCore.Browser.TryFind(DataTables.SolarSystems, _SolarSystemId, system) Then
                    If system IsNot Nothing Then
                        Me.SecurityStatus = Math.Round(system.Security, 2)
                        Me.Location = system.Name
                        Me.SolarSystemName = system.Name
                        Me.RegionName = system.Region.Name
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Task.Run unwraps the inner Task(Of Boolean), so callers await the whole retrieval.
        ''' Because it runs on a thread pool thread with no synchronization context, the image
        ''' properties raise PropertyChanged off the calling thread.
        ''' </summary>
        Public Function RetrieveKillBoardEntryImagesAsync() As Task(Of Boolean)
            Return Task.Run(Function() RetrieveKillBoardEntryImages())
        End Function

        ''' <summary>
        ''' Requests run one after another, each awaited before the next. When it completes it
        ''' returns True whatever the error counts are. If a request throws, the task faults and the
        ''' images after it stay unset.
        ''' </summary>
        Private Async Function RetrieveKillBoardEntryImages() As Task(Of Boolean)
            Dim images As New ImageEndPoint()

            'CHARACTER
            If _CharacterIdVictim <> Nothing Then 'A PERSON WAS THE VICTIM
                ' The attacker portrait request sits inside the victim check. When the victim has
                ' no character id, neither portrait is requested.
                Dim imageResponseVictim = Await images.GetCharacterPortraitResponseAsync(Me._CharacterIdVictim, CharacterPortraitSizes.S256, False, "/Images")
                Dim errorCount = imageResponseVictim.Errors.Count
                PortraitVictim = imageResponseVictim.ResponseData
                If _CharacterIdAttacker <> Nothing Then 'A PERSON WAS THE ATTACKER
                    Dim imageResponseAttacker = Await images.GetCharacterPortraitResponseAsync(Me._CharacterIdAttacker, CharacterPortraitSizes.S256, False, "/Images")
                    Dim errorCountAttacker = imageResponseAttacker.Errors.Count
                    PortraitAttacker = imageResponseAttacker.ResponseData
                End If
            End If

            'CORPORATION
            Dim imageResponseCorporationVictim = Await images.GetCorporationLogoResponseAsync(Me._CorporationIdVictim, CorporationLogoSizes.S256, False, "/Images")
            Dim errorCount1 = imageResponseCorporationVictim.Errors.Count
            ' ResponseData is assigned whatever the error count, so it may replace an earlier
            ' image with whatever a failed response carries. Corporation logos are requested
            ' without an id check, so an id of 0 is still sent.
            CorporationLogoVictim = imageResponseCorporationVictim.ResponseData

            Dim imageResponseCorporationAttacker = Await images.GetCorporationLogoResponseAsync(Me._CorporationIdAttacker, CorporationLogoSizes.S256, False, "/Images")
            Dim errorCount2 = imageResponseCorporationAttacker.Errors.Count
            CorporationLogoAttacker = imageResponseCorporationAttacker.ResponseData

            'ALLIANCE
            If _AllianceIdVictim <> Nothing Then
                ' Alliance logos are fetched only for a nonzero alliance id, at size 128, while
                ' portraits and corporation logos use size 256.
                Dim imageResponseAllianceVictim = Await images.GetAllianceLogoResponseAsync(Me._AllianceIdVictim, AllianceLogoSizes.S128, False, "/Images")
                Dim errorCount = imageResponseAllianceVictim.Errors.Count
                AllianceLogoVictim = imageResponseAllianceVictim.ResponseData
            End If

            If _AllianceIdAttacker <> Nothing Then
                Dim imageResponseAllianceAttacker = Await images.GetAllianceLogoResponseAsync(Me._AllianceIdAttacker, AllianceLogoSizes.S128, False, "/Images")
                Dim errorCount = imageResponseAllianceAttacker.Errors.Count
                AllianceLogoAttacker = imageResponseAllianceAttacker.ResponseData
            End If

            'SHIPS
            Dim renderResponseVictim = Await images.GetRenderResponseAsync(Me._ShipTypeIdVictim, RenderSizes.S64, False, "/Images")
            Dim errorCount3 = renderResponseVictim.Errors.Count
            ' Ship renders are requested at size 64 for each ship type id, including 0.
            ShipVictimImage = renderResponseVictim.ResponseData

            Dim renderResponseAttacker = Await images.GetRenderResponseAsync(Me._ShipTypeIdAttacker, RenderSizes.S64, False, "/Images")
            Dim errorCount4 = renderResponseAttacker.Errors.Count
            ShipAttackerImage = renderResponseAttacker.ResponseData

            Return True
        End Function

    End Class

    ''' <summary>
    ''' Concrete kill board entry. Its constructor decides which attacker represents the kill and
    ''' copies the victim details.
    ''' </summary>
    <Serializable>
    Public Class KillMail
        Inherits KillBoardEntry
        Implements IComparable(Of KillMail)

        ''' <summary>
        ''' Same ordering as the base CompareTo. Comparer(Of KillMail).Default uses this
        ''' IComparable(Of KillMail) overload when a List(Of KillMail) is sorted.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal other As KillMail) As Integer Implements IComparable(Of KillMail).CompareTo
            If _KillDate = Nothing AndAlso other._KillDate = Nothing Then
                Return _KillId.CompareTo(other._KillId)
            ElseIf _KillDate > other._KillDate Then
                Return -1
            ElseIf _KillDate < other._KillDate Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' killBoardOwnerId chooses which attacker is shown. It is compared to each attacker's
        ''' CharacterId.
        ''' </summary>
        Public Sub New(zKill As Global.Services.zKillBoard.DataEntities.ZkbKill, dataCore As DataCore, killBoardOwnerId As Long)
            MyBase.New(zKill, dataCore)

            Dim shownAttacker As Global.Services.zKillBoard.DataEntities.ZkbAttacker = Nothing
            ' The loop does not stop at the first match, so the last matching attacker wins. For
            ' example, with attackers A(5), B(7), C(5) and owner 5, C is shown.
            For Each killer In zKill.Attackers
                If killer.CharacterId = killBoardOwnerId Then
                    shownAttacker = killer
                End If
            Next
            ' With no match, the first attacker is used. With an empty list, shownAttacker stays
            ' Nothing.
            If shownAttacker Is Nothing AndAlso zKill.Attackers.Count > 0 Then shownAttacker = zKill.Attackers(0)

            ' The victim assignments sit inside this block too, so a kill with no attackers leaves
            ' every victim and attacker id at 0 and every name as Nothing.
            If Not shownAttacker Is Nothing Then
                _ShipTypeIdAttacker = shownAttacker.ShipTypeId
                _CharacterIdAttacker = shownAttacker.CharacterId
                CharacterNameAttacker = shownAttacker.CharacterName
                _AllianceIdAttacker = shownAttacker.AllianceId
                AllianceNameAttacker = shownAttacker.AllianceName
                _CorporationIdAttacker = shownAttacker.CorporationId
                CorporationNameAttacker = shownAttacker.CorporationName

                ' The victim always comes from zKill.Victim, whichever attacker was selected.
                _ShipTypeIdVictim = zKill.Victim.ShipTypeId
                _CharacterIdVictim = zKill.Victim.CharacterId
                CharacterNameVictim = zKill.Victim.CharacterName
                _AllianceIdVictim = zKill.Victim.AllianceId
                AllianceNameVictim = zKill.Victim.AllianceName
                _CorporationIdVictim = zKill.Victim.CorporationId
                CorporationNameVictim = zKill.Victim.CorporationName

                Dim productType As ProductType = Nothing

                ' Ship names come from the product type table. If the lookup fails, ShipNameVictim
                ' stays Nothing.
                If dataCore.Browser.TryFind(DataTables.ProductTypes, Me._ShipTypeIdVictim, productType) Then
                    If productType IsNot Nothing Then
                        ShipNameVictim = productType.Name
                    End If
                End If
                ' productType is reused here. It only matters when this TryFind succeeds, which
                ' replaces its value.
                If dataCore.Browser.TryFind(DataTables.ProductTypes, Me._ShipTypeIdAttacker, productType) Then
                    If productType IsNot Nothing Then
                        ' A product type named "#System" is shown as "Unknown" for the attacker
                        ' only. The victim ship name gets no such replacement.
                        If Not productType.Name = "#System" Then ShipNameAttacker = productType.Name Else ShipNameAttacker = "Unknown"
                    End If
                End If
            End If
        End Sub


    End Class

End Namespace
