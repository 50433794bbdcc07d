Imports Services.EveOnline.DataEntities.Eve.EveSubClasses
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums
Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Eve
''' <summary>
''' Public details of one character, read from elements anywhere below the response root, plus its
''' employment history from the first rowset. Optional elements are read only when present; a
''' missing one leaves its field at the default.
''' </summary>
<Serializable()>
Public Class CharacterInfo
	Inherits DataEntity

#Region " Private Members "
    ''' <summary>
    ''' Each name is stored apart from its ID, and Parse fills the pair from two separate elements,
    ''' for example characterName and characterID.
    ''' </summary>
    Private _characterName As String
	Private _characterId As Int64
    Private _corporationName As String
	Private _corporationId As Int64
    ''' <summary>
    ''' Parse reads corporationDate without a presence check but allianceDate only when present, so
    ''' only AllianceDate can be left unset by a missing element.
    ''' </summary>
    Private _corporationDate As DateTime
    Private _allianceName As String
    Private _allianceId As Int64
    Private _allianceDate As DateTime
    Private _bloodLine As String
	Private _race As String
	''' <summary>
	''' Stored as Double from the securityStatus element, which Parse reads with no presence check.
	''' </summary>
	Private _securityStatus As Double
    Private _lastKnownLocation As String
	Private _skillPoints As Int32
	''' <summary>
	''' Decimal keeps the balance's fractional digits exact, unlike the Double used for the security
	''' status.
	''' </summary>
	Private _accountBalance As Decimal
    ''' <summary>
    ''' Nullable, so an absent training end stays Nothing. The other dates instead fall back to
    ''' DateTime.MinValue.
    ''' </summary>
    Private _nextTrainingEnds As DateTime?
    Private _shipName As String
    Private _shipTypeId As Int64
    Private _shipTypeName As String
	''' <summary>
	''' Starts empty, so EmploymentHistory is not Nothing on an object built with the parameterless
	''' constructor. Parse then swaps in the list returned by ParseRowSet.
	''' </summary>
	Private _employmentHistory As New List(Of EmploymentHistoryEntry)
#End Region

#Region " Public Properties "
	Public ReadOnly Property CharacterName() As String
		Get
            Return (_characterName)
		End Get
	End Property

	Public ReadOnly Property CharacterId() As Int64
		Get
			Return (_characterId)
		End Get
    End Property

    Public ReadOnly Property CorporationName() As String
        Get
            Return (_corporationName)
        End Get
    End Property

    Public ReadOnly Property CorporationId() As Int64
        Get
            Return (_corporationId)
        End Get
    End Property

    Public ReadOnly Property CorporationDate() As DateTime
        Get
            Return (_corporationDate)
        End Get
    End Property

    Public ReadOnly Property AllianceName() As String
        Get
            Return (_allianceName)
        End Get
    End Property

    Public ReadOnly Property AllianceId() As Int64
        Get
            Return (_allianceId)
        End Get
    End Property

    Public ReadOnly Property AllianceDate() As DateTime
		Get
            Return (_allianceDate)
		End Get
	End Property

    Public ReadOnly Property BloodLine() As String
        Get
            Return (_bloodLine)
        End Get
    End Property

    Public ReadOnly Property Race() As String
        Get
            Return (_race)
        End Get
    End Property

    Public ReadOnly Property SecurityStatus() As Double
        Get
            Return (_securityStatus)
        End Get
    End Property

	Public ReadOnly Property LastKnownLocation() As String
		Get
			Return (_lastKnownLocation)
		End Get
	End Property

	Public ReadOnly Property SkillPoints() As Int32
		Get
			Return (_skillPoints)
		End Get
	End Property

	Public ReadOnly Property AccountBalance() As Decimal
		Get
			Return (_accountBalance)
		End Get
	End Property

	''' <summary>
	''' Callers should test HasValue, since a character with no nextTrainingEnds element yields
	''' Nothing here rather than a date.
	''' </summary>
	Public ReadOnly Property NextTrainingEnds() As DateTime?
		Get
			Return (_nextTrainingEnds)
		End Get
	End Property

	''' <summary>
	''' The three ship values are each guarded separately in Parse, so any one of them can be set
	''' while the others stay at their defaults.
	''' </summary>
	Public ReadOnly Property ShipName() As String
		Get
			Return (_shipName)
		End Get
    End Property

    Public ReadOnly Property ShipTypeId() As Int64
		Get
			Return (_shipTypeId)
		End Get
    End Property

    Public ReadOnly Property ShipTypeName() As String
        Get
            Return (_shipTypeName)
        End Get
    End Property

    ''' <summary>
    ''' Parse replaces the backing list rather than filling it, so a reference taken before Parse
    ''' keeps pointing at the old, empty list.
    ''' </summary>
    Public ReadOnly Property EmploymentHistory() As IReadOnlyList(Of EmploymentHistoryEntry)
        Get
            Return (_employmentHistory)
        End Get
    End Property
#End Region

