' Holds the corporation's locations as a list of CorporationLocation rows read from XML. String
' input flows through the base Parse(String) into the override below, which fills the list.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.DataEntities.Corporation.CorporationSubClasses

Namespace EveOnline.DataEntities.Corporation
<Serializable()>		
Public Class CorporationLocations
	Inherits DataEntity

#Region " Private Members "
	Private _locations As New List(Of CorporationLocation)
#End Region

#Region " Public Properties "
	Public ReadOnly Property Locations() As IReadOnlyList(Of CorporationLocation)
		Get
			Return (_locations)
		End Get
	End Property
#End Region

	Public Sub New()
		MyBase.New(DataEntityTypes.CorporationLocations)
	End Sub

	Public Sub New(ByVal xmlData As String)
		MyBase.New(DataEntityTypes.CorporationLocations)
		Parse(xmlData)
	End Sub

	Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
        ' ParseRowSet is called only after the helper has been pointed at the "rowset" descendant.
        ' Assigning its result discards the previous list, while a reference obtained earlier from
        ' Locations still sees the old rows.
        xmlHelper.MoveFromOriginalFirstDescendant("rowset")
        _locations = xmlHelper.ParseRowSet(Of CorporationLocation)()
    End Sub

	Public Overrides Function ToString() As String
		Return (String.Format("Location count: {0}", _locations.Count.ToString()))
	End Function

End Class
End Namespace
