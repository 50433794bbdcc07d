' Code-behind for a zoomable, scrollable WPF canvas whose items can be clicked, rubber-band
' selected with Ctrl, dragged, deleted, and undone or redone. Items arrive through ItemsSource.
' Its CollectionChanged handler attaches mouse handlers and key bindings to each item and records
' adds and removes on an undo stack, unless the _disableCollectionChangedUndoRedo flag is set by
' code that records its own entry. The content area is a grid of MinimumContentWidth by
' MinimumContentHeight cells tracked in _expansionMatrix: NeedsResize grows the grid when items
' land outside it and trims empty outer rows and columns, folding the size change into the undo
' record. Drags are batched by a 750 ms keep-alive timer into one move record, and UndoAction and
' RedoAction replay each record type by pairing item moves with inverse Expand and Shrink calls.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Management
Imports System.Timers
Imports System.Windows.Media.Animation
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util
Imports Talmedor.Util.Commands
Imports DrawingPoint = System.Drawing.Point
Imports WindowsPoint = System.Windows.Point

Namespace Controls
    Partial Public Class WorkSpace

#Region "Private Properties"

        ''' <summary>
        ''' Anchor corner of the Ctrl rubber-band rectangle, in list-box coordinates; it is set on
        ''' mouse down and read on every preview move to size the rectangle.
        ''' </summary>
        Private _mouseDownPos As WindowsPoint
        ''' <summary>
        ''' Item that began the current drag; WorkSpaceItem_MouseMove moves items only for events
        ''' raised by this same item, so move events from other items are ignored.
        ''' </summary>
        Private _mouseDownElement As WorkSpaceItem
        ''' <summary>
        ''' True from an item's mouse down until a mouse up on that item or on the zoom control.
        ''' While it is True, further item mouse downs are ignored and every item mouse move resets
        ''' _unselectStopWatch.
        ''' </summary>
        Private _mouseDragging As Boolean
        ''' <summary>
        ''' Last pointer position during a drag, updated on each move so each drag vector is the
        ''' step since the previous event, not since the press. Example: a press at (10,10) followed
        ''' by moves to (14,10) and then (20,12) gives drags of (4,0) and (6,2).
        ''' </summary>
        Private _wsiMouseDown As WindowsPoint
        ''' <summary>
        ''' Started when an already selected item is pressed. WorkSpaceItem_MouseUp deselects the
        ''' item if the watch reads between 1 and 1500 ms, and any drag move resets it to 0, so only
        ''' a still click on a selected item toggles it off.
        ''' </summary>
        Private ReadOnly _unselectStopWatch As New Stopwatch()
        ''' <summary>
        ''' Set once a drag has actually moved items. The mouse-up handlers run the Move path of
        ''' NeedsResize only when it is set, then clear it.
        ''' </summary>
        Private _validMove As Boolean
        ''' <summary>
        ''' When True, starting a drag keeps the other selected items selected so the whole
        ''' selection moves together. It is set by a rubber band that caught items, by a click
        ''' without movement, or by holding Ctrl while dragging, and cleared when nothing is left
        ''' selected.
        ''' </summary>
        Private _ctrlSelected As Boolean

        ''' <summary>
        ''' Undo history of WsAction records. Each user operation pushes one record, NeedsResize may
        ''' swap the top record for a WsResize, and pushing a new user action clears _redoStack.
        ''' </summary>
        Private ReadOnly _undoStack As New Stack(Of WsAction)
        Private ReadOnly _redoStack As New Stack(Of WsAction)
        ''' <summary>
        ''' Created once per drag run by DelayedMove750; its callback pushes the accumulated move
        ''' onto _undoStack.
        ''' </summary>
        Private _keepAliveTimer750 As KeepAliveTimer
        ''' <summary>
        ''' While True, ItemsSource_CollectionChanged still attaches or detaches item handlers but
        ''' records nothing and leaves the redo stack alone. Code that changes the collection and
        ''' records its own entry sets this flag around the change.
        ''' </summary>
        Private _disableCollectionChangedUndoRedo As Boolean
        ''' <summary>
        ''' Sum of the drag vectors since the current keep-alive timer was created; the timer
        ''' callback stores it in a WsItemMove and resets it to zero.
        ''' </summary>
        Private _delta As New Vector

        ''' <summary>
        ''' Grid with one cell per MinimumContentWidth by MinimumContentHeight block of content,
        ''' recording which item Ids lie fully or partly in each cell. CheckAndGetShrinkOperations
        ''' reads it to find empty outer rows and columns. It is created lazily by
        ''' InitializeExpansionAndShrink and rebuilt by ExpandToFit and by a Reset.
        ''' </summary>
        Private _expansionMatrix As ExpansionMatrix
        ''' <summary>
        ''' Maps a (row, column) offset around the content area, each -1, 0 or 1, to the side flags
        ''' of that region. X holds the row and Y the column, matching the key built in
        ''' GetExpansionAreas. Example: (-1, 1) is the region above and to the right, so it maps to
        ''' Top Or Right.
        ''' </summary>
        Private ReadOnly _expansionAreas As Dictionary(Of WindowsPoint, Enums.ExpansionAreas) = New Dictionary(Of WindowsPoint, Enums.ExpansionAreas) From
            {
                {New WindowsPoint(-1, -1), Enums.ExpansionAreas.Left Or Enums.ExpansionAreas.Top},
                {New WindowsPoint(-1, 0), Enums.ExpansionAreas.Top},
                {New WindowsPoint(-1, 1), Enums.ExpansionAreas.Top Or Enums.ExpansionAreas.Right},
                {New WindowsPoint(0, -1), Enums.ExpansionAreas.Left},
                {New WindowsPoint(0, 0), Enums.ExpansionAreas.ContentArea},
                {New WindowsPoint(0, 1), Enums.ExpansionAreas.Right},
                {New WindowsPoint(1, -1), Enums.ExpansionAreas.Left Or Enums.ExpansionAreas.Bottom},
                {New WindowsPoint(1, 0), Enums.ExpansionAreas.Bottom},
                {New WindowsPoint(1, 1), Enums.ExpansionAreas.Right Or Enums.ExpansionAreas.Bottom}
            }

        ''' <summary>
        ''' Kept so that a new scroll request can stop a running animation before starting its own;
        ''' both scroll methods stop both storyboards.
        ''' </summary>
        Private _scrollToCentreStoryboard As Storyboard
        Private _scrollToOffsetStoryboard As Storyboard

#End Region

#Region "Public Properties"

