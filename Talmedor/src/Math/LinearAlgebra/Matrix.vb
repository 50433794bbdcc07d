' Represents a matrix of LFraction entries and keeps its data twice: once as a list of Row objects
' and once as a list of Column objects, so either view can be read directly. Each structural
' change edits one list and then rebuilds the other through ConvertRowsToColumns or
' ConvertColumnsToRows. Those helpers write the values out as text and parse them back into new
' Row or Column objects. The sized, special, text and list constructors all end in AddRows or
' AddColumns, so both views are filled. GetElement, SetElement and SwapRows use 1-based positions,
' while Rows(index), Columns(index) and the add, remove and move methods use 0-based positions.
' Shape tests and the arithmetic and comparison operators are built on these accessors.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Linq
Imports Talmedor.Math.LinearAlgebra.Enums
Imports Talmedor.Math.Fractions
Imports Talmedor.Math.Fractions.Enums


#End Region

Namespace Math.LinearAlgebra

  Partial Public Class Matrix : Inherits MatrixBase
    ' Methods
    Public Overrides Function Clone() As Object
      ' Makes the copy by writing this matrix to its bracketed text form and parsing it back with
      ' the current formats, so the copy holds freshly parsed rows and columns that share no
      ' objects with the original.
      Return New Matrix(ToStringMatrix(), _FractionFormat, _MatrixFormat)
    End Function

    ' Properties
    Private ReadOnly _rows As List(Of Row)
    ''' <summary>
    ''' Returns the live row list, not a copy. Code that edits it directly bypasses the rebuild that
    ''' keeps _columns in step, so such code must rebuild the columns itself.
    ''' </summary>
    Public ReadOnly Property Rows As List(Of Row)
      Get
        Return _rows
      End Get
    End Property

    ''' <summary>
    ''' Column view of the same entries as _rows; entry j of column i must always equal entry i of
    ''' row j.
    ''' </summary>
    Private ReadOnly _columns As List(Of Column)
    Public ReadOnly Property Columns As List(Of Column)
      Get
        Return _columns
      End Get
    End Property

    ''' <summary>
    ''' M counts columns. For a matrix of 2 rows with 3 entries each, M is 3.
    ''' </summary>
    Public ReadOnly Property M As UInt32
      Get
        Return _columns.Count
      End Get
    End Property

    ''' <summary>
    ''' N counts rows. For a matrix of 2 rows with 3 entries each, N is 2.
    ''' </summary>
    Public ReadOnly Property N As UInt32
      Get
        Return _rows.Count
      End Get
    End Property

    ''' <summary>
    ''' Transpose: each row is turned into a Column, and AddColumns then derives the rows. A 2x3
    ''' matrix therefore gives 3 rows of 2 entries. The result starts from the parameterless
    ''' constructor, so it keeps that constructor's formats rather than this matrix's formats.
    ''' </summary>
    Public ReadOnly Property T As Matrix
      Get
        Dim result As New Matrix

        Dim columnsList As New List(Of Column)
        For Each row In Rows
          columnsList.Add(New Column(row))
        Next

        result.AddColumns(columnsList)
        Return result
      End Get
    End Property

    ''' <summary>
    ''' The index is 0-based. The UInt32 index and Count - 1 are compared as Long, so on a matrix
    ''' with no rows any index throws.
    ''' </summary>
    Public ReadOnly Property Rows(ByVal index As UInt32) As Row
      Get
        If index > _rows.Count - 1 Then
          Throw New ArgumentException(String.Format("Index '{0}' is out of bounds '{1}'", index, _rows.Count - 1))
        End If

        Return _rows(index)
      End Get
    End Property

    Public ReadOnly Property Columns(ByVal index As UInt32) As Column
      Get
        If index > _columns.Count - 1 Then
          Throw New ArgumentException(String.Format("Index '{0}' is out of the bounds of '{1}'", index, _columns.Count - 1))
        End If

        Return DirectCast(_columns(index), Column)
      End Get
    End Property

    ''' <summary>
    ''' The row at the 0-based rowIndex. Setting it replaces that row and rebuilds the columns.
    ''' </summary>
    Default Public Property Item(ByVal rowIndex As UInt32) As Row
      Get
        Return Rows(rowIndex)
      End Get
      Set(value As Row)
        ' Assigning a row goes through ReplaceRows, which rebuilds the columns. The assigned Row
        ' object itself is stored, not a clone.
        ReplaceRows(New Dictionary(Of UInt32, Row) From {{rowIndex, value}})
      End Set
    End Property

    Public ReadOnly Property IsSquare As Boolean
      Get
        Return (M = N)
      End Get
    End Property

    ' Constructors
    Public Sub New()
      ' Leaves both lists empty, with the formats from the base default constructor; rows or
      ' columns can be added afterwards.
      _rows = New List(Of Row)
      _columns = New List(Of Column)
    End Sub

    ''' <summary>
    ''' Builds an n x n matrix filled with zeros; sizes below 2 are rejected.
    ''' </summary>
    Public Sub New(ByVal n As UInt32, fractionFormat As FractionFormats, matrixFormat As MatrixFormats)
      MyBase.New(matrixFormat, fractionFormat)
      _rows = New List(Of Row)
      _columns = New List(Of Column)

      If n < 2 Then
        Throw New ArgumentException("Matrix needs to be atleast 2x2.", "n")
      End If

      CreateEmptySquareMatrix(n)
    End Sub

    ''' <summary>
    ''' m becomes the column count and n the row count, matching the M and N properties. For
    ''' example, m = 3 and n = 2 gives 2 rows of 3 zeros.
    ''' </summary>
    Public Sub New(ByVal m As UInt32, ByVal n As UInt32, fractionFormat As FractionFormats, matrixFormat As MatrixFormats)
      MyBase.New(matrixFormat, fractionFormat)
      _rows = New List(Of Row)
      _columns = New List(Of Column)

      If n = 0 OrElse m = 0 Then
        Throw New ArgumentException("Matrix needs to be atleast 1x1.")
      End If

      CreateEmptyMatrix(m, n)
    End Sub

    ''' <summary>
    ''' Empty matrix with the given formats. The operators use it as the target for AddRows.
    ''' </summary>
    Public Sub New(fractionFormat As FractionFormats, matrixFormat As MatrixFormats)
      MyBase.New(matrixFormat, fractionFormat)
      _rows = New List(Of Row)
      _columns = New List(Of Column)
    End Sub

    Public Sub New(strRep As String)
      ' look out for WHITESPACES
      _rows = New List(Of Row)
      _columns = New List(Of Column)

      ' Text that is null, empty or only whitespace is rejected before any parsing.
      If String.IsNullOrWhiteSpace(strRep) Then
        Throw New ArgumentException("String representation is invalid: null or empty or only whitespaces.")
      End If

      strRep = CleanUpStrRep(strRep)
      ' After cleanup, each ';' separates two rows; text with two semicolons yields three rows.
      Dim matrixRowDataList As String() = strRep.Split(";"c) ' split up into rows
      Dim rowsList As New List(Of Row)

      For Each rowData As String In matrixRowDataList
        ' This overload passes no formats, so each row is parsed with the formats set by the base
        ' default constructor.
        rowsList.Add(New Row(rowData, _FractionFormat, _MatrixFormat))
      Next

      ' check if all are equal length
      Dim l As UInt32 = rowsList(0).Values.Count
      ' All parsed rows must have the length of the first row; the first mismatch throws before
      ' anything is stored.
      For Each row As Row In rowsList
        If l <> row.Values.Count Then
          Throw New Exception(String.Format("Row length mismatch; lengths encountered: '{0}' and '{1}'.", l, row.Values.Count))
        End If
      Next

      ' add rows to matrix
      _rows = New List(Of Row)
      ' Starting from empty lists lets AddRows take its width from the parsed rows and build the
      ' columns in one pass.
      _columns = New List(Of Column)
      AddRows(rowsList)
    End Sub

    Public Sub New(strRep As String, fractionFormat As FractionFormats, matrixFormat As MatrixFormats)
      MyBase.New(matrixFormat, fractionFormat)
      ' look out for WHITESPACES
      _rows = New List(Of Row)
      _columns = New List(Of Column)

      If String.IsNullOrWhiteSpace(strRep) Then
        Throw New ArgumentException("String representation is invalid: null or empty or only whitespaces.")
      End If

      strRep = CleanUpStrRep(strRep)
      Dim matrixRowDataList As String() = strRep.Split(";"c) ' split up into rows
      Dim rowsList As New List(Of Row)

      For Each rowData As String In matrixRowDataList
        ' Same parsing as the constructor above, but each row uses the given formats.
        rowsList.Add(New Row(rowData, fractionFormat, matrixFormat))
      Next

      ' check if all are equal length
      Dim l As UInt32 = rowsList(0).Values.Count
      For Each row As Row In rowsList
        If l <> row.Values.Count Then
          Throw New Exception(String.Format("Row length mismatch; lengths encountered: '{0}' and '{1}'.", l, row.Values.Count))
        End If
      Next

      ' add rows to matrix
      _rows = New List(Of Row)
      _columns = New List(Of Column)
      AddRows(rowsList)
    End Sub

    Public Sub New(rows As List(Of Row))
      _rows = New List(Of Row)
      _columns = New List(Of Column)
      AddRows(rows)
      ' AddRows stamps the stored rows with the base default formats. The matrix formats are then
      ' taken from the first row of the caller's list, so an empty list throws earlier, in
      ' AddRows.
      FractionFormat = rows(0).FractionFormat
      MatrixFormat = rows(0).MatrixElementFormat
    End Sub

    Public Sub New(rows As List(Of Row), fractionFormat As FractionFormats, matrixFormat As MatrixFormats)
      MyBase.New(matrixFormat, fractionFormat)
      _rows = New List(Of Row)
      _columns = New List(Of Column)
      ' The rows are cloned and stamped with the given formats by AddRows.
      AddRows(rows)
    End Sub

    Public Sub New(columns As List(Of Column))
      _rows = New List(Of Row)
      _columns = New List(Of Column)
      AddColumns(columns)
      ' Mirrors the row-list constructor: the formats come from the first column passed in.
      FractionFormat = columns(0).FractionFormat
      MatrixFormat = columns(0).MatrixElementFormat
    End Sub

    Public Sub New(columns As List(Of Column), fractionFormat As FractionFormats, matrixFormat As MatrixFormats)
      MyBase.New(matrixFormat, fractionFormat)
      _rows = New List(Of Row)
      _columns = New List(Of Column)
      AddColumns(columns)
    End Sub

    Public Sub New(ByVal n As UInt32, specialMatrix As SpecialElements)
      _rows = New List(Of Row)
      _columns = New List(Of Column)

      If n < 2 Then
        Throw New ArgumentException("Matrix needs to be atleast 2x2.", "n")
      End If

      ' Unity builds an identity-style matrix and EmptySquare builds a zero matrix; any other
      ' SpecialElements value throws.
      Select Case specialMatrix
        Case SpecialElements.Unity
          CreateUnityMatrix(n)
        Case SpecialElements.EmptySquare
          CreateEmptySquareMatrix(n)
        Case Else
          Throw New ArgumentException("Type of SpecialElement not implemented.", "specialMatrix")
      End Select
    End Sub

    Public Sub New(ByVal n As UInt32, specialMatrix As SpecialElements, fractionFormat As FractionFormats, matrixFormat As MatrixFormats)
      MyBase.New(matrixFormat, fractionFormat)
      _rows = New List(Of Row)
      _columns = New List(Of Column)

      If n < 2 Then
        Throw New ArgumentException("Matrix needs to be atleast 2x2.", "n")
      End If

      ' Same selection as the constructor above, but with explicit formats.
      Select Case specialMatrix
        Case SpecialElements.Unity
          CreateUnityMatrix(n)
        Case SpecialElements.EmptySquare
          CreateEmptySquareMatrix(n)
        Case Else
          Throw New ArgumentException("Type of SpecialElement not implemented.", "specialMatrix")
      End Select
    End Sub

    ' String Representations Overrides
    Public Overrides Function ToStringMatrix() As String
      ' Produces "[ " followed by the rows in their bracket-free form joined by "; " and then "
      ' ]". For rows r1 and r2 this gives "[ r1; r2 ]", which the text constructors and Clone
      ' parse back. The last row is found by reference comparison with the final list element.
      Dim s As String = "[ "

      For Each row As Row In _rows
        If row Is _rows(_rows.Count - 1) Then
          s += row.ToStringNoBrackets()
        Else
          s += row.ToStringNoBrackets() & "; "
        End If
      Next

      s += " ]"
      Return s
    End Function

    ''' <summary>
    ''' The same joining as ToStringMatrix, but without the outer brackets.
    ''' </summary>
    Public Overrides Function ToStringNoBrackets() As String
      Dim s As String = String.Empty

      For Each row As Row In _rows
        If row Is _rows(_rows.Count - 1) Then
          s += row.ToStringNoBrackets()
        Else
          s += row.ToStringNoBrackets() & "; "
        End If
      Next

      Return s
    End Function

    ''' <summary>
    ''' Each row's ToString on its own line, with no newline after the last row; an empty matrix
    ''' gives an empty string.
    ''' </summary>
    Public Overrides Function ToStringEquation() As String
      Dim s As String = String.Empty

      For i As Integer = 0 To _rows.Count - 1 Step 1
        If i = _rows.Count - 1 Then
          s += _rows(i).ToString()
        Else
          s += _rows(i).ToString() & vbNewLine
        End If
      Next

      Return s
    End Function

    ' Overrides
    Public Overrides Function ToStringDraw() As String
      ' s starts as Nothing, and VB string concatenation treats Nothing as empty. The If at the
      ' end therefore only matters for a matrix with no rows, where it returns an empty string.
      Dim s As String = Nothing

      For i As Integer = 0 To _rows.Count - 1
        If i = _rows.Count - 1 Then
          s += _rows(CInt(i)).ToStringDraw()
        Else
          s += _rows(CInt(i)).ToStringDraw() & vbNewLine
        End If
      Next

      Return If(s, String.Empty)
    End Function

    Public Overrides Function ToStringShortEquation() As String
      ' The short equation form is the full equation form.
      Return ToStringEquation()
    End Function

    Public Overrides Function ToStringSolution() As String
      ' The solution form is the same text as the equation form.
      Return ToStringEquation()
    End Function

    ''' <summary>
    ''' For rows and columns.
    ''' </summary>
    Public Overrides Sub SetFractionFormat(ByVal format As FractionFormats)
      ' Both views are updated so rows and columns print alike, whichever one a caller reads.
      For Each row As Row In Rows
        row.SetFractionFormat(format)
      Next

      For Each column As Column In Columns
        column.SetFractionFormat(format)
      Next
    End Sub

    ''' <summary>
    ''' For rows and columns.
    ''' </summary>
    Public Overrides Sub SetMatrixToStringFormat(ByVal format As MatrixFormats)
      ' Sets the element display format on every row and every column, for the same reason as
      ' SetFractionFormat.
      For Each row In Rows
        row.MatrixElementFormat = format
      Next

      For Each column In Columns
        column.MatrixElementFormat = format
      Next
    End Sub

    ' Private Methods
    Private Sub CreateUnityMatrix(ByVal i As UInt32)
      ' Builds i rows, each constructed from the size i and its own index j, and lets AddRows
      ' derive the columns.
      Dim rowsList As New List(Of Row)

      For j As UInt32 = 0 To i - 1 Step 1
        rowsList.Add(New Row(i, j, _FractionFormat, _MatrixFormat)) ' amount of columns = amount of rows -> i = i
      Next

      AddRows(rowsList)
    End Sub

    Private Sub CreateEmptySquareMatrix(ByVal i As UInt32)
      ' Builds i zero rows of length i; the constructors guarantee i is at least 2.
      Dim rowsList As New List(Of Row)

      For j As Long = 0 To i - 1 Step 1
        rowsList.Add(New Row(i, _FractionFormat, _MatrixFormat)) ' amount of columns = amount of rows -> i = i
      Next

      AddRows(rowsList)
    End Sub

    Private Sub CreateEmptyMatrix(ByVal col As UInt32, ByVal row As UInt32)
      Dim rowsList As New List(Of Row)

      ' col is the row length and row is the number of rows; callers guarantee both are at least
      ' 1.
      For j As Long = 0 To row - 1 Step 1
        rowsList.Add(New Row(col, _FractionFormat, _MatrixFormat)) ' all fractions initialized as 0
      Next

      AddRows(rowsList)
    End Sub

    ''' <summary>
    ''' Rebuilds _columns from _rows. For each column index i it writes the i-th value of every row
    ''' into text such as "[ 1; 3 ]", then parses that text with the Column constructor. For rows
    ''' [1, 2] and [3, 4] this gives the columns "[ 1; 3 ]" and "[ 2; 4 ]". It reads _rows(0), so at
    ''' least one row must exist, and LFraction.ToString must produce text the Column parser
    ''' accepts.
    ''' </summary>
    Private Sub ConvertRowsToColumns()
      Dim s As String

      Dim columnsList As New List(Of Column)
      For i As UInt32 = 0 To CUInt(_rows(0).Values.Count) - 1 Step 1

        s = "["

        For j As UInt32 = 0 To CUInt(_rows.Count) - 1 Step 1
          If j = 0 Then
            s += " " & _rows(CInt(j)).Values(CInt(i)).ToString()
          Else
            s += "; " & _rows(CInt(j)).Values(CInt(i)).ToString()
          End If
        Next

        s += " ]"

        columnsList.Add(New Column(s, _FractionFormat, _MatrixFormat))
      Next

      ' The old columns are dropped only after all new ones parse, so a parse failure leaves the
      ' previous column view in place.
      _columns.Clear()
      _columns.AddRange(columnsList)
    End Sub

    ''' <summary>
    ''' Rebuilds _rows from _columns in the same way as ConvertRowsToColumns, but separates the
    ''' values with ", " as the Row parser expects. It reads _columns(0), so at least one column
    ''' must exist.
    ''' </summary>
    Private Sub ConvertColumnsToRows()
      Dim s As String

      Dim rowsList As New List(Of Row)
      For i As UInt32 = 0 To CUInt(_columns(0).Values.Count) - 1 Step 1

        s = "["

        For j As UInt32 = 0 To CUInt(_columns.Count) - 1 Step 1
          If j = 0 Then
            s += " " & _columns(CInt(j)).Values(CInt(i)).ToString()
          Else
            s += ", " & _columns(CInt(j)).Values(CInt(i)).ToString()
          End If
        Next

        s += " ]"
        rowsList.Add(New Row(s, _FractionFormat, _MatrixFormat))
      Next

      _rows.Clear()
      _rows.AddRange(rowsList)
    End Sub

    ' Public Methods
#Region "Public Methods"

    ''' <summary>
    ''' i and j are 1-based row numbers. A zero raises ArgumentNullException, and a number above the
    ''' row count raises ArgumentException.
    ''' </summary>
    Public Sub SwapRows(ByVal i As UInt32, ByVal j As UInt32)
      If i = 0 Then
        Throw New ArgumentNullException("i", String.Format("The parameter '{0}' can't be zero; it's value needs to be a nonzero index.", "i"))
      End If

      If j = 0 Then
        Throw New ArgumentNullException("j", String.Format("The parameter '{0}' can't be zero; it's value needs to be a nonzero index.", "j"))
      End If

      '  Check Input-Rows
      If i > _rows.Count Then
        Throw New ArgumentException(String.Format("Parameter {0} is out of bounds.", "i"), "i")
      End If

      If j > _rows.Count Then
        Throw New ArgumentException(String.Format("Parameter {0} is out of bounds.", "j"), "j")
      End If

      ' Both rows are cloned while being exchanged, so SwapRows(1, 3) puts a copy of row 3 at
      ' position 0 and a copy of row 1 at position 2. The column view is rebuilt afterwards.
      Dim tempRow As Object = _rows(CInt(i - 1)).Clone()
      _rows(CInt(i - 1)) = DirectCast(_rows(CInt(j - 1)).Clone(), Row)
      _rows(CInt(j - 1)) = DirectCast(tempRow, Row)

      ' Reverse-Modify for Columns
      ConvertRowsToColumns()
    End Sub

    Public Sub AddColumn(ByVal column As Column, Optional ByVal index As Integer = -1)
      ' Check Column Dimensions
      If _columns.Count <> 0 AndAlso _rows.Count <> 0 AndAlso _columns(0).Values.Count <> column.Values.Count Then
        Throw New ArgumentException(String.Format("Column length mismatch; lengths encountered: '{0}' and '{1}'.", _columns(0).Values.Count, column.Values.Count), "column")
      End If

      ' -1 means append. Any other index must lie between 0 and Count inclusive, and Count also
      ' appends.
      If index <> -1 Then
        If index < 0 Then
          Throw New ArgumentException(String.Format("Out of bounds; index cannot be negative: '{0}'.", index), "index")
        End If
        If index > _columns.Count Then
          Throw New ArgumentException(String.Format("Out of bounds; insertion at index '{0}' while list only goes up to and including index '{1}'.", index, _columns.Count - 1), "index")
        End If

        ' The column is cloned and restamped with the matrix formats, so the caller's object is
        ' not stored or changed.
        Dim col As Column = DirectCast(column.Clone(), Column)
        col.FractionFormat = _FractionFormat
        col.MatrixElementFormat = _MatrixFormat
        _columns.Insert(index, col)
      Else
        Dim col As Column = DirectCast(column.Clone(), Column)
        col.FractionFormat = _FractionFormat
        col.MatrixElementFormat = _MatrixFormat
        _columns.Add(col)
      End If

      ' Rows are rebuilt from the new column list, which keeps both views consistent.
      ConvertColumnsToRows()
    End Sub

    Public Sub AddColumns(ByVal columnsList As List(Of Column), Optional ByVal index As Integer = -1)
      ' Check Column Dimensions
      ' - inbetween new columns
      Dim l As UInt32 = columnsList(0).Values.Count
      ' Every new column must match the first new column's length. An empty list throws when its
      ' first element is indexed.
      For Each col In columnsList
        If l <> col.Values.Count Then
          Throw New ArgumentException(String.Format("Column length mismatch; lengths encountered: '{0}' and '{1}'.", l, col.Values.Count), "columnsList")
        End If
      Next

      ' - with original matrix
      If _columns.Count <> 0 AndAlso columnsList(0).Values.Count <> N Then
        Throw New ArgumentException(String.Format("Column length mismatch; lengths encountered: '{0}' and '{1}'.", N, columnsList(0).Values.Count), "columnsList")
      End If

      ' The insertion index follows the same rules as AddColumn. The columns are inserted one
      ' after another at index + i, so their order is kept. Inserting A and B at index 1 into X, Y
      ' gives X, A, B, Y.
      If index <> -1 Then
        If index < 0 Then
          Throw New Exception(String.Format("Out of bounds; index cannot be negative: '{0}' ", index))
        End If
        If index > _columns.Count Then
          Throw New Exception(String.Format("Out of bounds; insertion at index '{0}' while list only goes up to and including index '{1}'.", index, _columns.Count - 1))
        End If

        For i As Integer = 0 To columnsList.Count - 1 Step 1
          Dim col As Column = DirectCast(columnsList(i).Clone(), Column)
          col.FractionFormat = _FractionFormat
          col.MatrixElementFormat = _MatrixFormat
          _columns.Insert(index + i, col)
        Next
      Else
        For i As Integer = 0 To columnsList.Count - 1 Step 1
          Dim col As Column = DirectCast(columnsList(i).Clone(), Column)
          col.FractionFormat = _FractionFormat
          col.MatrixElementFormat = _MatrixFormat
          _columns.Add(col)
        Next
      End If

      ConvertColumnsToRows()
    End Sub

    ''' <summary>
    ''' 0-based index. Removing the last remaining column also clears the rows, because
    ''' ConvertColumnsToRows needs at least one column.
    ''' </summary>
    Public Sub RemoveColumn(ByVal index As UInt32)
      If index > _columns.Count - 1 Then
        Throw New Exception(String.Format("Index out of bounds; '{0}' vs max '{1}'.", index, _columns.Count - 1))
      End If

      Me.Columns.RemoveAt(index)
      If _columns.Count = 0 Then
        _rows.Clear()
      Else
        ConvertColumnsToRows()
      End If
    End Sub

    Public Sub RemoveColumns(ByVal indices As List(Of UInt32))
      ' At most Count - 1 indices are accepted, so at least one column always remains for the row
      ' rebuild.
      If indices.Count > _columns.Count - 1 Then
        Throw New Exception(String.Format("RemoveColumn: Removal operation too large; '{0}' vs max '{1}'.", indices.Count, _columns.Count - 1))
      End If

      Dim removedIndexDelta As UInt32 = 0
      ' Indices refer to the original positions and must be given in ascending order. Each earlier
      ' removal shifts later columns down by one. Removing {1, 3} from five columns first removes
      ' position 1, then position 3 - 1 = 2, which held the original column 3.
      For Each index As UInt32 In indices
        If index - removedIndexDelta > Me.Columns.Count - 1 Then
          Throw New Exception((String.Format("Index out of bounds; '{0}' vs max '{1}'.", index - removedIndexDelta, Me.Columns.Count - 1)))
        End If

        Me.Columns.RemoveAt(CInt(index - removedIndexDelta))
        removedIndexDelta += 1
      Next

      ConvertColumnsToRows()
    End Sub

    ''' <summary>
    ''' Moves one column object, without cloning, so that it ends at 0-based position moveTo; both
    ''' positions must exist.
    ''' </summary>
    Public Sub MoveColumn(ByVal index As UInt32, ByVal moveTo As UInt32)
      If index > Columns.Count - 1 Then
        Throw New Exception(String.Format("Index out of bounds; '{0}' vs max '{1}'.", index, Columns.Count - 1))
      End If

      If moveTo > Columns.Count - 1 Then
        Throw New Exception(String.Format("Index out of bounds; '{0}' vs max '{1}'.", moveTo, Columns.Count - 1))
      End If

      If index <> moveTo Then
        ' special case when you don't want to let the index of the to move element count and removing it.
        If index < moveTo Then
          ' Moving right: inserting after moveTo leaves the original slot unshifted, so
          ' RemoveAt(index) removes the old copy. With A B C D, MoveColumn(0, 2) gives A B C A D,
          ' then B C A D.
          Columns.Insert(CInt(moveTo) + 1, Columns(index))
          Columns.RemoveAt(CInt(index))
        ElseIf index > moveTo Then
          ' Moving left: the insertion shifts the original one slot right, so it is removed at
          ' index + 1. With A B C D, MoveColumn(3, 1) gives A D B C D, then A D B C.
          Columns.Insert(CInt(moveTo), Columns(index))
          Columns.RemoveAt(CInt(index) + 1)
        End If
        ConvertColumnsToRows()
      End If
    End Sub

    ''' <summary>
    ''' Row counterpart of AddColumn. -1 appends; an index from 0 to Count inserts there. The row is
    ''' cloned and stamped with the matrix formats, and the columns are rebuilt afterwards.
    ''' </summary>
    Public Sub AddRow(ByVal row As Row, Optional ByVal index As Integer = -1)
      ' Check Row Dimensions
      If _rows.Count <> 0 AndAlso row.Values.Count <> _rows(0).Values.Count Then
        Throw New ArgumentException(String.Format("Row length mismatch; lengths encountered: '{0}' and '{1}'.", _rows(0).Values.Count, row.Values.Count), "row")
      End If

      If index <> -1 Then
        ' Add at Index
        If index < 0 Then
          Throw New Exception(String.Format("Out of bounds; index cannot be negative: '{0}' ", index))
        End If
        If index > _rows.Count Then
          Throw New Exception(String.Format("Out of bounds; insertion at index '{0}' while list only goes up to and including index '{1}'.", index, _rows.Count - 1))
        End If

        Dim rowN As Row = DirectCast(row.Clone(), Row)
        rowN.FractionFormat = _FractionFormat
        rowN.MatrixElementFormat = MatrixFormat
        _rows.Insert(index, rowN)
      Else
        Dim rowN As Row = DirectCast(row.Clone(), Row)
        rowN.FractionFormat = _FractionFormat
        rowN.MatrixElementFormat = MatrixFormat
        _rows.Add(rowN)
      End If

      ConvertRowsToColumns()
    End Sub

    ''' <summary>
    ''' Row counterpart of AddColumns, and the path every row-based constructor and operator uses to
    ''' fill a matrix. All new rows must share one length, and that length must match existing rows
    ''' when there are any.
    ''' </summary>
    Public Sub AddRows(ByVal rowsList As List(Of Row), Optional ByVal index As Integer = -1)
      ' Check Row Dimensions
      ' - inbetween new rows
      Dim l As UInt32 = rowsList(0).Values.Count
      For Each listRow As Row In rowsList
        If l <> listRow.Values.Count Then
          Throw New Exception(String.Format("Row length mismatch; lengths encountered: '{0}' and '{1}'.", l, listRow.Values.Count))
        End If
      Next

      ' - with original matrix
      If _rows.Count <> 0 AndAlso rowsList(0).Values.Count <> _rows(0).Values.Count Then
        Throw New Exception(String.Format("Row length mismatch; lengths encountered: '{0}' and '{1}'.", _rows(0).Values.Count, rowsList(0).Values.Count))
      End If

      If index <> -1 Then
        ' Add at Index
        If index < 0 Then
          Throw New Exception(String.Format("Out of bounds; index cannot be negative: '{0}' ", index))
        End If
        If index > _rows.Count Then
          Throw New Exception(String.Format("Out of bounds; insertion at index '{0}' while list only goes up to and including index '{1}'.", index, _rows.Count - 1))
        End If

        ' from first to last and each on the index
        For i As Integer = 0 To rowsList.Count - 1 Step 1
          ' Each row is cloned at its own position index + i, so the block keeps its order and the
          ' caller's rows stay untouched.
          Dim row As Row = DirectCast(rowsList(i).Clone(), Row)
          row.FractionFormat = _FractionFormat
          row.MatrixElementFormat = MatrixFormat
          _rows.Insert(index + i, row)
        Next
      Else
        ' Add at End
        For i As Integer = 0 To rowsList.Count - 1 Step 1
          Dim row As Row = DirectCast(rowsList(i).Clone(), Row)
          row.FractionFormat = _FractionFormat
          row.MatrixElementFormat = MatrixFormat
          _rows.Add(row)
        Next
      End If

      ' Reverse-Modify for Columns
      ConvertRowsToColumns()
    End Sub

    ''' <summary>
    ''' 0-based index. Removing the last row also clears the columns, because ConvertRowsToColumns
    ''' needs at least one row.
    ''' </summary>
    Public Sub RemoveRow(ByVal index As UInt32)
      If index > Rows.Count - 1 Then
        Throw New Exception(String.Format("Index out of bounds; '{0}' vs max '{1}'.", index, Rows.Count - 1))
      End If

      Me.Rows.RemoveAt(index)
      If _rows.Count = 0 Then
        _columns.Clear()
      Else
        ConvertRowsToColumns()
      End If
    End Sub

    ''' <summary>
    ''' Same insert-then-remove steps as MoveColumn, applied to the row list. Row objects are moved,
    ''' not cloned.
    ''' </summary>
    Public Sub MoveRow(ByVal index As UInt32, ByVal moveTo As UInt32)
      If index > Rows.Count - 1 Then
        Throw New Exception(String.Format("Index out of bounds; '{0}' vs max '{1}'.", index, Rows.Count - 1))
      End If

      If moveTo > Rows.Count - 1 Then
        Throw New Exception(String.Format("Index out of bounds; '{0}' vs max '{1}'.", moveTo, Rows.Count - 1))
      End If

      If index <> moveTo Then
        ' special case when you don't want to let the index of the to move element count and removing it.
        If index < moveTo Then
          Rows.Insert(CInt(moveTo) + 1, Rows(index))
          Rows.RemoveAt(CInt(index))
        ElseIf index > moveTo Then
          Rows.Insert(CInt(moveTo), Rows(index))
          Rows.RemoveAt(CInt(index) + 1)
        End If
        ConvertRowsToColumns()
      End If
    End Sub

    ''' <summary>
    ''' Each key is a 0-based row position. The row there is removed and the dictionary value is
    ''' inserted at the same position, stored by reference and without format restamping. The length
    ''' is not checked here, so callers must pass rows of length M. The columns are rebuilt once,
    ''' after all replacements.
    ''' </summary>
    Public Sub ReplaceRows(ByVal replacingRowsDictionary As Dictionary(Of UInt32, Row))
      ' note: Takes the index of the row index passed the first time you remove from the _rows as a base and not the original base index of the row that you are going to remove (in this method; the original value is the dictionary key)
      For Each pair As KeyValuePair(Of UInt32, Row) In replacingRowsDictionary
        ' Same thing in the RemoveRow method
        Me.Rows.RemoveAt(CInt(pair.Key))

        ' Same thing in the AddRow method to add on a specific index without try catches
        Me.Rows.Insert(CInt(pair.Key), pair.Value)
      Next

      ConvertRowsToColumns()
    End Sub

    ''' <summary>
    ''' i is the 1-based row and j the 1-based column. A zero raises ArgumentNullException, and a
    ''' value past the size raises ArgumentException.
    ''' </summary>
    Public Sub SetElement(ByVal i As UInt32, ByVal j As UInt32, ByVal e As LFraction)
      If i = 0 Then
        Throw New ArgumentNullException("i", String.Format("The parameter '{0}' can't be zero; it's value needs to be a nonzero index.", "i"))
      End If

      If j = 0 Then
        Throw New ArgumentNullException("j", String.Format("The parameter '{0}' can't be zero; it's value needs to be a nonzero index.", "j"))
      End If

      If i > _rows.Count Then
        Throw New ArgumentException(String.Format("Parameter {0} is out of bounds.", "i"), "i")
      End If

      If j > _columns.Count Then
        Throw New ArgumentException(String.Format("Parameter {0} is out of bounds.", "j"), "j")
      End If

      ' The same value is written into both views, so no rebuild is needed and the two views stay
      ' in step.
      _columns(CInt(j - 1)).Values(CInt(i - 1)) = e
      _rows(CInt(i - 1)).Values(CInt(j - 1)) = e
    End Sub

    ''' <summary>
    ''' Wraps the whole number as an LFraction using the matrix fraction format.
    ''' </summary>
    Public Sub SetElement(ByVal i As UInt32, ByVal j As UInt32, ByVal e As Long)
      SetElement(i, j, New LFraction(e, _FractionFormat))
    End Sub

    ''' <summary>
    ''' Uses the same 1-based checks as SetElement and reads from the column view; this relies on
    ''' both views agreeing.
    ''' </summary>
    Public Function GetElement(ByVal i As UInt32, ByVal j As UInt32) As LFraction
      If i = 0 Then
        Throw New ArgumentNullException("i", String.Format("The parameter '{0}' can't be zero; it's value needs to be a nonzero index.", "i"))
      End If

      If j = 0 Then
        Throw New ArgumentNullException("j", String.Format("The parameter '{0}' can't be zero; it's value needs to be a nonzero index.", "j"))
      End If

      If i > _rows.Count Then
        Throw New ArgumentException(String.Format("Parameter {0} is out of bounds.", "i"), "i")
      End If

      If j > _columns.Count Then
        Throw New ArgumentException(String.Format("Parameter {0} is out of bounds.", "j"), "j")
      End If

      Return _columns(CInt(j - 1)).Values(CInt(i - 1))
    End Function

    ''' <summary>
    ''' True when every row compares equal to SpecialElements.RowZero through the Row operator; a
    ''' matrix with no rows also counts as empty.
    ''' </summary>
    Public Function IsEmpty() As Boolean
      For Each row As Row In _rows
        If Not (row = SpecialElements.RowZero) Then
          Return False
        End If
      Next

      Return True
    End Function

    ''' <summary>
    ''' A square zero matrix; non-square matrices are rejected before the rows are scanned.
    ''' </summary>
    Public Function IsEmptySquare() As Boolean

      'Check if matrix is square!
      If N <> M Then
        Return False
      End If

      If Not IsEmpty() Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Requires a square matrix with 1 at every diagonal position found through GetElement.
    ''' </summary>
    Public Function IsUnity() As Boolean

      If Not IsSquare Then
        Return False
      End If

      For i As UInt32 = 1 To N Step 1
        If Not (GetElement(i, i) = 1) Then
          Return False
        End If
      Next

      ' Each row must also compare equal to SpecialElements.RowNaturalBasis through the Row
      ' operator.
      For Each row As Row In _rows
        If Not (row = SpecialElements.RowNaturalBasis) Then
          Return False
        End If
      Next

      Return True
    End Function

    ''' <summary>
    ''' Every entry below the diagonal (row &gt; column) must be zero; this also works for
    ''' non-square matrices. For example, [1, 2; 0, 3] passes.
    ''' </summary>
    Public Function IsUpperTriangular() As Boolean

      For iRow As UInt32 = 1 To N Step 1
        For iColl As UInt32 = 1 To M Step 1
          If iRow > iColl Then
            'Check if elements of the strictly lower triangular matrix are not empty!
            If Not (GetElement(iRow, iColl) = 0) Then
              Return False
            End If
          End If
        Next
      Next

      ' The all-zero matrix is rejected, so a zero matrix is neither upper nor lower triangular
      ' here.
      If IsEmpty() Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Mirror of IsUpperTriangular: every entry above the diagonal must be zero, and an all-zero
    ''' matrix gives False.
    ''' </summary>
    Public Function IsLowerTriangular() As Boolean

      For iRow As UInt32 = 1 To N Step 1
        For iColl As UInt32 = 1 To M Step 1
          If iRow < iColl Then
            'Check if elements of the strictly upper triangular matrix are not empty!
            If Not (GetElement(iRow, iColl) = 0) Then
              Return False
            End If
          End If
        Next
      Next

      If IsEmpty() Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' The first min(N, M) diagonal entries must equal 1, and the matrix must also be upper
    ''' triangular.
    ''' </summary>
    Public Function IsUnitUpperTriangular() As Boolean

      'Check if all diagonal elements of the unit upper traingular matrix are unity i.e. equal to one!
      For i As UInt32 = 1 To System.Math.Min(N, M) Step 1
        If Not (GetElement(i, i) = 1) Then
          Return False
        End If
      Next

      If Not IsUpperTriangular() Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' The first min(N, M) diagonal entries must equal 1, and the matrix must also be lower
    ''' triangular.
    ''' </summary>
    Public Function IsUnitLowerTriangular() As Boolean

      'Check if all diagonal elements of the unit lower traingular matrix are unity i.e. equal to one!
      For i As UInt32 = 1 To System.Math.Min(N, M) Step 1
        If Not (GetElement(i, i) = 1) Then
          Return False
        End If
      Next

      If Not IsLowerTriangular() Then
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' The matrix must be upper or lower triangular with an all-zero diagonal. For example, [0, 5;
    ''' 0, 0] passes; the zero matrix fails because both triangular tests reject it.
    ''' </summary>
    Public Function IsStrictlyTriangular() As Boolean

      'Check if all diagonal elements are Zero-Byte for a strictly triangular matrix!
      If Not IsUpperTriangular() AndAlso Not IsLowerTriangular() Then
        Return False
      End If

      For i As UInt32 = 1 To System.Math.Min(N, M) Step 1
        If Not (GetElement(i, i) = 0) Then
          Return False
        End If
      Next

      Return True
    End Function

    ''' <summary>
    ''' Square and both upper and lower triangular, with every diagonal entry nonzero. For example,
    ''' [2, 0; 0, 5] passes, while [2, 0; 0, 0] fails at the second diagonal entry.
    ''' </summary>
    Public Function IsDiagonal() As Boolean

      'Check if diagonal elements are all Non-Zero-Bytes!
      If Not IsSquare Then
        Return False
      End If

      If Not IsUpperTriangular() OrElse Not IsLowerTriangular() Then
        Return False
      End If

      For i As UInt32 = 1 To N Step 1
        If Not (GetElement(i, i) <> 0) Then
          Return False
        End If
      Next

      Return True
    End Function

#End Region

    ' Overloaded Operators
    Public Overloads Shared Operator *(ByVal a As Matrix, ByVal b As Column) As Column
      ' The column length b.N must equal the matrix width a.M. Each result entry is the Row *
      ' Column product of one matrix row with b, so a 2x3 matrix times a length-3 column gives a
      ' length-2 column.
      If Not (a.M = b.N) Then
        Throw New Exception(String.Format("Matrix and Column dimensions do not match: '{0}' != '{1}'.", a.M, b.N))
      End If

      ' The result takes its length and formats from the matrix.
      Dim result As New Column(a.N)
      result.FractionFormat = a.FractionFormat
      result.MatrixElementFormat = a.MatrixFormat

      For i As Integer = 0 To CInt(a.N - 1) Step 1
        result.Values(i) = a.Rows(CUInt(i)) * b
      Next

      Return result
    End Operator

    Public Overloads Shared Operator *(ByVal a As Matrix, ByVal b As Matrix) As Matrix
      ' The width of a must equal the height of b. The result has a.N rows of b.M entries, so 2x3
      ' times 3x4 gives 2 rows of 4.
      If Not (a.M = b.N) Then
        Throw New Exception(String.Format("Matrix and Column dimensions do not match: '{0}' != '{1}'.", a.M, b.N))
      End If

      Dim result As New Matrix(a.FractionFormat, a.MatrixFormat)
      Dim rowList As New List(Of Row)

      For i As UInt32 = 0 To a.N - 1 Step 1
        Dim row As New Row(b.M)
        row.FractionFormat = a.FractionFormat
        row.MatrixElementFormat = a.MatrixFormat

        For j As UInt32 = 0 To b.M - 1 Step 1
          ' Entry (i, j) is the Row * Column product of row i of a and column j of b.
          row.Values(CInt(j)) = a.Rows(i) * b.Columns(j)
        Next

        rowList.Add(row)
      Next

      ' AddRows clones the built rows and derives the result's columns.
      result.AddRows(rowList)
      Return result

    End Operator

    Public Overloads Shared Operator *(ByVal a As Matrix, ByVal b As Integer) As Matrix
      ' Works on a clone so the operand is not changed. Each row is replaced by the scalar * Row
      ' product, and the column view is rebuilt afterwards because only the rows were replaced.
      Dim result As Matrix = DirectCast(a.Clone(), Matrix)

      For i As UInt32 = 0 To result._rows.Count - 1 Step 1
        result._rows(CInt(i)) = b * result._rows(CInt(i))
      Next

      ' update columns
      result.ConvertRowsToColumns()
      Return result
    End Operator

    Public Overloads Shared Operator *(ByVal b As Integer, ByVal a As Matrix) As Matrix
      ' Same scaling as Matrix * Integer with the operands swapped.
      Dim result As Matrix = DirectCast(a.Clone(), Matrix)

      For i As UInt32 = 0 To result._rows.Count - 1 Step 1
        result._rows(CInt(i)) = b * result._rows(CInt(i))
      Next

      ' update columns
      result.ConvertRowsToColumns()
      Return result
    End Operator

    Public Overloads Shared Operator *(ByVal a As Matrix, ByVal b As UInt32) As Matrix

      ' Same scaling for a UInt32 factor.
      Dim result As Matrix = DirectCast(a.Clone(), Matrix)

      For i As UInt32 = 0 To result._rows.Count - 1 Step 1
        result._rows(CInt(i)) = b * result._rows(CInt(i))
      Next

      ' update columns
      result.ConvertRowsToColumns()
      Return result
    End Operator

    Public Overloads Shared Operator *(ByVal b As UInt32, ByVal a As Matrix) As Matrix
      ' Same scaling for a UInt32 factor with the operands swapped.
      Dim result As Matrix = DirectCast(a.Clone(), Matrix)

      For i As UInt32 = 0 To result._rows.Count - 1 Step 1
        result._rows(CInt(i)) = b * result._rows(CInt(i))
      Next

      ' update columns
      result.ConvertRowsToColumns()
      Return result
    End Operator

    Public Overloads Shared Operator *(ByVal a As Matrix, ByVal b As Double) As Matrix
      ' Same scaling for a Double factor, using the Row operator for Double.
      Dim result As Matrix = DirectCast(a.Clone(), Matrix)

      For i As UInt32 = 0 To result._rows.Count - 1 Step 1
        result._rows(CInt(i)) = b * result._rows(CInt(i))
      Next

      ' update columns
      result.ConvertRowsToColumns()
      Return result
    End Operator

    Public Overloads Shared Operator *(ByVal b As Double, ByVal a As Matrix) As Matrix
      ' Same scaling for a Double factor with the operands swapped.
      Dim result As Matrix = DirectCast(a.Clone(), Matrix)

      For i As UInt32 = 0 To result._rows.Count - 1 Step 1
        result._rows(CInt(i)) = b * result._rows(CInt(i))
      Next

      ' update columns
      result.ConvertRowsToColumns()
      Return result
    End Operator

    Public Overloads Shared Operator -(ByVal b As Matrix) As Matrix
      ' Negation goes through the Integer scaling operator with -1.
      Return -1 * b
    End Operator

    Public Overloads Shared Operator +(ByVal a As Matrix, ByVal b As Matrix) As Matrix

      'Check row length equality
      If Not (a.N = b.N) Then
        Throw New Exception(String.Format("Matrix row length mismatch: '{0}' vs '{1}'.", a.N, b.N))
      End If

      'Check column length equality
      If Not (a.M = b.M) Then
        Throw New Exception(String.Format("Matrix column length mismatch: '{0}' vs '{1}'.", a.M, b.M))
      End If

      'Addition
      Dim res As New Matrix(a.FractionFormat, a.MatrixFormat)
      Dim rowsList As New List(Of Row)

      'Summing rows
      For i As UInt32 = 0 To a.N - 1 Step 1
        ' Rows are summed pairwise with the Row operator, and AddRows builds the result's columns.
        rowsList.Add(a.Rows(i) + b.Rows(i))
      Next

      res.AddRows(rowsList)
      Return res
    End Operator

    Public Overloads Shared Operator -(ByVal a As Matrix, ByVal b As Matrix) As Matrix

      'Check row length equality
      If Not (a.N = b.N) Then
        Throw New Exception(String.Format("Matrix row length mismatch: '{0}' vs '{1}'.", a.N, b.N))
      End If

      'Check column length equality
      If Not (a.M = b.M) Then
        Throw New Exception(String.Format("Matrix column length mismatch: '{0}' vs '{1}'.", a.M, b.M))
      End If

      'Subtraction
      Dim res As New Matrix(a.FractionFormat, a.MatrixFormat)
      Dim rowsList As New List(Of Row)

      'Subtracting rows
      For i As UInt32 = 0 To a.N - 1 Step 1
        rowsList.Add(a.Rows(i) - b.Rows(i))
      Next

      res.AddRows(rowsList)
      Return res
    End Operator

    Public Overloads Shared Operator =(ByVal a As Matrix, ByVal b As Matrix) As Boolean
      'Check row length equality
      If Not (a.N = b.N) Then
        Throw New Exception(String.Format("Matrix row length mismatch: '{0}' vs '{1}'.", a.N, b.N))
      End If

      'Check column length equality
      If Not (a.M = b.M) Then
        Throw New Exception(String.Format("Matrix column length mismatch: '{0}' vs '{1}'.", a.M, b.M))
      End If

      For i As Integer = 0 To CInt(a.N - 1) Step 1
        If a.Rows(CUInt(i)) <> b.Rows(CUInt(i)) Then
          Return False
        End If
      Next

      Return True
    End Operator

    Public Overloads Shared Operator =(ByVal a As Matrix, ByVal b As SpecialElements) As Boolean
      ' Maps each SpecialElements kind to its shape test; row-only kinds such as RowZero are not
      ' handled and throw NotSupportedException.
      Select Case b
        Case SpecialElements.Unity
          Return a.IsUnity()
        Case SpecialElements.EmptySquare
          Return a.IsEmptySquare()
        Case SpecialElements.Empty
          Return a.IsEmpty()
        Case SpecialElements.UpperTriangular
          Return a.IsUpperTriangular()
        Case SpecialElements.LowerTriangular
          Return a.IsLowerTriangular()
        Case SpecialElements.UnitUpperTriangular
          Return a.IsUnitUpperTriangular()
        Case SpecialElements.UnitLowerTriangular
          Return a.IsUnitLowerTriangular()
        Case SpecialElements.Diagonal
          Return a.IsDiagonal()
        Case SpecialElements.StrictlyTriangular
          Return a.IsStrictlyTriangular()
        Case Else
          Throw New NotSupportedException("The specified SpecialElement is not supported.")
      End Select
    End Operator

    Public Overloads Shared Operator =(ByVal a As SpecialElements, ByVal b As Matrix) As Boolean
      ' Lets the special kind appear on either side by swapping the operands.
      Return b = a
    End Operator

    Public Overloads Shared Operator <>(ByVal a As Matrix, ByVal b As Matrix) As Boolean
      ' Negates the Matrix equality, so differently sized matrices still throw here.
      Return Not (a = b)
    End Operator

    Public Overloads Shared Operator <>(ByVal a As Matrix, ByVal b As SpecialElements) As Boolean
      ' Negates the shape test chosen by the SpecialElements equality.
      Return Not (a = b)
    End Operator

    Public Overloads Shared Operator <>(ByVal a As SpecialElements, ByVal b As Matrix) As Boolean
      ' Swaps the operands and negates the shape test, as for the Matrix-first form.
      Return Not (b = a)
    End Operator

  End Class
End Namespace
