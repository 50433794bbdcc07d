' Represents a line drawn between two points on a tactical map workspace, a jump-bridge variant of
' it, and the plain data classes used to save both. The start point lives in the base item's _x
' and _y. The end is kept as an offset from the start in _x2 and _y2, so the absolute end is _x2 +
' _x, _y2 + _y. Two connection points, keyed 0 for the start and 1 for the end, let connected
' items drag either end through UpdateConnectedItem. Clone and GetSaveData both turn the offset
' back into absolute coordinates, and the data classes store the end that way.
Imports Near.Models.TacticalMap.GateCamp
Imports Talmedor.Collections
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Controls.Enums
Imports System.ComponentModel
Imports Near.Core.Entities.KillBoardEntities
Imports System.Windows
Namespace Models.TacticalMap

    ''' <summary>
    ''' A workspace item drawn as a straight segment. Selection and containment test only its two
    ''' endpoints, not the line between them.
    ''' </summary>
    Public Class TacticalGate
        Inherits WorkSpaceItem


#Region "Memeber Variables"
        ''' <summary>
        ''' X1 and Y1 are not read by any method here; the start point used for drawing, containment
        ''' and saving is the base item's _x and _y.
        ''' </summary>
        Protected _x1 As Double = 0
        Protected _y1 As Double = 0
        ''' <summary>
        ''' Offset of the end point from the start, not an absolute position; a start of (10, 10)
        ''' and a target of (30, 15) give _x2 = 20, _y2 = 5.
        ''' </summary>
        Protected _x2 As Double
        Protected _y2 As Double
        Protected _lineThickness As Double
#End Region
        Private _gateInformation As TacticalGateInformation
        Private _gate1 As GateKills
        Private _gate2 As GateKills
        ''' <summary>
        ''' Starts as an empty collection, so Kills is not Nothing unless a caller assigns it.
        ''' </summary>
        Private _kills As New ThreadSafeObservableCollection(Of KillMail)
        Private _isGateCamped As Boolean

#Region "Properties"
        Public Property X1() As Double
            Get
                Return _x1
            End Get
            Set(value As Double)
                SetProperty(_x1, value)
            End Set
        End Property

        Public Property Y1() As Double
            Get
                Return _y1
            End Get
            Set(value As Double)
                SetProperty(_y1, value)
            End Set
        End Property

        Public Property X2() As Double
            Get
                Return _x2
            End Get
            Set(value As Double)
                SetProperty(_x2, value)
            End Set
        End Property

        Public Property Y2() As Double
            Get
                Return _y2
            End Get
            Set(value As Double)
                SetProperty(_y2, value)
            End Set
        End Property

        Public Property LineThickness As Double
            Set(value As Double)
                SetProperty(_lineThickness, value)
            End Set
            Get
                Return _lineThickness
            End Get
        End Property

        Public Property GateInformation As TacticalGateInformation
            Set(value As TacticalGateInformation)
                SetProperty(_gateInformation, value)
            End Set
            Get
                Return _gateInformation
            End Get
        End Property

        Public Property Gate1 As GateKills
            Set(value As GateKills)
                SetProperty(_gate1, value)
            End Set
            Get
                Return _gate1
            End Get
        End Property

        Public Property Gate2 As GateKills
            Set(value As GateKills)
                SetProperty(_gate2, value)
            End Set
            Get
                Return _gate2
            End Get
        End Property

        Public Property Kills As ThreadSafeObservableCollection(Of KillMail)
            Get
                Return _kills
            End Get
            Set(value As ThreadSafeObservableCollection(Of KillMail))
                SetProperty(_kills, value)
            End Set
        End Property

        Public Property IsGateCamped As Boolean
            Get
                Return _isGateCamped
            End Get
            Set(value As Boolean)
                SetProperty(_isGateCamped, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Passes the start point to the base item and converts the target into an offset.
        ''' Connection point 0 records the start and point 1 the absolute target, each with an empty
        ''' list of attached items; these keys are what UpdateConnectedItem loops over.
        ''' </summary>
        Public Sub New(id As Long,
                       n As String,
                       startPoint As Point,
                       targetPoint As Point,
                       lineThickness As Double)
            MyBase.New(id, startPoint.X, startPoint.Y, 0, n, False, False, False, False, True, False, False, True, False)


            _x2 = targetPoint.X - startPoint.X
            _y2 = targetPoint.Y - startPoint.Y
            _lineThickness = lineThickness

            _connectedItems.Add(0, New Tuple(Of Point, List(Of WorkSpaceItem))(New Point(_x, _y), New List(Of WorkSpaceItem)))
            _connectedItems.Add(1, New Tuple(Of Point, List(Of WorkSpaceItem))(New Point(targetPoint.X, targetPoint.Y), New List(Of WorkSpaceItem)))

        End Sub


        ''' <summary>
        ''' Same setup as the other constructor, but also hands cloned connection and disconnect
        ''' lists to the base item; Clone and the jump bridge constructors go through here.
        ''' </summary>
        Public Sub New(id As Long,
                       n As String,
                       startPoint As Point,
                       targetPoint As Point,
                       lineThickness As Double,
                       clonedConnections As List(Of ItemConnection),
                       clonedDisconnects As List(Of ItemConnection))
            MyBase.New(id, startPoint.X, startPoint.Y, 0, clonedConnections, clonedDisconnects, n, False, False, False, False, True, False, False, True, False)

            _x2 = targetPoint.X - startPoint.X
            _y2 = targetPoint.Y - startPoint.Y
            _lineThickness = lineThickness

            _connectedItems.Add(0, New Tuple(Of Point, List(Of WorkSpaceItem))(New Point(_x, _y), New List(Of WorkSpaceItem)))
            _connectedItems.Add(1, New Tuple(Of Point, List(Of WorkSpaceItem))(New Point(targetPoint.X, targetPoint.Y), New List(Of WorkSpaceItem)))

        End Sub


