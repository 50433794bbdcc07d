' Read-only contract for a tree of T: it exposes the root position, the element count and
' emptiness, and it enumerates both elements, through IEnumerable and Iterator, and positions.
Imports Talmedor.Collections.Interfaces

Namespace Collections.Interfaces
    Public Interface ITree(Of T)
        Inherits IEnumerable(Of T)

        ReadOnly Property Root As IPosition(Of T)

        ReadOnly Property Size As Integer

        ReadOnly Property IsEmpty As Boolean

        Function [Iterator]() As IEnumerator(Of T)

        Function Positions() As IEnumerable(Of IPosition(Of T))
    End Interface
End Namespace