#Region "Undo/Redo properties"

        ''' <summary>
        ''' Set through SetExpansion. When False, Expand and Shrink return without changing the
        ''' size, the matrix or any item position.
        ''' </summary>
        Private _canExpand As Boolean = True

        Public ReadOnly Property UndoItemsCount As Integer
            Get
                Return _undoStack.Count
            End Get
        End Property
        Public ReadOnly Property RedoItemsCount As Integer
            Get
                Return _redoStack.Count
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Read by WorkSpaceItem_MouseMove; when False, dragging an item moves nothing.
        ''' </summary>
        Public Shared ReadOnly AllowMovementProperty As DependencyProperty = DependencyProperty.Register("AllowMovement", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property AllowMovement As Boolean
            Get
                Return CBool(GetValue(AllowMovementProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(AllowMovementProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowScrollBarsProperty As DependencyProperty = DependencyProperty.Register("ShowScrollBars", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True, AddressOf OnShowScrollBarsPropertyChanged))
        ''' <summary>
        ''' Maps True to Auto and False to Hidden on both scroll bars. Hidden only hides the bars,
        ''' so code such as ScrollToCentre can still scroll the viewer.
        ''' </summary>
        Private Shared Sub OnShowScrollBarsPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim wsc = TryCast(sender, WorkSpace)
            If wsc IsNot Nothing Then
                wsc.PART_ScrollViewer.HorizontalScrollBarVisibility = CType(IIf(CBool(e.NewValue), ScrollBarVisibility.Auto, ScrollBarVisibility.Hidden), ScrollBarVisibility)
                wsc.PART_ScrollViewer.VerticalScrollBarVisibility = CType(IIf(CBool(e.NewValue), ScrollBarVisibility.Auto, ScrollBarVisibility.Hidden), ScrollBarVisibility)
            End If
        End Sub
        Public Property ShowScrollBars As Boolean
            Get
                Return CBool(GetValue(ShowScrollBarsProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(ShowScrollBarsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Subtracted from the border's actual size on each side when the zoom methods compute the
        ''' space to fit or fill.
        ''' </summary>
        Public Shared ReadOnly ContentMarginProperty As DependencyProperty = DependencyProperty.Register("ContentMargin", GetType(Thickness), GetType(WorkSpace), New FrameworkPropertyMetadata(Nothing))
        Public Property ContentMargin As Thickness
            Get
                Dim value = GetValue(ContentMarginProperty)
                Return If(value Is Nothing, Nothing, CType(value, Thickness))
            End Get
            Set(ByVal value As Thickness)
                SetValue(ContentMarginProperty, value)
            End Set
        End Property

        Public Shared ReadOnly UseCtrlMouseWheelZoomingProperty As DependencyProperty = DependencyProperty.Register("UseCtrlMouseWheelZooming", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(False))
        Public Property UseCtrlMouseWheelZooming As Boolean
            Get
                Return CBool(GetValue(UseCtrlMouseWheelZoomingProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(UseCtrlMouseWheelZoomingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When True, dragging with the left button while Ctrl is held resizes the selection
        ''' rectangle, and a mouse up with Ctrl held selects the items inside it.
        ''' </summary>
        Public Shared ReadOnly UseCtrlContentSelectionProperty As DependencyProperty = DependencyProperty.Register("UseCtrlContentSelection", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property UseCtrlContentSelection As Boolean
            Get
                Return CBool(GetValue(UseCtrlContentSelectionProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(UseCtrlContentSelectionProperty, value)
            End Set
        End Property


        Public Shared ReadOnly MinContentScaleProperty As DependencyProperty = DependencyProperty.Register("MinContentScale", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(0.01))
        Public Property MinContentScale As Double
            Get
                Return CDbl(GetValue(MinContentScaleProperty))
            End Get
            Set(value As Double)
                SetValue(MinContentScaleProperty, value)
            End Set
        End Property

        Public Shared ReadOnly InitialPositionProperty As DependencyProperty = DependencyProperty.Register("InitialPosition", GetType(Enums.InitialPositions), GetType(WorkSpace), New FrameworkPropertyMetadata(Enums.InitialPositions.CenteredScale))
        Public Property InitialPosition As Enums.InitialPositions
            Get
                Return CType(GetValue(InitialPositionProperty), Enums.InitialPositions)
            End Get
            Set(value As Enums.InitialPositions)
                SetValue(InitialPositionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Scale factor that ScrollToOffset uses to convert a content offset into scroll-viewer
        ''' pixels.
        ''' </summary>
        Public Shared ReadOnly ContentScaleProperty As DependencyProperty = DependencyProperty.Register("ContentScale", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(1.0))
        Public Property ContentScale As Double
            Get
                Return CDbl(GetValue(ContentScaleProperty))
            End Get
            Set(value As Double)
                SetValue(ContentScaleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Target scale for ZoomToCentreInitialScale.
        ''' </summary>
        Public Shared ReadOnly InitialContentScaleProperty As DependencyProperty = DependencyProperty.Register("InitialContentScale", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(1.0))
        Public Property InitialContentScale As Double
            Get
                Return CDbl(GetValue(InitialContentScaleProperty))
            End Get
            Set(value As Double)
                SetValue(InitialContentScaleProperty, value)
            End Set
        End Property

        Public Shared ReadOnly MinContentScaleTypeProperty As DependencyProperty = DependencyProperty.Register("MinContentScaleType", GetType(Enums.MinimumContentScaleTypes), GetType(WorkSpace), New FrameworkPropertyMetadata(Enums.MinimumContentScaleTypes.MinimumScale))
        Public Property MinContentScaleType As Enums.MinimumContentScaleTypes
            Get
                Return CType(GetValue(MinContentScaleTypeProperty), Enums.MinimumContentScaleTypes)
            End Get
            Set(value As Enums.MinimumContentScaleTypes)
                SetValue(MinContentScaleTypeProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowGridLinesProperty As DependencyProperty = DependencyProperty.Register("ShowGridLines", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property ShowGridLines As Boolean
            Get
                Return CBool(GetValue(ShowGridLinesProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowGridLinesProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowMarkerLinesProperty As DependencyProperty = DependencyProperty.Register("ShowMarkerLines", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property ShowMarkerLines As Boolean
            Get
                Return CBool(GetValue(ShowMarkerLinesProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowMarkerLinesProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowGridLinesHorizontalProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesHorizontal", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property ShowGridLinesHorizontal As Boolean
            Get
                Return CBool(GetValue(ShowGridLinesHorizontalProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowGridLinesHorizontalProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowGridLinesVerticalProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesVertical", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property ShowGridLinesVertical As Boolean
            Get
                Return CBool(GetValue(ShowGridLinesVerticalProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowGridLinesVerticalProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowGridLinesUnitProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesUnit", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property ShowGridLinesUnit As Boolean
            Get
                Return CBool(GetValue(ShowGridLinesUnitProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowGridLinesUnitProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowGridLinesSecondaryProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesSecondary", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property ShowGridLinesSecondary As Boolean
            Get
                Return CBool(GetValue(ShowGridLinesSecondaryProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowGridLinesSecondaryProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ShowGridLinesTertiaryProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesTertiary", GetType(Boolean), GetType(WorkSpace), New FrameworkPropertyMetadata(True))
        Public Property ShowGridLinesTertiary As Boolean
            Get
                Return CBool(GetValue(ShowGridLinesTertiaryProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowGridLinesTertiaryProperty, value)
            End Set
        End Property


        Public Shared ReadOnly UnitSizeProperty As DependencyProperty = DependencyProperty.Register("UnitSize", GetType(UInt32), GetType(WorkSpace), New FrameworkPropertyMetadata(CType(10, UInt32)))
        Public Property UnitSize() As UInt32
            Get
                Return CUInt(GetValue(UnitSizeProperty))
            End Get
            Set(value As UInt32)
                SetValue(UnitSizeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Elements added or removed must be WorkSpaceItem instances, because the collection
        ''' handler casts each changed element to that type while iterating.
        ''' </summary>
        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(WorkSpace), New PropertyMetadata(Nothing, AddressOf OnItemsSourcePropertyChanged))
        Private Shared Sub OnItemsSourcePropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim wsc = TryCast(sender, WorkSpace)
            If wsc IsNot Nothing Then
                wsc.OnItemsSourceChanged(DirectCast(e.OldValue, IEnumerable), DirectCast(e.NewValue, IEnumerable))
            End If
        End Sub
        ''' <summary>
        ''' Moves the CollectionChanged subscription from the old source to the new one, so only the
        ''' current collection drives handler wiring and undo recording. A source that does not
        ''' implement INotifyCollectionChanged is never observed.
        ''' </summary>
        Private Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)
            Dim incc = TryCast(oldValue, INotifyCollectionChanged)
            If incc IsNot Nothing Then
                RemoveHandler incc.CollectionChanged, AddressOf ItemsSource_CollectionChanged
            End If
            incc = TryCast(newValue, INotifyCollectionChanged)
            If incc IsNot Nothing Then
                AddHandler incc.CollectionChanged, AddressOf ItemsSource_CollectionChanged
            End If
        End Sub
        ''' <summary>
        ''' Central hook for collection changes. It attaches or detaches each item's mouse handlers
        ''' and key bindings. Then, unless recording is disabled, it stores one WsItemAddOrRemove
        ''' for the batch, or lets NeedsResize store a WsResize instead when the change resized the
        ''' content area. NeedsResize returns True exactly when it pushed its own record, which is
        ''' why the plain record is pushed only on False.
        ''' </summary>
        Private Sub ItemsSource_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Dim wsiList As New List(Of WorkSpaceItem)

            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    For Each newItem As WorkSpaceItem In e.NewItems
                        If TypeOf (newItem) Is WorkSpaceItem OrElse newItem.GetType().IsSubclassOf(GetType(WorkSpaceItem)) Then
                            wsiList.Add(newItem)
                            AddEventHandlers(newItem)
                        End If
                    Next
                    If Not _disableCollectionChangedUndoRedo Then
                        If Not NeedsResize(wsiList, Enums.WsiActions.Add) Then
                            _undoStack.Push(New WsItemAddOrRemove(CloneList(wsiList), Enums.WsiActions.Add))
                        End If
                    End If
                Case NotifyCollectionChangedAction.Remove
                    For Each oldItem As WorkSpaceItem In e.OldItems
                        If TypeOf (oldItem) Is WorkSpaceItem OrElse oldItem.GetType().IsSubclassOf(GetType(WorkSpaceItem)) Then
                            wsiList.Add(oldItem)
                            RemoveEventHandlers(oldItem)
                        End If
                    Next
                    If Not _disableCollectionChangedUndoRedo Then
                        ' Cascading removal runs before the resize check, so items removed along
                        ' with the batch are appended to wsiList. They are then covered by the
                        ' matrix update and recorded in the same undo entry.
                        DoConnectedRemove(wsiList)
                        If Not NeedsResize(wsiList, Enums.WsiActions.Remove) Then
                            _undoStack.Push(New WsItemAddOrRemove(CloneList(wsiList), Enums.WsiActions.Remove))
                        End If
                    End If
                ' A replace is handled as an add of the new items followed by a remove of the old
                ' ones, which can leave two undo records, the add first.
                Case NotifyCollectionChangedAction.Replace
                    For Each newItem As WorkSpaceItem In e.NewItems
                        If TypeOf (newItem) Is WorkSpaceItem OrElse newItem.GetType().IsSubclassOf(GetType(WorkSpaceItem)) Then
                            wsiList.Add(newItem)
                            AddEventHandlers(newItem)
                        End If
                    Next
                    If Not _disableCollectionChangedUndoRedo Then
                        If Not NeedsResize(wsiList, Enums.WsiActions.Add) Then
                            _undoStack.Push(New WsItemAddOrRemove(CloneList(wsiList), Enums.WsiActions.Add))
                        End If
                    End If
                    wsiList = New List(Of WorkSpaceItem)
                    For Each oldItem As WorkSpaceItem In e.OldItems
                        If TypeOf (oldItem) Is WorkSpaceItem OrElse oldItem.GetType().IsSubclassOf(GetType(WorkSpaceItem)) Then
                            wsiList.Add(oldItem)
                            RemoveEventHandlers(oldItem)
                        End If
                    Next
                    If Not _disableCollectionChangedUndoRedo Then
                        DoConnectedRemove(wsiList)
                        If Not NeedsResize(wsiList, Enums.WsiActions.Remove) Then
                            _undoStack.Push(New WsItemAddOrRemove(CloneList(wsiList), Enums.WsiActions.Remove))
                        End If
                    End If
                ' A reset returns the content area to its minimum size and starts a fresh matrix.
                ' Because ContentWidth then equals MinimumContentWidth, both counts are 1 and the
                ' matrix is 1 by 1. No undo record is pushed for a reset.
                Case NotifyCollectionChangedAction.Reset
                    ContentWidth = MinimumContentWidth
                    ContentHeight = MinimumContentHeight
                    Dim columnCount As Double = ContentWidth / MinimumContentWidth
                    Dim rowCount As Double = ContentHeight / MinimumContentHeight
                    _expansionMatrix = New ExpansionMatrix(CUInt(rowCount), CUInt(columnCount))
            End Select

            ' Any recorded change invalidates the redo history; requerying lets command sources
            ' refresh the CanExecute state of the undo and redo commands.
            If Not _disableCollectionChangedUndoRedo Then
                _redoStack.Clear()
                CommandManager.InvalidateRequerySuggested()
            End If
        End Sub
        Public Property ItemsSource As IEnumerable
            Get
                Return DirectCast(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Shared ReadOnly SelectedItemProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(WorkSpace), New PropertyMetadata(Nothing))
        Public Property SelectedItem As Object
            Get
                Return GetValue(SelectedItemProperty)
            End Get
            Set(value As Object)
                SetValue(SelectedItemProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Content width is set only from inside this control and is coerced to a whole multiple of
        ''' MinimumContentWidth, so it always spans a whole number of matrix columns.
        ''' </summary>
        Public Shared ReadOnly ContentWidthProperty As DependencyProperty = DependencyProperty.Register("ContentWidth", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(1200.0, FrameworkPropertyMetadataOptions.AffectsMeasure, New PropertyChangedCallback(AddressOf OnSizeChanged), New CoerceValueCallback(AddressOf CoerceContentWidth)))
        Public Property ContentWidth As Double
            Get
                Return CDbl(GetValue(ContentWidthProperty))
            End Get
            Private Set(value As Double)
                SetValue(ContentWidthProperty, value)
            End Set
        End Property

        Public Shared ReadOnly ContentHeightProperty As DependencyProperty = DependencyProperty.Register("ContentHeight", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(800.0, FrameworkPropertyMetadataOptions.AffectsMeasure, New PropertyChangedCallback(AddressOf OnSizeChanged), New CoerceValueCallback(AddressOf CoerceContentHeight)))
        Public Property ContentHeight As Double
            Get
                Return CDbl(GetValue(ContentHeightProperty))
            End Get
            Private Set(value As Double)
                SetValue(ContentHeightProperty, value)
            End Set
        End Property

        Public Shared ReadOnly MinimumContentWidthProperty As DependencyProperty = DependencyProperty.Register("MinimumContentWidth", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(1200.0, FrameworkPropertyMetadataOptions.AffectsMeasure, New PropertyChangedCallback(AddressOf OnSizeChanged)))
        Public Property MinimumContentWidth As Double
            Get
                Return CDbl(GetValue(MinimumContentWidthProperty))
            End Get
            Set(value As Double)
                SetValue(MinimumContentWidthProperty, value)
            End Set
        End Property

        Public Shared ReadOnly MinimumContentHeightProperty As DependencyProperty = DependencyProperty.Register("MinimumContentHeight", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(800.0, FrameworkPropertyMetadataOptions.AffectsMeasure, New PropertyChangedCallback(AddressOf OnSizeChanged)))
        Public Property MinimumContentHeight As Double
            Get
                Return CDbl(GetValue(MinimumContentHeightProperty))
            End Get
            Set(value As Double)
                SetValue(MinimumContentHeightProperty, value)
            End Set
        End Property

        Private Shared Sub OnSizeChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            'It is necessary to bind to this event since the CoerceValueCallbacks are never called if no callback is provided to the propertychangecallback
        End Sub
        ''' <summary>
        ''' Values below the minimum become the minimum; others are rounded to the nearest multiple
        ''' of the minimum using Math.Round's default round-half-to-even. Example with a minimum of
        ''' 1200: 800 becomes 1200; 3100 gives 2.58, which rounds to 3 and becomes 3600; 3000 gives
        ''' 2.5, which rounds to 2 and becomes 2400.
        ''' </summary>
        Private Shared Function CoerceContentWidth(sender As DependencyObject, baseValue As Object) As Object
            Dim wsc = DirectCast(sender, WorkSpace)
            Dim value = DirectCast(baseValue, Double)
            If value < wsc.MinimumContentWidth Then
                Return wsc.MinimumContentWidth
            Else
                Dim modulus = System.Math.Round(value / wsc.MinimumContentWidth)
                Return If(value = modulus * wsc.MinimumContentWidth, value, modulus * wsc.MinimumContentWidth)
            End If
        End Function
        ''' <summary>
        ''' Same rule as CoerceContentWidth, applied to MinimumContentHeight. Example with a minimum
        ''' of 800: 1300 gives 1.625, which rounds to 2 and becomes 1600.
        ''' </summary>
        Private Shared Function CoerceContentHeight(sender As DependencyObject, baseValue As Object) As Object
            Dim wsc = DirectCast(sender, WorkSpace)
            Dim value = DirectCast(baseValue, Double)
            If value < wsc.MinimumContentHeight Then
                Return wsc.MinimumContentHeight
            Else
                Dim modulus = System.Math.Round(value / wsc.MinimumContentHeight)
                Return If(value = modulus * wsc.MinimumContentHeight, value, modulus * wsc.MinimumContentHeight)
            End If
        End Function
        ''' <summary>
        ''' Animation target for horizontal scrolling. ScrollViewer's own offsets are read-only, so
        ''' storyboards animate this property and its change callback forwards each value to
        ''' ScrollToHorizontalOffset.
        ''' </summary>
        Public Shared ReadOnly AnimatedHorizontalOffsetProperty As DependencyProperty = DependencyProperty.Register("AnimatedHorizontalOffset", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(CDbl(0), FrameworkPropertyMetadataOptions.AffectsMeasure, New PropertyChangedCallback(AddressOf OnAnimatedHorizontalOffsetChanged)))
        Public Property AnimatedHorizontalOffset As Double
            Get
                Return CDbl(GetValue(AnimatedHorizontalOffsetProperty))
            End Get
            Set(value As Double)
                SetValue(AnimatedHorizontalOffsetProperty, value)
            End Set
        End Property

        Private Shared Sub OnAnimatedHorizontalOffsetChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim wsc = TryCast(sender, WorkSpace)
            If (wsc Is Nothing) Then Return
            wsc.PART_ScrollViewer.ScrollToHorizontalOffset(CDbl(e.NewValue))
        End Sub

        ''' <summary>
        ''' Vertical counterpart of AnimatedHorizontalOffset; each animated value is forwarded to
        ''' ScrollToVerticalOffset.
        ''' </summary>
        Public Shared ReadOnly AnimatedVerticalOffsetProperty As DependencyProperty = DependencyProperty.Register("AnimatedVerticalOffset", GetType(Double), GetType(WorkSpace), New FrameworkPropertyMetadata(CDbl(0), FrameworkPropertyMetadataOptions.AffectsMeasure, New PropertyChangedCallback(AddressOf OnAnimatedVerticalOffsetChanged)))
        Public Property AnimatedVerticalOffset As Double
            Get
                Return CDbl(GetValue(AnimatedVerticalOffsetProperty))
            End Get
            Set(value As Double)
                SetValue(AnimatedVerticalOffsetProperty, value)
            End Set
        End Property

        Private Shared Sub OnAnimatedVerticalOffsetChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim wsc = TryCast(sender, WorkSpace)
            If (wsc Is Nothing) Then Return
            wsc.PART_ScrollViewer.ScrollToVerticalOffset(CDbl(e.NewValue))
        End Sub

        ''' <summary>
        ''' Bound to Ctrl+Z on every item by AddEventHandlers. CanExecute keeps UndoAction from
        ''' popping an empty stack, which would throw.
        ''' </summary>
        Public Property UndoWsiActionCommand As VoidRelayCommand = New VoidRelayCommand(AddressOf UndoWsiActionCommand_Execute, AddressOf UndoWsiActionCommand_CanExecute)

        Private Sub UndoWsiActionCommand_Execute()
            UndoAction()
        End Sub

        Private Function UndoWsiActionCommand_CanExecute() As Boolean
            Return _undoStack.Any()
        End Function

        ''' <summary>
        ''' Bound to Ctrl+Y on every item by AddEventHandlers; CanExecute requires a non-empty redo
        ''' stack.
        ''' </summary>
        Public Property RedoWsiActionCommand As VoidRelayCommand = New VoidRelayCommand(AddressOf RedoWsiActionCommand_Execute, AddressOf RedoWsiActionCommand_CanExecute)

        Private Sub RedoWsiActionCommand_Execute()
            RedoAction()
        End Sub

        Private Function RedoWsiActionCommand_CanExecute() As Boolean
            Return _redoStack.Any()
        End Function

#End Region

#Region "Constructors"

        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' The expansion matrix needs the final content size, so its creation is deferred to the
        ''' first ContentRendered of the hosting presentation source.
        ''' </summary>
        Private Sub WorkSpaceView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            AddHandler PresentationSource.FromVisual(sender).ContentRendered, AddressOf WorkSpaceView_ContentRendered
        End Sub

        ''' <summary>
        ''' The handler removes itself, so each subscription made in WorkSpaceView_Loaded
        ''' initializes at most once. InitializeExpansionAndShrink also does nothing if the matrix
        ''' already exists.
        ''' </summary>
        Private Sub WorkSpaceView_ContentRendered(sender As Object, e As EventArgs)
            RemoveHandler DirectCast(sender, PresentationSource).ContentRendered, AddressOf WorkSpaceView_ContentRendered
            InitializeExpansionAndShrink()
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Assumes ItemsSource implements ICollection(Of WorkSpaceItem). Handlers are detached
        ''' first because Clear can be reported as a Reset, and the Reset branch of
        ''' ItemsSource_CollectionChanged does not detach them. That branch also returns the content
        ''' to its minimum size.
        ''' </summary>
        Public Sub ClearWorkSpace()
            For Each wsItem As WorkSpaceItem In CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem))
                'Otherwise the workspace will be a memory leak
                RemoveEventHandlers(wsItem)
            Next
            CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Clear()
        End Sub

        ''' <summary>
        ''' Starts from the zoom control's ScaleToFitScreen value and animates, centred, to the
        ''' scale that ViewportHelper.ScaleToFitScreen computes from the content size and the border
        ''' size less ContentMargin on each side.
        ''' </summary>
        Public Sub ZoomToCentreFit()
            PART_ZoomAndPanContentControl.ContentScale = PART_ZoomAndPanContentControl.ScaleToFitScreen
            PART_ZoomAndPanContentControl.AnimatedZoomToCentered(ViewportHelper.ScaleToFitScreen(PART_ZoomAndPanContentControl.ActualWidth, PART_ZoomAndPanContentControl.ActualHeight, PART_Border.ActualWidth - ContentMargin.Left - ContentMargin.Right, PART_Border.ActualHeight - ContentMargin.Top - ContentMargin.Bottom))
        End Sub

        ''' <summary>
        ''' Same as ZoomToCentreFit, except that the target scale comes from
        ''' ViewportHelper.ScaleToFillScreen.
        ''' </summary>
        Public Sub ZoomToCentreFill()
            PART_ZoomAndPanContentControl.ContentScale = PART_ZoomAndPanContentControl.ScaleToFitScreen
            PART_ZoomAndPanContentControl.AnimatedZoomToCentered(ViewportHelper.ScaleToFillScreen(PART_ZoomAndPanContentControl.ActualWidth, PART_ZoomAndPanContentControl.ActualHeight, PART_Border.ActualWidth - ContentMargin.Left - ContentMargin.Right, PART_Border.ActualHeight - ContentMargin.Top - ContentMargin.Bottom))
        End Sub

        ''' <summary>
        ''' Animates, centred, from the zoom control's ScaleToFitScreen value to
        ''' InitialContentScale.
        ''' </summary>
        Public Sub ZoomToCentreInitialScale()
            PART_ZoomAndPanContentControl.ContentScale = PART_ZoomAndPanContentControl.ScaleToFitScreen
            PART_ZoomAndPanContentControl.AnimatedZoomToCentered(InitialContentScale)
        End Sub

        ''' <summary>
        ''' Centres the view by scrolling to half of each scrollable extent. Example: a
        ''' ScrollableWidth of 800 and a ScrollableHeight of 400 scroll to (400, 200). Any running
        ''' scroll storyboard is stopped first so it does not keep overwriting the new offsets.
        ''' </summary>
        Public Sub ScrollToCentre(Optional animated As Boolean = False)
            If _scrollToCentreStoryboard IsNot Nothing Then _scrollToCentreStoryboard.Stop()
            If _scrollToOffsetStoryboard IsNot Nothing Then _scrollToOffsetStoryboard.Stop()

            If Not animated Then
                PART_ScrollViewer.ScrollToVerticalOffset(PART_ScrollViewer.ScrollableHeight / 2)
                PART_ScrollViewer.ScrollToHorizontalOffset(PART_ScrollViewer.ScrollableWidth / 2)
            Else
                _scrollToCentreStoryboard = New Storyboard
                ' PowerEase with EaseIn and a power of 10 keeps the first half of the animation
                ' almost still: at half time the progress is 0.5^10, about 0.001 of the distance,
                ' so most of the movement happens near the end of the second.
                Dim horizontalOffset = CreateDoubleAnimation(PART_ScrollViewer.HorizontalOffset, PART_ScrollViewer.ScrollableWidth / 2, New Duration(TimeSpan.FromMilliseconds(1000)), New PowerEase With {.EasingMode = EasingMode.EaseIn, .Power = 10})
                Dim verticalOffset = CreateDoubleAnimation(PART_ScrollViewer.VerticalOffset, PART_ScrollViewer.ScrollableHeight / 2, New Duration(TimeSpan.FromMilliseconds(1000)), New PowerEase With {.EasingMode = EasingMode.EaseIn, .Power = 10})
                Storyboard.SetTarget(horizontalOffset, Me)
                Storyboard.SetTargetProperty(horizontalOffset, New PropertyPath(AnimatedHorizontalOffsetProperty))
                Storyboard.SetTarget(verticalOffset, Me)
                Storyboard.SetTargetProperty(verticalOffset, New PropertyPath(AnimatedVerticalOffsetProperty))
                _scrollToCentreStoryboard.Children.Add(horizontalOffset)
                _scrollToCentreStoryboard.Children.Add(verticalOffset)
                ' Freezing makes the storyboard immutable. Beginning it with True makes it
                ' controllable, so the Stop calls at the top of both scroll methods can halt it.
                _scrollToCentreStoryboard.Freeze()
                _scrollToCentreStoryboard.Begin(Me, True)

            End If
        End Sub

        ''' <summary>
        ''' Scrolls back by the given offset multiplied by ContentScale, so the offset is given in
        ''' content units. Example: an offset of (100, 50) at ContentScale 2 lowers the horizontal
        ''' offset by 200 and the vertical by 100. The animated path uses the same targets.
        ''' </summary>
        Public Sub ScrollToOffset(offset As WindowsPoint, Optional animated As Boolean = False)
            If _scrollToCentreStoryboard IsNot Nothing Then _scrollToCentreStoryboard.Stop()
            If _scrollToOffsetStoryboard IsNot Nothing Then _scrollToOffsetStoryboard.Stop()

            If Not animated Then
                PART_ScrollViewer.ScrollToHorizontalOffset(PART_ScrollViewer.HorizontalOffset - offset.X * ContentScale)
                PART_ScrollViewer.ScrollToVerticalOffset(PART_ScrollViewer.VerticalOffset - offset.Y * ContentScale)
            Else
                _scrollToOffsetStoryboard = New Storyboard
                Dim horizontalOffset = CreateDoubleAnimation(PART_ScrollViewer.HorizontalOffset, PART_ScrollViewer.HorizontalOffset - offset.X * ContentScale, New Duration(TimeSpan.FromMilliseconds(1000)), New PowerEase With {.EasingMode = EasingMode.EaseIn, .Power = 10})
                Dim verticalOffset = CreateDoubleAnimation(PART_ScrollViewer.VerticalOffset, PART_ScrollViewer.VerticalOffset - offset.Y * ContentScale, New Duration(TimeSpan.FromMilliseconds(1000)), New PowerEase With {.EasingMode = EasingMode.EaseIn, .Power = 10})
                Storyboard.SetTarget(horizontalOffset, Me)
                Storyboard.SetTargetProperty(horizontalOffset, New PropertyPath(AnimatedHorizontalOffsetProperty))
                Storyboard.SetTarget(verticalOffset, Me)
                Storyboard.SetTargetProperty(verticalOffset, New PropertyPath(AnimatedVerticalOffsetProperty))
                _scrollToOffsetStoryboard.Children.Add(horizontalOffset)
                _scrollToOffsetStoryboard.Children.Add(verticalOffset)
                _scrollToOffsetStoryboard.Freeze()
                _scrollToOffsetStoryboard.Begin(Me, True)
            End If
        End Sub

        ''' <summary>
        ''' From is the current offset passed in by the caller, so the animation always starts where
        ''' the viewer is now.
        ''' </summary>
        Private Shared Function CreateDoubleAnimation(from As Double, [to] As Double, duration As Duration, ease As IEasingFunction) As DoubleAnimation
            Return New DoubleAnimation() With {.From = from, .[To] = [to], .Duration = duration, .EasingFunction = ease}
        End Function

        ''' <summary>
        ''' Returns the zoom control's content offsets as a point.
        ''' </summary>
        Public Function GetContentOffset() As WindowsPoint
            Return New WindowsPoint(PART_ZoomAndPanContentControl.ContentOffsetX, PART_ZoomAndPanContentControl.ContentOffsetY)
        End Function

        ''' <summary>
        ''' Returns the zoom control's viewport size as a rectangle at the origin.
        ''' </summary>
        Public Function GetContentViewportDimensions() As Rect
            Return New Rect(0, 0, PART_ZoomAndPanContentControl.ContentViewportWidth, PART_ZoomAndPanContentControl.ContentViewportHeight)
        End Function

        ''' <summary>
        ''' Sizes the content area to the smallest multiple of the minimum cell that reaches (maxX,
        ''' maxY) and builds a new matrix with that many cells. Items are not registered here;
        ''' UpdateExpansionMatrixAfterLoad does that. Example: a 1200 by 800 minimum with maxX 2500
        ''' and maxY 700 gives 3600 by 800, so 1 row and 3 columns.
        ''' </summary>
        Public Sub ExpandToFit(maxX As Double, maxY As Double)
            ContentWidth = System.Math.Ceiling(maxX / MinimumContentWidth) * MinimumContentWidth
            ContentHeight = System.Math.Ceiling(maxY / MinimumContentHeight) * MinimumContentHeight
            Dim columnCount As Double = ContentWidth / MinimumContentWidth
            Dim rowCount As Double = ContentHeight / MinimumContentHeight
            _expansionMatrix = New ExpansionMatrix(CUInt(rowCount), CUInt(columnCount))
        End Sub

        ''' <summary>
        ''' While disabled, collection changes still attach and detach item handlers but push no
        ''' undo records and leave the redo stack unchanged; EnableUndo restores recording.
        ''' </summary>
        Public Sub DisableUndo()
            _disableCollectionChangedUndoRedo = True
        End Sub
        Public Sub EnableUndo()
            _disableCollectionChangedUndoRedo = False
        End Sub

        ''' <summary>
        ''' Registers the given items in the matrix cells they occupy, with no resize and no undo
        ''' record. It pairs with ExpandToFit, which leaves the matrix empty.
        ''' </summary>
        Public Sub UpdateExpansionMatrixAfterLoad(addedItems As List(Of WorkSpaceItem))
            UpdateExpansionMatrix(addedItems, Enums.WsiActions.Add)
        End Sub

        ''' <summary>
        ''' Restores a state captured by GetScrollInfo and does nothing for Nothing. The scale is
        ''' applied before the offsets because the scrollable extents depend on the scale.
        ''' </summary>
        Public Sub ApplyScrollInfo(wssi As WsScrollInfo)
            If wssi Is Nothing Then Return
            PART_ZoomAndPanContentControl.ContentScale = wssi.ContentScale
            PART_ScrollViewer.ScrollToVerticalOffset(wssi.VerticalOffset)
            PART_ScrollViewer.ScrollToHorizontalOffset(wssi.HorizontalOffset)
        End Sub

        ''' <summary>
        ''' Captures the current offsets and zoom scale in the form ApplyScrollInfo expects.
        ''' </summary>
        Public Function GetScrollInfo() As WsScrollInfo
            Return New WsScrollInfo(PART_ScrollViewer.HorizontalOffset, PART_ScrollViewer.VerticalOffset, PART_ZoomAndPanContentControl.ContentScale)
        End Function

#End Region

#Region "Event Handling"

        ''' <summary>
        ''' A plain press on empty space clears the selection. A Ctrl press starts a rubber band:
        ''' the anchor is stored in list-box coordinates, and the mouse is captured so moves and the
        ''' release reach this control even outside it. The rectangle is then shown at the anchor
        ''' with zero size.
        ''' </summary>
        Private Sub ZoomAndPanContentControl_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles PART_ZoomAndPanContentControl.MouseDown
            If Not (Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso Not (Keyboard.IsKeyDown(Key.RightCtrl)) Then
                PART_WorkSpaceListBox.UnselectAll()
            Else
                _mouseDownPos = e.GetPosition(PART_WorkSpaceListBox)
                PART_ZoomAndPanContentControl.CaptureMouse()
                Canvas.SetLeft(PART_WorkSpaceSelectionRectangle, _mouseDownPos.X)
                Canvas.SetTop(PART_WorkSpaceSelectionRectangle, _mouseDownPos.Y)
                PART_WorkSpaceSelectionRectangle.Width = 0
                PART_WorkSpaceSelectionRectangle.Height = 0
                PART_WorkSpaceSelectionRectangle.Visibility = Visibility.Visible
            End If
        End Sub

        ''' <summary>
        ''' Finishes any item drag that is released over the zoom control, then completes a
        ''' rubber-band selection. Every item inside the rectangle is marked selected, without
        ''' clearing earlier selections. _ctrlSelected ends True only if the rectangle caught at
        ''' least one item.
        ''' </summary>
        Private Sub ZoomAndPanContentControl_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles PART_ZoomAndPanContentControl.MouseUp
            If _mouseDragging Then
                _mouseDragging = False
                If _keepAliveTimer750 IsNot Nothing Then
                    ' The keep-alive timer is completed before NeedsResize is called because the
                    ' Move path of NeedsResize pops the top undo record as a WsItemMove, which is
                    ' the record the timer callback pushes.
                    _keepAliveTimer750.Complete()
                End If
                Dim movedItems As New List(Of WorkSpaceItem)
                For Each wsiInWorkSpace As WorkSpaceItem In PART_WorkSpaceListBox.Items
                    If wsiInWorkSpace.IsSelected Then movedItems.Add(wsiInWorkSpace)
                Next
                If _validMove Then
                    NeedsResize(movedItems, Enums.WsiActions.Move)
                    _validMove = False
                End If
            End If
            Dim nrOfSelectedItems As Integer = 0
            ' The selection is completed by a release with Ctrl held while UseCtrlContentSelection
            ' is on, or by any release while the rectangle is visible.
            If (UseCtrlContentSelection AndAlso (Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl))) OrElse PART_WorkSpaceSelectionRectangle.Visibility = Visibility.Visible Then
                PART_ZoomAndPanContentControl.ReleaseMouseCapture()
                PART_WorkSpaceSelectionRectangle.Visibility = Visibility.Hidden
                For Each wsiInWorkSpace As WorkSpaceItem In PART_WorkSpaceListBox.Items
                    If wsiInWorkSpace.IsContainedIn(PART_WorkSpaceSelectionRectangle) Then
                        wsiInWorkSpace.IsSelected = True
                        nrOfSelectedItems += 1
                    End If
                Next
            End If
            _ctrlSelected = nrOfSelectedItems > 0
        End Sub

        ''' <summary>
        ''' Resizes the rubber band so it spans the anchor and the pointer, whichever direction the
        ''' pointer went. Example: an anchor at (100, 50) and the pointer at (40, 80) give Left 40,
        ''' Width 60, Top 50 and Height 30.
        ''' </summary>
        Private Sub ZoomAndPanContentControl_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles PART_ZoomAndPanContentControl.PreviewMouseMove
            If UseCtrlContentSelection Then
                If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
                    If e.LeftButton = MouseButtonState.Pressed Then
                        Dim pos As WindowsPoint = e.GetPosition(PART_WorkSpaceListBox)
                        If _mouseDownPos.X < pos.X Then
                            Canvas.SetLeft(PART_WorkSpaceSelectionRectangle, _mouseDownPos.X)
                            PART_WorkSpaceSelectionRectangle.Width = pos.X - _mouseDownPos.X
                        Else
                            Canvas.SetLeft(PART_WorkSpaceSelectionRectangle, pos.X)
                            PART_WorkSpaceSelectionRectangle.Width = _mouseDownPos.X - pos.X
                        End If
                        If _mouseDownPos.Y < pos.Y Then
                            Canvas.SetTop(PART_WorkSpaceSelectionRectangle, _mouseDownPos.Y)
                            PART_WorkSpaceSelectionRectangle.Height = pos.Y - _mouseDownPos.Y
                        Else
                            Canvas.SetTop(PART_WorkSpaceSelectionRectangle, pos.Y)
                            PART_WorkSpaceSelectionRectangle.Height = _mouseDownPos.Y - pos.Y
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub WorkSpaceListBox_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles PART_WorkSpaceListBox.PreviewKeyDown
        End Sub

        ''' <summary>
        ''' On Delete, removes all selected items as one operation. Recording is disabled during the
        ''' removals so the collection handler does not push one record per item; cascading removal,
        ''' the resize check and a single undo record follow. The selection is copied first so the
        ''' removals do not change the collection being enumerated. For any other key the list is
        ''' empty and nothing is recorded.
        ''' </summary>
        Private Sub WorkSpaceListBox_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles PART_WorkSpaceListBox.PreviewKeyUp
            Dim wsiList As New List(Of WorkSpaceItem)

            If e.Key = Key.Delete Then
                For Each selectedItem As Object In PART_WorkSpaceListBox.SelectedItems
                    wsiList.Add(CType(selectedItem, WorkSpaceItem))
                Next
            End If

            _disableCollectionChangedUndoRedo = True
            For Each wsiToRemove As WorkSpaceItem In wsiList
                CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Remove(wsiToRemove)
            Next
            _disableCollectionChangedUndoRedo = False
            If wsiList.Count > 0 Then
                DoConnectedRemove(wsiList)
                _ctrlSelected = False
                If Not NeedsResize(wsiList, Enums.WsiActions.Remove) Then
                    _undoStack.Push(New WsItemAddOrRemove(CloneList(wsiList), Enums.WsiActions.Remove))
                End If
                _redoStack.Clear()
                CommandManager.InvalidateRequerySuggested()
            End If
        End Sub

        Private Sub RequestBringIntoView(sender As Object, e As RequestBringIntoViewEventArgs) Handles PART_WorkSpaceListBox.RequestBringIntoView
            'Prevents the workspace from scrolling to a selected item that was brought into view (for example on a click, ctrl+click)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' When this option is on, a wheel turn without Ctrl goes to the zoom control, LineUp for
        ''' positive deltas and LineDown for negative ones, and is marked handled. Zero deltas and
        ''' turns with Ctrl held are left to the default handling.
        ''' </summary>
        Private Sub PART_WorkSpaceListBox_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles PART_WorkSpaceListBox.MouseWheel
            If UseCtrlMouseWheelZooming Then
                If (Not Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso (Not Keyboard.IsKeyDown(Key.RightCtrl)) Then
                    If e.Delta > 0 Then
                        PART_ZoomAndPanContentControl.LineUp()

                        e.Handled = True
                    ElseIf e.Delta < 0 Then
                        PART_ZoomAndPanContentControl.LineDown()
                        e.Handled = True
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Marking the preview event handled stops right-button presses from reaching the list box
        ''' or its items.
        ''' </summary>
        Private Sub PART_WorkSpaceListBox_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles PART_WorkSpaceListBox.PreviewMouseRightButtonDown
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Attaches the drag and double-click handlers and adds Ctrl+Z and Ctrl+Y bindings, so undo
        ''' and redo work while an item has focus. A null item is ignored. Each attach must be
        ''' matched by RemoveEventHandlers, because the item's events hold delegates to this
        ''' control.
        ''' </summary>
        Private Sub AddEventHandlers(wsi As WorkSpaceItem)
            If wsi Is Nothing Then Return
            AddHandler wsi.MouseDown, AddressOf WorkSpaceItem_MouseDown
            AddHandler wsi.MouseUp, AddressOf WorkSpaceItem_MouseUp
            AddHandler wsi.MouseMove, AddressOf WorkSpaceItem_MouseMove
            AddHandler wsi.PreviewMouseDoubleClick, AddressOf WorkSpaceItem_MouseDoubleClick
            Dim undokb As New KeyBinding With {.Command = UndoWsiActionCommand, .Modifiers = ModifierKeys.Control, .Key = Key.Z}
            Dim redokb As New KeyBinding With {.Command = RedoWsiActionCommand, .Modifiers = ModifierKeys.Control, .Key = Key.Y}
            wsi.InputBindings.Add(undokb)
            wsi.InputBindings.Add(redokb)
        End Sub

        Private Sub RemoveEventHandlers(wsi As WorkSpaceItem)
            If wsi Is Nothing Then Return
            RemoveHandler wsi.MouseDown, AddressOf WorkSpaceItem_MouseDown
            RemoveHandler wsi.MouseUp, AddressOf WorkSpaceItem_MouseUp
            RemoveHandler wsi.MouseMove, AddressOf WorkSpaceItem_MouseMove
            RemoveHandler wsi.PreviewMouseDoubleClick, AddressOf WorkSpaceItem_MouseDoubleClick
            ' Clears every input binding on the item, including any that AddEventHandlers did not
            ' add.
            wsi.InputBindings.Clear()
        End Sub

        ''' <summary>
        ''' Marks double clicks on items handled so they go no further.
        ''' </summary>
        Private Sub WorkSpaceItem_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Starts a drag unless one is already running or the middle button is down. The item
        ''' captures the mouse so it keeps receiving move and up events after the pointer leaves it.
        ''' For a press on an already selected item, the stopwatch starts and the event is marked
        ''' handled so it does not bubble on to the list box.
        ''' </summary>
        Private Sub WorkSpaceItem_MouseDown(sender As Object, e As MouseButtonEventArgs)
            If _mouseDragging Or e.MiddleButton = MouseButtonState.Pressed Then Return
            _mouseDownElement = CType(sender, WorkSpaceItem)
            _mouseDragging = True
            _wsiMouseDown = e.GetPosition(PART_WorkSpaceListBox)
            Dim wsi As WorkSpaceItem = CType(sender, WorkSpaceItem)
            wsi.CaptureMouse()
            If wsi.IsSelected Then
                _unselectStopWatch.Restart()
                e.Handled = True
            End If
        End Sub


        ''' <summary>
        ''' Ends a drag: releases capture, deselects the item after a quick still click on a
        ''' selected item, and completes the pending move record. It then either runs the Move
        ''' resize check or, for a click without movement, deselects every other item unless Ctrl is
        ''' held.
        ''' </summary>
        Private Sub WorkSpaceItem_MouseUp(sender As Object, e As MouseButtonEventArgs)
            If Not (_mouseDragging) Then Return
            _mouseDragging = False
            _mouseDownElement = Nothing
            Dim wsi As WorkSpaceItem = CType(sender, WorkSpaceItem)
            wsi.ReleaseMouseCapture()
            ' ElapsedMilliseconds is 0 when the press did not start the stopwatch or a move reset
            ' it. Example: clicking a selected item and releasing after 300 ms unselects it;
            ' releasing after 2000 ms keeps it selected.
            If _unselectStopWatch.ElapsedMilliseconds <= 1500 AndAlso _unselectStopWatch.ElapsedMilliseconds <> 0 Then
                wsi.IsSelected = False
                _unselectStopWatch.Reset()
            End If
            e.Handled = True

            If _keepAliveTimer750 IsNot Nothing Then
                _keepAliveTimer750.Complete()
            End If

            Dim movedItems As New List(Of WorkSpaceItem)
            ' For selected items with UpdatesConnectedItems, the items in their connections also
            ' join the list, so the resize check and the matrix update cover them.
            If (CType(sender, WorkSpaceItem).IsSelected) Then
                For Each wsiInWorkSpace As WorkSpaceItem In PART_WorkSpaceListBox.Items
                    If wsiInWorkSpace.IsSelected Then
                        movedItems.Add(wsiInWorkSpace)
                        If wsiInWorkSpace.UpdatesConnectedItems Then
                            For Each connection As KeyValuePair(Of Integer, Tuple(Of WindowsPoint, List(Of WorkSpaceItem))) In wsiInWorkSpace.ConnectedItems
                                For Each connectedItem As WorkSpaceItem In connection.Value.Item2
                                    movedItems.Add(connectedItem)
                                Next
                            Next
                        End If
                    End If
                Next
            End If
            If _validMove Then
                NeedsResize(movedItems, Enums.WsiActions.Move)
                _validMove = False
            Else
                If Not (Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso Not (Keyboard.IsKeyDown(Key.RightCtrl)) Then
                    'Since the clicking doesn't cause a movement, the MouseMove event won't be triggered an we don't know if we have to deselect part of the item or not
                    For Each wsiInWorkSpace In PART_WorkSpaceListBox.ItemsSource
                        If wsi.Id <> wsiInWorkSpace.Id AndAlso wsiInWorkSpace.IsSelected Then
                            wsiInWorkSpace.IsSelected = False
                        End If
                    Next
                End If
                ' A still click leaves _ctrlSelected True, so the next drag keeps the current
                ' selection instead of narrowing it to the dragged item.
                _ctrlSelected = True
            End If
            ' If the click left nothing selected, the next drag starts by clearing other
            ' selections again.
            If PART_WorkSpaceListBox.SelectedItems.Count = 0 Then _ctrlSelected = False
        End Sub

        ''' <summary>
        ''' Moves every selected item by the step since the last event. This happens only for the
        ''' item that started the drag, only when movement is allowed, and only when that item can
        ''' be moved. Unless _ctrlSelected is set, a drag without Ctrl deselects all other items;
        ''' with Ctrl held, it sets _ctrlSelected instead so the selection stays.
        ''' </summary>
        Private Sub WorkSpaceItem_MouseMove(sender As Object, e As MouseEventArgs)
            If _mouseDragging Then
                ' Any move during a drag, even one that moves nothing, cancels the quick-click
                ' deselect in WorkSpaceItem_MouseUp.
                _unselectStopWatch.Reset()
            End If
            If (_mouseDragging AndAlso AllowMovement AndAlso sender Is _mouseDownElement AndAlso CType(sender, WorkSpaceItem).CanBeMoved) Then
                If Not _ctrlSelected Then
                    If Not (Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso Not (Keyboard.IsKeyDown(Key.RightCtrl)) Then
                        For Each wsiInWorkSpace In PART_WorkSpaceListBox.ItemsSource
                            If CType(sender, WorkSpaceItem).Id <> wsiInWorkSpace.Id AndAlso wsiInWorkSpace.IsSelected Then
                                wsiInWorkSpace.IsSelected = False
                            End If
                        Next
                    Else
                        _ctrlSelected = True
                    End If
                End If
                Dim currentPosition As WindowsPoint = e.GetPosition(PART_WorkSpaceListBox)
                Dim drag As Vector = currentPosition - _wsiMouseDown
                _wsiMouseDown = currentPosition
                Dim movedItems As New List(Of WorkSpaceItem)
                If (CType(sender, WorkSpaceItem).IsSelected) Then
                    For Each wsiInWorkSpace As WorkSpaceItem In PART_WorkSpaceListBox.Items
                        If wsiInWorkSpace.IsSelected Then
                            wsiInWorkSpace.X += drag.X
                            wsiInWorkSpace.Y += drag.Y
                            ' Connection points shift by the same step, and connected items are
                            ' then refreshed from them.
                            wsiInWorkSpace.UpdateConnectionPointLocations(drag)
                            wsiInWorkSpace.UpdateConnectedItems()
                            movedItems.Add(wsiInWorkSpace)
                        End If
                    Next
                End If
                ' A move event with no change neither feeds the timer nor marks the move as valid.
                ' The clone list is a snapshot that is used later only to find the live items by
                ' Id.
                If drag.X <> 0 OrElse drag.Y <> 0 Then
                    If movedItems.Count > 0 Then
                        DelayedMove750(CloneList(movedItems), drag)
                        _validMove = True
                    End If
                End If
            End If
        End Sub

#End Region

#Region "Expansion and Shrink"

        ''' <summary>
        ''' Builds the matrix once from the current content size. Example: 2400 by 800 content with
        ''' 1200 by 800 minimum cells gives 1 row and 2 columns.
        ''' </summary>
        Private Sub InitializeExpansionAndShrink()
            If _expansionMatrix Is Nothing Then
                Dim columnCount As Double = ContentWidth / MinimumContentWidth
                Dim rowCount As Double = ContentHeight / MinimumContentHeight
                _expansionMatrix = New ExpansionMatrix(CUInt(rowCount), CUInt(columnCount))
            End If
        End Sub
        ''' <summary>
        ''' Decides whether an add, remove or move changes the content area and, if so, performs the
        ''' change and replaces the undo record. For Add and Remove it pushes its own WsResize. For
        ''' Move it pops the WsItemMove already on the stack and folds its Delta into a WsResize. It
        ''' returns True only when it pushed or replaced a record, so callers push their own add or
        ''' remove record only on False.
        ''' </summary>
        Private Function NeedsResize(targetItems As List(Of WorkSpaceItem), action As Enums.WsiActions) As Boolean
            InitializeExpansionAndShrink()
            Dim performedResize As Boolean

            If action = Enums.WsiActions.Add Then
                'See if any expansion is needed  
                Dim itemsInExpansion As List(Of WorkSpaceItem) = NeedsExpansion(targetItems)

                If itemsInExpansion.Count > 0 Then
                    Dim expansionOperations = GetExpansionOperations(itemsInExpansion)

                    If expansionOperations.Count > 0 Then
                        ' The record is pushed before Expand so the later shrink step can pop it
                        ' and push a replacement that also carries shrink operations.
                        _undoStack.Push(New WsResize(expansionOperations, Nothing, Enums.ResizeTypes.AddExpand, CloneList(targetItems)))
                        _redoStack.Clear()
                        CommandManager.InvalidateRequerySuggested()
                        Expand(expansionOperations)
                        performedResize = True
                    End If
                End If


                'Updating here so in case an expansion is needed CheckAndGetShrinkOperations() doesn't return an empty dictionary if the previously occupied cells are empty
                UpdateExpansionMatrix(targetItems, action)

                'If we performed an expansion operation we might also need to shrink
                If performedResize Then
                    ' The shrink check runs on the updated matrix. The replacement record is
                    ' AddExpandAndShrink even when the shrink dictionary is empty; Shrink with an
                    ' empty dictionary changes nothing, so undo can always run both inverses.
                    Dim shrinkOperations = CheckAndGetShrinkOperations()
                    'Replace the WsResize undoAction with the same WsReisze undo action but with shrink operations
                    Dim act As WsResize = CType(_undoStack.Pop(), WsResize)
                    _undoStack.Push(New WsResize(act.ExpandOperations, shrinkOperations, Enums.ResizeTypes.AddExpandAndShrink, act.TargetItems))
                    _redoStack.Clear()
                    CommandManager.InvalidateRequerySuggested()

                    performedResize = True
                    Shrink(shrinkOperations)
                End If
            ElseIf action = Enums.WsiActions.Remove Then
                ' For removals the matrix is updated first, so the cells the items held count as
                ' empty in the shrink check. If a shrink happens, the record is a RemoveShrink
                ' that carries clones of the removed items.
                UpdateExpansionMatrix(targetItems, action)
                Dim shrinkOperations = CheckAndGetShrinkOperations()
                If shrinkOperations.Count > 0 Then
                    _undoStack.Push(New WsResize(Nothing, shrinkOperations, Enums.ResizeTypes.RemoveShrink, CloneList(targetItems)))
                    _redoStack.Clear()
                    CommandManager.InvalidateRequerySuggested()
                    performedResize = True
                    Shrink(shrinkOperations)
                End If
            ElseIf action = Enums.WsiActions.Move Then
                'See if any expansion is needed  
                Dim itemsInExpansion As List(Of WorkSpaceItem) = NeedsExpansion(targetItems)

                ' The move record pushed by the keep-alive timer is expected on top of the stack.
                ' Its Delta, the whole drag, moves into a MoveExpand record, and the plain move
                ' record is dropped.
                If itemsInExpansion.Count > 0 Then
                    Dim expansionOperations = GetExpansionOperations(itemsInExpansion)

                    If expansionOperations.Count > 0 Then
                        Dim tempMoveAction As WsItemMove = CType(_undoStack.Pop(), WsItemMove)
                        _undoStack.Push(New WsResize(expansionOperations, Nothing, Enums.ResizeTypes.MoveExpand, tempMoveAction.Delta, CloneList(targetItems)))
                        _redoStack.Clear()
                        CommandManager.InvalidateRequerySuggested()
                        Expand(expansionOperations)
                        performedResize = True
                    End If
                End If

                'Updating here so in case an expansion is needed CheckAndGetShrinkOperations doesn't return an empty dictionary if the previously occupied cells are empty
                UpdateExpansionMatrix(targetItems, action)
                ' Shrink check for a move. After an expansion, the MoveExpand record on top is
                ' replaced by MoveExpandAndShrink; otherwise the WsItemMove on top is replaced by
                ' MoveShrink. If nothing needs shrinking, the record on top stays as it was.
                Dim shrinkOperations = CheckAndGetShrinkOperations()

                If shrinkOperations.Count > 0 Then
                    'If we performed an expansion operation we might also need to shrink
                    If performedResize Then
                        'Only pop to remove the move operations, after this remove the last element with .pop (we don't need to add it back since it will be re-added in the WsResize operation)
                        Dim tempResizeAction As WsResize = CType(_undoStack.Pop(), WsResize)

                        _undoStack.Push(New WsResize(tempResizeAction.ExpandOperations, shrinkOperations, Enums.ResizeTypes.MoveExpandAndShrink, tempResizeAction.Delta, CloneList(targetItems)))
                        _redoStack.Clear()
                        CommandManager.InvalidateRequerySuggested()
                    Else
                        Dim tempMoveAction As WsItemMove = CType(_undoStack.Pop(), WsItemMove)

                        _undoStack.Push(New WsResize(Nothing, shrinkOperations, Enums.ResizeTypes.MoveShrink, tempMoveAction.Delta, CloneList(targetItems)))
                        _redoStack.Clear()
                        CommandManager.InvalidateRequerySuggested()
                    End If
                    performedResize = True
                    Shrink(shrinkOperations)
                End If
                ' Shrinking the left or top shifts the items, so the items are removed from the
                ' matrix and re-added at their current positions once more.
                UpdateExpansionMatrix(targetItems, action)
            End If

            Return performedResize
        End Function

        ''' <summary>
        ''' Returns the items that are not fully inside the current content rectangle (0, 0,
        ''' ContentWidth, ContentHeight); an empty list means no expansion is needed.
        ''' </summary>
        Private Function NeedsExpansion(targetItems As List(Of WorkSpaceItem)) As List(Of WorkSpaceItem)
            Dim itemsInExpansion As New List(Of WorkSpaceItem)
            For Each wsi As WorkSpaceItem In targetItems
                If Not wsi.IsContainedIn(New Rect(0, 0, ContentWidth, ContentHeight)) Then
                    itemsInExpansion.Add(wsi)
                End If
            Next
            Return itemsInExpansion
        End Function
        ''' <summary>
        ''' For each outside item, finds how many cell rings it needs, then checks the eight regions
        ''' around the content area at that depth. For each side flag of each region the item
        ''' overlaps, it records the ring count, keeping the largest count per side. Example: an
        ''' item that needs 2 rings and reaches the top-left corner region yields Left 2 and Top 2.
        ''' </summary>
        Private Function GetExpansionOperations(itemsInExpansion As List(Of WorkSpaceItem)) As Dictionary(Of Enums.ExpansionAreas, UInteger)
            Dim expansionOperations As New Dictionary(Of Enums.ExpansionAreas, UInteger)
            For Each wsi In itemsInExpansion
                ' Items passed here are outside the content area, so GetNrOfExpansions returns at
                ' least 1, and nrOfExpansions - 1 cannot wrap below zero.
                Dim nrOfExpansions As UInteger = GetNrOfExpansions(wsi, 0)
                'We can expand with one less ring since the iteration above checks if it will fit in the next ring so if it already fits in the current ring (e.g. 3) there is no need to expand again (to have a total of 4 rings)
                For Each expansionArea In GetExpansionAreas(nrOfExpansions - 1, True)
                    ' The region is inset by 1 unit on each side, so an item that only touches the
                    ' region's border does not count.
                    If wsi.IsPartiallyContainedIn(New Rect(expansionArea.Area.X + 1, expansionArea.Area.Y + 1, expansionArea.Area.Width - 2, expansionArea.Area.Height - 2)) Then
                        ' Splits the region's combined flags into single flags by testing each
                        ' bit. A corner region therefore contributes to both of its sides, and the
                        ' result holds only single-side keys.
                        For i As Integer = 0 To 31
                            Dim value As Enums.ExpansionAreas = CType(IIf(i = 31, Integer.MaxValue, System.Math.Pow(2, i)), Enums.ExpansionAreas)
                            If expansionArea.AreaLocation.HasFlag(value) Then
                                UpdateExpansionOperations(expansionOperations, value, nrOfExpansions)
                            End If
                        Next
                    End If
                Next
            Next
            Return expansionOperations
        End Function
        ''' <summary>
        ''' Counts, on the unchanged matrix, empty rows from the bottom, empty columns from the
        ''' right, empty rows from the top and empty columns from the left. A side is added only
        ''' when its count is non-zero, and each count is capped at the row or column count minus
        ''' one. Example: 4 rows whose last two are empty give Bottom 2; a 1 by 1 matrix returns an
        ''' empty dictionary.
        ''' </summary>
        Private Function CheckAndGetShrinkOperations() As Dictionary(Of Enums.ExpansionAreas, UInteger)
            Dim shrinkOperations As New Dictionary(Of Enums.ExpansionAreas, UInteger)
            'Shrinking always needs two passes (one from the outside to determine on which side all cells are empty and one from the inside out to determine the max REAL size of the workspace depending on which columns/rows are empty)
            If _expansionMatrix.RowCount <= 1 AndAlso _expansionMatrix.ColumnCount <= 1 Then Return shrinkOperations
            Dim shrinkValue As UInt32 = 0
            If _expansionMatrix.RowCount > 1 Then
                For Each row In _expansionMatrix.ReverseRows()
                    If Not (row.IsEmpty) Then Exit For
                    shrinkValue += 1
                Next
            End If
            If shrinkValue <> 0 Then
                If (_expansionMatrix.RowCount - shrinkValue < 1) Then
                    shrinkOperations.Add(Enums.ExpansionAreas.Bottom, _expansionMatrix.RowCount - 1)
                Else
                    shrinkOperations.Add(Enums.ExpansionAreas.Bottom, shrinkValue)
                End If
                shrinkValue = 0
            End If
            If _expansionMatrix.ColumnCount > 1 Then
                For Each column In _expansionMatrix.ReverseColumns()
                    If Not (column.IsEmpty) Then Exit For
                    shrinkValue += 1
                Next
            End If
            If shrinkValue <> 0 Then
                If (_expansionMatrix.ColumnCount - shrinkValue < 1) Then
                    shrinkOperations.Add(Enums.ExpansionAreas.Right, _expansionMatrix.ColumnCount - 1)
                Else
                    shrinkOperations.Add(Enums.ExpansionAreas.Right, shrinkValue)
                End If
                shrinkValue = 0
            End If
            If _expansionMatrix.RowCount > 1 Then
                For Each row In _expansionMatrix.Rows
                    If Not (row.IsEmpty) Then Exit For
                    shrinkValue += 1
                Next
            End If
            If shrinkValue <> 0 Then
                If (_expansionMatrix.RowCount - shrinkValue < 1) Then
                    shrinkOperations.Add(Enums.ExpansionAreas.Top, _expansionMatrix.RowCount - 1)
                Else
                    shrinkOperations.Add(Enums.ExpansionAreas.Top, shrinkValue)
                End If
                shrinkValue = 0
            End If
            If _expansionMatrix.ColumnCount > 1 Then
                For Each column In _expansionMatrix.Columns
                    If Not (column.IsEmpty) Then Exit For
                    shrinkValue += 1
                Next
            End If
            If shrinkValue <> 0 Then
                If (_expansionMatrix.ColumnCount - shrinkValue < 1) Then
                    shrinkOperations.Add(Enums.ExpansionAreas.Left, _expansionMatrix.ColumnCount - 1)
                Else
                    shrinkOperations.Add(Enums.ExpansionAreas.Left, shrinkValue)
                End If
            End If

            Return shrinkOperations
        End Function

        ''' <summary>
        ''' Applies each side's count in cells. Left and Top grow the size, prepend matrix cells,
        ''' and shift every item and its connection points by the added width or height, so items
        ''' keep their place relative to the old area. Right and Bottom only grow the size and
        ''' append cells. Example: Left 1 with a minimum width of 1200 grows 1200 to 2400 and moves
        ''' every item 1200 to the right.
        ''' </summary>
        Private Sub Expand(expansionOperations As Dictionary(Of Enums.ExpansionAreas, UInteger), Optional updateConnectedItems As Boolean = False)
            If Not _canExpand Then Return
            For Each expansionOperation In expansionOperations
                Select Case expansionOperation.Key
                    Case Enums.ExpansionAreas.Left
                        ContentWidth += (expansionOperation.Value * MinimumContentWidth)
                        _expansionMatrix.PrependColumns(expansionOperation.Value)
                        For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                            wsi.X += (expansionOperation.Value * MinimumContentWidth)
                            wsi.UpdateConnectionPointLocations(New WindowsPoint(expansionOperation.Value * MinimumContentWidth, 0))
                        Next
                        ' Undo and redo of moves pass True, so connected items are refreshed after
                        ' the shift.
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    Case Enums.ExpansionAreas.Top
                        ContentHeight += (expansionOperation.Value * MinimumContentHeight)
                        _expansionMatrix.PrependRows(expansionOperation.Value)
                        For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                            wsi.Y += (expansionOperation.Value * MinimumContentHeight)
                            wsi.UpdateConnectionPointLocations(New WindowsPoint(0, expansionOperation.Value * MinimumContentHeight))
                        Next
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    Case Enums.ExpansionAreas.Right
                        ContentWidth += (expansionOperation.Value * MinimumContentWidth)
                        _expansionMatrix.AppendColumns(expansionOperation.Value)
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    Case Enums.ExpansionAreas.Bottom
                        ContentHeight += (expansionOperation.Value * MinimumContentHeight)
                        _expansionMatrix.AppendRows(expansionOperation.Value)
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    ' GetExpansionOperations splits flags, so combined keys do not come from it,
                    ' and this case does nothing.
                    Case Enums.ExpansionAreas.Left Or Enums.ExpansionAreas.Top
                        'Do nothing
                End Select
            Next
        End Sub
        ''' <summary>
        ''' Mirror of Expand. Left and Top reduce the size, drop leading matrix cells and shift
        ''' every item back by the removed width or height; Right and Bottom only reduce the size
        ''' and drop trailing cells. Undo passes expand operations here and shrink operations to
        ''' Expand, and redo does the reverse, so the two methods must stay exact inverses.
        ''' </summary>
        Private Sub Shrink(shrinkOperations As Dictionary(Of Enums.ExpansionAreas, UInteger), Optional updateConnectedItems As Boolean = False)
            If Not _canExpand Then Return
            For Each shrinkOperation In shrinkOperations
                Select Case shrinkOperation.Key
                    Case Enums.ExpansionAreas.Left
                        ContentWidth -= (shrinkOperation.Value * MinimumContentWidth)
                        _expansionMatrix.RemoveFirstColumns(shrinkOperation.Value)
                        For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                            wsi.X -= (shrinkOperation.Value * MinimumContentWidth)
                            wsi.UpdateConnectionPointLocations(New WindowsPoint(-shrinkOperation.Value * MinimumContentWidth, 0))
                        Next
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    Case Enums.ExpansionAreas.Top
                        ContentHeight -= (shrinkOperation.Value * MinimumContentHeight)
                        _expansionMatrix.RemoveFirstRows(shrinkOperation.Value)
                        For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                            wsi.Y -= (shrinkOperation.Value * MinimumContentHeight)
                            wsi.UpdateConnectionPointLocations(New WindowsPoint(0, -shrinkOperation.Value * MinimumContentHeight))
                        Next
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    Case Enums.ExpansionAreas.Right
                        ContentWidth -= (shrinkOperation.Value * MinimumContentWidth)
                        _expansionMatrix.RemoveLastColumns(shrinkOperation.Value)
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    Case Enums.ExpansionAreas.Bottom
                        ContentHeight -= (shrinkOperation.Value * MinimumContentHeight)
                        _expansionMatrix.RemoveLastRows(shrinkOperation.Value)
                        If updateConnectedItems Then
                            For Each wsi As WorkSpaceItem In PART_WorkSpaceListBox.Items
                                wsi.UpdateConnectedItems()
                            Next
                        End If
                    Case Enums.ExpansionAreas.Left Or Enums.ExpansionAreas.Top
                        'Do nothing
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Turns Expand and Shrink on or off; NeedsResize still builds and pushes its records while
        ''' they are off.
        ''' </summary>
        Public Sub SetExpansion(canExpand As Boolean)
            _canExpand = canExpand
        End Sub
        ''' <summary>
        ''' Keeps the largest ring count seen per side. Example: if one item needs Left 1 and
        ''' another Left 3, Left ends at 3; a later Left 2 leaves it at 3.
        ''' </summary>
        Private Sub UpdateExpansionOperations(expansionOperations As Dictionary(Of Enums.ExpansionAreas, UInteger), areaOfExpansion As Enums.ExpansionAreas, nrOfExpansions As UInteger)
            'If a value with a smaller nrOfExpansions already exists then replace it, same for adding a moe
            If expansionOperations.ContainsKey(areaOfExpansion) AndAlso expansionOperations(areaOfExpansion) < nrOfExpansions Then
                expansionOperations(areaOfExpansion) = nrOfExpansions
            ElseIf Not expansionOperations.ContainsKey(areaOfExpansion) Then
                expansionOperations.Add(areaOfExpansion, nrOfExpansions)
            End If
        End Sub

        ''' <summary>
        ''' Recursively grows a rectangle by one cell on every side per ring until the item fits,
        ''' and returns the ring count. Example with 1200 by 800 content and cells: an item at X
        ''' -100 fails ring 0, (0, 0, 1200, 800), and fits ring 1, (-1200, -800, 3600, 2400), giving
        ''' 1. The recursion makes one call per ring and ends only once the item fits.
        ''' </summary>
        Private Function GetNrOfExpansions(wsi As WorkSpaceItem, currentExpansionNr As UInteger) As UInteger
            'Note: Since a single cell (CV is 1x1) is positive number unit size (eg. 16) but the ContentWidth/Height can be smaller (e.g. 10) this would result in a negative rect area, it is therefore necessary to use a minimum size for the area 
            Dim workSpaceDimensions As New Rect(currentExpansionNr * -MinimumContentWidth, currentExpansionNr * -MinimumContentHeight, currentExpansionNr * 2 * MinimumContentWidth + ContentWidth, currentExpansionNr * 2 * MinimumContentHeight + ContentHeight)
            'If the current item fits within the contentarea, return the current expansion
            If wsi.IsContainedIn(workSpaceDimensions) Then
                Return currentExpansionNr
            Else
                'Otherwise update the current workSpaceDimensions as well as the current expansion and recall the function
                Return GetNrOfExpansions(wsi, currentExpansionNr + 1)
            End If
        End Function

        ''' <summary>
        ''' Yields the eight regions around the content area, or nine when skipCurrentContentArea is
        ''' False, together with their side flags. A side region reaches ring plus one cells outward
        ''' from the content edge and runs the full content length along it. Example with 1200 by
        ''' 800 cells and ring 1: the left region is (-2400, 0, 2400, ContentHeight) and the
        ''' top-left corner is (-2400, -1600, 2400, 1600).
        ''' </summary>
        Private Iterator Function GetExpansionAreas(Optional ring As UInteger = 0, Optional skipCurrentContentArea As Boolean = True) As IEnumerable(Of ExpansionArea)
            For row As Integer = -1 To 1
                For column As Integer = -1 To 1
                    If column = 0 AndAlso row = 0 AndAlso skipCurrentContentArea Then Continue For
                    Yield New ExpansionArea(New Rect(CDbl(IIf(column < 0, (column - ring) * MinimumContentWidth, IIf(column = 0, 0, ContentWidth))),
                                                     CDbl(IIf(row < 0, (row - ring) * MinimumContentHeight, IIf(row = 0, 0, ContentHeight))),
                                                     CDbl(IIf(column <> 0, (ring + 1) * MinimumContentWidth, ContentWidth)),
                                                     CDbl(IIf(row <> 0, (ring + 1) * MinimumContentHeight, ContentHeight))),
                                            _expansionAreas(New WindowsPoint(row, column)))
                Next
            Next
        End Function

        ''' <summary>
        ''' Keeps the matrix in step with item positions. Add walks the cells in row order: a cell
        ''' that fully contains the item stores it as Full and ends the walk, and each cell whose
        ''' rectangle, inset by 1, overlaps the item stores it as Partial. Remove clears the Id from
        ''' cells until one reports it was Full, and Move removes and then re-adds. Example with
        ''' cells 1200 wide: an item from X 1000 to 1500 is Partial in columns 0 and 1.
        ''' </summary>
        Private Sub UpdateExpansionMatrix(targetItems As List(Of WorkSpaceItem), action As Enums.WsiActions)
            If action = Enums.WsiActions.Add Then
                'Updating one item at a time so if the items are ordered vertically instead of horizontally we don't have to iterate all the cells multiple times 
                For Each targetItem In targetItems
                    For Each expansionElement As ExpansionElement In _expansionMatrix.ElementsPerRow()
                        'Item is fully contained in this cell
                        If targetItem.IsContainedIn(New Rect(expansionElement.Position.X * MinimumContentWidth, expansionElement.Position.Y * MinimumContentHeight, MinimumContentWidth, MinimumContentHeight)) Then
                            expansionElement.UpdateOrAddToElement(targetItem.Id, Enums.ContainmentTypes.Full)
                            Exit For
                        ElseIf targetItem.IsPartiallyContainedIn(New Rect(expansionElement.Position.X * MinimumContentWidth + 1, expansionElement.Position.Y * MinimumContentHeight + 1, MinimumContentWidth - 2, MinimumContentHeight - 2)) Then
                            expansionElement.UpdateOrAddToElement(targetItem.Id, Enums.ContainmentTypes.Partial)
                        End If
                    Next
                Next
            ElseIf action = Enums.WsiActions.Remove Then
                'Updating one item at a time so if the items are ordered vertically instead of horizontally we don't have to iterate all the cells multiple times 
                For Each targetItem In targetItems
                    For Each expansionElement As ExpansionElement In _expansionMatrix.ElementsPerRow()
                        ' The walk can stop at the Full cell because an item stored as Full sits
                        ' in that one cell only, while Partial entries can lie in several cells,
                        ' so the walk continues past them.
                        If expansionElement.RemoveFromElement(targetItem.Id) = Enums.ContainmentTypes.Full Then Exit For
                    Next
                Next
            ElseIf action = Enums.WsiActions.Move Then
                'Updating one item at a time so if the items are ordered vertically instead of horizontally we don't have to iterate all the cells multiple times
                'First remove the item from the expansionmatrix 
                For Each targetItem In targetItems
                    For Each expansionElement As ExpansionElement In _expansionMatrix.ElementsPerRow()
                        If expansionElement.RemoveFromElement(targetItem.Id) = Enums.ContainmentTypes.Full Then Exit For
                    Next
                Next
                'Then re-add it with the updated info
                For Each targetItem In targetItems
                    For Each expansionElement As ExpansionElement In _expansionMatrix.ElementsPerRow()
                        'Item is fully contained in this cell
                        If targetItem.IsContainedIn(New Rect(expansionElement.Position.X * MinimumContentWidth, expansionElement.Position.Y * MinimumContentHeight, MinimumContentWidth, MinimumContentHeight)) Then
                            expansionElement.UpdateOrAddToElement(targetItem.Id, Enums.ContainmentTypes.Full)
                            Exit For
                        ElseIf targetItem.IsPartiallyContainedIn(New Rect(expansionElement.Position.X * MinimumContentWidth + 1, expansionElement.Position.Y * MinimumContentHeight + 1, MinimumContentWidth - 2, MinimumContentHeight - 2)) Then
                            expansionElement.UpdateOrAddToElement(targetItem.Id, Enums.ContainmentTypes.Partial)
                        End If
                    Next
                Next

            End If
        End Sub


#End Region

#Region "Clone/Compare"


        ''' <summary>
        ''' Records store clones rather than live items, and undo and redo insert fresh clones of
        ''' those clones, so a record can be replayed several times; live items are found again by
        ''' Id.
        ''' </summary>
        Private Function CloneList(targetItems As List(Of WorkSpaceItem)) As List(Of WorkSpaceItem)
            Dim clonedList As New List(Of WorkSpaceItem)
            For Each itm In targetItems
                clonedList.Add(CType(itm.Clone(), WorkSpaceItem))
            Next
            Return clonedList
        End Function

        Private Function FindItemInContentArea(wsi As WorkSpaceItem) As WorkSpaceItem
            Return FindItemInContentArea(wsi.Id)
        End Function

        ''' <summary>
        ''' Linear search of the displayed items by Id. It returns Nothing when the item is gone,
        ''' which lets undo and redo skip items removed since the record was made.
        ''' </summary>
        Private Function FindItemInContentArea(wsiId As Long) As WorkSpaceItem
            For Each itm As WorkSpaceItem In PART_WorkSpaceListBox.Items
                If itm.Id = wsiId Then Return itm
            Next
            Return Nothing
        End Function

#End Region

#Region "Undo/Redo"

        ''' <summary>
        ''' Clears only the undo history. No requery is raised here, so command state refreshes on
        ''' the next requery.
        ''' </summary>
        Public Sub ClearUndoStack()
            _undoStack.Clear()
        End Sub

        Public Sub ClearRedoStack()
            _redoStack.Clear()
        End Sub
        ''' <summary>
        ''' Pops the newest record, applies its inverse and moves the record onto the redo stack.
        ''' Precondition: the stack is not empty, which UndoWsiActionCommand_CanExecute ensures.
        ''' Collection changes made here run with recording disabled, so they create no new records
        ''' and do not clear the redo stack.
        ''' </summary>
        Private Sub UndoAction()
            Dim action As WsAction = _undoStack.Pop()
            ' Dispatch compares the exact runtime type, so a record of any other type matches no
            ' branch and is only moved to the redo stack.
            Dim actionType As Type = action.GetType()
            If (actionType = GetType(WsItemAddOrRemove)) Then
                'Do an undo on an wsi add or remove
                Dim addOrRemoveAction As WsItemAddOrRemove = CType(action, WsItemAddOrRemove)
                _disableCollectionChangedUndoRedo = True
                If addOrRemoveAction.ActionType = Enums.WsiActions.Add Then
                    'Was an add, remove items from the workspace
                    For Each wsiToRemove In addOrRemoveAction.TargetItems
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Remove(wsiToRemove)
                    Next
                    'Also go disconnect the items, all items that were connected to them need to disconnect unless they were connected before (thus would've been deleted before this add)
                    DisconnectAdd(addOrRemoveAction.TargetItems)
                    'Fix the expansionMatrix
                    UpdateExpansionMatrix(addOrRemoveAction.TargetItems, Enums.WsiActions.Remove)
                ElseIf addOrRemoveAction.ActionType = Enums.WsiActions.Remove Then
                    'Was a remove, Add items to the workspace
                    Dim lst As New List(Of WorkSpaceItem)
                    ' Re-adds fresh clones instead of the recorded objects, keeping the record
                    ' unchanged for a later redo; Reconnect then restores links from the clones'
                    ' stored connections.
                    For Each wsiToAdd In addOrRemoveAction.TargetItems
                        Dim clonedWsi = wsiToAdd.Clone()
                        lst.Add(CType(clonedWsi, WorkSpaceItem))
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Add(CType(clonedWsi, WorkSpaceItem))
                    Next
                    Reconnect(lst)
                    'Expand back
                    UpdateExpansionMatrix(lst, Enums.WsiActions.Add)
                End If
                _disableCollectionChangedUndoRedo = False
            ElseIf actionType = GetType(WsItemMove) Then
                'Do an undo on an wsi move
                Dim moveAction As WsItemMove = CType(action, WsItemMove)
                ' Moves each still-present item back by the whole drag delta; items no longer in
                ' the workspace are skipped.
                For Each tempWsi In moveAction.TargetItems
                    Dim originalWsi = FindItemInContentArea(tempWsi)
                    If originalWsi IsNot Nothing Then
                        'Move and reconnect the item
                        originalWsi.X -= (moveAction.Delta.X)
                        originalWsi.Y -= (moveAction.Delta.Y)
                        originalWsi.UpdateConnectionPointLocations(New WindowsPoint(-moveAction.Delta.X, -moveAction.Delta.Y))
                        originalWsi.UpdateConnectedItems()
                    End If
                Next
                'No need to update expansion matrix
            ElseIf actionType = GetType(WsResize) Then
                'Do an undo on an wsi resize
                Dim resizeAction As WsResize = CType(action, WsResize)
                _disableCollectionChangedUndoRedo = True
                ' Inverse of AddExpand: the items are removed, then the area shrinks by the same
                ' counts the add expanded by. That also shifts the remaining items back if the
                ' left or top had grown.
                If resizeAction.ResizeType = Enums.ResizeTypes.AddExpand Then
                    'Was an expandaction, just remove the items without doing anything else
                    For Each wsiToRemove In resizeAction.TargetItems
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Remove(wsiToRemove)
                    Next
                    Shrink(resizeAction.ExpandOperations)

                    'Also go disconnect the items, all items that were connected to them need to disconnect unless they were connected before (thus would've been deleted before this add)
                    DisconnectAdd(resizeAction.TargetItems)
                    'Update expansionmatrix
                    UpdateExpansionMatrix(resizeAction.TargetItems, Enums.WsiActions.Remove)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.RemoveShrink Then
                    'Was an shrinkaction, add the items back as clones to the original items
                    Dim lst As New List(Of WorkSpaceItem)
                    ' Inverse of RemoveShrink: Expand runs first so the recorded coordinates,
                    ' taken before the shrink shifted the items, land in the restored area; the
                    ' clones are re-added afterwards.
                    Expand(resizeAction.ShrinkOperations)
                    For Each wsiToAdd In resizeAction.TargetItems
                        Dim clonedWsi = wsiToAdd.Clone()
                        lst.Add(CType(clonedWsi, WorkSpaceItem))
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Add(CType(clonedWsi, WorkSpaceItem))
                    Next
                    'Fix the item connections
                    Reconnect(lst)
                    UpdateExpansionMatrix(lst, Enums.WsiActions.Add)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.AddExpandAndShrink Then
                    'First fix shrink operations (so expand then shrink normally) By reversing it
                    Expand(resizeAction.ShrinkOperations)
                    'Fix the expand operations
                    For Each wsiToRemove In resizeAction.TargetItems
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Remove(wsiToRemove)
                    Next

                    'Shrink back
                    Shrink(resizeAction.ExpandOperations)

                    'Also go disconnect the items, all items that were connected to them need to disconnect unless they were connected before (thus would've been deleted before this add)
                    DisconnectAdd(resizeAction.TargetItems)
                    'Update expansionmatrix
                    UpdateExpansionMatrix(resizeAction.TargetItems, Enums.WsiActions.Remove)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.MoveExpand Then
                    ' Inverse of MoveExpand: items go back by the drag delta before Shrink, which
                    ' removes the added cells, shifts everything back and refreshes connected
                    ' items.
                    Dim originalWsiList As New List(Of WorkSpaceItem)
                    For Each tempWsi In resizeAction.TargetItems
                        Dim originalWsi = FindItemInContentArea(tempWsi)
                        If originalWsi IsNot Nothing Then
                            originalWsi.X -= (resizeAction.Delta.X)
                            originalWsi.Y -= (resizeAction.Delta.Y)
                            originalWsi.UpdateConnectionPointLocations(New WindowsPoint(-resizeAction.Delta.X, -resizeAction.Delta.Y))
                            originalWsiList.Add(originalWsi)
                        End If
                    Next
                    'Shrink back, no need to tell which connected item moved since the shrink function calls the UpdatedConnectedItem method anyway
                    Shrink(resizeAction.ExpandOperations, True)
                    ' The items' old cell entries are removed by Id and the items are registered
                    ' again at their restored positions.
                    UpdateExpansionMatrix(originalWsiList, Enums.WsiActions.Move)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.MoveShrink Then
                    Dim originalWsiList As New List(Of WorkSpaceItem)
                    For Each tempWsi In resizeAction.TargetItems
                        Dim originalWsi = FindItemInContentArea(tempWsi)
                        If originalWsi IsNot Nothing Then
                            originalWsi.X -= (resizeAction.Delta.X)
                            originalWsi.Y -= (resizeAction.Delta.Y)
                            originalWsi.UpdateConnectionPointLocations(New WindowsPoint(-resizeAction.Delta.X, -resizeAction.Delta.Y))
                            originalWsiList.Add(originalWsi)
                        End If
                    Next
                    'Expand back, no need to tell which connected item moved since the expand function calls the UpdatedConnectedItem method anyway
                    Expand(resizeAction.ShrinkOperations, True)
                    UpdateExpansionMatrix(originalWsiList, Enums.WsiActions.Move)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.MoveExpandAndShrink Then
                    ' Runs in the reverse order of the original operation: the recorded shrink is
                    ' undone by Expand before the recorded expansion is undone by Shrink.
                    Dim originalWsiList As New List(Of WorkSpaceItem)
                    For Each tempWsi In resizeAction.TargetItems
                        Dim originalWsi = FindItemInContentArea(tempWsi)
                        If originalWsi IsNot Nothing Then
                            originalWsi.X -= (resizeAction.Delta.X)
                            originalWsi.Y -= (resizeAction.Delta.Y)
                            originalWsi.UpdateConnectionPointLocations(New WindowsPoint(-resizeAction.Delta.X, -resizeAction.Delta.Y))
                            originalWsiList.Add(originalWsi)
                        End If
                    Next
                    'Since it was first expand then shrink we need to first shrink again then expand
                    'no need to tell which connected item moved since the expand/shrink function calls the updated connected item method anyway
                    Expand(resizeAction.ShrinkOperations, True)
                    Shrink(resizeAction.ExpandOperations, True)
                    UpdateExpansionMatrix(originalWsiList, Enums.WsiActions.Move)
                End If
                _disableCollectionChangedUndoRedo = False
            End If

            ' The same record object goes onto the redo stack, so redo replays exactly what was
            ' undone.
            _redoStack.Push(action)
        End Sub

        ''' <summary>
        ''' Mirror of UndoAction: pops the newest redo record, reapplies it and pushes it back onto
        ''' the undo stack without clearing the redo stack. Precondition: the redo stack is not
        ''' empty.
        ''' </summary>
        Private Sub RedoAction()
            'Do a redo on an wsi add or remove
            Dim action As WsAction = _redoStack.Pop()
            Dim actionType As Type = action.GetType()
            If (actionType = GetType(WsItemAddOrRemove)) Then
                Dim addOrRemoveAction As WsItemAddOrRemove = CType(action, WsItemAddOrRemove)
                _disableCollectionChangedUndoRedo = True
                If addOrRemoveAction.ActionType = Enums.WsiActions.Add Then
                    'Was an add undo, add it and reconnect the items
                    Dim lst As New List(Of WorkSpaceItem)
                    ' Redo of an add re-inserts fresh clones, so after the redo the live items are
                    ' new objects carrying the recorded Ids.
                    For Each wsiToAdd In addOrRemoveAction.TargetItems
                        Dim clonedWsi = wsiToAdd.Clone()
                        lst.Add(CType(clonedWsi, WorkSpaceItem))
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Add(CType(clonedWsi, WorkSpaceItem))
                    Next
                    Reconnect(lst)
                    'Expand back
                    UpdateExpansionMatrix(lst, Enums.WsiActions.Add)

                ElseIf addOrRemoveAction.ActionType = Enums.WsiActions.Remove Then
                    'Was a remove undo, remove it and remove the connections
                    For Each wsiToRemove In addOrRemoveAction.TargetItems
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Remove(wsiToRemove)
                    Next
                    ' Disconnect makes each item recorded in ClonedDisconnects drop its link to
                    ' the removed item, the reverse of the second half of Reconnect.
                    Disconnect(addOrRemoveAction.TargetItems)
                    UpdateExpansionMatrix(addOrRemoveAction.TargetItems, Enums.WsiActions.Remove)
                End If
                _disableCollectionChangedUndoRedo = False
            ElseIf actionType = GetType(WsItemMove) Then
                Dim moveAction As WsItemMove = CType(action, WsItemMove)
                For Each tempWsi In moveAction.TargetItems
                    Dim originalWsi = FindItemInContentArea(tempWsi)
                    If originalWsi IsNot Nothing Then
                        'Move and reconnect the item
                        originalWsi.X += (moveAction.Delta.X)
                        originalWsi.Y += (moveAction.Delta.Y)
                        originalWsi.UpdateConnectionPointLocations(New WindowsPoint(moveAction.Delta.X, moveAction.Delta.Y))
                        originalWsi.UpdateConnectedItems()
                    End If
                Next
                'No need to update expansion matrix
            ElseIf actionType = GetType(WsResize) Then
                'Do a redo on an wsi resize
                Dim resizeAction As WsResize = CType(action, WsResize)
                _disableCollectionChangedUndoRedo = True
                If resizeAction.ResizeType = Enums.ResizeTypes.AddExpand Then
                    Dim lst As New List(Of WorkSpaceItem)
                    'Was an add, add it and reconnect the items
                    For Each wsiToAdd In resizeAction.TargetItems
                        Dim clonedWsi = wsiToAdd.Clone()
                        lst.Add(CType(clonedWsi, WorkSpaceItem))
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Add(CType(clonedWsi, WorkSpaceItem))
                    Next
                    ' Items are added before Expand, so a left or top expansion shifts them along
                    ' with the rest, matching the order of the original add, whose clones were
                    ' taken before the expansion.
                    Expand(resizeAction.ExpandOperations)
                    'Reconnect disconnects
                    Reconnect(lst)
                    'Expand back
                    UpdateExpansionMatrix(lst, Enums.WsiActions.Add)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.RemoveShrink Then
                    'Was a remove, remove the items then remove the connections
                    For Each wsiToRemove In resizeAction.TargetItems
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Remove(wsiToRemove)
                    Next

                    ' Items are removed before Shrink, so the shrink shifts only the items that
                    ' stay, as in the original removal.
                    Shrink(resizeAction.ShrinkOperations)

                    Disconnect(resizeAction.TargetItems)
                    UpdateExpansionMatrix(resizeAction.TargetItems, Enums.WsiActions.Remove)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.AddExpandAndShrink Then
                    Dim lst As New List(Of WorkSpaceItem)
                    'Was an add, add it and reconnect the items
                    For Each wsiToAdd In resizeAction.TargetItems
                        Dim clonedWsi = wsiToAdd.Clone()
                        lst.Add(CType(clonedWsi, WorkSpaceItem))
                        CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Add(CType(clonedWsi, WorkSpaceItem))
                    Next

                    'Expand then shrink
                    Expand(resizeAction.ExpandOperations)
                    'Reconnect disconnects
                    Reconnect(lst)
                    'Expand back
                    UpdateExpansionMatrix(lst, Enums.WsiActions.Add)

                    ' Shrink comes last, after the matrix knows the added items, mirroring the
                    ' order in NeedsResize.
                    Shrink(resizeAction.ShrinkOperations)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.MoveExpand Then
                    ' Redo of MoveExpand: items move forward by the delta, then Expand grows the
                    ' area, shifting everything if the left or top grew, and refreshes connected
                    ' items.
                    Dim originalWsiList As New List(Of WorkSpaceItem)
                    For Each tempWsi In resizeAction.TargetItems
                        Dim originalWsi = FindItemInContentArea(tempWsi)
                        If originalWsi IsNot Nothing Then
                            originalWsi.X += (resizeAction.Delta.X)
                            originalWsi.Y += (resizeAction.Delta.Y)
                            originalWsi.UpdateConnectionPointLocations(New WindowsPoint(resizeAction.Delta.X, resizeAction.Delta.Y))
                            originalWsiList.Add(originalWsi)
                        End If
                    Next
                    'Expand back, no need to tell which connected item moved since the expand function calls the UpdatedConnectedItem method anyway
                    Expand(resizeAction.ExpandOperations, True)
                    UpdateExpansionMatrix(originalWsiList, Enums.WsiActions.Move)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.MoveShrink Then
                    Dim originalWsiList As New List(Of WorkSpaceItem)
                    For Each tempWsi In resizeAction.TargetItems
                        Dim originalWsi = FindItemInContentArea(tempWsi)
                        If originalWsi IsNot Nothing Then
                            originalWsi.X += (resizeAction.Delta.X)
                            originalWsi.Y += (resizeAction.Delta.Y)
                            originalWsi.UpdateConnectionPointLocations(New WindowsPoint(resizeAction.Delta.X, resizeAction.Delta.Y))
                            originalWsiList.Add(originalWsi)
                        End If
                    Next
                    'No need to tell which connected item moved since the shrink function calls the UpdatedConnectedItem method anyway
                    Shrink(resizeAction.ShrinkOperations, True)
                    UpdateExpansionMatrix(originalWsiList, Enums.WsiActions.Move)
                ElseIf resizeAction.ResizeType = Enums.ResizeTypes.MoveExpandAndShrink Then
                    Dim originalWsiList As New List(Of WorkSpaceItem)
                    For Each tempWsi In resizeAction.TargetItems
                        Dim originalWsi = FindItemInContentArea(tempWsi)
                        If originalWsi IsNot Nothing Then
                            originalWsi.X += (resizeAction.Delta.X)
                            originalWsi.Y += (resizeAction.Delta.Y)
                            originalWsi.UpdateConnectionPointLocations(New WindowsPoint(resizeAction.Delta.X, resizeAction.Delta.Y))
                            originalWsiList.Add(originalWsi)
                        End If
                    Next
                    'Expand then shrink, no need to tell which connected item moved since the expand/shrink functions call the UpdatedConnectedItem method anyway
                    Expand(resizeAction.ExpandOperations, True)
                    Shrink(resizeAction.ShrinkOperations, True)
                    UpdateExpansionMatrix(originalWsiList, Enums.WsiActions.Move)
                End If
                _disableCollectionChangedUndoRedo = False
            End If

            ' Returning the record to the undo stack lets the same operation be undone again.
            _undoStack.Push(action)
        End Sub

#End Region

#Region "Connections/Disconnections"


        ''' <summary>
        ''' Batches a drag into one undo record. Each call adds its step to _delta, and a new timer
        ''' is created only when none is running. That timer's callback pushes the item list
        ''' captured at creation together with the total delta, then zeroes _delta. Nudge is called
        ''' on every step. Example: steps (5,0), (3,2) and (-1,1) in one run give one WsItemMove
        ''' with delta (7,3).
        ''' </summary>
        Private Sub DelayedMove750(movedList As IList(Of WorkSpaceItem), dragVector As Vector)
            _delta += dragVector

            If _keepAliveTimer750 Is Nothing OrElse Not _keepAliveTimer750.IsRunning Then
                _keepAliveTimer750 = New KeepAliveTimer(TimeSpan.FromMilliseconds(750), Sub()
                                                                                            _undoStack.Push(New WsItemMove(movedList, _delta))
                                                                                            _delta = New Vector
                                                                                            _redoStack.Clear()
                                                                                            CommandManager.InvalidateRequerySuggested()
                                                                                        End Sub)
            End If
            _keepAliveTimer750.Nudge()
        End Sub


        ''' <summary>
        ''' Extends a removal by cascading. For items with RemovesConnectedItems, every connected
        ''' item still displayed is removed without recording and appended to wsiList, so the caller
        ''' records it with the batch; the method recurses when that item cascades too. Items that
        ''' do not cascade but have connections drop their links to the displayed items they are
        ''' connected to.
        ''' </summary>
        Private Sub DoConnectedRemove(ByRef wsiList As List(Of WorkSpaceItem))
            'Loop though de deletion list and see if it contains any items that should also remove connected items if removed
            Dim cascadingItems As New List(Of WorkSpaceItem)
            Dim addDisconnectList As New List(Of WorkSpaceItem)
            For Each itm In wsiList
                If itm.RemovesConnectedItems Then
                    cascadingItems.Add(itm)
                ElseIf itm.ConnectedItems.Count > 0 Then
                    addDisconnectList.Add(itm)
                End If
            Next
            If cascadingItems.Count > 0 Then
                ' Recording is disabled because the removals below belong to the caller's single
                ' record.
                _disableCollectionChangedUndoRedo = True
                'If there's any items with a connected delete we loop though its connections and add them
                For Each cascadingItem In cascadingItems
                    If cascadingItem.RemovesConnectedItems Then
                        'Add the objects to delete with the main list
                        For Each connections In cascadingItem.ConnectedItems
                            For Each connItem In connections.Value.Item2
                                'The items should be found in the content area and can be removed 
                                Dim wsiFound = FindItemInContentArea(connItem)
                                If Not (wsiFound Is Nothing) Then
                                    CType(PART_WorkSpaceListBox.ItemsSource, ICollection(Of WorkSpaceItem)).Remove(wsiFound)
                                    wsiList.Add(wsiFound)
                                    If wsiFound.RemovesConnectedItems Then
                                        DoConnectedRemove(wsiList)
                                        ' The recursive call re-enables recording at its end, so
                                        ' recording is disabled again before further removals in
                                        ' this loop.
                                        _disableCollectionChangedUndoRedo = True
                                    Else
                                        addDisconnectList.Add(wsiFound)
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next
                _disableCollectionChangedUndoRedo = False
            End If
            If addDisconnectList.Count > 0 Then
                'This shouldn't be the case, needs more testing but since it could end up in a deadlock it's best to disconnect/reconnect the ClonedDisconnectsList
                For Each disconnectingItem In addDisconnectList
                    disconnectingItem.ClonedDisconnects.Clear()
                    For Each connections In disconnectingItem.ConnectedItems
                        For Each item In connections.Value.Item2
                            Dim connectedWsi = FindItemInContentArea(item)
                            If Not (connectedWsi Is Nothing) Then
                                disconnectingItem.DisconnectFrom(connectedWsi)
                            End If
                        Next
                    Next
                Next
            End If

        End Sub

        ''' <summary>
        ''' Restores links after items are re-added. Each item reconnects to the items in its
        ''' ClonedConnections, and items listed in its ClonedDisconnects connect back to it. Ids
        ''' that are no longer displayed are skipped, so every item of the batch must already be in
        ''' the collection before this runs.
        ''' </summary>
        Private Sub Reconnect(wsiList As List(Of WorkSpaceItem))
            For Each itm In wsiList
                For Each con As ItemConnection In itm.ClonedConnections
                    Dim wsiFound As WorkSpaceItem = FindItemInContentArea(con.ConnectedItemId)
                    If wsiFound IsNot Nothing Then
                        itm.Connect(wsiFound, con.ConnectionPoint)
                    End If
                Next
                For Each dscnct As ItemConnection In itm.ClonedDisconnects
                    Dim wsiFound = FindItemInContentArea(dscnct.ConnectedItemId)
                    If wsiFound IsNot Nothing Then
                        wsiFound.Connect(itm, dscnct.ConnectionPoint)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Makes each item recorded in a removed item's ClonedDisconnects drop its link to it;
        ''' items that are no longer displayed are skipped.
        ''' </summary>
        Private Sub Disconnect(wsiList As List(Of WorkSpaceItem))
            For Each itm In wsiList
                For Each dscnct As ItemConnection In itm.ClonedDisconnects
                    Dim wsiFound = FindItemInContentArea(dscnct.ConnectedItemId)
                    If wsiFound IsNot Nothing Then wsiFound.Disconnect(itm)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Inverse of a re-add: clears each item's ClonedDisconnects, then disconnects the item
        ''' from every displayed item recorded in its ClonedConnections.
        ''' </summary>
        Private Sub DisconnectAdd(wsiList As List(Of WorkSpaceItem))
            For Each itm In wsiList
                itm.ClonedDisconnects.Clear()
                For Each con As ItemConnection In itm.ClonedConnections
                    Dim wsiFound As WorkSpaceItem = FindItemInContentArea(con.ConnectedItemId)
                    If Not (wsiFound Is Nothing) Then
                        itm.DisconnectFrom(wsiFound)
                    End If
                Next
            Next
        End Sub

#End Region

    End Class
End Namespace
