' Represents one station row. Parse copies six attributes into fields that read-only properties
' return unchanged: the station id, name and type, the solar system id, and the owning
' corporation's id and name. Every id here is Int32, whereas EmploymentHistoryEntry and
' OwnerNameId hold their ids as Int64.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Eve.EveSubClasses
<Serializable()>   _
Public Class ConquerableStation
    Inherits DataEntity

#Region " Private Members "
    Private _stationId As Int32
    Private _stationName As String
    Private _stationTypeId As Int32
    Private _solarSystemId As Int32
    Private _corporationId As Int32
    Private _corporationName As String
#End Region

#Region " Public Properties "
    Public ReadOnly Property StationId() As Int32
        Get
            Return (_stationId)
        End Get
    End Property

    Public ReadOnly Property StationName() As String
        Get
            Return (_stationName)
        End Get
    End Property

    Public ReadOnly Property StationTypeId() As Int32
        Get
            Return (_stationTypeId)
        End Get
    End Property

    Public ReadOnly Property SolarSystemId() As Int32
        Get
            Return (_solarSystemId)
        End Get
    End Property

    Public ReadOnly Property CorporationId() As Int32
        Get
            Return (_corporationId)
        End Get
    End Property

    Public ReadOnly Property CorporationName() As String
        Get
            Return (_corporationName)
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New(DataEntityTypes.ConquerableStation)
    End Sub

    ''' <summary>
    ''' Parse runs after MyBase.New has set the entity type tag. It reaches the override below
    ''' through the base Parse(String) overload.
    ''' </summary>
    Public Sub New(ByVal xmlData As String)
        MyBase.New(DataEntityTypes.ConquerableStation)
        Parse(xmlData)
    End Sub
#End Region

    ''' <summary>
    ''' Each read is unconditional and independent, and no attribute is checked for presence first.
    ''' Leaving out Me. here assigns the same fields as the other entities' Me.-prefixed
    ''' assignments.
    ''' </summary>
    Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
        _stationId = xmlHelper.ParseToValue(Of Int32)("stationID", XmlEntities.Attribute)
        _stationName = xmlHelper.ParseToValue(Of String)("stationName", XmlEntities.Attribute)
        _stationTypeId = xmlHelper.ParseToValue(Of Int32)("stationTypeID", XmlEntities.Attribute)
        _solarSystemId = xmlHelper.ParseToValue(Of Int32)("solarSystemID", XmlEntities.Attribute)
        _corporationId = xmlHelper.ParseToValue(Of Int32)("corporationID", XmlEntities.Attribute)
        _corporationName = xmlHelper.ParseToValue(Of String)("corporationName", XmlEntities.Attribute)
    End Sub

    Public Overloads Overrides Function ToString() As String
        ' StationId is read through the property rather than the field, which returns the same
        ' value. For example, station 12 named "Outpost" prints "12: Outpost".
        Return (String.Format("{0}: {1}", StationId.ToString(), _stationName))
    End Function
End Class
End Namespace
