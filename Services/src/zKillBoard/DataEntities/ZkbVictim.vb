' Holds the victim of a zKillboard kill: damage taken and the lost items, plus the inherited
' character and corporation data. ZkbKill.Items reads and writes this Items list.
Namespace zKillBoard.DataEntities
<Serializable>
Public Class ZkbVictim
    Inherits ZkbCapsuleerInfo

#Region "Properties"

    <Newtonsoft.Json.JsonProperty("damage_taken")>
    Public Property DamageTaken As Integer

    Public Property Victim As String

    Public Property Items As IList(Of ZkbItem)

#End Region ' Properties

#Region "Public Methods"

    Public Overrides Function ToString() As String
        Return String.Format("{0} - {1}", _characterName, _corporationName)
    End Function
#End Region ' Public Methods

End Class
End Namespace
