Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis

Namespace Collections
    ''' <summary>
    ''' Represents an Observable Collection object that supports data binding to controls,
    ''' and re-sorting when an item changes.
    ''' </summary>
    <Serializable>
    Public Class SortedItemChangedObservableCollection(Of T As {IComparable(Of T), INotifyPropertyChanged})
        Inherits ObservableCollection(Of T)
        ''' <summary>
        ''' When Nothing, items are ordered by their own CompareTo; when set, this comparer is used
        ''' for every comparison instead.
        ''' </summary>
        Private ReadOnly _comparer As IComparer(Of T)
        Const _insertErrorMessage As String = "Inserting and moving an item using an explicit index is not support."

#Region "ItemProperty Event"

        ''' <summary>
        ''' Raised when a property on an item in the collection has changed.
        ''' </summary>
        ''' <remarks>Property handler event is only raised when T implements the INotifyPropertyChanged Interface</remarks>
        <NonSerialized> Public Event ItemPropertyChanged As System.ComponentModel.PropertyChangedEventHandler

        ''' <summary>
        ''' Moves the changed item to the place its ordering now calls for, then raises the
        ''' OnitemPropertyChanged event.
        ''' </summary>
        Protected Sub OnItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' The item is taken out of the underlying list only to search its new place among the
            ' others; MoveItem then reports the change as one Move.
            Dim item = DirectCast(sender, T)
            Dim oldIndex = Me.Items.IndexOf(item)
            If oldIndex >= 0 Then
                Me.Items.RemoveAt(oldIndex)
                Dim newIndex = DivideAndConquer(item, 0, Me.Items.Count - 1)
                Me.Items.Insert(oldIndex, item)
                If newIndex <> oldIndex Then MyBase.MoveItem(oldIndex, newIndex)
            End If
            ' The sender is the item whose property changed, not this collection, because the
            ' handler is attached directly to each item.
            RaiseEvent ItemPropertyChanged(sender, e)
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Insert an item in the collection in an order based on the item's
        ''' implementation of IComparable or a custom comparer function if one
        ''' has been returned from GetSortComparer.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, newItem As T)
            ' if the list is empty...
            If Me.Count = 0 Then
                ' insert the first item in the list at index 0
                MyBase.InsertItem(0, newItem)

                ' attach the property handlers for the new item
                AddHandler newItem.PropertyChanged, AddressOf OnItemPropertyChanged

                Return
            End If

            ' The search spans every current index, so the result can equal Count, which means
            ' append at the end.
            Dim newIndex As Integer = DivideAndConquer(newItem, 0, Me.Count - 1)
            ' The caller's index is never used; the position comes only from the ordering.
            MyBase.InsertItem(newIndex, newItem)

            ' Each add subscribes once, so an item added twice has two subscriptions, and each
            ' RemoveItem drops one.
            AddHandler newItem.PropertyChanged, AddressOf OnItemPropertyChanged
        End Sub

        ''' <summary>
        ''' Replace the item at the given index with a new item and reindex if needed.
        ''' </summary>
        Protected Overrides Sub SetItem(index As Integer, newItem As T)
            RemoveItem(index)
            InsertItem(index, newItem)
        End Sub

        ''' <summary>
        ''' Remove the item at the given index.
        ''' </summary>
        Protected Overrides Sub RemoveItem(index As Integer)
            ' Unsubscribe while the index still refers to the item being removed.
            RemoveHandler Me.Item(index).PropertyChanged, AddressOf OnItemPropertyChanged
            MyBase.RemoveItem(index)
        End Sub

        ''' <summary>
        ''' Remove all items from the collection.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            ' Handlers are detached before the base clears the list, since afterwards the items
            ' are no longer reachable through the collection.
            For Each item As T In Me
                RemoveHandler item.PropertyChanged, AddressOf OnItemPropertyChanged
            Next
            MyBase.ClearItems()
        End Sub

#End Region