#Region "Clone"

        ''' <summary>
        ''' Passes the absolute end point, which the constructor turns back into an offset, so the
        ''' copy keeps the same geometry.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New TacticalGate(_id, _itemName, New Point(_x, _y), New Point(_x2 + _x, _y2 + _y), _lineThickness, GetClonedConnections, _clonedDisconnects)
        End Function

#End Region

#Region "Object Containment"

        ''' <summary>
        ''' Full when both endpoints lie in r, Partial when exactly one does, otherwise None. Full
        ''' is tested first because a fully contained segment would also pass the partial test.
        ''' </summary>
        Public Overrides Function CheckContainment(r As System.Windows.Rect) As Talmedor.Controls.Enums.ContainmentTypes
            Dim cp As ContainmentTypes

            If IsContainedIn(r) Then
                cp = ContainmentTypes.Full
            ElseIf (IsPartiallyContainedIn(r)) Then
                cp = ContainmentTypes.Partial
            Else
                cp = ContainmentTypes.None
            End If

            Return cp

        End Function

        Public Overrides Function CheckContainment(r As System.Windows.Shapes.Rectangle) As Talmedor.Controls.Enums.ContainmentTypes
            ' Builds the selection Rect from the shape's attached Canvas left and top plus its
            ' size; the other Rectangle overloads below do the same.
            Dim selectionRect As New Windows.Rect(Windows.Controls.Canvas.GetLeft(r), Windows.Controls.Canvas.GetTop(r), r.Width, r.Height)
            Return CheckContainment(selectionRect)
        End Function

        ''' <summary>
        ''' Both the start and the absolute end must fall inside the rectangle; a segment that only
        ''' crosses it with both ends outside is not contained.
        ''' </summary>
        Public Overrides Function IsContainedIn(selectionRectangle As System.Windows.Rect) As Boolean

            If selectionRectangle.Contains(_x, _y) AndAlso selectionRectangle.Contains(_x2 + _x, _y2 + _y) Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Overrides Function IsContainedIn(selectionRectangle As System.Windows.Shapes.Rectangle) As Boolean
            Dim selectionRect As New Windows.Rect(Windows.Controls.Canvas.GetLeft(selectionRectangle), Windows.Controls.Canvas.GetTop(selectionRectangle), selectionRectangle.Width, selectionRectangle.Height)
            Return IsContainedIn(selectionRect)
        End Function

        ''' <summary>
        ''' True if either endpoint is inside r, so it also returns True for a fully contained
        ''' segment.
        ''' </summary>
        Public Overrides Function IsPartiallyContainedIn(r As System.Windows.Rect) As Boolean
            Return r.Contains(_x, _y) OrElse r.Contains(_x2 + _x, _y2 + _y)
        End Function

        Public Overrides Function IsPartiallyContainedIn(r As System.Windows.Shapes.Rectangle) As Boolean
            Return IsPartiallyContainedIn(New Windows.Rect(Windows.Controls.Canvas.GetLeft(r), Windows.Controls.Canvas.GetTop(r), r.Width, r.Height))
        End Function



#End Region

#Region "Serialization"

        ''' <summary>
        ''' Writes the end as an absolute point, so TacticalGateData.X2 and Y2 differ in meaning
        ''' from this class's X2 and Y2.
        ''' </summary>
        Public Overrides Function GetSaveData() As Object
            Return New TacticalGateData(_id, _itemName, _x, _y, _x2 + _x, _y2 + _y, _lineThickness, GetClonedConnections())
        End Function

        ''' <summary>
        ''' Averages the start and the absolute end: start (10, 10) with offset (20, 4) gives end
        ''' (30, 14) and midpoint (20, 12).
        ''' </summary>
        Public Overrides Function GetMidPoint() As Point
            Return New Point((_x + _x2 + _x) / 2, (_y + _y2 + _y) / 2)
        End Function

        ''' <summary>
        ''' Acts only when the item listens for updates. It scans connection points 0 and 1 for the
        ''' sender and moves whichever end the sender is attached to; if the sender sits on both,
        ''' both branches run in order.
        ''' </summary>
        Public Overrides Sub UpdateConnectedItem(connectedItemSender As WorkSpaceItem, newConnectionPointPosition As Point)
            ' Check to see if this Item is listening for updates
            If _listensToUpdatesFromConnectedItems Then
                ' Loop through the connected item's connections to determine which
                ' connection point is connected to the sender item
                For connectionPointIndex = 0 To _connectedItems.Count - 1
                    ' Check to see if the connection point contains our connected item Sender
                    If _connectedItems(connectionPointIndex).Item2.Contains(connectedItemSender) Then
                        ' We found which connection contains our Sender so lets update it's point
                        If connectionPointIndex = 0 Then
                            ' Moving the start must leave the end where it was, so the offset is
                            ' reduced by the start's movement. With start (10, 10), offset (20, 0)
                            ' and end (30, 10), moving the start to (15, 12) gives delta (5, 2)
                            ' and offset (15, -2), and the end is still (30, 10).
                            Dim oldConnectionPointPosition = New Point(_x, _y)
                            Dim connectionPointMovementDelta As New Point(newConnectionPointPosition.X - oldConnectionPointPosition.X, newConnectionPointPosition.Y - oldConnectionPointPosition.Y)

                            ' Update the gates position
                            X = newConnectionPointPosition.X
                            Y = newConnectionPointPosition.Y

                            ' Update the Target Point
                            X2 -= connectionPointMovementDelta.X
                            Y2 -= connectionPointMovementDelta.Y

                            ' Update our connected items point
                            _connectedItems(connectionPointIndex) = New Tuple(Of Point, List(Of WorkSpaceItem))(New Point(_x, _y), _connectedItems(connectionPointIndex).Item2)

                        ElseIf connectionPointIndex = 1 Then
                            ' Update the Target Point
                            X2 = newConnectionPointPosition.X - _x
                            Y2 = newConnectionPointPosition.Y - _y
                            ' Only the offset changes here, recomputed from the new absolute end;
                            ' the start and point 0 stay put. The stored point for connection 1 is
                            ' rebuilt from the new offset.
                            _connectedItems(connectionPointIndex) = New Tuple(Of Point, List(Of WorkSpaceItem))(New Point(_x2 + _x, _y2 + _y), _connectedItems(connectionPointIndex).Item2)

                        End If
                    End If

                Next

            End If

        End Sub

        ''' <summary>
        ''' Shows the name and both endpoints in absolute coordinates, each rounded to two decimals.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _itemName & ":  (" & Math.Round(_x, 2).ToString & ", " & Math.Round(_y, 2).ToString & ") - (" & Math.Round(_x2 + _x, 2).ToString & ", " & Math.Round(_y2 + _y, 2).ToString & ")"
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Saved form of a gate. Unlike TacticalGate, X2 and Y2 here hold the absolute end point, as
    ''' written by GetSaveData.
    ''' </summary>
    Public Class TacticalGateData
        Inherits TacticalMapItemDataBase

