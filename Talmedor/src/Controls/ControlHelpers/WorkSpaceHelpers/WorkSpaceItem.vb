' Provides the abstract base for movable, selectable controls placed on a workspace. It combines
' property-change notification, selection that temporarily raises the item's z-order, and a graph
' of connections between items. Connections live in a dictionary keyed by connection point index,
' each entry holding that point's position and the items attached there. Connect, Disconnect and
' the clearing methods edit only this item's lists, while DisconnectFrom and DisconnectMeFromAll
' reach into the other item's lists as well. Cloned connection and disconnect lists record (item
' id, point index) pairs that GetClonedConnections and DisconnectFrom hand back to callers.
' Subclasses supply geometry, containment tests, cloning and save data.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Imports Talmedor.Controls.Enums
Imports Talmedor.Util.Interfaces

Namespace Controls.ControlHelpers.WorkSpaceHelpers
    ''' <summary>
    ''' Base for all classes put on the WorkSpace AKA elements which should be draggable/selectable.
    ''' </summary>
    Public MustInherit Class WorkSpaceItem
        Inherits UserControl
        Implements INotifyPropertyChangedExt, IEquatable(Of WorkSpaceItem), IComparable(Of WorkSpaceItem), ICloneable

#Region "Private"
        ''' <summary>
        ''' Holds the ZIndex the item had before it was selected, so that deselecting can restore it
        ''' after selection raised it to 10.
        ''' </summary>
        Private _zIndexBackUp As Integer
#End Region

#Region "Protected"
        Protected _id As Long
        Protected _itemName As String
        Protected _x As Double
        Protected _y As Double
        Protected _zIndex As Integer

        Protected _isSelected As Boolean
        Protected _canShowSelection As Boolean
        Protected _canBeSelected As Boolean
        Protected _canBeMoved As Boolean

        ''' <summary>
        ''' Maps each connection point index to a pair: that point's position and the items attached
        ''' at it. It starts empty, and Connect rejects any index not already present as a key, so
        ''' points must be added before anything can connect.
        ''' </summary>
        Protected _connectedItems As Dictionary(Of Integer, Tuple(Of Point, List(Of WorkSpaceItem))) = New Dictionary(Of Integer, Tuple(Of Point, List(Of WorkSpaceItem)))()

        ''' <summary>
        ''' Gates UpdateConnectedItems; when False, moving this item does not push positions to its
        ''' connected items.
        ''' </summary>
        Protected _updatesConnectedItems As Boolean
        Protected _listensToUpdatesFromConnectedItems As Boolean
        ''' <summary>
        ''' When False, UpdateConnectionPointLocations leaves the stored point positions unchanged.
        ''' </summary>
        Protected _canUpdateConnectionPoints As Boolean

        Protected _listensToRemovesFromConnectedItems As Boolean
        Protected _removesConnectedItems As Boolean

        ''' <summary>
        ''' Connections and disconnects recorded as (item id, point index) pairs.
        ''' GetClonedConnections returns the connections list only when no live connections exist,
        ''' and DisconnectFrom appends to the disconnects list.
        ''' </summary>
        Protected _clonedConnections As List(Of ItemConnection) = New List(Of ItemConnection)
        Protected _clonedDisconnects As List(Of ItemConnection) = New List(Of ItemConnection)

#End Region

#Region "INotifyProperty"
        ''' <summary>
        ''' INotifyPropertyChanged implementation
        ''' </summary>
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises PropertyChanged with extended arguments carrying both the old and the new value;
        ''' CallerMemberName fills in the calling property's name.
        ''' </summary>
        Protected Sub OnPropertyChanged(Of T)(oldVal As T, newVal As T, <Runtime.CompilerServices.CallerMemberName> Optional propName As String = vbNullString)
            RaiseEvent PropertyChanged(Me, New Util.EventArguments.PropertyChangedExtEventArgs(Of T)(oldVal:=oldVal, newVal:=newVal, propName:=propName))
        End Sub

        Protected Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propName As String = vbNullString)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Assigns newVal to the backing field and raises PropertyChanged only when the two differ
        ''' under the type's default equality comparer, and reports whether a change happened.
        ''' provideChange chooses between the extended old/new arguments and plain ones. Setting X
        ''' from 3 to 3 therefore raises nothing and returns False.
        ''' </summary>
        Protected Function SetProperty(Of T)(ByRef backingField As T, newVal As T, <Runtime.CompilerServices.CallerMemberName> Optional propName As String = vbNullString, Optional provideChange As Boolean = True)
            Dim oldVal As T = backingField
            Dim result As Boolean = False
            Dim areEqual As Boolean = EqualityComparer(Of T).Default().Equals(backingField, newVal)
            If Not areEqual Then
                backingField = newVal
                If provideChange Then
                    OnPropertyChanged(Of T)(oldVal:=oldVal, newVal:=newVal, propName:=propName)
                Else
                    OnPropertyChanged(propName)
                End If
                result = True
            End If
            Return result
        End Function

#End Region

#Region "IComparable"
        Public Overridable Function CompareTo(other As WorkSpaceItem) As Integer Implements IComparable(Of WorkSpaceItem).CompareTo
            ' Orders items by ItemName, ignoring case with the invariant culture, so "alpha" and
            ' "Alpha" compare as 0 whatever their Ids are.
            Return String.Compare(ItemName, other.ItemName, StringComparison.InvariantCultureIgnoreCase)
        End Function
#End Region

#Region "Properties"
        Public Property Id As Long
            Get
                Return _id
            End Get
            Set(value As Long)
                SetProperty(_id, value)
            End Set
        End Property

        Public Property ItemName As String
            Get
                Return _itemName
            End Get
            Set(value As String)
                SetProperty(_itemName, value)
            End Set
        End Property

        Public Property X As Double
            Get
                Return _x
            End Get
            Set(value As Double)
                SetProperty(_x, value)
            End Set
        End Property

        Public Property Y As Double
            Get
                Return _y
            End Get
            Set(value As Double)
                SetProperty(_y, value)
            End Set
        End Property

        Public Property ZIndex As Integer
            Get
                Return _zIndex
            End Get
            Set(value As Integer)
                SetProperty(_zIndex, value)
            End Set
        End Property

        Public Overridable Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                ' Does nothing when the item cannot be selected or already holds this value.
                ' Because of this, selecting twice never overwrites the z-index backup with the
                ' raised value of 10.
                If Not _canBeSelected OrElse Not _isSelected <> value Then
                    Return
                End If
                Dim wasSelected = _isSelected
                _isSelected = value
                ' The notification fires before the z-index swap, so listeners see IsSelected
                ' change before ZIndex does.
                OnPropertyChanged()
                ' Only movable items are raised; fixed items keep their ZIndex whether selected or
                ' not.
                If (Not _canBeMoved) Then
                    Return
                End If
                ' Selecting saves the current ZIndex and lifts the item to 10, and deselecting
                ' restores the saved value. An item at 3 goes to 10 when selected and back to 3
                ' when deselected.
                If wasSelected Then
                    ZIndex = _zIndexBackUp
                Else
                    _zIndexBackUp = _zIndex
                    ZIndex = 10
                End If
            End Set
        End Property

        Public Property CanShowSelection As Boolean
            Get
                Return _canShowSelection
            End Get
            Set(value As Boolean)
                SetProperty(_canShowSelection, value)
            End Set
        End Property

        Public Property CanBeSelected As Boolean
            Get
                Return _canBeSelected
            End Get
            Set(value As Boolean)
                SetProperty(_canBeSelected, value)
            End Set
        End Property

        Public Property CanBeMoved As Boolean
            Get
                Return _canBeMoved
            End Get
            Set(value As Boolean)
                SetProperty(_canBeMoved, value)
            End Set
        End Property

        Public Overridable Property ConnectedItems As Dictionary(Of Integer, Tuple(Of Point, List(Of WorkSpaceItem)))
            Get
                Return _connectedItems
            End Get
            Set(value As Dictionary(Of Integer, Tuple(Of Point, List(Of WorkSpaceItem))))
                SetProperty(_connectedItems, value)
            End Set
        End Property

        ''' <summary>
        ''' Checks whether this WorkSpaceItem has other WorkSpaceItems connected to it.
        ''' </summary>
        Public ReadOnly Property HasConnectedItems As Boolean
            Get
                ' Returns True only if at least one connection point has a non-null, non-empty
                ' item list. Points that exist but hold no items do not count.
                If _connectedItems Is Nothing OrElse _connectedItems.Count = 0 Then
                    Return False
                End If
                For Each ci In _connectedItems
                    If ci.Value.Item2 IsNot Nothing AndAlso ci.Value.Item2.Count > 0 Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        Public Property UpdatesConnectedItems As Boolean
            Get
                Return _updatesConnectedItems
            End Get
            Set(value As Boolean)
                SetProperty(_updatesConnectedItems, value)
            End Set
        End Property

        Public Property ListensToUpdatesFromConnectedItems As Boolean
            Get
                Return _listensToUpdatesFromConnectedItems
            End Get
            Set(value As Boolean)
                SetProperty(_listensToUpdatesFromConnectedItems, value)
            End Set
        End Property

        Public Property CanUpdateConnectionPoints As Boolean
            Get
                Return _canUpdateConnectionPoints
            End Get
            Set(value As Boolean)
                SetProperty(_canUpdateConnectionPoints, value)
            End Set
        End Property

        Public Property ListensToRemovesFromConnectedItems As Boolean
            Get
                Return _listensToRemovesFromConnectedItems
            End Get
            Set(value As Boolean)
                SetProperty(_listensToRemovesFromConnectedItems, value)
            End Set
        End Property

        Public Property RemovesConnectedItems As Boolean
            Get
                Return _removesConnectedItems
            End Get
            Set(value As Boolean)
                SetProperty(_removesConnectedItems, value)
            End Set
        End Property

        Public ReadOnly Property ClonedConnections As List(Of ItemConnection)
            Get
                Return _clonedConnections
            End Get
        End Property

        Public ReadOnly Property ClonedDisconnects As List(Of ItemConnection)
            Get
                Return _clonedDisconnects
            End Get
        End Property
#End Region

#Region "Delegates/Events"

        Public Event ContextMenuItemClicked(sender As Object, e As ContextMenuItemClickedEventArgs)

        Public Delegate Sub WorkSpaceItemPropertyEditedEventHandler(sender As Object, e As WorkSpaceItemPropertyEditedEventArgs)
        Public Event WorkSpaceItemPropertyEdited As WorkSpaceItemPropertyEditedEventHandler

        Public Delegate Sub RemoveMeEventHandler(sender As Object, e As EventArgs)
        Public Event RemoveMe As RemoveMeEventHandler

        Protected Sub OnWorkSpaceItemPropertyEdited(sender As Object, e As WorkSpaceItemPropertyEditedEventArgs)
            RaiseEvent WorkSpaceItemPropertyEdited(sender, e)
        End Sub

        Protected Sub OnRemoveMe(sender As Object, e As EventArgs)
            RaiseEvent RemoveMe(sender, e)
        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' Executing the command raises ContextMenuItemClicked with the command parameter wrapped
        ''' in the event arguments.
        ''' </summary>
        Public Property ContextMenuClickedCommand As Util.Commands.RelayCommand(Of Object) = New Util.Commands.RelayCommand(Of Object)(AddressOf ContextMenuClickedCommand_Execute)

        Private Sub ContextMenuClickedCommand_Execute(p As Object)
            RaiseEvent ContextMenuItemClicked(Me, New ContextMenuItemClickedEventArgs(p))
        End Sub

#End Region

#Region "Methods"
        ''' <summary>
        ''' Sets every flag before IsSelected so the selection setter sees the final CanBeSelected
        ''' and CanBeMoved values; because _canBeSelected starts False, assigning IsSelected first
        ''' would be ignored. With selected=True, zIndex=3 and canBeMoved=True, the item ends with
        ''' ZIndex 10 and a backup of 3, while the Panel attached z-index stays at 3.
        ''' </summary>
        Public Sub New(id As Long, x As Double, y As Double, zIndex As Integer, Optional name As String = "", Optional canSelect As Boolean = True, Optional selected As Boolean = False,
                       Optional canShowSelect As Boolean = True, Optional updatesConItems As Boolean = True, Optional listensToUpdates As Boolean = False,
                       Optional canUpdateConPoints As Boolean = True, Optional removesConItems As Boolean = True, Optional listensToRemoves As Boolean = False, Optional canBeMoved As Boolean = True)
            Me.X = x
            Me.Y = y
            Me.Id = id
            Me.ItemName = name
            Me.CanShowSelection = canShowSelect
            Me.CanBeSelected = canSelect

            Me.UpdatesConnectedItems = updatesConItems
            Me.ListensToUpdatesFromConnectedItems = listensToUpdates
            Me.CanUpdateConnectionPoints = canUpdateConPoints

            Me.RemovesConnectedItems = removesConItems
            Me.ListensToRemovesFromConnectedItems = listensToRemoves

            Me.CanBeMoved = canBeMoved

            Me.ZIndex = zIndex
            Panel.SetZIndex(Me, zIndex)
            Me.IsSelected = selected
        End Sub

        ''' <summary>
        ''' Performs the same setup as the other constructor but also adopts the supplied cloned
        ''' connection and disconnect lists as the same instances. A null list is replaced with an
        ''' empty one so later Add, Clear and Count calls have a list to act on.
        ''' </summary>
        Public Sub New(id As Long, x As Double, y As Double, zIndex As Integer, clonedConnections As List(Of ItemConnection), clonedDisconnects As List(Of ItemConnection),
                       Optional name As String = "", Optional canSelect As Boolean = True, Optional selected As Boolean = False, Optional canShowSelect As Boolean = True, Optional updatesConItems As Boolean = True,
                       Optional listensToUpdates As Boolean = False, Optional canUpdateConPoints As Boolean = True, Optional removesConItems As Boolean = True, Optional listensToRemoves As Boolean = False,
                       Optional canBeMoved As Boolean = True)
            Me.X = x
            Me.Y = y
            Me.Id = id
            Me.ItemName = name
            Me.CanShowSelection = canShowSelect
            Me.CanBeSelected = canSelect

            Me.UpdatesConnectedItems = updatesConItems
            Me.ListensToUpdatesFromConnectedItems = listensToUpdates
            Me.CanUpdateConnectionPoints = canUpdateConPoints

            Me.RemovesConnectedItems = removesConItems
            Me.ListensToRemovesFromConnectedItems = listensToRemoves

            Me._clonedConnections = clonedConnections
            If _clonedConnections Is Nothing Then
                _clonedConnections = New List(Of ItemConnection)
            End If

            Me._clonedDisconnects = clonedDisconnects
            If _clonedDisconnects Is Nothing Then
                _clonedDisconnects = New List(Of ItemConnection)
            End If

            Me.CanBeMoved = canBeMoved

            Me.ZIndex = zIndex
            Panel.SetZIndex(Me, zIndex)
            Me.IsSelected = selected
        End Sub

        Public MustOverride Function Clone() As Object Implements ICloneable.Clone

        Public MustOverride Function IsContainedIn(selectionRectangle As Shapes.Rectangle) As Boolean
        Public MustOverride Function IsContainedIn(selectionRectangle As Rect) As Boolean

        Public MustOverride Function IsPartiallyContainedIn(r As Shapes.Rectangle) As Boolean
        Public MustOverride Function IsPartiallyContainedIn(r As Rect) As Boolean

        Public MustOverride Function CheckContainment(r As Shapes.Rectangle) As ContainmentTypes
        Public MustOverride Function CheckContainment(r As Rect) As ContainmentTypes

        Public MustOverride Function GetSaveData() As Object
        Public MustOverride Function GetMidPoint() As Point

        ''' <summary>
        ''' Called on each connected item by UpdateConnectedItems, passing the sender and the
        ''' position of the sender's connection point the item is attached at.
        ''' </summary>
        Public MustOverride Sub UpdateConnectedItem(connectedItemSender As WorkSpaceItem, newConnectionPointPosition As Point)

        ''' <summary>
        ''' Connects this Item with the given Item and the given ConnectionPoint.
        ''' Throws an ArgumentException if the Connecting is not possible.
        ''' </summary>
        Public Overridable Sub Connect(wsi As WorkSpaceItem, connectionPointIndex As Integer)
            ' Rejects the connection when this item already holds wsi at any point, not just the
            ' requested one, so Connect never places an item at two points. Only this item's list
            ' is updated; wsi's lists are left as they are.
            If Me._connectedItems.ContainsKey(connectionPointIndex) Then
                Dim conPInd = -1
                If MaintainsConnectionWith(wsi, conPInd) Then
                    Throw New ArgumentException(String.Format("This WorkSpaceItem with id '{0}' already maintains a connection with the supplied item '({1})' at the connection point index '{2}'!", Me._id, wsi.ToString, conPInd), "wsi")
                End If
                Me._connectedItems(connectionPointIndex).Item2.Add(wsi)
            Else
                Throw New ArgumentException(String.Format("This WorkSpaceItem with id '{0}' does not own a connection point with index '{1}'!", Me._id, connectionPointIndex), "connectionPointIndex")
            End If
        End Sub

        ''' <summary>
        ''' Disconnects the given WorkSpaceItem from this one.
        ''' Returns the indices of the ConnectionPoints to which it was connected.
        ''' </summary>
        Public Overridable Function Disconnect(wsi As WorkSpaceItem) As List(Of Integer)
            ' Removes wsi from every point's list and returns the keys where it was found, in
            ' dictionary enumeration order. An empty result means it was not connected. Only this
            ' item's lists change.
            Dim disconnectedPointIndices As New List(Of Integer)
            For Each conI In _connectedItems
                If conI.Value.Item2.Remove(wsi) Then
                    disconnectedPointIndices.Add(conI.Key)
                End If
            Next
            Return disconnectedPointIndices
        End Function

        ''' <summary>
        ''' Calls Disconnect on the given WorkSpaceItem and adds its result to the Disconnectresults of this WorkSpaceItem (if needed).
        ''' Disconnects the given Item from this Item.
        ''' </summary>
        Public Overridable Sub DisconnectFrom(wsi As WorkSpaceItem)
            ' Asks wsi to drop this item from its own lists, then records one (wsi.Id, point
            ' index) pair for each point it was removed from. If wsi held this item at points 0
            ' and 2, two entries are added. This item's own lists are not touched.
            Dim res = wsi.Disconnect(Me)
            For Each dRes In res
                _clonedDisconnects.Add(New ItemConnection(wsi.Id, dRes))
            Next
        End Sub

        ''' <summary>
        ''' Clears the Disconnect list.
        ''' </summary>
        Public Overridable Sub ClearDisconnects()
            ' Only the disconnect record is emptied; live connections are unaffected.
            _clonedDisconnects.Clear()
        End Sub

        ''' <summary>
        ''' Disconnects this Item from all Items connected on the given ConnectionPointIndex.
        ''' Throws an ArgumentException if the supplied connectionPointIndex is not valid.
        ''' </summary>
        Public Overridable Sub DisconnectAllFrom(connectionPointIndex As Integer)
            If Me._connectedItems.ContainsKey(connectionPointIndex) Then
                ' Clears the list in place, keeping the point and its position; the removed items'
                ' own lists are not touched.
                Me._connectedItems(connectionPointIndex).Item2.Clear()
            Else
                Throw New ArgumentException(String.Format("This {0} instance does not own a connection point with index '{1}'!", Me.GetType(), connectionPointIndex), "connectionPointIndex")
            End If
        End Sub

        ''' <summary>
        ''' Disconnects all connected items from this Item.
        ''' </summary>
        Public Overridable Sub DisconnectAll()
            For Each item In _connectedItems
                ' Empties each point's list but keeps every point and position, so Connect can
                ' reuse the indices; other items' lists are not touched.
                item.Value.Item2.Clear()
            Next
        End Sub

        ''' <summary>
        ''' Disconnects this Item from all connected items.
        ''' </summary>
        Public Overridable Sub DisconnectMeFromAll()
            ' Notifies every connected item first, while the lists still name them, then clears
            ' this item's own lists. Clearing first would leave nothing to notify.
            For Each item In _connectedItems
                For Each cwsi In item.Value.Item2
                    cwsi.Disconnect(Me)
                Next
            Next
            DisconnectAll()
        End Sub

        ''' <summary>
        ''' Checks whether this Item maintains a Connection with the given Item.
        ''' Sets the connectionPointIndex accordingly (when connected). 
        ''' </summary>
        Public Overridable Function MaintainsConnectionWith(wsi As WorkSpaceItem, Optional ByRef connectionPointIndex As Integer = -1) As Boolean
            ' Reports the first point, in enumeration order, whose list contains wsi. The ByRef
            ' index is set to -1 when there is no match.
            For Each item In _connectedItems
                If item.Value.Item2.Contains(wsi) Then
                    connectionPointIndex = item.Key
                    Return True
                End If
            Next
            connectionPointIndex = -1
            Return False
        End Function

        Public Overridable Sub UpdateConnectionPointLocations(delta As Point)
            If Not _canUpdateConnectionPoints Then
                Return
            End If
            ' Shifts every stored point position by delta, replacing each Tuple because tuples are
            ' immutable. The loop uses 0 to Count-1 as keys, so it relies on the points being
            ' keyed contiguously from 0. A point at (10, 5) moved by (2, -1) becomes (12, 4).
            For i = 0 To _connectedItems.Count - 1
                _connectedItems(i) = New Tuple(Of Point, List(Of WorkSpaceItem))(New Point(_connectedItems(i).Item1.X + delta.X, _connectedItems(i).Item1.Y + delta.Y), _connectedItems(i).Item2)
            Next
        End Sub

        ''' <summary>
        ''' Updates the connected items with the new location of the selected item. (Dragged)
        ''' </summary>
        Public Overridable Sub UpdateConnectedItems()
            If Not _updatesConnectedItems Then
                Return
            End If
            ' Each attached item receives this item and the current position of the point it hangs
            ' on. Calling UpdateConnectionPointLocations beforehand gives the attached items the
            ' moved positions.
            For Each ci In _connectedItems
                For Each citem In ci.Value.Item2
                    citem.UpdateConnectedItem(Me, ci.Value.Item1)
                Next
            Next
        End Sub

        Public Overridable Function GetClonedConnections() As List(Of ItemConnection)
            ' Builds one (connected item Id, point index) pair per live connection. When there are
            ' none, it returns the stored cloned list itself, so callers get that same instance
            ' rather than a copy. With item 7 attached at point 1, the result holds the single
            ' pair (7, 1).
            Dim res As New List(Of ItemConnection)
            For Each cI In _connectedItems
                Dim curId As Integer = cI.Key
                For Each cwsi In cI.Value.Item2
                    res.Add(New ItemConnection(cwsi.Id, curId))
                Next
            Next
            If res.Count = 0 AndAlso _clonedConnections.Count <> 0 Then
                res = _clonedConnections
            End If
            Return res
        End Function

        Public Overrides Function ToString() As String
            ' Formats as "id: (x, y)" with the coordinates rounded to two decimals; id 4 at
            ' (1.236, 5) gives "4: (1.24, 5)".
            Return String.Format("{0}: ({1}, {2})", _id, System.Math.Round(_x, 2), System.Math.Round(_y, 2))
        End Function

        Public Overridable Overloads Function Equals(other As WorkSpaceItem) As Boolean Implements IEquatable(Of WorkSpaceItem).Equals
            ' Identity is by Id alone, so two items with equal Ids are equal even if their names
            ' or positions differ. List Remove and Contains in the connection methods go through
            ' this comparison.
            Return _id = other.Id
        End Function

#End Region
    End Class
End Namespace
