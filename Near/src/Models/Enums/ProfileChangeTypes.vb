Namespace Models.Enums

    ''' <summary>
    ''' The kinds of change a profile manager reports.
    ''' </summary>
    Public Enum ProfileChangeTypes
        ActiveChange
        Create
        Delete
        Rename
    End Enum

End Namespace
