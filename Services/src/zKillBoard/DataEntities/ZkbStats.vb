Namespace zKillBoard.DataEntities
''' <summary>
''' The zkb datatype in Kill structures contain statistical information about that kill, and other parameters of the kill.
''' </summary>
<Serializable>
Public Class ZkbStats

#Region "Properties"

    ''' <summary>
    ''' The location ID of the kill. 
    ''' </summary>
    Public Property LocationId As Long

    ''' <summary>
    ''' The total value of the ship and its items, assembled (fitted), and packed in the hold.
    ''' </summary>
    Public Property FittedValue As Decimal

    ''' <summary>
    ''' The total value of things probably lost on the kill. 
    ''' </summary>
    Public Property TotalValue As Decimal

    ''' <summary>
    ''' The number of points awarded at zKillBoard for this kill.
    ''' </summary>
    Public Property Points As Integer

    ''' <summary>
    ''' A unique hash key assigned to every kill by zKB so we can easily find it again in the API or in browsers.
    ''' </summary>
    Public Property Hash As String

    ''' <summary>
    ''' A true or false value, set to true if the kill was done by a NPC.
    ''' </summary>
    Public Property Npc As Boolean

    ''' <summary>
    ''' A true or false value, set to true if the kill was made by a solo player.
    ''' </summary>
    Public Property Solo As Boolean

    ''' <summary>
    ''' A true or false value, set to true if the kill was by someone in the same corporation or alliance as the victim.
    ''' </summary>
    Public Property Awox As Boolean

#End Region ' Properties

#Region "Overrides"
    ''' <summary>
    ''' No property here carries JsonProperty, so each binds by name, ignoring case, e.g.
    ''' "totalValue" to TotalValue. Missing keys leave 0, False or Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("value: {0} - points: {1}", _totalValue, _points)
    End Function
#End Region ' Overrides
End Class
End Namespace
