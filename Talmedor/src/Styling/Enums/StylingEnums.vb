' Enums for styling resources: resource file kinds, add or remove changes, and resource kinds.
' ResourceFileTypes and ResourceTypes are bit sets; ResourceChanges holds one change.
Namespace Styling.Enums

#Region "Enums"

#Region "ResourceFileTypes Enum"

    <Flags()>
    Public Enum ResourceFileTypes
        ''' <summary>
        ''' None is zero, so it is the empty set of file kinds.
        ''' </summary>
        None = 0
        Page = 1
        File = 2
    End Enum

#End Region

#Region "Resource Changes"

    Public Enum ResourceChanges
        Add = 1
        Remove = 2
    End Enum

#End Region

#Region "Resource Types Enum"

    <Flags()>
    Public Enum ResourceTypes
        ColorScheme = 1
        ControlStyle = 2
        ControlStyleSet = 4
        MergedDictionary = 8
        Resource = 16
    End Enum

#End Region

#End Region

End Namespace
