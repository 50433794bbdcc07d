' Holds a list of CharacterNameId rows read from the XML's rowset. The string constructor routes
' through the base Parse(String) into the override below, which replaces the list.
Imports Services.EveOnline.DataEntities.Eve.EveSubClasses
Imports Services.EveOnline.Util
Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Eve
<Serializable()>		
Public Class CharacterIds
	Inherits DataEntity

#Region " Private Members "
	Private _characterIds As New List(Of CharacterNameId)
#End Region

#Region " Public Properties "
	''' <summary>
	''' The live List is returned, so callers can change the stored entries and therefore the count
	''' that ToString reports.
	''' </summary>
	Public ReadOnly Property CharacterNames() As List(Of CharacterNameId)
		Get
			Return (_characterIds)
		End Get
	End Property
#End Region

	Public Sub New()
		MyBase.New(DataEntityTypes.CharacterIds)
	End Sub

	Public Sub New(ByVal xmlData As String)
		MyBase.New(DataEntityTypes.CharacterIds)
		Parse(xmlData)
	End Sub

	Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
		xmlHelper.MoveFromOriginalFirstDescendant("rowset")
		_characterIds = xmlHelper.ParseRowSet(Of CharacterNameId)()
	End Sub

	Public Overloads Overrides Function ToString() As String
		Return (String.Format("Character Id count: {0}", _characterIds.Count.ToString()))
	End Function
End Class
End Namespace
