Imports System.ComponentModel
Imports Talmedor.Collections
Imports Xunit

Public Class SortedCollectionTests
    ''' <summary>
    ''' A sortable item that reports changes of its value.
    ''' </summary>
    Private Class Item
        Implements IComparable(Of Item), INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private _value As Integer

        Public Sub New(v As Integer)
            _value = v
        End Sub

        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(v As Integer)
                _value = v
                ' Every set raises PropertyChanged, which is what
                ' SortedItemChangedObservableCollection listens to.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Value)))
            End Set
        End Property

        Public Function CompareTo(other As Item) As Integer Implements IComparable(Of Item).CompareTo
            ' Items order by their value, so a value change can move an item.
            Return _value.CompareTo(other._value)
        End Function
    End Class

    <Fact>
    Public Sub AddsInOrderAndReplacesInPlace()
        Dim c As New SortedObservableCollection(Of Integer)
        ' The duplicate 3 is kept, and both copies sit side by side.
        For Each v In {5, 1, 4, 2, 3, 3}
            c.Add(v)
        Next
        Assert.Equal({1, 2, 3, 3, 4, 5}, c.ToArray())
        ' Assigning at index 0 replaces 1 with 6, and 6 moves to its sorted place at the end
        ' rather than staying at index 0.
        c(0) = 6
        Assert.Equal({2, 3, 3, 4, 5, 6}, c.ToArray())
        ' A reversed comparer makes the collection keep descending order.
        Dim descending As New SortedObservableCollection(Of Integer)(Comparer(Of Integer).Create(Function(a, b) b.CompareTo(a)))
        descending.Add(1) : descending.Add(3) : descending.Add(2)
        Assert.Equal({3, 2, 1}, descending.ToArray())
    End Sub

    <Fact>
    Public Sub ReportsChangesOfItemsItStillHolds()
        Dim c As New SortedItemChangedObservableCollection(Of Item)
        Dim changed As New List(Of Object)
        ' Records the sender of each reported item change, in order.
        AddHandler c.ItemPropertyChanged, Sub(s, e) changed.Add(s)
        Dim a As New Item(2), b As New Item(1), replacement As New Item(9)
        c.Add(a) : c.Add(b)
        ' b (1) sorts before a (2).
        Assert.Same(b, c(0))
        ' Replacing b removes it. The replacement (9) sorts after a (2), so it lands at index 1
        ' and the count stays 2.
        c(0) = replacement
        Assert.Equal(2, c.Count)
        Assert.Same(replacement, c(1))
        ' b is no longer held, so this change must not be reported.
        b.Value = 7
        a.Value = 3
        ' The replacement drops to 1, is reported, and the collection re-sorts it ahead of a (3).
        replacement.Value = 1
        Assert.Equal({CObj(a), replacement}, changed.ToArray())
        Assert.Equal({replacement, a}, c.ToArray())
    End Sub
End Class

Public Class TreeTests
    ''' <summary>
    ''' Builds a(b(d, e), c) and hands node b back through ByRef so tests can act on it.
    ''' </summary>
    Private Shared Function Sample(ByRef b As TreeNode(Of String)) As Tree(Of String)
        ' a(b(d, e), c)
        Dim t As New Tree(Of String)("a")
        b = t.AddNode(t.Root, "b")
        t.AddNode(t.Root, "c")
        t.AddNode(b, "d")
        t.AddNode(b, "e")
        Return t
    End Function

    <Fact>
    Public Sub TraversesInEveryOrder()
        Dim b As TreeNode(Of String) = Nothing
        Dim t = Sample(b)
        Assert.Equal(5, t.Size)
        ' Pre-order visits a node before its children, post-order after them, and breadth-first
        ' level by level.
        Assert.Equal("abdec", String.Concat(t.PreOrderElement()))
        Assert.Equal("debca", String.Concat(t.PostOrderElement()))
        Assert.Equal("abcde", String.Concat(t.BreadthFirstElement()))
        ' Descendants counts every node below: 4 under the root, 2 under b.
        Assert.Equal(4, t.Root.Descendants)
        Assert.Equal(2, b.Descendants)
        ' The default search walks in pre-order (a, b, d, e, c), so the first element after "d" is
        ' e.
        Assert.Equal("e", t.FindFirstOrDefault(Function(x) x > "d").Element)
        ' A search in an order the tree can't walk leaves the tree's own order as it was.
        Assert.Throws(Of NotImplementedException)(Function() t.FindFirstOrDefault(Function(x) x = "d", Talmedor.Collections.Enums.TreeTraversalTypes.InOrder))
        ' Enumerating the tree itself still yields pre-order.
        Assert.Equal("abdec", String.Concat(t))
    End Sub

    <Fact>
    Public Sub RemovingANodeKeepsItsChildrenInTheTree()
        Dim b As TreeNode(Of String) = Nothing
        Dim t = Sample(b)
        ' Removing b moves d and e up under the root, after c, so pre-order reads acde.
        t.RemoveNode(b)
        Assert.Equal(4, t.Size)
        Assert.Equal("acde", String.Concat(t.PreOrderElement()))
        Assert.Equal(3, t.Root.Descendants)
        ' The root cannot be removed, and trying it throws IllegalStateException.
        Assert.Throws(Of Talmedor.Collections.Exceptions.IllegalStateException)(Function() t.RemoveRoot())
    End Sub
End Class
