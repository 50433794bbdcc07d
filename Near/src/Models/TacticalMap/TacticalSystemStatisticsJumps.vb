' Maps one jump count per system and point in time to the SystemStatsJumps table through data
' annotations. The pair SystemId plus DataTime is the composite key. Comparison, equality, the
' operators and the clone all follow that pair, and Jumps plays no part in matching or ordering.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema


Namespace Models.TacticalMap
    <Serializable()>
    <Table("SystemStatsJumps")>
    Public Class TacticalSystemStatisticsJumps
        Implements ICloneable
        Implements IComparable(Of TacticalSystemStatisticsJumps)
        Implements IEquatable(Of TacticalSystemStatisticsJumps)


#Region "Fields and Properties"

        ' Keys
        <Key()>
        <Column(Order:=0)>
        <DatabaseGenerated(DatabaseGeneratedOption.None)>
        Public Property SystemId As Long

        ''' <summary>
        ''' This is the second key column after SystemId. DatabaseGeneratedOption.None means the
        ''' caller, not the database, supplies both key values.
        ''' </summary>
        <Key()>
        <Column(Order:=1)>
        <DatabaseGenerated(DatabaseGeneratedOption.None)>
        Public Property DataTime As Date

        ' The rest of the Data
        Public Property Jumps As Long

#End Region


#Region "IEquatable and IComparable Interface Methods"

        ''' <summary>
        ''' Sorts by SystemId, then by DataTime: system 5 at any time sorts before system 6, and two
        ''' rows of system 5 sort by their time.
        ''' </summary>
        Public Function CompareTo(other As TacticalSystemStatisticsJumps) As Integer Implements IComparable(Of TacticalSystemStatisticsJumps).CompareTo
            Dim idResult = SystemId.CompareTo(other.SystemId),
            dtResult = DataTime.CompareTo(other.DataTime)
            If idResult = 0 Then
                Return dtResult
            Else
                Return idResult
            End If
        End Function


        Public Overloads Function Equals(other As TacticalSystemStatisticsJumps) As Boolean Implements IEquatable(Of TacticalSystemStatisticsJumps).Equals
            Return (SystemId = other.SystemId AndAlso DataTime = other.DataTime)
        End Function

#End Region


#Region "Methods"

        ''' <summary>
        ''' Both operands are dereferenced, so comparing with Nothing throws instead of returning
        ''' False.
        ''' </summary>
        Public Shared Operator =(a As TacticalSystemStatisticsJumps, b As TacticalSystemStatisticsJumps) As Boolean
            Return (a.SystemId = b.SystemId AndAlso b.DataTime = a.DataTime)
        End Operator


        Public Shared Operator <>(a As TacticalSystemStatisticsJumps, b As TacticalSystemStatisticsJumps) As Boolean
            Return Not (a = b)
        End Operator


        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}", DataTime.ToShortDateString, Jumps)
        End Function

#End Region


#Region "IClonable"

        ''' <summary>
        ''' Copies all three properties. They are value types, so the copy shares nothing with the
        ''' original.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New TacticalSystemStatisticsJumps() With {
        .SystemId = SystemId,
        .DataTime = DataTime,
        .Jumps = Jumps
      }
        End Function

#End Region

    End Class
End Namespace
