' Serves as the base of the parsed entities. It records a DataEntityTypes tag and funnels string
' or XElement input into an XmlHelper, which it hands to the Parse(XmlHelper) that each subclass
' must supply.
Imports System.Xml.Linq
Imports Services.EveOnline.Util
Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities
<Serializable()>
Public MustInherit Class DataEntity

#Region " Protected Members "
	Protected _dataEntityType As DataEntityTypes
#End Region

#Region " Public Properties "
	Public ReadOnly Property DataEntityType() As DataEntityTypes
		Get
			Return (Me._dataEntityType)
		End Get
	End Property

#End Region

	Public Sub New(ByVal deType As DataEntityTypes)
		Me._dataEntityType = deType
	End Sub

    Friend MustOverride Sub Parse(xmlHelper As XmlHelper)

	Friend Overridable Sub Parse(xmlData As String)
		Parse(New XmlHelper(xmlData))
	End Sub

	Friend Overridable Sub Parse(xElem As XElement)
		Parse(New XmlHelper(xElem))
	End Sub

	''' <summary>
	''' This overload throws unless a subclass overrides it. The String and XElement overloads never
	''' call it.
	''' </summary>
	Friend Overridable Sub Parse(xElem As XElement, timeOffset As TimeSpan)
		Throw (New NotImplementedException("The mustinherit base class DataEntity doesn't implement this function."))
	End Sub
End Class
End Namespace
