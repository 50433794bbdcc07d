' Pairs a row index with a column index; ToString joins them with a comma, so 2 and 3 print as
' "2,3".
Namespace Math.LinearAlgebra.Structs
Public Structure Element
    Public RowIndex As Integer, ColumnIndex As Integer

    Public Sub New(ByVal rIndex As Integer, cIndex As Integer)
        RowIndex = rIndex
        ColumnIndex = cIndex
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0},{1}", RowIndex, ColumnIndex)
    End Function
End Structure
End Namespace
