' Represents one row of a container log. Parse copies thirteen attributes of the row into private
' fields, and read-only properties return those fields unchanged. An entry is filled either
' through the string constructor, which goes through the base Parse(String) overload, or as the
' row type of the ContainerLogs rowset. No field is derived from another; ToString is the only
' place values are combined.
Imports Services.EveOnline.Util
Imports Services.EveOnline.Enums
Imports System.Threading
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Corporation.CorporationSubClasses
<Serializable()>	   _
Public Class ContainerLogEntry
    Inherits DataEntity

#Region " Private Members "
    ''' <summary>
    ''' ItemId and LocationId are 64-bit, while the actor, type, flag and quantity values are held
    ''' as Int32, so those fields cannot hold a number outside the Int32 range.
    ''' </summary>
    Private _itemId As Int64
    Private _itemTypeId As Int32
    Private _actorId As Int32
    Private _actorName As String
    Private _locationId As Int64
    Private _flag As Int32
    Private _action As String
    Private _passwordType As String
    Private _typeId As Int32
    Private _quantity As Int32
    Private _logTime As DateTime
    Private _oldConfiguration As String
    Private _newConfiguration As String
#End Region

#Region " Public Properties "
    Public ReadOnly Property ItemId() As Int64
        Get
            Return (_itemId)
        End Get
    End Property

    Public ReadOnly Property ItemTypeId() As Int32
        Get
            Return (_itemTypeId)
        End Get
    End Property

    Public ReadOnly Property ActorId() As Int32
        Get
            Return (_actorId)
        End Get
    End Property

    Public ReadOnly Property ActorName() As String
        Get
            Return (_actorName)
        End Get
    End Property

	Public ReadOnly Property LocationId() As Int64
		Get
			Return (_locationId)
		End Get
	End Property

    Public ReadOnly Property Flag() As Int32
        Get
            Return (_flag)
        End Get
    End Property

    Public ReadOnly Property Action() As String
        Get
            Return (_action)
        End Get
    End Property

    Public ReadOnly Property PasswordType() As String
        Get
            Return (_passwordType)
        End Get
    End Property

    Public ReadOnly Property TypeId() As Int32
        Get
            Return (_typeId)
        End Get
    End Property

    Public ReadOnly Property Quantity() As Int32
        Get
            Return (_quantity)
        End Get
    End Property

    Public ReadOnly Property LogTime() As DateTime
        Get
            Return (_logTime)
        End Get
    End Property

    Public ReadOnly Property OldConfiguration() As String
        Get
            Return (_oldConfiguration)
        End Get
    End Property

    Public ReadOnly Property NewConfiguration() As String
        Get
            Return (_newConfiguration)
        End Get
    End Property

#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New(DataEntityTypes.ContainerLogEntry)
    End Sub

    ''' <summary>
    ''' Parse runs after MyBase.New, so the entity type tag is already set when the attributes are
    ''' read.
    ''' </summary>
    Public Sub New(ByVal xmlData As String)
		MyBase.New(DataEntityTypes.ContainerLogEntry)
        Parse(xmlData)
    End Sub
#End Region

    ''' <summary>
    ''' Every attribute is read unconditionally, unlike CorporationAsset, which checks optional ones
    ''' first. Each read fills a separate field and none depends on another, so their order has no
    ''' effect.
    ''' </summary>
    Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
		Me._logTime = xmlHelper.ParseToValue(Of DateTime)("logTime", XmlEntities.Attribute)
		Me._itemId = xmlHelper.ParseToValue(Of Int64)("itemID", XmlEntities.Attribute)
        Me._itemTypeId = xmlHelper.ParseToValue(Of Int32)("itemTypeID", XmlEntities.Attribute)
        Me._actorId = xmlHelper.ParseToValue(Of Int32)("actorID", XmlEntities.Attribute)
        Me._actorName = xmlHelper.ParseToValue(Of String)("actorName", XmlEntities.Attribute)
        Me._flag = xmlHelper.ParseToValue(Of Int32)("flag", XmlEntities.Attribute)
		Me._locationId = xmlHelper.ParseToValue(Of Int64)("locationID", XmlEntities.Attribute)
		Me._action = xmlHelper.ParseToValue(Of String)("action", XmlEntities.Attribute)
        Me._passwordType = xmlHelper.ParseToValue(Of String)("passwordType", XmlEntities.Attribute)
        Me._typeId = xmlHelper.ParseToValue(Of Int32)("typeID", XmlEntities.Attribute)
        Me._quantity = xmlHelper.ParseToValue(Of Int32)("quantity", XmlEntities.Attribute)
        Me._oldConfiguration = xmlHelper.ParseToValue(Of String)("oldConfiguration", XmlEntities.Attribute)
        Me._newConfiguration = xmlHelper.ParseToValue(Of String)("newConfiguration", XmlEntities.Attribute)
    End Sub

    Public Overloads Overrides Function ToString() As String
        ' The log time is formatted with the current thread's culture, so the same entry prints
        ' differently under different cultures. Note that _typeId is used here, not _itemTypeId.
        ' For example, quantity 5, typeId 34 and action "Lock" give "<time>: 5 x 34 -- action:
        ' Lock".
        Return (String.Format("{0}: {1} x {2} -- action: {3}", _logTime.ToString(Thread.CurrentThread.CurrentCulture),
                              _quantity.ToString(), _typeId.ToString(), _action))
    End Function
End Class
End Namespace
