' Represents one name and id pair read from the "name" and "characterID" attributes of a row, with
' the id held as Int64. CharacterIds and CharacterNames both use this type for their rows.
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Imports Services.EveOnline.Enums
Namespace EveOnline.DataEntities.Eve.EveSubClasses
<Serializable()>		
Public Class CharacterNameId
	Inherits DataEntity

#Region " Private Members "
	Private _characterName As String
	Private _characterId As Int64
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
#End Region

#Region " Constructors "
	Public Sub New()
		MyBase.New(DataEntityTypes.CharacterNameId)
	End Sub

	Public Sub New(ByVal xmlData As String)
		MyBase.New(DataEntityTypes.CharacterNameId)
		Parse(xmlData)
	End Sub
#End Region

	''' <summary>
	''' Both attributes are read unconditionally and independently. The name may be read in either
	''' order relative to the id.
	''' </summary>
	Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
		Me._characterName = xmlHelper.ParseToValue(Of String)("name", XmlEntities.Attribute)
		Me._characterId = xmlHelper.ParseToValue(Of Int64)("characterID", XmlEntities.Attribute)
	End Sub

	Public Overloads Overrides Function ToString() As String
		' The output ends with a space. For example, name "Pilot" and id 90 give "Character:
		' Pilot; Id: 90 ".
		Return (String.Format("Character: {0}; Id: {1} ", _characterName, _characterId.ToString()))
	End Function
End Class
End Namespace
