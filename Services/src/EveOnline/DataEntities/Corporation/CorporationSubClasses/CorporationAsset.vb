' Represents one asset row and, recursively, the assets nested inside it. Parse reads the row's
' attributes, treating locationID and rawQuantity as optional. When a rowset lies beneath the row,
' Parse reads it into Contents as further CorporationAsset objects, each of which may carry
' contents of its own.
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Corporation.CorporationSubClasses
<Serializable()>
Public Class CorporationAsset
    Inherits DataEntity

#Region " Private Members "
    Private _itemId As Int64
    Private _locationId As Int64
	Private _typeId As Int32
	Private _quantity As Int32
	Private _flag As Int32
	Private _singleton As Boolean
	Private _rawQuantity As Int32
    ''' <summary>
    ''' Starts as an empty list, so Contents is never Nothing for an asset without nested rows.
    ''' </summary>
    Private _contents As New List(Of CorporationAsset)
#End Region

#Region " Public Properties "
    Public ReadOnly Property ItemId() As Int64
        Get
            Return (_itemId)
        End Get
    End Property

    Public ReadOnly Property LocationId() As Int64
        Get
            Return (_locationId)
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

	Public ReadOnly Property Flag() As Int32
		Get
			Return (_flag)
		End Get
	End Property

	Public ReadOnly Property Singleton() As Boolean
		Get
			Return (_singleton)
		End Get
	End Property

	Public ReadOnly Property RawQuantity() As Int32
		Get
			Return (_rawQuantity)
		End Get
	End Property

	Public ReadOnly Property Contents() As IReadOnlyList(Of CorporationAsset)
		Get
			Return (_contents)
		End Get
	End Property
#End Region

#Region " Constructors "
    Public Sub New()
        MyBase.New(DataEntityTypes.CorporationAsset)
    End Sub

    Public Sub New(ByVal xmlData As String)
        MyBase.New(DataEntityTypes.CorporationAsset)
        Parse(xmlData)
    End Sub
#End Region

    Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
		Me._itemId = xmlHelper.ParseToValue(Of Int64)("itemID", XmlEntities.Attribute)
		Me._flag = xmlHelper.ParseToValue(Of Int32)("flag", XmlEntities.Attribute)
		' locationID is read only when present. Otherwise _locationId stays 0 on a new object, and
		' ToString then prints 0 as the location.
		If (xmlHelper.Contains("locationID", XmlEntities.Attribute)) Then
			Me._locationId = xmlHelper.ParseToValue(Of Int64)("locationID", XmlEntities.Attribute)
		End If
		Me._typeId = xmlHelper.ParseToValue(Of Int32)("typeID", XmlEntities.Attribute)
		Me._quantity = xmlHelper.ParseToValue(Of Int32)("quantity", XmlEntities.Attribute)
		Me._singleton = xmlHelper.ParseToValue(Of Boolean)("singleton", XmlEntities.Attribute)
		' rawQuantity is optional too and stays 0 on a new object when the attribute is absent.
		If (xmlHelper.Contains("rawQuantity", XmlEntities.Attribute)) Then
			Me._rawQuantity = xmlHelper.ParseToValue(Of Int32)("rawQuantity", XmlEntities.Attribute)
		End If

		' The rowset is handled after every attribute read, so the row's own values are stored
		' before the helper is repositioned. Without a rowset, Contents keeps the empty list from
		' the field initializer.
		If xmlHelper.Contains("rowset", XmlEntities.DescendantElement) Then
			xmlHelper.MoveFromOriginalFirstDescendant("rowset")
			_contents = xmlHelper.ParseRowSet(Of CorporationAsset)()
		End If
	End Sub

    Public Overloads Overrides Function ToString() As String
        ' For example, location 5, type 34 and quantity 100 print "5: 34 x 100".
        Return (String.Format("{0}: {1} x {2}", _locationId.ToString(), _typeId.ToString(), _quantity.ToString()))
    End Function
End Class
End Namespace
