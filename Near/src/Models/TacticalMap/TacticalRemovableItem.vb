' Base for tactical map items that the user can ask to remove. The constructor forwards every
' argument unchanged and builds RemoveItemCommand. Executing that command raises OnRemoveMe with
' this item as sender and no event data.
Imports System.Windows
Imports Talmedor.Util.Commands

Namespace Models.TacticalMap
    Public MustInherit Class TacticalRemovableItem
        Inherits TacticalSpecialItem

        Public Property RemoveItemCommand As VoidRelayCommand
        Protected Sub RemoveItemCommand_Execute()
            OnRemoveMe(Me, Nothing)
        End Sub

        Public Sub New(id As Long, x As Double, y As Double, zIndex As Integer,
                       Optional name As String = "",
                       Optional canSelect As Boolean = True, Optional selected As Boolean = False, Optional canShowSelect As Boolean = True,
                       Optional updatesConItems As Boolean = True, Optional listensToUpdates As Boolean = False, Optional canUpdateConPoints As Boolean = True,
                       Optional removesConItems As Boolean = True, Optional listensToRemoves As Boolean = False,
                       Optional canBeMoved As Boolean = True)
            MyBase.New(id, x, y, zIndex, name, canSelect, selected, canShowSelect, updatesConItems, listensToUpdates, canUpdateConPoints, removesConItems, listensToRemoves, canBeMoved)
            ' Each instance gets its own command, bound to that instance's OnRemoveMe call.
            RemoveItemCommand = New VoidRelayCommand(Sub() RemoveItemCommand_Execute())
        End Sub
    End Class
End Namespace
