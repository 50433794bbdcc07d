' Records a link from one item to another by the target's id and a connection point index,
' serialized as a Connection element with To and Index attributes.
Imports System.Xml.Serialization

Namespace Models.TacticalMap
    <XmlType("Connection")> Public Class TacticalConnection


        <XmlAttribute("To")> Public Property ConnectedItemId As Int64
        <XmlAttribute("Index")> Public Property ConnectionPoint As Integer

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to create instances while
        ''' reading.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(itemId As Long, cp As Integer)
            ConnectedItemId = itemId
            ConnectionPoint = cp
        End Sub

        Public Overrides Function ToString() As String
            Return $"{ConnectionPoint} - {ConnectedItemId}"
        End Function
    End Class
End Namespace
