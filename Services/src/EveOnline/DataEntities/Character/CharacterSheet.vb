' Models a full character sheet: identity, corporation, alliance and faction, ancestry, balance,
' attributes, jump and respec timers, home station, and the rowsets of skills, titles, roles,
' implants and jump clones. Parse first reads single values from descendant elements and shifts
' every date onto the local clock using the reply's currentTime. It then selects each named rowset
' in turn and parses its rows into typed lists. Finally it attaches each jump-clone implant row to
' the clone with the same id, so JumpClones arrives already carrying its implants.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums
Imports Services.EveOnline.DataEntities.Character.CharacterSubClasses

Namespace EveOnline.DataEntities.Character
<Serializable>
Public Class CharacterSheet
    Inherits DataEntity

#Region "Properties"
    ''' <summary>
    ''' Character, corporation and alliance ids are Long, unlike the Integer ids in ApiCharacter, so
    ''' larger ids fit here.
    ''' </summary>
    Private _characterName As String
    Private _characterId As Long

    Private _corporationName As String
    Private _corporationId As Long

    ''' <summary>
    ''' Alliance and faction fields stay at Nothing or 0 when the sheet omits them, since Parse
    ''' assigns them only when the element exists.
    ''' </summary>
    Private _allianceName As String
    Private _allianceId As Long

    Private _factionName As String
    Private _factionId As Integer

    Private _freeSkillPoints As Integer
    ''' <summary>
    ''' Balance is Decimal, so amounts keep exact cents without binary rounding.
    ''' </summary>
    Private _balance As Decimal
    Private _gender As String
    Private _ancestry As String
    Private _bloodLine As String
    Private _race As String
    ''' <summary>
    ''' Each DateTime field is stored already shifted to the local clock by Parse, not as the raw
    ''' value in the reply.
    ''' </summary>
    Private _dob As DateTime

    ''' <summary>
    ''' The lists start empty, so the read-only properties return an empty list rather than Nothing
    ''' before Parse runs; Parse replaces each one with a freshly parsed list.
    ''' </summary>
    Private _learnedSkills As New List(Of LearnedSkill)
    Private _titles As New List(Of Title)
    Private _corporationRoles As New List(Of Role)
    Private _corporationRolesAtHq As New List(Of Role)
    Private _corporationRolesAtBase As New List(Of Role)
    Private _corporationRolesAtOther As New List(Of Role)
    Private _intelligence As Integer
    Private _memory As Integer
    Private _charisma As Integer
    Private _perception As Integer
    Private _willpower As Integer
    Private _jumpActivation As DateTime
    Private _jumpFatigue As DateTime
    Private _jumpLastUpdate As DateTime
    Private _cloneJumpDate As DateTime
    Private _lastRespecDate As DateTime
    Private _lastTimedRespec As DateTime
    Private _freeRespecs As Integer
    Private _homeStationId As Integer
    Private _remoteStationDate As DateTime
    Private _implants As New List(Of Implant)
    Private _jumpClones As New List(Of JumpClone)

    Public ReadOnly Property CharacterName As String
        Get
            Return _characterName
        End Get
    End Property
    Public ReadOnly Property CharacterId As Long
        Get
            Return _characterId
        End Get
    End Property
    Public ReadOnly Property CorporationName As String
        Get
            Return _corporationName
        End Get
    End Property
    Public ReadOnly Property CorporationId As Long
        Get
            Return _corporationId
        End Get
    End Property
    Public ReadOnly Property AllianceName As String
        Get
            Return _allianceName
        End Get
    End Property
    Public ReadOnly Property AllianceId As Long
        Get
            Return _allianceId
        End Get
    End Property
    Public ReadOnly Property FactionName As String
        Get
            Return _factionName
        End Get
    End Property
    Public ReadOnly Property FactionId As Integer
        Get
            Return _factionId
        End Get
    End Property
    Public ReadOnly Property FreeSkillPoints As Integer
        Get
            Return _freeSkillPoints
        End Get
    End Property
    Public ReadOnly Property Balance As Decimal
        Get
            Return _balance
        End Get
    End Property
    Public ReadOnly Property Gender As String
        Get
            Return _gender
        End Get
    End Property
    Public ReadOnly Property Ancestry As String
        Get
            Return _ancestry
        End Get
    End Property
    Public ReadOnly Property BloodLine As String
        Get
            Return _bloodLine
        End Get
    End Property
    Public ReadOnly Property Race As String
        Get
            Return _race
        End Get
    End Property
    ''' <summary>
    ''' Returns the DateTime as text through implicit conversion, so callers get a formatted date
    ''' string rather than a DateTime they can compare.
    ''' </summary>
    Public ReadOnly Property DoB As String
        Get
            Return _dob
        End Get
    End Property
    ''' <summary>
    ''' Exposes the internal list under a read-only interface; the instance returned is the same
    ''' list Parse stored.
    ''' </summary>
    Public ReadOnly Property LearnedSkills As IReadOnlyList(Of LearnedSkill)
        Get
            Return _learnedSkills
        End Get
    End Property
    Public ReadOnly Property Titles As IReadOnlyList(Of Title)
        Get
            Return _titles
        End Get
    End Property
    Public ReadOnly Property CorporationRoles As IReadOnlyList(Of Role)
        Get
            Return _corporationRoles
        End Get
    End Property
    Public ReadOnly Property CorporationRolesAtHq As IReadOnlyList(Of Role)
        Get
            Return _corporationRolesAtHq
        End Get
    End Property
    Public ReadOnly Property CorporationRolesAtBase As IReadOnlyList(Of Role)
        Get
            Return _corporationRolesAtBase
        End Get
    End Property
    Public ReadOnly Property CorporationRolesAtOther As IReadOnlyList(Of Role)
        Get
            Return _corporationRolesAtOther
        End Get
    End Property
    Public ReadOnly Property Intelligence As Integer
        Get
            Return _intelligence
        End Get
    End Property
    Public ReadOnly Property Memory As Integer
        Get
            Return _memory
        End Get
    End Property
    Public ReadOnly Property Charisma As Integer
        Get
            Return _charisma
        End Get
    End Property
    Public ReadOnly Property Perception As Integer
        Get
            Return _perception
        End Get
    End Property
    Public ReadOnly Property Willpower As Integer
        Get
            Return _willpower
        End Get
    End Property
    ''' <summary>
    ''' Like DoB, the timer and respec dates are converted to text on every read, and the shifted
    ''' DateTime is available only inside the class.
    ''' </summary>
    Public ReadOnly Property JumpActivation As String
        Get
            Return _jumpActivation
        End Get
    End Property
    Public ReadOnly Property JumpFatigue As String
        Get
            Return _jumpFatigue
        End Get
    End Property
    Public ReadOnly Property JumpLastUpdate As String
        Get
            Return _jumpLastUpdate
        End Get
    End Property
    Public ReadOnly Property CloneJumpDate As String
        Get
            Return _cloneJumpDate
        End Get
    End Property
    Public ReadOnly Property LastRespecDate As String
        Get
            Return _lastRespecDate
        End Get
    End Property
    Public ReadOnly Property LastTimedRespec As String
        Get
            Return _lastTimedRespec
        End Get
    End Property
    Public ReadOnly Property FreeRespecs As Integer
        Get
            Return _freeRespecs
        End Get
    End Property
    Public ReadOnly Property HomeStationId As Integer
        Get
            Return _homeStationId
        End Get
    End Property
    Public ReadOnly Property RemoteStationDate As String
        Get
            Return _remoteStationDate
        End Get
    End Property
    Public ReadOnly Property Implants As IReadOnlyList(Of Implant)
        Get
            Return _implants
        End Get
    End Property
    Public ReadOnly Property JumpClones As IReadOnlyList(Of JumpClone)
        Get
            Return _jumpClones
        End Get
    End Property
#End Region

#Region "Ctors"
    Sub New()
        MyBase.New(DataEntityTypes.CharacterSheet)
    End Sub
    Sub New(xmlData As String)
        MyBase.New(DataEntityTypes.CharacterSheet)
        Parse(xmlData)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Values are read as descendant elements anywhere under the current node, unlike ApiCharacter,
    ''' which reads attributes of one node.
    ''' </summary>
    Friend Overrides Sub Parse(xmlHelper As XmlHelper)
        'name is usually an attribute, and will depend on the response source, stats sheet is characterName though
        If xmlHelper.Contains("characterName", XmlEntities.DescendantElement) Then
            _characterName = xmlHelper.ParseToValue(Of String)("characterName", XmlEntities.DescendantElement)
        Else
            ' Reached only when no characterName descendant exists, so a sheet with both elements
            ' uses characterName.
            _characterName = xmlHelper.ParseToValue(Of String)("name", XmlEntities.DescendantElement)
        End If
        ' Ids are read as Long to match the field types, while the faction id stays Integer.
        _characterId = xmlHelper.ParseToValue(Of Long)("characterID", XmlEntities.DescendantElement)
        _corporationName = xmlHelper.ParseToValue(Of String)("corporationName", XmlEntities.DescendantElement)
        _corporationId = xmlHelper.ParseToValue(Of Long)("corporationID", XmlEntities.DescendantElement)

        'Alliance and faction info seems to be optional in the character sheet
        If xmlHelper.Contains("allianceName", XmlEntities.DescendantElement) Then _allianceName = xmlHelper.ParseToValue(Of String)("allianceName", XmlEntities.DescendantElement)
        If xmlHelper.Contains("allianceID", XmlEntities.DescendantElement) Then _allianceId = xmlHelper.ParseToValue(Of Long)("allianceID", XmlEntities.DescendantElement)
        If xmlHelper.Contains("factionName", XmlEntities.DescendantElement) Then _factionName = xmlHelper.ParseToValue(Of String)("factionName", XmlEntities.DescendantElement)
        ' Each optional element is checked with Contains first, so a missing alliance or faction
        ' leaves the field at its prior value instead of parsing an absent element.
        If xmlHelper.Contains("factionID", XmlEntities.DescendantElement) Then _factionId = xmlHelper.ParseToValue(Of Integer)("factionID", XmlEntities.DescendantElement)

        ' DoB is read raw here and shifted with the other dates below.
        _dob = xmlHelper.ParseToValue(Of DateTime)("DoB", XmlEntities.DescendantElement)
        _race = xmlHelper.ParseToValue(Of String)("race", XmlEntities.DescendantElement)
        _bloodLine = xmlHelper.ParseToValue(Of String)("bloodLine", XmlEntities.DescendantElement)
        _ancestry = xmlHelper.ParseToValue(Of String)("ancestry", XmlEntities.DescendantElement)
        _gender = xmlHelper.ParseToValue(Of String)("gender", XmlEntities.DescendantElement)

        ' Attributes, skill points and the respec count are plain numbers and are not offset.
        _freeSkillPoints = xmlHelper.ParseToValue(Of Integer)("freeSkillPoints", XmlEntities.DescendantElement)
        _balance = xmlHelper.ParseToValue(Of Decimal)("balance", XmlEntities.DescendantElement)
        _intelligence = xmlHelper.ParseToValue(Of Integer)("intelligence", XmlEntities.DescendantElement)
        _willpower = xmlHelper.ParseToValue(Of Integer)("willpower", XmlEntities.DescendantElement)
        _memory = xmlHelper.ParseToValue(Of Integer)("memory", XmlEntities.DescendantElement)
        _charisma = xmlHelper.ParseToValue(Of Integer)("charisma", XmlEntities.DescendantElement)
        _perception = xmlHelper.ParseToValue(Of Integer)("perception", XmlEntities.DescendantElement)
        _jumpActivation = xmlHelper.ParseToValue(Of DateTime)("jumpActivation", XmlEntities.DescendantElement)
        _jumpFatigue = xmlHelper.ParseToValue(Of DateTime)("jumpFatigue", XmlEntities.DescendantElement)
        _jumpLastUpdate = xmlHelper.ParseToValue(Of DateTime)("jumpLastUpdate", XmlEntities.DescendantElement)
        _cloneJumpDate = xmlHelper.ParseToValue(Of DateTime)("cloneJumpDate", XmlEntities.DescendantElement)
        _lastRespecDate = xmlHelper.ParseToValue(Of DateTime)("lastRespecDate", XmlEntities.DescendantElement)
        _lastTimedRespec = xmlHelper.ParseToValue(Of DateTime)("lastTimedRespec", XmlEntities.DescendantElement)
        _freeRespecs = xmlHelper.ParseToValue(Of Integer)("freeRespecs", XmlEntities.DescendantElement)
        _homeStationId = xmlHelper.ParseToValue(Of Integer)("homeStationID", XmlEntities.DescendantElement)
        _remoteStationDate = xmlHelper.ParseToValue(Of DateTime)("remoteStationDate", XmlEntities.DescendantElement)
        ' currentTime is read as a direct element, not a descendant, and the offset is local now
        ' minus that time. For example, local 10:00:03 against a currentTime of 10:00:00 gives +3
        ' s, so a jumpFatigue of 10:30:00 is stored as 10:30:03.
        Dim EveTimeOffset As TimeSpan = DateTime.Now - xmlHelper.ParseToValue(Of DateTime)("currentTime", XmlEntities.Element)
        ' All eight DateTime fields receive the same offset, DoB included, so they all sit on one
        ' clock. A new date field must be shifted here too to stay consistent.
        _dob += EveTimeOffset
        _jumpActivation += EveTimeOffset
        _jumpFatigue += EveTimeOffset
        _jumpLastUpdate += EveTimeOffset
        _lastRespecDate += EveTimeOffset
        _lastTimedRespec += EveTimeOffset
        _cloneJumpDate += EveTimeOffset
        _remoteStationDate += EveTimeOffset

        ' Each rowset is selected by name from the original node right before its ParseRowSet
        ' call, so every move must come before its parse.
        xmlHelper.MoveFromOriginalToNamedRowset("skills")
        _learnedSkills = xmlHelper.ParseRowSet(Of LearnedSkill)()

        xmlHelper.MoveFromOriginalToNamedRowset("corporationTitles")
        _titles = xmlHelper.ParseRowSet(Of Title)()

        ' Four role lists come from four separately named rowsets, all parsed into the same Role
        ' type.
        xmlHelper.MoveFromOriginalToNamedRowset("corporationRoles")
        _corporationRoles = xmlHelper.ParseRowSet(Of Role)()
        xmlHelper.MoveFromOriginalToNamedRowset("corporationRolesAtHQ")
        _corporationRolesAtHq = xmlHelper.ParseRowSet(Of Role)()
        xmlHelper.MoveFromOriginalToNamedRowset("corporationRolesAtBase")
        _corporationRolesAtBase = xmlHelper.ParseRowSet(Of Role)()
        xmlHelper.MoveFromOriginalToNamedRowset("corporationRolesAtOther")
        _corporationRolesAtOther = xmlHelper.ParseRowSet(Of Role)()

        xmlHelper.MoveFromOriginalToNamedRowset("implants")
        _implants = xmlHelper.ParseRowSet(Of Implant)()

        xmlHelper.MoveFromOriginalToNamedRowset("jumpClones")
        _jumpClones = xmlHelper.ParseRowSet(Of JumpClone)()
        ' Clone implants arrive as a separate flat rowset keyed by clone id, so they are read into
        ' a temporary list and handed out to the clones below.
        xmlHelper.MoveFromOriginalToNamedRowset("jumpCloneImplants")
        Dim tempJumpCloneImplants As List(Of JumpCloneImplant) = xmlHelper.ParseRowSet(Of JumpCloneImplant)()
        ' Matches every clone against every implant row, so the cost grows with clones times rows.
        ' For example, clone 7 with rows (7, A), (9, B), (7, C) gets implants A and C, and the row
        ' for 9 matches no clone and is dropped.
        For Each jumpClone In _jumpClones
            For Each implant In tempJumpCloneImplants
                If jumpClone.JumpCloneId = implant.JumpCloneId Then
                    ' A new Implant is built from the row's type id and name and added directly to
                    ' the clone's Friend _Implants field.
                    jumpClone._Implants.Add(New Implant(implant.TypeId, implant.TypeName))
                End If
            Next
        Next
    End Sub
    Public Overrides Function ToString() As String
        ' The placeholders are numbered out of order: {0} is the name, {2} the id, {1} the
        ' corporation and {3} the skill count.
        Return String.Format("Character: {0}; Id: {2} -- Corporation: {1} -- SkillCount: {3}",
                             _characterName, _corporationName, _characterId.ToString, _learnedSkills.Count.ToString)
    End Function
#End Region
End Class
End Namespace
