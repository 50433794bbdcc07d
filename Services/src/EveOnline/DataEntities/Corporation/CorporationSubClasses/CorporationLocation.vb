' Represents one named item with a position. Parse copies the itemID and itemName attributes and
' the x, y and z coordinates into fields exposed by read-only properties. Objects come either from
' the string constructor or from the CorporationLocations rowset, which uses this type for each
' row.
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Corporation.CorporationSubClasses
<Serializable()>
Public Class CorporationLocation
    Inherits DataEntity

#Region " Private Members "
    Private _itemId As Int64
    Private _itemName As String
    Private _x As Double
    Private _y As Double
    Private _z As Double
#End Region

#Region " Public Properties "
    Public ReadOnly Property ItemId() As Int64
        Get
            Return (_itemId)
        End Get
    End Property

    Public ReadOnly Property ItemName() As String
        Get
            Return (_itemName)
        End Get
    End Property

    Public ReadOnly Property X() As Double
        Get
            Return (_x)
        End Get
    End Property

    Public ReadOnly Property Y() As Double
        Get
            Return (_y)
        End Get
    End Property

    Public ReadOnly Property Z() As Double
        Get
            Return (_z)
        End Get
    End Property
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New(DataEntityTypes.CorporationLocation)
    End Sub

    Public Sub New(ByVal xmlData As String)
        MyBase.New(DataEntityTypes.CorporationLocation)
        Parse(xmlData)
    End Sub
#End Region

    ''' <summary>
    ''' The coordinates are parsed as Double, so fractional values keep their decimals. The five
    ''' reads are independent and none checks whether its attribute is present.
    ''' </summary>
    Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
        Me._itemId = xmlHelper.ParseToValue(Of Int64)("itemID", XmlEntities.Attribute)
        Me._itemName = xmlHelper.ParseToValue(Of String)("itemName", XmlEntities.Attribute)
        Me._x = xmlHelper.ParseToValue(Of Double)("x", XmlEntities.Attribute)
        Me._y = xmlHelper.ParseToValue(Of Double)("y", XmlEntities.Attribute)
        Me._z = xmlHelper.ParseToValue(Of Double)("z", XmlEntities.Attribute)
    End Sub

    Public Overloads Overrides Function ToString() As String
        ' The coordinates are left out of the text. For example, item 7 named "Hangar" prints "7:
        ' Hangar".
        Return (String.Format("{0}: {1}", _itemId.ToString(), _itemName))
    End Function
End Class
End Namespace
