' Contract for a position holding one element of T, read and replaced through Element; ITree hands
' these out as Root and from Positions.
Namespace Collections.Interfaces
    Public Interface IPosition(Of T)
        Property Element As T
    End Interface
End Namespace
