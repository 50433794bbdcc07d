' Represents one character row, with its corporation, alliance and faction names and ids, all read
' from XML attributes of the current node. Parse fills every field from that node, DeepCopy gives
' an independent instance, and ToString gives a short name-and-corporation label.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums


Namespace EveOnline.DataEntities.Account
<Serializable>
Public Class ApiCharacter
    Inherits DataEntity
    Private _characterName As String
    Private _characterId As Integer
    Private _corporationName As String
    Private _corporationId As Integer
    Private _allianceName As String
    Private _allianceId As Integer
    Private _factionName As String
    Private _factionId As Integer

#Region "Properties"
    Public ReadOnly Property CharacterName As String
        Get
            Return _characterName
        End Get
    End Property
    Public ReadOnly Property CharacterId As Integer
        Get
            Return _characterId
        End Get
    End Property
    Public ReadOnly Property CorporationName As String
        Get
            Return _corporationName
        End Get
    End Property
    Public ReadOnly Property CorporationId As Integer
        Get
            Return _corporationId
        End Get
    End Property
    Public ReadOnly Property AllianceName As String
        Get
            Return _allianceName
        End Get
    End Property
    Public ReadOnly Property AllianceId As Integer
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
#End Region

#Region "Ctors"
    Sub New()
        MyBase.New(DataEntityTypes.ApiCharacter)
    End Sub
    Sub New(xmlData As String)
        MyBase.New(DataEntityTypes.ApiCharacter)
        Parse(xmlData)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Reads attributes only and never moves the helper, so the helper must already be positioned
    ''' on this character's own element.
    ''' </summary>
    Friend Overrides Sub Parse(xmlHelper As XmlHelper)
        'name is usually an attribute, and will depend on the response source, stats sheet is characterName though
        If xmlHelper.Contains("characterName", XmlEntities.Attribute) Then
            ' characterName wins when both attributes exist; name is the fallback, so a row
            ' carrying only name still yields a character name.
            _characterName = xmlHelper.ParseToValue(Of String)("characterName", XmlEntities.Attribute)
        Else
            _characterName = xmlHelper.ParseToValue(Of String)("name", XmlEntities.Attribute)
        End If
        ' Ids are Integer here, whereas CharacterSheet reads the same ids as Long, so a value past
        ' Integer range would not fit this type.
        _characterId = xmlHelper.ParseToValue(Of Integer)("characterID", XmlEntities.Attribute)
        _corporationName = xmlHelper.ParseToValue(Of String)("corporationName", XmlEntities.Attribute)
        _corporationId = xmlHelper.ParseToValue(Of Integer)("corporationID", XmlEntities.Attribute)
        _allianceName = xmlHelper.ParseToValue(Of String)("allianceName", XmlEntities.Attribute)
        _allianceId = xmlHelper.ParseToValue(Of Integer)("allianceID", XmlEntities.Attribute)
        _factionName = xmlHelper.ParseToValue(Of String)("factionName", XmlEntities.Attribute)
        _factionId = xmlHelper.ParseToValue(Of Integer)("factionID", XmlEntities.Attribute)
    End Sub
    Public Overrides Function ToString() As String
        ' Shows only the name and the corporation; ids, alliance and faction are left out.
        Return String.Format("Char: {0} -- Corp: {1}", _characterName, _corporationName)
    End Function
    ''' <summary>
    ''' Builds a fresh ApiCharacter and copies all eight fields plus the entity type field. Every
    ''' field is an Integer or an immutable String, so the copy shares nothing that a later change
    ''' to the original could alter.
    ''' </summary>
    Public Function DeepCopy() As ApiCharacter
        Dim aCopy As New ApiCharacter
        aCopy._allianceId = _allianceId
        aCopy._allianceName = _allianceName
        aCopy._characterId = _characterId
        aCopy._characterName = _characterName
        aCopy._corporationName = _corporationName
        aCopy._dataEntityType = _dataEntityType
        aCopy._factionId = _factionId
        aCopy._factionName = _factionName
        aCopy._corporationId = _corporationId
        Return aCopy
    End Function
#End Region
End Class
End Namespace
