Namespace Tables.Enums
    ''' <summary>
    ''' How far a table entry has resolved its references to other entries.
    ''' </summary>
    Public Enum LinkStates
        NotLinked
        PartiallyLinked
        FullyLinked
    End Enum
End Namespace
