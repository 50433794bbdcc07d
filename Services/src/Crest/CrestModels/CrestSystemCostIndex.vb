' One cost index entry of an industry system: a Single index value tied to an activity id and
' name, bound to the "costIndex", "activityID" and "activityName" keys.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels
    <DataContract()>
    <Serializable()>
    Public Class CrestSystemCostIndex
        ''' <summary>
        ''' Single keeps about seven significant digits, so the index is an approximate binary
        ''' value, unlike the exact Decimal prices of the market models.
        ''' </summary>
        Private _costIndex As Single
        <DataMember(Name:="costIndex")>
        Public Property CostIndex() As Single
            Get
                Return _costIndex
            End Get
            Friend Set(ByVal value As Single)
                _costIndex = value
            End Set
        End Property

        Private _activityId As Integer
        <DataMember(Name:="activityID")>
        Public Property ActivityId() As Integer
            Get
                Return _activityId
            End Get
            Friend Set(ByVal value As Integer)
                _activityId = value
            End Set
        End Property

        Private _activityName As String
        <DataMember(Name:="activityName")>
        Public Property ActivityName() As String
            Get
                Return _activityName
            End Get
            Friend Set(ByVal value As String)
                _activityName = value
            End Set
        End Property

        ''' <summary>
        ''' Example: activity "Manufacturing" with index 0.05 gives "Manufacturing: 0.05".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1}", _activityName, _costIndex)
        End Function
    End Class
End Namespace
