' Describes workspace actions as read-only records over a list of target items. A base class holds
' the items, one subclass tags them with an add-or-remove action type, and another carries the
' vector they were moved by. Each overrides ToString with a short summary.
Imports System.Windows

Namespace Controls.ControlHelpers.WorkSpaceHelpers
    Public MustInherit Class WsAction
        Protected ReadOnly _targetItems As IList(Of WorkSpaceItem)

        Public ReadOnly Property TargetItems As IList(Of WorkSpaceItem)
            Get
                Return _targetItems
            End Get
        End Property

        ''' <summary>
        ''' A null list is replaced with an empty one, so TargetItems and the ToString overrides can
        ''' always read Count.
        ''' </summary>
        Public Sub New(items As IList(Of WorkSpaceItem))
            If items Is Nothing Then
                _targetItems = New List(Of WorkSpaceItem)
            Else
                _targetItems = items
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}", _targetItems.Count)
        End Function
    End Class

    Public Class WsItemAddOrRemove
        Inherits WsAction

        Private ReadOnly _actionType As Enums.WsiActions

        Public ReadOnly Property ActionType As Enums.WsiActions
            Get
                Return _actionType
            End Get
        End Property

        ''' <summary>
        ''' The action type is fixed at construction and tells consumers whether the targets were
        ''' added or removed.
        ''' </summary>
        Public Sub New(items As IList(Of WorkSpaceItem), t As Enums.WsiActions)
            MyBase.New(items)
            _actionType = t
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0} - Count: {1})", ActionType.ToString(), _targetItems.Count)
        End Function
    End Class

    Public Class WsItemMove
        Inherits WsAction

        Private ReadOnly _delta As Vector

        Public ReadOnly Property Delta As Vector
            Get
                Return _delta
            End Get
        End Property

        ''' <summary>
        ''' Delta is the single displacement applied to all target items; ToString shows only this
        ''' vector, for example "(2, -1)".
        ''' </summary>
        Public Sub New(items As IList(Of WorkSpaceItem), delta As Vector)
            MyBase.New(items)
            _delta = delta
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("({0}, {1})", _delta.X, _delta.Y)
        End Function
    End Class
End Namespace
