' Enums for extended drag and drop: the drag operation, its phase, how a drop target looks, and
' whether a drop is allowed.
Namespace DragDropExtended.Enums

#Region "Enums"

#Region "DragMethods Enum"

    Public Enum DragMethods
        ''' <summary>
        ''' None is 1, not 0, so an unset field holds no named method.
        ''' </summary>
        None = 1
        Move = 2
        Copy = 4
        Method = 8
    End Enum

#End Region

#Region "DragPhases Enum"

    Public Enum DragPhases
        Start = 1
        [End] = 2
    End Enum

#End Region

#Region "DropStateVisuals Enum"

    <Flags()>
    Public Enum DropStateVisuals
        None = 1
        GrayOut = 2
        Image = 4
        Border = 8
        ''' <summary>
        ''' BorderAndImage is Border (8) Or Image (4), which gives 12, so it names a combination and
        ''' not a new bit.
        ''' </summary>
        BorderAndImage = 12
    End Enum

#End Region

#Region "DropStates Enum"

    Public Enum DropStates
        CannotDrop = 1
        CanDrop = 2
    End Enum

#End Region

#End Region

End Namespace
