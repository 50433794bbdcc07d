' Pairs a data table's file name with its size category as one value.
Namespace Tables.Structs
    Public Structure DataTableInfo
        Public Sub New(fileName As String, tableSize As Enums.DataTableSize)
            Me.FileName = fileName
            Me.TableSize = tableSize
        End Sub

        Public FileName As String
        Public TableSize As Enums.DataTableSize
    End Structure
End Namespace
