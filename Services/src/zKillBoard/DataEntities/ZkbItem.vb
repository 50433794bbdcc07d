Namespace zKillBoard.DataEntities
''' <summary>
''' The Victim portion of each individual kill includes an items[] structure which contains the items lost in each kill, stored here.
''' </summary>
<Serializable>
Public Class ZkbItem

#Region "Properties"

    ''' <summary>
    ''' Item type ID.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("item_type_id")>
    Public Property TypeId As Integer

    ''' <summary>
    ''' Item flag.
    ''' </summary>
    Public Property Flag As Integer

    ''' <summary>
    ''' Quantity dropped.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("quantity_dropped")>
    Public Property QtyDropped As Integer

    ''' <summary>
    ''' Quantity destroyed.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("quantity_destroyed")>
    Public Property QtyDestroyed As Integer

    ''' <summary>
    ''' Whether the item was a single of this type.
    ''' </summary>
    Public Property Singleton As Boolean

    ''' <summary>
    ''' Wrapper for Singleton.
    ''' </summary>
    Public WriteOnly Property SingletonString As String
        Set
            ' Only "1" sets Singleton to True. Any other string, including Nothing, sets it to
            ' False.
            Singleton = Value = "1"
        End Set
    End Property
#End Region ' Properties

#Region "Overrides"
    ''' <summary>
    ''' Returns the ItemTypeId, and the quantity destroyed and dropped.
    ''' </summary>
    ''' <returns>Item info.</returns>
    Public Overrides Function ToString() As String
        ' Flag and Singleton have no JsonProperty, so they bind by name, e.g. "flag" and
        ' "singleton". Missing quantities stay at 0.
        Return String.Format("{0} - destroyed: {1}; dropped: {2}", _typeId, _qtyDestroyed, _qtyDropped)
    End Function
#End Region ' Overrides

End Class
End Namespace
