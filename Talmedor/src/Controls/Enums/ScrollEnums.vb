' Enums for a scrolling, zoomable surface: corners, mouse modes, toggle axes, quadrants, item
' actions, growth areas, resize kinds and path kinds. Some use single bits so values can form
' masks; the rest are plain choices starting at zero or one.
Namespace Controls.Enums

#Region "Enums"

#Region "CornerPosition Enum"

    ''' <summary>
    ''' Values are powers of two, so they can be combined with Or, but without the Flags attribute
    ''' ToString prints a combination such as 3 as a number.
    ''' </summary>
    Public Enum CornerPosition
        TopLeft = 1
        TopRight = 2
        BottomRight = 4
        BottomLeft = 8
    End Enum

#End Region

#Region "MouseHandlingModes Enum"

    Public Enum MouseHandlingModes
        None
        DraggingRectangles
        Panning
        Zooming
        DragZooming
    End Enum

#End Region

#Region "ToggleDirections Enum"

    Public Enum ToggleDirections
        LeftRight = 1
        UpDown = 2
    End Enum

#End Region

#Region "QuadrantPosition Enum"

    Public Enum QuadrantPosition
        Q1 = 1
        Q2 = 2
        Q3 = 4
        Q4 = 8
    End Enum

#End Region

#Region "WsiActions Enum"

    Public Enum WsiActions
        None
        Add
        Remove
        Move
    End Enum

#End Region

#Region "ExpansionAreas Enum"

    ''' <summary>
    ''' Five bits, so for example Left Or Bottom is 9, and ContentArea (16) can be added without
    ''' clashing with any edge.
    ''' </summary>
    <Flags()>
    Public Enum ExpansionAreas
        Left = 1
        Top = 2
        Right = 4
        Bottom = 8
        ContentArea = 16
    End Enum

#End Region

#Region "ResizeTypes Enum"

    ''' <summary>
    ''' Each resize kind is its own bit, from 1 to 32, so a set of kinds can be held in one value.
    ''' </summary>
    Public Enum ResizeTypes
        AddExpand = 1
        AddExpandAndShrink = 2
        RemoveShrink = 4
        MoveExpand = 8
        MoveShrink = 16
        MoveExpandAndShrink = 32
    End Enum

#End Region

#Region "PathTypes Enum"

    ''' <summary>
    ''' This type is separate from FileSystem.Enums.PathTypes, whose numbering differs.
    ''' </summary>
    Public Enum PathTypes
        File = 1
        Directory = 2
    End Enum

#End Region

#End Region

End Namespace
