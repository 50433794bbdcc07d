' Carries the progress of a linking pass to event handlers: the table now being linked, the set of
' all link tables with its count, and the set of tables still to link with its count. All five
' values are fixed at construction and are read-only afterwards.
Imports Essence.Core.Enums

Namespace Core
    Public Class DataTableLinkEventArgs
        Inherits EventArgs

        Private ReadOnly _linkTable As DataTables
        Private ReadOnly _allLinkTables As DataTables
        Private ReadOnly _allLinkTablesCount As Integer
        Private ReadOnly _totalTablesToLink As DataTables
        Private ReadOnly _totalTablesToLinkCount As Integer

        ReadOnly Property LinkTable As DataTables
            Get
                Return _linkTable
            End Get
        End Property
        ReadOnly Property AllLinkTables As DataTables
            Get
                Return _allLinkTables
            End Get
        End Property
        ReadOnly Property AllLinkTablesCount As Integer
            Get
                Return _allLinkTablesCount
            End Get
        End Property
        ReadOnly Property TotalTablesToLink As DataTables
            Get
                Return _totalTablesToLink
            End Get
        End Property
        ReadOnly Property TotalTablesToLinkCount As Integer
            Get
                Return _totalTablesToLinkCount
            End Get
        End Property

        ''' <summary>
        ''' The counts come in a different order from the fields: tTablesToLinkCnt is fourth and
        ''' arTablesCount is last. Callers passing arguments by position must keep this order, or
        ''' the two counts swap without any error.
        ''' </summary>
        Sub New(rTable As DataTables, arTables As DataTables, _
                tTablesToLink As DataTables, tTablesToLinkCnt As Integer, _
                arTablesCount As Integer)

            _linkTable = rTable
            _allLinkTables = arTables
            _allLinkTablesCount = arTablesCount
            _totalTablesToLink = tTablesToLink
            _totalTablesToLinkCount = tTablesToLinkCnt

        End Sub

        ''' <summary>
        ''' Returns <see cref="LinkTable"/> and the total count.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Shows only the current table and the to-link count, such as "X -- total: 12"; the
            ' other three values are left out.
            Return $"{_linkTable.ToString()} -- total: {_totalTablesToLinkCount.ToString()}"
        End Function
    End Class
End Namespace
