' Reports the end of a change to the data core: the table set before the change, the set after it,
' and whether the new tables were linked. All three values are read-only after construction.
Imports Essence.Core.Enums

Namespace Core
    Public Class ModifyDataCoreCompleteEventArgs
        Inherits EventArgs

        Private ReadOnly _oldTables As DataTables
        Private ReadOnly _newTables As DataTables
        Private ReadOnly _newTablesLinked As Boolean

        ReadOnly Property OldTables As DataTables
            Get
                Return _oldTables
            End Get
        End Property
        ReadOnly Property NewTables As DataTables
            Get
                Return _newTables
            End Get
        End Property
        ReadOnly Property NewTablesLinked As Boolean
            Get
                Return _newTablesLinked
            End Get
        End Property

        ''' <summary>
        ''' Initializes a new instance
        ''' </summary>
        Sub New(oldTables As DataTables, newTables As DataTables, newTablesLinked As Boolean)
            ' Stores the values as given with no checks, so handlers see exactly what the raiser
            ' passed.
            _oldTables = oldTables
            _newTables = newTables
            _newTablesLinked = newTablesLinked
        End Sub
    End Class
End Namespace