#Region "Member Variables"
        Protected _x2 As Double
        Protected _y2 As Double
        ''' <summary>
        ''' The default of 4 matches the check in ShouldSerializeLineThickness, so a gate with this
        ''' thickness saves without it.
        ''' </summary>
        Protected _lineThickness As Double = 4
#End Region

#Region "Properties"

        Public Property X2() As Double
            Get
                Return _x2
            End Get
            Set(value As Double)
                SetProperty(_x2, value)
            End Set
        End Property

        Public Property Y2() As Double
            Get
                Return _y2
            End Get
            Set(value As Double)
                SetProperty(_y2, value)
            End Set
        End Property

        Public Property LineThickness As Double
            Set(value As Double)
                SetProperty(_lineThickness, value)
            End Set
            Get
                Return _lineThickness
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Allows creation with no arguments; the thickness then stays at the default 4 and the
        ''' coordinates at zero.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(id As Long,
                       n As String,
                       x As Double,
                       y As Double,
                       x2 As Double,
                       y2 As Double,
                       lineThickness As Double,
                       connections As List(Of ItemConnection))
            MyBase.New(id, n, x, y, connections)
            _x2 = x2
            _y2 = y2
            _lineThickness = lineThickness
        End Sub

        ''' <summary>
        ''' Compares the Euclidean distance from (0, 0) for the start and the end. On a tie the end
        ''' is returned because the test is strictly less-than. For (3, 4) and (6, 8), the distances
        ''' 5 and 10 pick (3, 4).
        ''' </summary>
        Public Overrides Function GetPointClosestToOrigin() As Point
            Return IIf(GetDistanceToOrigin(New Point(_x, _y)) < GetDistanceToOrigin(New Point(_x2, _y2)), New Point(_x, _y), New Point(_x2, _y2))
        End Function

        Private Function GetDistanceToOrigin(p As Point) As Double
            Return Math.Sqrt(Math.Pow(p.X, 2) + Math.Pow(p.Y, 2))
        End Function

        ''' <summary>
        ''' Follows the .NET ShouldSerialize naming pattern. It returns False only for the default
        ''' thickness of 4, so serializers that honour the pattern omit the value.
        ''' </summary>
        Public Function ShouldSerializeLineThickness() As Boolean

            Return If(_lineThickness = 4, False, True)
        End Function

        Public Overrides Function ToString() As String
            ' Unlike TacticalGate.ToString, prefixes the id and prints X2 and Y2 directly, since
            ' they are already absolute.
            Return _id & " - " & _itemName & ":  (" & Math.Round(_x, 2).ToString & ", " & Math.Round(_y, 2).ToString & ") - (" & Math.Round(_x2, 2).ToString & ", " & Math.Round(_y2, 2).ToString & ")"
        End Function

    End Class


    ''' <summary>
    ''' A gate line that is selectable, shows its selection, sits at Z index 1, and reports every
    ''' property change as a workspace edit.
    ''' </summary>
    Public Class TacticalJumpBridge
        Inherits TacticalGate

        Public Sub New(id As Long,
                       n As String,
                       startPoint As Point,
                       targetPoint As Point,
                       lineThickness As Double)
            ' Chains with Nothing for both connection lists, leaving their handling to the base
            ' constructors.
            Me.New(id, n, startPoint, targetPoint, lineThickness, Nothing, Nothing)
        End Sub

        Public Sub New(id As Long,
                       n As String,
                       startPoint As Point,
                       targetPoint As Point,
                       lineThickness As Double,
                       clonedConnections As List(Of ItemConnection),
                       clonedDisconnects As List(Of ItemConnection))
            MyBase.New(id, n, startPoint, targetPoint, lineThickness, clonedConnections, clonedDisconnects)
            ' Set after the base constructor so these values replace whatever the base item set
            ' up.
            Me.CanBeSelected = True
            Me.CanShowSelection = True
            Me.ZIndex = 1
        End Sub

