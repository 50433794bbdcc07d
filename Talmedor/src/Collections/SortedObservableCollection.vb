Imports System.Collections.ObjectModel

Namespace Collections
    ''' <summary>
    ''' A simple inherited collection that maintains ordering between operations.
    ''' </summary>
    <Serializable()>
    Public Class SortedObservableCollection(Of T As IComparable(Of T))
        Inherits ObservableCollection(Of T)

        ''' <summary>
        ''' When Nothing, items are ordered by their own CompareTo; when set, this comparer is used
        ''' for every comparison instead.
        ''' </summary>
        Private ReadOnly _comparer As IComparer(Of T)
        Const _insertErrorMessage As String = "Inserting and moving an item using an explicit index is not support."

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
                Return
            End If

            ' The search spans every current index, so the result can equal Count, meaning append.
            Dim newIndex As Integer = DivideAndConquer(newItem, 0, Me.Count - 1)
            ' The caller's index is never used; the position comes only from the ordering.
            MyBase.InsertItem(newIndex, newItem)
        End Sub

        ''' <summary>
        ''' Replace the item at the given index with a new item and reindex if needed.
        ''' </summary>
        Protected Overrides Sub SetItem(index As Integer, newItem As T)
            RemoveItem(index)
            InsertItem(index, newItem)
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
                ' With non-negative indices, mid is 0 only when low + high is 0 or 1, so at most
                ' two slots are scanned.
                Return SearchIndexByIteration(lowIndex, highIndex, newItem)
            End If

            Dim result As Integer
            If Me._comparer IsNot Nothing Then
                result = Me._comparer.Compare(newItem, Me.Item(midIndex))
            Else
                result = newItem.CompareTo(Me.Item(midIndex))
            End If

            If result < 0 Then
                ' Ranges whose index sum is under 100 are scanned linearly. For example, low 0 and
                ' mid 40 scan indices 0 to 39.
                If (lowIndex + midIndex) < 100 Then
                    Return SearchIndexByIteration(lowIndex, midIndex - 1, newItem)
                End If

                Return DivideAndConquer(newItem, lowIndex, midIndex - 1)

            ElseIf result > 0 Then
                ' The second test holds when highIndex is midIndex or midIndex + 1, where halving
                ' would not narrow the range.
                If (midIndex + highIndex) < 100 OrElse
                   midIndex = (midIndex + highIndex) \ 2 Then
                    Return SearchIndexByIteration(midIndex + 1, highIndex, newItem)

                End If

                Return DivideAndConquer(newItem, midIndex + 1, highIndex)
            End If

            ' Equal item found; the new item goes just before it.
            Return midIndex
        End Function

        ''' <summary>
        ''' When the Divide and Conquer recursion has narrowed down the ranges
        ''' to a small enough size, just iterate to find where the new value
        ''' should be inserted to maintain order.
        ''' </summary>
        Private Function SearchIndexByIteration(lowIndex As Integer,
                                                highIndex As Integer, x As T) As Integer

            ' Returns the first index whose item sorts after x, so x lands after any equal items.
            For aIndex = lowIndex To highIndex

                If Me._comparer IsNot Nothing Then
                    If Me._comparer.Compare(x, Me.Item(aIndex)) < 0 Then _
                        Return aIndex
                    Continue For
                End If

                If x.CompareTo(Me.Item(aIndex)) < 0 Then Return aIndex
            Next

            ' No larger item in range; for highIndex = Count - 1 this appends.
            Return highIndex + 1
        End Function

#End Region

#Region "New and Obsolete Methods"

        ''' <summary>
        ''' Initialize a new instance with an optional comparer.
        ''' </summary>
        Public Sub New(Optional comparer As IComparer(Of T) = Nothing)
            _comparer = comparer
        End Sub

        ''' <summary>
        ''' Insert and Move methods are public methods in the base class, but cannot
        ''' be used in a meaningful way in this class.  They simply throw an exception
        ''' to say they aren't supported.
        ''' </summary>
        <Obsolete(_insertErrorMessage)>
        Public Overloads Sub Insert(index As Integer, newItem As T)
            ' This only shadows the base Insert. Calls through a Collection(Of T) reference still
            ' reach InsertItem, which ignores the index.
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

    End Class
End Namespace
