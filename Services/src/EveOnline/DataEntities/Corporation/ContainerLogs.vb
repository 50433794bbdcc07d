' Holds a container log as a list of ContainerLogEntry rows read from XML. The string constructor
' passes the text to the base Parse(String), which wraps it in an XmlHelper and calls the override
' here.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.DataEntities.Corporation.CorporationSubClasses

Namespace EveOnline.DataEntities.Corporation
<Serializable()>		
Public Class ContainerLogs
	Inherits DataEntity

#Region " Private Members "
	Private _containerLog As New List(Of ContainerLogEntry)
#End Region

#Region " Public Properties "
	Public ReadOnly Property ContainerLog() As IReadOnlyList(Of ContainerLogEntry)
		Get
			Return (_containerLog)
		End Get
	End Property
#End Region

	Public Sub New()
		MyBase.New(DataEntityTypes.ContainerLogs)
	End Sub

	Public Sub New(ByVal xmlData As String)
		MyBase.New(DataEntityTypes.ContainerLogs)
		Parse(xmlData)
	End Sub

	Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
        ' The "rowset" descendant is selected before ParseRowSet runs. The field is then replaced,
        ' so a list taken earlier from ContainerLog keeps its old rows.
        xmlHelper.MoveFromOriginalFirstDescendant("rowset")
        _containerLog = xmlHelper.ParseRowSet(Of ContainerLogEntry)()
    End Sub

	Public Overrides Function ToString() As String
		Return (String.Format("Entry count: {0}", _containerLog.Count.ToString()))
	End Function

End Class
End Namespace
