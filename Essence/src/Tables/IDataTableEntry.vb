Imports Essence.Core
Imports Essence.Tables.Enums

Namespace Tables
    ''' <summary>
    ''' An entry of a data core table that resolves its ids to the entries of other tables.
    ''' </summary>
    Public Interface IDataTableEntry
        ''' <summary>
        ''' How many of the entry's references have been resolved.
        ''' </summary>
        ReadOnly Property LinkState As LinkStates

        ''' <summary>
        ''' Resolves the entry's references against the tables of <paramref name="dataCore"/>.
        ''' </summary>
        Sub Link(ByRef dataCore As DataCore)
    End Interface
End Namespace
