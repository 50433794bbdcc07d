Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers

Namespace Models.TacticalMap
    ''' <summary>
    ''' Thin layer over WorkSpaceItem for the tactical map that adds no members of its own.
    ''' </summary>
    Public MustInherit Class TacticalSpecialItem
        Inherits WorkSpaceItem

        ''' <summary>
        ''' Creates a new instance of TacticalSpecialItem
        ''' </summary>
        ''' <param name="id">The unique ID of the item</param>
        ''' <param name="x">The X coordinate at which to display the item</param>
        ''' <param name="y">The Y coordinate at which to display the item</param>
        ''' <param name="zIndex">The Z=Index at which to display the item</param>
        ''' <param name="name">The name of the item (if any)</param>
        ''' <param name="canSelect">Indicates whether the item can be selected by the user</param>
        ''' <param name="selected">Indicates the item is selected (even if the user cannot select it)</param>
        ''' <param name="canShowSelect">Indicates wheter a visible selection outline should be drawn for this item if it's selected</param>
        ''' <param name="updatesConItems">Indicates whether this item can guide updates for connected items</param>
        ''' <param name="listensToUpdates">Indicates whether this item listens for external update events regarding connected items</param>
        ''' <param name="canUpdateConPoints">Indicates whether this item can update connection points to its connected items</param>
        ''' <param name="removesConItems">Indicates whether this item can guide removal events for connected items</param>
        ''' <param name="listensToRemoves">Indicates whether this item listens for external removal events regarding connected items</param>
        ''' <param name="canBeMoved">Indicates whether this item can be moved by the user (independently of any other items)</param>
        Public Sub New(id As Long, x As Double, y As Double, zIndex As Integer,
                       Optional name As String = "",
                       Optional canSelect As Boolean = True, Optional selected As Boolean = False, Optional canShowSelect As Boolean = True,
                       Optional updatesConItems As Boolean = True, Optional listensToUpdates As Boolean = False, Optional canUpdateConPoints As Boolean = True,
                       Optional removesConItems As Boolean = True, Optional listensToRemoves As Boolean = False,
                       Optional canBeMoved As Boolean = True)
            ' All arguments go to WorkSpaceItem by position. Nine of them are Booleans, so a
            ' swapped pair still compiles. The defaults give a selectable, movable item that
            ' drives updates and removals of connected items but ignores external ones.
            MyBase.New(id, x, y, zIndex, name, canSelect, selected, canShowSelect, updatesConItems, listensToUpdates, canUpdateConPoints, removesConItems, listensToRemoves, canBeMoved)
        End Sub
    End Class
End Namespace
