' Records a link to another item by its id and the connection point index, serialized to XML as
' the attributes To and Index, with the parameterless constructor letting XmlSerializer create it.
Imports System.Xml.Serialization

Namespace Controls.ControlHelpers.WorkSpaceHelpers
Public Class ItemConnection

    Public Sub New()
    End Sub

    Public Sub New(ByVal itemId As Long, ByVal cp As Integer)
        Me.ConnectedItemId = itemId
        Me.ConnectionPoint = cp
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0} - {1}", ConnectionPoint, ConnectedItemId)
    End Function

    <XmlAttribute("To")>
    Public Property ConnectedItemId() As Long

    <XmlAttribute("Index")>
    Public Property ConnectionPoint() As Integer
End Class
End Namespace
