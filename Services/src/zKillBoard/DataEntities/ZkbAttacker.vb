' Holds one attacker from a zKillboard kill. Newtonsoft.Json fills it using the JsonProperty
' names, and it adds damage, security status, final blow and weapon to the character and
' corporation data it inherits.
Namespace zKillBoard.DataEntities
<System.Serializable()>
Public Class ZkbAttacker
    Inherits ZkbCapsuleerInfo

#Region "Properties"

    <Newtonsoft.Json.JsonProperty("damage_done")>
    Public Property DamageDone As Integer

    <Newtonsoft.Json.JsonProperty("security_status")>
    Public Property SecurityStatus As Double

    <Newtonsoft.Json.JsonProperty("final_blow")>
    Public Property FinalBlow As Boolean

    ''' <summary>
    ''' Write-only text setter for FinalBlow. Only the exact string "1" sets it True; any other
    ''' text, such as "0" or "true", sets it False.
    ''' </summary>
    Public WriteOnly Property FinalBlowString As String
        Set
            Me.FinalBlow = Value = "1"
        End Set
    End Property

    <Newtonsoft.Json.JsonProperty("weapon_type_id")>
    Public Property WeaponTypeId As Integer

#End Region ' Properties

#Region "Public Methods"
    Public Overrides Function ToString() As String
        Return String.Format("{0} -- {1}: damage: {2} final blow: {3}", _characterName, _corporationName, _damageDone, _finalBlow)
    End Function

#End Region ' Public Methods

End Class
End Namespace