#Region " Constructors "
	''' <summary>
	''' Leaves every field at its default and the history empty. Nothing is read until Parse runs.
	''' </summary>
	Public Sub New()
		MyBase.New(DataEntityTypes.CharacterInfo)
	End Sub

	''' <summary>
	''' Fills all fields during construction by handing the raw XML to the inherited String overload
	''' of Parse.
	''' </summary>
	Public Sub New(ByVal xmlData As String)
		MyBase.New(DataEntityTypes.CharacterInfo)
		Parse(xmlData)
	End Sub
#End Region

	''' <summary>
	''' Every lookup uses DescendantElement. Parse reads characterID, corporation, corporationID,
	''' corporationDate, race, bloodline and securityStatus with no Contains check, and reads every
	''' other element only when Contains finds it.
	''' </summary>
	Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
        If (xmlHelper.Contains("characterName", XmlEntities.DescendantElement)) Then
            _characterName = xmlHelper.ParseToValue(Of String)("characterName", XmlEntities.DescendantElement)
        End If
        ' characterID is read unconditionally even though characterName just above is optional, so
        ' a response may carry an ID without a name but not the reverse.
        _characterId = xmlHelper.ParseToValue(Of Int64)("characterID", XmlEntities.DescendantElement)
        ' The corporation name comes from the "corporation" element, and the alliance name comes
        ' from "alliance", not from elements ending in "Name".
        _corporationName = xmlHelper.ParseToValue(Of String)("corporation", XmlEntities.DescendantElement)
        _corporationId = xmlHelper.ParseToValue(Of Int64)("corporationID", XmlEntities.DescendantElement)
        _corporationDate = xmlHelper.ParseToValue(Of DateTime)("corporationDate", XmlEntities.DescendantElement)
        ' A character without these elements keeps AllianceName as Nothing, AllianceId as 0 and
        ' AllianceDate as DateTime.MinValue.
        If (xmlHelper.Contains("alliance", XmlEntities.DescendantElement)) Then
            _allianceName = xmlHelper.ParseToValue(Of String)("alliance", XmlEntities.DescendantElement)
        End If
        If (xmlHelper.Contains("allianceID", XmlEntities.DescendantElement)) Then
            _allianceId = xmlHelper.ParseToValue(Of Int64)("allianceID", XmlEntities.DescendantElement)
        End If
        If (xmlHelper.Contains("allianceDate", XmlEntities.DescendantElement)) Then
            _allianceDate = xmlHelper.ParseToValue(Of DateTime)("allianceDate", XmlEntities.DescendantElement)
        End If
        ' The XML element is spelled bloodline with a lowercase l, while the property is
        ' BloodLine. The lookup string must match the XML, not the property name.
        _race = xmlHelper.ParseToValue(Of String)("race", XmlEntities.DescendantElement)
        _bloodLine = xmlHelper.ParseToValue(Of String)("bloodline", XmlEntities.DescendantElement)
		_securityStatus = xmlHelper.ParseToValue(Of Double)("securityStatus", XmlEntities.DescendantElement)
		If (xmlHelper.Contains("lastKnownLocation", XmlEntities.DescendantElement)) Then
			_lastKnownLocation = xmlHelper.ParseToValue(Of String)("lastKnownLocation", XmlEntities.DescendantElement)
		End If
        ' A missing balance or skill point total reads as 0, the same as a real zero.
        If (xmlHelper.Contains("accountBalance", XmlEntities.DescendantElement)) Then
			_accountBalance = xmlHelper.ParseToValue(Of Decimal)("accountBalance", XmlEntities.DescendantElement)
		End If
		If (xmlHelper.Contains("skillPoints", XmlEntities.DescendantElement)) Then
			_skillPoints = xmlHelper.ParseToValue(Of Int32)("skillPoints", XmlEntities.DescendantElement)
		End If
		If (xmlHelper.Contains("nextTrainingEnds", XmlEntities.DescendantElement)) Then
			_nextTrainingEnds = xmlHelper.ParseToValue(Of DateTime?)("nextTrainingEnds", XmlEntities.DescendantElement)
		End If
		If (xmlHelper.Contains("shipName", XmlEntities.DescendantElement)) Then
			_shipName = xmlHelper.ParseToValue(Of String)("shipName", XmlEntities.DescendantElement)
		End If
		If (xmlHelper.Contains("shipTypeID", XmlEntities.DescendantElement)) Then
			_shipTypeId = xmlHelper.ParseToValue(Of Int64)("shipTypeID", XmlEntities.DescendantElement)
		End If
        If (xmlHelper.Contains("shipTypeName", XmlEntities.DescendantElement)) Then
            _shipTypeName = xmlHelper.ParseToValue(Of String)("shipTypeName", XmlEntities.DescendantElement)
        End If

		' This runs after all the element reads. The first rowset below the root is taken as the
		' employment history.
		xmlHelper.MoveFromOriginalFirstDescendant("rowset")
		' Unlike the nested rowset in CorporationAsset, this move runs with no Contains check. The
		' returned list replaces the empty one set when the field was created.
		_employmentHistory = xmlHelper.ParseRowSet(Of EmploymentHistoryEntry)()
	End Sub

	''' <summary>
	''' Only the name is formatted, so two characters with the same name print the same text, and
	''' the ID never appears.
	''' </summary>
	Public Overloads Overrides Function ToString() As String
		' A missing characterName formats as empty text instead of throwing.
		Return (String.Format("{0}", _characterName))
	End Function
End Class
End Namespace
