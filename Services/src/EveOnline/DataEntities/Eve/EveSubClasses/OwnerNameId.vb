' Represents one owner row with a name, an id and a numeric group id. OwnerGroup translates the
' group id into an OwnerGroups value on each read, and OwnerGroupId keeps the raw number.
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Imports Services.EveOnline.Enums
Namespace EveOnline.DataEntities.Eve.EveSubClasses
<Serializable()>		
Public Class OwnerNameId
	Inherits DataEntity

#Region " Private Members "
	Private _ownerName As String
	Private _ownerId As Int64
	Private _ownerGroupId As Int64
#End Region

#Region " Public Properties "
	Public ReadOnly Property OwnerName() As String
		Get
			Return (_ownerName)
		End Get
	End Property

	Public ReadOnly Property OwnerId() As Int64
		Get
			Return (_ownerId)
		End Get
	End Property

	Public ReadOnly Property OwnerGroupId() As Int64
		Get
			Return (_ownerGroupId)
		End Get
	End Property

	''' <summary>
	''' Only 0, 1, 2 and 32 map to named groups. For example, 32 gives Alliance and 0 gives Invalid,
	''' while any other number, such as 5 or a negative value, gives Unknown.
	''' </summary>
	Public ReadOnly Property OwnerGroup() As Eve.Enums.OwnerGroups
		Get
			Select Case _ownerGroupId
				Case 0
					Return (Eve.Enums.OwnerGroups.Invalid)
				Case 1
					Return (Eve.Enums.OwnerGroups.Character)
				Case 2
					Return (Eve.Enums.OwnerGroups.Corporation)
				Case 32
					Return (Eve.Enums.OwnerGroups.Alliance)
				Case Else
					Return (Eve.Enums.OwnerGroups.Unknown)
			End Select
		End Get
	End Property
#End Region

#Region " Constructors "
	Public Sub New()
		MyBase.New(DataEntityTypes.OwnerNameId)
	End Sub

	Public Sub New(ByVal xmlData As String)
		MyBase.New(DataEntityTypes.OwnerNameId)
		Parse(xmlData)
	End Sub
#End Region

	Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
		Me._ownerName = xmlHelper.ParseToValue(Of String)("ownerName", XmlEntities.Attribute)
		Me._ownerId = xmlHelper.ParseToValue(Of Int64)("ownerID", XmlEntities.Attribute)
		' The group id is stored as parsed, with no range check, so OwnerGroup decides its meaning
		' only when read.
		Me._ownerGroupId = xmlHelper.ParseToValue(Of Int64)("ownerGroupID", XmlEntities.Attribute)
	End Sub

	Public Overloads Overrides Function ToString() As String
		' The Int64 values are passed straight to String.Format and are formatted with the current
		' culture.
		Return (String.Format("Owner: {0}; Id: {1}; GroupId: {2}", _ownerName, _ownerId, _ownerGroupId))
	End Function
End Class
End Namespace
