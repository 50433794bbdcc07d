' Carries the progress of a reading pass to event handlers: the table being read now, the set of
' all read tables with its count, and the set of tables to read with its count. Every value is set
' once in the constructor and only exposed through getters.
Imports Essence.Core.Enums

Namespace Core
    Public Class DataTableReadEventArgs
        Inherits EventArgs

        Private ReadOnly _readTable As DataTables
        Private ReadOnly _allReadTables As DataTables
        Private ReadOnly _allReadTablesCount As Integer
        Private ReadOnly _totalTablesToRead As DataTables
        Private ReadOnly _totalTablesToReadCount As Integer

        ReadOnly Property ReadTable As DataTables
            Get
                Return _readTable
            End Get
        End Property
        ReadOnly Property AllReadTables As DataTables
            Get
                Return _allReadTables
            End Get
        End Property
        ReadOnly Property AllReadTablesCount As Integer
            Get
                Return _allReadTablesCount
            End Get
        End Property
        ReadOnly Property TotalTablesToRead As DataTables
            Get
                Return _totalTablesToRead
            End Get
        End Property
        ReadOnly Property TotalTablesToReadCount As Integer
            Get
                Return _totalTablesToReadCount
            End Get
        End Property

        ''' <summary>
        ''' The argument order differs from the field order: the to-read count comes fourth and the
        ''' all-tables count comes last. Positional callers that mix them up get swapped counts with
        ''' no error raised.
        ''' </summary>
        Sub New(rTable As DataTables, arTables As DataTables, _
                tTablesToRead As DataTables, tTablesToReadCnt As Integer, _
                arTablesCount As Integer)

            _readTable = rTable
            _allReadTables = arTables
            _allReadTablesCount = arTablesCount
            _totalTablesToRead = tTablesToRead
            _totalTablesToReadCount = tTablesToReadCnt

        End Sub

        ''' <summary>
        ''' Returns <see cref="ReadTable"/> and the total count.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Includes only the current table and the to-read count, such as "X -- total: 12".
            Return $"{_readTable.ToString()} -- total: {_totalTablesToReadCount.ToString()}"
        End Function
    End Class
End Namespace
