' Models one killmail that Newtonsoft.Json fills with the victim, attackers, zKillboard stats and
' lost items. Items keeps its own storage only while Victim is Nothing; once Victim is set, Items
' reads and writes the victim's list.
Namespace zKillBoard.DataEntities
<Serializable>
<Newtonsoft.Json.JsonObject>
Public Class ZkbKill

#Region "Fields"

    Private _items As IList(Of ZkbItem)

#End Region ' Fields

#Region "Properties"

    <Newtonsoft.Json.JsonProperty("killmail_id")>
    Public Property KillId As Long

    <Newtonsoft.Json.JsonProperty("solar_system_id")>
    Public Property SolarSystemId As Integer

    <Newtonsoft.Json.JsonProperty("killmail_time")>
    Public Property KillTime As Date

    <Newtonsoft.Json.JsonProperty("moon_id")>
    Public Property MoonId As Integer

    Public Property Victim As ZkbVictim

    Public Property Attackers As IList(Of ZkbAttacker)

    ''' <summary>
    ''' Order matters here. A list assigned while Victim is Nothing goes into _items, and it is
    ''' hidden once Victim is set, because the getter then returns _victim.Items.
    ''' </summary>
    Public Property Items As IList(Of ZkbItem)
        Get
            If _victim Is Nothing Then
                Return _items
            Else
                Return _victim.Items
            End If
        End Get
        Set
            If _victim Is Nothing Then
                _items = Value
            Else
                _victim.Items = Value
            End If
        End Set
    End Property

    Public Property Zkb As ZkbStats

#End Region ' Properties

#Region "Overrides"
    Public Overrides Function ToString() As String
        Return String.Format("{0} -- victim: {1} in {2}", _killId, _victim, _solarSystemId)
    End Function
#End Region ' Overrides
End Class
End Namespace
