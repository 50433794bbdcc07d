Namespace Tables.Enums
    ''' <summary>
    ''' Small tables are read line by line; big ones are parsed in parallel batches.
    ''' </summary>
    Public Enum DataTableSize
        Small
        Big
    End Enum
End Namespace