#Region "Divide and Conquer to search for insert index"

        ''' <summary>
        ''' Use a binary search to recursively determine where 
        ''' the new value should be inserted.
        ''' </summary>
        Private Function DivideAndConquer(newItem As T, lowIndex As Integer,
                                          highIndex As Integer) As Integer

            ' Integer division rounds down: low 4 and high 9 give mid 6.
            Dim midIndex = (lowIndex + highIndex) \ 2

            ' base case, search via iteration when the value isn't found
            ' and the low index equals the high index
            If midIndex = 0 Then
                ' With non-negative indices, mid is 0 only when low + high is 0 or 1, so this scan
                ' covers at most two slots.
                Return SearchIndexByIteration(lowIndex, highIndex, newItem)
            End If

            ' A supplied comparer always takes precedence over the item's CompareTo.
            Dim result As Integer
            If Me._comparer IsNot Nothing Then
                result = Me._comparer.Compare(newItem, Me.Item(midIndex))
            Else
                result = newItem.CompareTo(Me.Item(midIndex))
            End If

            If result < 0 Then
                ' Ranges whose index sum is under 100 are scanned linearly instead of halved
                ' again. For example, low 0 and mid 40 scan indices 0 to 39.
                If (lowIndex + midIndex) < 100 Then
                    Return SearchIndexByIteration(lowIndex, midIndex - 1, newItem)
                End If

                Return DivideAndConquer(newItem, lowIndex, midIndex - 1)

            ElseIf result > 0 Then
                ' The second test is true when highIndex is midIndex or midIndex + 1, where
                ' halving again would not narrow the range.
                If (midIndex + highIndex) < 100 OrElse
                   midIndex = (midIndex + highIndex) \ 2 Then
                    Return SearchIndexByIteration(midIndex + 1, highIndex, newItem)

                End If

                Return DivideAndConquer(newItem, midIndex + 1, highIndex)
            End If

            ' An equal item was found, so the new item goes just before it.
            Return midIndex
        End Function

        ''' <summary>
        ''' When the Divide and Conquer recursion has narrowed down the ranges
        ''' to a small enough size, just iterate to find where the new value
        ''' should be inserted to maintain order.
        ''' </summary>
        Private Function SearchIndexByIteration(lowIndex As Integer,
                                                highIndex As Integer, x As T) As Integer

            ' This returns the first index whose item sorts after x, so x lands after any items
            ' equal to it.
            For aIndex = lowIndex To highIndex

                If Me._comparer IsNot Nothing Then
                    If Me._comparer.Compare(x, Me.Item(aIndex)) < 0 Then _
                        Return aIndex
                    Continue For
                End If

                If x.CompareTo(Me.Item(aIndex)) < 0 Then Return aIndex
            Next

            ' No larger item was found, so the result is the slot past the range. When highIndex
            ' is Count - 1, this is an append.
            Return highIndex + 1
        End Function

#End Region

#Region "New and Obsolete Methods"

        ''' <summary>
        ''' Initialize a new instance with an optional comparer.
        ''' </summary>
        Public Sub New(Optional comparer As IComparer(Of T) = Nothing)
            ' Passing Nothing keeps the natural ordering from CompareTo.
            _comparer = comparer
        End Sub

        ''' <summary>
        ''' Insert and Move methods are public methods in the base class, but cannot
        ''' be used in a meaningful way in this class.  They simply throw an exception
        ''' to say they aren't supported.
        ''' </summary>
        <Obsolete(_insertErrorMessage)>
        Public Overloads Sub Insert(index As Integer, newItem As T)
            ' This only shadows the base Insert. A call through a Collection(Of T) reference still
            ' reaches InsertItem, which ignores the index.
            Throw New NotSupportedException(_insertErrorMessage)
        End Sub

        ''' <summary>
        ''' Insert and Move methods are public methods in the base class, but cannot
        ''' be used in a meaningful way in this class.  They simply throw an exception
        ''' to say they aren't supported.
        ''' </summary>
        <Obsolete(_insertErrorMessage)>
        Public Overloads Sub Move(oldIndex As Integer, newIndex As Integer)
            Throw New NotSupportedException(_insertErrorMessage)
        End Sub

#End Region

#Region "Convert To List"

        ''' <summary>
        ''' Returns a reference to this collection strongly-typed as IList(Of T).
        ''' </summary>
        Public Function ToList() As IList(Of T)
            ' This is the wrapped list, not a copy. Changes made through it skip sorting, handler
            ' wiring and change notifications.
            Return Me.Items
        End Function

#End Region

#Region "Detach Property Handlers"

        ''' <summary>
        ''' Used to re-attach the property changed handlers after deserialization.
        ''' </summary>
        Public Sub ReAttachEventHandlers()
            ' Removing before adding makes this repeatable: if handlers are still attached, each
            ' item ends with one subscription, not two.
            For Each item As T In Me.Items
                RemoveHandler item.PropertyChanged, AddressOf OnItemPropertyChanged
                AddHandler item.PropertyChanged, AddressOf OnItemPropertyChanged
            Next
        End Sub

#End Region

    End Class
End Namespace
