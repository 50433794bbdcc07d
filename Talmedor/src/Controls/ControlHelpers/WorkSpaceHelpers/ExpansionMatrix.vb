Namespace Controls.ControlHelpers.WorkSpaceHelpers
''' <summary>
''' Grid of elements stored as a list of rows, each element knowing its own row and column. All rows
''' are kept the same length, and row 0 defines the column count. m = 0 gives an empty matrix; n = 0
''' with m &gt; 0 throws from ExpansionRow.
''' </summary>
Public Class ExpansionMatrix
    Public Sub New(ByVal m As UInteger, ByVal n As UInteger)
        ' Create all rows for this matrix
        For i As Long = 0 To m - 1
            _rows.Add(New ExpansionRow(n, i))
        Next
    End Sub

    Public Function GetElement(ByVal i As UInteger, ByVal j As UInteger) As ExpansionElement
        ' With no rows, every i fails this test, so row 0 is never read on an empty matrix. The
        ' column bound is checked against row 0 only.
        If i > _rows.Count - 1 Then
            Throw New ArgumentOutOfRangeException("i", "Row index is out of bounds.")
        ElseIf j > _rows(0).Elements.Count - 1 Then
            Throw New ArgumentOutOfRangeException("j", "Column index is out of bounds.")
        End If

        Return _rows(i).Elements(j)
    End Function

    'Goes through each row and appends  a new element at its end
    Public Sub AppendColumns(ByVal nrOfColumns As UInteger)
        ' Add extra columns
        For i As Long = 0 To nrOfColumns - 1
            ' Iterate through all rows and add one new element per row. All these new elements will have the same 
            ' column position ... which is why we use the outer For loop.
            ' Thus, we basically append one column.
            For j As Integer = 0 To _rows.Count - 1
                ' Because we added n columns to this row before calling this method we have elements[[n-1]] as its last element
                ' So we now insert an element on the (n)th position
                _rows(j).Elements.Add(New ExpansionElement(j, _rows(j).Elements.Count))
            Next
        Next
    End Sub

    'Goes through each row and appends a new element at its beginning
    Public Sub PrependColumns(ByVal nrOfColumns As UInteger)
        ' Update all current elements to make room for the new columns
        For Each element As ExpansionElement In ElementsPerRow()
            ' Shift existing elements before inserting, otherwise the new elements would be
            ' shifted too. Example: 3 columns, prepend 2: old columns become 2..4, new ones take 0
            ' and 1.
            element.UpdateColumnPosition(nrOfColumns)
        Next

        ' Add extra columns
        For i As Long = nrOfColumns - 1 To 0 Step -1
            ' Iterate through all rows and add one new element per row. All these new elements will have the same 
            ' column position ... which is why we use the outer For loop.
            ' Thus, we basically prepend one column.
            For j As Integer = 0 To _rows.Count - 1
                ' Counting i down while inserting at 0 leaves the new elements ordered 0, 1, ...
                ' in each row.
                _rows(j).Elements.Insert(0, New ExpansionElement(j, i))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The count is not clamped: asking for more columns than exist makes RemoveAt throw once a row
    ''' is empty. Remaining elements keep their positions.
    ''' </summary>
    Public Sub RemoveLastColumns(ByVal nrOfColumns As UInteger)
        For i As Long = 0 To nrOfColumns - 1
            ' Iterate through all rows and remove the last element in each row.
            ' Thus, we basically remove the last i-th column (will be the same column for each stepthrough the loop).
            For Each row As ExpansionRow In _rows
                row.Elements.RemoveAt(row.Elements.Count - 1)
            Next
        Next
    End Sub

    Public Sub RemoveFirstColumns(ByVal nrOfColumns As UInteger)
        ' Remove the first nrOfColumns in the matrix
        For i As Long = 0 To nrOfColumns - 1
            ' Iterate through all rows and remove the first element in each row.
            ' Thus, we basically remove the first column (will be the same column for each stepthrough the loop).
            For Each row As ExpansionRow In _rows
                ' Renumbering happens only after all removals, so each element is shifted once.
                row.Elements.RemoveAt(0)
            Next
        Next

        ' Update all the remaining elements so they reflect the new column position
        For Each element As ExpansionElement In ElementsPerRow()
            ' Example: removing 2 of 5 columns turns positions 2..4 into 0..2.
            element.UpdateColumnPosition(CType(-nrOfColumns, Integer))
        Next
    End Sub

    'Doesn't care what m is, it just adds m new rows to the matrix
    Public Sub AppendRows(ByVal nrOfRows As UInteger)
        For i As Long = 0 To nrOfRows - 1
            ' ColumnCount and RowCount are read on each pass, so each new row gets the next index.
            ' On an empty matrix ColumnCount is 0 and ExpansionRow throws.
            _rows.Add(New ExpansionRow(ColumnCount, RowCount))
        Next
    End Sub

    ' Adds m new rows at the beginning of the matrix
    Public Sub PrependRows(ByVal nrOfRows As UInteger)
        ' Update the row position on all current elements
        For Each element As ExpansionElement In ElementsPerRow()
            ' Shift first for the same reason as PrependColumns. On an empty matrix the inserts
            ' below throw, because ColumnCount is 0.
            element.UpdateRowPosition(nrOfRows)
        Next

        ' Add the new rows
        For i As Long = nrOfRows - 1 To 0 Step -1
            _rows.Insert(0, New ExpansionRow(ColumnCount, i))
        Next
    End Sub

    ''' <summary>
    ''' Asking for more rows than exist removes them all. An empty matrix is left unchanged.
    ''' </summary>
    Public Sub RemoveFirstRows(ByVal nrOfRows As UInteger)
        ' Limit nrOfRows to the number of rows present
        If nrOfRows > _rows.Count Then
            If _rows.Count > 0 Then
                nrOfRows = CType(_rows.Count, UInteger)
            Else
                Return
            End If
        End If

        ' Remove all exceeding rows
        For i As Long = 0 To nrOfRows - 1
            _rows.RemoveAt(0)
        Next

        ' Update the remaining rows
        For Each element As ExpansionElement In ElementsPerRow()
            ' Remaining rows move up by nrOfRows. Example: removing 1 of 3 rows turns rows 1..2
            ' into 0..1.
            element.UpdateRowPosition(CType(-nrOfRows, Integer))
        Next
    End Sub

    ''' <summary>
    ''' Rows before the removed ones keep their numbers, so nothing is renumbered.
    ''' </summary>
    Public Sub RemoveLastRows(ByVal nrOfRows As UInteger)
        ' Limit nrOfRows to the number of rows present
        If nrOfRows > _rows.Count Then
            If _rows.Count > 0 Then
                nrOfRows = CType(_rows.Count, UInteger)
            Else
                Return
            End If
        End If

        ' Remove all exceeding rows
        For i As Long = 0 To nrOfRows - 1
            _rows.RemoveAt(RowCount - 1)
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' An empty matrix returns Nothing, not an empty string.
        Dim retstr As String = Nothing
        For i As Integer = 0 To _rows.Count - 1
            If i = _rows.Count - 1 Then
                retstr += _rows(i).ToString()
            Else
                retstr += _rows(i).ToString() & vbNewLine
            End If
        Next
        Return retstr
    End Function

    ' Used to iterate through all elemtns in the matrix
    Public Iterator Function ElementsPerRow() As IEnumerable(Of ExpansionElement)
        ' Lazy enumeration over the live lists; adding or removing rows or elements while it runs
        ' makes the List enumerator throw.
        For Each row As ExpansionRow In _rows
            For Each element As ExpansionElement In row.Elements
                Yield element
            Next
        Next
    End Function

    ' Used to iterate through all elemtns in the matrix
    Public Iterator Function ElementsPerColumn() As IEnumerable(Of ExpansionElement)
        If _rows.Count = 0 Then
            Exit Function
        End If

        ' Column count comes from row 0, so every row must be at least that long.
        For column As Integer = 0 To _rows(0).Elements.Count - 1
            For row As Integer = 0 To _rows.Count - 1
                Yield _rows(row).Elements(column)
            Next
        Next
    End Function

    Public Iterator Function ReverseRows() As IEnumerable(Of ExpansionRow)
        For i As Integer = _rows.Count - 1 To 0 Step -1
            Yield _rows(i)
        Next
    End Function

    Public Iterator Function ReverseColumns() As IEnumerable(Of ExpansionColumn)
        If _rows.Count = 0 Then
            Exit Function
        End If

        For i As Integer = _rows(0).Elements.Count - 1 To 0 Step -1
            ' A new list for each column, but it holds the same element objects as the rows.
            Dim colElements As List(Of ExpansionElement) = New List(Of ExpansionElement)()
            For Each row As ExpansionRow In _rows
                colElements.Add(row.Elements(i))
            Next

            Yield New ExpansionColumn(colElements)
        Next
    End Function

    Public Iterator Function Columns() As IEnumerable(Of ExpansionColumn)
        If _rows.Count = 0 Then
            Exit Function
        End If

        For i As Integer = 0 To _rows(0).Elements.Count - 1
            Dim colElements As List(Of ExpansionElement) = New List(Of ExpansionElement)()
            For Each row As ExpansionRow In _rows
                colElements.Add(row.Elements(i))
            Next

            Yield New ExpansionColumn(colElements)
        Next
    End Function

    ''' <summary>
    ''' Returns the internal list. Changes made through it bypass the position updates done by the
    ''' methods above.
    ''' </summary>
    Public ReadOnly Property Rows As List(Of ExpansionRow)
        Get
            Return _rows
        End Get
    End Property

    Public ReadOnly Property RowCount() As UInteger
        Get
            Return CType(_rows.Count, UInteger)
        End Get
    End Property

    ''' <summary>
    ''' 0 when there are no rows, otherwise the length of row 0.
    ''' </summary>
    Public ReadOnly Property ColumnCount() As UInteger
        Get
            If _rows.Count = 0 Then
                Return 0
            End If

            Return CType(_rows(0).Elements.Count, UInteger)
        End Get
    End Property

    Private ReadOnly _rows As List(Of ExpansionRow) = New List(Of ExpansionRow)()
End Class
End Namespace
