Namespace Core.Entities.Enums

    ''' <summary>
    ''' What opens a popup.
    ''' </summary>
    Public Enum PopupTriggers
        None
        MouseClick
        MouseEnter
    End Enum

End Namespace