#Region "Clone"

        ''' <summary>
        ''' Overridden so copies stay jump bridges rather than plain gates; the geometry conversion
        ''' matches TacticalGate.Clone.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New TacticalJumpBridge(_id, _itemName, New Point(_x, _y), New Point(_x2 + _x, _y2 + _y), _lineThickness, GetClonedConnections, _clonedDisconnects)
        End Function

#End Region

        ''' <summary>
        ''' Same absolute end conversion as TacticalGate.GetSaveData, but produces
        ''' TacticalJumpBridgeData so the saved item keeps its type.
        ''' </summary>
        Public Overrides Function GetSaveData() As Object
            Return New TacticalJumpBridgeData(_id, _itemName, _x, _y, _x2 + _x, _y2 + _y, _lineThickness, GetClonedConnections())
        End Function

        ''' <summary>
        ''' Forwards every PropertyChanged raised by the base as an edit event carrying the same
        ''' property name.
        ''' </summary>
        Private Sub TacticalJumpBridge_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles MyBase.PropertyChanged
            OnWorkSpaceItemPropertyEdited(Me, New WorkSpaceItemPropertyEditedEventArgs(e.PropertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Adds no fields; it lets saved jump bridges be told apart from saved gates.
    ''' </summary>
    Public Class TacticalJumpBridgeData
        Inherits TacticalGateData

        Public Sub New()
        End Sub

        Public Sub New(id As Long,
                       n As String,
                       x As Double,
                       y As Double,
                       x2 As Double,
                       y2 As Double,
                       lineThickness As Double,
                       connections As List(Of ItemConnection))
            MyBase.New(id, n, x, y, x2, y2, lineThickness, connections)

        End Sub
    End Class

End Namespace
